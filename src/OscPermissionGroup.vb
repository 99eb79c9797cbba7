' Persists a permission group to SQL Server tables whose names each subclass supplies, together
' with its permission references (a permission id plus an access flag) and its links to parent
' groups. Two shared routines load these references through SqlLoadBuilder, resolve the ids
' against the global permission list and the cached global group list, and merge the results with
' what is already held in memory. On save, parent groups are written as antecedences and the
' reference rows as dependencies, with deletes running before inserts. Permission checks on method
' calls limit who may add or remove parents and permissions. The nested PermissionReport class
' exports a grid of groups against leaf permissions to Excel.
Imports System.Drawing
Imports FenvoRix.Foundation

''' <summary>
''' Subclasses supply the two reference table names, the name column, and the two permissions that
''' govern editing. Every SQL statement and every business-rule check in this class is built from
''' these.
''' </summary>
Public MustInherit Class OscPermissionGroup
    Inherits CsPermissionGroup


#Region "Constructor and Factories"

    Protected Sub New()
        MyBase.New()
    End Sub

#End Region


#Region "Abstract Methods and Related Methods"

    ''' <summary>
    ''' Names the table of permission reference rows (group id, permission id, access flag); the
    ''' load, save and delete code all use it.
    ''' </summary>
    Protected MustOverride Function GetPermissionReferenceTableName() As String
    ''' <summary>
    ''' Names the table that links a group to a parent group (group id, parent group id).
    ''' </summary>
    Protected MustOverride Function GetPermissionGroupReferenceTableName() As String
    Protected MustOverride Function GetNameDescriptor() As BusinessEntityPropertyDescriptor

    ''' <summary>
    ''' Used as the governing permission when IsBusinessRuleCompliant decides whether a parent group
    ''' may be removed.
    ''' </summary>
    Protected MustOverride Function GetAddParentPermissionGroupPermission() As CsPermission
    ''' <summary>
    ''' Used to decide whether a permission may be inherited or removed; see
    ''' IsOrIsChildOfPermission.
    ''' </summary>
    Protected MustOverride Function GetAddPermissionPermission() As CsPermission

#End Region 'Abstract Methods and Related Methods


#Region "Method Descriptors"

    ''' <summary>
    ''' IsBusinessRuleCompliant compares these names against the requested method name, so each must
    ''' match the method it guards exactly.
    ''' </summary>
    Protected Shared InheritPermissionDescriptor As New BusinessEntityMethodDescriptor("InheritPermission")
    Protected Shared RemovePermissionDescriptor As New BusinessEntityMethodDescriptor("RemovePermission")
    Protected Shared AddPermissionGroupDescriptor As New BusinessEntityMethodDescriptor("AddParentPermissionGroup")
    Protected Shared RemovePermissionGroupDescriptor As New BusinessEntityMethodDescriptor("RemoveParentPermissionGroup")

#End Region 'Method Descriptors


#Region "Save and Persistence"

    ''' <summary>
    ''' The new key holds a single Guid element, taken from PermissionGroupID through the group id
    ''' descriptor.
    ''' </summary>
    Protected Overrides Function GetNewDataKey() As DataKey
        Dim newDataKey As New DataKey(Of Guid)
        newDataKey.Element1 = newDataKey.GetNewElement(Of Guid)(GetPermissionGroupPropertyDescriptor, PermissionGroupID)
        Return newDataKey
    End Function

    ''' <summary>
    ''' The base class finishes first; then both child collections finish their own save state, so
    ''' the references written during SaveDependencies are marked as saved as well.
    ''' </summary>
    Protected Overrides Sub EndSaveEntityInternal()
        MyBase.EndSaveEntityInternal()
        ParentPermissionGroups.EndSaveEntities()
        Permissions.EndSaveEntities()
    End Sub

    ''' <summary>
    ''' The group id is flagged as the primary key column so the builder can find the row; the name
    ''' is the only other column this class adds.
    ''' </summary>
    Protected Overrides Function GetSaveBuilder() As SqlBuilder
        Dim builder As SqlBuilder = MyBase.GetSaveBuilder()
        builder.AddColumn(GetPermissionGroupPropertyDescriptor, PermissionGroupID).IsPrimaryKeyColumn = True
        builder.AddColumn(GetNameDescriptor, Name)
        Return builder.GetSelf
    End Function

