' Writes a bordered, centered table into a Word document at a bookmark's range through COM
' interop, with one header row followed by one row per item. Each public overload first creates
' the table with a single row and as many columns as there are column entries. This happens inside
' Using blocks that dispose the wrappers around the Tables collection and the new table.
' PopulateTable then appends one row per item. After that, SetTableHeader fills the table's first
' row, which is still the row created with the table, with the column titles.
Imports FenvoRix.Foundation
Imports Word = Microsoft.Office.Interop.Word

Public Class WordInteropTableBuilder(Of TType)
    ''' <summary>
    ''' The order of columnInformation fixes both the header titles and the function that yields
    ''' each cell's text, and column widths come only from AutoFit to the window.
    ''' </summary>
    <CLSCompliant(False)>
    Public Sub GenerateWordDocumentTable(wordBookmark As Word.Bookmark, rowInformation As IEnumerable(Of TType), columnInformation As IEnumerable(Of (String, Func(Of TType, String))))
        Using tables = wordBookmark.Range.Tables.Wrap(Nothing)
            Using newTable = tables.WrappedObject.Add(wordBookmark.Range, 1, columnInformation.Count).Wrap(Nothing)
                newTable.WrappedObject.Borders.Enable = 1
                newTable.WrappedObject.Rows.Alignment = Word.WdRowAlignment.wdAlignRowCenter
                newTable.WrappedObject.AutoFitBehavior(Word.WdAutoFitBehavior.wdAutoFitWindow)
                PopulateTable(newTable.WrappedObject, rowInformation, columnInformation.Select(Function(kvp) kvp.Item2))
                SetTableHeader(newTable.WrappedObject, columnInformation.Select(Function(kvp) kvp.Item1))
            End Using
        End Using
    End Sub
    ''' <summary>
    ''' Works like the other overload, but each entry also carries a column width that is applied
    ''' before AutoFit runs.
    ''' </summary>
    <CLSCompliant(False)>
    Public Sub GenerateWordDocumentTable(wordBookmark As Word.Bookmark, rowInformation As IEnumerable(Of TType), columnInformation As List(Of (String, Integer, Func(Of TType, String))))
        Using tables = wordBookmark.Range.Tables.Wrap(Nothing)
            Using newTable = tables.WrappedObject.Add(wordBookmark.Range, 1, columnInformation.Count).Wrap(Nothing)
                With newTable.WrappedObject
                    .Borders.Enable = 1
                    .Rows.Alignment = Word.WdRowAlignment.wdAlignRowCenter
                    Dim columns = .Columns
                    ' Word collections are 1-based, so the first width goes to column 1.
                    Dim colCount As Integer = 1
                    For Each width In columnInformation.Select(Function(kvp) kvp.Item2)
                        columns.Item(colCount).Width = width
                        colCount += 1
                    Next
                    columns = Nothing
                    .AutoFitBehavior(Word.WdAutoFitBehavior.wdAutoFitWindow)
                End With
                PopulateTable(newTable.WrappedObject, rowInformation, columnInformation.Select(Function(kvp) kvp.Item3))
                SetTableHeader(newTable.WrappedObject, columnInformation.Select(Function(kvp) kvp.Item1))
            End Using
        End Using
    End Sub
    Private Sub SetTableHeader(wdTable As Word.Table, columnHeaderText As IEnumerable(Of String))
        SetRow(wdRow:=wdTable.Rows.First, valuesInRow:=columnHeaderText, header:=True)
    End Sub
    Private Sub PopulateTable(Of tObject)(wdTable As Word.Table, objectsForTable As IEnumerable(Of tObject), retrivalFunctions As IEnumerable(Of Func(Of tObject, String)))
        For Each objectForTable In objectsForTable
            SetRow(wdRow:=wdTable.Rows.Add, valuesInRow:=retrivalFunctions.Select(Function(rt) rt(objectForTable)), header:=False)
        Next
    End Sub
    Private Sub SetRow(wdRow As Word.Row, valuesInRow As IEnumerable(Of String), header As Boolean)
        With wdRow.Cells
            For Each cv In valuesInRow.Select(Function(v, i) New With {.Output = v, .Index = i})
                ' Cells are 1-based, hence Index + 1, and valuesInRow must not yield more values
                ' than the row has cells.
                .Item(cv.Index + 1).Range.Text = cv.Output
                ' Header shading is set on the whole Cells collection, so it is reapplied once per
                ' value.
                If header Then .Shading.BackgroundPatternColorIndex = Word.WdColorIndex.wdBlack
            Next
        End With
    End Sub
End Class
