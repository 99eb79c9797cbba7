' Represents one offline synchronization run for a user as a persisted entity. It records which
' data and file categories move in each direction, the start and end times, a cancellation flag
' and a database state action, and it owns ten step objects that track progress. Shared property
' descriptors tie each property to a column: GetLoadBuilder maps columns onto the private fields,
' and GetSaveBuilder writes them back. Load fetches every event for one user, plus their steps,
' through a batch that first collects the matching IDs into a table variable. Changing the
' direction flags, the state action or the sync group recalculates every step's starting status.
' Save, cancel and end-save then cascade from the event to all ten steps.
Imports System.Collections.Concurrent
Imports FenvoRix.Foundation

Partial Public Class OfflineSyncEvent
  Inherits OnSiteBusinessEntityBaseWithSavePattern

#Region "Class Members"
  ''' <summary>
  ''' Each descriptor is resolved from a property lambda and is then the key for that column in the
  ''' load and save builders, supplying its column name and limits such as MaxLength.
  ''' </summary>
  Public Shared ReadOnly SyncEventIDDescriptor As BusinessEntityPropertyDescriptor = _
    GetPropertyDescriptor(Of OfflineSyncEvent, Guid)(Function(x) x.SyncEventID)
  ''' <summary>
  ''' Stays Nothing until SyncEventID is first read, after which the ID is fixed for the life of the
  ''' object.
  ''' </summary>
  Private m_SyncEventID As Guid?
  ''' <summary>
  ''' When loading, this is filled by looking the row's UserID column up in the user dictionary
  ''' given to GetLoadBuilder; it is not read from the database as an object.
  ''' </summary>
  Private m_User As User
  Public Shared ReadOnly UserDescriptor As BusinessEntityPropertyDescriptor = _
    GetPropertyDescriptor(Of OfflineSyncEvent, User)(Function(x) x.User)
  Public Shared ReadOnly SyncGroupNameDescriptor As BusinessEntityPropertyDescriptor = _
    GetPropertyDescriptor(Of OfflineSyncEvent, String)(Function(x) x.SyncGroupName)
  Private m_SyncGroupName As String
  Public Shared ReadOnly DownloadDataDescriptor As BusinessEntityPropertyDescriptor = _
    GetPropertyDescriptor(Of OfflineSyncEvent, Boolean)(Function(x) x.DownloadData)
  Private m_DownloadData As Boolean
  Public Shared ReadOnly DownloadFilesDescriptor As BusinessEntityPropertyDescriptor = _
    GetPropertyDescriptor(Of OfflineSyncEvent, Boolean)(Function(x) x.DownloadFiles)
  ''' <summary>
  ''' Nullable so that "not stored" can be told apart from False. In this class it is assigned only
  ''' by the load mapping, and while it is Nothing, DownloadFiles derives its value from the file
  ''' filters.
  ''' </summary>
  Private m_DownloadFiles As Boolean?
  Public Shared ReadOnly UploadDataDescriptor As BusinessEntityPropertyDescriptor = _
    GetPropertyDescriptor(Of OfflineSyncEvent, Boolean)(Function(x) x.UploadData)
  Private m_UploadData As Boolean
  Public Shared ReadOnly UploadFilesDescriptor As BusinessEntityPropertyDescriptor = _
    GetPropertyDescriptor(Of OfflineSyncEvent, Boolean)(Function(x) x.UploadFiles)
  ''' <summary>
  ''' Same pattern as m_DownloadFiles: assigned in this class only when loading; Nothing means
  ''' UploadFiles is derived from the file filters.
  ''' </summary>
  Private m_UploadFiles As Boolean?
  Public Shared ReadOnly SyncStartDescriptor As BusinessEntityPropertyDescriptor = _
    GetPropertyDescriptor(Of OfflineSyncEvent, Date)(Function(x) x.SyncStart)
  ''' <summary>
  ''' Both times start at creation time in UTC, so FormattedDuration reads close to zero until an
  ''' end time is set or loaded.
  ''' </summary>
  Private m_SyncStartUTC As Date = Date.UtcNow
  Public Shared ReadOnly SyncEndDescriptor As BusinessEntityPropertyDescriptor = _
    GetPropertyDescriptor(Of OfflineSyncEvent, Date)(Function(x) x.SyncEnd)
  Private m_SyncEndUTC As Date = Date.UtcNow
  Public Shared ReadOnly CancelledDescriptor As BusinessEntityPropertyDescriptor = _
    GetPropertyDescriptor(Of OfflineSyncEvent, Boolean)(Function(x) x.Cancelled)
  Private m_Cancelled As Boolean
  Public Shared ReadOnly DatabaseStateActionDescriptor As BusinessEntityPropertyDescriptor = _
    GetPropertyDescriptor(Of OfflineSyncEvent, DatabaseStateActionEnum)(Function(x) x.DatabaseStateAction)
  ''' <summary>
  ''' Saved as an Int column; zero means no state action, and that makes step 10 Skipped.
  ''' </summary>
  Private m_DatabaseStateAction As DatabaseStateActionEnum
  Public Shared ReadOnly JobDataSyncDescriptor As BusinessEntityPropertyDescriptor = _
    GetPropertyDescriptor(Of OfflineSyncEvent, SyncGroupEntityType.DataSyncFilterEnum)(Function(x) x.JobDataSync)
  Private m_JobDataSync As SyncGroupEntityType.DataSyncFilterEnum
  Public Shared ReadOnly JobFileSyncDescriptor As BusinessEntityPropertyDescriptor = _
    GetPropertyDescriptor(Of OfflineSyncEvent, SyncGroupEntityType.FileSyncFilterEnum)(Function(x) x.JobFileSync)
  Private m_JobFileSync As SyncGroupEntityType.FileSyncFilterEnum
  Public Shared ReadOnly ClientDataSyncDescriptor As BusinessEntityPropertyDescriptor = _
    GetPropertyDescriptor(Of OfflineSyncEvent, SyncGroupEntityType.DataSyncFilterEnum)(Function(x) x.ClientDataSync)
  Private m_ClientDataSync As SyncGroupEntityType.DataSyncFilterEnum
  Public Shared ReadOnly ClientFileSyncDescriptor As BusinessEntityPropertyDescriptor = _
    GetPropertyDescriptor(Of OfflineSyncEvent, SyncGroupEntityType.FileSyncFilterEnum)(Function(x) x.ClientFileSync)
  Private m_ClientFileSync As SyncGroupEntityType.FileSyncFilterEnum
  Public Shared ReadOnly PersonFileSyncDescriptor As BusinessEntityPropertyDescriptor = _
  GetPropertyDescriptor(Of OfflineSyncEvent, SyncGroupEntityType.FileSyncFilterEnum)(Function(x) x.PersonFileSync)
  Private m_PersonFileSync As SyncGroupEntityType.FileSyncFilterEnum
  Public Shared ReadOnly ServiceProviderDataSyncDescriptor As BusinessEntityPropertyDescriptor = _
  GetPropertyDescriptor(Of OfflineSyncEvent, SyncGroupEntityType.DataSyncFilterEnum)(Function(x) x.ServiceProviderDataSync)
  Private m_ServiceProviderDataSync As SyncGroupEntityType.DataSyncFilterEnum
  Public Shared ReadOnly ServiceProviderFileSyncDescriptor As BusinessEntityPropertyDescriptor = _
    GetPropertyDescriptor(Of OfflineSyncEvent, SyncGroupEntityType.FileSyncFilterEnum)(Function(x) x.ServiceProviderFileSync)
  Private m_ServiceProviderFileSync As SyncGroupEntityType.FileSyncFilterEnum

  ''' <summary>
  ''' Each slot is filled lazily by its StepNN property or replaced by LinkSyncEventStepToMe while
  ''' loading; the slot number matches the step number.
  ''' </summary>
  Private m_Step01 As OfflineSyncEventStep
  Private m_Step02 As OfflineSyncEventStep
  Private m_Step03 As OfflineSyncEventStep
  Private m_Step04 As OfflineSyncEventStep
  Private m_Step05 As OfflineSyncEventStep
  Private m_Step06 As OfflineSyncEventStep
  Private m_Step07 As OfflineSyncEventStep
  Private m_Step08 As OfflineSyncEventStep
  Private m_Step09 As OfflineSyncEventStep
  Private m_Step10 As OfflineSyncEventStep

  ''' <summary>
  ''' These flags are read only by the DownloadFiles and UploadFiles getters, and only when no
  ''' stored value was loaded; changing them does not refresh step statuses.
  ''' </summary>
  Private _ShouldSupressFileDownload As Boolean
  Private _ShouldSuppresFileUpload As Boolean

