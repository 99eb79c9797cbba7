' Persists one sync setting for each pair of parent SyncGroup and entity type, holding a data
' filter, a file filter and optional staff-group link lists, and turns those settings into load
' options and SQL fragments that decide what a sync user receives. GetDataSyncLoadOptions and
' GetFileSyncLoadOptions choose a nested ISyncLoadOption class by EntityType and narrow it by the
' filter; the file path falls back to the data path when the data filter is narrower. Staff-group
' links load lazily and are written to two link tables in SaveDependencies. Every real filter
' change stamps the parent SyncGroup as updated unless the parent's suppressor is active. The
' parent group must be set before ParentSyncGroupId, saving or change notification is used.
Imports System.Data.SqlClient
Imports System.Text
Imports FenvoRix.Foundation

Partial Public Class SyncGroupEntityType
    Inherits OnSiteBusinessEntityBaseWithSavePattern

#Region " Constants "

    ''' <summary>
    ''' Main table; its primary key is the pair flagged in GetSaveBuilder, the parent sync group id
    ''' and the entity type, so a group holds at most one row per entity type.
    ''' </summary>
    Public Const SYNC_GROUP_ENTITY_TYPE_DATABASE_TABLE As String = "SyncGroupEntityType"
    ''' <summary>
    ''' Link table for the staff groups chosen for data sync; each row holds a staff group, parent
    ''' sync group and entity type, as written by SaveCreatedStaffGroupReference.
    ''' </summary>
    Public Const SYNC_GROUP_ENTITY_TYPE_DATA_STAFF_GROUP_DATABASE_TABLE As String = "SyncGroupEntityTypeDataStaffGroup"
    ''' <summary>
    ''' Same row shape as the data link table, holding the staff groups chosen for file sync.
    ''' </summary>
    Public Const SYNC_GROUP_ENTITY_TYPE_FILE_STAFF_GROUP_DATABASE_TABLE As String = "SyncGroupEntityTypeFileStaffGroup"

#End Region

#Region " Property Descriptors "

    ''' <summary>
    ''' Descriptors built from property lambdas; they supply column names and change-notification
    ''' keys, and GetNewDataKey, GetLoadBuilder, GetSaveBuilder and the setters all use these shared
    ''' instances.
    ''' </summary>
    Public Shared ReadOnly ParentSyncGroupIdDescriptor As BusinessEntityPropertyDescriptor = BusinessEntityPropertyDescriptor.GetPropertyDescriptor(Of SyncGroupEntityType, Guid)(Function(x) x.ParentSyncGroupId)
    Public Shared ReadOnly EntityTypeDescriptor As BusinessEntityPropertyDescriptor = BusinessEntityPropertyDescriptor.GetPropertyDescriptor(Of SyncGroupEntityType, SyncActionEntityTypeEnum)(Function(x) x.EntityType)
    Public Shared ReadOnly DataSyncFilterDescriptor As BusinessEntityPropertyDescriptor = BusinessEntityPropertyDescriptor.GetPropertyDescriptor(Of SyncGroupEntityType, DataSyncFilterEnum)(Function(x) x.DataSyncFilter)
    Public Shared ReadOnly FileSyncFilterDescriptor As BusinessEntityPropertyDescriptor = BusinessEntityPropertyDescriptor.GetPropertyDescriptor(Of SyncGroupEntityType, FileSyncFilterEnum)(Function(x) x.FileSyncFilter)
    Public Shared ReadOnly MyFileStaffGroupLinksDescriptor As BusinessEntityPropertyDescriptor = BusinessEntityPropertyDescriptor.GetPropertyDescriptor(Of SyncGroupEntityType, BusinessEntityReferenceCollection(Of StaffGroup))(Function(x) x.MyFileStaffGroupLinks)
    Public Shared ReadOnly MyDataStaffGroupLinksDescriptor As BusinessEntityPropertyDescriptor = BusinessEntityPropertyDescriptor.GetPropertyDescriptor(Of SyncGroupEntityType, BusinessEntityReferenceCollection(Of StaffGroup))(Function(x) x.MyDataStaffGroupLinks)

    ''' <summary>
    ''' Column descriptors for the two link tables, built by name rather than from a property; the
    ''' data set and the file set carry identical column names and differ only in which table
    ''' constant SaveDependencies pairs them with.
    ''' </summary>
    Public Shared ReadOnly StaffGroupDataReference_ParentSyncGroupID As New BusinessEntityPropertyDescriptor("ParentSyncGroupID")
    Public Shared ReadOnly StaffGroupDataReference_ParentEntityType As New BusinessEntityPropertyDescriptor("ParentEntityType")
    Public Shared ReadOnly StaffGroupDataReference_StaffGroupID As New BusinessEntityPropertyDescriptor("StaffGroupID")
    Public Shared ReadOnly StaffGroupFileReference_ParentSyncGroupID As New BusinessEntityPropertyDescriptor("ParentSyncGroupID")
    Public Shared ReadOnly StaffGroupFileReference_ParentEntityType As New BusinessEntityPropertyDescriptor("ParentEntityType")
    Public Shared ReadOnly StaffGroupFileReference_StaffGroupID As New BusinessEntityPropertyDescriptor("StaffGroupID")

#End Region

#Region " Private members "

    Private m_EntityType As SyncActionEntityTypeEnum
    ''' <summary>
    ''' Owner of this setting; ParentSyncGroupId, OnPropertyChanged and saving all read through it,
    ''' and it is set either by the public constructor or by the column mapping added in Load.
    ''' </summary>
    Private m_ParentSyncGroup As SyncGroup
    Private m_DataSyncFilter As DataSyncFilterEnum
    Private m_FileSyncFilter As FileSyncFilterEnum

    ''' <summary>
    ''' Both stay Nothing until the matching Ensure...IsLateLoaded call runs; the persistence
    ''' overrides and SaveDependencies test for Nothing, so a collection that was never read is
    ''' never saved or ended.
    ''' </summary>
    Private m_MyFileStaffGroupLinks As SyncGroupEntityTypeStaffGroupReferenceCollection
    Private m_MyDataStaffGroupLinks As SyncGroupEntityTypeStaffGroupReferenceCollection

#End Region

#Region " Constructor "

    ''' <summary>
    ''' Used by the entity factory in GetLoadBuilder, which fills the fields from the row;
    ''' m_ParentSyncGroup stays Nothing unless Load maps it.
    ''' </summary>
    Private Sub New()
        MyBase.New()
    End Sub

    ''' <summary>
    ''' Binds the setting to its group and entity type; these two values form the key and neither
    ''' has a setter, so they cannot change after construction.
    ''' </summary>
    Public Sub New(parentSyncAction As SyncGroup, entityType As SyncActionEntityTypeEnum)
        Me.New()
        m_ParentSyncGroup = parentSyncAction
        m_EntityType = entityType
    End Sub

#End Region

#Region " Entity Primary Key Overrides "

    ''' <summary>
    ''' Element 1 is the parent group id and element 2 the entity type, the same order
    ''' GetLoadBuilder uses when it fills keys from the database.
    ''' </summary>
    Protected Overrides Function GetNewDataKey() As DataKey
        Dim newDataKey As New DataKey(Of Guid, SyncActionEntityTypeEnum)()
        newDataKey.Element1 = newDataKey.GetNewElement(ParentSyncGroupIdDescriptor, ParentSyncGroupId)
        newDataKey.Element2 = newDataKey.GetNewElement(EntityTypeDescriptor, EntityType)
        Return newDataKey
    End Function

#End Region

#Region " Properties "

    <BusinessEntityPropertyDescriptor(SqlDbType.UniqueIdentifier, IsForeignKey:=True)>
    Public ReadOnly Property ParentSyncGroupId As Guid
        Get
            ' Not stored on this entity; it is read from the parent each time, so it throws when
            ' m_ParentSyncGroup is Nothing.
            Return m_ParentSyncGroup.SyncGroupId
        End Get
    End Property

    ''' <summary>
    ''' Read-only because it is half of the primary key; a different entity type needs a new
    ''' instance.
    ''' </summary>
    <BusinessEntityPropertyDescriptor(SqlDbType.Int)>
    Public ReadOnly Property EntityType As SyncActionEntityTypeEnum
        Get
            Return m_EntityType
        End Get
    End Property

    Public ReadOnly Property ParentSyncGroup As SyncGroup
        Get
            Return m_ParentSyncGroup
        End Get
    End Property

    ''' <summary>
    ''' The setter compares first, so assigning the current value raises no change and leaves the
    ''' parent's last-updated details untouched.
    ''' </summary>
    <BusinessEntityPropertyDescriptor(SqlDbType.Int)>
    Public Property DataSyncFilter As DataSyncFilterEnum
        Get
            Return m_DataSyncFilter
        End Get
        Set(value As DataSyncFilterEnum)
            If Not Object.Equals(m_DataSyncFilter, value) Then
                m_DataSyncFilter = value
                OnPropertyChanged(DataSyncFilterDescriptor)
            End If
        End Set
    End Property

    ''' <summary>
    ''' Same compare-then-notify pattern as DataSyncFilter; FileSyncFilter None also makes
    ''' GetDocumentDownloadExistsStatement return Nothing.
    ''' </summary>
    <BusinessEntityPropertyDescriptor(SqlDbType.Int)>
    Public Property FileSyncFilter As FileSyncFilterEnum
        Get
            Return m_FileSyncFilter
        End Get
        Set(value As FileSyncFilterEnum)
            If Not Object.Equals(m_FileSyncFilter, value) Then
                m_FileSyncFilter = value
                OnPropertyChanged(FileSyncFilterDescriptor)
            End If
        End Set
    End Property

    ''' <summary>
    ''' Reading either link property runs the late load with default arguments; call the Ensure
    ''' method first to load on a given connection or transaction or to include staff group users.
    ''' </summary>
    <BusinessEntityPropertyDescriptor>
    Public ReadOnly Property MyFileStaffGroupLinks As BusinessEntityReferenceCollection(Of StaffGroup)
        Get
            EnsureMyFileStaffGroupLinksIsLateLoaded()
            Return m_MyFileStaffGroupLinks
        End Get
    End Property

    <BusinessEntityPropertyDescriptor>
    Public ReadOnly Property MyDataStaffGroupLinks As BusinessEntityReferenceCollection(Of StaffGroup)
        Get
            EnsureMyDataStaffGroupLinksIsLateLoaded()
            Return m_MyDataStaffGroupLinks
        End Get
    End Property

