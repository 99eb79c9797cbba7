' Stores a named pair of services, a start and an end, as one row of the CriticalPathSet table. It
' builds on a base entity with a save pattern. Loading fills the private fields straight from
' columns and looks up both service IDs in a list of services the caller has already loaded, so
' those services must be loaded first. Saving writes the ID, both services' primary keys and the
' name. Setters raise change notifications only when the value really changes, and the ID is fixed
' lazily on its first read.
Imports System.Linq.Expressions
Imports System.Threading
Imports FenvoRix.Foundation

Public Class CriticalPathSet
  Inherits OnSiteBusinessEntityBaseWithSavePattern

  Public Const CRITICAL_PATH_SET_DATABASE_TABLE As String = "CriticalPathSet"

  Public Shared ReadOnly CriticalPathSetIDDescriptor As BusinessEntityPropertyDescriptor = BusinessEntityPropertyDescriptor.GetPropertyDescriptor(Of CriticalPathSet, Guid)(Function(a) a.CriticalPathSetID)
  Public Shared ReadOnly StartServiceDescriptor As BusinessEntityPropertyDescriptor = BusinessEntityPropertyDescriptor.GetPropertyDescriptor(Of CriticalPathSet, Service)(Function(a) a.StartService)
  Public Shared ReadOnly EndServiceDescriptor As BusinessEntityPropertyDescriptor = BusinessEntityPropertyDescriptor.GetPropertyDescriptor(Of CriticalPathSet, Service)(Function(a) a.EndService)
  Public Shared ReadOnly NameDescriptor As BusinessEntityPropertyDescriptor = BusinessEntityPropertyDescriptor.GetPropertyDescriptor(Of CriticalPathSet, String)(Function(a) a.Name)

  ''' <summary>
  ''' Both services go straight into fields, so construction raises no change notification.
  ''' </summary>
  Public Sub New(service1 As Service, service2 As Service)
    Me.New
    Me.m_StartService = service1
    Me.m_EndService = service2
  End Sub
  ''' <summary>
  ''' Used by the load builder's entity factory, which then fills the fields from columns.
  ''' </summary>
  Private Sub New()

  End Sub

  Protected Overrides Function GetNewDataKey() As DataKey
    Dim newDataKey As New DataKey(Of Guid)
    ' Reading CriticalPathSetID here may itself assign the ID for a new entity.
    newDataKey.Element1 = newDataKey.GetNewElement(CriticalPathSetIDDescriptor, Me.CriticalPathSetID)
    Return newDataKey
  End Function

  Private m_CriticalPathSetID As Guid?
  <BusinessEntityPropertyDescriptor(SqlDbType.UniqueIdentifier)>
  Public ReadOnly Property CriticalPathSetID As Guid
    Get
      ' The ID comes from the initialised data key when one exists, which is the case for loaded
      ' entities, and is otherwise a new GUID. After the first read it never changes, so a new
      ' entity's ID is fixed by whichever reads it first, such as GetNewDataKey or the save
      ' builder.
      If Not Me.m_CriticalPathSetID.HasValue Then Me.m_CriticalPathSetID = If(Me.IsDataKeyInitialised, Me.GetDataKey(Of Guid).Element1.Value, Guid.NewGuid)
      Return Me.m_CriticalPathSetID.Value
    End Get
  End Property


  Private m_StartService As Service
  <BusinessEntityPropertyDescriptor(SqlDbType.UniqueIdentifier)>
  Public Property StartService As Service
    Get
      Return Me.m_StartService
    End Get
    Set(value As Service)
      ' Equivalent compares by data key, so assigning an equivalent service raises no change.
      If IDataKeySupport.Equivalent(Me.m_StartService, value) Then Exit Property
      Me.m_StartService = value
      Me.OnPropertyChanged(StartServiceDescriptor)
    End Set
  End Property


  Private m_EndService As Service
  <BusinessEntityPropertyDescriptor(SqlDbType.UniqueIdentifier)>
  Public Property EndService As Service
    Get
      Return Me.m_EndService
    End Get
    Set(value As Service)
      If IDataKeySupport.Equivalent(Me.m_EndService, value) Then Exit Property
      Me.m_EndService = value
      Me.OnPropertyChanged(EndServiceDescriptor)
    End Set
  End Property


  Private m_Name As String
  <BusinessEntityPropertyDescriptor(SqlDbType.NVarChar, MaxLength:=100)>
  Public Property Name As String
    Get
      Return Me.m_Name
    End Get
    Set(value As String)
      ' Trimming happens before the comparison, so setting " Alpha " over "Alpha" counts as no
      ' change. Null and empty values are stored as given.
      If Not String.IsNullOrEmpty(value) Then value = value.Trim
      If String.Equals(Me.m_Name, value) Then Exit Property
      Me.m_Name = value
      ' Validation runs on the stored, trimmed value before listeners are notified.
      Me.ValidateStringProperty(NameDescriptor, Me.Name)
      Me.OnPropertyChanged(NameDescriptor)
    End Set
  End Property


  Protected Overrides ReadOnly Property DatabaseTableName As String
    Get
      Return CRITICAL_PATH_SET_DATABASE_TABLE
    End Get
  End Property

  ''' <summary>
  ''' Every service referenced by a loaded row must be present in loadedServices.
  ''' </summary>
  Public Shared Function Load(loadedServices As List(Of Service), sqlConn As System.Data.SqlClient.SqlConnection, Optional sqlTrans As System.Data.SqlClient.SqlTransaction = Nothing) As List(Of CriticalPathSet)
    Return GetLoadBuilder3g(loadedServices).Load(sqlConn, sqlTrans)
  End Function

  Public Shared Function GetLoadBuilder3g(services As List(Of Service)) As SqlLoadBuilderWithContext(Of CriticalPathSet)
    Dim L As SqlLoadBuilderWithContext(Of CriticalPathSet) = OnSiteBusinessEntityBaseWithSavePattern.GetLoadBuilder3G(Of CriticalPathSet)()

    L.DatabaseTable = CRITICAL_PATH_SET_DATABASE_TABLE

    ' The factory uses the private constructor, and the key column fills Element1 of the Guid data
    ' key.
    L.GetAndSetEntityFactory(Of Guid)(Function() New CriticalPathSet(), False).AddDataKeyElement(Of Guid)(CriticalPathSetIDDescriptor, Sub(x, valueFromDatabase) x.Element1 = valueFromDatabase)
    ' Columns write fields directly and bypass the setters, so loading triggers no validation and
    ' no change notification.
    L.AddColumn(Of String, CriticalPathSet)(NameDescriptor, Sub(x, valueFromDatabase) x.m_Name = valueFromDatabase)
    ' ToDictionary throws on duplicate primary keys. The lambdas below capture this dictionary, so
    ' a row whose service ID is not in it throws KeyNotFoundException when it is read.
    Dim servicesByPrimaryKey As Dictionary(Of Guid, Service) = services.ToDictionary(Function(s) s.PrimaryKey)
    L.AddColumn(Of Guid, CriticalPathSet)(StartServiceDescriptor, Sub(x, valueFromDatabase) x.m_StartService = servicesByPrimaryKey(valueFromDatabase))
    L.AddColumn(Of Guid, CriticalPathSet)(EndServiceDescriptor, Sub(x, valueFromDatabase) x.m_EndService = servicesByPrimaryKey(valueFromDatabase))

    Return L.GetSelf
  End Function

  Protected Overrides Function GetSaveBuilder() As SqlBuilder
    Dim S As SqlBuilder = MyBase.GetSaveBuilder()
    ' Both services must be non-null here, because their primary keys are read.
    ' IsBusinessRuleCompliant refuses Save otherwise.
    S.AddColumn(CriticalPathSetIDDescriptor, Me.CriticalPathSetID).IsPrimaryKeyColumn = True
    S.AddColumn(StartServiceDescriptor, Me.StartService.PrimaryKey)
    S.AddColumn(EndServiceDescriptor, Me.EndService.PrimaryKey)
    S.AddColumn(NameDescriptor, Me.Name)

    Return S.GetSelf
  End Function

  Protected Overrides Function IsBusinessRuleCompliant(permissionAssister As PermissionAssister) As Boolean
    If Not MyBase.IsBusinessRuleCompliant(permissionAssister) Then Return False
    If permissionAssister.PermissionRequest.HasFlag(PermissionRequestEnum.Save) Then
      ' Save is refused when either service is missing or when connectivity is offline.
      If Me.StartService Is Nothing Or Me.EndService Is Nothing Then Return False
      If OnSiteBusinessEntityBase.Connectivity.IsOffline Then Return False
    End If
    ' Delete, undelete and purge are refused only while offline, and they do not require the
    ' services.
    If permissionAssister.PermissionRequest.HasFlag(PermissionRequestEnum.Delete) Or permissionAssister.PermissionRequest.HasFlag(PermissionRequestEnum.Undelete) Or permissionAssister.PermissionRequest.HasFlag(PermissionRequestEnum.Purge) Then
      If OnSiteBusinessEntityBase.Connectivity.IsOffline Then Return False
    End If
    Return True
  End Function


  Public Overrides Sub Validate()
    MyBase.Validate()
    Me.ValidateStringProperty(NameDescriptor, Me.Name)
  End Sub

  ''' <summary>
  ''' Reports created-by and created-on as used for any intent and defers every other descriptor to
  ''' the base class.
  ''' </summary>
  Protected Shared Shadows Function IsPropertyUsedInClass(propertyDescriptor As BusinessEntityPropertyDescriptor, intent As BusinessEntityBase.IsPropertyUsedIntentEnum) As Boolean
    If propertyDescriptor Is OnSiteBusinessEntityBaseWithSavePattern.CreatedByDescriptor Then
      Return True
    ElseIf propertyDescriptor Is OnSiteBusinessEntityBaseWithSavePattern.CreatedOnDescriptor Then
      Return True
    End If

    Return OnSiteBusinessEntityBaseWithSavePattern.IsPropertyUsedInClass(propertyDescriptor, intent)
  End Function

  ''' <summary>
  ''' The sorter is held weakly, so the collector can reclaim it and it is rebuilt when next
  ''' requested.
  ''' </summary>
  Private Shared SortByNameAscending As WeakReference

  'This SortingSupportor allows you to sort the List(Of CriticalPathSet) easily via List.Sort(CriticalPathSet.GetSortByNameAscending).
  'The SortingSupportor is cached (assigned to SortByNameAscending) in a weak-reference to improve performance.
  Public Shared Function GetSortByNameAscending() As SortingSupporter(Of CriticalPathSet)
    ' CompareExchange installs a single WeakReference even if threads race. A losing thread's
    ' instance is discarded.
    If SortByNameAscending Is Nothing Then Interlocked.CompareExchange(SortByNameAscending, New WeakReference(Nothing), Nothing)
    Dim result As SortingSupporter(Of CriticalPathSet) = DirectCast(SortByNameAscending.Target, SortingSupporter(Of CriticalPathSet))
    If result Is Nothing Then
      ' Runs when nothing is cached or the cached sorter was collected, and builds an ascending
      ' sort on Name.
      result = SortingSupporter(Of CriticalPathSet).Create(NameDescriptor.Name, System.ComponentModel.ListSortDirection.Ascending)
      result = StoreUnlessCached(SortByNameAscending, result)
    End If
    Return result
  End Function


End Class
