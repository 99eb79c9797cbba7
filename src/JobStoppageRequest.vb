' Links a job to a stoppage request group and records a request status, stored in one table keyed
' by the group ID and the job ID together. New requests come from CreateNewJobStoppageRequest,
' which holds both objects. Loaded requests get their key from the two Guid columns and have their
' navigation fields filled by whichever Load overload ran. Loading by job takes two queries: the
' first reads the requests and groups them by group ID, and the second reads the matching groups
' and attaches each one to its requests. Saving writes both key columns and the status, then
' records the new request in OfflineSyncLog on the same connection and transaction.
Imports System.Collections.Concurrent
Imports System.Data.SqlClient
Imports FenvoRix.Foundation

Public Class JobStoppageRequest
    Inherits OnSiteBusinessEntityBaseWithSavePattern

#Region "Constants"
    ''' <summary>
    ''' Shared by the load builder, DatabaseTableName and the join text built in Load by job, so
    ''' renaming the table means changing only this value.
    ''' </summary>
    Public Const JOB_STOPPAGE_REQUEST_DATABASE_TABLE As String = "JobStoppageRequest"
#End Region

#Region "Constants"
    Public Shared ReadOnly JobStoppageRequestGroupIDDescriptor As BusinessEntityPropertyDescriptor =
       BusinessEntityPropertyDescriptor.GetPropertyDescriptor(Function(jsr As JobStoppageRequest) jsr.JobStoppageRequestGroupID)

    Public Shared ReadOnly JobIDDescriptor As BusinessEntityPropertyDescriptor =
       BusinessEntityPropertyDescriptor.GetPropertyDescriptor(Function(jsr As JobStoppageRequest) jsr.JobID)

    Public Shared ReadOnly JobStoppageRequestDescriptor As BusinessEntityPropertyDescriptor =
       BusinessEntityPropertyDescriptor.GetPropertyDescriptor(Function(jsr As JobStoppageRequest) jsr.Job)

    Public Shared ReadOnly RequestStatusDescriptor As BusinessEntityPropertyDescriptor =
       BusinessEntityPropertyDescriptor.GetPropertyDescriptor(Of JobStoppageRequest, StoppageRequestStatus)(Function(jsr) jsr.RequestStatus)
#End Region

#Region "Properties & Navigation Properties"
    Private m_JobStoppageRequestGroup As JobStoppageRequestGroup

    <BusinessEntityPropertyDescriptor(SqlDbType.UniqueIdentifier)>
    Public ReadOnly Property JobStoppageRequestGroupID() As Guid
        Get
            ' Has no fallback to the data key, so it throws while m_JobStoppageRequestGroup is
            ' unset. Only CreateNewJobStoppageRequest and the two Load overloads set that field.
            Return m_JobStoppageRequestGroup.JobStoppageRequestGroupID
        End Get
    End Property

    <BusinessEntityPropertyDescriptor(SqlDbType.UniqueIdentifier)>
    Public ReadOnly Property JobID() As Guid
        Get
            ' A loaded entity takes JobID from key element two, which is filled from the JobID
            ' column, so reading the ID does not load the Job. A created entity has no key yet and
            ' takes it from the job supplied at creation.
            If IsDataKeyInitialised() Then
                Return GetDataKey(Of Guid, Guid).Element2.Value
            Else
                Return Job.JobID
            End If
        End Get
    End Property

    Public ReadOnly Property JobStoppageRequestGroup As JobStoppageRequestGroup
        Get
            Return m_JobStoppageRequestGroup
        End Get
    End Property

    Private m_Job As Job

    <BusinessEntityPropertyDescriptor(DatabaseColumnName:="JobID")>
    Public ReadOnly Property Job As Job
        Get
            ' On first access the job is loaded shallowly by JobID. An entity that already holds a
            ' job, from creation or from Load by job, keeps that instance.
            EnsureJobIsLateLoaded()
            Return m_Job
        End Get
    End Property

    Private m_RequestStatus As StoppageRequestStatus

    <BusinessEntityPropertyDescriptor(SqlDbType.Int)>
    Public Property RequestStatus As StoppageRequestStatus
        Get
            Return m_RequestStatus
        End Get
        Set(value As StoppageRequestStatus)
            ' Change notification is raised only when the status really changes. Setting the same
            ' value again raises nothing.
            If Not Object.Equals(m_RequestStatus, value) Then
                m_RequestStatus = value
                OnPropertyChanged(RequestStatusDescriptor)
            End If
        End Set
    End Property
