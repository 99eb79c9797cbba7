' Abstract base for permissions generated from business entities. Load converts the root entities
' into permission trees and attaches new roots under the permission for RootPermissionCode. It
' returns the roots together with all their descendants of the same type. Deleting one also clears
' its rows in the user and group assignment tables.
Imports FenvoRix.Foundation

Public MustInherit Class OscDynamicPermission(Of TEntity)
    Inherits CsPermission

    Public Sub New(referencedEntity As TEntity, sequence As Integer)
        MyBase.New(sequence)
        m_ReferencedEntity = referencedEntity

    End Sub

    Private m_ReferencedEntity As TEntity

    Public NotOverridable Overrides ReadOnly Property PermissionId As String
        Get
            ' Built from the enum member name and the entity identifier; for example, root
            ' DocumentManagement with a TypeID of 42 gives "DocumentManagement_42". ConvertEntity
            ' uses this string as the key to find existing permissions.
            Return String.Concat(Me.RootPermissionCode.ToString, "_", DynamicPermissionIdentifier.ToString)
        End Get
    End Property

    Protected MustOverride ReadOnly Property RootPermissionCode As PermissionCodeEnum
    Protected MustOverride ReadOnly Property DynamicPermissionIdentifier As Object
    Protected MustOverride ReadOnly Property ParentDynamicPermissionIdentifier As Object

    Public ReadOnly Property ReferencedObject As TEntity
        Get
            Return m_ReferencedEntity
        End Get
    End Property


    Protected Overloads Shared Function Load(startingIncrement As Integer, allNodes As IEnumerable(Of TEntity), permissionLoader As IDynamicPermissionLoader(Of TEntity)) As IEnumerable(Of OscDynamicPermission(Of TEntity))

        Dim sorted = permissionLoader.TryOrderNodes(allNodes.Where(AddressOf permissionLoader.IsRootNode)).ToList
        If sorted.IsNullOrEmpty Then Return Enumerable.Empty(Of OscDynamicPermission(Of TEntity))

        ' Roots take sequences from startingIncrement upward in sorted order; for example, 100
        ' with three roots gives 100, 101 and 102.
        Dim dynamicPermissionList = sorted.Select(Function(x, i) permissionLoader.ConvertEntity(startingIncrement + i, x, PermissionDictionary)).ToList

        For Each dynamicPermission In dynamicPermissionList.Where(Function(x) x.PersistenceState = Foundation.IPersistenceState.PersistenceStateEnum.[New])
            dynamicPermission.BeginLoadEntity()
            ' New roots are placed under the permission whose code is RootPermissionCode; roots
            ' that already exist keep their current parent.
            Dim parent = CsPermission.GetPermissionFromCode(dynamicPermission.RootPermissionCode)
            dynamicPermission.ParentPermission = parent
            parent.AddChildPermission(dynamicPermission)

            dynamicPermission.EndLoadEntity()
        Next

        Dim allPermissions As List(Of OscDynamicPermission(Of TEntity)) = dynamicPermissionList

        Dim allChildren = allPermissions.SelectMany(Function(x) x.RecursivelyGetChildPermissions)

        ' Union drops any duplicates between the roots and their descendants.
        Return dynamicPermissionList.Union(allChildren.OfType(Of OscDynamicPermission(Of TEntity)))

    End Function

    Protected Overrides Function SaveDeletedEntity(sqlConn As System.Data.SqlClient.SqlConnection, Optional sqlTrans As System.Data.SqlClient.SqlTransaction = Nothing) As Integer
        Dim retVal As Integer = MyBase.SaveDeletedEntity(sqlConn, sqlTrans)

        Dim sql As Text.StringBuilder = New Text.StringBuilder(64)
        sql.Append("DELETE FROM <PermissionReferenceTable> WHERE <PermissionColumn> = <PermissionID>")
        sql.Replace("<PermissionColumn>", CsPermissionReference.PermissionDescriptor.DatabaseColumnName)
        sql.Replace("<PermissionID>", "@PermissionID")

        ' Deletes rows matching this PermissionId from both assignment tables and adds each
        ' command's affected row count to the base result. For example, a base result of 1 plus
        ' two user rows and one group row returns 4.
        Dim permissionReferenceTables As String() = {"UserPermission", "PermissionGroupPermission"}
        For Each t In permissionReferenceTables
            Using cmd As New System.Data.SqlClient.SqlCommand(sql.ToString.Replace("<PermissionReferenceTable>", t), sqlConn, sqlTrans)
                cmd.Parameters.AddWithValue("@PermissionID", PermissionId)
                retVal += cmd.ExecuteNonQuery
            End Using
        Next

        Return retVal

    End Function
    Protected Overrides Function ShouldPersistEntityToDatabase() As Boolean
        Return False
    End Function
End Class
