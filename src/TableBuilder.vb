' Builds a table as text for a sequence of objects, where each column pairs a header name with a
' function that turns an object into cell text. GenerateHtmlTable reads the column list twice,
' once for headers and once for getters, so every row has as many cells as the header row.
' Subclasses supply all the markup through the MustOverride members, while this class fixes how
' table, row and cell pieces nest.
Imports System.Text

<CLSCompliant(False)>
Public MustInherit Class TableBuilder(Of TObject) 'Has a type object to be used to extract the data that will be rendered in the html table

    ''' <summary>
    ''' Item1 is the header text and Item2 the getter, and the list order is the column order in the
    ''' output.
    ''' </summary>
    Private m_Columns As New List(Of Tuple(Of String, Func(Of TObject, String)))

    ''' <summary>
    ''' Callers get the same list instance, so adding or removing columns through it changes every
    ''' later table.
    ''' </summary>
    Public ReadOnly Property Columns As List(Of Tuple(Of String, Func(Of TObject, String)))
        Get
            Return m_Columns
        End Get
    End Property

    Public Sub AddColumn(columnName As String, valueGetter As Func(Of TObject, String))
        m_Columns.Add(New Tuple(Of String, Func(Of TObject, String))(columnName, valueGetter))
    End Sub

    Public Function GenerateHtmlTable(rowInformation As IEnumerable(Of TObject)) As String
        Dim htmlTable As New StringBuilder(256)

        htmlTable.AppendLine(StartTable())

        htmlTable.AppendLine(GenerateTableHeaders(Columns.Select(Function(vtr) vtr.Item1))) 'We are only going to be using 1 row for now

        ' With no objects GenerateRows yields an empty string, so the table still gets its header
        ' row followed by a blank line.
        htmlTable.AppendLine(GenerateRows(rowInformation, Columns.Select(Function(vtr) vtr.Item2)))

        htmlTable.AppendLine(EndTable())

        Return htmlTable.ToString()
    End Function

    Public Function WrapUrlForDisplay(url As String, Optional visibleText As String = Nothing) As String
        ' Blank or whitespace visible text falls back to the URL itself, so ("a", " ") becomes
        ' GetUrlText("a", "a").
        Return GetUrlText(url, If(String.IsNullOrWhiteSpace(visibleText), url, visibleText))
    End Function

    Public MustOverride Function WrapImageForDisplay(attachedItem As Microsoft.Office.Interop.Outlook.Attachment) As String
    Private Function GenerateTableHeaders(headersToPrint As IEnumerable(Of String)) As String
        Return AddRow(String.Join(vbCrLf, headersToPrint.Select(Function(htp) AddHeader(htp))))
    End Function

    Private Function GenerateRows(rowInformation As IEnumerable(Of TObject),
                                  retrivalFunctions As IEnumerable(Of Func(Of TObject, String))) As String

        Return String.Join(vbCrLf, rowInformation.Select(Function(ri) AddPopulatedRow(ri, retrivalFunctions)))
    End Function

    Private Function AddHeader(tableHeaderToPrint As String) As String
        ' Header text sits inside the header markers and then the ordinary cell markers, giving
        ' StartCell, HeaderStart, text, HeaderFinish, EndCell.
        Return AddCell(HeaderStart() + tableHeaderToPrint + HeaderFinish())
    End Function

    Private Function AddPopulatedRow(objectForPopulatedRow As TObject, retrivalFunctions As IEnumerable(Of Func(Of TObject, String))) As String
        ' Each getter is called once per object, in column order, and the resulting cells are
        ' separated by CR LF.
        Return AddRow(String.Join(vbCrLf, retrivalFunctions.
                      Select(Function(rf) AddCell(rf(objectForPopulatedRow)))))
    End Function

    Private Function AddRow(stringInRow As String) As String
        Return StartRow() + stringInRow + EndRow()
    End Function

    Private Function AddCell(stringInCell As String) As String
        Return StartCell() + stringInCell + EndCell()
    End Function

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
