''' <summary>
''' Report generation options carrying the activities for a search report.
''' </summary>
Public Class SearchReportOptions
  Inherits WordDocumentTemplateGenerationOptions

#Region " Properties "
  Public Property Activities As IEnumerable(Of Activity)
#End Region

End Class
