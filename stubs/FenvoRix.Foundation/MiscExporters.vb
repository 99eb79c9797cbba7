' Stand-in for FenvoRix.Foundation (the maker's framework, which can't be had): the grid-row exporters to Excel (cell, column and row formatting; the EPPlus one writes an .xlsx).
Imports System.ComponentModel
Imports System.Drawing
Imports System.IO
Imports OfficeOpenXml
Imports OfficeOpenXml.Style

Namespace FenvoRix.Foundation

    ''' <summary>Cells of grid rows with their column and row formatting, as handed to Excel.</summary>
    Public Class DataGridViewRowsExporter

        Public Class ExcelColumnFormatting
            Public Sub New(stringFormat As String, dataType As Type, horizontalAlignment As Object, verticalAlignment As Object)
                Me.StringFormat = stringFormat
                Me.DataType = dataType
                Me.HorizontalAlignment = horizontalAlignment
                Me.VerticalAlignment = verticalAlignment
            End Sub
            Public ReadOnly Property StringFormat As String
            Public ReadOnly Property DataType As Type
            Public ReadOnly Property HorizontalAlignment As Object
            Public ReadOnly Property VerticalAlignment As Object
        End Class

        Public Class ExcelRowFormatting
            Public Sub New(isItalic As Boolean, isBold As Boolean, foreColour As Color, backColour As Color)
                Me.IsItalic = isItalic
                Me.IsBold = isBold
                Me.ForeColour = foreColour
                Me.BackColour = backColour
            End Sub
            Public ReadOnly Property IsItalic As Boolean
            Public ReadOnly Property IsBold As Boolean
            Public ReadOnly Property ForeColour As Color
            Public ReadOnly Property BackColour As Color
        End Class

        ''' <summary>One cell: the row's item, its formatting, the row index and the column's sequence.</summary>
        Public Class ExcelCell(Of T)
            Public Sub New(rowItem As T, columnFormatting As ExcelColumnFormatting, rowFormatting As ExcelRowFormatting, rowIndex As Integer, columnSequence As Integer)
                Me.RowItem = rowItem
                Me.ColumnFormatting = columnFormatting
                Me.RowFormatting = rowFormatting
                Me.RowIndex = rowIndex
                Me.ColumnSequence = columnSequence
            End Sub
            Public ReadOnly Property RowItem As T
            Public ReadOnly Property ColumnFormatting As ExcelColumnFormatting
            Public ReadOnly Property RowFormatting As ExcelRowFormatting
            Public ReadOnly Property RowIndex As Integer
            Public ReadOnly Property ColumnSequence As Integer
        End Class

    End Class

    ''' <summary>Writes grid rows to an .xlsx workbook with EPPlus: a header row, then one row per row index.</summary>
    Public Class DataGridViewRowsExporterEPPlus

        Public Class ExcelColumnFormattingEPPlus
            Public Sub New(stringFormat As String, dataType As Type, horizontalAlignment As ExcelHorizontalAlignment?, verticalAlignment As ExcelVerticalAlignment?)
                Me.StringFormat = stringFormat
                Me.DataType = dataType
                Me.HorizontalAlignment = horizontalAlignment
                Me.VerticalAlignment = verticalAlignment
            End Sub
            Public ReadOnly Property StringFormat As String
            Public ReadOnly Property DataType As Type
            Public ReadOnly Property HorizontalAlignment As ExcelHorizontalAlignment?
            Public ReadOnly Property VerticalAlignment As ExcelVerticalAlignment?

            Friend Sub Apply(style As ExcelStyle)
                If HorizontalAlignment.HasValue Then style.HorizontalAlignment = HorizontalAlignment.Value
                If VerticalAlignment.HasValue Then style.VerticalAlignment = VerticalAlignment.Value
                Dim excelFormat = ToExcelNumberFormat(StringFormat)
                If excelFormat IsNot Nothing Then style.Numberformat.Format = excelFormat
            End Sub
        End Class

        Public Class ExcelRowFormattingEPPlus
            Public Sub New(isItalic As Boolean, isBold As Boolean, foreColour As Color, backColour As Color)
                Me.IsItalic = isItalic
                Me.IsBold = isBold
                Me.ForeColour = foreColour
                Me.BackColour = backColour
            End Sub
            Public ReadOnly Property IsItalic As Boolean
            Public ReadOnly Property IsBold As Boolean
            Public ReadOnly Property ForeColour As Color
            Public ReadOnly Property BackColour As Color

            Friend Sub Apply(style As ExcelStyle)
                style.Font.Italic = IsItalic
                style.Font.Bold = IsBold
                style.Font.Color.SetColor(ForeColour)
                style.Fill.PatternType = ExcelFillStyle.Solid
                style.Fill.BackgroundColor.SetColor(BackColour)
            End Sub
        End Class

        ''' <summary>A column of the sheet: header, formatting of data and header, position (sequence) and width.</summary>
        Public MustInherit Class ExcelColumnEPPlus
            Protected Sub New(header As String, dataType As Type, dataFormatting As ExcelColumnFormattingEPPlus, headerFormatting As ExcelColumnFormattingEPPlus, sequence As Integer, width As Integer, isHidden As Boolean)
                Me.Header = header
                Me.DataType = dataType
                Me.DataFormatting = dataFormatting
                Me.HeaderFormatting = headerFormatting
                Me.Sequence = sequence
                Me.Width = width
                Me.IsHidden = isHidden
            End Sub
            Public ReadOnly Property Header As String
            Public ReadOnly Property DataType As Type
            Public ReadOnly Property DataFormatting As ExcelColumnFormattingEPPlus
            Public ReadOnly Property HeaderFormatting As ExcelColumnFormattingEPPlus
            Public ReadOnly Property Sequence As Integer
            ''' <summary>Width in pixels, as a grid column has it.</summary>
            Public ReadOnly Property Width As Integer
            Public ReadOnly Property IsHidden As Boolean
            ''' <summary>The value this column shows for a row's item.</summary>
            Public MustOverride Function GetValue(rowItem As Object) As Object
        End Class

        ''' <summary>A column bound to a property of the row's item (found through its type descriptor, so dynamic properties count).</summary>
        Public Class DataPropertyNameExcelColumnEPPlus
            Inherits ExcelColumnEPPlus
            Public Sub New(header As String, dataType As Type, dataFormatting As ExcelColumnFormattingEPPlus, headerFormatting As ExcelColumnFormattingEPPlus, sequence As Integer, dataPropertyName As String, width As Integer, isHidden As Boolean)
                MyBase.New(header, dataType, dataFormatting, headerFormatting, sequence, width, isHidden)
                Me.DataPropertyName = dataPropertyName
            End Sub
            Public ReadOnly Property DataPropertyName As String
            Public Overrides Function GetValue(rowItem As Object) As Object
                If rowItem Is Nothing Then Return Nothing
                Dim prop = TypeDescriptor.GetProperties(rowItem).Find(DataPropertyName, False)
                Return If(prop Is Nothing, Nothing, prop.GetValue(rowItem))
            End Function
        End Class

        Public Class ExcelCellEPPlus(Of T)
            Public Sub New(rowItem As T, columnFormatting As ExcelColumnFormattingEPPlus, rowFormatting As ExcelRowFormattingEPPlus, rowIndex As Integer, columnSequence As Integer)
                Me.RowItem = rowItem
                Me.ColumnFormatting = columnFormatting
                Me.RowFormatting = rowFormatting
                Me.RowIndex = rowIndex
                Me.ColumnSequence = columnSequence
            End Sub
            Public ReadOnly Property RowItem As T
            Public ReadOnly Property ColumnFormatting As ExcelColumnFormattingEPPlus
            Public ReadOnly Property RowFormatting As ExcelRowFormattingEPPlus
            Public ReadOnly Property RowIndex As Integer
            Public ReadOnly Property ColumnSequence As Integer
        End Class

        ''' <summary>
        ''' Writes the columns (ordered by sequence) as a header row and each cell below it: row
        ''' RowIndex + 2, in the column whose sequence is the cell's. Cells of unknown columns are
        ''' skipped. Overwrites <paramref name="filePath"/>.
        ''' </summary>
        Public Shared Sub Export(Of T)(columns As IEnumerable(Of ExcelColumnEPPlus), cells As IEnumerable(Of ExcelCellEPPlus(Of T)), filePath As String, Optional sheetName As String = "Sheet1")
            Dim orderedColumns = columns.OrderBy(Function(c) c.Sequence).ToList()
            If File.Exists(filePath) Then File.Delete(filePath)
            Using package As New ExcelPackage(New FileInfo(filePath))
                Dim sheet = package.Workbook.Worksheets.Add(sheetName)
                For i = 0 To orderedColumns.Count - 1
                    Dim column = orderedColumns(i)
                    Dim headerCell = sheet.Cells(1, i + 1)
                    headerCell.Value = column.Header
                    headerCell.Style.Font.Bold = True
                    If column.HeaderFormatting IsNot Nothing Then column.HeaderFormatting.Apply(headerCell.Style)
                    If column.Width > 0 Then sheet.Column(i + 1).Width = column.Width / 7.0
                    sheet.Column(i + 1).Hidden = column.IsHidden
                Next
                For Each cell In cells
                    Dim columnIndex = orderedColumns.FindIndex(Function(c) c.Sequence = cell.ColumnSequence)
                    If columnIndex < 0 OrElse cell.RowIndex < 0 Then Continue For
                    Dim target = sheet.Cells(cell.RowIndex + 2, columnIndex + 1)
                    target.Value = orderedColumns(columnIndex).GetValue(cell.RowItem)
                    If cell.ColumnFormatting IsNot Nothing Then cell.ColumnFormatting.Apply(target.Style)
                    If cell.RowFormatting IsNot Nothing Then cell.RowFormatting.Apply(target.Style)
                Next
                package.Save()
            End Using
        End Sub

        ''' <summary>The Excel number format for a .NET standard format string (N, C, P, F with digits; d, g), else Nothing.</summary>
        Friend Shared Function ToExcelNumberFormat(dotNetFormat As String) As String
            If String.IsNullOrEmpty(dotNetFormat) Then Return Nothing
            Dim kind = Char.ToUpperInvariant(dotNetFormat(0))
            Dim digits As Integer = 2
            If dotNetFormat.Length > 1 AndAlso Not Integer.TryParse(dotNetFormat.Substring(1), digits) Then Return Nothing
            Dim decimals = If(digits > 0, "." & New String("0"c, digits), "")
            Select Case If(dotNetFormat.Length = 1 AndAlso Char.IsLower(dotNetFormat(0)), dotNetFormat(0), kind)
                Case "N"c : Return "#,##0" & decimals
                Case "F"c : Return "0" & decimals
                Case "C"c : Return "$#,##0" & decimals
                Case "P"c : Return "0" & decimals & "%"
                Case "d"c : Return "dd/mm/yyyy"
                Case "g"c : Return "dd/mm/yyyy hh:mm"
                Case Else : Return Nothing
            End Select
        End Function

    End Class

End Namespace