#End Region

  ''' <summary>
  ''' Re-entrancy guards: each is set while the matching cascade to the steps runs, so a nested call
  ''' during that cascade returns without repeating it.
  ''' </summary>
  Private m_CancelingSaveData As Boolean = False
  Private m_EndingSaveData As Boolean = False

#Region "Table Support"

  ''' <summary>
  ''' Used both as the load and save table and as literal text inside the SQL that Load builds.
  ''' </summary>
  Public Const SYNC_EVENT_DATABASE_TABLE As String = "SyncEvent"

#End Region

#Region "Save Pattern"

  ''' <summary>
  ''' The key has a single Guid element taken from SyncEventID, so reading it here may generate and
  ''' fix a new ID on an unsaved entity.
  ''' </summary>
  Protected Overrides Function GetNewDataKey() As DataKey
    Dim newDataKey = New DataKey(Of Guid)
    newDataKey.Element1 = newDataKey.GetNewElement(SyncEventIDDescriptor, Me.SyncEventID)
    Return newDataKey
  End Function

  Protected Overrides ReadOnly Property DatabaseTableName As String
    Get
      Return SYNC_EVENT_DATABASE_TABLE
    End Get
  End Property

  ''' <summary>
  ''' Generic so that derived event types can be loaded with the same column map. The dictionary
  ''' must hold every UserID that the query can return, otherwise the lookup in the User column
  ''' mapping throws for a missing key.
  ''' </summary>
  Protected Shared Function GetLoadBuilder(Of TSyncEvent As {New, OfflineSyncEvent})(
    userDict As IDictionary(Of Guid, User)) As SqlLoadBuilderWithContext(Of TSyncEvent)

    Dim loadBuilder = GetLoadBuilder3G(Of TSyncEvent)()
    loadBuilder.DatabaseTable = SYNC_EVENT_DATABASE_TABLE

    With loadBuilder
      ' A new TSyncEvent is created for each row, and the primary key column becomes Element1 of
      ' its data key; SyncEventID later reads it from there.
      .GetAndSetEntityFactory(Of Guid)(Function() New TSyncEvent, True).
                 AddDataKeyElement(SyncEventIDDescriptor, Sub(key As DataKey(Of Guid), valueFromDatabase As DataKeyElement(Of Guid)) key.Element1 = valueFromDatabase)
      ' The column holds a Guid, which is resolved to an already loaded User object rather than a
      ' new one.
      .AddColumn(UserDescriptor, Sub(se As OfflineSyncEvent, valueFromDatabase As Guid) se.m_User = userDict(valueFromDatabase))
      .AddColumn(SyncStartDescriptor, Sub(se As OfflineSyncEvent, valueFromDatabase As Date) se.m_SyncStartUTC = valueFromDatabase)
      .AddColumn(SyncEndDescriptor, Sub(se As OfflineSyncEvent, valueFromDatabase As Date) se.m_SyncEndUTC = valueFromDatabase)
      .AddColumn(CancelledDescriptor, Sub(se As OfflineSyncEvent, valueFromDatabase As Boolean) se.m_Cancelled = valueFromDatabase)
      .AddColumn(SyncGroupNameDescriptor, Sub(se As OfflineSyncEvent, valueFromDatabase As String) se.m_SyncGroupName = valueFromDatabase)
      ' Enum columns are read as Integer and cast without range checks, so any stored number
      ' passes through as the enum value.
      .AddColumn(DatabaseStateActionDescriptor, Sub(se As OfflineSyncEvent, valueFromDatabase As Integer) se.m_DatabaseStateAction = CType(valueFromDatabase, DatabaseStateActionEnum))
      .AddColumn(DownloadDataDescriptor, Sub(se As OfflineSyncEvent, valueFromDatabase As Boolean) se.m_DownloadData = valueFromDatabase)
      ' Loading the two file flags fills the nullable fields, which pins DownloadFiles and
      ' UploadFiles to the stored values instead of deriving them.
      .AddColumn(DownloadFilesDescriptor, Sub(se As OfflineSyncEvent, valueFromDatabase As Boolean) se.m_DownloadFiles = valueFromDatabase)
      .AddColumn(UploadDataDescriptor, Sub(se As OfflineSyncEvent, valueFromDatabase As Boolean) se.m_UploadData = valueFromDatabase)
      .AddColumn(UploadFilesDescriptor, Sub(se As OfflineSyncEvent, valueFromDatabase As Boolean) se.m_UploadFiles = valueFromDatabase)
      .AddColumn(ClientFileSyncDescriptor, Sub(se As OfflineSyncEvent, valueFromDatabase As Integer) se.m_ClientFileSync = CType(valueFromDatabase, SyncGroupEntityType.FileSyncFilterEnum))
      .AddColumn(ClientDataSyncDescriptor, Sub(se As OfflineSyncEvent, valueFromDatabase As Integer) se.m_ClientDataSync = CType(valueFromDatabase, SyncGroupEntityType.DataSyncFilterEnum))
      .AddColumn(JobFileSyncDescriptor, Sub(se As OfflineSyncEvent, valueFromDatabase As Integer) se.m_JobFileSync = CType(valueFromDatabase, SyncGroupEntityType.FileSyncFilterEnum))
      .AddColumn(JobDataSyncDescriptor, Sub(se As OfflineSyncEvent, valueFromDatabase As Integer) se.m_JobDataSync = CType(valueFromDatabase, SyncGroupEntityType.DataSyncFilterEnum))
      .AddColumn(PersonFileSyncDescriptor, Sub(se As OfflineSyncEvent, valueFromDatabase As Integer) se.m_PersonFileSync = CType(valueFromDatabase, SyncGroupEntityType.FileSyncFilterEnum))
      .AddColumn(ServiceProviderFileSyncDescriptor, Sub(se As OfflineSyncEvent, valueFromDatabase As Integer) se.m_ServiceProviderFileSync = CType(valueFromDatabase, SyncGroupEntityType.FileSyncFilterEnum))
      .AddColumn(ServiceProviderDataSyncDescriptor, Sub(se As OfflineSyncEvent, valueFromDatabase As Integer) se.m_ServiceProviderDataSync = CType(valueFromDatabase, SyncGroupEntityType.DataSyncFilterEnum))
    End With

    ' GetSelf hands back the builder typed for TSyncEvent so that callers can keep chaining column
    ' and query settings.
    Return loadBuilder.GetSelf()

  End Function

  ''' <summary>
  ''' SyncEventID is marked as the primary key. User must be set before saving, because its UserID
  ''' is read directly.
  ''' </summary>
  Protected Overrides Function GetSaveBuilder() As SqlBuilder

    Dim saveBuilder As SqlBuilder = MyBase.GetSaveBuilder
    saveBuilder.AddColumn(SyncEventIDDescriptor, Me.SyncEventID).IsPrimaryKeyColumn = True
    saveBuilder.AddColumn(UserDescriptor, Me.User.UserID)
    ' The UTC fields are written directly, not the SyncStart and SyncEnd properties, so the stored
    ' times stay in UTC while the properties show local time.
    saveBuilder.AddColumn(SyncStartDescriptor, Me.m_SyncStartUTC)
    saveBuilder.AddColumn(SyncEndDescriptor, Me.m_SyncEndUTC)
    saveBuilder.AddColumn(CancelledDescriptor, Me.m_Cancelled)
    saveBuilder.AddColumn(ClientFileSyncDescriptor, Me.ClientFileSync)
    saveBuilder.AddColumn(ClientDataSyncDescriptor, Me.ClientDataSync)
    saveBuilder.AddColumn(JobFileSyncDescriptor, Me.JobFileSync)
    saveBuilder.AddColumn(JobDataSyncDescriptor, Me.JobDataSync)
    saveBuilder.AddColumn(ServiceProviderFileSyncDescriptor, Me.ServiceProviderFileSync)
    saveBuilder.AddColumn(ServiceProviderDataSyncDescriptor, Me.ServiceProviderDataSync)
    saveBuilder.AddColumn(SyncGroupNameDescriptor, Me.SyncGroupName)
    saveBuilder.AddColumn(DatabaseStateActionDescriptor, Me.DatabaseStateAction)
    saveBuilder.AddColumn(DownloadDataDescriptor, Me.DownloadData)
    ' DownloadFiles and UploadFiles are saved as currently evaluated. A derived value therefore
    ' comes back on the next load as a fixed stored value that no longer follows the filters.
    saveBuilder.AddColumn(DownloadFilesDescriptor, Me.DownloadFiles)
    saveBuilder.AddColumn(UploadDataDescriptor, Me.UploadData)
    saveBuilder.AddColumn(UploadFilesDescriptor, Me.UploadFiles)
    saveBuilder.AddColumn(PersonFileSyncDescriptor, Me.PersonFileSync)

    Return saveBuilder.GetSelf()

  End Function

  ''' <summary>
  ''' Returns every sync event of the given user, optionally narrowed by a SQL fragment with its own
  ''' parameters, each with its steps linked into their slots. Both the event rows and the step rows
  ''' are joined to the same filtered set of IDs.
  ''' </summary>
  Public Shared Function Load(userToLoad As User, sqlConn As SqlClient.SqlConnection,
                              Optional sqlTrans As SqlClient.SqlTransaction = Nothing,
                              Optional dateWhereFilter As SqlStringWithParameters = Nothing) As List(Of OfflineSyncEvent)

    ' Filled as each event row's ID column is read, so that step rows loaded later can find their
    ' parent by ID. TryAdd keeps the first entry if an ID repeats.
    Dim syncEventDict As New ConcurrentDictionary(Of Guid, OfflineSyncEvent)

    ' Create out user lookup - since we're only loading one user we can do this quickly
    Dim userDict = {userToLoad}.ToDictionary(Of Guid)(Function(u) u.UserID)

    ' The table variable holds the IDs that match the filter. Both the event query and the step
    ' query join to it, so the filter is written once in SQL.
    Dim tempTableCreateQuery As String = "DECLARE @FilteredSyncEvents TABLE (SyncEventID uniqueidentifier NOT NULL)"
    Dim populateTempTableQuery As String = Nothing
    ' Placeholders are replaced only after the date filter is appended, so <SyncEventID>,
    ' <SyncEventTable> and <UserID> inside that fragment are also replaced with the real names.
    Dim sql As New Text.StringBuilder(256)
    sql.Append("INSERT @FilteredSyncEvents ")
    sql.Append("SELECT <SyncEventID> ")
    sql.Append("FROM   <SyncEventTable> ")
    ' The parameter is named after the column: if the column is UserID the text becomes "@UserID",
    ' which matches the name added to the pre-load query builder below.
    sql.Append("WHERE  <UserID> = @<UserID>")
    If dateWhereFilter IsNot Nothing Then
      sql.Append(" AND ").Append(dateWhereFilter.SqlString)
    End If
    sql.Replace("<SyncEventID>", SyncEventIDDescriptor.DatabaseColumnName)
    sql.Replace("<SyncEventTable>", SYNC_EVENT_DATABASE_TABLE)
    sql.Replace("<UserID>", UserDescriptor.DatabaseColumnName)

    ' SQL only allows the INSERT after the table variable is declared, so the declare query is
    ' added first below.
    populateTempTableQuery = sql.ToString

    With GetLoadBuilder(Of OfflineSyncEvent)(userDict)

      ' An extra mapping on the ID column registers each loaded event in syncEventDict, which the
      ' step builder uses to find parents.
      .AddColumn(Of Guid, OfflineSyncEvent)(SyncEventIDDescriptor, Sub(se, valueFromDatabase) syncEventDict.TryAdd(valueFromDatabase, se))

      .PreLoadQueryBuilder.AddQuery(tempTableCreateQuery)
      .PreLoadQueryBuilder.AddQuery(populateTempTableQuery)
      ' The parameter name is built with the same column name as the query text, so the two must
      ' stay in step.
      .PreLoadQueryBuilder.AddParameter($"@{UserDescriptor.DatabaseColumnName}", userToLoad.UserID)
      If dateWhereFilter IsNot Nothing Then
        .PreLoadQueryBuilder.AddParameters(dateWhereFilter.SqlParameters)
      End If
      ' The join limits event rows to the IDs in the table variable, reusing the filter that
      ' filled it.
      .DatabaseTableJoinQuery = $"JOIN @FilteredSyncEvents fse ON {.DatabaseTableAlias}.{SyncEventIDDescriptor.DatabaseColumnName} = fse.SyncEventID"


      ' The step builder receives syncEventDict so each step row can be tied to the event already
      ' loaded for its parent ID. The alias "ses" is set before the join text below refers to it.
      With .AddLoadBuilder(OfflineSyncEventStep.GetLoadBuilder(syncEventDict))
        .EndLoadData = False
        .DatabaseTableAlias = "ses"
        ' When a step's parent column is read, the step places itself in its parent's slot for its
        ' step number, replacing any step that was created lazily. A step number outside 1 to 10
        ' makes LinkSyncEventStepToMe throw.
        .AddColumn(Of Guid, OfflineSyncEventStep)(OfflineSyncEventStep.ParentSyncEventDescriptor, Sub(ses, valueFromDatabase) ses.ParentSyncEvent.LinkSyncEventStepToMe(ses, ses.SyncStep))
        .DatabaseTableJoinQuery = $"JOIN @FilteredSyncEvents fse ON {.DatabaseTableAlias}.{OfflineSyncEventStep.ParentSyncEventDescriptor.DatabaseColumnName} = fse.SyncEventID"
      End With

      ' Assigning to the function name sets the list that Load returns.
      Load = .Load(sqlConn, sqlTrans)

    End With

    ' Clearing the lookups drops only the dictionary entries; the returned events keep their User
    ' and step references.
    userDict.Clear()
    syncEventDict.Clear()

  End Function

  ''' <summary>
  ''' Returns the base count plus each step's save result, saving steps 1 to 10 in order. Reading
  ''' each StepNN property creates any step not yet present, so all ten steps are saved even when
  ''' some were never loaded.
  ''' </summary>
  Protected Overrides Function SaveDependencies(sqlConn As SqlClient.SqlConnection,
                                                Optional sqlTrans As SqlClient.SqlTransaction = Nothing) As Integer

    Return MyBase.SaveDependencies(sqlConn, sqlTrans) +
           Me.Step01.SaveEntity(sqlConn, sqlTrans) +
           Me.Step02.SaveEntity(sqlConn, sqlTrans) +
           Me.Step03.SaveEntity(sqlConn, sqlTrans) +
           Me.Step04.SaveEntity(sqlConn, sqlTrans) +
           Me.Step05.SaveEntity(sqlConn, sqlTrans) +
           Me.Step06.SaveEntity(sqlConn, sqlTrans) +
           Me.Step07.SaveEntity(sqlConn, sqlTrans) +
           Me.Step08.SaveEntity(sqlConn, sqlTrans) +
           Me.Step09.SaveEntity(sqlConn, sqlTrans) +
           Me.Step10.SaveEntity(sqlConn, sqlTrans)

  End Function

