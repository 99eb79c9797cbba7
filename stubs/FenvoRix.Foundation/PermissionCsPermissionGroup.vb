' Stand-in for FenvoRix.Foundation (the maker's framework, which can't be had): a permission group (a user's own
' group or a shared one) and its permission references. A group grants a permission through its own reference
' (CanAccess True) or through any of its parent groups; its own reference with CanAccess False denies it unless a
' parent grants it.
Namespace FenvoRix.Foundation

    Public MustInherit Class CsPermissionGroup
        Inherits BusinessEntityBaseWithSavePattern

        Public Enum PermissionResultEnum
            ''' <summary>Neither the group nor a parent says anything about the permission.</summary>
            Unspecified
            ''' <summary>Granted, by the group's own reference or by a parent group.</summary>
            FullyPermitted
            ''' <summary>The group's own reference denies it and no parent grants it.</summary>
            EffectiveDenied
            ''' <summary>The group's own reference grants it, but a permission above it in the tree is denied.</summary>
            IneffectiveAdded
            ''' <summary>The group's own reference denies it, but a parent group grants it.</summary>
            IneffectiveRemove
        End Enum

        Public Shared ReadOnly PermissionGroupIDDescriptor As BusinessEntityPropertyDescriptor = BusinessEntityPropertyDescriptor.GetPropertyDescriptor(Of CsPermissionGroup, Guid)(Function(x) x.PermissionGroupID)
        Public Shared ReadOnly NameDescriptor As BusinessEntityPropertyDescriptor = BusinessEntityPropertyDescriptor.GetPropertyDescriptor(Of CsPermissionGroup, String)(Function(x) x.Name)
        Public Shared ReadOnly SystemCodeDescriptor As BusinessEntityPropertyDescriptor = BusinessEntityPropertyDescriptor.GetPropertyDescriptor(Of CsPermissionGroup, String)(Function(x) x.SystemCode)
        Public Shared ReadOnly PermissionsDescriptor As BusinessEntityPropertyDescriptor = BusinessEntityPropertyDescriptor.GetPropertyDescriptor(Of CsPermissionGroup, BusinessEntityCollection(Of CsPermissionReference))(Function(x) x.Permissions)
        Public Shared ReadOnly ParentPermissionGroupsDescriptor As BusinessEntityPropertyDescriptor = BusinessEntityPropertyDescriptor.GetPropertyDescriptor(Of CsPermissionGroup, BusinessEntityReferenceCollection(Of CsPermissionGroup))(Function(x) x.ParentPermissionGroups)

        Private m_PermissionGroupID As Guid
        Private m_Name As String
        Private m_SystemCode As String
        Private ReadOnly m_Permissions As New BusinessEntityCollection(Of CsPermissionReference)
        Private ReadOnly m_ParentPermissionGroups As New BusinessEntityReferenceCollection(Of CsPermissionGroup)

        Protected Sub New()
            MyBase.New()
            m_PermissionGroupID = Guid.NewGuid
        End Sub

        <BusinessEntityPropertyDescriptor(SqlDbType.UniqueIdentifier, DatabaseColumnName:="PermissionGroupID", IsNullable:=False)>
        Public Property PermissionGroupID As Guid
            Get
                Return m_PermissionGroupID
            End Get
            Set(value As Guid)
                If value = m_PermissionGroupID Then Return
                OnPropertyChanging(PermissionGroupIDDescriptor)
                m_PermissionGroupID = value
                OnPropertyChanged(PermissionGroupIDDescriptor)
            End Set
        End Property

        <BusinessEntityPropertyDescriptor(SqlDbType.NVarChar, DatabaseColumnName:="Name", MaxLength:=100)>
        Public Overridable Property Name As String
            Get
                Return m_Name
            End Get
            Set(value As String)
                If String.Equals(value, m_Name) Then Return
                OnPropertyChanging(NameDescriptor)
                m_Name = value
                OnPropertyChanged(NameDescriptor)
            End Set
        End Property

        <BusinessEntityPropertyDescriptor(SqlDbType.VarChar, DatabaseColumnName:="SystemCode", MaxLength:=50)>
        Public Property SystemCode As String
            Get
                Return m_SystemCode
            End Get
            Set(value As String)
                If String.Equals(value, m_SystemCode) Then Return
                OnPropertyChanging(SystemCodeDescriptor)
                m_SystemCode = value
                OnPropertyChanged(SystemCodeDescriptor)
            End Set
        End Property

        ''' <summary>The group's own permission references.</summary>
        Public ReadOnly Property Permissions As BusinessEntityCollection(Of CsPermissionReference)
            Get
                Return m_Permissions
            End Get
        End Property

        ''' <summary>The groups this group inherits from (references: taking a parent off does not delete it).</summary>
        Public ReadOnly Property ParentPermissionGroups As BusinessEntityReferenceCollection(Of CsPermissionGroup)
            Get
                Return m_ParentPermissionGroups
            End Get
        End Property

        ''' <summary>Saves each entity in the list (not those taken out of it); returns the rows affected.</summary>
        Protected Shared Function SaveEntities(Of T As BusinessEntityBaseWithSavePattern)(entities As IEnumerable(Of T), sqlConn As SqlClient.SqlConnection, Optional sqlTrans As SqlClient.SqlTransaction = Nothing) As Integer
            Return entities.ToList.Sum(Function(e) e.SaveEntity(sqlConn, sqlTrans))
        End Function

