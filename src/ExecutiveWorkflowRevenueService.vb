' Holds one revenue service row of an executive workflow revenue report, stored in its own table
' under a Guid key and linked to its parent through the parent report's ReportID. Instances come
' from the loader's factory, which sets the parent afterwards from the loaded column, or from a
' constructor given a parent and optionally an item to copy from. GetSaveBuilder and
' GetLoadBuilder map the same ID and parent columns, so they must change together. The
' GetRevenueActivity overloads share one private path that runs a supplied search and wraps the
' matching job activity with this service.
Imports FenvoRix.Foundation

Public Class ExecutiveWorkflowRevenueService
    Inherits ExecutiveWorkflowRevenueServiceBase

#Region " Member Variables "

    ''' <summary>
    ''' Filled on first read of ExecutiveWorkflowRevenueServiceID and never reset afterwards.
    ''' </summary>
    Private m_ExecutiveWorkflowRevenueServiceID As Guid?
    ''' <summary>
    ''' Set by the public constructors, or for loaded rows by the column setter in GetLoadBuilder;
    ''' saving and the Sequence rule dereference it.
    ''' </summary>
    Private m_ParentWorkflowRevenueReport As ExecutiveWorkflowRevenueReport

#End Region

#Region " Constructors "

    ''' <summary>
    ''' Used by the load factory, which assigns the parent from the database column after
    ''' construction.
    ''' </summary>
    Private Sub New()
        ' Used for populating list of children from database
    End Sub

    Public Sub New(parentWorkflowRevenueReport As ExecutiveWorkflowRevenueReport)
        m_ParentWorkflowRevenueReport = parentWorkflowRevenueReport
    End Sub

    ''' <summary>
    ''' Unlike Copy, this carries over Sequence as well as the service and percentage.
    ''' </summary>
    Public Sub New(parentWorkflowRevenueREport As ExecutiveWorkflowRevenueReport, serviceSetItemToCopyFrom As RevenueReportServiceSetItem)
        Me.New(parentWorkflowRevenueREport)
        Me.Sequence = serviceSetItemToCopyFrom.Sequence
        Me.ReferencedService = serviceSetItemToCopyFrom.ReferencedService
        Me.RevenuePercentage = serviceSetItemToCopyFrom.RevenuePercentage
    End Sub

#End Region

#Region " BusinessEntityBase Overrides "

    ''' <summary>
    ''' The key's Guid comes from ExecutiveWorkflowRevenueServiceID, so on a new entity reading it
    ''' here creates and caches the ID that will later be saved.
    ''' </summary>
    Protected Overrides Function GetNewDataKey() As DataKey
        Dim newDataKey = New DataKey(Of Guid)()
        newDataKey.Element1 = newDataKey.GetNewElement(ExecutiveWorkflowRevenueServiceIDDescriptor, ExecutiveWorkflowRevenueServiceID)
        Return newDataKey
    End Function

#End Region

