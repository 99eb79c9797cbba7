' Stand-in for FenvoRix.Foundation (the maker's framework, which can't be had): the permission tokens that mark a
' class, property or method with the permission codes a user needs to work on it.
Namespace FenvoRix.Foundation

    ''' <summary>Common part of the three token attributes: the codes they carry.</summary>
    Public MustInherit Class PermissionTokenAttribute
        Inherits Attribute

        Private Const FLAG_CODES As PermissionCodeEnum = PermissionCodeEnum.cViewProperty Or PermissionCodeEnum.cModifyProperty

        Protected Sub New(codes As PermissionCodeEnum())
            Dim list As New List(Of PermissionCodeEnum)
            For Each code In If(codes, {})
                ' cViewProperty Or cModifyProperty names two tokens at once: split it back.
                If code <> 0 AndAlso (code And Not FLAG_CODES) = 0 Then
                    If code.HasFlag(PermissionCodeEnum.cViewProperty) Then list.Add(PermissionCodeEnum.cViewProperty)
                    If code.HasFlag(PermissionCodeEnum.cModifyProperty) Then list.Add(PermissionCodeEnum.cModifyProperty)
                Else
                    list.Add(code)
                End If
            Next
            PermissionCodes = list.AsReadOnly
        End Sub

        Public ReadOnly Property PermissionCodes As IList(Of PermissionCodeEnum)
    End Class

    <AttributeUsage(AttributeTargets.Class Or AttributeTargets.Interface, AllowMultiple:=True, Inherited:=True)>
    Public NotInheritable Class ClassPermissionTokenAttribute
        Inherits PermissionTokenAttribute
        Public Sub New(ParamArray codes As PermissionCodeEnum())
            MyBase.New(codes)
        End Sub
    End Class

    <AttributeUsage(AttributeTargets.Property Or AttributeTargets.Field, AllowMultiple:=True, Inherited:=True)>
    Public NotInheritable Class PropertyPermissionTokenAttribute
        Inherits PermissionTokenAttribute
        Public Sub New(ParamArray codes As PermissionCodeEnum())
            MyBase.New(codes)
        End Sub
    End Class

    <AttributeUsage(AttributeTargets.Method Or AttributeTargets.Constructor, AllowMultiple:=True, Inherited:=True)>
    Public NotInheritable Class MethodPermissionTokenAttribute
        Inherits PermissionTokenAttribute
        Public Sub New(ParamArray codes As PermissionCodeEnum())
            MyBase.New(codes)
        End Sub
    End Class

End Namespace
