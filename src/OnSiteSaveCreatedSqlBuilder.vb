Public Class OnSiteSaveCreatedSqlBuilder
  Inherits Foundation.SaveCreatedSqlBuilder

  ''' <summary>
  ''' This constructor sets no timeout, so subclasses that use it must set CommandTimeout
  ''' themselves.
  ''' </summary>
  Protected Sub New()
    MyBase.New()
  End Sub
  ''' <summary>
  '''  Sets the Command Timeout to the one defined in the Connectivity
  ''' </summary>
  ''' <remarks></remarks>
  Public Sub New(businessEntity As Foundation.BusinessEntityBase)
    MyBase.New(businessEntity)
    Me.CommandTimeout = OnSiteBusinessEntityBase.Connectivity.QueryTimeout
  End Sub

End Class