#End Region

    ''' <summary>
    ''' Public parameterless constructor used by the entity factory in GetLoadBuilder, which fills
    ''' the data key afterwards.
    ''' </summary>
    Public Sub New()
    End Sub

    Protected Overrides Function GetNewDataKey() As DataKey
        ' Element order is group ID first, then job ID. GetLoadBuilder and the JobID getter, which
        ' reads Element2, rely on this order.
        Dim dataKey As New DataKey(Of Guid, Guid)
        dataKey.Element1 = dataKey.GetNewElement(JobStoppageRequestGroupIDDescriptor, JobStoppageRequestGroupID)
        dataKey.Element2 = dataKey.GetNewElement(JobIDDescriptor, JobID)
        Return dataKey
    End Function

    Public Shared Function CreateNewJobStoppageRequest(stoppageRequestGroup As JobStoppageRequestGroup,
                                                       job As Job) As JobStoppageRequest
        Dim stoppageRequest As New JobStoppageRequest
        ' Fields are set directly, so no change notification fires. GetNewDataKey later builds the
        ' key from these two objects.
        stoppageRequest.m_Job = job
        stoppageRequest.m_JobStoppageRequestGroup = stoppageRequestGroup

        Return stoppageRequest
    End Function

    Protected Overrides ReadOnly Property DatabaseTableName As String
        Get
            Return JOB_STOPPAGE_REQUEST_DATABASE_TABLE
        End Get
    End Property

    Public Sub EnsureJobIsLateLoaded(Optional ByVal sqlConn As SqlConnection = Nothing,
                                     Optional ByVal sqlTrans As SqlTransaction = Nothing)
        ' Passes the optional connection and transaction to the helper, so the job can be loaded
        ' inside a caller's open transaction. The lambda loads the job shallowly using JobID.
        LateLoadHelper.EnsureObjectIsLateLoaded(Me,
                                                Function(sqlcon, sqlTran, token) Job.Load(JobID,
                                                                                          Workflow.LoadTypeEnum.Shallow,
                                                                                          sqlcon,
                                                                                          sqlTran),
                                                m_Job,
                                                JobIDDescriptor,
                                                Connectivity.GetConnection,
                                                sqlConn,
                                                sqlTrans)
    End Sub

    Protected Shared Function GetLoadBuilder() As SqlLoadBuilderWithContext(Of JobStoppageRequest)
        Dim loadBuilder As SqlLoadBuilderWithContext(Of JobStoppageRequest) =
            OnSiteBusinessEntityBaseWithSavePattern.GetLoadBuilder3G(Of JobStoppageRequest)
        loadBuilder.DatabaseTable = JOB_STOPPAGE_REQUEST_DATABASE_TABLE
        ' Each entity comes from the parameterless constructor. Its two-Guid key is filled from
        ' the group ID and JobID columns in the same order as GetNewDataKey.
        With loadBuilder.GetAndSetEntityFactory(Of Guid, Guid)(Function() New JobStoppageRequest, False)
            .AddDataKeyElement(Of Guid)(JobStoppageRequestGroupIDDescriptor, Sub(dataKey, valueFromDatabase) dataKey.Element1 = valueFromDatabase)
            .AddDataKeyElement(Of Guid)(JobIDDescriptor, Sub(dataKey, valueFromDatabase) dataKey.Element2 = valueFromDatabase)
        End With

        ' The stored integer is cast straight to the enum, so 2 becomes Accepted. The field is set
        ' directly, so loading raises no change notification. Callers add the filter and any extra
        ' columns.
        loadBuilder.
            AddColumn(Of Integer, JobStoppageRequest)(RequestStatusDescriptor,
                                                      Sub(jsr, valueFromDatabase) jsr.m_RequestStatus = CType(valueFromDatabase, StoppageRequestStatus))

        Return loadBuilder.GetSelf()
    End Function

    Protected Overrides Function GetSaveBuilder() As SqlBuilder
        Dim saveBuilder As SqlBuilder = MyBase.GetSaveBuilder()

        ' Both Guid columns are marked as primary key columns, which matches the composite data
        ' key. Status is the only other column written.
        saveBuilder.AddColumn(JobIDDescriptor, JobID).IsPrimaryKeyColumn = True
        saveBuilder.AddColumn(JobStoppageRequestGroupIDDescriptor, JobStoppageRequestGroupID).IsPrimaryKeyColumn = True
        saveBuilder.AddColumn(RequestStatusDescriptor, RequestStatus)
        ' Runs after the save, on the same connection and transaction, to record the created
        ' request in OfflineSyncLog.
        saveBuilder.AddPostSaveFunction(Function(sqlConn, sqlTrans)
                                            OfflineSyncLog.InsertCreatedJobStoppageRequestReference(Me, sqlConn, sqlTrans)
                                        End Function)
        Return saveBuilder.GetSelf()
    End Function

    Public Shared Overloads Function Load(job As Job,
                                          sqlConn As SqlConnection,
                                          Optional sqlTrans As SqlTransaction = Nothing) As IEnumerable(Of JobStoppageRequest)
        Dim loadBuilder As SqlLoadBuilderWithContext(Of JobStoppageRequest) = GetLoadBuilder()
        ' Buckets loaded requests by group ID. For example, rows r1 and r2 in group A and r3 in
        ' group B give A→[r1, r2] and B→[r3]. GetOrAdd creates each list the first time its ID
        ' appears.
        Dim jobGroupMapping As New ConcurrentDictionary(Of Guid, List(Of JobStoppageRequest))

        loadBuilder.AddColumn(Of Guid, JobStoppageRequest)(JobIDDescriptor,
                                                           Sub(jsr, valueFromDatabase)
                                                               ' Every row gets the job passed in, so later reads
                                                               ' of Job never trigger a late load.
                                                               jsr.m_Job = job
                                                           End Sub)

        loadBuilder.AddColumn(Of Guid, JobStoppageRequest)(JobStoppageRequestGroupIDDescriptor,
                                                          Sub(jsr, valueFromDatabase)
                                                              jobGroupMapping.GetOrAdd(valueFromDatabase, Function(v) New List(Of JobStoppageRequest)).Add(jsr)
                                                          End Sub)

        loadBuilder.WhereBuilder.Where(JobIDDescriptor, Op.Eq, job.JobID)
        ' The group pass below uses the mapping that is filled while these rows are read, so this
        ' query must run first.
        Dim stoppageRequest As IEnumerable(Of JobStoppageRequest) = loadBuilder.Load(sqlConn, sqlTrans)

        Dim stoppageRequestGroupLoadBuilder As SqlLoadBuilderWithContext(Of JobStoppageRequestGroup) = JobStoppageRequestGroup.GetLoadBuilder
        ' For each group row, its instance is assigned to every request in that group's bucket.
        ' Group IDs that have no bucket are ignored.
        stoppageRequestGroupLoadBuilder.AddColumn(Of Guid, JobStoppageRequestGroup)(JobStoppageRequestGroup.JobStoppageRequestGroupIDDescriptor,
                                                                                   Sub(jsrg, valueFromDatabase)
                                                                                       Dim stoppageRequestList As List(Of JobStoppageRequest) = Nothing
                                                                                       If jobGroupMapping.TryGetValue(valueFromDatabase, stoppageRequestList) Then
                                                                                           stoppageRequestList.ForEach(Sub(srp)
                                                                                                                           srp.m_JobStoppageRequestGroup = jsrg
                                                                                                                       End Sub)
                                                                                       End If
                                                                                   End Sub)

        ' Joins the group table to the request table on group ID, so the job filter below can
        ' narrow the groups to those with a request for this job. A group with several such
        ' requests may come back once per row, and each repeat simply assigns the same group
        ' again.
        stoppageRequestGroupLoadBuilder.DatabaseTableJoinQuery = $"INNER JOIN {JOB_STOPPAGE_REQUEST_DATABASE_TABLE} js ON " &
                                                                                    $"{stoppageRequestGroupLoadBuilder.DatabaseTableAlias}.{JobStoppageRequestGroup.JobStoppageRequestGroupIDDescriptor.DatabaseColumnName} = " &
                                                                                    $"js.{JobStoppageRequestGroupIDDescriptor.DatabaseColumnName}"
        stoppageRequestGroupLoadBuilder.WhereBuilder.Where(JobIDDescriptor, Op.Eq, job.JobID)
        ' The result is discarded. The load runs only for the field assignments made in the column
        ' callback above.
        stoppageRequestGroupLoadBuilder.Load(sqlConn, sqlTrans)

        ' A request whose group is not returned by the second query keeps a null group, and
        ' reading its JobStoppageRequestGroupID then throws.
        Return stoppageRequest
    End Function

    Public Shared Overloads Function Load(jobStoppageRequestGroup As JobStoppageRequestGroup,
                                          sqlConn As SqlConnection,
                                          Optional sqlTrans As SqlTransaction = Nothing) As IEnumerable(Of JobStoppageRequest)

        Dim loadBuilder As SqlLoadBuilderWithContext(Of JobStoppageRequest) = GetLoadBuilder()
        ' One query: every returned request gets the same group instance passed in, and rows are
        ' filtered by that group's ID. Job is not set here, so it loads on first access.
        loadBuilder.AddColumn(Of Guid, JobStoppageRequest)(JobStoppageRequestGroup.JobStoppageRequestGroupIDDescriptor,
                                                          Sub(jsr, valueFromDatabase)
                                                              jsr.m_JobStoppageRequestGroup = jobStoppageRequestGroup
                                                          End Sub)

        loadBuilder.WhereBuilder.Where(JobStoppageRequestGroupIDDescriptor, Op.Eq, jobStoppageRequestGroup.JobStoppageRequestGroupID)
        Return loadBuilder.Load(sqlConn, sqlTrans)
    End Function

    ''' <summary>
    ''' Stored as an integer column: Pending is 0, Rejected is 1 and Accepted is 2. Reordering or
    ''' inserting members would change how existing rows are read.
    ''' </summary>
    Public Enum StoppageRequestStatus
        Pending = 0
        Rejected
        Accepted
    End Enum
End Class