#Region "Maintaining the group"

        ''' <summary>Adds a parent group; fromDatabase adds it as already stored (a load), not as a change.</summary>
        <MethodPermissionToken(PermissionCodeEnum.AddPermissionGroupPermissionToUserPermissionGroup, PermissionCodeEnum.ChangeParentGroupUser)>
        Public Sub AddParentPermissionGroup(permissionGroup As CsPermissionGroup, Optional fromDatabase As Boolean = False)
            If permissionGroup Is Nothing OrElse m_ParentPermissionGroups.Contains(permissionGroup) Then Return
            If fromDatabase Then
                m_ParentPermissionGroups.AddFromDataBase(permissionGroup)
            Else
                m_ParentPermissionGroups.Add(permissionGroup)
                OnPropertyChanged(ParentPermissionGroupsDescriptor)
            End If
        End Sub

        <MethodPermissionToken(PermissionCodeEnum.AddPermissionGroupPermissionToUserPermissionGroup, PermissionCodeEnum.ChangeParentGroupUser)>
        Public Sub RemoveParentPermissionGroup(permissionGroup As CsPermissionGroup)
            If m_ParentPermissionGroups.Remove(permissionGroup) Then OnPropertyChanged(ParentPermissionGroupsDescriptor)
        End Sub

        ''' <summary>Gives the group its own reference to the permission (CanAccess True grants, False denies).</summary>
        <MethodPermissionToken(PermissionCodeEnum.AddPermissionToPermissionGroup, PermissionCodeEnum.AddUserPermissionUser)>
        Public Sub InheritPermission(permission As CsPermission, Optional canAccess As Boolean = True)
            If permission Is Nothing Then Throw New ArgumentNullException(NameOf(permission))
            Dim reference = GetOwnReference(permission)
            If reference Is Nothing Then
                reference = New CsPermissionReference With {.Permission = permission, .PermissionGroup = Me, .CanAccess = canAccess}
                m_Permissions.Add(reference)
            Else
                reference.CanAccess = canAccess
            End If
            OnPropertyChanged(PermissionsDescriptor)
        End Sub

        ''' <summary>Drops the group's own reference to the permission, so only the parent groups speak for it.</summary>
        <MethodPermissionToken(PermissionCodeEnum.AddPermissionToPermissionGroup, PermissionCodeEnum.AddUserPermissionUser)>
        Public Sub RemovePermission(permission As CsPermission)
            Dim reference = GetOwnReference(permission)
            If reference IsNot Nothing AndAlso m_Permissions.Remove(reference) Then OnPropertyChanged(PermissionsDescriptor)
        End Sub

        Private Function GetOwnReference(permission As CsPermission) As CsPermissionReference
            If permission Is Nothing Then Return Nothing
            Return m_Permissions.FirstOrDefault(Function(r) r.Permission Is permission OrElse
                (r.Permission IsNot Nothing AndAlso String.Equals(r.Permission.PermissionId, permission.PermissionId)))
        End Function

#End Region

#Region "Calculating permissions"

        Public Function HasPermission(code As PermissionCodeEnum) As Boolean
            Return HasPermission(CsPermission.GetPermissionFromCode(code))
        End Function

        Public Function HasPermission(permission As CsPermission) As Boolean
            If permission Is Nothing Then Return False
            Dim result = GetPermissionResult(permission)
            Return result = PermissionResultEnum.FullyPermitted OrElse result = PermissionResultEnum.IneffectiveRemove
        End Function

        Public Function GetPermissionResult(permission As CsPermission) As PermissionResultEnum
            Return GetPermissionResult(permission, New HashSet(Of CsPermissionGroup))
        End Function

        Private Function GetPermissionResult(permission As CsPermission, visited As HashSet(Of CsPermissionGroup)) As PermissionResultEnum
            If permission Is Nothing OrElse Not visited.Add(Me) Then Return PermissionResultEnum.Unspecified
            Try
                Dim inherited = m_ParentPermissionGroups.ToList.Any(
                    Function(g)
                        Dim r = g.GetPermissionResult(permission, visited)
                        Return r = PermissionResultEnum.FullyPermitted OrElse r = PermissionResultEnum.IneffectiveRemove
                    End Function)
                Dim own = GetOwnReference(permission)
                If own Is Nothing Then
                    Return If(inherited, PermissionResultEnum.FullyPermitted, PermissionResultEnum.Unspecified)
                ElseIf Not own.CanAccess Then
                    Return If(inherited, PermissionResultEnum.IneffectiveRemove, PermissionResultEnum.EffectiveDenied)
                End If
                ' Granted here: an explicit denial of a permission above it in the tree makes the grant ineffective.
                Dim ancestor = permission.ParentPermission
                Do While ancestor IsNot Nothing
                    If GetPermissionResult(ancestor) = PermissionResultEnum.EffectiveDenied Then Return PermissionResultEnum.IneffectiveAdded
                    ancestor = ancestor.ParentPermission
                Loop
                Return PermissionResultEnum.FullyPermitted
            Finally
                visited.Remove(Me)
            End Try
        End Function

        ''' <summary>True when this group is the given group or inherits from it, directly or through its parents.</summary>
        Public Function InheritsFrom(permissionGroup As CsPermissionGroup) As Boolean
            Dim seen As New HashSet(Of CsPermissionGroup)
            Dim pending As New Stack(Of CsPermissionGroup)
            pending.Push(Me)
            Do While pending.Count > 0
                Dim g = pending.Pop
                If g Is permissionGroup Then Return True
                If seen.Add(g) Then g.ParentPermissionGroups.ToList.ForEach(Sub(p) pending.Push(p))
            Loop
            Return False
        End Function

        ''' <summary>A group may take a parent that is not itself, not already its parent, and does not inherit from it.</summary>
        Protected Function CanInheritFromGroup(permissionGroup As CsPermissionGroup) As Boolean
            If permissionGroup Is Nothing OrElse permissionGroup Is Me Then Return False
            If m_ParentPermissionGroups.Contains(permissionGroup) Then Return False
            Return Not permissionGroup.InheritsFrom(Me)
        End Function

#End Region

#Region "Who may maintain a group (asked of the maintaining user's group)"

        ''' <summary>
        ''' May the holder of this group take <paramref name="parentGroup"/> off <paramref name="permissionGroup"/>'s parents?
        ''' Nothing when it is not one of its parents.
        ''' </summary>
        Public Function CanPermissionGroupBeRemoved(permissionGroup As CsPermissionGroup, parentGroup As CsPermissionGroup, requiredPermission As CsPermission) As Boolean?
            If permissionGroup Is Nothing OrElse Not permissionGroup.ParentPermissionGroups.Contains(parentGroup) Then Return Nothing
            Return requiredPermission Is Nothing OrElse HasPermission(requiredPermission)
        End Function

        ''' <summary>
        ''' May the holder of this group give <paramref name="permission"/> to <paramref name="permissionGroup"/>? Only one who
        ''' holds both the maintaining permission and the permission itself may. Nothing when no permission is given.
        ''' </summary>
        Public Function CanMaintainPermissionsBeInherited(permissionGroup As CsPermissionGroup, permission As CsPermission, requiredPermission As CsPermission) As Boolean?
            If permissionGroup Is Nothing OrElse permission Is Nothing Then Return Nothing
            Return (requiredPermission Is Nothing OrElse HasPermission(requiredPermission)) AndAlso HasPermission(permission)
        End Function

        ''' <summary>As CanMaintainPermissionsBeInherited, for taking the permission off the group.</summary>
        Public Function CanMaintainPermissionsBeRemoved(permissionGroup As CsPermissionGroup, permission As CsPermission, requiredPermission As CsPermission) As Boolean?
            If permissionGroup Is Nothing OrElse permission Is Nothing Then Return Nothing
            Return (requiredPermission Is Nothing OrElse HasPermission(requiredPermission)) AndAlso HasPermission(permission)
        End Function