#End Region

#Region "Properties"

  ''' <summary>
  ''' On first read the ID comes from the data key if one is initialised, as on a loaded entity;
  ''' otherwise a new Guid is made. The value is then kept for later reads.
  ''' </summary>
  <BusinessEntityPropertyDescriptor(SqlDbType.UniqueIdentifier)>
  Public ReadOnly Property SyncEventID As Guid
    <DebuggerStepThrough()>
    Get
      If m_SyncEventID Is Nothing Then
        m_SyncEventID = If(IsDataKeyInitialised(), Me.GetDataKey(Of Guid).Element1.Value, Guid.NewGuid)
      End If
      Return m_SyncEventID
    End Get
  End Property

  <BusinessEntityPropertyDescriptor(SqlDbType.UniqueIdentifier, DatabaseColumnName:="UserID")>
  Public Property User As User
    <DebuggerStepThrough()>
    Get
      Return m_User
    End Get
    Set(value As User)
      ' Assigning the same instance does nothing, and no change notification is raised in either
      ' case.
      If value IsNot m_User Then m_User = value
    End Set
  End Property

  <BusinessEntityPropertyDescriptor(SqlDbType.NVarChar, IsNullable:=True, MaxLength:=100)>
  Public Property SyncGroupName As String
    Get
      Return m_SyncGroupName
    End Get
    Set(value As String)
      ' Null or empty values are kept as given. Other values are trimmed and then passed through
      ' LeftWithElispis with the descriptor's MaxLength of 100, so a 120-character name is stored
      ' in at most that limit.
      If Not String.IsNullOrEmpty(value) Then
        value = value.Trim.LeftWithElispis(SyncGroupNameDescriptor.MaxLength)
      End If
      ' String.Equals treats Nothing and an empty string as different, so switching between them
      ' still raises a notification.
      If Not String.Equals(m_SyncGroupName, value) Then
        m_SyncGroupName = value
        Me.OnPropertyChanged(SyncGroupNameDescriptor)
      End If
    End Set
  End Property

  <BusinessEntityPropertyDescriptor(SqlDbType.Bit)>
  Public Property DownloadData As Boolean
    Get
      Return m_DownloadData
    End Get
    Set(value As Boolean)
      ' Object.Equals boxes both Booleans, which here compares values. On change, the step
      ' statuses are recalculated, because step 6 depends on this flag.
      If Not Object.Equals(Me.m_DownloadData, value) Then
        m_DownloadData = value
        Me.OnPropertyChanged(DownloadDataDescriptor)
        InitialiseStepStatuses()
      End If
    End Set
  End Property

  ''' <summary>
  ''' A stored value wins. Otherwise suppression forces False, and otherwise any non-zero file
  ''' filter among Client, Job, Person and ServiceProvider gives True. For example, with nothing
  ''' stored, suppression off and only JobFileSync non-zero, the result is True; with a stored False
  ''' it stays False whatever the filters are.
  ''' </summary>
  <BusinessEntityPropertyDescriptor(SqlDbType.Bit)>
  Public ReadOnly Property DownloadFiles As Boolean
    Get
      If Me.m_DownloadFiles IsNot Nothing Then
        Return Me.m_DownloadFiles
      Else
        If ShouldSupressFileDownload Then
          Return False
        Else
          Return _
          Me.ClientFileSync <> 0 Or
          Me.JobFileSync <> 0 Or
          Me.PersonFileSync <> 0 Or
          Me.ServiceProviderFileSync <> 0
        End If
      End If
    End Get
  End Property

  ''' <summary>
  ''' Steps 1 and 2 depend on this flag, so a change recalculates the step statuses as well as
  ''' raising the notification.
  ''' </summary>
  <BusinessEntityPropertyDescriptor(SqlDbType.Bit)>
  Public Property UploadData As Boolean
    Get
      Return Me.m_UploadData
    End Get
    Set(value As Boolean)
      If Not Object.Equals(Me.m_UploadData, value) Then
        Me.m_UploadData = value
        Me.OnPropertyChanged(UploadDataDescriptor)
        InitialiseStepStatuses()
      End If
    End Set
  End Property

  ''' <summary>
  ''' Same rule as DownloadFiles, but with its own suppression flag; steps 3, 4, 5 and 9 depend on
  ''' it.
  ''' </summary>
  <BusinessEntityPropertyDescriptor(SqlDbType.Bit)>
  Public ReadOnly Property UploadFiles As Boolean
    Get
      If Me.m_UploadFiles IsNot Nothing Then
        Return Me.m_UploadFiles
      Else
        If ShouldSuppresFileUpload Then
          Return False
        Else
          Return _
            Me.ClientFileSync <> 0 Or
            Me.JobFileSync <> 0 Or
            Me.PersonFileSync <> 0 Or
            Me.ServiceProviderFileSync <> 0
        End If
      End If
    End Get
  End Property

  ''' <summary>
  ''' Stored in UTC and shown in local time. The setter compares in UTC, so setting the same instant
  ''' in another Kind makes no change, and a value with Kind Unspecified is treated as local by
  ''' ToUniversalTime. No change notification is raised.
  ''' </summary>
  <BusinessEntityPropertyDescriptor(SqlDbType.DateTime, DatabaseColumnName:="SyncStartUTC")>
  Public Property SyncStart As Date
    <DebuggerStepThrough()>
    Get
      Return Me.m_SyncStartUTC.ToLocalTime
    End Get
    Set(value As Date)
      If Not Date.Compare(value.ToUniversalTime, Me.m_SyncStartUTC) = 0 Then
        Me.m_SyncStartUTC = value.ToUniversalTime
      End If
    End Set
  End Property

  ''' <summary>
  ''' Same UTC storage rule as SyncStart; FormattedDuration subtracts the two UTC fields.
  ''' </summary>
  <BusinessEntityPropertyDescriptor(SqlDbType.DateTime, DatabaseColumnName:="SyncEndUTC")>
  Public Property SyncEnd As Date
    <DebuggerStepThrough()>
    Get
      Return Me.m_SyncEndUTC.ToLocalTime
    End Get
    Set(value As Date)
      If Not Date.Compare(value.ToUniversalTime, Me.m_SyncEndUTC) = 0 Then
        Me.m_SyncEndUTC = value.ToUniversalTime
      End If
    End Set
  End Property

  ''' <summary>
  ''' True makes SyncShouldOccur return False whatever the other flags are; setting it raises no
  ''' notification.
  ''' </summary>
  <BusinessEntityPropertyDescriptor(SqlDbType.Bit)>
  Public Property Cancelled As Boolean
    <DebuggerStepThrough()>
    Get
      Return Me.m_Cancelled
    End Get
    Set(value As Boolean)
      If value <> Me.m_Cancelled Then m_Cancelled = value
    End Set
  End Property

  Public ReadOnly Property NotCancelled() As Boolean
    Get
      Return Not Me.m_Cancelled
    End Get
  End Property

  ''' <summary>
  ''' Step 10 depends on this value, so a change recalculates the step statuses.
  ''' </summary>
  <BusinessEntityPropertyDescriptor(SqlDbType.Int)>
  Public Property DatabaseStateAction As DatabaseStateActionEnum
    <DebuggerStepThrough()>
    Get
      Return Me.m_DatabaseStateAction
    End Get
    Set(value As DatabaseStateActionEnum)
      If value <> Me.m_DatabaseStateAction Then
        m_DatabaseStateAction = value
        InitialiseStepStatuses()
      End If
    End Set
  End Property

  ''' <summary>
  ''' The data filter setters raise a notification but do not touch step statuses, since no step
  ''' reads them.
  ''' </summary>
  <BusinessEntityPropertyDescriptor(SqlDbType.Int)>
  Public Property JobDataSync() As SyncGroupEntityType.DataSyncFilterEnum
    Get
      Return m_JobDataSync
    End Get
    Set(ByVal value As SyncGroupEntityType.DataSyncFilterEnum)
      If Not Object.Equals(value, m_JobDataSync) Then
        Me.m_JobDataSync = value
        OnPropertyChanged(JobDataSyncDescriptor)
      End If
    End Set
  End Property

  ''' <summary>
  ''' Changing a file filter on its own does not refresh step statuses, even though DownloadFiles
  ''' and UploadFiles derive from it; InitializeFromSyncGroup recalculates them after setting all
  ''' the filters.
  ''' </summary>
  <BusinessEntityPropertyDescriptor(SqlDbType.Int)>
  Public Property JobFileSync() As SyncGroupEntityType.FileSyncFilterEnum
    Get
      Return m_JobFileSync
    End Get
    Set(ByVal value As SyncGroupEntityType.FileSyncFilterEnum)
      If Not Object.Equals(value, m_JobFileSync) Then
        Me.m_JobFileSync = value
        OnPropertyChanged(JobFileSyncDescriptor)
      End If
    End Set
  End Property

  <BusinessEntityPropertyDescriptor(SqlDbType.Int)>
  Public Property ClientDataSync() As SyncGroupEntityType.DataSyncFilterEnum
    Get
      Return m_ClientDataSync
    End Get
    Set(ByVal value As SyncGroupEntityType.DataSyncFilterEnum)
      If Not Object.Equals(value, m_ClientDataSync) Then
        Me.m_ClientDataSync = value
        OnPropertyChanged(ClientDataSyncDescriptor)
      End If
    End Set
  End Property

  <BusinessEntityPropertyDescriptor(SqlDbType.Int)>
  Public Property ClientFileSync() As SyncGroupEntityType.FileSyncFilterEnum
    Get
      Return m_ClientFileSync
    End Get
    Set(ByVal value As SyncGroupEntityType.FileSyncFilterEnum)
      If Not Object.Equals(value, m_ClientFileSync) Then
        Me.m_ClientFileSync = value
        OnPropertyChanged(ClientFileSyncDescriptor)
      End If
    End Set
  End Property

  <BusinessEntityPropertyDescriptor(SqlDbType.Int)>
  Public Property PersonFileSync() As SyncGroupEntityType.FileSyncFilterEnum
    Get
      Return m_PersonFileSync
    End Get
    Set(value As SyncGroupEntityType.FileSyncFilterEnum)
      If Not Object.Equals(value, m_PersonFileSync) Then
        Me.m_PersonFileSync = value
        OnPropertyChanged(PersonFileSyncDescriptor)
      End If
    End Set
  End Property


  <BusinessEntityPropertyDescriptor(SqlDbType.Int)>
  Public Property ServiceProviderDataSync() As SyncGroupEntityType.DataSyncFilterEnum
    Get
      Return m_ServiceProviderDataSync
    End Get
    Set(ByVal value As SyncGroupEntityType.DataSyncFilterEnum)
      If Not Object.Equals(value, m_ServiceProviderDataSync) Then
        Me.m_ServiceProviderDataSync = value
        OnPropertyChanged(ServiceProviderDataSyncDescriptor)
      End If
    End Set
  End Property

  <BusinessEntityPropertyDescriptor(SqlDbType.Int)>
  Public Property ServiceProviderFileSync() As SyncGroupEntityType.FileSyncFilterEnum
    Get
      Return m_ServiceProviderFileSync
    End Get
    Set(ByVal value As SyncGroupEntityType.FileSyncFilterEnum)
      If Not Object.Equals(value, m_ServiceProviderFileSync) Then
        Me.m_ServiceProviderFileSync = value
        OnPropertyChanged(ServiceProviderFileSyncDescriptor)
      End If
    End Set
  End Property

