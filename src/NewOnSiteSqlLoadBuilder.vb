''' <summary>
''' Generic load builder whose command timeout comes from the on-site connectivity query timeout.
''' </summary>
Public Class NewOnSiteSqlLoadBuilder(Of TBusinessEntity As Foundation.BusinessEntityBase)
  Inherits Foundation.NewSqlLoadBuilder(Of TBusinessEntity)

  Public Sub New()
    Me.CommandTimeout = OnSiteBusinessEntityBase.Connectivity.QueryTimeout
  End Sub

End Class
