' Represents a user's personal permission group, whose ID is the user's own ID and whose name
' defaults to the user's full name. The entity reports that it is not persisted itself, and it
' supplies the base class with user-specific reference table names, permission codes and a
' relevance filter. The shared Load gathers the existing groups of a list of users and loads their
' references in one pass. DisplayName flags groups that hold any permissions and is re-announced
' whenever Permissions changes.
Option Strict On
Option Explicit On
Option Infer Off

Imports System.Data.SqlClient
Imports FenvoRix.Foundation

Public Class UserPermissionGroup
    Inherits OscPermissionGroup

    Private m_User As User

    Public Sub New(user As User)
        MyBase.New()

        ' Reusing the user's ID ties the group to that user; GetPermissionGroupPropertyDescriptor
        ' likewise names the user ID column.
        Me.PermissionGroupID = user.UserID

        m_User = user
    End Sub

    Public Overrides Property Name() As String
        Get
            ' If here is a null check: a base Name of Nothing falls back to FullName, but an empty
            ' string is kept as it is.
            Return If(MyBase.Name, m_User.FullName)
        End Get
        Set(ByVal value As String)
            MyBase.Name = value
        End Set
    End Property

    <BusinessEntityPropertyDescriptor()> _
    Public ReadOnly Property DisplayName() As String
        Get
            ' For example, Name "Reception" with one permission gives "Reception (Customised)";
            ' with no permissions it is just "Reception".
            Return Name & If(Permissions.Any, " (Customised)", String.Empty)
        End Get
    End Property

    Protected Overrides Sub OnPropertyChanged(propertyDescriptor As BusinessEntityPropertyDescriptor, Optional behaviour As PropertyChangeBehaviourEnum = Nothing)
        MyBase.OnPropertyChanged(propertyDescriptor, behaviour)

        ' DisplayName depends on Permissions, so a change to Permissions also raises a change for
        ' DisplayName.
        If propertyDescriptor Is CsPermissionGroup.PermissionsDescriptor Then
            OnPropertyChanged(DisplayNameDescriptor)
        End If
    End Sub

    Protected Overrides Function GetNameDescriptor() As BusinessEntityPropertyDescriptor
        Return CsPermissionGroup.NameDescriptor
    End Function

    Public Const USER_PERMISSION_GROUP_REFERENCE_TABLE As String = "UserPermissionGroup"
    Public Const USER_PERMISSION_REFERENCE_TABLE As String = "UserPermission"

    Public Shared Sub Load(allUsersExceptController As List(Of User),
                                      sqlConn As SqlConnection, Optional sqlTrans As SqlTransaction = Nothing)

        Dim bec As New BusinessEntityCollection(Of UserPermissionGroup)

        ' Groups are taken from each user's PermissionGroup, so those must already exist; the
        ' factory passed to LoadReferences builds groups around a new, empty User.
        allUsersExceptController.ForEach(Sub(u) bec.AddFromDataBase(u.PermissionGroup))

        LoadReferences(bec, Function() New UserPermissionGroup(New User), sqlConn, sqlTrans)

    End Sub

    Protected Overrides Function ShouldPersistEntityToDatabase() As Boolean
        Return False
    End Function

    Protected Overrides Function GetPermissionGroupReferenceTableName() As String
        Return USER_PERMISSION_GROUP_REFERENCE_TABLE
    End Function

    Protected Overrides Function GetPermissionReferenceTableName() As String
        Return USER_PERMISSION_REFERENCE_TABLE
    End Function

    Protected Overrides Function GetPermissionGroupPropertyDescriptor() As BusinessEntityPropertyDescriptor
        Return User.UserIDDescriptor
    End Function

    Protected Overrides Function IsPermissionRelevant(permissionAssister As PermissionAssister) As Boolean
        ' Narrows the base check to permissions that inherit from ViewOptionUser.
        Return MyBase.IsPermissionRelevant(permissionAssister) AndAlso permissionAssister.DoesPermissionInheritFrom(PermissionCodeEnum.ViewOptionUser)
    End Function

    Protected Overrides Function GetAddParentPermissionGroupPermission() As CsPermission
        Return CsPermission.GetPermissionFromCode(PermissionCodeEnum.ChangeParentGroupUser)
    End Function

    Protected Overrides Function GetAddPermissionPermission() As CsPermission
        Return CsPermission.GetPermissionFromCode(PermissionCodeEnum.AddUserPermissionUser)
    End Function

    Public Shared ReadOnly DisplayNameDescriptor As BusinessEntityPropertyDescriptor =
        BusinessEntityPropertyDescriptor.GetPropertyDescriptor(Of UserPermissionGroup, String)(Function(upg) upg.DisplayName)

End Class
