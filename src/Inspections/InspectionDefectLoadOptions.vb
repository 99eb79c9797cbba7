' Builds the load query for inspection defects on the base builder: the InspectionDefect table,
' keyed by its defect ID, narrowed to one inspection's primary key when InspectionToLoadFor is
' set.
Namespace Inspections
    Public Class InspectionDefectLoadOptions
        Inherits OnSiteBusinessEntityLoadOptions

        Public Property InspectionToLoadFor As Inspection
        Public Property IncludeDocuments As Boolean
        Public Property IncludeLocations As Boolean

        Protected Overrides Function GetPopulatedQueryBuilder() As Foundation.BusinessEntityLoadOptions.LoadOptionsQueryBuilder
            Dim builder = MyBase.GetPopulatedQueryBuilder

            builder.PrimaryTable = New Foundation.BusinessEntityLoadOptions.LoadOptionsQueryBuilderTable With {.TableName = "InspectionDefect", .TableAlias = "id"}
            builder.PrimaryKeyColumns.Add(InspectionDefect.InspectionDefectIDDescriptor)

            ' With InspectionToLoadFor left as Nothing, no inspection filter is added here.
            If InspectionToLoadFor IsNot Nothing Then builder.AddEqualityFilter(Of Guid)(InspectionDefect.InspectionDescriptor, InspectionToLoadFor.PrimaryKey)

            Return builder
        End Function

    End Class
End Namespace
