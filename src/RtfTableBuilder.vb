' Supplies RTF control words to the base table builder. StartTable and EndTable return Nothing, so
' the builder writes only line breaks there. Each row restates its own cell layout, cells are
' in-table paragraphs, and header text is bold.
Imports System.Text
<CLSCompliant(False)>
Public Class RtfTableBuilder(Of TObject)
    Inherits EmailTableBuilder(Of TObject)
    Public Overrides Function WrapImageForDisplay(attachedItem As Microsoft.Office.Interop.Outlook.Attachment) As String
        Return Nothing
    End Function

    Protected Overrides Function StartCell() As String
        Return "\pard\intbl "
    End Function

    Protected Overrides Function EndCell() As String
        Return " \cell"
    End Function

    Protected Overrides Function EndRow() As String
        Return vbCrLf & "\row "
    End Function

    Protected Overrides Function EndTable() As String
        Return Nothing
    End Function

    Protected Overrides Function HeaderFinish() As String
        Return "\b0}"
    End Function

    Protected Overrides Function HeaderStart() As String
        ' \fs counts half-points, so header text is 13.5 points. The \b0 in HeaderFinish ends the
        ' bold.
        Return "{\b\f0\fs27"
    End Function

    Protected Overrides Function StartRow() As String
        ' Rebuilt for every row, header included, from the current Columns count. Each cell gets
        ' single borders of width 15 on all four sides and a right edge 2500 twips past the
        ' previous one. For example, three columns give \cellx2500, \cellx5000 and \cellx7500.
        Dim toRet As New Text.StringBuilder(128)
        toRet.AppendLine("\trowd\ltrrow")
        Dim RowCount As Integer = 0
        For Each colCountPlaceHolder In Me.Columns
            toRet.AppendLine("\clbrdrt\brdrw15\brdrs")
            toRet.AppendLine("\clbrdrl\brdrw15\brdrs")
            toRet.AppendLine("\clbrdrb\brdrw15\brdrs")
            toRet.AppendLine("\clbrdrr\brdrw15\brdrs")
            RowCount += 2500
            toRet.AppendLine("\cellx" & RowCount.ToString)
        Next
        Return toRet.ToString
    End Function

    Protected Overrides Function StartTable() As String
        Return Nothing
    End Function


    'Recommended to pass url as finding rtf links takes some work and the ability to breakout and change has no current path.
    Protected Overrides Function GetUrlText(url As String, visibleText As String) As String
        Return "{\colortbl ;\red0\green0\blue255;}{\field{\*\fldinst HYPERLINK """ & url & """}{\fldrslt " & visibleText & "}}"
    End Function
End Class
