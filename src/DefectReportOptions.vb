''' <summary>
''' Report options for defects: three flags choose which defect states to include, and two lists
''' hold the categories and columns to include. Both lists are read-only references, so callers fill
''' them in place.
''' </summary>
Public Class DefectReportOptions
  Inherits WordDocumentTemplateGenerationOptions

#Region " Properties "
  Public Property IncludeCompleteDefects As Boolean
  Public Property IncludeNonCompleteDefects As Boolean
  Public Property IncludeNaDefects As Boolean
  Public ReadOnly Property DefectCategoriesToInclude() As List(Of DefectCategory)
    Get
      ' Created on first read, so the getter never returns Nothing and every read shares one list.
      If m_DefectCategoriesToInclude Is Nothing Then
        m_DefectCategoriesToInclude = New List(Of DefectCategory)
      End If
      Return m_DefectCategoriesToInclude
    End Get
  End Property
  Public ReadOnly Property DefectColumnsToInclude() As List(Of DefectReportColumn)
    Get
      Return m_DefectColumnsToInclude
    End Get
  End Property

#End Region

#Region " Declarations "
  Private m_DefectCategoriesToInclude As List(Of DefectCategory)
  Private m_DefectColumnsToInclude As New List(Of DefectReportColumn)
#End Region

End Class