#Region "Load Permission Groups"

    ''' <summary>
    ''' Builds a UserPermissionGroup for one user from the database: first its permission rows, then
    ''' its parent links, which are resolved against the global group cache. The population happens
    ''' between BeginLoadEntity and EndLoadEntity.
    ''' </summary>
    Public Shared Function LoadSingleUserPermissions(userToLoad As User, sqlConn As SqlClient.SqlConnection, sqlTrans As SqlClient.SqlTransaction, Optional reloadPermissionGroups As Boolean = False) As UserPermissionGroup
        Dim upg As New UserPermissionGroup(userToLoad)
        upg.BeginLoadEntity()

        ' The permission reference rows are read from the subclass's table; each row becomes a new
        ' CsPermissionReference.
        Dim permRefLoadBuilder As New SqlLoadBuilder(Of CsPermissionReference) With {
            .BusinessEntityConstructorFunction = Function() New CsPermissionReference,
            .SqlTable = upg.GetPermissionReferenceTableName
        }

        ' A string id that is not among the known permissions makes the Item lookup throw
        ' KeyNotFoundException while the rows load.
        Dim allPermissions = CsPermission.GetPermissions.ToDictionary(Function(p) p.PermissionId)
        permRefLoadBuilder.AddProperty(Of String)(Sub(pr, x) pr.Permission = allPermissions.Item(x))
        permRefLoadBuilder.AddProperty(Of Boolean)(Sub(pr, x) pr.CanAccess = x)

        ' Only rows for this user's group are read.
        permRefLoadBuilder.WhereBuilder.Where(upg.GetPermissionGroupPropertyDescriptor, Op.Equal, upg.PermissionGroupID)

        upg.Permissions.AddRangeFromDatabase(permRefLoadBuilder.Load(sqlConn, sqlTrans))
        permRefLoadBuilder = Nothing

        ' When reloadPermissionGroups is True the global group cache is refreshed first. Only
        ' OscPermissionGroup instances are kept, keyed by id in a concurrent dictionary so that
        ' GetOrAdd can be used below.
        Dim allPermGroupsBE = GlobalPermissionGroup.Load(reloadPermissionGroups, sqlConn).OfType(Of OscPermissionGroup)
        Dim permGroups = allPermGroupsBE.ToConcurrentDictionary(Function(pg) pg.PermissionGroupID)
        Dim pgRefs As List(Of PermissionGroupReference) = Nothing

        Dim pgRefLoadBuilder As New SqlLoadBuilder(Of PermissionGroupReference) With {
            .SqlTable = upg.GetPermissionGroupReferenceTableName,
            .BusinessEntityConstructorFunction = Function() New PermissionGroupReference
        }
        ' GetOrAdd returns the cached group with that id when there is one; otherwise it stores
        ' upg under that id and returns it. Because of the Where clause below, x is always this
        ' group's id.
        pgRefLoadBuilder.AddMethod(Of Guid)(Sub(pg, x) pg.PermissionGroup = permGroups.GetOrAdd(x, upg), upg.GetPermissionGroupPropertyDescriptor)

        ' Every parent id must already be in the cache loaded above; if one is missing, a
        ' KeyNotFoundException with an explanatory message stops the load.
        pgRefLoadBuilder.AddMethod(
            Of Guid)(
                Sub(pg, x)
                    Dim permGroup As OscPermissionGroup = Nothing
                    If Not permGroups.TryGetValue(x, permGroup) Then Throw New KeyNotFoundException("Parent Permission Group not found after a Global Permission Group Load.")
                    pg.ParentPermissionGroup = permGroup
                End Sub, PermissionGroupReference.ParentPermissionGroupDescriptor)

        pgRefLoadBuilder.WhereBuilder.Where(upg.GetPermissionGroupPropertyDescriptor, Op.Equal, upg.PermissionGroupID)

        ' Each row adds its parent to the child side resolved above; the True argument is passed
        ' through for every row.
        pgRefs = pgRefLoadBuilder.Load(sqlConn, sqlTrans).ToList
        pgRefs.ForEach(Sub(pgr) pgr.PermissionGroup.AddParentPermissionGroup(pgr.ParentPermissionGroup, True))

        upg.EndLoadEntity()

        Return upg
    End Function


    ''' <summary>
    ''' Refreshes the permission references and parent links of every group in loadCollection,
    ''' keeping local edits that have not been saved yet. Because the SQL tables are read without a
    ''' filter, every group id found in the permission table must belong to loadCollection.
    ''' </summary>
    Protected Shared Sub LoadReferences(Of TPermissionGroup As OscPermissionGroup)(loadCollection As BusinessEntityCollection(Of TPermissionGroup), tPermissionGroupConstructorFunction As Func(Of TPermissionGroup), sqlConn As SqlClient.SqlConnection, Optional sqlTrans As SqlClient.SqlTransaction = Nothing)
        ' A sample instance is needed only to reach the instance methods that return table names
        ' and descriptors. When the collection is empty, the constructor function supplies a
        ' throwaway one.
        Dim getTPgBusinessEntity = loadCollection.FirstOrDefault

        If getTPgBusinessEntity Is Nothing Then getTPgBusinessEntity = tPermissionGroupConstructorFunction.Invoke()

        Dim tPgBusinessEntity = getTPgBusinessEntity

        Dim allTPermissionGroups = loadCollection.ToDictionary(Function(pg) pg.PermissionGroupID)
        Dim allPermissions = CsPermission.GetPermissions.ToDictionary(Function(p) p.PermissionId)

        Dim createdPermissions As List(Of CsPermissionReference) = Nothing

        Dim permissionReferenceLoadBuilder As New SqlLoadBuilder(Of CsPermissionReference) With {
            .BusinessEntityConstructorFunction = Function() New CsPermissionReference,
            .SqlTable = tPgBusinessEntity.GetPermissionReferenceTableName
        }
        ' A row whose group id is not in loadCollection makes this dictionary lookup throw
        ' KeyNotFoundException.
        permissionReferenceLoadBuilder.AddMethod(Of Guid)(Sub(pr, x) pr.PermissionGroup = allTPermissionGroups(x), tPgBusinessEntity.GetPermissionGroupPropertyDescriptor)
        permissionReferenceLoadBuilder.AddMethod(
            Of String)(
                Sub(pr, x)
                    ' An unknown permission id is rethrown as a general Exception that names the
                    ' id and keeps the original as the inner exception.
                    Try
                        pr.Permission = allPermissions(x)
                    Catch ex As KeyNotFoundException
                        Throw New Exception("Permission Reference """ & x & """ not found. It is possible Dynamic Permissions are not initialized correctly. Look in the OSC Project, frmMain.Shown method for suggestions. Note: That resolution will have to be done AFTER OSC Connectivety is initialized.", ex)
                    End Try
                End Sub, CsPermissionReference.PermissionDescriptor)
        permissionReferenceLoadBuilder.AddProperty(Of Boolean)(Sub(pr, x) pr.CanAccess = x)
        createdPermissions = permissionReferenceLoadBuilder.Load(sqlConn, sqlTrans).ToList
        permissionReferenceLoadBuilder = Nothing

        ' Two references match when both the permission id and the group id are equal, and the
        ' hash uses the same pair, so Except below compares by database key rather than by object
        ' identity.
        Dim comparer = New CustomisableEqualityComparer(Of CsPermissionReference) With {
            .ValueEqualsFunction = Function(x, y) x.Permission.PermissionId = y.Permission.PermissionId And x.PermissionGroup.PermissionGroupID = y.PermissionGroup.PermissionGroupID,
            .GetHashCodeFunction = Function(obj) (obj.Permission.PermissionId, obj.PermissionGroup.PermissionGroupID).GetHashCode
        }

        ' Any saved reference held in memory without a matching database row is dropped here;
        ' pending additions are kept.
        For Each deactivatedPermission In loadCollection.
            SelectMany(Function(pg) pg.Permissions).
            Where(Function(pr) pr.PersistenceState <> IPersistenceState.PersistenceStateEnum.Pending).
            Except(createdPermissions, comparer).
            ToList
            ' The reference is removed from the live list and also from DeletedObjects, so no
            ' delete is issued later for a row that is already gone.
            deactivatedPermission.PermissionGroup.Permissions.Remove(deactivatedPermission)
            deactivatedPermission.PermissionGroup.Permissions.DeletedObjects.Remove(deactivatedPermission)
        Next

        ' Each loaded row is matched to an in-memory reference of the same group by permission
        ' object identity.
        For Each createdPermission In createdPermissions
            Dim tempPermissionOnPermissionGroup As CsPermissionGroup = createdPermission.PermissionGroup

            Dim permission = tempPermissionOnPermissionGroup.Permissions.FirstOrDefault(Function(pr) pr.Permission Is createdPermission.Permission)

            If permission IsNot Nothing Then
                ' ShouldSaveEntity being True means the reference was changed locally, so the
                ' database value must not overwrite it.
                If permission.ShouldSaveEntity Then
                    'Do Nothing, data has been modified after Load, let it save
                Else
                    permission.CanAccess = createdPermission.CanAccess
                End If
            Else
                ' A reference deleted locally and not yet saved must not be brought back from its
                ' old row.
                If tempPermissionOnPermissionGroup.Permissions.DeletedObjects.Any(Function(pr) pr.Permission Is createdPermission.Permission) Then
                    'Do Nothing, data has been deleted after load, let it save
                Else
                    tempPermissionOnPermissionGroup.Permissions.AddFromDatabase(createdPermission)
                End If
            End If
        Next

        ' The cached global groups (without a reload or a connection) are joined with
        ' loadCollection so that parent links can point to groups outside the collection.
        Dim allPermissionGroupsBE = GlobalPermissionGroup.Load(False, Nothing).OfType(Of OscPermissionGroup)
        Dim unionedPgCollection = allPermissionGroupsBE.Union(loadCollection)
        Dim allPermissionGroups = unionedPgCollection.ToDictionary(Function(pg) pg.PermissionGroupID, Function(pg) pg)

        Dim pgRefs As List(Of PermissionGroupReference) = Nothing

        Dim pgRefLoadBuilder As New SqlLoadBuilder(Of PermissionGroupReference) With {
            .SqlTable = tPgBusinessEntity.GetPermissionGroupReferenceTableName,
            .BusinessEntityConstructorFunction = Function() New PermissionGroupReference
        }

        ' On a missing id, the lambda reloads the global groups once and rebuilds the dictionary.
        ' Because it assigns the captured variables, later calls use the refreshed dictionary. An
        ' id still missing after the reload throws KeyNotFoundException.
        Dim getPermissionGroup = Function(x As Guid) As OscPermissionGroup
                                     If Not allPermissionGroups.ContainsKey(x) Then
                                         unionedPgCollection = GlobalPermissionGroup.Load(True, Nothing).OfType(Of OscPermissionGroup).Union(loadCollection)
                                         allPermissionGroups = unionedPgCollection.ToDictionary(Function(pg) pg.PermissionGroupID, Function(pg) pg)
                                     End If
                                     Return allPermissionGroups(x)
                                 End Function

        pgRefLoadBuilder.AddMethod(Of Guid)(Sub(pg, x) pg.PermissionGroup = getPermissionGroup(x), tPgBusinessEntity.GetPermissionGroupPropertyDescriptor)

        ' The parent column is bound without an explicit descriptor, unlike the child column
        ' above.
        pgRefLoadBuilder.AddProperty(Of Guid)(Sub(pg, x) pg.ParentPermissionGroup = getPermissionGroup(x))

        pgRefs = pgRefLoadBuilder.Load(sqlConn, sqlTrans).ToList
        pgRefLoadBuilder = Nothing

        ' ToList copies the parents before RemoveParentPermissionGroup changes the collection
        ' being walked. Every existing link is cleared, so the rows loaded next become the
        ' complete parent set.
        For Each pg In loadCollection
            pg.ParentPermissionGroups.ToList.ForEach(Sub(ppg) pg.RemoveParentPermissionGroup(ppg))
        Next

        ' The same True argument as in LoadSingleUserPermissions is passed when the links are
        ' rebuilt from the rows.
        pgRefs.ForEach(Sub(pgr) pgr.PermissionGroup.AddParentPermissionGroup(pgr.ParentPermissionGroup, True))
    End Sub

#End Region 'Load Permission Groups

    ''' <summary>
    ''' RemoveAll moves every parent link and permission reference into the deleted lists first. The
    ''' two helpers therefore issue only DELETE statements, and they run before the base class
    ''' deletes the group's own row.
    ''' </summary>
    Protected Overrides Function SaveDeletedEntity(sqlConn As SqlClient.SqlConnection, Optional sqlTrans As SqlClient.SqlTransaction = Nothing) As Integer
        Dim operationsNotCancelled As Integer = 0

        ParentPermissionGroups.RemoveAll()
        Permissions.RemoveAll()

        ' The return value adds up what each step reports, so a caller sees the total across
        ' references, parent links and the group row.
        operationsNotCancelled += SavePermissionReferences(sqlConn, sqlTrans)
        operationsNotCancelled += SavePermissionGroupParentReferences(sqlConn, sqlTrans)
        operationsNotCancelled += MyBase.SaveDeletedEntity(sqlConn, sqlTrans)

        Return operationsNotCancelled
    End Function

    ''' <summary>
    ''' The parent groups are saved after the base antecedences, so a new parent exists before a
    ''' link row pointing to it is written in SaveDependencies.
    ''' </summary>
    Protected Overrides Function SaveAntecedences(sqlConn As SqlClient.SqlConnection, Optional sqlTrans As SqlClient.SqlTransaction = Nothing) As Integer
        Dim operationsNotCancelled As Integer = 0

        operationsNotCancelled += MyBase.SaveAntecedences(sqlConn, sqlTrans)

        operationsNotCancelled += SaveEntities(ParentPermissionGroups, sqlConn, sqlTrans)

        Return operationsNotCancelled
    End Function

    ''' <summary>
    ''' Permission references come before parent links; each helper writes its deletes before its
    ''' inserts or updates.
    ''' </summary>
    Protected Overrides Function SaveDependencies(sqlConn As SqlClient.SqlConnection, Optional sqlTrans As SqlClient.SqlTransaction = Nothing) As Integer
        Dim operationsNotCancelled As Integer = 0

        operationsNotCancelled += SavePermissionReferences(sqlConn, sqlTrans)
        operationsNotCancelled += SavePermissionGroupParentReferences(sqlConn, sqlTrans)

        Return operationsNotCancelled
    End Function


#Region "Save Permission References"

    ''' <summary>
    ''' All deletes go first. Then each live reference goes to both the create and the modify
    ''' helper; each helper returns 0 unless the reference's state matches it (Pending or Modified),
    ''' so at most one of them writes.
    ''' </summary>
    Private Function SavePermissionReferences(sqlConn As SqlClient.SqlConnection, Optional sqlTrans As SqlClient.SqlTransaction = Nothing) As Integer
        Dim operationsNotCancelled As Integer = 0
        For Each deletedPermissionsReference In Permissions.DeletedObjects
            operationsNotCancelled += SaveDeletedPermissionReference(deletedPermissionsReference, sqlConn, sqlTrans)
        Next

        For Each permissionReference In Permissions
            operationsNotCancelled += SaveCreatedPermissionReference(permissionReference, sqlConn, sqlTrans)
            operationsNotCancelled += SaveModifiedPermissionReference(permissionReference, sqlConn, sqlTrans)
        Next

        Return operationsNotCancelled
    End Function

    Private Function SaveCreatedPermissionReference(createdReference As CsPermissionReference, sqlConnection As SqlClient.SqlConnection, Optional sqlTrans As SqlClient.SqlTransaction = Nothing) As Integer
        Dim operationsNotCancelled As Integer

        ' Only references still Pending are inserted; for any other state the method does nothing
        ' and reports zero operations.
        If createdReference.PersistenceState <> IPersistenceState.PersistenceStateEnum.Pending Then
            operationsNotCancelled = 0
            Return operationsNotCancelled
        End If
        createdReference.BeginSaveEntity()

        Dim builder As SqlBuilder

        builder = New OnSiteSaveCreatedSqlBuilder(createdReference)

        ' The key is the pair (group id, permission id), both flagged below. If that key already
        ' exists, the insert becomes an update of the access flag.
        builder.ChangeInsertToUpdateIfPrimaryKeyExists()

        builder.AddColumn(GetPermissionGroupPropertyDescriptor, PermissionGroupID).IsPrimaryKeyColumn = True
        builder.AddColumn(CsPermission.PermissionIdDescriptor, createdReference.Permission.PermissionId).IsPrimaryKeyColumn = True
        builder.AddColumn(CsPermissionReference.CanAccessDescriptor, createdReference.CanAccess)

        operationsNotCancelled = builder.UpdateDatabase(GetPermissionReferenceTableName, sqlConnection, sqlTrans)

        Return operationsNotCancelled
    End Function

    Private Function SaveModifiedPermissionReference(modifiedReference As CsPermissionReference, sqlConn As SqlClient.SqlConnection, Optional sqlTrans As SqlClient.SqlTransaction = Nothing) As Integer
        Dim operationsNotCancelled As Integer

        ' Only Modified references are updated here; Pending ones are handled by
        ' SaveCreatedPermissionReference.
        If modifiedReference.PersistenceState <> IPersistenceState.PersistenceStateEnum.Modified Then
            operationsNotCancelled = 0
            Return operationsNotCancelled 'no modified to save
        End If
        modifiedReference.BeginSaveEntity()

        Dim builder As New OnSiteSaveModifiedSqlBuilder(modifiedReference)
        ' The group id and permission id identify the row to update; CanAccess is the only value
        ' that changes.
        builder.AddPrimaryKey(GetPermissionGroupPropertyDescriptor, PermissionGroupID)
        builder.AddPrimaryKey(CsPermission.PermissionIdDescriptor, modifiedReference.Permission.PermissionId)
        builder.AddColumn(CsPermissionReference.CanAccessDescriptor, modifiedReference.CanAccess)

        operationsNotCancelled = builder.UpdateDatabase(GetPermissionReferenceTableName, sqlConn, sqlTrans)

        Return operationsNotCancelled
    End Function

    Private Function SaveDeletedPermissionReference(deletedReference As CsPermissionReference, sqlConn As SqlClient.SqlConnection, Optional sqlTrans As SqlClient.SqlTransaction = Nothing) As Integer
        Dim operationsNotCancelled As Integer

        ' The reference is deleted only when it is in this group's DeletedObjects. Called from
        ' SavePermissionReferences this is always true, since the loop walks that same list.
        If Me.Permissions.DeletedObjects.Contains(deletedReference) = False Then
            operationsNotCancelled = 0
            Return operationsNotCancelled
        End If

        Dim pkDescriptor As BusinessEntityPropertyDescriptor = GetPermissionGroupPropertyDescriptor()
        Dim sqlBuilder As New System.Text.StringBuilder(128)
        ' The statement has the form DELETE FROM <table> WHERE <group column> = @<group column>
        ' AND PermissionID = @PermissionID. The table and column names are joined into the text,
        ' while both values are sent as parameters.
        sqlBuilder.Append("DELETE FROM ").AppendLine(GetPermissionReferenceTableName)
        sqlBuilder.Append("WHERE ").Append(pkDescriptor.DatabaseColumnName).Append(" = @")
        sqlBuilder.Append(pkDescriptor.DatabaseColumnName).AppendLine(" AND PermissionID = @PermissionID")

        Using sqlCmd As New SqlClient.SqlCommand(sqlBuilder.ToString, sqlConn, sqlTrans)
            sqlCmd.Parameters.AddDescriptor(pkDescriptor).Value = PermissionGroupID
            sqlCmd.Parameters.AddDescriptor(Of CsPermission, String)(Function(x) x.PermissionId).Value = deletedReference.Permission.PermissionId
            ' ExecuteNonQuery returns the number of rows deleted, which becomes this step's count.
            operationsNotCancelled = sqlCmd.ExecuteNonQuery()
        End Using

        Return operationsNotCancelled
    End Function

#End Region 'Save Permission References


#Region "Save Permission Group Parent References"

    ''' <summary>
    ''' Deletes run before inserts. Both helpers run on sqlConn, within sqlTrans when one is given.
    ''' </summary>
    Private Function SavePermissionGroupParentReferences(sqlConn As SqlClient.SqlConnection, Optional sqlTrans As SqlClient.SqlTransaction = Nothing) As Integer
        ' The Has... checks skip the loops entirely when nothing is pending.
        Dim operationsNotCancelled As Integer = 0

        If ParentPermissionGroups.HasDeletedEntities Then
            For Each deletedReference In ParentPermissionGroups.DeletedObjects
                operationsNotCancelled += SaveDeletedPermissionGroupParentReference(sqlConn, sqlTrans, deletedReference)
            Next
        End If

        If ParentPermissionGroups.HasPendingInsertedEntities Then
            ' InsertBucket holds the parent links added since the last save; each one becomes a
            ' new row.
            For Each createdReference In ParentPermissionGroups.InsertBucket
                operationsNotCancelled += SaveCreatedPermissionGroupParentReference(sqlConn, sqlTrans, createdReference)
            Next
        End If

        Return operationsNotCancelled
    End Function

    Private Function SaveCreatedPermissionGroupParentReference(sqlConn As SqlClient.SqlConnection, transaction As SqlClient.SqlTransaction, createdReference As CsPermissionGroup) As Integer
        ' The parent column has no descriptor on the group itself, so one is built here as a
        ' uniqueidentifier.
        Dim parentIdDescriptor As New BusinessEntityPropertyDescriptor(SqlDbType.UniqueIdentifier) With {.DatabaseColumnName = "ParentPermissionGroupId"}

        Dim sqlBuilder As SqlBuilder

        ' Unlike permission references, no insert-to-update switch is set up here, so each new
        ' link is written as a new row.
        sqlBuilder = New OnSiteSaveCreatedReferenceSqlBuilder

        sqlBuilder.AddColumn(GetPermissionGroupPropertyDescriptor, Me.PermissionGroupID)
        sqlBuilder.AddColumn(parentIdDescriptor, createdReference.PermissionGroupID)

        Return sqlBuilder.UpdateDatabase(GetPermissionGroupReferenceTableName, sqlConn, transaction)
    End Function

    Private Function SaveDeletedPermissionGroupParentReference(sqlConn As SqlClient.SqlConnection, transaction As SqlClient.SqlTransaction, deletedReference As CsPermissionGroup) As Integer
        Dim operationsNotCancelled As Integer

        ' The same guard as SaveDeletedPermissionReference; it always passes when called from the
        ' loop in SavePermissionGroupParentReferences.
        If ParentPermissionGroups.DeletedObjects.Contains(deletedReference) = False Then
            operationsNotCancelled = 0
            Return operationsNotCancelled
        End If

        Dim pkDescriptor As BusinessEntityPropertyDescriptor = GetPermissionGroupPropertyDescriptor()
        Dim sqlBuilder As New System.Text.StringBuilder(128)
        ' The statement has the form DELETE FROM <table> WHERE <group column> = @<group column>
        ' AND ParentPermissionGroupID = @ParentPermissionGroupID, with the parent id as a Guid
        ' parameter.
        sqlBuilder.Append("DELETE FROM ").AppendLine(GetPermissionGroupReferenceTableName)
        sqlBuilder.Append("WHERE ").Append(pkDescriptor.DatabaseColumnName).Append(" = @")
        sqlBuilder.Append(pkDescriptor.DatabaseColumnName).AppendLine(" AND ParentPermissionGroupID = @ParentPermissionGroupID")

        Using sqlCmd As New SqlClient.SqlCommand(sqlBuilder.ToString, sqlConn, transaction)
            sqlCmd.Parameters.AddDescriptor(pkDescriptor).Value = PermissionGroupID
            sqlCmd.Parameters.Add("ParentPermissionGroupID", SqlDbType.UniqueIdentifier).Value = deletedReference.PermissionGroupID
            operationsNotCancelled = sqlCmd.ExecuteNonQuery()
        End Using

        Return operationsNotCancelled
    End Function


#End Region 'Save Permission Group Parent References

#End Region 'Save and Persistence


#Region "Directly Declare Database Table Dependencies"

    ''' <summary>
    ''' Every key column and WHERE clause in this class comes from this descriptor, so an override
    ''' changes the column name used in all the group's tables at once.
    ''' </summary>
    Protected Overridable Function GetPermissionGroupPropertyDescriptor() As BusinessEntityPropertyDescriptor
        Return CsPermissionGroup.PermissionGroupIDDescriptor
    End Function

#End Region 'Directly Declare Database Table Dependencies


#Region "CanEdit Methods"

    ''' <summary>
    ''' The check is made on the given group against the logged-in user's group; a Nothing argument
    ''' gives False without asking.
    ''' </summary>
    Public Shared Function CanCreateInstance(Of TPermissionGroup As OscPermissionGroup)(permissionGroup As TPermissionGroup) As Boolean
        'First, permission is not relevent if user has no permission group
        If permissionGroup Is Nothing Then
            Return False
        End If

        Return permissionGroup.CanCreateMe(User.CurrentlyLoggedInUser.PermissionGroup)
    End Function

    ''' <summary>
    ''' Works like CanCreateInstance, but asks CanDeleteMe.
    ''' </summary>
    Public Shared Function CanDeleteInstance(Of TPermissionGroup As OscPermissionGroup)(permissionGroup As TPermissionGroup) As Boolean
        'First, permission is not relevent if user has no permission group
        If permissionGroup Is Nothing Then
            Return False
        End If

        Return permissionGroup.CanDeleteMe(User.CurrentlyLoggedInUser.PermissionGroup)
    End Function

    ''' <summary>
    ''' The base check runs first; a group is relevant only when the base agrees and the logged-in
    ''' user is not User.Controller.
    ''' </summary>
    Protected Overrides Function IsPermissionRelevant(permissionAssister As PermissionAssister) As Boolean
        If Not MyBase.IsPermissionRelevant(permissionAssister) Then
            Return False
        End If

        'Should never be able to modify the controller
        Return Not User.CurrentlyLoggedInUser Is User.Controller
    End Function

    ''' <summary>
    ''' Only InvokeMethod requests are checked further, and only for the four method names above;
    ''' any other request or name that gets past the base check returns True.
    ''' </summary>
    Protected Overrides Function IsBusinessRuleCompliant(permissionAssister As PermissionAssister) As Boolean
        If Not MyBase.IsBusinessRuleCompliant(permissionAssister) Then
            Return False
        End If

        If permissionAssister.PermissionRequest.HasFlag(Foundation.PermissionRequestEnum.InvokeMethod) Then
            ' DirectCast expects every InvokeMethod request to carry a MethodPermissionAssister
            ' and throws InvalidCastException for any other type.
            Dim methodPermissionAssister = DirectCast(permissionAssister, MethodPermissionAssister)

            If permissionAssister.Name = AddPermissionGroupDescriptor.Name Then
                Dim permissionGroup = CType(methodPermissionAssister.Arguments.First, CsPermissionGroup)

                If permissionGroup Is Nothing Then
                    Return False
                Else
                    ' Adding a parent depends on CanInheritFromGroup for that parent; a Nothing
                    ' argument is refused.
                    Return CanInheritFromGroup(permissionGroup)
                End If
            ElseIf permissionAssister.Name = RemovePermissionGroupDescriptor.Name Then
                Dim addParentPermissionGroupPermission = GetAddParentPermissionGroupPermission()
                Dim permissionGroup = CType(methodPermissionAssister.Arguments.First, CsPermissionGroup)

                If permissionGroup Is Nothing Then
                    Return False
                Else
                    ' GetValueOrDefault turns a Nothing answer from the user's group into False.
                    Return User.CurrentlyLoggedInUser.PermissionGroup.CanPermissionGroupBeRemoved(Me, permissionGroup, addParentPermissionGroupPermission).GetValueOrDefault
                End If
            ElseIf permissionAssister.Name = InheritPermissionDescriptor.Name Then
                Dim addPermissionPermission = GetAddPermissionPermission()
                Dim permission = CType(methodPermissionAssister.Arguments.First, CsPermission)

                If permission Is Nothing Then
                    Return False
                ElseIf User.CurrentlyLoggedInUser Is User.Controller Then
                    Return True
                Else
                    ' This passes when the requested permission is the add-permission permission
                    ' itself or one of its ancestors. Otherwise this If ends without returning and
                    ' the method reaches Return True at the end.
                    If IsOrIsChildOfPermission(permission, addPermissionPermission) Then
                        Return User.CurrentlyLoggedInUser.PermissionGroup.CanMaintainPermissionsBeInherited(Me, permission, addPermissionPermission).GetValueOrDefault
                    End If
                End If

            ElseIf permissionAssister.Name = RemovePermissionDescriptor.Name Then
                Dim addPermissionPermission = GetAddPermissionPermission()
                Dim permission = CType(methodPermissionAssister.Arguments.First, CsPermission)

                If permission Is Nothing Then
                    Return False
                ElseIf User.CurrentlyLoggedInUser Is User.Controller Then
                    Return True
                Else
                    ' Same test as the inherit branch, but asks CanMaintainPermissionsBeRemoved.
                    If IsOrIsChildOfPermission(permission, addPermissionPermission) Then
                        Return User.CurrentlyLoggedInUser.PermissionGroup.CanMaintainPermissionsBeRemoved(Me, permission, addPermissionPermission).GetValueOrDefault
                    End If
                End If
            End If
        End If

        Return True
    End Function

    ''' <summary>
    ''' Walks up from childPermission through ParentPermission, comparing references, until it meets
    ''' parentPermission or runs out of parents. For example, with a chain root &gt; mid &gt; leaf,
    ''' calling it with (root, leaf) checks leaf, then mid, then root, and returns True.
    ''' </summary>
    Private Function IsOrIsChildOfPermission(parentPermission As CsPermission, childPermission As CsPermission) As Boolean
        If childPermission Is parentPermission Then
            Return True
        Else
            Return childPermission.ParentPermission IsNot Nothing AndAlso IsOrIsChildOfPermission(parentPermission, childPermission.ParentPermission)
        End If
    End Function

#End Region 'CanEdit Methods


#Region "Permission Reference Class"

    ''' <summary>
    ''' Holds one row of the parent link table during loading; the two properties map to the
    ''' PermissionGroupID and ParentPermissionGroupID columns.
    ''' </summary>
    Private Class PermissionGroupReference
        Inherits BusinessEntityBase

        ''' <summary>
        ''' The descriptor is built from the property expression so the load builder can bind the
        ''' parent id column to ParentPermissionGroup.
        ''' </summary>
        Public Shared ReadOnly ParentPermissionGroupDescriptor As BusinessEntityPropertyDescriptor = BusinessEntityPropertyDescriptor.GetPropertyDescriptor(Of PermissionGroupReference, CsPermissionGroup)(Function(x) x.ParentPermissionGroup)

        Public Sub New()
            MyBase.New()
        End Sub

        <BusinessEntityPropertyDescriptor(SqlDbType.UniqueIdentifier, DatabaseColumnName:="PermissionGroupID")>
        Public Property PermissionGroup As CsPermissionGroup

        <BusinessEntityPropertyDescriptor(SqlDbType.UniqueIdentifier, DatabaseColumnName:="ParentPermissionGroupID")>
        Public Property ParentPermissionGroup As CsPermissionGroup

    End Class

#End Region 'Permission Reference Class


#Region "PermissionReport Class"
    ''' <summary>
    ''' Builds the Excel sheet in three steps. Description cells go into a dictionary keyed by
    ''' A1-style address; group names are added in row 1 to the right of the descriptions; the check
    ''' or cross for each leaf is kept in a second dictionary under the same address format.
    ''' </summary>
    Public Class PermissionReport
        Private Const CHARACTERS_IN_ALPHABET As Integer = 26
        Private Const ASCII_UPPERCASE_A_CHARACTER_NUMBER As Integer = 65

        ''' <summary>
        ''' Lays the permission tree out down the left side starting at row 2, merging each
        ''' description across and down to cover its leaves. Each group gets a column whose cells
        ''' come from an ADODB recordset, then the sheet is shown to the user.
        ''' </summary>
        Public Shared Sub GenerateAndExport(permissionGroupList As IEnumerable(Of OscPermissionGroup), Optional sheetName As String = "Permission Matrix")
            Dim checkMark As String = ChrW(&H2714)
            Dim xMark As String = "X"

            Dim firstPermissionsRow = 1
            Dim maxPermissionDescriptionColumns As Integer
            Dim excelCellDictionary As New Dictionary(Of String, String)

            Dim rowsBeforePermissions As Integer
            Dim excelCheckMarkDictionary As Dictionary(Of String, Boolean)

            ' Each COM object is wrapped in a Using block, so the objects are disposed in reverse
            ' order when the method ends, even after Excel is left open for the user.
            Using xlApp = ComWrapper.Wrap(New Microsoft.Office.Interop.Excel.Application)
                Using xlBook = ComWrapper.Wrap(xlApp.WrappedObject.Workbooks.Add())
                    Using xlSheets = ComWrapper.Wrap(xlBook.WrappedObject.Worksheets)
                        Using xlSheet = ComWrapper.Wrap(CType(xlSheets.WrappedObject.Add(), Microsoft.Office.Interop.Excel.Worksheet))

                            ' Every worksheet except the newly added one is deleted, so the
                            ' workbook ends up with exactly this one sheet.
                            For Each sheet As Microsoft.Office.Interop.Excel.Worksheet In xlSheets.WrappedObject
                                If sheet IsNot xlSheet.WrappedObject Then
                                    sheet.Delete()
                                End If
                            Next

                            xlSheet.WrappedObject.Name = sheetName

                            ' Permissions with no children are the leaves; each takes one row, so
                            ' this count is also the number of data rows.
                            Dim permissionCount = CsPermission.GetPermissions.
                                Where(Function(p) p.ChildrenPermissions.Any = False).
                                Count

                            ' The return value is the deepest description column, for example 3
                            ' for a tree of depth three. Adding 1 gives 4, so the first group
                            ' column is 5 (E).
                            rowsBeforePermissions = PopulatePerimssionDescriptionCells(excelCellDictionary, firstPermissionsRow)
                            maxPermissionDescriptionColumns = rowsBeforePermissions + 1

                            ' The merges are done before any values are written, using only the
                            ' dictionary's addresses.
                            MergeCells(excelCellDictionary, xlSheet, maxPermissionDescriptionColumns, permissionCount, firstPermissionsRow)

                            ' This call also adds each group's name to excelCellDictionary in row
                            ' 1, which is why the write loop below runs after it.
                            excelCheckMarkDictionary = PermissionAccessResultsDictionary(excelCellDictionary, permissionGroupList, maxPermissionDescriptionColumns)

                            For Each xlCell In excelCellDictionary
                                xlSheet.WrappedObject.Range(xlCell.Key).Value = xlCell.Value
                            Next

                            ' These two rules colour cells equal to the check mark green and cells
                            ' equal to X red; the indexes 1 and 2 below depend on this order.
                            xlSheet.WrappedObject.Rows.FormatConditions.Add(
                                                Type:=Microsoft.Office.Interop.Excel.XlFormatConditionType.xlCellValue,
                                                Operator:=Microsoft.Office.Interop.Excel.XlFormatConditionOperator.xlEqual,
                                                Formula1:=checkMark)

                            xlSheet.WrappedObject.Rows.FormatConditions.Add(
                                                Type:=Microsoft.Office.Interop.Excel.XlFormatConditionType.xlCellValue,
                                                Operator:=Microsoft.Office.Interop.Excel.XlFormatConditionOperator.xlEqual,
                                                Formula1:=xMark)

                            CType(xlSheet.WrappedObject.Rows.FormatConditions(1), Microsoft.Office.Interop.Excel.FormatCondition).Interior.Color = Color.Green
                            CType(xlSheet.WrappedObject.Rows.FormatConditions(2), Microsoft.Office.Interop.Excel.FormatCondition).Interior.Color = Color.Red


                            Dim objRS As ADODB.Recordset
                            Dim objParam As ADODB.FieldAttributeEnum = ADODB.FieldAttributeEnum.adFldIsNullable Or ADODB.FieldAttributeEnum.adFldMayBeNull Or ADODB.FieldAttributeEnum.adFldUpdatable
                            objRS = New ADODB.Recordset

                            ' One text field is added per group, named by that group's column
                            ' letter, such as E, F and so on, so that the field name plus a row
                            ' number gives a key in excelCheckMarkDictionary.
                            For i = 1 To permissionGroupList.Count()
                                objRS.Fields.Append(ConvertColumnNumberToString(maxPermissionDescriptionColumns + i),
                                                    ADODB.DataTypeEnum.adVarWChar, ExcelCellCharacterLimit)
                                objRS.Fields(ConvertColumnNumberToString(maxPermissionDescriptionColumns + i)).Attributes = objParam
                            Next

                            objRS.Open()

                            ' One record is added per leaf row. Record i holds row i +
                            ' firstPermissionsRow, for example row 2 for the first leaf, matching
                            ' the rows used in PermissionAccessResultsDictionary.
                            For i = 1 To permissionCount
                                objRS.AddNew()

                                For Each field As ADODB.Field In objRS.Fields.OfType(Of ADODB.Field)
                                    If excelCheckMarkDictionary.ContainsKey(field.Name & (i + firstPermissionsRow).ToString) Then
                                        If excelCheckMarkDictionary.GetValueOrDefault(field.Name & (i + firstPermissionsRow).ToString) Then
                                            field.Value = checkMark
                                        Else
                                            field.Value = xMark
                                        End If

                                    Else
                                        ' A cell with no computed result shows this text rather
                                        ' than being left empty.
                                        field.Value = "ERROR: MISSING"
                                    End If
                                Next

                            Next

                            ' The cursor is moved back to the first record so that
                            ' CopyFromRecordset copies every row.
                            If Not objRS.BOF Then
                                objRS.MoveFirst()
                            End If

                            ' The records are pasted in one block, starting at the first group
                            ' column in row 2.
                            xlSheet.WrappedObject.Range(ConvertColumnNumberToString(maxPermissionDescriptionColumns + 1) & (firstPermissionsRow + 1).ToString).CopyFromRecordset(objRS)

                            ' Freezing at this cell keeps the description columns and the header
                            ' row visible while scrolling.
                            xlSheet.WrappedObject.Application.Range(ConvertColumnNumberToString(maxPermissionDescriptionColumns + 1) & firstPermissionsRow + 1).Select()
                            xlSheet.WrappedObject.Application.ActiveWindow.FreezePanes = True
                            xlSheet.WrappedObject.Columns.WrapText = True
                            ' In Excel header codes, &P and &N stand for the current page number
                            ' and the total page count.
                            xlSheet.WrappedObject.PageSetup.LeftHeader = "Page &P/&N"
                            xlSheet.WrappedObject.PageSetup.RightHeader = Date.Now.ToLongDateString & " " & Date.Now.ToLongTimeString
                            ' Excel is made visible and handed over to the user, so the workbook
                            ' stays open after the wrappers are disposed.
                            xlApp.WrappedObject.Application.Visible = True
                            xlApp.WrappedObject.UserControl = True
                        End Using
                    End Using
                End Using
            End Using

        End Sub

        ''' <summary>
        ''' Merges each description cell. First it merges across, when no other entry lies to its
        ''' right up to maxColumnsToMergeAcross. Then it merges down until the next row that has an
        ''' entry in its own column or to the left of it.
        ''' </summary>
        Private Shared Sub MergeCells(excelCellDictionary As Dictionary(Of String, String), xlSheet As ComWrapper.ComWrapper(Of Microsoft.Office.Interop.Excel.Worksheet), maxColumnsToMergeAcross As Integer, numberOfLeafPermissions As Integer, rowsBeforePermissions As Integer)
            For Each cell In excelCellDictionary
                Dim cellString As String = cell.Key
                ' A key such as B12 splits into the row part 12 and the column part B.
                Dim cellRowString As String = System.Text.RegularExpressions.Regex.Replace(cell.Key, "[A-Z]", "")
                Dim cellColumnString As String = System.Text.RegularExpressions.Regex.Replace(cell.Key, "[0-9]", "")
                Dim cellRowNumber As Integer
                Dim cellColumnNumber As Integer
                Integer.TryParse(cellRowString, cellRowNumber)

                cellColumnNumber = ConvertColumnStringToNumber(cellColumnString)

                Dim c = cellColumnNumber
                ' c is moved forward before each check; a merge is made only when c reaches
                ' maxColumnsToMergeAcross without finding another entry. A cell already in that
                ' last column never merges across.
                Do While c <= maxColumnsToMergeAcross

                    c += 1
                    If excelCellDictionary.GetValueOrDefault(ConvertColumnNumberToString(c) & cellRowNumber) IsNot Nothing Then Exit Do

                    If c = maxColumnsToMergeAcross Then
                        Dim mergeRange As String = cellString & ":" & ConvertColumnNumberToString(c) & cellRowNumber.ToString
                        CType(xlSheet.WrappedObject, Microsoft.Office.Interop.Excel._Worksheet).Range(mergeRange).Merge()
                    End If

                Loop

                ' The last row of data is numberOfLeafPermissions + rowsBeforePermissions; here
                ' the caller passes firstPermissionsRow (1), so with 5 leaves the search stops at
                ' row 6.
                For r = cellRowNumber + 1 To numberOfLeafPermissions + rowsBeforePermissions
                    ' If the very next row already has an entry at or left of this column, the
                    ' cell covers a single row and is not merged down.
                    If DictionaryContainsContentEarlierInRow(excelCellDictionary, cellColumnNumber, r) Then Exit For

                    If r = numberOfLeafPermissions + rowsBeforePermissions OrElse DictionaryContainsContentEarlierInRow(excelCellDictionary, cellColumnNumber, r + 1) Then
                        Dim mergeRange As String = cellString & ":" & cellColumnString & r.ToString
                        CType(xlSheet.WrappedObject, Microsoft.Office.Interop.Excel._Worksheet).Range(mergeRange).Merge()

                        ' Cells in column 1 (root permissions) also have their rows grouped in the
                        ' sheet's outline, from the cell's row down to r - 1.
                        If cellColumnNumber = 1 Then
                            Dim groupRange As String = cellString & ":" & cellColumnString & (r - 1).ToString
                            DirectCast(xlSheet.WrappedObject, Microsoft.Office.Interop.Excel._Worksheet).Range(groupRange).Rows.Group()
                        End If

                        Exit For
                    End If
                Next

            Next

        End Sub

        ''' <summary>
        ''' Sets the width of each recordset text field; the larger limit is used only when the
        ''' installed-Office check passes.
        ''' </summary>
        Private Shared Function ExcelCellCharacterLimit() As Integer
            If MsOffice.IsExcel2007OrLaterInstalled Then
                Return 32767
            Else
                Return 900
            End If
        End Function

        ''' <summary>
        ''' Scans from columnNumber leftwards to column 1 for any entry in that row. An entry there
        ''' marks the start of another branch, which ends the area the cell above can be merged
        ''' into.
        ''' </summary>
        Private Shared Function DictionaryContainsContentEarlierInRow(excelCellDictionary As Dictionary(Of String, String), columnNumber As Integer, rowNumber As Integer) As Boolean
            For c = columnNumber To 1 Step -1
                If excelCellDictionary.GetValueOrDefault(ConvertColumnNumberToString(c) & rowNumber.ToString) IsNot Nothing Then
                    Return True
                End If
            Next
            Return False
        End Function

        ''' <summary>
        ''' Places each root permission in column A, starting one row below the header row, and
        ''' moves the next root down by its own leaf count. For example, a root with two leaf
        ''' children fills A2, B2 and B3, and the next root starts at A4.
        ''' </summary>
        Private Shared Function PopulatePerimssionDescriptionCells(excelCellDictionary As Dictionary(Of String, String), rowsBeforePermissions As Integer) As Integer
            Dim maxColumns As Integer

            Dim rootPermissions = CsPermission.GetPermissions.Where(Function(p) p.ParentPermission Is Nothing)

            Dim startRow = rowsBeforePermissions + 1
            Dim startColumn As Integer = 1
            maxColumns = startColumn

            For Each permission In rootPermissions
                Dim cellDescription As String = Nothing
                cellDescription = permission.Description
                excelCellDictionary.Add(ConvertColumnNumberToString(startColumn) & startRow.ToString, cellDescription)

                Dim numberOfLeafPerm = NumberOfLeafPermissions(permission)
                ' The children are written starting on the root's own row, one column to the
                ' right.
                Dim maxColumn = PopulatePerimssionDescriptionChildrenCells(excelCellDictionary, permission, startRow, startColumn)

                If maxColumn > maxColumns Then maxColumns = maxColumn

                startRow += numberOfLeafPerm
            Next

            Return maxColumns
        End Function

        ''' <summary>
        ''' Returns the deepest column used below this permission, or 0 for a leaf. For example, a
        ''' permission with leaf children only, called with startCol 1, returns 2.
        ''' </summary>
        Private Shared Function PopulatePerimssionDescriptionChildrenCells(excelCellDictionary As Dictionary(Of String, String), permission As CsPermission, startRow As Integer, startCol As Integer) As Integer
            Dim maxColumn As Integer = 0

            startCol += 1
            If permission.ChildrenPermissions.Any Then
                maxColumn = startCol
            End If

            For Each childPermission In permission.ChildrenPermissions
                Dim cellDescription As String = Nothing
                cellDescription = childPermission.Description
                excelCellDictionary.Add(ConvertColumnNumberToString(startCol) & startRow.ToString, cellDescription)

                Dim columnMaxOfChildren = PopulatePerimssionDescriptionChildrenCells(excelCellDictionary, childPermission, startRow, startCol)

                If columnMaxOfChildren > maxColumn Then maxColumn = columnMaxOfChildren

                Dim numberOfLeafPerm = NumberOfLeafPermissions(childPermission)
                ' Each child takes as many rows as it has leaves, so the next sibling starts below
                ' all of them.
                startRow += numberOfLeafPerm
            Next

            Return maxColumn
        End Function

        ''' <summary>
        ''' Each group's results are written down its own column from row 2, one per leaf, in the
        ''' same depth-first order used to place the descriptions, so a result lines up with its
        ''' leaf's row.
        ''' </summary>
        Private Shared Function PermissionAccessResultsDictionary(excelCellDictionary As Dictionary(Of String, String), permissionGroupList As IEnumerable(Of OscPermissionGroup), numberOfPermissionDescriptionColumns As Integer) As Dictionary(Of String, Boolean)
            Dim excelUsersDictionary As New Dictionary(Of String, Boolean)

            Dim rootPermissions = CsPermission.GetPermissions.Where(Function(x) x.ParentPermission Is Nothing)

            Dim permissionDescriptionColumns As Integer = numberOfPermissionDescriptionColumns
            ' Row 1 is the header row for group names; the results start on the row below it.
            Dim permissionResultRows As Integer = 1

            For Each permissionGroup In permissionGroupList
                permissionDescriptionColumns += 1
                excelCellDictionary.Add(ConvertColumnNumberToString(permissionDescriptionColumns) & permissionResultRows.ToString, permissionGroup.Name)

                Dim permissionGroupRowStartPosition = permissionResultRows

                For Each result In rootPermissions.SelectMany(Function(x) CalculateLeafPermissionResults(permissionGroup, x))
                    permissionGroupRowStartPosition += 1
                    Dim cellReference = ConvertColumnNumberToString(permissionDescriptionColumns) & permissionGroupRowStartPosition.ToString

                    excelUsersDictionary.Add(cellReference, result)
                Next
            Next

            Return excelUsersDictionary
        End Function

        ''' <summary>
        ''' Permissions with children give no result of their own; only the leaves return a value.
        ''' FullyPermitted and IneffectiveRemove count as allowed; EffectiveDenied, IneffectiveAdded
        ''' and Unspecified count as not allowed.
        ''' </summary>
        Private Shared Function CalculateLeafPermissionResults(permissionGroup As OscPermissionGroup, permission As CsPermission) As IEnumerable(Of Boolean)
            If permission.ChildrenPermissions.Any Then ' Dont add a heading row in the excel spreadsheet
                Return permission.ChildrenPermissions.SelectMany(Function(x) CalculateLeafPermissionResults(permissionGroup, x))
            Else
                Select Case permissionGroup.GetPermissionResult(permission)
                    Case CsPermissionGroup.PermissionResultEnum.FullyPermitted, CsPermissionGroup.PermissionResultEnum.IneffectiveRemove
                        Return {True}
                    Case CsPermissionGroup.PermissionResultEnum.EffectiveDenied, CsPermissionGroup.PermissionResultEnum.IneffectiveAdded
                        Return {False}
                    Case CsPermissionGroup.PermissionResultEnum.Unspecified
                        Return {False}
                    Case Else
                        ' Any other enum value stops the report with NotImplementedException.
                        Throw New NotImplementedException("Permission Result """ & permissionGroup.GetPermissionResult(permission).ToString & """ not implemented.")
                End Select
            End If

        End Function

        ''' <summary>
        ''' A permission with no children (or a Nothing list) counts as one row. Otherwise the
        ''' counts of its children are added up: a parent of one leaf and of a node with two leaves
        ''' counts 3.
        ''' </summary>
        Private Shared Function NumberOfLeafPermissions(permission As CsPermission) As Integer
            If permission.ChildrenPermissions.IsNullOrEmpty Then
                Return 1
            Else
                Dim leafPermissionCount As Integer = 0

                For Each childPermission In permission.ChildrenPermissions
                    leafPermissionCount += NumberOfLeafPermissions(childPermission)
                Next

                Return leafPermissionCount
            End If

        End Function

        ''' <summary>
        ''' Works in base 26 with no zero digit: each pass takes the last letter from (n - 1) Mod 26
        ''' and then moves to the next place. For example, 52 gives Z, then (52 - 25) \ 26 = 1,
        ''' which gives A, so the result is AZ.
        ''' </summary>
        Public Shared Function ConvertColumnNumberToString(columnNumber As Long) As String
            ' Translate number of column to string of column letters
            ' Example: 26 = Z, 27 = AA, 120 = DP
            Dim columnLetter = String.Empty
            Dim tempCol = columnNumber

            Do
                Dim asciiSelector As Integer = CInt((tempCol - 1) Mod CHARACTERS_IN_ALPHABET)   ' Mod returns the remainder after one number is divided by another, so Number Mod Divisor returns the remainder after Number is divided by Divisor.
                columnLetter = Chr(asciiSelector + ASCII_UPPERCASE_A_CHARACTER_NUMBER) & columnLetter
                tempCol = (tempCol - asciiSelector) \ CHARACTERS_IN_ALPHABET  'sets up the loop to do the next sphere, or letter in column  
            Loop While tempCol > 0

            Return columnLetter
        End Function

        ''' <summary>
        ''' Every letter except the last is multiplied by 26 and the last letter is added on; for
        ''' example, AB gives 1 * 26 + 2 = 28.
        ''' </summary>
        Private Shared Function ConvertColumnStringToNumber(columnString As String) As Integer
            Dim columnNumber As Integer = 0
            Dim characterSet As String = Left(columnString, columnString.Length - 1)
            For c = 0 To characterSet.Length - 1
                columnNumber = ConvertChracterTo0BasedInteger(characterSet(c)) * CHARACTERS_IN_ALPHABET
            Next
            columnNumber += ConvertChracterTo0BasedInteger(columnString.Last)

            Return columnNumber
        End Function

        ''' <summary>
        ''' The character is upper-cased first, and A gives 1, B gives 2, up to Z, which gives 26.
        ''' </summary>
        Private Shared Function ConvertChracterTo0BasedInteger(character As Char) As Integer
            Dim asciiCharacterToZeroBase As Integer = ASCII_UPPERCASE_A_CHARACTER_NUMBER - 1
            Return Asc(UCase(character)) - asciiCharacterToZeroBase
        End Function

    End Class

#End Region 'PermissionReport Class

End Class
