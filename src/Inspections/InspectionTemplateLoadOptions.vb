' Describes which inspection templates to load. The query builder works over the
' InspectionTemplate table (alias it), keyed by the template ID, and is narrowed to the given
' template IDs when any are set. CachedDefectCategories is a plain field that
' InspectionTemplate.Load fills when it is empty.
Imports FenvoRix.Foundation

Namespace Inspections
  Public Class InspectionTemplateLoadOptions
    Inherits OnSiteBusinessEntityLoadOptions

    Public CachedDefectCategories As IEnumerable(Of DefectCategory)

    Public Property InspectionTemplateIDs As IEnumerable(Of Guid)

    Protected Overrides Function GetPopulatedQueryBuilder() As LoadOptionsQueryBuilder
      Dim LoadOptionsQueryBuilder As LoadOptionsQueryBuilder = MyBase.GetPopulatedQueryBuilder
      LoadOptionsQueryBuilder.PrimaryTable = New LoadOptionsQueryBuilderTable() With {.TableName = "InspectionTemplate", .TableAlias = "it"}
      LoadOptionsQueryBuilder.PrimaryKeyColumns.Add(InspectionTemplate.InspectionTemplateIDDescriptor)

      If Not InspectionTemplateIDs.IsNullOrEmpty Then
        ' Adds an ID-in-list filter on the template ID column, scoped to the primary table alias.
        LoadOptionsQueryBuilder.AddIDInCollectionFilter(Of Guid)(InspectionTemplate.InspectionTemplateIDDescriptor, InspectionTemplateIDs, "<PrimaryTableAlias>")
      End If

      Return LoadOptionsQueryBuilder

    End Function

  End Class


End Namespace
