' Groups defect activities into report sections by assigned user, location, service provider or
' service type, and gives each section counts and a defects-per-job ratio. CreateDefectGroups
' picks the grouping key and builds one concrete subclass per key. Each subclass differs only in
' the label it shows, and falls back to a fixed text when its key is Nothing. The base constructor
' copies the activities into its own list and sorts them, so every group is built ready to
' display.
Imports System.Linq
Imports FenvoRix.Foundation

Partial Public MustInherit Class DefectGroup
  ''' <summary>
  ''' The group owns this list; it is filled only by the constructor and exposed through
  ''' DefectActivities.
  ''' </summary>
  Private m_DefectActivities As New CsBindingList(Of DefectActivity)


  Public MustOverride ReadOnly Property GroupingObjectIdentitifer As String

  Public Sub New(ByVal defectActivities As IEnumerable(Of DefectActivity))
    m_DefectActivities.AddRange(defectActivities)
    ' The activities are sorted once here by the defect description descriptor, highest first;
    ' later additions through DefectActivities are not sorted by this step.
    m_DefectActivities.ApplySort(DefectActivity.DefectDescriptionDescriptor.Name, ComponentModel.ListSortDirection.Descending)
  End Sub

  Public ReadOnly Property JobCount As Integer
    Get
      ' Distinct compares Job objects by their own equality, so two activities on the same job
      ' count as one job.
      Return DefectActivities.Select(Function(da) da.Job).Distinct.Count
    End Get
  End Property

  Public ReadOnly Property DefectActivityCount As Integer
    Get
      Return DefectActivities.Count
    End Get
  End Property

  Public ReadOnly Property DefectToJobRatio As Double
    Get
      ' Both operands are Integer, but / promotes them to Double, so a zero JobCount gives NaN
      ' (0/0) or Infinity rather than an exception. Example: 6 activities across 4 jobs give 1.5.
      Return DefectActivityCount / JobCount
    End Get
  End Property

  Public ReadOnly Property DefectActivities As CsBindingList(Of DefectActivity)
    Get
      Return m_DefectActivities
    End Get
  End Property

  Private Class DefectGroup_ServiceProvider
    Inherits DefectGroup

    Private m_ServiceProvider As ServiceProvider

    Public Sub New(ByVal serviceProvider As ServiceProvider, ByVal defectActivities As IEnumerable(Of DefectActivity))
      MyBase.New(defectActivities)
      m_ServiceProvider = serviceProvider
    End Sub

    Public Overrides ReadOnly Property GroupingObjectIdentitifer As String
      Get
        ' A Nothing key comes from grouping activities that have no service provider.
        If m_ServiceProvider IsNot Nothing Then
          Return m_ServiceProvider.OrganisationPreferredName
        End If

        Return "No Service Provider"
      End Get
    End Property
  End Class

  Private Class DefectGroup_ServiceType
    Inherits DefectGroup

    Private m_ServiceType As ServiceType

    Public Sub New(ByVal serviceType As ServiceType, ByVal defectActivities As IEnumerable(Of DefectActivity))
      MyBase.New(defectActivities)
      m_ServiceType = serviceType
    End Sub

    Public Overrides ReadOnly Property GroupingObjectIdentitifer As String
      Get
        If m_ServiceType IsNot Nothing Then
          Return m_ServiceType.Description
        End If

        Return "No Service Type"
      End Get
    End Property
  End Class

  Private Class DefectGroup_Location
    Inherits DefectGroup

    Private m_Location As Location

    Public Sub New(ByVal location As Location, ByVal defectActivities As IEnumerable(Of DefectActivity))
      MyBase.New(defectActivities)
      m_Location = location
    End Sub

    Public Overrides ReadOnly Property GroupingObjectIdentitifer As String
      Get
        ' A Nothing location shows the same text as the placeholder that CreateDefectGroups uses
        ' for activities without rooms.
        If m_Location Is Nothing Then
          Return "No Rooms"
        End If

        Return m_Location.Name
      End Get
    End Property
  End Class

  Public Shared Function CreateDefectGroups(ByVal groupingStyle As ExecutiveDefectReport.DefectGroupingTypeEnum, ByVal defectActivities As IEnumerable(Of DefectActivity)) As List(Of DefectGroup)
    Select Case groupingStyle
      Case ExecutiveDefectReport.DefectGroupingTypeEnum.AssignedUser
        ' GroupBy keeps groups in the order their key first appears, and a Nothing user forms its
        ' own group.
        Return defectActivities.GroupBy(Function(da) da.User).Select(Function(x) New DefectGroup_AssignedUser(x.Key, x)).OfType(Of DefectGroup).ToList
      Case ExecutiveDefectReport.DefectGroupingTypeEnum.Location
        Dim noLocationsHack = New Location With {.Name = "No Rooms"}

        'Lets try to avoid DB calls
        DefectActivity.EnsureRangeOfDefectLocationsAreLateLoaded(defectActivities, Nothing, Nothing)

        ' Each activity is paired with each of its locations, so an activity with two locations
        ' appears in two groups. Activities with none are paired with the single placeholder
        ' location and share one group. Grouping by data key merges separate Location instances
        ' that refer to the same record.
        Return defectActivities.SelectMany(Function(da) If(da.DefectLocations.Any, da.DefectLocations.AsEnumerable, {noLocationsHack}).Select(Function(dl) Tuple.Create(dl, da))).GroupBy(Function(x) x.Item1, FenvoRix.Foundation.IDataKeySupport.GetComparerByDataKey).Select(Function(x) New DefectGroup_Location(x.Key, x.Select(Function(d) d.Item2))).OfType(Of DefectGroup).ToList
      Case ExecutiveDefectReport.DefectGroupingTypeEnum.ServiceProvider
        Return defectActivities.GroupBy(Function(da) da.ServiceProvider).Select(Function(da) New DefectGroup_ServiceProvider(da.Key, da)).OfType(Of DefectGroup).ToList
      Case ExecutiveDefectReport.DefectGroupingTypeEnum.ServiceType
        ' The ServiceType group is keyed on each activity's DefectType.
        Return defectActivities.GroupBy(Function(da) da.DefectType).Select(Function(da) New DefectGroup_ServiceType(da.Key, da)).OfType(Of DefectGroup).ToList
      Case Else
        ' Any enum value without a case above throws, so adding a grouping style needs a matching
        ' case here.
        Throw New NotImplementedException($"Defect Grouping Style ""{groupingStyle.ToString}"" not implemented.")
    End Select
  End Function
End Class
