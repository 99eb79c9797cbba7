' Produces documents by copying the template file unchanged, so it has no bookmarks, activity or
' references to resolve.
Imports System.IO

''' <summary>
''' Represents a simple document template, which simply copies the input file.
''' </summary>
Public Class SimpleDocumentTemplate
  Inherits DocumentTemplate

  Public Overrides ReadOnly Property NativeFormat As String
    Get
      ' The format is the template's own extension, e.g. a template named report.docx gives
      ' ".docx".
      Return GetDocumentFileExtension()
    End Get
  End Property

  Public Overrides Sub ClearCachedFileBookmarks()
    ' No Bookmarks
  End Sub

  Public Overrides Function RequiresActivity() As Boolean
    Return False
  End Function

  Protected Overrides Function GetNewTemplateForCopy() As DocumentTemplate
    Return New SimpleDocumentTemplate
  End Function

  Protected Overrides Function GetDocumentFileExtension() As String
    Return Path.GetExtension(TemplateFullPath)
  End Function

  Protected Overrides Sub GenerateDocumentFile(options As DocumentTemplateGenerationOptions, documentFullPath As String)
    ' Overwrite is False, so generation throws if a file already exists at the target path.
    File.Copy(TemplateFullPath, documentFullPath, False)
  End Sub

  Public Overrides Sub GenerateTestDocument()
    Dim newDocumentPath As String = GetTestDocumentFullPath()
    ' Overwrite is True here, so each test run replaces the previous test copy before starting it.
    File.Copy(TemplateFullPath, newDocumentPath, True)
    Process.Start(newDocumentPath)
  End Sub

  Protected Overrides Function TryGetDocumentTemplateReference(reference As String, options As DocumentTemplateGenerationOptions) As DocumentTemplateReference
    ' Nothing means no reference in the template is ever resolved.
    Return Nothing
  End Function

End Class