#End Region

#Region " Public Methods "

    ''' <summary>
    ''' Creates the entity-type-specific options through GetNewLoadOptions and narrows them by
    ''' DataSyncFilter for syncUser; every concrete options class inherits
    ''' BusinessEntityLoadOptions, which lets the interface reference be returned as that type.
    ''' </summary>
    Public Function GetDataSyncLoadOptions(syncUser As User) As BusinessEntityLoadOptions
        Dim loadOptions As ISyncLoadOption = GetNewLoadOptions(syncUser)
        loadOptions.InitializeForDataSync(DataSyncFilter, syncUser)
        Return loadOptions
    End Function

    Public Function GetFileSyncLoadOptions(syncUser As User) As BusinessEntityLoadOptions

        ' Example: DataSyncFilter My with FileSyncFilter All gives True, so files are limited to
        ' what data sync already loads; DataSyncFilter All with FileSyncFilter My gives False and
        ' FileSyncFilter drives the options.
        If IsDataSyncStricterThanFileSync() Then

            ' If the data sync is stricter than the file sync, then 
            ' use the data sync load options instead
            Return GetDataSyncLoadOptions(syncUser)
        Else

            ' Construct file load options
            Dim loadOptions As ISyncLoadOption = GetNewLoadOptions(syncUser)
            ' A fresh options object is built here, so the data filter never touches the file-sync
            ' options on this branch.
            loadOptions.InitializeForFileSync(FileSyncFilter, syncUser)
            Return loadOptions
        End If
    End Function

    ''' <summary>
    ''' Builds a SQL condition on a document table aliased as documentTableAlias that holds when the
    ''' document is linked to a record of this entity type. The result is a chain of EXISTS checks
    ''' joined by OR with no outer parentheses, so a caller combining it with AND has to bracket it.
    ''' </summary>
    Public Function GetDocumentDownloadExistsStatement(documentTableAlias As String) As String
        If FileSyncFilter = FileSyncFilterEnum.None Then

            ' If the filter is set to "None", then we want all documents to be excluded from the sync,
            ' so we don't check for anything.
            Return Nothing
        Else

            ' Each table that references a document enitity (e.g. ClientDocument referncing the Document table)
            ' needs an EXISTS to check if any documents should be downloaded to the user. We use an EXISTS instead of 
            ' a JOIN to avoid issues with duplicate Document's being selected (e.g. A user links a document to both
            ' a job and a person on the system)
            ' Some tables have a compound relationship with the document. For example, MessageDocument references the Document table and 
            ' the message table. In this case, we need to look at specific tables that Message can be linked to (e.g. JobMessage)
            Dim documentDownloadExistsStatement As String

            Dim documentDownloadExistConditions As New List(Of String)

            ' Each entity type lists its direct document link tables and the message link tables
            ' whose messages carry documents; Service has one direct table and no message tables.
            Select Case EntityType
                Case SyncActionEntityTypeEnum.Client
                    documentDownloadExistConditions.Add(GenerateExistsDocumentReferenceQuery("ClientDocument", documentTableAlias))
                    documentDownloadExistConditions.Add(GenerateExistsDocumentReferenceQuery("ClientWorkflowDocument", documentTableAlias))
                    documentDownloadExistConditions.Add(GenerateExistsMessageDocumentReference("ClientMessage", documentTableAlias))
                    documentDownloadExistConditions.Add(GenerateExistsMessageDocumentReference("ClientActivityMessage", documentTableAlias))
                Case SyncActionEntityTypeEnum.Job
                    documentDownloadExistConditions.Add(GenerateExistsDocumentReferenceQuery("JobDocument", documentTableAlias))
                    documentDownloadExistConditions.Add(GenerateExistsDocumentReferenceQuery("JobOrderDocument", documentTableAlias))
                    documentDownloadExistConditions.Add(GenerateExistsDocumentReferenceQuery("JobDatabuildOrderDocument", documentTableAlias))
                    documentDownloadExistConditions.Add(GenerateExistsDocumentReferenceQuery("JobVariationDocument", documentTableAlias))
                    documentDownloadExistConditions.Add(GenerateExistsMessageDocumentReference("JobActivityMessage", documentTableAlias))
                    documentDownloadExistConditions.Add(GenerateExistsMessageDocumentReference("JobMessage", documentTableAlias))
                Case SyncActionEntityTypeEnum.Person
                    documentDownloadExistConditions.Add(GenerateExistsDocumentReferenceQuery("PersonDocument", documentTableAlias))
                    documentDownloadExistConditions.Add(GenerateExistsDocumentReferenceQuery("PersonWorkflowDocument", documentTableAlias))
                    documentDownloadExistConditions.Add(GenerateExistsMessageDocumentReference("PersonActivityMessage", documentTableAlias))
                    documentDownloadExistConditions.Add(GenerateExistsMessageDocumentReference("PersonMessage", documentTableAlias))
                Case SyncActionEntityTypeEnum.ServiceProvider
                    documentDownloadExistConditions.Add(GenerateExistsDocumentReferenceQuery("ServiceProviderDocument", documentTableAlias))
                    documentDownloadExistConditions.Add(GenerateExistsMessageDocumentReference("ServiceProviderMessage", documentTableAlias))
                Case SyncActionEntityTypeEnum.Service
                    documentDownloadExistConditions.Add(GenerateExistsDocumentReferenceQuery("ServiceDocument", documentTableAlias))
                ' Reached only by an integer value outside the five enum members.
                Case Else
                    Throw New NotImplementedException(String.Concat("Entity Type """, EntityType.ToString(), """ not implemented."))
            End Select

            ' Example: Client yields four EXISTS clauses, each after " OR " and a line break;
            ' Service yields a single clause with no OR.
            documentDownloadExistsStatement = String.Join(" OR " & vbCrLf, documentDownloadExistConditions)

            Return documentDownloadExistsStatement
        End If

    End Function

    ''' <summary>
    ''' Runs the base notification first; the parent is stamped through
    ''' UpdateLastUpdatedOnProperties with the logged-in user, which requires ParentSyncGroup to be
    ''' set on any change that is allowed to mark the entity dirty.
    ''' </summary>
    Protected Overrides Sub OnPropertyChanged(propertyDescriptor As BusinessEntityPropertyDescriptor, Optional behaviour As PropertyChangeBehaviourEnum = PropertyChangeBehaviourEnum.None)
        MyBase.OnPropertyChanged(propertyDescriptor, behaviour)

        If behaviour <> PropertyChangeBehaviourEnum.DoNotMarkEntityAsDirty Then

            ' When updating sync stuff, we don't want to trigger a sync
            If Not ParentSyncGroup.AuditTrailAutoUpdaterSuppressor.IsSuppressed Then

                ' A change to a Sync Group Entity Type means that the parent Sync Group has been changed.
                ParentSyncGroup.UpdateLastUpdatedOnProperties(User.CurrentlyLoggedInUser)
            End If
        End If

    End Sub

    ''' <summary>
    ''' Returns True when the data filter admits a narrower set than the file filter, which makes
    ''' GetFileSyncLoadOptions reuse the data options. The cases follow one order from narrowest to
    ''' widest: My, MyStaffGroups, Active, All, with file None never counting as wider. Example:
    ''' data MyStaffGroups with file Active returns True, while data Active with file MyStaffGroups
    ''' returns False.
    ''' </summary>
    Private Function IsDataSyncStricterThanFileSync() As Boolean

        Select Case DataSyncFilter
            ' Nothing is wider than All, so every file filter keeps its own options.
            Case DataSyncFilterEnum.All
                Select Case FileSyncFilter
                    Case FileSyncFilterEnum.All,
                         FileSyncFilterEnum.Active,
                         FileSyncFilterEnum.MyStaffGroups,
                         FileSyncFilterEnum.My,
                         FileSyncFilterEnum.None
                        Return False
                    Case Else
                        ' Each Case Else in this method throws only for an integer outside its
                        ' enum, such as an unknown number read into the field by GetLoadBuilder.
                        Throw New NotImplementedException(String.Format("{0} value ""{1}"" not implmemented.", NameOf(FileSyncFilterEnum), FileSyncFilter))
                End Select

            ' Staff-group scope is narrower than Active and All, but not narrower than My or None.
            Case DataSyncFilterEnum.MyStaffGroups
                Select Case FileSyncFilter
                    Case FileSyncFilterEnum.MyStaffGroups,
                         FileSyncFilterEnum.My,
                         FileSyncFilterEnum.None
                        Return False
                    Case FileSyncFilterEnum.Active,
                         FileSyncFilterEnum.All
                        Return True
                    Case Else
                        Throw New NotImplementedException(String.Format("{0} value ""{1}"" not implmemented.", NameOf(FileSyncFilterEnum), FileSyncFilter))
                End Select

            ' Only All is wider than Active.
            Case DataSyncFilterEnum.Active
                Select Case FileSyncFilter
                    Case FileSyncFilterEnum.All
                        Return True
                    Case FileSyncFilterEnum.Active,
                         FileSyncFilterEnum.My,
                         FileSyncFilterEnum.MyStaffGroups,
                         FileSyncFilterEnum.None
                        Return False
                    Case Else
                        Throw New NotImplementedException(String.Format("{0} value ""{1}"" not implmemented.", NameOf(FileSyncFilterEnum), FileSyncFilter))
                End Select

            ' My is the narrowest data filter, so every file filter except None and My is wider.
            Case DataSyncFilterEnum.My
                Select Case FileSyncFilter
                    Case FileSyncFilterEnum.None,
                         FileSyncFilterEnum.My
                        Return False
                    Case FileSyncFilterEnum.MyStaffGroups,
                         FileSyncFilterEnum.Active,
                         FileSyncFilterEnum.All
                        Return True
                    Case Else
                        Throw New NotImplementedException(String.Format("{0} value ""{1}"" not implmemented.", NameOf(FileSyncFilterEnum), FileSyncFilter))
                End Select

            Case Else
                Throw New NotImplementedException(String.Format("{0} value ""{1}"" has not been implemented.", NameOf(DataSyncFilterEnum), DataSyncFilter))
        End Select

    End Function

    ''' <summary>
    ''' Picks the options class for EntityType: Client and Job receive this instance so they can
    ''' read the staff-group links, Person needs nothing, and Service or any other value throws
    ''' NotImplementedException.
    ''' </summary>
    Private Function GetNewLoadOptions(syncUser As User) As ISyncLoadOption
        Select Case EntityType
            Case SyncActionEntityTypeEnum.Client
                Return New ClientSyncLoadOptions(Me)
            Case SyncActionEntityTypeEnum.Job
                Return New JobSyncLoadOptions(Me)
            Case SyncActionEntityTypeEnum.Person
                Return New PersonSyncLoadOptions()
            Case SyncActionEntityTypeEnum.ServiceProvider
                ' Built around the data options of the parent group's JobSyncFilter so the region
                ' filter can follow the jobs that sync; the returned options are converted to
                ' JobSyncLoadOptions and must be of that class. This branch uses the job data
                ' options for both data and file sync.
                Return New ServiceProviderSyncLoadOptions(ParentSyncGroup.JobSyncFilter.GetDataSyncLoadOptions(syncUser))
            Case Else
                Throw New NotImplementedException("Enitity Type """ & EntityType.ToString & """ is not implemented.")
        End Select
    End Function

    ''' <summary>
    ''' Example: referenceTable ClientDocument with alias d gives EXISTS(SELECT NULL FROM
    ''' ClientDocument t WHERE d.X = t.X), where X is the Document ID column name; table and alias
    ''' are spliced in as text, and 56 is only the builder's starting capacity.
    ''' </summary>
    Private Function GenerateExistsDocumentReferenceQuery(referenceTable As String, tableAlias As String) As String
        Dim checkExistsQuery As New StringBuilder(56)
        checkExistsQuery.Append("EXISTS(SELECT NULL FROM <ReferenceTable> t WHERE <TableAlias>.<DocumentID> = t.<DocumentID>)")
        checkExistsQuery.Replace("<ReferenceTable>", referenceTable)
        checkExistsQuery.Replace("<TableAlias>", tableAlias)
        checkExistsQuery.Replace("<DocumentID>", Document.DocumentIDDescriptor.DatabaseColumnName)
        Return checkExistsQuery.ToString()
    End Function

    ''' <summary>
    ''' Joins MessageDocument to messageReferenceTable on the message ID column and matches the
    ''' document ID to the outer alias, so a document counts when it is attached to any message
    ''' linked to this entity type.
    ''' </summary>
    Private Function GenerateExistsMessageDocumentReference(messageReferenceTable As String, tableAlias As String) As String
        Dim checkExistsQuery As New StringBuilder(128)
        checkExistsQuery.Append("EXISTS(SELECT NULL ")
        checkExistsQuery.Append("FROM <MessageDocumentTable> md ")
        checkExistsQuery.Append("INNER JOIN <MessageReferenceTable> mr ON md.<MessageID> = mr.<MessageID> ")
        checkExistsQuery.Append("WHERE md.<DocumentID> = <TableAlias>.<DocumentID>)")
        checkExistsQuery.Replace("<MessageDocumentTable>", "MessageDocument")
        checkExistsQuery.Replace("<MessageReferenceTable>", messageReferenceTable)
        checkExistsQuery.Replace("<MessageID>", Message.MessageIDDescriptor.DatabaseColumnName)
        checkExistsQuery.Replace("<DocumentID>", Document.DocumentIDDescriptor.DatabaseColumnName)
        checkExistsQuery.Replace("<TableAlias>", tableAlias)
        Return checkExistsQuery.ToString()
    End Function

#End Region

#Region " Persistable Overrides "

    ''' <summary>
    ''' Each lifecycle override calls the base first and then passes the same step to whichever link
    ''' collections have been loaded.
    ''' </summary>
    Protected Overrides Sub EndSaveEntityInternal()
        MyBase.EndSaveEntityInternal()
        If m_MyDataStaffGroupLinks IsNot Nothing Then m_MyDataStaffGroupLinks.EndSaveEntities()
        If m_MyFileStaffGroupLinks IsNot Nothing Then m_MyFileStaffGroupLinks.EndSaveEntities()
    End Sub

    ''' <summary>
    ''' Like EndLoadEntityInternal, it calls EndLoadEntities on the loaded collections.
    ''' </summary>
    Protected Overrides Sub CancelLoadEntityInternal()
        MyBase.CancelLoadEntityInternal()
        If m_MyDataStaffGroupLinks IsNot Nothing Then m_MyDataStaffGroupLinks.EndLoadEntities()
        If m_MyFileStaffGroupLinks IsNot Nothing Then m_MyFileStaffGroupLinks.EndLoadEntities()
    End Sub

    ''' <summary>
    ''' Cancelling a save is passed on so the link collections drop their own pending save state as
    ''' well.
    ''' </summary>
    Protected Overrides Sub CancelSaveEntityInternal()
        MyBase.CancelSaveEntityInternal()
        If m_MyDataStaffGroupLinks IsNot Nothing Then m_MyDataStaffGroupLinks.CancelSaveEntities()
        If m_MyFileStaffGroupLinks IsNot Nothing Then m_MyFileStaffGroupLinks.CancelSaveEntities()
    End Sub

    Protected Overrides Sub EndLoadEntityInternal()
        MyBase.EndLoadEntityInternal()
        If m_MyDataStaffGroupLinks IsNot Nothing Then m_MyDataStaffGroupLinks.EndLoadEntities()
        If m_MyFileStaffGroupLinks IsNot Nothing Then m_MyFileStaffGroupLinks.EndLoadEntities()
    End Sub

#End Region

#Region " Database Persistence "

    Protected Overrides ReadOnly Property DatabaseTableName As String
        Get
            Return SYNC_GROUP_ENTITY_TYPE_DATABASE_TABLE
        End Get
    End Property

    ''' <summary>
    ''' Lazy load the MyDataStaffGroupLinks of the Sync Group entity type, i.e. Only load 
    ''' when the property is accessed.
    ''' </summary>
    Public Sub EnsureMyDataStaffGroupLinksIsLateLoaded(Optional sqlConn As SqlConnection = Nothing,
                                                  Optional sqlTrans As SqlTransaction = Nothing,
                                                  Optional loadStaffGroupUsers As Boolean = False)
        ' The loader asks StaffGroup.Load for the groups linked to this entity type as data-sync
        ' owner, optionally with their users; the caller's connection and transaction, if given,
        ' are passed through with the default connection.
        LateLoadHelper.EnsureCollectionIsLateLoaded(Me, Function(sqlCon, sqlTran, token) StaffGroup.Load(New StaffGroup.StaffGroupLoadOptions() With {.ForDataSyncGroupEntityType = Me, .LoadStaffGroupUsers = loadStaffGroupUsers}, sqlCon, sqlTran), m_MyDataStaffGroupLinks, MyDataStaffGroupLinksDescriptor, Connectivity.GetConnection(), sqlConn, sqlTrans)
    End Sub

    ''' <summary>
    ''' Same as the data method, but sets ForFileSyncGroupEntityType and fills
    ''' m_MyFileStaffGroupLinks.
    ''' </summary>
    Public Sub EnsureMyFileStaffGroupLinksIsLateLoaded(Optional sqlConn As SqlConnection = Nothing,
                                                  Optional sqlTrans As SqlTransaction = Nothing,
                                                  Optional loadStaffGroupUsers As Boolean = False)
        LateLoadHelper.EnsureCollectionIsLateLoaded(Me, Function(sqlCon, sqlTran, token) StaffGroup.Load(New StaffGroup.StaffGroupLoadOptions() With {.ForFileSyncGroupEntityType = Me, .LoadStaffGroupUsers = loadStaffGroupUsers}, sqlCon, sqlTran), m_MyFileStaffGroupLinks, MyFileStaffGroupLinksDescriptor, Connectivity.GetConnection(), sqlConn, sqlTrans)
    End Sub

    ''' <summary>
    ''' The factory uses the private constructor and fills the two key elements from the parent
    ''' group id and entity type columns; the filter columns are copied straight into the fields, so
    ''' loading raises no property change and never stamps the parent. The parent group itself is
    ''' not mapped here; Load adds that.
    ''' </summary>
    Public Overloads Shared Function GetLoadBuilder() As SqlLoadBuilderWithContext(Of SyncGroupEntityType)
        Dim sqlLoadBuilder = GetLoadBuilder3G(Of SyncGroupEntityType)()
        sqlLoadBuilder.DatabaseTable = SYNC_GROUP_ENTITY_TYPE_DATABASE_TABLE
        With sqlLoadBuilder.GetAndSetEntityFactory(Of Guid, SyncActionEntityTypeEnum)(Function() New SyncGroupEntityType(), True)
            .AddDataKeyElement(Of Guid)(ParentSyncGroupIdDescriptor, Sub(dataKey, valueFromDatabase) dataKey.Element1 = valueFromDatabase)
            .AddDataKeyElement(Of SyncActionEntityTypeEnum)(EntityTypeDescriptor, Sub(dataKey, valueFromDatabase) dataKey.Element2 = valueFromDatabase)
        End With

        ' Integer columns are assigned directly into enum fields, so a number outside the enum
        ' loads without error and only fails later in a Select Case that throws.
        sqlLoadBuilder.AddColumn(Of Integer, SyncGroupEntityType)(FileSyncFilterDescriptor, Sub(x, valueFromDatabase) x.m_FileSyncFilter = valueFromDatabase)
        sqlLoadBuilder.AddColumn(Of Integer, SyncGroupEntityType)(DataSyncFilterDescriptor, Sub(x, valueFromDatabase) x.m_DataSyncFilter = valueFromDatabase)
        sqlLoadBuilder.AddColumn(Of Integer, SyncGroupEntityType)(EntityTypeDescriptor, Sub(x, valueFromDatabase) x.m_EntityType = valueFromDatabase)

        Return sqlLoadBuilder.GetSelf()
    End Function

    Protected Overrides Function GetSaveBuilder() As SqlBuilder
        Dim sqlBuilder = MyBase.GetSaveBuilder()

        With sqlBuilder
            ' Both key columns are flagged as primary key; ParentSyncGroupId reads the parent, so
            ' the parent must be set before saving.
            .AddColumn(EntityTypeDescriptor, EntityType).IsPrimaryKeyColumn = True
            .AddColumn(ParentSyncGroupIdDescriptor, ParentSyncGroupId).IsPrimaryKeyColumn = True

            ' Data
            .AddColumn(FileSyncFilterDescriptor, FileSyncFilter)
            .AddColumn(DataSyncFilterDescriptor, DataSyncFilter)
        End With

        Return sqlBuilder.GetSelf()
    End Function

    Protected Overrides Function SaveDeleted(sqlConn As SqlConnection, Optional sqlTrans As SqlTransaction = Nothing) As Integer
        Return MyBase.SaveDeleted(sqlConn, sqlTrans)
    End Function

    ''' <summary>
    ''' After the base dependencies, every staff group in a loaded collection's InsertBucket gets an
    ''' insert and every one in its DeleteBucket a delete in the matching link table, and the
    ''' affected-row counts are added to the total. Data links are written before file links, and
    ''' inserts before deletes.
    ''' </summary>
    Protected Overrides Function SaveDependencies(sqlConn As SqlConnection, Optional sqlTrans As SqlTransaction = Nothing) As Integer
        Dim saveCount = MyBase.SaveDependencies(sqlConn, sqlTrans)

        If m_MyDataStaffGroupLinks IsNot Nothing Then
            ' Example: one added and two removed data links run three commands, and their three
            ' counts add to saveCount.
            saveCount += m_MyDataStaffGroupLinks.InsertBucket.Sum(Function(x) SaveCreatedStaffGroupReference(SYNC_GROUP_ENTITY_TYPE_DATA_STAFF_GROUP_DATABASE_TABLE, StaffGroupDataReference_StaffGroupID, StaffGroupDataReference_ParentSyncGroupID, StaffGroupDataReference_ParentEntityType, x, sqlConn, sqlTrans))
            saveCount += m_MyDataStaffGroupLinks.DeleteBucket.Sum(Function(x) SaveDeletedStaffGroupReference(SYNC_GROUP_ENTITY_TYPE_DATA_STAFF_GROUP_DATABASE_TABLE, StaffGroupDataReference_StaffGroupID, StaffGroupDataReference_ParentSyncGroupID, StaffGroupDataReference_ParentEntityType, x, sqlConn, sqlTrans))
        End If

        If m_MyFileStaffGroupLinks IsNot Nothing Then
            saveCount += m_MyFileStaffGroupLinks.InsertBucket.Sum(Function(x) SaveCreatedStaffGroupReference(SYNC_GROUP_ENTITY_TYPE_FILE_STAFF_GROUP_DATABASE_TABLE, StaffGroupFileReference_StaffGroupID, StaffGroupFileReference_ParentSyncGroupID, StaffGroupFileReference_ParentEntityType, x, sqlConn, sqlTrans))
            saveCount += m_MyFileStaffGroupLinks.DeleteBucket.Sum(Function(x) SaveDeletedStaffGroupReference(SYNC_GROUP_ENTITY_TYPE_FILE_STAFF_GROUP_DATABASE_TABLE, StaffGroupFileReference_StaffGroupID, StaffGroupFileReference_ParentSyncGroupID, StaffGroupFileReference_ParentEntityType, x, sqlConn, sqlTrans))
        End If

        Return saveCount
    End Function

    ''' <summary>
    ''' Save a newly inserted StaffGroup referencs
    ''' </summary>
    ''' <returns>The number of database row affected</returns>
    Private Function SaveCreatedStaffGroupReference(tableName As String,
                                                    staffGroupBepd As BusinessEntityPropertyDescriptor,
                                                    parentSyncGroupBepd As BusinessEntityPropertyDescriptor,
                                                    parentEntityTypeBepd As BusinessEntityPropertyDescriptor,
                                                    staffGroup As StaffGroup,
                                                    sqlConn As SqlConnection,
                                                    sqlTrans As SqlTransaction) As Integer
        Dim saveCount = 0

        Dim sqlText As New StringBuilder(128)
        ' The IF NOT EXISTS guard skips the INSERT when a row for the same staff group, sync group
        ' and entity type is already there, so a repeated insert leaves a single row.
        sqlText.AppendLine("IF NOT EXISTS(SELECT TOP 1 NULL FROM dbo.<TableName>")
        sqlText.Append("WHERE <EntityTypeStaffGroupID> = @StaffGroupID AND ")
        sqlText.Append("<ParentSyncGroupID> = @SyncGroupID AND ")
        sqlText.Append("<ParentEntityType> = @EntityTypeId)")
        sqlText.AppendLine("INSERT INTO <TableName> (<EntityTypeStaffGroupID>, <ParentSyncGroupID>, <ParentEntityType>)")
        sqlText.AppendLine("VALUES (@StaffGroupID, @SyncGroupID, @EntityTypeId)")
        sqlText.Replace("<TableName>", tableName)
        sqlText.Replace("<EntityTypeStaffGroupID>", staffGroupBepd.DatabaseColumnName)
        sqlText.Replace("<ParentSyncGroupID>", parentSyncGroupBepd.DatabaseColumnName)
        sqlText.Replace("<ParentEntityType>", parentEntityTypeBepd.DatabaseColumnName)

        ' Only table and column names are spliced into the text; the three values are parameters,
        ' and the command runs on the caller's connection and transaction so link rows commit or
        ' roll back with the entity.
        Using addGroupToModuleCommand = New SqlCommand(sqlText.ToString(), sqlConn, sqlTrans)
            With addGroupToModuleCommand.Parameters
                .Add(New SqlParameter("@StaffGroupID", staffGroup.StaffGroupID))
                .Add(New SqlParameter("@SyncGroupID", ParentSyncGroupId))
                .Add(New SqlParameter("@EntityTypeId", EntityType))
            End With

            saveCount += addGroupToModuleCommand.ExecuteNonQuery()
        End Using

        Return saveCount
    End Function

    ''' <summary>
    ''' Save a deleted StaffGroup referencs
    ''' </summary>
    ''' <returns>The number of database row affected</returns>
    Private Function SaveDeletedStaffGroupReference(tableName As String,
                                                    staffGroupBepd As BusinessEntityPropertyDescriptor,
                                                    parentSyncGroupBepd As BusinessEntityPropertyDescriptor,
                                                    parentEntityTypeBepd As BusinessEntityPropertyDescriptor,
                                                    staffGroup As StaffGroup,
                                                    sqlConn As SqlConnection,
                                                    sqlTrans As SqlTransaction) As Integer
        Dim saveCount = 0

        Dim sqlText As New StringBuilder(128)
        ' Removes the link row matching all three values; when no such row exists the command
        ' affects no rows.
        sqlText.AppendLine("DELETE FROM <TableName>")
        sqlText.AppendLine("WHERE <EntityTypeStaffGroupID> = @StaffGroupID AND ")
        sqlText.Append("<ParentSyncGroupID> = @SyncGroupID AND ")
        sqlText.Append("<ParentEntityType> = @EntityTypeId")
        sqlText.Replace("<TableName>", tableName)
        sqlText.Replace("<EntityTypeStaffGroupID>", staffGroupBepd.DatabaseColumnName)
        sqlText.Replace("<ParentSyncGroupID>", parentSyncGroupBepd.DatabaseColumnName)
        sqlText.Replace("<ParentEntityType>", parentEntityTypeBepd.DatabaseColumnName)

        Using addGroupToModuleCommand = New SqlCommand(sqlText.ToString(), sqlConn, sqlTrans)
            With addGroupToModuleCommand.Parameters
                .Add(New SqlParameter("@StaffGroupID", staffGroup.StaffGroupID))
                .Add(New SqlParameter("@SyncGroupID", ParentSyncGroupId))
                .Add(New SqlParameter("@EntityTypeId", EntityType))
            End With

            saveCount += addGroupToModuleCommand.ExecuteNonQuery()
        End Using

        Return saveCount
    End Function

    ''' <summary>
    ''' Loads rows for a batch of sync groups in one query and sets each row's parent from a
    ''' dictionary built on syncActions. No filter by these groups is added in this method, so every
    ''' returned row's group id must be in the list or the lookup throws KeyNotFoundException.
    ''' </summary>
    Public Overloads Shared Function Load(syncActions As List(Of SyncGroup), sqlConn As SqlConnection, Optional sqlTrans As SqlTransaction = Nothing) As List(Of SyncGroupEntityType)
        Dim loadBuilder = GetLoadBuilder()

        ' ToDictionary throws ArgumentException if two groups in syncActions share a SyncGroupId.
        Dim syncActionsDictionary = syncActions.ToDictionary(Function(sa) sa.SyncGroupId)

        loadBuilder.AddColumn(Of Guid, SyncGroupEntityType)(ParentSyncGroupIdDescriptor, Sub(x, valueFromDatabase) x.m_ParentSyncGroup = syncActionsDictionary(valueFromDatabase))

        Return loadBuilder.Load(sqlConn, sqlTrans)
    End Function

#End Region

#Region " Business Logic "

    ''' <summary>
    ''' Refuses Show while offline; every other request passes once the base rules pass.
    ''' </summary>
    Protected Overrides Function IsBusinessRuleCompliant(permissionAssister As PermissionAssister) As Boolean
        If Not MyBase.IsBusinessRuleCompliant(permissionAssister) Then
            Return False
        Else
            If permissionAssister.PermissionRequest = PermissionRequestEnum.Show Then
                If Connectivity.IsOffline() Then
                    Return False
                End If
            End If
            Return True
        End If
    End Function

#End Region

#Region " LoadOptions "

    ''' <summary>
    ''' Link collection that compares StaffGroup items by data key rather than by reference, so a
    ''' staff group loaded separately still matches one already in the collection.
    ''' </summary>
    Public Class SyncGroupEntityTypeStaffGroupReferenceCollection
        Inherits BusinessEntityReferenceCollection(Of StaffGroup)

        Public Sub New()
            MyBase.New()
            BusinessEntityEqualityComparer = CType(IDataKeySupport.GetComparerByDataKey(), Collections.Generic.IEqualityComparer(Of StaffGroup))
        End Sub
    End Class

    ''' <summary>
    ''' Job options narrowed per filter: every non-All branch adds the active workflow statuses, and
    ''' the personal filters also restrict activities to chosen users and to active activities only.
    ''' </summary>
    Private Class JobSyncLoadOptions
        Inherits JobLoadOptions
        Implements ISyncLoadOption

        ''' <summary>
        ''' Kept to read the staff-group link lists when MyStaffGroups is chosen.
        ''' </summary>
        Private ReadOnly m_OwningEntityType As SyncGroupEntityType

        Public Sub New(owningEntityType As SyncGroupEntityType)
            m_OwningEntityType = owningEntityType
        End Sub

        Public Sub InitializeForDataSync(dataSyncOption As DataSyncFilterEnum, syncUser As User) Implements ISyncLoadOption.InitializeForDataSync
            Select Case dataSyncOption
                Case DataSyncFilterEnum.All
                    ' When data selected, do nothing.
                Case DataSyncFilterEnum.Active
                    WorkflowStatuses.Add(WorkflowStatus.AllActiveJobWorkflowStatus)
                Case DataSyncFilterEnum.My
                    WorkflowStatuses.Add(WorkflowStatus.AllActiveJobWorkflowStatus)
                    ActivityLoadOptions.Users.Add(syncUser)
                    ' Assumes ActivityLoadOptions is the all-activities subtype; any other type
                    ' makes this cast throw InvalidCastException.
                    CType(ActivityLoadOptions, JobLoadOptions.AllJobActivitiesLoadOptions).OnlyRetrieveActiveActivities = True
                Case DataSyncFilterEnum.MyStaffGroups
                    WorkflowStatuses.Add(WorkflowStatus.AllActiveJobWorkflowStatus)
                    ' Get the users that the Sync User can see. If the sync user have specified staff groups to see, use those groups,
                    ' Otherwise, use the staff groups that the user is a member of.
                    Dim usersToSync = syncUser.StaffGroupUsersAsStaffGroups
                    ' Example: a user in groups A and B with data links B and C keeps only B, and
                    ' B's members are added; with links only C the intersection is empty and the
                    ' sync user alone is added.
                    If m_OwningEntityType.MyDataStaffGroupLinks.Any() Then
                        usersToSync = syncUser.StaffGroupUsersAsStaffGroups.Where(Function(x) m_OwningEntityType.MyDataStaffGroupLinks.Contains(x, IDataKeySupport.GetComparerByDataKey()))
                    End If
                    If usersToSync.Any() Then
                        ActivityLoadOptions.Users.AddRange(usersToSync.SelectMany(Function(x) x.StaffGroupUsersAsUsers))
                    Else
                        ActivityLoadOptions.Users.Add(syncUser)
                    End If
                    CType(ActivityLoadOptions, JobLoadOptions.AllJobActivitiesLoadOptions).OnlyRetrieveActiveActivities = True
                Case Else
                    Throw New NotImplementedException(String.Format("{0} ""{1}"" not implemented.", NameOf(DataSyncFilterEnum), dataSyncOption))
            End Select
        End Sub

        ''' <summary>
        ''' None and All leave the job options unfiltered; unlike the client and person options, no
        ''' never-true filter is added for None.
        ''' </summary>
        Public Sub InitializeForFileSync(fileSyncOption As FileSyncFilterEnum, syncUser As User) Implements ISyncLoadOption.InitializeForFileSync
            Select Case fileSyncOption
                Case FileSyncFilterEnum.None
                    ' When no file sync selected, do nothing.
                Case FileSyncFilterEnum.All
                    ' When file sync all selected, do nothing.
                Case FileSyncFilterEnum.Active
                    WorkflowStatuses.Add(WorkflowStatus.AllActiveJobWorkflowStatus)
                Case FileSyncFilterEnum.My
                    ' My and MyStaffGroups turn LinkSubJobs off, which the data branches do not
                    ' do.
                    LinkSubJobs = False
                    WorkflowStatuses.Add(WorkflowStatus.AllActiveJobWorkflowStatus)
                    ActivityLoadOptions.Users.Add(syncUser)
                    CType(ActivityLoadOptions, JobLoadOptions.AllJobActivitiesLoadOptions).OnlyRetrieveActiveActivities = True
                Case FileSyncFilterEnum.MyStaffGroups
                    LinkSubJobs = False
                    WorkflowStatuses.Add(WorkflowStatus.AllActiveJobWorkflowStatus)
                    ' Get the users that the Sync User can see. If the sync user have specified staff groups to see, use those groups,
                    ' Otherwise, use the staff groups that the user is a member of.
                    Dim usersToSync = syncUser.StaffGroupUsersAsStaffGroups
                    ' Same selection as the data branch, but using the file-sync links.
                    If m_OwningEntityType.MyFileStaffGroupLinks.Any() Then
                        usersToSync = syncUser.StaffGroupUsersAsStaffGroups.Where(Function(x) m_OwningEntityType.MyFileStaffGroupLinks.Contains(x, IDataKeySupport.GetComparerByDataKey()))
                    End If
                    If usersToSync.Any() Then
                        ' Distinct keeps a user who belongs to several selected groups from being
                        ' added more than once.
                        ActivityLoadOptions.Users.AddRange(usersToSync.SelectMany(Function(x) x.StaffGroupUsersAsUsers).Distinct())
                    Else
                        ActivityLoadOptions.Users.Add(syncUser)
                    End If
                    CType(ActivityLoadOptions, JobLoadOptions.AllJobActivitiesLoadOptions).OnlyRetrieveActiveActivities = True
                Case Else
                    Throw New NotImplementedException(String.Format("{0} ""{1}"" not implemented.", NameOf(FileSyncFilterEnum), fileSyncOption))
            End Select
        End Sub

        ''' <summary>
        ''' Overrides the base default with True; ServiceProviderSyncLoadOptions reads this object's
        ''' FilterTableName in its region CTE.
        ''' </summary>
        Protected Overrides Function ForceFilterTableCreation() As Boolean
            Return True
        End Function

    End Class

    ''' <summary>
    ''' Client options keep the chosen salespeople and a workflow options object;
    ''' GetPopulatedQueryBuilder turns them into a filter that admits a client by salesperson or by
    ''' a linked workflow matching those options.
    ''' </summary>
    Private Class ClientSyncLoadOptions
        Inherits ClientLoadOptions
        Implements ISyncLoadOption

        Private m_DataSyncOption As DataSyncFilterEnum
        ''' <summary>
        ''' Nullable so options only initialized for data sync never reach the None check in
        ''' GetPopulatedQueryBuilder.
        ''' </summary>
        Private m_FileSyncOption As FileSyncFilterEnum?
        Private ReadOnly m_OwningEntityType As SyncGroupEntityType
        Private m_ContactWorkflowSyncFilterLoadOptions As ContactLoadOptions.ContactWorkflowLoadOptions
        ''' <summary>
        ''' Users whose ID as client salesperson admits a client; while empty, no salesperson filter
        ''' is added.
        ''' </summary>
        Private ReadOnly Property SyncSalespeople As New List(Of User)

        Public Sub New(owningEntityType As SyncGroupEntityType)
            m_OwningEntityType = owningEntityType
        End Sub

        ''' <summary>
        ''' Created on first read by GetNewWorkflowLoadOptions, so every branch, the query filter
        ''' and GetLinkedLoadOptions share one instance.
        ''' </summary>
        Private ReadOnly Property ContactWorkflowSyncFilterLoadOptions As ContactLoadOptions.ContactWorkflowLoadOptions
            Get
                If m_ContactWorkflowSyncFilterLoadOptions Is Nothing Then
                    m_ContactWorkflowSyncFilterLoadOptions = GetNewWorkflowLoadOptions()
                End If
                Return m_ContactWorkflowSyncFilterLoadOptions
            End Get
        End Property

        Public Sub InitializeForDataSync(dataSyncOption As DataSyncFilterEnum, syncUser As User) Implements ISyncLoadOption.InitializeForDataSync
            m_DataSyncOption = dataSyncOption

            Select Case dataSyncOption
                Case DataSyncFilterEnum.All
                    ' When data all is selected, do nothing.
                Case DataSyncFilterEnum.MyStaffGroups
                    ' Get the users that the Sync User can see. If the sync user have specified staff groups to see, use those groups,
                    ' Otherwise, use the staff groups that the user is a member of.
                    Dim usersToSync = syncUser.StaffGroupUsersAsStaffGroups
                    If m_OwningEntityType.MyDataStaffGroupLinks.Any() Then
                        usersToSync = syncUser.StaffGroupUsersAsStaffGroups.Where(Function(x) m_OwningEntityType.MyDataStaffGroupLinks.Contains(x, IDataKeySupport.GetComparerByDataKey()))
                    End If
                    ' Distinct drops users belonging to several selected groups; if none remain,
                    ' the sync user alone is used. Example: group B with u1 and u2 and group C
                    ' with u2 and u3 give u1, u2 and u3.
                    Dim users = usersToSync.SelectMany(Function(x) x.StaffGroupUsersAsUsers).Distinct()
                    If users.IsNullOrEmpty() Then users = {syncUser}
                    SyncSalespeople.AddRange(users)
                    ' Active workflows with activities by these users completed in the current
                    ' financial year admit a client even when its salesperson is someone else.
                    With ContactWorkflowSyncFilterLoadOptions
                        .WorkflowStatuses.Add(WorkflowStatus.AllActiveJobWorkflowStatus)
                        .ActivityLoadOptions.Users.AddRange(users)
                        .ActivityLoadOptions.CompletionDateState = New DateRangePickerState() With {.Active = True, .DateType = DateRangePickerState.DateTypeEnum.CurrentFinancialYear}
                    End With
                Case DataSyncFilterEnum.My
                    SyncSalespeople.Add(syncUser)
                    With ContactWorkflowSyncFilterLoadOptions
                        .WorkflowStatuses.Add(WorkflowStatus.AllActiveJobWorkflowStatus)
                        .ActivityLoadOptions.Users.Add(syncUser)
                        .ActivityLoadOptions.CompletionDateState = New DateRangePickerState() With {.Active = True, .DateType = DateRangePickerState.DateTypeEnum.CurrentFinancialYear}
                    End With
                Case DataSyncFilterEnum.Active
                    ' A client entity type with DataSyncFilter Active throws whenever its data
                    ' options are built, including when GetFileSyncLoadOptions falls back to them.
                    Throw New NotSupportedException("Clients do not have a concept of ""Active""")
                Case Else
                    Throw New NotImplementedException(String.Format("{0} ""{1}"" not implemented.", NameOf(DataSyncFilterEnum), dataSyncOption))
            End Select


        End Sub

        Public Sub InitializeForFileSync(fileSyncOption As FileSyncFilterEnum, syncUser As User) Implements ISyncLoadOption.InitializeForFileSync
            ' Recorded so GetPopulatedQueryBuilder can add the never-true filter for None.
            m_FileSyncOption = fileSyncOption

            Select Case fileSyncOption
                Case FileSyncFilterEnum.All
                    ' When file all is selected, do nothing.
                Case FileSyncFilterEnum.MyStaffGroups
                    ' Get the users that the Sync User can see. If the sync user have specified staff groups to see, use those groups,
                    ' Otherwise, use the staff groups that the user is a member of.
                    Dim usersToSync = syncUser.StaffGroupUsersAsStaffGroups
                    If m_OwningEntityType.MyFileStaffGroupLinks.Any() Then
                        usersToSync = syncUser.StaffGroupUsersAsStaffGroups.Where(Function(x) m_OwningEntityType.MyFileStaffGroupLinks.Contains(x, IDataKeySupport.GetComparerByDataKey()))
                    End If
                    ' Same user selection as the data branch, driven by the file-sync links.
                    Dim users = usersToSync.SelectMany(Function(x) x.StaffGroupUsersAsUsers).Distinct()
                    If users.IsNullOrEmpty() Then users = {syncUser}
                    SyncSalespeople.AddRange(users)
                    With ContactWorkflowSyncFilterLoadOptions
                        .WorkflowStatuses.Add(WorkflowStatus.AllActiveJobWorkflowStatus)
                        .ActivityLoadOptions.Users.AddRange(users)
                        .ActivityLoadOptions.CompletionDateState = New DateRangePickerState() With {.Active = True, .DateType = DateRangePickerState.DateTypeEnum.CurrentFinancialYear}
                    End With
                Case FileSyncFilterEnum.My
                    SyncSalespeople.Add(syncUser)
                    With ContactWorkflowSyncFilterLoadOptions
                        .WorkflowStatuses.Add(WorkflowStatus.AllActiveJobWorkflowStatus)
                        .ActivityLoadOptions.Users.Add(syncUser)
                        .ActivityLoadOptions.CompletionDateState = New DateRangePickerState() With {.Active = True, .DateType = DateRangePickerState.DateTypeEnum.CurrentFinancialYear}
                    End With
                ' Active and None add no salesperson or workflow narrowing here; None is handled
                ' later by the 0=1 filter.
                Case FileSyncFilterEnum.Active
                Case FileSyncFilterEnum.None
                Case Else
                    Throw New NotImplementedException(String.Format("{0} ""{1}"" not implemented.", NameOf(FileSyncFilterEnum), fileSyncOption))
            End Select

        End Sub

        Protected Overrides Function GetPopulatedQueryBuilder() As BusinessEntityLoadOptions.LoadOptionsQueryBuilder
            Dim queryBuilder = MyBase.GetPopulatedQueryBuilder()

            ' Example: two salespeople produce <Salesperson> IN (p1,p2) OR EXISTS(...), where p1
            ' and p2 are names returned by AddSqlParameter; the EXISTS admits a client having a
            ' ClientWorkflow row whose workflow is in the workflow options' filter table.
            If SyncSalespeople.Any() Then
                Dim sqlText As New StringBuilder(128)
                sqlText.Append("(").AppendLine("<Salesperson> IN (<Values>) OR").
                    AppendLine("EXISTS(SELECT NULL  ").
                    AppendLine("       FROM <SyncWorkflowTempTable> sw").
                    AppendLine("            INNER JOIN <ClientWorkflowTable> cw ON sw.<WorkflowID> = cw.<WorkflowID>").
                    AppendLine("       WHERE cw.<Client> = <PrimaryTableAlias>.<ClientID>)").
                    Append(")")
                sqlText.Replace("<Salesperson>", Contact.SalespersonDescriptor.DatabaseColumnName)
                ' Each UserID becomes its own SQL parameter, so only generated parameter names
                ' enter the text.
                sqlText.Replace("<Values>", String.Join(",", SyncSalespeople.Select(Function(x) queryBuilder.AddSqlParameter(x.UserID).ParameterName)))
                sqlText.Replace("<SyncWorkflowTempTable>", ContactWorkflowSyncFilterLoadOptions.FilterTableName)
                sqlText.Replace("<ClientWorkflowTable>", "ClientWorkflow")
                sqlText.Replace("<WorkflowID>", ContactWorkflow.WorkflowIDDescriptor.DatabaseColumnName)
                sqlText.Replace("<Client>", ClientWorkflow.ClientDescriptor.DatabaseColumnName)
                sqlText.Replace("<ClientID>", GetContactIDDescriptor().DatabaseColumnName)
                queryBuilder.AddFilter(sqlText.ToString())
            End If
            ' 0=1 never holds, which excludes every client under file filter None; options only
            ' initialized for data leave m_FileSyncOption empty and skip this.
            If m_FileSyncOption.HasValue AndAlso m_FileSyncOption.Value = FileSyncFilterEnum.None Then
                queryBuilder.AddFilter("0=1")
            End If

            Return queryBuilder
        End Function

        ''' <summary>
        ''' The EXISTS filter names the workflow options' FilterTableName, and those options are
        ''' added here to the linked set; reading the property creates them even when no branch used
        ''' them.
        ''' </summary>
        Protected Overrides Function GetLinkedLoadOptions() As IEnumerable(Of BusinessEntityLoadOptions)
            Return MyBase.GetLinkedLoadOptions().
                Union(New BusinessEntityLoadOptions() {ContactWorkflowSyncFilterLoadOptions})
        End Function

        ''' <summary>
        ''' Overrides the base default with True, as each sync options class here does.
        ''' </summary>
        Protected Overrides Function ForceFilterTableCreation() As Boolean
            Return True
        End Function

    End Class

    ''' <summary>
    ''' Person options mirror the client ones but admit a single salesperson; neither method has a
    ''' MyStaffGroups branch, so that filter throws NotImplementedException.
    ''' </summary>
    Private Class PersonSyncLoadOptions
        Inherits PersonLoadOptions
        Implements ISyncLoadOption

        Private m_DataSyncOption As DataSyncFilterEnum
        ''' <summary>
        ''' Nullable for the same reason as in the client options: data-only options must not
        ''' trigger the None filter.
        ''' </summary>
        Private m_FileSyncOption As FileSyncFilterEnum?
        Private m_ContactWorkflowSyncFilterLoadOptions As ContactLoadOptions.ContactWorkflowLoadOptions
        ''' <summary>
        ''' Set only by the My branches; Nothing means no salesperson filter is added.
        ''' </summary>
        Private Property SyncSalesperson As User

        Public Sub New()
        End Sub

        Public ReadOnly Property ContactWorkflowSyncFilterLoadOptions As ContactLoadOptions.ContactWorkflowLoadOptions
            Get
                If m_ContactWorkflowSyncFilterLoadOptions Is Nothing Then
                    m_ContactWorkflowSyncFilterLoadOptions = GetNewWorkflowLoadOptions()
                End If
                Return m_ContactWorkflowSyncFilterLoadOptions
            End Get
        End Property

        Public Sub InitializeForDataSync(dataSyncOption As DataSyncFilterEnum, syncUser As User) Implements ISyncLoadOption.InitializeForDataSync
            m_DataSyncOption = dataSyncOption

            Select Case dataSyncOption
                Case DataSyncFilterEnum.All
                    ' When data all is selected, do nothing.
                Case DataSyncFilterEnum.My
                    ' The person matches when the sync user is its salesperson or it has an active
                    ' workflow with that user's activities completed this financial year.
                    SyncSalesperson = syncUser
                    With ContactWorkflowSyncFilterLoadOptions
                        .WorkflowStatuses.Add(WorkflowStatus.AllActiveJobWorkflowStatus)
                        .ActivityLoadOptions.Users.Add(syncUser)
                        .ActivityLoadOptions.CompletionDateState = New DateRangePickerState() With {.Active = True, .DateType = DateRangePickerState.DateTypeEnum.CurrentFinancialYear}
                    End With
                Case DataSyncFilterEnum.Active
                    ' No additional load options to be select for "Active"
                Case Else
                    Throw New NotImplementedException(String.Format("{0} ""{1}"" not implemented.", NameOf(DataSyncFilterEnum), dataSyncOption))
            End Select

        End Sub

        Public Sub InitializeForFileSync(fileSyncOption As FileSyncFilterEnum, syncUser As User) Implements ISyncLoadOption.InitializeForFileSync
            m_FileSyncOption = fileSyncOption

            Select Case fileSyncOption
                Case FileSyncFilterEnum.All
                    ' When file all is selected, do nothing.
                Case FileSyncFilterEnum.My
                    SyncSalesperson = syncUser
                    With ContactWorkflowSyncFilterLoadOptions
                        .WorkflowStatuses.Add(WorkflowStatus.AllActiveJobWorkflowStatus)
                        .ActivityLoadOptions.Users.Add(syncUser)
                        .ActivityLoadOptions.CompletionDateState = New DateRangePickerState() With {.Active = True, .DateType = DateRangePickerState.DateTypeEnum.CurrentFinancialYear}
                    End With
                Case FileSyncFilterEnum.Active
                Case FileSyncFilterEnum.None
                Case Else
                    Throw New NotImplementedException(String.Format("{0} ""{1}"" not implemented.", NameOf(FileSyncFilterEnum), fileSyncOption))
            End Select

        End Sub

        ''' <summary>
        ''' Adds (salesperson = parameter OR EXISTS a PersonWorkflow row whose workflow is in the
        ''' workflow options' filter table) when a salesperson is set, then the never-true filter
        ''' for file None.
        ''' </summary>
        Protected Overrides Function GetPopulatedQueryBuilder() As BusinessEntityLoadOptions.LoadOptionsQueryBuilder
            Dim queryBuilder = MyBase.GetPopulatedQueryBuilder()
            If SyncSalesperson IsNot Nothing Then
                Dim sqlText As New StringBuilder(128)
                sqlText.Append("(").AppendLine("<Salesperson> = <Value> OR").
                    AppendLine("EXISTS(SELECT NULL  ").
                    AppendLine("       FROM <SyncWorkflowTempTable> sw").
                    AppendLine("            INNER JOIN <PersonWorkflowTable> cw ON sw.<WorkflowID> = cw.<WorkflowID>").
                    AppendLine("       WHERE cw.<Person> = <PrimaryTableAlias>.<PersonID>)").
                    Append(")")
                sqlText.Replace("<Salesperson>", Contact.SalespersonDescriptor.DatabaseColumnName)
                ' The UserID is passed as a parameter; only its generated name is spliced in.
                sqlText.Replace("<Value>", queryBuilder.AddSqlParameter(SyncSalesperson.UserID).ParameterName)
                sqlText.Replace("<SyncWorkflowTempTable>", ContactWorkflowSyncFilterLoadOptions.FilterTableName)
                sqlText.Replace("<PersonWorkflowTable>", "PersonWorkflow")
                sqlText.Replace("<WorkflowID>", ContactWorkflow.WorkflowIDDescriptor.DatabaseColumnName)
                sqlText.Replace("<Person>", PersonWorkflow.PersonDescriptor.DatabaseColumnName)
                sqlText.Replace("<PersonID>", GetContactIDDescriptor().DatabaseColumnName)
                queryBuilder.AddFilter(sqlText.ToString())
            End If
            If m_FileSyncOption.HasValue AndAlso m_FileSyncOption.Value = FileSyncFilterEnum.None Then
                queryBuilder.AddFilter("0=1")
            End If
            Return queryBuilder
        End Function

        Protected Overrides Function ForceFilterTableCreation() As Boolean
            Return True
        End Function

        ''' <summary>
        ''' Links the workflow options whose FilterTableName the EXISTS filter reads.
        ''' </summary>
        Protected Overrides Function GetLinkedLoadOptions() As IEnumerable(Of BusinessEntityLoadOptions)
            Return MyBase.GetLinkedLoadOptions().
                Union(New BusinessEntityLoadOptions() {ContactWorkflowSyncFilterLoadOptions})
        End Function

    End Class

    ''' <summary>
    ''' Service provider options narrow either by active state or, for My, by the regions of the
    ''' jobs chosen by the group's job options, which this object links into the load.
    ''' </summary>
    Private Class ServiceProviderSyncLoadOptions
        Inherits ServiceProviderLoadOptions
        Implements ISyncLoadOption

        ''' <summary>
        ''' Job options supplied by GetNewLoadOptions; their FilterTableName seeds the region CTE.
        ''' </summary>
        Private m_SyncJobLoadOptions As JobSyncLoadOptions
        ''' <summary>
        ''' Set only by the My branches; it switches on the region CTE and EXISTS filter in
        ''' GetPopulatedQueryBuilder.
        ''' </summary>
        Private m_FilterByLoadedJobRegions As Boolean

        Public Sub New(populatedJobSyncLoadOptions As JobSyncLoadOptions)
            m_SyncJobLoadOptions = populatedJobSyncLoadOptions
        End Sub

        ''' <summary>
        ''' Neither method has a MyStaffGroups branch, so that filter throws
        ''' NotImplementedException.
        ''' </summary>
        Public Sub InitializeForDataSync(dataSyncOption As DataSyncFilterEnum, syncUser As User) Implements ISyncLoadOption.InitializeForDataSync
            Select Case dataSyncOption
                Case DataSyncFilterEnum.All
                    ' When data all is selected, do nothing. 
                Case DataSyncFilterEnum.Active
                    ActiveState = True
                Case DataSyncFilterEnum.My
                    ' My means providers serving the synced jobs' regions, and only active ones.
                    m_FilterByLoadedJobRegions = True
                    ActiveState = True
                Case Else
                    Throw New NotImplementedException(String.Format("{0} ""{1}"" not implemented.", NameOf(DataSyncFilterEnum), dataSyncOption))
            End Select


        End Sub
        Public Sub InitializeForFileSync(fileSyncOption As FileSyncFilterEnum, syncUser As User) Implements ISyncLoadOption.InitializeForFileSync
            Select Case fileSyncOption
                Case FileSyncFilterEnum.All
                    ' When file sync all selected, do nothing.
                Case FileSyncFilterEnum.Active
                    ActiveState = True
                Case FileSyncFilterEnum.My
                    m_FilterByLoadedJobRegions = True
                    ActiveState = True
                Case FileSyncFilterEnum.None
                    ' When no file selected, do nothing. 
                Case Else
                    Throw New NotImplementedException(String.Format("{0} ""{1}"" not implemented.", NameOf(FileSyncFilterEnum), fileSyncOption))
            End Select
        End Sub

        Protected Overrides Function ForceFilterTableCreation() As Boolean
            Return True
        End Function

        Protected Overrides Function GetPopulatedQueryBuilder() As BusinessEntityLoadOptions.LoadOptionsQueryBuilder
            Dim queryBuilder = MyBase.GetPopulatedQueryBuilder()

            If m_FilterByLoadedJobRegions Then
                ' cte_SyncedJobRegions takes the region of each job in the job options' filter
                ' table; cte_ParentJobRegions climbs recursively to every ancestor,
                ' cte_ChildJobRegions descends to every descendant, and
                ' cte_ServiceProviderRegionsToSync keeps each region found by either. Example: a
                ' job in region R with parent P, grandparent G and child C yields R, P, G, C and
                ' C's descendants, but not siblings of R. The text begins without WITH and is
                ' handed to CteStatements.
                Dim cteStatements As New StringBuilder(128)
                cteStatements.AppendLine("cte_SyncedJobRegions AS").AppendLine("(").
                    AppendLine("    SELECT r.<RegionID>, r.<ParentRegionID>").
                    AppendLine("    FROM <RegionTable> r").
                    AppendLine("         INNER JOIN <JobTable> j ON r.<RegionID> = j.<Region>").
                    AppendLine("         INNER JOIN <JobTempTable> js ON j.<JobID> = js.<JobID>").
                    AppendLine("),").
                    AppendLine("cte_ParentJobRegions AS").
                    AppendLine("(").
                    AppendLine("    SELECT *").
                    AppendLine("    FROM cte_SyncedJobRegions r").
                    AppendLine("    UNION ALL").
                    AppendLine("    SELECT r.<RegionID>, r.<ParentRegionID>").
                    AppendLine("    FROM <RegionTable> r").
                    AppendLine("         INNER JOIN cte_ParentJobRegions pjr ON r.<RegionID> = pjr.<ParentRegionID>").
                    AppendLine("),").
                    AppendLine("cte_ChildJobRegions AS").
                    AppendLine("(").
                    AppendLine("    SELECT *").
                    AppendLine("    FROM cte_SyncedJobRegions r").
                    AppendLine("    UNION ALL").
                    AppendLine("    SELECT r.<RegionID>, r.<ParentRegionID>").
                    AppendLine("    FROM <RegionTable> r").
                    AppendLine("         INNER JOIN cte_ChildJobRegions cjr ON r.<ParentRegionID> = cjr.<RegionID>").
                    AppendLine("),").
                    AppendLine("cte_ServiceProviderRegionsToSync AS").
                    AppendLine("(").
                    AppendLine("    SELECT DISTINCT r.RegionID").
                    AppendLine("    FROM <RegionTable> r").
                    AppendLine("         LEFT OUTER JOIN cte_ParentJobRegions pjr ON r.<RegionID> = pjr.<RegionID>").
                    AppendLine("         LEFT OUTER JOIN cte_ChildJobRegions cjr ON r.<RegionID> = cjr.<RegionID>").
                    AppendLine("    WHERE pjr.<RegionID> IS NOT NULL OR cjr.<RegionID> IS NOT NULL").
                    AppendLine(")")
                cteStatements.Replace("<JobID>", Job.JobIDDescriptor.DatabaseColumnName)
                ' <JobTempTable> takes the job options' FilterTableName, tying this filter to the
                ' jobs that sync.
                cteStatements.Replace("<JobTempTable>", m_SyncJobLoadOptions.FilterTableName)
                cteStatements.Replace("<RegionID>", Region.RegionIDDescriptor.DatabaseColumnName)
                cteStatements.Replace("<ParentRegionID>", Region.ParentRegionDescriptor.DatabaseColumnName)
                cteStatements.Replace("<RegionTable>", "Region")
                cteStatements.Replace("<JobTable>", "Jobs")
                cteStatements.Replace("<Region>", Job.RegionDescriptor.DatabaseColumnName)
                cteStatements.Replace("<ServiceProviderID>", ServiceProvider.ServiceProviderIDDescriptor.DatabaseColumnName)
                cteStatements.Replace("<ServiceProviderTable>", "ServiceProvider")
                cteStatements.Replace("<ServiceProviderRegionTable>", "ServiceProviderRegion")
                cteStatements.Replace("<Region>", ServiceProvider.RegionIDDescriptor.DatabaseColumnName)
                queryBuilder.CteStatements.Add(cteStatements.ToString())

                ' Admits a service provider when any of its ServiceProviderRegion rows names a
                ' region in cte_ServiceProviderRegionsToSync.
                Dim additionalFilter As New StringBuilder(128)
                additionalFilter.AppendLine("EXISTS(SELECT NULL").
                    AppendLine("       FROM <ServiceProviderRegionTable> spr").
                    AppendLine("            INNER JOIN cte_ServiceProviderRegionsToSync jr ON spr.<Region> = jr.<RegionID>").
                    AppendLine("       WHERE <PrimaryTableAlias>.<ServiceProviderID> = spr.<ServiceProviderID>)")
                additionalFilter.Replace("<ServiceProviderTable>", "ServiceProvider")
                additionalFilter.Replace("<ServiceProviderRegionTable>", "ServiceProviderRegion")
                additionalFilter.Replace("<Region>", ServiceProvider.RegionIDDescriptor.DatabaseColumnName)
                additionalFilter.Replace("<RegionID>", Region.RegionIDDescriptor.DatabaseColumnName)
                additionalFilter.Replace("<ServiceProviderID>", ServiceProvider.ServiceProviderIDDescriptor.DatabaseColumnName)
                queryBuilder.AddFilter(additionalFilter.ToString())
            End If

            Return queryBuilder
        End Function

        ''' <summary>
        ''' Links the job options into this load; the region CTE above reads their filter table.
        ''' </summary>
        Protected Overrides Function GetLinkedLoadOptions() As IEnumerable(Of BusinessEntityLoadOptions)
            Return MyBase.GetLinkedLoadOptions().
                Union(New BusinessEntityLoadOptions() {m_SyncJobLoadOptions})
        End Function

    End Class

    ''' <summary>
    ''' Load options that can narrow themselves to what a sync user's data or file sync takes.
    ''' </summary>
    Private Interface ISyncLoadOption
        ''' <summary>
        ''' Implementers narrow themselves for the given filter and user and throw for filter values
        ''' they have no branch for.
        ''' </summary>
        Sub InitializeForDataSync(dataSyncOption As DataSyncFilterEnum, syncUser As User)
        Sub InitializeForFileSync(fileSyncOption As FileSyncFilterEnum, syncUser As User)
    End Interface

#End Region

End Class
