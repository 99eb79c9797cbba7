' Represents one submission of stoppage requests for a set of jobs. It holds a stoppage reason,
' the requesting user, a date range, a note and a status. New groups come from
' CreateNewJobStoppageRequestGroup, and stored groups come from the load builder. The reason, the
' user and the child requests are late loaded on first access. The status is the stored column
' value until the children are loaded, and from then on it is derived from the children's
' statuses. Saving writes the group's columns, saves the child requests as dependencies and runs a
' post-save insert into OfflineSyncLog.
Imports System.ComponentModel
Imports System.Linq.Expressions
Imports System.Threading
Imports System.Text
Imports System.Text.RegularExpressions
Imports FenvoRix.Foundation
Imports System.Data.SqlClient

<ClassPermissionToken(PermissionCodeEnum.SaveJobStoppage)>
Public Class JobStoppageRequestGroup
    Inherits OnSiteBusinessEntityBaseWithSavePattern

    'OVERVIEW
    '- One entity per stoppage submitters action, Eg: Select Job et. al. and Submit
    '- Has many stoppage requests

#Region "Property Descriptors"
    ''' <summary>
    ''' Each descriptor is built from a lambda that selects its property. The same descriptor is
    ''' used for change notification, late loading, load and save columns, and the status filters in
    ''' Load and PendingRequestsExists.
    ''' </summary>
    Public Shared ReadOnly JobStoppageRequestGroupIDDescriptor As BusinessEntityPropertyDescriptor = BusinessEntityPropertyDescriptor.GetPropertyDescriptor(Of JobStoppageRequestGroup, Guid)(Function(jsr) jsr.JobStoppageRequestGroupID)
    Public Shared ReadOnly StoppageRequestsDescriptor As BusinessEntityPropertyDescriptor = BusinessEntityPropertyDescriptor.GetPropertyDescriptor(Of JobStoppageRequestGroup, BusinessEntityCollection(Of JobStoppageRequest))(Function(jsr) jsr.StoppageRequests)
    Public Shared ReadOnly StoppageReasonDescriptor As BusinessEntityPropertyDescriptor = BusinessEntityPropertyDescriptor.GetPropertyDescriptor(Of JobStoppageRequestGroup, Service)(Function(jsr) jsr.StoppageReason)
    Public Shared ReadOnly RequestingUserDescriptor As BusinessEntityPropertyDescriptor = BusinessEntityPropertyDescriptor.GetPropertyDescriptor(Of JobStoppageRequestGroup, User)(Function(jsr) jsr.RequestingUser)
    Public Shared ReadOnly StartDateDescriptor As BusinessEntityPropertyDescriptor = BusinessEntityPropertyDescriptor.GetPropertyDescriptor(Of JobStoppageRequestGroup, DateTime)(Function(jsr) jsr.StartDate)
    Public Shared ReadOnly EndDateDescriptor As BusinessEntityPropertyDescriptor = BusinessEntityPropertyDescriptor.GetPropertyDescriptor(Of JobStoppageRequestGroup, DateTime)(Function(jsr) jsr.EndDate)
    Public Shared ReadOnly NoteDescriptor As BusinessEntityPropertyDescriptor = BusinessEntityPropertyDescriptor.GetPropertyDescriptor(Of JobStoppageRequestGroup, String)(Function(jsr) jsr.Note)
    Public Shared ReadOnly RequestGroupStatusDescriptor As BusinessEntityPropertyDescriptor = BusinessEntityPropertyDescriptor.GetPropertyDescriptor(Of JobStoppageRequestGroup, StoppageRequestGroupStatus)(Function(jsr) jsr.RequestGroupStatus)

#End Region

    ''' <summary>
    ''' Instances come only from CreateNewJobStoppageRequestGroup or from the load builder's entity
    ''' factory.
    ''' </summary>
    Private Sub New()
    End Sub

    ''' <summary>
    ''' Builds a single-element Guid key from JobStoppageRequestGroupID. For an unsaved group,
    ''' reading that property is what generates the Guid.
    ''' </summary>
    Protected Overrides Function GetNewDataKey() As DataKey
        Dim dataKey As DataKey(Of Guid) = New DataKey(Of Guid)
        dataKey.Element1 = dataKey.GetNewElement(JobStoppageRequestGroupIDDescriptor, JobStoppageRequestGroupID)
        Return dataKey
    End Function

    Private m_JobStoppageRequestGroupID As Guid?
    <BusinessEntityPropertyDescriptor(SqlDbType.UniqueIdentifier)>
    Public ReadOnly Property JobStoppageRequestGroupID As Guid
        Get
            ' A loaded group takes its id from its data key, while a new group gets a fresh Guid.
            ' The value is cached, so repeated reads and the save key always agree.
            If m_JobStoppageRequestGroupID Is Nothing Then m_JobStoppageRequestGroupID = If(IsDataKeyInitialised(), GetDataKey(Of Guid)().Element1.Value, Guid.NewGuid)
            Return m_JobStoppageRequestGroupID.Value
        End Get
    End Property

    Private m_StoppageRequests As JobStoppageRequestColleciton
    <BusinessEntityPropertyDescriptor>
    Public ReadOnly Property StoppageRequests As BusinessEntityCollection(Of JobStoppageRequest)
        Get
            ' Reading the collection triggers the child late load on the default connection, so it
            ' can hit the database.
            EnsureJobStoppageRequestsAreLateLoaded()
            Return m_StoppageRequests
        End Get
    End Property

    Private m_StoppageReason As Service
    Private m_StoppageReasonID As Guid
    <BusinessEntityPropertyDescriptor(SqlDbType.UniqueIdentifier, DatabaseColumnName:="StoppageReasonID")>
    Public ReadOnly Property StoppageReason As Service
        Get
            ' After a load, only m_StoppageReasonID is known, so the Service is fetched on first
            ' access. CreateNewJobStoppageRequestGroup sets the object directly, so no fetch
            ' happens for a new group. First throws if no loaded service has the matching primary
            ' key.
            If m_StoppageReason Is Nothing Then
                Dim loadOpts As Service.ServiceLoadOptions = New Service.ServiceLoadOptions With
                    {.ServiceID = m_StoppageReasonID}
                LateLoadHelper.EnsureObjectIsLateLoaded(Me,
                                                        Function(sqlConn As SqlConnection, sqlTrans As SqlTransaction, token As CancellationToken) As Service
                                                            Return Service.Load(loadOpts, sqlConn, sqlTrans).First(Function(s As Service) s.PrimaryKey = m_StoppageReasonID)
                                                        End Function, m_StoppageReason, StoppageReasonDescriptor, Connectivity.GetConnection)
            End If
            Return m_StoppageReason
        End Get
    End Property

    Private m_RequestingUser As User
    Private m_RequestingUserID As Guid
    <BusinessEntityPropertyDescriptor(SqlDbType.UniqueIdentifier, DatabaseColumnName:="RequestingUserID")>
    Public ReadOnly Property RequestingUser As User
        Get
            If m_RequestingUser Is Nothing Then
                LateLoadHelper.EnsureObjectIsLateLoaded(Me,
                                                        Function(sqlConn As SqlConnection, sqlTrans As SqlTransaction, token As CancellationToken) As User
                                                            ' Searches User.AllUsers rather than querying
                                                            ' through the supplied connection. First throws if
                                                            ' no user has the stored id.
                                                            Return User.AllUsers.First(Function(u) u.UserID = m_RequestingUserID)
                                                        End Function, m_RequestingUser, RequestingUserDescriptor, Connectivity.GetConnection)
            End If
            Return m_RequestingUser
        End Get
    End Property

    Private m_StartDate As DateTime
    <BusinessEntityPropertyDescriptor(SqlDbType.DateTime)>
    Public Property StartDate As DateTime
        Get
            Return m_StartDate
        End Get
        Set(value As DateTime)
            ' Only a real change raises notification, and validation is suspended for it.
            If Not Object.Equals(value, m_StartDate) Then
                m_StartDate = value
                OnPropertyChanged(StartDateDescriptor, PropertyChangeBehaviourEnum.SuspendValidation)
            End If
        End Set
    End Property

    Private m_EndDate As DateTime
    <BusinessEntityPropertyDescriptor(SqlDbType.DateTime)>
    Public Property EndDate As DateTime
        Get
            Return m_EndDate
        End Get
        Set(value As DateTime)
            If Not Object.Equals(value, m_EndDate) Then
                m_EndDate = value
                OnPropertyChanged(EndDateDescriptor, PropertyChangeBehaviourEnum.SuspendValidation)
            End If
        End Set
    End Property

    Private m_Note As String
    <BusinessEntityPropertyDescriptor(SqlDbType.NVarChar, MaxLength:=250, IsNullable:=True)>
    Public Property Note As String
        Get
            Return m_Note
        End Get
        Set(value As String)
            ' Non-empty values are trimmed before the comparison, so " x " assigned over "x"
            ' raises no change. Null and empty strings are kept exactly as given.
            If Not String.IsNullOrEmpty(value) Then value = value.Trim
            If Not Object.Equals(value, m_Note) Then
                m_Note = value
                OnPropertyChanged(NoteDescriptor, PropertyChangeBehaviourEnum.SuspendValidation)
                ValidateStringProperty(NoteDescriptor, Note)
            End If
        End Set
    End Property

    Private m_RequestGroupStatus As StoppageRequestGroupStatus?
    <BusinessEntityPropertyDescriptor(SqlDbType.Int)>
    Public ReadOnly Property RequestGroupStatus As StoppageRequestGroupStatus
        Get

            ' This reads the field rather than the property, so it does not trigger a late load.
            ' Unloaded children mean the stored column value is returned, which is Pending (0)
            ' when none was set. With children loaded, any Pending request gives Pending, all
            ' Accepted gives Accepted, all Rejected gives Rejected, and otherwise PartialAccepted.
            ' For example, Accepted, Rejected, Accepted gives PartialAccepted. An empty collection
            ' gives Accepted, because All is true for an empty sequence.
            If m_StoppageRequests Is Nothing Then
                Return m_RequestGroupStatus.GetValueOrDefault()
            End If

            If Me.StoppageRequests.Any(Function(sr) sr.RequestStatus = JobStoppageRequest.StoppageRequestStatus.Pending) Then Return StoppageRequestGroupStatus.Pending
            If Me.StoppageRequests.All(Function(sr) sr.RequestStatus = JobStoppageRequest.StoppageRequestStatus.Accepted) Then Return StoppageRequestGroupStatus.Accepted
            If Me.StoppageRequests.All(Function(sr) sr.RequestStatus = JobStoppageRequest.StoppageRequestStatus.Rejected) Then Return StoppageRequestGroupStatus.Rejected
            Return StoppageRequestGroupStatus.PartialAccepted
        End Get
    End Property


    ''' <summary>
    ''' Not covered by any descriptor, and neither loaded nor saved by this class.
    ''' </summary>
    Public Property RequestedStoppageType As JobActivity.StoppageTypeEnum

    ''' <summary>
    ''' Assigns the reason and user objects directly, leaving their id fields unset; saving reads
    ''' the ids from the objects. One child request is created per job, so an empty jobs sequence
    ''' gives an empty collection.
    ''' </summary>
    Public Shared Function CreateNewJobStoppageRequestGroup(jobs As IEnumerable(Of Job), stoppageReason As Service, requestingUser As User) As JobStoppageRequestGroup
        Dim jsr As JobStoppageRequestGroup = New JobStoppageRequestGroup
        jsr.m_StoppageReason = stoppageReason
        jsr.m_RequestingUser = requestingUser
        jsr.m_StoppageRequests = New JobStoppageRequestColleciton(jsr)
        jsr.m_StoppageRequests.AddRange(jobs.Select(Function(j) JobStoppageRequest.CreateNewJobStoppageRequest(jsr, j)))
        Return jsr
    End Function


#Region "Database"

    Public Const JOB_STOPPAGE_REQUEST_GROUP_DATABASE_TABLE As String = "JobStoppageRequestGroup"
    Protected Overrides ReadOnly Property DatabaseTableName As String
        Get
            Return JOB_STOPPAGE_REQUEST_GROUP_DATABASE_TABLE
        End Get
    End Property
    ''' <summary>
    ''' Loads the child requests if they are not yet loaded, using sqlConn and sqlTrans when they
    ''' are supplied. When the helper returns True, the stored status is compared with the newly
    ''' derived one, and a change is raised so a stale stored status gets saved. If
    ''' m_RequestGroupStatus is Nothing, the comparison yields Nothing, which If treats as False, so
    ''' no change is raised.
    ''' </summary>
    Public Sub EnsureJobStoppageRequestsAreLateLoaded(Optional sqlConn As SqlConnection = Nothing, Optional sqlTrans As SqlTransaction = Nothing)
        If LateLoadHelper.EnsureCollectionIsLateLoaded(Me,
                                                   Function(conn As SqlConnection, trans As SqlTransaction, token As CancellationToken)
                                                       Return JobStoppageRequest.Load(Me, conn, trans)
                                                   End Function, m_StoppageRequests, Function() New JobStoppageRequestColleciton(Me),
                                                   StoppageRequestsDescriptor, Connectivity.GetConnection, sqlConn:=sqlConn, sqlTrans:=sqlTrans) Then
            If m_RequestGroupStatus <> RequestGroupStatus Then
                OnPropertyChanged(RequestGroupStatusDescriptor, PropertyChangeBehaviourEnum.SuspendValidationAndLateLoadable)
            End If

        End If
    End Sub

    ''' <summary>
    ''' Fills the placeholders in the query text. Status value 0 is
    ''' StoppageRequestGroupStatus.Pending, the first enum member. COUNT(*) over the FROM-less
    ''' select gives 1 when a pending group row exists and 0 otherwise.
    ''' </summary>
    Public Shared Function PendingRequestsExists(sqlConn As SqlConnection, Optional sqlTrans As SqlTransaction = Nothing) As Boolean
        Dim query As StringBuilder = New StringBuilder(128)
        query.AppendLine("SELECT COUNT(*) WHERE EXISTS(SELECT TOP 1 NULL FROM <Table> WHERE <RequestStatus> = <Value>)")
        query.Replace("<Table>", JOB_STOPPAGE_REQUEST_GROUP_DATABASE_TABLE)
        query.Replace("<RequestStatus>", RequestGroupStatusDescriptor.DatabaseColumnName)
        query.Replace("<Value>", 0.ToString)
        Using cmd As New SqlCommand(query.ToString, sqlConn, sqlTrans)
            Return CInt(cmd.ExecuteScalar) <> 0
        End Using
    End Function

    ''' <summary>
    ''' Stored as Int in declared order, 0 to 3. Load casts the stored integer back and
    ''' PendingRequestsExists relies on Pending being 0, so reordering these members changes stored
    ''' meanings.
    ''' </summary>
    Public Enum StoppageRequestGroupStatus
        Pending
        Rejected
        PartialAccepted
        Accepted
    End Enum

    ''' <summary>
    ''' Values are written straight into private fields, bypassing the setters, so loading raises no
    ''' change notifications. Only the reason and user ids are read; their objects late-load later.
    ''' </summary>
    Public Shared Function GetLoadBuilder() As SqlLoadBuilderWithContext(Of JobStoppageRequestGroup)
        Dim lb As SqlLoadBuilderWithContext(Of JobStoppageRequestGroup) = GetLoadBuilder3G(Of JobStoppageRequestGroup)()
        lb.DatabaseTable = JOB_STOPPAGE_REQUEST_GROUP_DATABASE_TABLE

        lb.GetAndSetEntityFactory(Of Guid)(Function() New JobStoppageRequestGroup, False).AddDataKeyElement(Of Guid)(JobStoppageRequestGroupIDDescriptor, Sub(dataKey, valueFromDatabase) dataKey.Element1 = valueFromDatabase)
        lb.AddColumn(Of Guid, JobStoppageRequestGroup)(StoppageReasonDescriptor, Sub(jsr, valueFromDatabase) jsr.m_StoppageReasonID = valueFromDatabase)
        lb.AddColumn(Of Guid, JobStoppageRequestGroup)(RequestingUserDescriptor, Sub(jsr, valueFromDatabase) jsr.m_RequestingUserID = valueFromDatabase)
        lb.AddColumn(Of DateTime, JobStoppageRequestGroup)(EndDateDescriptor, Sub(jsr, valueFromDatabase) jsr.m_EndDate = valueFromDatabase)
        lb.AddColumn(Of DateTime, JobStoppageRequestGroup)(StartDateDescriptor, Sub(jsr, valueFromDatabase) jsr.m_StartDate = valueFromDatabase)
        lb.AddColumn(Of String, JobStoppageRequestGroup)(NoteDescriptor, Sub(jsr, valueFromDatabase) jsr.m_Note = valueFromDatabase)
        lb.AddColumn(Of Integer, JobStoppageRequestGroup)(RequestGroupStatusDescriptor, Sub(jsr, valueFromDatabase) jsr.m_RequestGroupStatus = CType(valueFromDatabase, StoppageRequestGroupStatus))
        Return lb.GetSelf

    End Function

    Protected Overrides Function GetSaveBuilder() As SqlBuilder
        ' Reading StoppageReason may late-load it. The guard throws before any column is added.
        If StoppageReason Is Nothing Then
            Throw New NullReferenceException("StoppageReason cannot be nothing when persisting the Request Group.")
        End If

        Dim sb As SqlBuilder = MyBase.GetSaveBuilder
        sb.AddColumn(JobStoppageRequestGroupIDDescriptor, JobStoppageRequestGroupID).IsPrimaryKeyColumn = True
        sb.AddColumn(StoppageReasonDescriptor, StoppageReason.PrimaryKey)
        sb.AddColumn(RequestingUserDescriptor, RequestingUser.UserID)
        sb.AddColumn(EndDateDescriptor, EndDate)
        sb.AddColumn(StartDateDescriptor, StartDate)
        sb.AddColumn(NoteDescriptor, Note).SaveStringEmptyOrWhiteSpaceAsNull = True
        ' Status is passed as a lambda, so the derived property is read when the builder invokes
        ' it, not here.
        sb.AddColumn(Of StoppageRequestGroupStatus)(RequestGroupStatusDescriptor, Function() RequestGroupStatus)

        ' Runs with the same connection and transaction as the save, recording a reference to this
        ' group in OfflineSyncLog.
        sb.AddPostSaveFunction(Function(sqlConn As SqlConnection, sqlTrans As SqlTransaction) As Integer
                                   Return OfflineSyncLog.InsertCreatedJobStoppageRequestGroupReference(Me, sqlConn, sqlTrans)
                               End Function)


        Return sb.GetSelf
    End Function