#Region " Business Entity Properties & Methods "

    Public Shared ReadOnly ExecutiveWorkflowRevenueServiceIDDescriptor As BusinessEntityPropertyDescriptor = _
            BusinessEntityPropertyDescriptor.GetPropertyDescriptor(Of ExecutiveWorkflowRevenueService, Guid)(Function(x) x.ExecutiveWorkflowRevenueServiceID)

    <BusinessEntityPropertyDescriptor(SqlDbType.UniqueIdentifier)>
    Public ReadOnly Property ExecutiveWorkflowRevenueServiceID() As Guid
        Get
            ' Resolution order is cached value, then the key loaded from the database, then a
            ' fresh Guid; caching keeps the key and the saved ID equal.
            If Not m_ExecutiveWorkflowRevenueServiceID.HasValue Then
                If IsDataKeyInitialised() Then
                    m_ExecutiveWorkflowRevenueServiceID = GetDataKey(Of Guid)().Element1.Value
                Else
                    m_ExecutiveWorkflowRevenueServiceID = Guid.NewGuid()
                End If
            End If
            Return m_ExecutiveWorkflowRevenueServiceID.Value
        End Get
    End Property

    Public Shared ReadOnly ParentWorkflowRenveueReportDescriptor As BusinessEntityPropertyDescriptor = BusinessEntityPropertyDescriptor.GetPropertyDescriptor(Of ExecutiveWorkflowRevenueService, ExecutiveWorkflowRevenueReport)(Function(x) x.ParentWorkflowRenveueReport)

    ''' <summary>
    ''' The column holds the ReportID of the parent's ParentWorkflowReport, not an ID of the revenue
    ''' report itself; Save and Load both use that value.
    ''' </summary>
    <BusinessEntityPropertyDescriptor(SqlDbType.UniqueIdentifier, IsForeignKey:=True, DatabaseColumnName:="ParentWorkflowRenveueReportID")>
    Public ReadOnly Property ParentWorkflowRenveueReport() As ExecutiveWorkflowRevenueReport
        Get
            Return m_ParentWorkflowRevenueReport
        End Get
    End Property

    Public Shared Sub CopyRevenueServices(sourceServices As ExecutiveWorkflowRevenueServiceCollection, parentRevenueReport As ExecutiveWorkflowRevenueReport)
        ' Sorting by Sequence first means the copies are appended in source order even though Copy
        ' does not carry Sequence; the query is deferred and runs inside AddRange.
        Dim revenueServicesToAdd = From workflowRevenueService In sourceServices Order By workflowRevenueService.Sequence Select workflowRevenueService.Copy(parentRevenueReport)
        parentRevenueReport.RevenueServices.AddRange(revenueServicesToAdd)
    End Sub

    Public Function Copy(forRevenueReport As ExecutiveWorkflowRevenueReport) As ExecutiveWorkflowRevenueService
        ' Sequence is left at whatever the base class gives a new entity.
        Dim newRevenueService = New ExecutiveWorkflowRevenueService(forRevenueReport) With {.ReferencedService = Me.ReferencedService, .RevenuePercentage = Me.RevenuePercentage}
        Return newRevenueService.GetSelf()
    End Function

    Public Function GetRevenueActivity(jobToSearch As Job) As ExecutiveWorkflowRevenueActivity
        ' Takes the first job activity whose service is Equivalent to ReferencedService; no match
        ' yields Nothing.
        Return GetRevenueActivity(Function() jobToSearch.Activities.FirstOrDefault(Function(x) x.Service.Equivalent(Me.ReferencedService)))
    End Function

    Public Function GetRevenueActivity(activityDictionary As IDictionary(Of IDataKey, JobActivity)) As ExecutiveWorkflowRevenueActivity
        Return GetRevenueActivity(Function() As JobActivity
                                      Dim activityToReturn As JobActivity = Nothing
                                      ' ReferencedService itself is the key, so the lookup depends
                                      ' on its IDataKey equality; a missing key leaves
                                      ' activityToReturn as Nothing.
                                      activityDictionary.TryGetValue(Me.ReferencedService, activityToReturn)
                                      Return activityToReturn
                                  End Function)
    End Function

    Private Function GetRevenueActivity(searchMethod As Func(Of JobActivity)) As ExecutiveWorkflowRevenueActivity
        Dim jobActivityMatch As JobActivity = searchMethod.Invoke()
        ' A failed search gives Nothing rather than an activity without a job activity.
        If jobActivityMatch Is Nothing Then Return Nothing

        Return New ExecutiveWorkflowRevenueActivity(jobActivityMatch, Me)
    End Function

#End Region

#Region " Table & SQL Settings "

    Public Const EXECUTIVE_WORKFLOW_REVENUE_SERVICE_DATABASE_TABLE As String = "ReportWorkflowRevenueService"

    Protected Overrides ReadOnly Property DatabaseTableName As String
        Get
            Return EXECUTIVE_WORKFLOW_REVENUE_SERVICE_DATABASE_TABLE
        End Get
    End Property

#End Region

#Region " Save "

    Protected Overrides Function GetSaveBuilder() As SqlBuilder
        Dim builder = MyBase.GetSaveBuilder()
        builder.AddColumn(ExecutiveWorkflowRevenueServiceIDDescriptor, Me.ExecutiveWorkflowRevenueServiceID).IsPrimaryKeyColumn = True
        ' Needs both the parent and its ParentWorkflowReport to be set, or this line throws.
        builder.AddColumn(ParentWorkflowRenveueReportDescriptor, Me.ParentWorkflowRenveueReport.ParentWorkflowReport.ReportID)
        Return builder.GetSelf()
    End Function

