' Models a staff group stored in the StaffGroup table: a Guid key, a trimmed name, a supervisor
' role and a salesperson role kept as integers, and a collection of StaffGroupUser links to users.
' Shared Load builds a column-to-field load builder, joins it to a filter table created from
' StaffGroupLoadOptions, and can then load all member links in one batch. The link collection is
' otherwise loaded on first read. Saving writes the four columns and then the links, if they were
' ever loaded. Deleting clears the links and alert rows before the group's own row, and several
' permission requests are refused while offline.
Imports FenvoRix.Foundation
Imports System.Text

Public Class StaffGroup
    Inherits OnSiteBusinessEntityBaseWithSavePattern

#Region "Constructors"
    Public Sub New
        MyBase.New
    End Sub
#End Region

#Region "Constants"
    Public Const STAFFGROUP_DATABASE_TABLE As String = "StaffGroup"
#End Region

#Region "Descriptors"
    ''' <summary>
    ''' Each descriptor is taken from a lambda over the property, so its attribute supplies the SQL
    ''' type and length. Load, save, filters and change notifications all share these instances.
    ''' </summary>
    Public Shared ReadOnly StaffGroupIDDescriptor As BusinessEntityPropertyDescriptor = BusinessEntityPropertyDescriptor.GetPropertyDescriptor(Function(a As StaffGroup) a.StaffGroupID)
    Public Shared ReadOnly NameDescriptor As BusinessEntityPropertyDescriptor = BusinessEntityPropertyDescriptor.GetPropertyDescriptor(Function(a As StaffGroup) a.Name)
    Public Shared ReadOnly SupervisorRoleDescriptor As BusinessEntityPropertyDescriptor = BusinessEntityPropertyDescriptor.GetPropertyDescriptor(Function(a As StaffGroup) a.SupervisorRole)
    Public Shared ReadOnly SalespersonRoleDescriptor As BusinessEntityPropertyDescriptor = BusinessEntityPropertyDescriptor.GetPropertyDescriptor(Function(a As StaffGroup) a.SalespersonRole)
    Public Shared StaffGroupUsersDescriptor As BusinessEntityPropertyDescriptor = BusinessEntityPropertyDescriptor.GetPropertyDescriptor(Function(a As StaffGroup) a.StaffGroupUsers)
#End Region

#Region "DataKey"
    ''' <summary>
    ''' The key has a single Guid element, taken from StaffGroupID. On an entity that has no key
    ''' yet, reading StaffGroupID creates and caches a new Guid.
    ''' </summary>
    Protected Overrides Function GetNewDataKey() As DataKey
        Dim StaffGroupDataKey As New DataKey(Of Guid)

        StaffGroupDataKey.Element1 = StaffGroupDataKey.GetNewElement(StaffGroupIDDescriptor, Me.StaffGroupID)

        Return StaffGroupDataKey
    End Function
#End Region