#End Region

#Region "Sync Event Steps"

  ''' <summary>
  ''' Carries which step changed and its new status to handlers of SyncStepStatusChanged.
  ''' </summary>
  Public Class SyncStepStatusChangedEventArgs
    Inherits EventArgs

    Public ReadOnly SyncStep As OfflineSyncStepEnum
    Public ReadOnly Status As OfflineSyncStatusEnum

    Public Sub New(syncStep As OfflineSyncStepEnum, status As OfflineSyncStatusEnum)
      Me.SyncStep = syncStep
      Me.Status = status
    End Sub
  End Class

  Public Event SyncStepStatusChanged As EventHandler(Of SyncStepStatusChangedEventArgs)
  ''' <summary>
  ''' Friend, so other code in the assembly can raise this event on the parent event, with the event
  ''' itself as sender.
  ''' </summary>
  Friend Sub OnSyncStepStatusChanged(e As SyncStepStatusChangedEventArgs)
    RaiseEvent SyncStepStatusChanged(Me, e)
  End Sub

  ''' <summary>
  ''' Created on first read with its fixed step enum value. During Load, a stored step linked
  ''' through LinkSyncEventStepToMe replaces it.
  ''' </summary>
  Public ReadOnly Property Step01 As OfflineSyncEventStep
    Get
      If m_Step01 Is Nothing Then
        m_Step01 = New OfflineSyncEventStep(Me, OfflineSyncStepEnum.Step01_PreparingOfflineDataForSynchronization)
      End If
      Return m_Step01
    End Get
  End Property

  Public ReadOnly Property Step02 As OfflineSyncEventStep
    Get
      If m_Step02 Is Nothing Then
        m_Step02 = New OfflineSyncEventStep(Me, OfflineSyncStepEnum.Step02_SendingDataToServer)
      End If
      Return m_Step02
    End Get
  End Property

  Public ReadOnly Property Step03 As OfflineSyncEventStep
    Get
      If m_Step03 Is Nothing Then
        m_Step03 = New OfflineSyncEventStep(Me, OfflineSyncStepEnum.Step03_ExaminingFolderStructure_GettingOfflineFilesAndDirectories)
      End If
      Return m_Step03
    End Get
  End Property

  Public ReadOnly Property Step04 As OfflineSyncEventStep
    Get
      If m_Step04 Is Nothing Then
        m_Step04 = New OfflineSyncEventStep(Me, OfflineSyncStepEnum.Step04_ExaminingFolderStructure_GettingOnlineFilesAndDirectories)
      End If
      Return m_Step04
    End Get
  End Property

  Public ReadOnly Property Step05 As OfflineSyncEventStep
    Get
      If m_Step05 Is Nothing Then
        m_Step05 = New OfflineSyncEventStep(Me, OfflineSyncStepEnum.Step05_SendingFilesToServer)
      End If
      Return m_Step05
    End Get
  End Property

  Public ReadOnly Property Step06 As OfflineSyncEventStep
    Get
      If m_Step06 Is Nothing Then
        m_Step06 = New OfflineSyncEventStep(Me, OfflineSyncStepEnum.Step06_RetrievingDataFromServer)
      End If
      Return m_Step06
    End Get
  End Property

  Public ReadOnly Property Step07 As OfflineSyncEventStep
    Get
      If m_Step07 Is Nothing Then
        m_Step07 = New OfflineSyncEventStep(Me, OfflineSyncStepEnum.Step07_ExaminingFolderStructure_GettingOnlineFilesAndDirectories)
      End If
      Return m_Step07
    End Get
  End Property

  Public ReadOnly Property Step08 As OfflineSyncEventStep
    Get
      If m_Step08 Is Nothing Then
        m_Step08 = New OfflineSyncEventStep(Me, OfflineSyncStepEnum.Step08_RetrievingFilesFromServer)
      End If
      Return m_Step08
    End Get
  End Property

  Public ReadOnly Property Step09 As OfflineSyncEventStep
    Get
      If m_Step09 Is Nothing Then
        m_Step09 = New OfflineSyncEventStep(Me, OfflineSyncStepEnum.Step09_CleaningUpLocalFiles)
      End If
      Return m_Step09
    End Get
  End Property

  Public ReadOnly Property Step10 As OfflineSyncEventStep
    Get
      If m_Step10 Is Nothing Then
        m_Step10 = New OfflineSyncEventStep(Me, OfflineSyncStepEnum.Step10_GoingOnlineOffline)
      End If
      Return m_Step10
    End Get
  End Property

  Public Property ShouldSupressFileDownload As Boolean
    Get
      Return _ShouldSupressFileDownload
    End Get
    Set(value As Boolean)
      _ShouldSupressFileDownload = value
    End Set
  End Property

  Public Property ShouldSuppresFileUpload As Boolean
    Get
      Return _ShouldSuppresFileUpload
    End Get
    Set(value As Boolean)
      _ShouldSuppresFileUpload = value
    End Set
  End Property

  ''' <summary>
  ''' True when the event is not cancelled and at least one direction flag is set or the state
  ''' action is non-zero. For example, all four flags False with a state action of zero gives False,
  ''' and CBool turns any non-zero state action into True.
  ''' </summary>
  Public ReadOnly Property [SyncShouldOccur] As Boolean
    Get
      'If there is a step that will be an action during the SYNC return true

      If Me.Cancelled Then
        Return False
      End If

      Dim downloadDataCurrentlySelected = Me.DownloadData
      Dim downloadFilesCurrentlySelected = Me.DownloadFiles
      Dim uploadDataCurrentlySelected = Me.UploadData
      Dim uploadFilesCurrentlySelected = Me.UploadFiles
      Dim databaseStateActionCurrentlySelected = CBool(Me.DatabaseStateAction)

      Return downloadDataCurrentlySelected Or
             downloadFilesCurrentlySelected Or
             uploadDataCurrentlySelected Or
             uploadFilesCurrentlySelected Or
             databaseStateActionCurrentlySelected

    End Get
  End Property

  ''' <summary>
  ''' The list is built once from the current step properties and then cached, so a step linked
  ''' afterwards through LinkSyncEventStepToMe does not appear in it.
  ''' </summary>
  Public ReadOnly Property OfflineSyncEventStepCollection() As List(Of OfflineSyncEventStep)
    Get
      If m_OfflineSyncEventStepCollection Is Nothing Then
        m_OfflineSyncEventStepCollection = New List(Of OfflineSyncEventStep)
        m_OfflineSyncEventStepCollection.Add(Me.Step01)
        m_OfflineSyncEventStepCollection.Add(Me.Step02)
        m_OfflineSyncEventStepCollection.Add(Me.Step03)
        m_OfflineSyncEventStepCollection.Add(Me.Step04)
        m_OfflineSyncEventStepCollection.Add(Me.Step05)
        m_OfflineSyncEventStepCollection.Add(Me.Step06)
        m_OfflineSyncEventStepCollection.Add(Me.Step07)
        m_OfflineSyncEventStepCollection.Add(Me.Step08)
        m_OfflineSyncEventStepCollection.Add(Me.Step09)
        m_OfflineSyncEventStepCollection.Add(Me.Step10)
      End If
      Return m_OfflineSyncEventStepCollection
    End Get
  End Property

