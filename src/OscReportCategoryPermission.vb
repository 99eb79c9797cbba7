' Builds permission entries for report categories as one tree under a single root code. Load
' passes the categories and a loader to the generic base Load. The loader sorts by name ascending,
' treats parentless categories as roots, descends through ChildReportCategories and creates one
' permission per category. Each permission is keyed by its category's PrimaryKey and points to its
' parent by the parent's key.
Imports FenvoRix.Foundation

Public Class OscReportCategoryPermission
    Inherits OscDynamicPermission(Of ReportCategory)

    Public Const REPORT_CATEGORIES_ROOT_PERMISSION_CODE As PermissionCodeEnum = &H11E

    Public Sub New(ReportCategory As ReportCategory, sequence As Integer)
        MyBase.New(ReportCategory, sequence)
    End Sub

    Public Overrides ReadOnly Property Description As String
        Get
            Return ReferencedObject.Name
        End Get
    End Property

    Protected Overrides ReadOnly Property DynamicPermissionIdentifier As Object
        Get
            Return ReferencedObject.PrimaryKey
        End Get
    End Property

    Protected Overrides ReadOnly Property RootPermissionCode As PermissionCodeEnum
        Get
            Return REPORT_CATEGORIES_ROOT_PERMISSION_CODE
        End Get
    End Property

    Protected Overrides ReadOnly Property ParentDynamicPermissionIdentifier As Object
        Get
            ' Both null-conditionals yield Nothing for a missing object or a top-level category,
            ' which matches IsRootNode.
            Return ReferencedObject?.ParentReportCategory?.PrimaryKey
        End Get
    End Property

    Public Overloads Shared Function Load(startingIncrement As Integer, sourceReportCategories As IEnumerable(Of ReportCategory)) As IEnumerable(Of CsPermission)
        Return OscDynamicPermission(Of ReportCategory).Load(startingIncrement, sourceReportCategories, New CustomControlDynamicPermissionLoader)
    End Function

    Public Class CustomControlDynamicPermissionLoader
        Implements IDynamicPermissionLoader(Of ReportCategory)

        Public Function GetPermissionSort() As SortingSupporter(Of ReportCategory) Implements IDynamicPermissionLoader(Of ReportCategory).GetPermissionSort
            ' A Static local in an instance method is kept per loader instance, and Load creates a
            ' new loader on each call.
            Static RootPermissionNameAscendingSortingSupporter As WeakReference
            If RootPermissionNameAscendingSortingSupporter Is Nothing Then
                ' CompareExchange installs the holder only if the slot is still Nothing, so
                ' concurrent first calls end up sharing one WeakReference.
                System.Threading.Interlocked.CompareExchange(RootPermissionNameAscendingSortingSupporter, New WeakReference(Nothing), Nothing)
            End If
            ' The weak target can be collected between calls, which leaves Nothing and causes the
            ' sorter to be rebuilt below.
            Dim root = DirectCast(RootPermissionNameAscendingSortingSupporter.Target, SortingSupporter(Of ReportCategory))
            If root Is Nothing Then
                root = SortingSupporter(Of ReportCategory).Create(ReportCategory.NameDescriptor.Name, System.ComponentModel.ListSortDirection.Ascending)
                ' The value returned by StoreUnlessCached replaces the freshly built sorter.
                root = StoreUnlessCached(RootPermissionNameAscendingSortingSupporter, root)
            End If
            Return root
        End Function

        Public Function IsRootNode(entity As ReportCategory) As Boolean Implements IDynamicPermissionLoader(Of ReportCategory).IsRootNode
            Return entity.ParentReportCategory Is Nothing
        End Function

        Public Function CreateNewDynamicPermission(sequence As Integer, entity As ReportCategory) As OscDynamicPermission(Of ReportCategory) Implements IDynamicPermissionLoader(Of ReportCategory).CreateNewDynamicPermission
            Return New OscReportCategoryPermission(entity, sequence)
        End Function

        Public Function GetChildEntities(entity As ReportCategory) As IEnumerable(Of ReportCategory) Implements IDynamicPermissionLoader(Of ReportCategory).GetChildEntities
            Return entity.ChildReportCategories
        End Function
    End Class

End Class