#Region "Public Properties"
    Private m_StaffGroupID As Guid?
    <BusinessEntityPropertyDescriptor(SqlDbType.UniqueIdentifier)>
    Public ReadOnly Property StaffGroupID As Guid
        <System.Diagnostics.DebuggerStepThrough>
        Get
            ' The ID is filled in once and then cached. It comes from the data key when that is
            ' initialised, and otherwise from a fresh Guid. This gives a new group a stable ID
            ' before its first save, and repeated reads return the same value. Loaded rows set
            ' m_StaffGroupID directly, so this branch does not run for them.
            If (Not m_StaffGroupID.HasValue) Then m_StaffGroupID = If(Me.IsDataKeyInitialised, Me.GetDataKey(Of Guid)().Element1.Value, Guid.NewGuid())
            Return m_StaffGroupID.Value
        End Get
    End Property

    Private m_Name As String
    <BusinessEntityPropertyDescriptor(SqlDbType.NVarChar, MaxLength:=100)>
    Public Property Name As String
        <System.Diagnostics.DebuggerStepThrough>
        Get
            Return m_Name
        End Get
        Set(ByVal value As String)
            ' Non-empty values are trimmed before the comparison, so "  Sales " is stored as
            ' "Sales". Setting "Sales" afterwards raises no change. Nothing and "" are stored as
            ' they are.
            If (Not String.IsNullOrEmpty(value)) Then value = value.Trim
            If (Not String.Equals(value, m_Name)) Then
                OnPropertyChanging()
                m_Name = value
                OnPropertyChanged(NameDescriptor)
            End If
        End Set
    End Property

    Private m_SupervisorRole As SupervisorRoleEnum
    <BusinessEntityPropertyDescriptor(SqlDbType.Int)>
    Public Property SupervisorRole As SupervisorRoleEnum
        Get
            Return (m_SupervisorRole)
        End Get
        Set(ByVal value As SupervisorRoleEnum)
            ' Object.Equals compares the boxed enum values. Assigning the current role again
            ' therefore raises no notification. Unlike Name, this setter does not call
            ' OnPropertyChanging.
            If (Not Object.Equals(m_SupervisorRole, value)) Then
                m_SupervisorRole = value
                OnPropertyChanged(SupervisorRoleDescriptor)
            End If
        End Set
    End Property

    Private m_SalespersonRole As SalespersonRoleEnum
    <BusinessEntityPropertyDescriptor(SqlDbType.Int)>
    Public Property SalespersonRole As SalespersonRoleEnum
        Get
            Return (m_SalespersonRole)
        End Get
        Set(ByVal value As SalespersonRoleEnum)
            If (Not Object.Equals(m_SalespersonRole, value)) Then
                m_SalespersonRole = value
                OnPropertyChanged(SalespersonRoleDescriptor)
            End If
        End Set
    End Property

    Private m_StaffGroupUsers As BusinessEntityCollection(Of StaffGroupUser)
    <BusinessEntityPropertyDescriptor>
    Public ReadOnly Property StaffGroupUsers As BusinessEntityCollection(Of StaffGroupUser)
        Get
            ' The first read of the collection triggers a late load from the database. After that,
            ' the cached collection is returned.
            EnsureStaffGroupUsersAreLateLoaded()
            Return m_StaffGroupUsers
        End Get
    End Property

    Public ReadOnly Property StaffGroupUsersAsUsers As IEnumerable(Of User)
        Get
            ' The projection is lazy. Each enumeration reads StaffGroupUsers again and yields the
            ' User from each link in collection order.
            Return StaffGroupUsers.Select(Function(sgu) sgu.User)
        End Get
    End Property

    Public Sub AddUsers(users As IEnumerable(Of User))
        ' A missing or empty sequence is a no-op and causes no late load.
        If users.IsNullOrEmpty() Then
            Return
        End If

        ' The sequence is copied to a list before adding. Reading StaffGroupUsers loads the
        ' existing links first, so the new ones are appended to them. Nothing checks whether a
        ' user is already a member.
        users.ToList.ForEach(Sub(u) Me.StaffGroupUsers.Add(New StaffGroupUser(Me, u)))
    End Sub

    Public Sub PopulateStaffGroupUsers(sgu As IEnumerable(Of StaffGroupUser))
        ' This discards any collection already held, including unsaved additions, and uses the
        ' given links instead. Because the field is no longer Nothing, no late load happens
        ' afterwards.
        Me.m_StaffGroupUsers = New BusinessEntityCollection(Of StaffGroupUser)
        Me.m_StaffGroupUsers.AddRangeFromDatabase(sgu)
    End Sub
#End Region

