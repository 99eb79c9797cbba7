' Stand-in for FenvoRix.Foundation (the maker's framework, which can't be had): BusinessEntityLoadOptions, the base of every entity's load options.
' The class is Partial: its query side (LoadOptionsQueryBuilder, LoadOptionsQueryBuilderTable, LoadOptionsFilterTable, GetPopulatedQueryBuilder,
' CreateAndPopulateFilterTable, the filter table) is SQL work and is written by the SQL part in its own Sql*.vb file.
Namespace FenvoRix.Foundation
    Partial Public MustInherit Class BusinessEntityLoadOptions
        Protected Sub New()
        End Sub
    End Class
End Namespace
