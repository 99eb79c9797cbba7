' Renders a sequence of objects as a table string whose markup comes entirely from a derived
' class. Callers fill Columns with header text and a per-object value function, then call
' GenerateHtmlTable. It writes the table opener, an optional header row, one row per object and
' the closer. Every cell, header cells included, goes through AddCell, and every row through
' AddRow.
Imports System.Text
<CLSCompliant(False)>
Public MustInherit Class EmailTableBuilder(Of TObject)
    ''' <summary>
    ''' List order fixes column order. Each function runs once per object, and its string goes into
    ''' the cell as returned.
    ''' </summary>
    Public ReadOnly Property Columns As New List(Of (String, Func(Of TObject, String)))
    Public Function GenerateHtmlTable(rowInformation As IEnumerable(Of TObject), Optional includeHeader As Boolean = True) As String
        Dim returnString As New StringBuilder(256)
        returnString.AppendLine(StartTable)
        ' Header text is wrapped by HeaderStart/HeaderFinish and then by ordinary cell markup, so
        ' the header row has the same structure as data rows.
        If (includeHeader = True) Then
            returnString.AppendLine(GenerateTableHeaders(Columns.Select(Function(vtr) vtr.Item1)))
        End If
        ' Example: two columns and three objects give one header row of two cells, then three rows
        ' of two cells, joined by CRLF. An empty sequence gives no data rows.
        returnString.AppendLine(GenerateRows(rowInformation, Columns.Select(Function(vtr) vtr.Item2)))
        returnString.AppendLine(EndTable)
        Return returnString.ToString
    End Function
    Public Function WrapUrlForDisplay(url As String, Optional visibleText As String = Nothing) As String
        ' Null, empty or whitespace-only visibleText falls back to the URL as its own text.
        Return GetUrlText(url, If(String.IsNullOrWhiteSpace(visibleText), url, visibleText))
    End Function
    Private Function GenerateTableHeaders(headersToPrint As IEnumerable(Of String)) As String
        Return AddRow(String.Join(vbCrLf, headersToPrint.Select(Function(htp) AddHeader(htp))))
    End Function
    Private Function GenerateRows(rowInformation As IEnumerable(Of TObject), retrivalFunctions As IEnumerable(Of Func(Of TObject, String))) As String
        Return String.Join(vbCrLf, rowInformation.Select(Function(rt) AddPopulatedRow(rt, retrivalFunctions)))
    End Function
    Private Function AddHeader(tableHeaderToPrint As String) As String
        Return AddCell(Me.HeaderStart & tableHeaderToPrint & Me.HeaderFinish)
    End Function
    Private Function AddPopulatedRow(objectForPopulatedRow As TObject, retrivalFunctions As IEnumerable(Of Func(Of TObject, String))) As String
        Return AddRow(String.Join(vbCrLf, retrivalFunctions.Select(Function(rf) AddCell(rf.Invoke(objectForPopulatedRow)))))
    End Function
    Private Function AddRow(stringInRow As String) As String
        Return Me.StartRow & stringInRow & Me.EndRow
    End Function
    Private Function AddCell(stringInCell As String) As String
        Return Me.StartCell & stringInCell & Me.EndCell
    End Function


    Public MustOverride Function WrapImageForDisplay(attachedItem As Microsoft.Office.Interop.Outlook.Attachment) As String
    Protected MustOverride Function StartTable() As String
    Protected MustOverride Function EndTable() As String
    Protected MustOverride Function StartRow() As String
    Protected MustOverride Function EndRow() As String
    Protected MustOverride Function StartCell() As String
    Protected MustOverride Function EndCell() As String
    Protected MustOverride Function HeaderStart() As String
    Protected MustOverride Function HeaderFinish() As String
    Protected MustOverride Function GetUrlText(url As String, visibleText As String) As String
End Class