#Region "Save Methods"
    Protected Overrides ReadOnly Property DatabaseTableName As String
        Get
            Return STAFFGROUP_DATABASE_TABLE
        End Get
    End Property

    Protected Shared Function GetLoadBuilder() As SqlLoadBuilderWithContext(Of StaffGroup)
        Dim LoadBuilder As SqlLoadBuilderWithContext(Of StaffGroup) = OnSiteBusinessEntityBaseWithSavePattern.GetLoadBuilder3G(Of StaffGroup)()

        ' The factory makes a blank StaffGroup for each row. Element1 of its data key is filled
        ' from the ID column, which is what StaffGroupID later reads if m_StaffGroupID is unset.
        LoadBuilder.GetAndSetEntityFactory(Of Guid)(Function() New StaffGroup, False).AddDataKeyElement(Of Guid)(StaffGroup.StaffGroupIDDescriptor, Sub(dataKey, valueFromDatabase) dataKey.Element1 = valueFromDatabase)
        ' These setters write the fields directly and bypass the property setters. Loading
        ' therefore raises no change notifications and does not trim the name. The integer role
        ' columns are cast back to the enums, so 2 becomes ConstructionManager or AreaManager.
        LoadBuilder.AddColumn(Of Guid, StaffGroup)(StaffGroup.StaffGroupIDDescriptor, Sub(sg, valueFromDatabase) sg.m_StaffGroupID = valueFromDatabase)
        LoadBuilder.AddColumn(Of String, StaffGroup)(StaffGroup.NameDescriptor, Sub(sg, valueFromDatabase) sg.m_Name = valueFromDatabase)
        LoadBuilder.AddColumn(Of Integer, StaffGroup)(StaffGroup.SupervisorRoleDescriptor, Sub(sg, valueFromDatabase) sg.m_SupervisorRole = CType(valueFromDatabase, SupervisorRoleEnum))
        LoadBuilder.AddColumn(Of Integer, StaffGroup)(StaffGroup.SalespersonRoleDescriptor, Sub(sg, valueFromDatabase) sg.m_SalespersonRole = CType(valueFromDatabase, SalespersonRoleEnum))

        Return LoadBuilder.GetSelf()
    End Function

    Protected Overrides Function GetSaveBuilder() As SqlBuilder
        Dim SaveBuilder As SqlBuilder = MyBase.GetSaveBuilder()

        ' The ID column is marked as the primary key. Calling StaffGroupID here can mint the Guid
        ' of a new group.
        SaveBuilder.AddColumn(StaffGroup.StaffGroupIDDescriptor, Me.StaffGroupID).IsPrimaryKeyColumn = True
        SaveBuilder.AddColumn(StaffGroup.NameDescriptor, Me.Name)
        ' The enums are passed as they are, and their values match the Int columns. For example,
        ' Supervisor is saved as 1.
        SaveBuilder.AddColumn(StaffGroup.SupervisorRoleDescriptor, Me.SupervisorRole)
        SaveBuilder.AddColumn(StaffGroup.SalespersonRoleDescriptor, Me.SalespersonRole)

        Return SaveBuilder.GetSelf()
    End Function

    ''' <summary>
    ''' The rows are loaded first, with the filter table kept alive by the Using block. The links
    ''' are then batch-loaded if the options ask for them. The result is a list, which is empty when
    ''' no rows match.
    ''' </summary>
    Public Overloads Shared Function Load(filter As StaffGroupLoadOptions, sqlConn As SqlClient.SqlConnection, Optional sqlTrans As SqlClient.SqlTransaction = Nothing) As List(Of StaffGroup)
        Dim LoadedStaffGroups As New List(Of StaffGroup)

        Dim LoadBuilder As SqlLoadBuilderWithContext(Of StaffGroup) = GetLoadBuilder()

        ' The object returned by CreateAndPopulateFilterTable is disposed when the block ends,
        ' after the rows have been read.
        Using filter.CreateAndPopulateFilterTable(sqlConn, sqlTrans)
            LoadBuilder.DatabaseTable = STAFFGROUP_DATABASE_TABLE
            ' The join is added only if a filter table was actually created. Otherwise the builder
            ' runs without a join clause.
            If (filter.WasFilterTableCreated) Then
                Dim StringBuilder = New StringBuilder(128)
                ' The placeholders are filled by plain text replacement. With an ID column X and a
                ' filter table F, this line becomes "INNER JOIN F ft ON t.X = ft.X".
                StringBuilder.AppendLine("INNER JOIN <FilterTable> ft ON <TableAlias>.<StaffGroupID> = ft.<StaffGroupID>")
                StringBuilder.Replace("<TableAlias>", "t")
                StringBuilder.Replace("<StaffGroupID>", StaffGroup.StaffGroupIDDescriptor.DatabaseColumnName)
                StringBuilder.Replace("<FilterTable>", filter.FilterTableName)

                LoadBuilder.DatabaseTableJoinQuery = StringBuilder.ToString()
            End If
            LoadedStaffGroups = LoadBuilder.Load(sqlConn, sqlTrans)
        End Using
        LoadBuilder = Nothing

        If (filter.LoadStaffGroupUsers) Then
            ' One StaffGroupUser query covers every loaded group. ToDictionary throws if two
            ' loaded groups share an ID, and the lookup below throws if a link names a group that
            ' is not in the dictionary.
            Dim StaffGroupsById As Dictionary(Of Guid, StaffGroup) = LoadedStaffGroups.ToDictionary(Function(sg) sg.StaffGroupID)
            Dim LoadedSGUS As List(Of StaffGroupUser) = StaffGroupUser.Load(StaffGroupsById, User.AllUsers.ToDictionary(Function(u) u.UserID), sqlConn, sqlTrans)
            LoadedSGUS.ForEach(Sub(sgu)
                                   Dim StaffGroup = StaffGroupsById(sgu.StaffGroupID)
                                   ' A collection is created only for groups that have at least
                                   ' one link. Groups without links keep Nothing, so reading their
                                   ' StaffGroupUsers later performs a late load.
                                   If (StaffGroup.m_StaffGroupUsers Is Nothing) Then StaffGroup.m_StaffGroupUsers = New BusinessEntityCollection(Of StaffGroupUser)
                                   StaffGroup.m_StaffGroupUsers.AddFromDataBase(sgu)
                               End Sub)
        End If

        Return LoadedStaffGroups
    End Function

    ''' <summary>
    ''' Only the base behaviour runs here. No StaffGroup-specific work happens at the end of a load.
    ''' </summary>
    Protected Overrides Sub EndLoadEntityInternal()
        MyBase.EndLoadEntityInternal()
    End Sub

