' Stand-in for FenvoRix.Foundation (the maker's framework, which can't be had): names the permission (by its
' PermissionId) that a request on one entity needs beyond the entity's tokens, e.g. a dynamic permission such as
' "CustomizedFields_<id>". An entity supplies its own through BusinessEntityBase.GetNewPermissionRetriever.
Namespace FenvoRix.Foundation

    Public MustInherit Class PermissionRetriever

        ''' <summary>
        ''' The PermissionId that <paramref name="permissionRequest"/> on <paramref name="businessEntity"/> needs;
        ''' Nothing when it needs none.
        ''' </summary>
        Public MustOverride Function GetPermissionId(businessEntity As Object, permissionRequest As PermissionRequestEnum, permissionAssister As PermissionAssister) As String

        ''' <summary>The retriever of an entity that supplies none: it asks for no permission.</summary>
        Friend NotInheritable Class NoPermissionRetriever
            Inherits PermissionRetriever
            Public Overrides Function GetPermissionId(businessEntity As Object, permissionRequest As PermissionRequestEnum, permissionAssister As PermissionAssister) As String
                Return Nothing
            End Function
        End Class
    End Class

    ''' <summary>
    ''' Sorts a request to one overridable function per kind of work. Every kind asks for no permission unless
    ''' overridden.
    ''' </summary>
    Public MustInherit Class PermissionRetriever(Of T)
        Inherits PermissionRetriever

        Public Overrides Function GetPermissionId(businessEntity As Object, permissionRequest As PermissionRequestEnum, permissionAssister As PermissionAssister) As String
            Dim entity = DirectCast(businessEntity, T)
            If permissionRequest.HasFlag(PermissionRequestEnum.InvokeMethod) AndAlso TypeOf permissionAssister Is MethodPermissionAssister Then
                Return GetAccessPermissionId(entity, DirectCast(permissionAssister, MethodPermissionAssister))
            ElseIf permissionRequest.HasFlag(PermissionRequestEnum.Write) AndAlso TypeOf permissionAssister Is PropertyPermissionAssister Then
                Return GetSetPermissionId(entity, DirectCast(permissionAssister, PropertyPermissionAssister))
            ElseIf permissionRequest.HasFlag(PermissionRequestEnum.Create) Then
                Return GetCreatePermissionId(entity, permissionAssister)
            ElseIf permissionRequest.HasFlag(PermissionRequestEnum.Delete) Then
                Return GetDeletePermissionId(entity, permissionAssister)
            ElseIf (permissionRequest And (PermissionRequestEnum.Write Or PermissionRequestEnum.EditEntity Or PermissionRequestEnum.AddToList Or
                    PermissionRequestEnum.RemoveFromList Or PermissionRequestEnum.AddReference)) <> 0 Then
                Return GetEditPermissionId(entity, permissionAssister)
            ElseIf permissionRequest.HasFlag(PermissionRequestEnum.Read) Then
                Return GetViewPermissionId(entity, permissionAssister)
            End If
            Return Nothing
        End Function

        Protected Overridable Function GetViewPermissionId(businessEntity As T, permissionAssister As PermissionAssister) As String
            Return Nothing
        End Function

        Protected Overridable Function GetEditPermissionId(businessEntity As T, permissionAssister As PermissionAssister) As String
            Return Nothing
        End Function

        Protected Overridable Function GetCreatePermissionId(businessEntity As T, permissionAssister As PermissionAssister) As String
            Return Nothing
        End Function

        Protected Overridable Function GetDeletePermissionId(businessEntity As T, permissionAssister As PermissionAssister) As String
            Return Nothing
        End Function

        Protected Overridable Function GetSetPermissionId(businessEntity As T, permissionAssister As PropertyPermissionAssister) As String
            Return Nothing
        End Function

        Protected Overridable Function GetAccessPermissionId(businessEntity As T, permissionAssister As MethodPermissionAssister) As String
            Return Nothing
        End Function
    End Class

End Namespace
