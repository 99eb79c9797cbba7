''' <summary>
''' Abstract save-pattern entity base that adds no members; its protected constructor lets only
''' subclasses create instances.
''' </summary>
Public MustInherit Class FunctionBase
	Inherits OnSiteBusinessEntityBaseWithSavePattern
	Protected Sub New()

	End Sub

End Class