#Region "Save Relationships"
    Protected Overrides Function SaveDependencies(sqlConn As SqlClient.SqlConnection, Optional sqlTrans As SqlClient.SqlTransaction = Nothing) As Integer
        Dim RowsAffected As Integer = MyBase.SaveDependencies(sqlConn, sqlTrans)

        ' The links are saved only if the collection was loaded or replaced. Checking the field
        ' rather than the property avoids starting a late load during a save. The row counts from
        ' the base and the links are added together.
        If (Not Me.m_StaffGroupUsers Is Nothing) Then RowsAffected += Save(Me.StaffGroupUsers, sqlConn, sqlTrans)

        Return RowsAffected
    End Function

    Protected Overrides Sub EndSaveEntityInternal()
        ' The work is done only while a save is in progress. The base entity is finished first,
        ' then the link collection, if one was loaded.
        If (IsSaving) Then
            MyBase.EndSaveEntityInternal()

            If (Not m_StaffGroupUsers Is Nothing) Then Me.StaffGroupUsers.EndSaveEntities()
        End If
    End Sub
#End Region

    Protected Overrides Function SaveDeleted(sqlConn As SqlClient.SqlConnection, Optional sqlTrans As SqlClient.SqlTransaction = Nothing) As Integer
        Dim RowsAffected As Integer = 0

        ' The links are loaded on the caller's connection and transaction, so that they can be
        ' deleted. Without this, links that were never loaded would be missed by RemoveAll.
        EnsureStaffGroupUsersAreLateLoaded(sqlConn, sqlTrans)
        Me.StaffGroupUsers.RemoveAll()
        ' The links are deleted first, then the alert rows that reference this group, and the
        ' group's own row last. The return value is the sum of the rows affected by all three
        ' steps.
        RowsAffected += SaveDeleted(Me.StaffGroupUsers, sqlConn, sqlTrans)

        Using cmd As New SqlClient.SqlCommand With {.Connection = sqlConn, .Transaction = sqlTrans}
            cmd.Parameters.AddDescriptor(StaffGroup.StaffGroupIDDescriptor).Value = Me.StaffGroupID
            cmd.CommandText = "DELETE FROM [DocumentTypeRevisionAlertStaffGroup] WHERE StaffGroupID = @StaffGroupID"
            RowsAffected += cmd.ExecuteNonQuery()
        End Using

        RowsAffected += MyBase.SaveDeleted(sqlConn, sqlTrans)
        Return (RowsAffected)
    End Function
