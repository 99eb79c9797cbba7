''' <summary>
''' Adds no members of its own to the inherited DocumentTemplateGenerationOptions.
''' </summary>
Public Class WordDocumentTemplateGenerationOptions
    Inherits DocumentTemplateGenerationOptions

End Class
