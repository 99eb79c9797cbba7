' Builds permission entries for custom controls, one set for each permission type (Edit and View),
' as trees that follow each control's parent. The shared Load walks the enum values, gives each
' type its own starting increment and its own loader, and hands both to the generic base Load. The
' results are flattened into one list. The nested loader supplies the sort, the root test, the
' child lookup and the factory, which stamps each new permission with the loader's type. Each
' permission then picks its root code from that type and is keyed by its control's
' CustomControlID.
Imports FenvoRix.Foundation

Public Class OscCustomControlPermission
    Inherits OscDynamicPermission(Of CustomControl)

    Public Const CUSTOM_CONTROL_EDIT_ROOT_NODE As PermissionCodeEnum = &H102
    Public Const CUSTOM_CONTROL_VIEW_ROOT_NODE As PermissionCodeEnum = &H103

    Private _CustomControlPermissionType As CustomControlPermissionTypeEnum

    Public Sub New(customControl As CustomControl, sequence As Integer, permissionType As CustomControlPermissionTypeEnum)
        MyBase.New(customControl, sequence)
        _CustomControlPermissionType = permissionType
    End Sub


    Public ReadOnly Property CustomControlPermissionType As CustomControlPermissionTypeEnum
        Get
            Return _CustomControlPermissionType
        End Get
    End Property

    Public Overrides ReadOnly Property Description As String
        Get
            ' Concatenating Nothing adds no text, so an active control shows only its label. An
            ' inactive control labelled "Notes" shows "Notes(Inactive)", with no space.
            Return ReferencedObject.Label & If(ReferencedObject.Active, Nothing, "(Inactive)")
        End Get
    End Property

    Protected Overrides ReadOnly Property RootPermissionCode As PermissionCodeEnum
        Get
            Select Case Me.CustomControlPermissionType
                Case CustomControlPermissionTypeEnum.Edit : Return CUSTOM_CONTROL_EDIT_ROOT_NODE
                Case CustomControlPermissionTypeEnum.View : Return CUSTOM_CONTROL_VIEW_ROOT_NODE
                Case Else
                    ' Any enum value without a case here throws when the root code is read, so a
                    ' new permission type needs its own root code constant and case.
                    Throw New NotImplementedException
            End Select
        End Get
    End Property

    Protected Overrides ReadOnly Property DynamicPermissionIdentifier As Object
        Get
            Return ReferencedObject.CustomControlID
        End Get
    End Property

    Protected Overrides ReadOnly Property ParentDynamicPermissionIdentifier As Object
        Get
            ' Top-level controls yield Nothing here, which matches the loader's IsRootNode test on
            ' ParentControl.
            Return ReferencedObject.ParentControl?.CustomControlID
        End Get
    End Property

    Public Enum CustomControlPermissionTypeEnum
        Edit
        View
    End Enum

    Public Overloads Shared Function Load(startingIncrement As Integer, sourceValues As IEnumerable(Of CustomControl)) As IEnumerable(Of CsPermission)

        ' GetValues returns Edit (0) then View (1), so with startingIncrement 5 the Edit tree
        ' loads with 5 and the View tree with 6. ToList runs both loads at once, not lazily.
        Return [Enum].GetValues(GetType(CustomControlPermissionTypeEnum)).OfType(Of CustomControlPermissionTypeEnum).
                SelectMany(Function(x, i) OscDynamicPermission(Of CustomControl).Load(startingIncrement + i, sourceValues, New CustomControlDynamicPermissionLoader(x))).ToList

    End Function

    Public Class CustomControlDynamicPermissionLoader
        Implements IDynamicPermissionLoader(Of CustomControl)

        Private _ControlPermissionType As CustomControlPermissionTypeEnum
        Public Sub New(controlPermissionType As CustomControlPermissionTypeEnum)
            _ControlPermissionType = controlPermissionType
        End Sub

        Public ReadOnly Property ControlPermissionType As CustomControlPermissionTypeEnum
            Get
                Return _ControlPermissionType
            End Get
        End Property

        Public Function GetPermissionSort() As SortingSupporter(Of CustomControl) Implements IDynamicPermissionLoader(Of CustomControl).GetPermissionSort
            Return CustomControl.GetSortBySequenceAscendingSystemCodeAscending
        End Function

        Public Function IsRootNode(entity As CustomControl) As Boolean Implements IDynamicPermissionLoader(Of CustomControl).IsRootNode
            ' Only parentless controls start a tree, and the rest are reached through
            ' GetChildEntities.
            Return entity.ParentControl Is Nothing
        End Function

        Public Function CreateNewDynamicPermission(sequence As Integer, entity As CustomControl) As OscDynamicPermission(Of CustomControl) Implements IDynamicPermissionLoader(Of CustomControl).CreateNewDynamicPermission
            ' The loader's type is passed through, so an Edit loader yields only Edit permissions.
            Return New OscCustomControlPermission(entity, sequence, ControlPermissionType)
        End Function

        Public Function GetChildEntities(entity As CustomControl) As IEnumerable(Of CustomControl) Implements IDynamicPermissionLoader(Of CustomControl).GetChildEntities
            Return entity.ChildControls
        End Function
    End Class

End Class
