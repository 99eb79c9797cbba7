''' <summary>
''' Sealed created-row builder whose command timeout is the connectivity query timeout.
''' </summary>
Public NotInheritable Class OnSiteSaveCreatedReferenceSqlBuilder
  Inherits OnSiteSaveCreatedSqlBuilder

  Public Sub New()
    Me.CommandTimeout = OnSiteBusinessEntityBase.Connectivity.QueryTimeout
  End Sub

End Class