#End Region

    End Class

    ''' <summary>One group's own reference to one permission.</summary>
    Public Class CsPermissionReference
        Inherits BusinessEntityBase

        Public Shared ReadOnly PermissionDescriptor As BusinessEntityPropertyDescriptor = BusinessEntityPropertyDescriptor.GetPropertyDescriptor(Of CsPermissionReference, CsPermission)(Function(x) x.Permission)
        Public Shared ReadOnly PermissionGroupDescriptor As BusinessEntityPropertyDescriptor = BusinessEntityPropertyDescriptor.GetPropertyDescriptor(Of CsPermissionReference, CsPermissionGroup)(Function(x) x.PermissionGroup)
        Public Shared ReadOnly CanAccessDescriptor As BusinessEntityPropertyDescriptor = BusinessEntityPropertyDescriptor.GetPropertyDescriptor(Of CsPermissionReference, Boolean)(Function(x) x.CanAccess)

        Private m_Permission As CsPermission
        Private m_PermissionGroup As CsPermissionGroup
        Private m_CanAccess As Boolean

        Public Sub New()
            MyBase.New()
        End Sub

        <BusinessEntityPropertyDescriptor(SqlDbType.VarChar, DatabaseColumnName:="PermissionID", MaxLength:=100, IsNullable:=False)>
        Public Property Permission As CsPermission
            Get
                Return m_Permission
            End Get
            Set(value As CsPermission)
                If value Is m_Permission Then Return
                OnPropertyChanging(PermissionDescriptor)
                m_Permission = value
                OnPropertyChanged(PermissionDescriptor)
            End Set
        End Property

        <BusinessEntityPropertyDescriptor(SqlDbType.UniqueIdentifier, DatabaseColumnName:="PermissionGroupID", IsNullable:=False)>
        Public Property PermissionGroup As CsPermissionGroup
            Get
                Return m_PermissionGroup
            End Get
            Set(value As CsPermissionGroup)
                If value Is m_PermissionGroup Then Return
                OnPropertyChanging(PermissionGroupDescriptor)
                m_PermissionGroup = value
                OnPropertyChanged(PermissionGroupDescriptor)
            End Set
        End Property

        <BusinessEntityPropertyDescriptor(SqlDbType.Bit, DatabaseColumnName:="CanAccess", IsNullable:=False)>
        Public Property CanAccess As Boolean
            Get
                Return m_CanAccess
            End Get
            Set(value As Boolean)
                If value = m_CanAccess Then Return
                OnPropertyChanging(CanAccessDescriptor)
                m_CanAccess = value
                OnPropertyChanged(CanAccessDescriptor)
            End Set
        End Property
    End Class

End Namespace