#End Region

    ''' <summary>
    ''' When requestGroupStatus is Nothing, no filter is added and every group is loaded.
    ''' </summary>
    Public Shared Function Load(sqlConn As SqlConnection,
                                    Optional sqlTrans As SqlTransaction = Nothing,
                                    Optional requestGroupStatus As StoppageRequestGroupStatus? = Nothing) As List(Of JobStoppageRequestGroup)
        Dim lb As SqlLoadBuilderWithContext(Of JobStoppageRequestGroup) = GetLoadBuilder()
        If requestGroupStatus IsNot Nothing Then lb.WhereBuilder.Where(RequestGroupStatusDescriptor, Op.Equals, requestGroupStatus.Value)
        Return lb.Load(sqlConn, sqlTrans)
    End Function

    Protected Overrides Function SaveDependencies(sqlConn As SqlConnection, Optional sqlTrans As SqlTransaction = Nothing) As Integer
        ' Adds the base count to the count of saved child requests. Reading StoppageRequests
        ' late-loads the children of a stored group first.
        Return MyBase.SaveDependencies(sqlConn, sqlTrans) + SaveEntities(Of JobStoppageRequest)(Me.StoppageRequests, sqlConn, sqlTrans)
    End Function

    ''' <summary>
    ''' Repeats the Note check that the setter runs, so values set through the load builder are also
    ''' validated.
    ''' </summary>
    Public Overrides Sub Validate()
        MyBase.Validate()
        ValidateStringProperty(NoteDescriptor, Note)
    End Sub

    ''' <summary>
    ''' Shadows the base shared method: CreatedOn is reported as used, and every other descriptor
    ''' defers to the base class.
    ''' </summary>
    Protected Shared Shadows Function IsPropertyUsedInClass(propertyDescriptor As BusinessEntityPropertyDescriptor, intent As IsPropertyUsedIntentEnum) As Boolean
        If propertyDescriptor Is OnSiteBusinessEntityBaseWithSavePattern.CreatedOnDescriptor Then
            Return True
        Else
            Return OnSiteBusinessEntityBaseWithSavePattern.IsPropertyUsedInClass(propertyDescriptor, intent)
        End If
    End Function

    ''' <summary>
    ''' Holds the group through a WeakReference, so the collection does not keep its group alive.
    ''' </summary>
    Private Class JobStoppageRequestColleciton
        Inherits BusinessEntityCollection(Of JobStoppageRequest)

        Private m_WeakJobStoppageRequestGroup As WeakReference

        Public Sub New(jobStoppageRequestGroup As JobStoppageRequestGroup)
            m_WeakJobStoppageRequestGroup = New WeakReference(jobStoppageRequestGroup)
        End Sub
        ''' <summary>
        ''' Every list change re-raises the group's status change, since the derived status may now
        ''' differ.
        ''' </summary>
        Protected Overrides Sub OnListChanged(e As System.ComponentModel.ListChangedEventArgs)
            MyBase.OnListChanged(e)
            ' Target is Nothing once the group has been collected, in which case nothing is
            ' raised.
            Dim jsr As JobStoppageRequestGroup = CType(m_WeakJobStoppageRequestGroup.Target, JobStoppageRequestGroup)
            If jsr IsNot Nothing Then jsr.OnPropertyChanged(RequestGroupStatusDescriptor, PropertyChangeBehaviourEnum.SuspendValidation)
        End Sub

    End Class

End Class
