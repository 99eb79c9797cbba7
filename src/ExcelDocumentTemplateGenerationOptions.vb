''' <summary>
''' Base-class details are copied before the Excel cell.
''' </summary>
Public Class ExcelDocumentTemplateGenerationOptions
    Inherits DocumentTemplateGenerationOptions

    ''' <summary>
    ''' GetDetailsFrom overwrites this only when the source is also Excel options; other sources
    ''' leave it unchanged.
    ''' </summary>
    Public Property ExcelCell As DocumentTemplateExcelCell

    'Copy details from another entity.
    Public Overrides Sub GetDetailsFrom(options As DocumentTemplateGenerationOptions)

        ' Copy base class.
        MyBase.GetDetailsFrom(options)

        ' Copy entity.
        If TypeOf options Is ExcelDocumentTemplateGenerationOptions Then

            ' Get entity.
            Dim optionsEx = CType(options, ExcelDocumentTemplateGenerationOptions)

            ' Copy entity details.
            ExcelCell = optionsEx.ExcelCell

        End If

    End Sub

End Class