#End Region

  ''' <summary>
  ''' Puts a step into the slot for its number, 1 to 10; any other number throws
  ''' ArgumentOutOfRangeException and leaves every slot unchanged.
  ''' </summary>
  Public Sub LinkSyncEventStepToMe(offlineSyncEventStepToLink As OfflineSyncEventStep,
                                   stepNumber As Integer)

    Select Case stepNumber
      Case 1
        m_Step01 = offlineSyncEventStepToLink
      Case 2
        m_Step02 = offlineSyncEventStepToLink
      Case 3
        m_Step03 = offlineSyncEventStepToLink
      Case 4
        m_Step04 = offlineSyncEventStepToLink
      Case 5
        m_Step05 = offlineSyncEventStepToLink
      Case 6
        m_Step06 = offlineSyncEventStepToLink
      Case 7
        m_Step07 = offlineSyncEventStepToLink
      Case 8
        m_Step08 = offlineSyncEventStepToLink
      Case 9
        m_Step09 = offlineSyncEventStepToLink
      Case 10
        m_Step10 = offlineSyncEventStepToLink
      Case Else
        Throw New ArgumentOutOfRangeException(NameOf(stepNumber))
    End Select

  End Sub

  ''' <summary>
  ''' With no group, the name is cleared, every data filter becomes My and every file filter None.
  ''' With a group, each filter is copied from it. Step statuses are recalculated at the end,
  ''' because the file filter setters do not do so themselves.
  ''' </summary>
  Public Sub InitializeFromSyncGroup(syncGroup As SyncGroup)

    ' Set the steps based on the users selected sync group
    If syncGroup Is Nothing Then
      SyncGroupName = Nothing
      JobDataSync = SyncGroupEntityType.DataSyncFilterEnum.My
      JobFileSync = SyncGroupEntityType.FileSyncFilterEnum.None
      ClientDataSync = SyncGroupEntityType.DataSyncFilterEnum.My
      ClientFileSync = SyncGroupEntityType.FileSyncFilterEnum.None
      PersonFileSync = SyncGroupEntityType.FileSyncFilterEnum.None
      ServiceProviderDataSync = SyncGroupEntityType.DataSyncFilterEnum.My
      ServiceProviderFileSync = SyncGroupEntityType.FileSyncFilterEnum.None
    Else
      SyncGroupName = syncGroup.Name
      JobDataSync = syncGroup.JobSyncFilter.DataSyncFilter
      JobFileSync = syncGroup.JobSyncFilter.FileSyncFilter
      ClientDataSync = syncGroup.ClientSyncFilter.DataSyncFilter
      ClientFileSync = syncGroup.ClientSyncFilter.FileSyncFilter
      PersonFileSync = syncGroup.PersonSyncFilter.FileSyncFilter
      ServiceProviderDataSync = syncGroup.ServiceProviderSyncFilter.DataSyncFilter
      ServiceProviderFileSync = syncGroup.ServiceProviderSyncFilter.FileSyncFilter
    End If

    InitialiseStepStatuses()

  End Sub

  ''' <summary>
  ''' Each step's status follows from the flags. Steps 1 and 2 follow UploadData. Steps 3 and 4
  ''' follow either file direction. Steps 5 and 9 follow UploadFiles. Step 6 follows DownloadData.
  ''' Steps 7 and 8 follow DownloadFiles. Step 10 follows any non-zero DatabaseStateAction. For
  ''' example, UploadData only with all file filters None gives Waiting for steps 1 and 2 and Skipped
  ''' for the rest.
  ''' </summary>
  Private Sub InitialiseStepStatuses()

    ' Steps 1, 2 and 6 read the raw data fields, while the file steps read the derived properties,
    ' so stored values and suppression flags apply to them.
    Me.Step01.InitaliseStatus(If(Me.m_UploadData, OfflineSyncStatusEnum.Waiting, OfflineSyncStatusEnum.Skipped))
    Me.Step02.InitaliseStatus(If(Me.m_UploadData, OfflineSyncStatusEnum.Waiting, OfflineSyncStatusEnum.Skipped))
    Me.Step03.InitaliseStatus(If(Me.UploadFiles Or Me.DownloadFiles, OfflineSyncStatusEnum.Waiting, OfflineSyncStatusEnum.Skipped))
    Me.Step04.InitaliseStatus(If(Me.UploadFiles Or Me.DownloadFiles, OfflineSyncStatusEnum.Waiting, OfflineSyncStatusEnum.Skipped))
    Me.Step05.InitaliseStatus(If(Me.UploadFiles, OfflineSyncStatusEnum.Waiting, OfflineSyncStatusEnum.Skipped))
    Me.Step06.InitaliseStatus(If(Me.m_DownloadData, OfflineSyncStatusEnum.Waiting, OfflineSyncStatusEnum.Skipped))
    Me.Step07.InitaliseStatus(If(Me.DownloadFiles, OfflineSyncStatusEnum.Waiting, OfflineSyncStatusEnum.Skipped))
    Me.Step08.InitaliseStatus(If(Me.DownloadFiles, OfflineSyncStatusEnum.Waiting, OfflineSyncStatusEnum.Skipped))
    Me.Step09.InitaliseStatus(If(Me.UploadFiles, OfflineSyncStatusEnum.Waiting, OfflineSyncStatusEnum.Skipped))
    ' Zero means no database state action; any other value makes step 10 Waiting.
    Me.Step10.InitaliseStatus(If(CInt(Me.DatabaseStateAction) = 0, OfflineSyncStatusEnum.Skipped, OfflineSyncStatusEnum.Waiting))

  End Sub

  ''' <summary>
  ''' Runs only while saving and not already cancelling. The steps are cancelled before the base,
  ''' and the guard is cleared after both so that later saves can be cancelled again.
  ''' </summary>
  Protected Overrides Sub CancelSaveEntityInternal()

    If Me.IsSaving And Not Me.m_CancelingSaveData Then

      Me.m_CancelingSaveData = True

      Me.Step01.CancelSaveEntity()
      Me.Step02.CancelSaveEntity()
      Me.Step03.CancelSaveEntity()
      Me.Step04.CancelSaveEntity()
      Me.Step05.CancelSaveEntity()
      Me.Step06.CancelSaveEntity()
      Me.Step07.CancelSaveEntity()
      Me.Step08.CancelSaveEntity()
      Me.Step09.CancelSaveEntity()
      Me.Step10.CancelSaveEntity()

      MyBase.CancelSaveEntityInternal()

      Me.m_CancelingSaveData = False


    End If
  End Sub

  ''' <summary>
  ''' Runs only while saving and not already ending. Unlike cancel, the base ends first and then
  ''' steps 1 to 10; the guard is cleared afterwards.
  ''' </summary>
  Protected Overrides Sub EndSaveEntityInternal()

    If Me.IsSaving And Not Me.m_EndingSaveData Then

      Me.m_EndingSaveData = True

      MyBase.EndSaveEntityInternal()

      Me.Step01.EndSaveEntity()
      Me.Step02.EndSaveEntity()
      Me.Step03.EndSaveEntity()
      Me.Step04.EndSaveEntity()
      Me.Step05.EndSaveEntity()
      Me.Step06.EndSaveEntity()
      Me.Step07.EndSaveEntity()
      Me.Step08.EndSaveEntity()
      Me.Step09.EndSaveEntity()
      Me.Step10.EndSaveEntity()

      Me.m_EndingSaveData = False

    End If

  End Sub

#Region "Class Members/Overrides"

  Private m_OfflineSyncEventStepCollection As List(Of OfflineSyncEventStep)

  ''' <summary>
  ''' The custom format shows only the hours component, 0 to 23, and drops days and sign. For
  ''' example, 1:30:15 gives "01:30:15", but 25 hours 3 minutes gives "01:03:00".
  ''' </summary>
  Public ReadOnly Property FormattedDuration As String
    Get
      Return (m_SyncEndUTC - m_SyncStartUTC).ToString("hh\:mm\:ss")
    End Get
  End Property

  ''' <summary>
  ''' All state comes from field initialisers and lazy properties, so a new event starts with no
  ''' steps created and no ID fixed.
  ''' </summary>
  Public Sub New()
    MyBase.New()
  End Sub

#End Region

End Class
