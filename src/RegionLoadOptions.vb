' Load options that read rows from the Region table, aliased r and keyed by RegionID, optionally
' limited to a chosen set of regions.
Imports FenvoRix.Foundation

Public Class RegionLoadOptions
    Inherits OnSiteBusinessEntityLoadOptions

    Public ReadOnly Property RegionsToLoad As List(Of Guid)
        Get
            ' This is a Static local in an instance property, so each options object keeps one
            ' list, created on first access, which callers fill with IDs.
            Static regions As New List(Of Guid)
            Return regions
        End Get
    End Property

    Protected Overrides Function GetPopulatedQueryBuilder() As Foundation.BusinessEntityLoadOptions.LoadOptionsQueryBuilder
        Dim retVal As Foundation.BusinessEntityLoadOptions.LoadOptionsQueryBuilder = MyBase.GetPopulatedQueryBuilder

        retVal.PrimaryTable = New Foundation.BusinessEntityLoadOptions.LoadOptionsQueryBuilderTable
        retVal.PrimaryTable.TableName = "Region"
        retVal.PrimaryTable.TableAlias = "r"

        retVal.PrimaryKeyColumns.Add(Region.RegionIDDescriptor)

        ' An empty list adds no ID filter, so regions are not limited by ID.
        If RegionsToLoad.Any Then
            retVal.AddIDInCollectionFilter(Region.RegionIDDescriptor, RegionsToLoad, "<PrimaryTableAlias>")
        End If

        Return retVal

    End Function

End Class
