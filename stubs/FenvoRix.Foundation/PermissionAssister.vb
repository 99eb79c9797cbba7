' Stand-in for FenvoRix.Foundation (the maker's framework, which can't be had): the request handed to an entity's
' permission hooks (IsPermissionRelevant, IsBusinessRuleCompliant): what is asked (Name, PermissionRequest) and,
' while a token is being weighed, which permission that token names (Permission).
Namespace FenvoRix.Foundation

    Public MustInherit Class PermissionAssister

        Protected Sub New(name As String, permission As CsPermission, permissionRequest As PermissionRequestEnum)
            Me.Name = name
            Me.Permission = permission
            Me.PermissionRequest = permissionRequest
        End Sub

        ''' <summary>The class, property or method name the request is about (Nothing for the entity as a whole).</summary>
        Public Property Name As String
        ''' <summary>The permission of the token being weighed; Nothing when no token is.</summary>
        Public Property Permission As CsPermission
        Public Property PermissionRequest As PermissionRequestEnum

        Private m_Value As Object

        ''' <summary>The value the request is about (e.g. the value to be set), when one is given.</summary>
        Public Property Value As Object
            Get
                Return m_Value
            End Get
            Set(value As Object)
                m_Value = value
                IsValueSet = True
            End Set
        End Property

        ''' <summary>True once Value was given, even as Nothing.</summary>
        Public Property IsValueSet As Boolean

        ''' <summary>True when the token being weighed names this code.</summary>
        Public Function PermissionIs(code As PermissionCodeEnum) As Boolean
            Return Permission IsNot Nothing AndAlso String.Equals(Permission.PermissionId, code.ToString)
        End Function

        ''' <summary>True when the token's permission is the code's permission or lies beneath it in the permission tree.</summary>
        Public Function DoesPermissionInheritFrom(code As PermissionCodeEnum) As Boolean
            Dim p = Permission
            Do While p IsNot Nothing
                If String.Equals(p.PermissionId, code.ToString) Then Return True
                p = p.ParentPermission
            Loop
            Return False
        End Function

        ''' <summary>A copy of this request that weighs the given permission.</summary>
        Public Function WithPermission(permission As CsPermission) As PermissionAssister
            Dim copy = DirectCast(MemberwiseClone(), PermissionAssister)
            copy.Permission = permission
            Return copy
        End Function
    End Class

    ''' <summary>A request about a class as a whole (create, edit, delete; a view comes as a PropertyPermissionAssister).</summary>
    Public Class ClassPermissionAssister
        Inherits PermissionAssister
        Public Sub New(name As String, permission As CsPermission, permissionRequest As PermissionRequestEnum)
            MyBase.New(name, permission, permissionRequest)
        End Sub
    End Class

    ''' <summary>A request about a property.</summary>
    Public Class PropertyPermissionAssister
        Inherits PermissionAssister
        Public Sub New(name As String, permission As CsPermission, permissionRequest As PermissionRequestEnum)
            MyBase.New(name, permission, permissionRequest)
        End Sub
    End Class

    ''' <summary>A request about a method; Arguments are the arguments of the call, when given.</summary>
    Public Class MethodPermissionAssister
        Inherits PermissionAssister
        Public Sub New(name As String, permission As CsPermission, permissionRequest As PermissionRequestEnum)
            MyBase.New(name, permission, permissionRequest)
        End Sub

        Public Property Arguments As IList(Of Object)
    End Class

End Namespace
