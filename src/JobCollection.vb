Imports FenvoRix.Foundation

''' <summary>
''' Jobs cannot be added through this list, because AllowNew is off from the start.
''' </summary>
Public Class JobCollection
	Inherits BusinessEntityCollection(Of Job)

	Public Sub New()
		'Prevent adds as these don't work for Jobs
		MyBase.AllowNew = False

	End Sub

End Class
