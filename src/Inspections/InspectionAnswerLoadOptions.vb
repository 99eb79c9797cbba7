' Describes which inspection answers to load. The query builder works over the InspectionAnswer
' table (alias ia), keyed by the answer ID. It can be narrowed in two independent ways: to
' explicit inspection location IDs, and to the location IDs that a separate
' InspectionLocationLoadOptions has already written into its filter table.
Imports FenvoRix.Foundation

Namespace Inspections
  Public Class InspectionAnswerLoadOptions

    Inherits OnSiteBusinessEntityLoadOptions

    Public ReadOnly Property InspectionLocationIDs As New List(Of Guid)
    Public ReadOnly Property CachedInspectionLocations As New List(Of InspectionLocation)

    Public Property IncludeDocuments As Boolean

    Public Property InspectionLocationLoadOptions As InspectionLocationLoadOptions

    Protected Overrides Function GetPopulatedQueryBuilder() As LoadOptionsQueryBuilder
      Dim LoadOptionsQueryBuilder As LoadOptionsQueryBuilder = MyBase.GetPopulatedQueryBuilder
      LoadOptionsQueryBuilder.PrimaryTable = New LoadOptionsQueryBuilderTable() With {.TableName = "InspectionAnswer", .TableAlias = "ia"}
      LoadOptionsQueryBuilder.PrimaryKeyColumns.Add(InspectionAnswer.InspectionAnswerIDDescriptor)

      ' The ID list starts empty, so this filter is added only when callers put at least one
      ' location ID into it.
      If InspectionLocationIDs.Any Then
        LoadOptionsQueryBuilder.AddIDInCollectionFilter(Of Guid)(InspectionAnswer.InspectionLocationDescriptor, InspectionLocationIDs, "<PrimaryTableAlias>")
      End If
      ' This applies only after the location options have created their filter table. Answers are
      ' then kept only where their location column matches a location ID in that table; otherwise
      ' the restriction is silently skipped.
      If InspectionLocationLoadOptions IsNot Nothing AndAlso InspectionLocationLoadOptions.WasFilterTableCreated Then
        LoadOptionsQueryBuilder.AddExistsInTableFilter(InspectionLocationLoadOptions.FilterTableName, InspectionLocation.InspectionLocationIDDescriptor, InspectionAnswer.InspectionLocationDescriptor)
      End If

      Return LoadOptionsQueryBuilder

    End Function

  End Class
End Namespace
