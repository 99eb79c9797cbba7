' Builds one permission per document type, keyed by TypeID and placed beneath the
' DocumentManagement permission. The nested loader tells the generic OscDynamicPermission.Load how
' to walk the type tree. Roots are types without a parent, children come from ChildTypes, and
' siblings are ordered by description.
Imports FenvoRix.Foundation

Public Class OscDocumentTypePermission
    Inherits OscDynamicPermission(Of DocumentType)

    Public Const DOCUMENT_TYPE_ROOT_PERMISSION_CODE As Foundation.PermissionCodeEnum = Foundation.PermissionCodeEnum.DocumentManagement

    Public Sub New(documentType As DocumentType, sequence As Integer)
        MyBase.New(documentType, sequence)
    End Sub

    Public Overloads Shared Function Load(startingIncrement As Integer, sourceDocumentTypes As IEnumerable(Of DocumentType)) As IEnumerable(Of CsPermission)
        ' A fresh loader is created for each call. The loader holds no state, so the result
        ' depends only on the types passed in and the permissions that already exist.
        Return Load(startingIncrement, sourceDocumentTypes, New CustomControlDynamicPermissionLoader)
    End Function

    Public Overrides ReadOnly Property Description As String
        Get
            Return ReferencedObject.Description
        End Get
    End Property

    Protected Overrides ReadOnly Property DynamicPermissionIdentifier As Object
        Get
            Return ReferencedObject.TypeID
        End Get
    End Property

    Protected Overrides ReadOnly Property RootPermissionCode As Foundation.PermissionCodeEnum
        Get
            Return Foundation.PermissionCodeEnum.DocumentManagement
        End Get
    End Property

    Protected Overrides ReadOnly Property ParentDynamicPermissionIdentifier As Object
        Get
            ' Null-conditional access yields Nothing for a root type, which has no parent, or when
            ' no entity is referenced.
            Return ReferencedObject?.ParentType?.TypeID
        End Get
    End Property

    Public Class CustomControlDynamicPermissionLoader
        Implements IDynamicPermissionLoader(Of DocumentType)

        ''' <summary>
        ''' This sort orders both the root types and each type's children, because TryOrderNodes
        ''' applies it at every level.
        ''' </summary>
        Function GetPermissionSort() As SortingSupporter(Of DocumentType) Implements IDynamicPermissionLoader(Of DocumentType).GetPermissionSort
            Return DocumentType.GetSortByDescriptionAscending
        End Function

        Function IsRootNode(entity As DocumentType) As Boolean Implements IDynamicPermissionLoader(Of DocumentType).IsRootNode
            Return entity.ParentType Is Nothing
        End Function

        Function CreateNewDynamicPermission(sequence As Integer, entity As DocumentType) As OscDynamicPermission(Of DocumentType) Implements IDynamicPermissionLoader(Of DocumentType).CreateNewDynamicPermission
            Return New OscDocumentTypePermission(entity, sequence)
        End Function

        Function GetChildEntities(entity As DocumentType) As IEnumerable(Of DocumentType) Implements IDynamicPermissionLoader(Of DocumentType).GetChildEntities
            Return entity.ChildTypes
        End Function
    End Class
End Class
