''' <summary>
''' Report generation options carrying activities and a user for a to-do report.
''' </summary>
Public Class ToDoReportOptions
  Inherits WordDocumentTemplateGenerationOptions

#Region " Properties "
  Public Property Activities As IEnumerable(Of Activity)
  Public Property User As User
#End Region

End Class