#End Region

#Region "Late Load Related"
    'Late Loaded Relationships
    Public Sub EnsureStaffGroupUsersAreLateLoaded(Optional sqlConn As SqlClient.SqlConnection = Nothing, Optional sqlTrans As SqlClient.SqlTransaction = Nothing)
        ' The loader runs only when the collection is still Nothing. It queries links for this
        ' single group and resolves their users from User.AllUsers. The optional connection and
        ' transaction are forwarded to the helper together with the entity's own connection
        ' source.
        If (Me.m_StaffGroupUsers Is Nothing) Then LateLoadHelper.EnsureCollectionIsLateLoaded(Me, Function(sqlcon, sqltran, token) StaffGroupUser.Load({Me}.ToDictionary(Function(sg) sg.StaffGroupID), User.AllUsers.ToDictionary(Function(u) u.UserID), sqlcon, sqltran),
                                                                               m_StaffGroupUsers, StaffGroupIDDescriptor, Me.Connectivity.GetConnection, sqlConn, sqlTrans)
    End Sub
#End Region

#Region "IsBusinessRuleCompliant"
    ''' <summary>
    ''' A base rule failure wins. After that, while offline, view, create, edit and delete requests
    ''' are all refused. A property edit request is refused only if the assister is a
    ''' PropertyPermissionAssister. When online, the result is True.
    ''' </summary>
    Protected Overrides Function IsBusinessRuleCompliant(permissionAssister As PermissionAssister) As Boolean
        If Not MyBase.IsBusinessRuleCompliant(permissionAssister) Then Return False
        If permissionAssister.PermissionRequest = PermissionRequestEnum.EditEntity AndAlso Me.Connectivity.IsOffline Then Return False
        If permissionAssister.PermissionRequest = PermissionRequestEnum.CreateEntity AndAlso Me.Connectivity.IsOffline Then Return False
        If permissionAssister.PermissionRequest = PermissionRequestEnum.EditEntityProperty And TypeOf permissionAssister Is PropertyPermissionAssister AndAlso Me.Connectivity.IsOffline Then Return False
        If permissionAssister.PermissionRequest = PermissionRequestEnum.ViewEntity AndAlso Me.Connectivity.IsOffline Then Return False
        If permissionAssister.PermissionRequest = PermissionRequestEnum.DeleteEntity AndAlso Me.Connectivity.IsOffline Then Return False

        Return True
    End Function
#End Region

#Region "Permission Retriever"
    ''' <summary>
    ''' Each check on a StaffGroup goes through this retriever, which returns fixed codes and
    ''' ignores both the entity and the assister.
    ''' </summary>
    Protected Overrides Function GetNewPermissionRetriever() As PermissionRetriever
        Return New StaffGroupPermissionRetriever
    End Function

    Private Class StaffGroupPermissionRetriever
        Inherits PermissionRetriever(Of StaffGroup)

        Protected Overrides Function GetViewPermissionId(businessEntity As StaffGroup, permissionAssister As PermissionAssister) As String
            Return PermissionCodeEnum.StaffGroupManagementView.ToString
        End Function

        Protected Overrides Function GetEditPermissionId(businessEntity As StaffGroup, permissionAssister As PermissionAssister) As String
            Return PermissionCodeEnum.StaffGroupManagementEdit.ToString
        End Function
    End Class
#End Region

    Public Overrides Sub Validate()
        MyBase.Validate()

        ' Only the name is checked against its descriptor. The role fields are not validated here.
        ValidateStringProperty(StaffGroup.NameDescriptor, Me.m_Name)
    End Sub

#Region "Load Options"
    ''' <summary>
    ''' Each field that is set adds one filter condition to the generated query. A field left at
    ''' Nothing adds none. LoadStaffGroupUsers does not filter rows; StaffGroup.Load reads it to
    ''' decide whether to batch-load the links.
    ''' </summary>
    Public Class StaffGroupLoadOptions
        Inherits OnSiteBusinessEntityLoadOptions

        Public StaffGroupID As Guid?
        Public UserIDs As IEnumerable(Of Guid)
        Public ForFileSyncGroupEntityType As SyncGroupEntityType
        Public ForDataSyncGroupEntityType As SyncGroupEntityType
        Public Property LoadStaffGroupUsers As Boolean

        Protected Overrides Function GetPopulatedQueryBuilder() As LoadOptionsQueryBuilder
            Dim LoadQueryBuilder As LoadOptionsQueryBuilder = MyBase.GetPopulatedQueryBuilder()

            ' The alias "t" must match the alias used in the EXISTS conditions below and in the
            ' join built by StaffGroup.Load.
            LoadQueryBuilder.PrimaryTable = New LoadOptionsQueryBuilderTable With {.TableName = StaffGroup.STAFFGROUP_DATABASE_TABLE, .TableAlias = "t"}
            LoadQueryBuilder.PrimaryKeyColumns.Add(StaffGroup.StaffGroupIDDescriptor)

            If UserIDs IsNot Nothing Then
                Dim StringBuilder As New StringBuilder(128)
                ' This condition keeps groups that have at least one StaffGroupUser row for any of
                ' the listed users. The table alias and column names are substituted before the ID
                ' list.
                StringBuilder.Append("EXISTS (SELECT NULL FROM <StaffGroupUserTable> WHERE <TableAlias>.<StaffGroupStaffGroupIDColumn> = <StaffGroupUserTable>.<StaffGroupUserStaffGroupIDColumn> AND <StaffGroupUserTable>.<StaffGroupUserUserIDColumn> IN ('<UserIDs>'))")
                StringBuilder.Replace("<TableAlias>", LoadQueryBuilder.PrimaryTable.TableAlias)
                StringBuilder.Replace("<StaffGroupUserTable>", "StaffGroupUser")
                StringBuilder.Replace("<StaffGroupStaffGroupIDColumn>", StaffGroup.StaffGroupIDDescriptor.DatabaseColumnName)
                StringBuilder.Replace("<StaffGroupUserStaffGroupIDColumn>", StaffGroupUser.StaffGroupIDDescriptor.DatabaseColumnName)
                StringBuilder.Replace("<StaffGroupUserUserIDColumn>", StaffGroupUser.UserIDDescriptor.DatabaseColumnName)
                ' The IDs are joined into a quoted IN list. For example, two IDs a and b give IN
                ' ('a','b'). Guid text holds only hex digits and hyphens. An empty sequence gives
                ' IN (NULL), which matches no row.
                StringBuilder.Replace("'<UserIDs>'", If(UserIDs.Any(), "'" & String.Join("','", UserIDs) & "'", "NULL"))

                ' The finished condition is added after every placeholder has been replaced.
                LoadQueryBuilder.AddFilter(StringBuilder.ToString)
            End If

            ' This keeps groups that have a matching row in the data sync link table for the given
            ' parent sync group and entity type. Both values are passed as SQL parameters rather
            ' than as text.
            If (Not ForDataSyncGroupEntityType Is Nothing) Then
                Dim StringBuilder As StringBuilder = New StringBuilder(128)
                StringBuilder.Append("EXISTS (SELECT NULL ")
                StringBuilder.Append("FROM <Schema>.<SyncGroupEntityTypeStaffGroupTable> sgetsg ")
                StringBuilder.Append("WHERE <TableAlias>.<StaffGroupStaffGroupIDColumn> = sgetsg.<EntityTypeStaffGroupID> AND ")
                StringBuilder.Append("sgetsg.<ParentSyncGroupID> = <SyncGroupIDParam> AND sgetsg.<ParentEntityType> = <EntityTypeParam>)")
                StringBuilder.Replace("<TableAlias>", LoadQueryBuilder.PrimaryTable.TableAlias)
                StringBuilder.Replace("<SyncGroupEntityTypeStaffGroupTable>", "SyncGroupEntityTypeDataStaffGroup")
                StringBuilder.Replace("<StaffGroupStaffGroupIDColumn>", StaffGroup.StaffGroupIDDescriptor.DatabaseColumnName)
                StringBuilder.Replace("<EntityTypeStaffGroupID>", SyncGroupEntityType.StaffGroupDataReference_StaffGroupID.DatabaseColumnName)
                StringBuilder.Replace("<ParentSyncGroupID>", SyncGroupEntityType.StaffGroupDataReference_ParentSyncGroupID.DatabaseColumnName)
                StringBuilder.Replace("<ParentEntityType>", SyncGroupEntityType.StaffGroupDataReference_ParentEntityType.DatabaseColumnName)
                StringBuilder.Replace("<SyncGroupIDParam>", LoadQueryBuilder.AddSqlParameter(ForDataSyncGroupEntityType.ParentSyncGroupId).ParameterName)
                StringBuilder.Replace("<EntityTypeParam>", LoadQueryBuilder.AddSqlParameter(ForDataSyncGroupEntityType.EntityType).ParameterName)
                LoadQueryBuilder.AddFilter(StringBuilder.ToString)
            End If

            ' This mirrors the data sync filter above, but uses the file sync link table and its
            ' columns.
            If (Not ForFileSyncGroupEntityType Is Nothing) Then
                Dim StringBuilder As StringBuilder = New StringBuilder(128)

                StringBuilder.Append("EXISTS (SELECT NULL ")
                StringBuilder.Append("FROM <Schema>.<SyncGroupEntityTypeStaffGroupTable> sgetsg ")
                StringBuilder.Append("WHERE <TableAlias>.<StaffGroupStaffGroupIDColumn> = sgetsg.<EntityTypeStaffGroupID> AND ")
                StringBuilder.Append("sgetsg.<ParentSyncGroupID> = <SyncGroupIDParam> AND sgetsg.<ParentEntityType> = <EntityTypeParam>)")
                StringBuilder.Replace("<TableAlias>", LoadQueryBuilder.PrimaryTable.TableAlias)
                StringBuilder.Replace("<SyncGroupEntityTypeStaffGroupTable>", "SyncGroupEntityTypeFileStaffGroup")
                StringBuilder.Replace("<StaffGroupStaffGroupIDColumn>", StaffGroup.StaffGroupIDDescriptor.DatabaseColumnName)
                StringBuilder.Replace("<EntityTypeStaffGroupID>", SyncGroupEntityType.StaffGroupFileReference_StaffGroupID.DatabaseColumnName)
                StringBuilder.Replace("<ParentSyncGroupID>", SyncGroupEntityType.StaffGroupFileReference_ParentSyncGroupID.DatabaseColumnName)
                StringBuilder.Replace("<ParentEntityType>", SyncGroupEntityType.StaffGroupFileReference_ParentEntityType.DatabaseColumnName)
                StringBuilder.Replace("<SyncGroupIDParam>", LoadQueryBuilder.AddSqlParameter(ForFileSyncGroupEntityType.ParentSyncGroupId).ParameterName)
                StringBuilder.Replace("<EntityTypeParam>", LoadQueryBuilder.AddSqlParameter(ForFileSyncGroupEntityType.EntityType).ParameterName)
                LoadQueryBuilder.AddFilter(StringBuilder.ToString)
            End If

            ' An equality filter is added only when an ID is set, so a single group can be loaded
            ' by key.
            If Me.StaffGroupID.HasValue Then LoadQueryBuilder.AddEqualityFilter(Of Guid?)(StaffGroup.StaffGroupIDDescriptor, Me.StaffGroupID)
            Return LoadQueryBuilder

        End Function
    End Class
#End Region

#Region "Enums"
    ''' <summary>
    ''' The values 0, 1 and 2 are stored as integers. None, at 0, is the default role of a new
    ''' group.
    ''' </summary>
    Public Enum SupervisorRoleEnum
        None
        Supervisor
        ConstructionManager

    End Enum

    ''' <summary>
    ''' The values 0, 1 and 2 are stored as integers. None, at 0, is the default salesperson role of
    ''' a new group.
    ''' </summary>
    Public Enum SalespersonRoleEnum
        None
        Salesperson
        AreaManager

    End Enum
#End Region
End Class