#End Region

#Region " Load "

    Protected Overloads Shared Function GetLoadBuilder(services As IEnumerable(Of Service), parentWorkflowRevenueReports As IEnumerable(Of ExecutiveWorkflowRevenueReport)) As SqlLoadBuilderWithContext(Of ExecutiveWorkflowRevenueService)
        Dim builder = ExecutiveWorkflowRevenueServiceBase.GetLoadBuilder(Of ExecutiveWorkflowRevenueService)(services)
        builder.DatabaseTable = EXECUTIVE_WORKFLOW_REVENUE_SERVICE_DATABASE_TABLE

        ' Rows are created with the private constructor, and the ID column fills the data key that
        ' ExecutiveWorkflowRevenueServiceID later reads.
        builder.GetAndSetEntityFactory(Function() As ExecutiveWorkflowRevenueService
                                           Return New ExecutiveWorkflowRevenueService()
                                       End Function, False).
            AddDataKeyElement(ExecutiveWorkflowRevenueServiceIDDescriptor, Sub(x, valueFromDatabase) x.Element1 = valueFromDatabase)

        ' ToDictionary throws if two supplied reports share a ReportID, and the lookup below
        ' throws if a row's parent ID is not among the supplied reports.
        Dim reportsById = parentWorkflowRevenueReports.ToDictionary(Function(x) x.ParentWorkflowReport.ReportID)
        Call builder.AddColumn(ParentWorkflowRenveueReportDescriptor, Sub(x As ExecutiveWorkflowRevenueService, valueFromDatabase As Guid) x.m_ParentWorkflowRevenueReport = reportsById(valueFromDatabase))

        Return builder.GetSelf()
    End Function

    Public Overloads Shared Function Load(parentRevenueReport As ExecutiveWorkflowRevenueReport, sqlConn As SqlClient.SqlConnection, Optional sqlTrans As SqlClient.SqlTransaction = Nothing) As List(Of ExecutiveWorkflowRevenueService)
        ' All services are loaded so the base loader can resolve each row's service, while the
        ' Where clause limits rows to this parent.
        Dim builder = GetLoadBuilder(Service.Load(sqlConn, sqlTrans), {parentRevenueReport})
        builder.WhereBuilder.Where(ExecutiveWorkflowRevenueService.ParentWorkflowRenveueReportDescriptor, Op.Equals, parentRevenueReport.ParentWorkflowReport.ReportID)
        Return builder.Load(sqlConn, sqlTrans)
    End Function

#End Region

#Region " Validation "

    Public Overrides Sub Validate()
        MyBase.Validate()
        Me.ValidateService()
        Call Me.ValidateDecimalProperty(ExecutiveWorkflowRevenueServiceBase.RevenuePercentageDescriptor, Me.RevenuePercentage, True)
        Call Me.OnEntityChanged()
    End Sub

    Protected Overrides Function IsBusinessRuleCompliant(permissionAssister As PermissionAssister) As Boolean
        If Not MyBase.IsBusinessRuleCompliant(permissionAssister) Then Return False

        If permissionAssister.PermissionRequest = PermissionRequestEnum.SetValue Then
            Dim propertyAssister = CType(permissionAssister, PropertyPermissionAssister)
            ' The check only runs when Sequence is being set to a value; any other property passes
            ' on the base result.
            If String.Equals(permissionAssister.Name, ExecutiveWorkflowRevenueServiceBase.SequenceDescriptor.Name) And propertyAssister.IsValueSet Then
                Dim currentPropertyValue = DirectCast(propertyAssister.Value, Integer)
                ' The new value must fall within the sequences already in the parent's list: with
                ' siblings at 1, 2 and 3, setting 2 is allowed but 0 or 4 is refused. Min and Max
                ' throw if RevenueServices is empty.
                If (currentPropertyValue < Me.ParentWorkflowRenveueReport.RevenueServices.Min(Function(x) x.Sequence)) Or currentPropertyValue > Me.ParentWorkflowRenveueReport.RevenueServices.Max(Function(x) x.Sequence) Then Return False
            End If
        End If

        Return True
    End Function

#End Region

End Class
