' Stand-in for Microsoft Excel reached through COM interop (Microsoft.Office.Interop.Excel): workbooks, sheets and cells held in memory by EPPlus and saved as .xlsx.
Imports System.Drawing
Imports System.IO
Imports OfficeOpenXml

Namespace Microsoft.Office.Interop.Excel

    Public Enum XlFormatConditionType
        xlCellValue = 1
        xlExpression = 2
    End Enum

    Public Enum XlFormatConditionOperator
        xlEqual = 3
        xlNotEqual = 4
        xlGreater = 5
        xlLess = 6
        xlGreaterEqual = 7
        xlLessEqual = 8
    End Enum

    Public Enum XlFileFormat
        xlWorkbookNormal = -4143
        xlOpenXMLWorkbookMacroEnabled = 52
    End Enum

    Public Enum XlFixedFormatType
        xlTypePDF = 0
    End Enum

    Public Enum XlDirection
        xlDown = -4121
    End Enum

    ''' <summary>One Excel instance. Instances stay listed in Running until Quit, as a user-controlled Excel stays on screen.</summary>
    Public Class Application
        Public Shared ReadOnly Property Running As New List(Of Application)

        Public Sub New()
            Workbooks = New Workbooks(Me)
            ActiveWindow = New Window(Me)
            SyncLock Running
                Running.Add(Me)
            End SyncLock
        End Sub

        Public ReadOnly Property Workbooks As Workbooks
        Public ReadOnly Property ActiveWindow As Window
        Public Property Visible As Boolean
        Public Property UserControl As Boolean
        Public Property ActiveSheet As Worksheet
        Public Property Selection As Range

        Public ReadOnly Property Application As Application
            Get
                Return Me
            End Get
        End Property

        ''' <summary>A range of the active sheet.</summary>
        Public Function Range(Cell1 As Object, Optional Cell2 As Object = Nothing) As Range
            Return ActiveSheet.Range(Cell1, Cell2)
        End Function

        Public Sub Quit()
            ' Workbooks are closed without saving and without any prompt. Excel asks the user
            ' about unsaved workbooks before it quits, unless alerts are turned off.
            Workbooks.Close()
            SyncLock Running
                Running.Remove(Me)
            End SyncLock
        End Sub
    End Class

    Public Class Window
        Private ReadOnly m_Application As Application

        Friend Sub New(application As Application)
            m_Application = application
        End Sub

        ''' <summary>Freezes the rows above and the columns left of the selected cell.</summary>
        Public WriteOnly Property FreezePanes As Boolean
            Set(value As Boolean)
                Dim sel = m_Application.Selection
                If sel Is Nothing Then Return
                If value Then sel.Owner.Sheet.View.FreezePanes(sel.Row, sel.Column) Else sel.Owner.Sheet.View.UnFreezePanes()
            End Set
        End Property
    End Class

    Public Class Workbooks
        Implements IEnumerable

        Private ReadOnly m_Application As Application
        Private ReadOnly m_Books As New List(Of Workbook)

        Friend Sub New(application As Application)
            m_Application = application
        End Sub

        ''' <summary>A new workbook (with one sheet, "Sheet1", when there is no template).</summary>
        Public Function Add(Optional Template As Object = Nothing) As Workbook
            Dim package = If(Template Is Nothing, New ExcelPackage(), New ExcelPackage(New FileInfo(CStr(Template))))
            If package.Workbook.Worksheets.Count = 0 Then package.Workbook.Worksheets.Add("Sheet1")
            Return Track(New Workbook(m_Application, package, Nothing))
        End Function

        ''' <summary>
        ''' UpdateLinks and ReadOnly are ignored, so a book asked for read-only can still be saved
        ''' over its file. Excel opens such a book read-only and will not save over the file.
        ''' </summary>
        Public Function Open(Filename As String, Optional UpdateLinks As Object = Nothing, Optional [ReadOnly] As Object = Nothing) As Workbook
            If Not File.Exists(Filename) Then Throw New FileNotFoundException("Excel cannot find the file.", Filename)
            Return Track(New Workbook(m_Application, New ExcelPackage(New FileInfo(Filename)), Filename))
        End Function

        Private Function Track(book As Workbook) As Workbook
            m_Books.Add(book)
            ' Opening or adding a book always activates its first sheet. Excel activates the sheet
            ' that was active when the file was saved.
            m_Application.ActiveSheet = book.Sheets.Item(1)
            Return book
        End Function

        Friend Sub Remove(book As Workbook)
            m_Books.Remove(book)
        End Sub

        Public Sub Close()
            For Each book In m_Books.ToList()
                book.Close(False)
            Next
        End Sub

        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return m_Books.ToList().GetEnumerator()
        End Function
    End Class

    Public Class Workbook
        Private ReadOnly m_Application As Application
        Friend ReadOnly Package As ExcelPackage
        Private m_Path As String

        Friend Sub New(application As Application, package As ExcelPackage, path As String)
            m_Application = application
            Me.Package = package
            m_Path = path
            Sheets = New Sheets(Me)
        End Sub

        Public ReadOnly Property Application As Application
            Get
                Return m_Application
            End Get
        End Property

        Public ReadOnly Property Sheets As Sheets

        Public ReadOnly Property Worksheets As Sheets
            Get
                Return Sheets
            End Get
        End Property

        ''' <summary>
        ''' Nothing here sets Saved back to False when cells change; only Save and SaveAs set it, to
        ''' True. Excel clears it on any edit.
        ''' </summary>
        Public Property Saved As Boolean

        Public ReadOnly Property ProtectStructure As Boolean
            Get
                Return Package.Workbook.Protection.LockStructure
            End Get
        End Property

        Public ReadOnly Property ProtectWindows As Boolean
            Get
                Return Package.Workbook.Protection.LockWindows
            End Get
        End Property

        Public Sub Protect(Optional Password As Object = Nothing, Optional [Structure] As Object = Nothing, Optional Windows As Object = Nothing)
            With Package.Workbook.Protection
                .LockStructure = If([Structure] Is Nothing, True, CBool([Structure]))
                .LockWindows = If(Windows Is Nothing, False, CBool(Windows))
                If Not String.IsNullOrEmpty(CStr(Password)) Then .SetPassword(CStr(Password))
            End With
        End Sub

        ''' <summary>
        ''' The password is ignored, so Unprotect always succeeds. Excel fails when the workbook was
        ''' protected with a password and a wrong one, or none, is given.
        ''' </summary>
        Public Sub Unprotect(Optional Password As Object = Nothing)
            With Package.Workbook.Protection
                .LockStructure = False
                .LockWindows = False
            End With
        End Sub

        ''' <summary>Always written as an .xlsx package (the stand-in has no binary .xls writer).</summary>
        Public Sub SaveAs(Filename As Object, Optional FileFormat As Object = Nothing)
            m_Path = CStr(Filename)
            Package.SaveAs(New FileInfo(m_Path))
            Saved = True
        End Sub

        Public Sub Save()
            If m_Path Is Nothing Then Throw New InvalidOperationException("The workbook has no file yet: use SaveAs.")
            Package.Save()
            Saved = True
        End Sub

        ''' <summary>Writes the used cells of every sheet, row by row, as a PDF of text lines.</summary>
        Public Sub ExportAsFixedFormat(Type As XlFixedFormatType, Optional Filename As Object = Nothing)
            Dim lines As New List(Of String)
            For Each ws In Package.Workbook.Worksheets
                lines.Add(ws.Name)
                If ws.Dimension Is Nothing Then Continue For
                Dim sheet = ws
                For r = ws.Dimension.Start.Row To ws.Dimension.End.Row
                    Dim row = r
                    lines.Add(String.Join(vbTab, Enumerable.Range(ws.Dimension.Start.Column, ws.Dimension.Columns).Select(Function(c) sheet.Cells(row, c).Text)))
                Next
            Next
            TextPdf.Write(CStr(Filename), lines)
        End Sub

        Public Sub Close(Optional SaveChanges As Object = Nothing, Optional Filename As Object = Nothing)
            ' When SaveChanges is missing, changes are discarded silently. Excel would ask the
            ' user whether to save a changed workbook.
            If SaveChanges IsNot Nothing AndAlso CBool(SaveChanges) Then
                If Filename IsNot Nothing Then SaveAs(Filename) Else Save()
            End If
            m_Application.Workbooks.Remove(Me)
            Package.Dispose()
        End Sub
    End Class

    ''' <summary>The sheets of a workbook (1-based, as in Excel).</summary>
    Public Class Sheets
        Implements IEnumerable

        Private ReadOnly m_Book As Workbook
        Private ReadOnly m_Wrappers As New Dictionary(Of ExcelWorksheet, Worksheet)

        Friend Sub New(book As Workbook)
            m_Book = book
        End Sub

        ' One Worksheet object per sheet, so the same sheet is always the same object.
        Private ReadOnly Property All As List(Of Worksheet)
            Get
                Return m_Book.Package.Workbook.Worksheets.Select(Function(ws) Wrap(ws)).ToList()
            End Get
        End Property

        Private Function Wrap(ws As ExcelWorksheet) As Worksheet
            If Not m_Wrappers.ContainsKey(ws) Then m_Wrappers(ws) = New Worksheet(m_Book, ws)
            Return m_Wrappers(ws)
        End Function

        Default Public ReadOnly Property Item(Index As Object) As Worksheet
            Get
                ' Names are matched case-sensitively, and an unknown name throws from First. Excel
                ' matches sheet names without regard to case.
                If TypeOf Index Is String Then Return All.First(Function(s) s.Name = CStr(Index))
                Return All(CInt(Index) - 1)
            End Get
        End Property

        ''' <summary>Adds a new sheet, which becomes the active sheet.</summary>
        Public Function Add(Optional Before As Object = Nothing, Optional After As Object = Nothing, Optional Count As Object = Nothing, Optional Type As Object = Nothing) As Object
            ' Before, After, Count and Type are ignored, so exactly one sheet is appended after
            ' the last. By default Excel inserts the new sheet before the active one.
            Dim names = m_Book.Package.Workbook.Worksheets.Select(Function(ws) ws.Name).ToList()
            Dim n = 1
            Do While names.Contains("Sheet" & n)
                n += 1
            Loop
            Dim sheet = Wrap(m_Book.Package.Workbook.Worksheets.Add("Sheet" & n))
            m_Book.Application.ActiveSheet = sheet
            Return sheet
        End Function

        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return All.GetEnumerator()
        End Function
    End Class

    Public Class _Worksheet
        Friend ReadOnly Book As Workbook
        Friend ReadOnly Sheet As ExcelWorksheet

        Friend Sub New(book As Workbook, sheet As ExcelWorksheet)
            Me.Book = book
            Me.Sheet = sheet
            PageSetup = New PageSetup(sheet)
        End Sub

        Public ReadOnly Property PageSetup As PageSetup

        Public Property Name As String
            Get
                Return Sheet.Name
            End Get
            Set(value As String)
                Sheet.Name = value
            End Set
        End Property

        Public ReadOnly Property Application As Application
            Get
                Return Book.Application
            End Get
        End Property

        Public Function Range(Cell1 As Object, Optional Cell2 As Object = Nothing) As Range
            Dim address = CStr(Cell1)
            If Cell2 IsNot Nothing Then address &= ":" & CStr(Cell2)
            Return New Range(DirectCast(Me, Worksheet), address)
        End Function

        Default Public ReadOnly Property Item(Cell As String) As Range
            Get
                Return Range(Cell)
            End Get
        End Property

        ''' <summary>All rows of the sheet; Rows(n) is row n.</summary>
        Public ReadOnly Property Rows As Range
            Get
                Return New Range(DirectCast(Me, Worksheet), Excel.Range.WHOLE_SHEET, rowsMode:=True)
            End Get
        End Property

        Public ReadOnly Property Columns As Range
            Get
                Return New Range(DirectCast(Me, Worksheet), Excel.Range.WHOLE_SHEET)
            End Get
        End Property

        ''' <summary>
        ''' No check keeps a sheet in the book. Excel refuses to delete the last visible sheet of a
        ''' workbook.
        ''' </summary>
        Public Sub Delete()
            Book.Package.Workbook.Worksheets.Delete(Sheet)
        End Sub

        Public ReadOnly Property ProtectContents As Boolean
            Get
                Return Sheet.Protection.IsProtected
            End Get
        End Property

        Public Sub Protect(Optional Password As Object = Nothing)
            Sheet.Protection.IsProtected = True
            If Not String.IsNullOrEmpty(CStr(Password)) Then Sheet.Protection.SetPassword(CStr(Password))
        End Sub

        ''' <summary>
        ''' The password is ignored, so the sheet is always unprotected. Excel fails when the sheet
        ''' was protected with a password and the right one is not given.
        ''' </summary>
        Public Sub Unprotect(Optional Password As Object = Nothing)
            Sheet.Protection.IsProtected = False
        End Sub
    End Class

    Public Class Worksheet
        Inherits _Worksheet

        Friend Sub New(book As Workbook, sheet As ExcelWorksheet)
            MyBase.New(book, sheet)
        End Sub
    End Class

    Public Class PageSetup
        Private ReadOnly m_Sheet As ExcelWorksheet

        Friend Sub New(sheet As ExcelWorksheet)
            m_Sheet = sheet
        End Sub

        Public WriteOnly Property LeftHeader As String
            Set(value As String)
                m_Sheet.HeaderFooter.OddHeader.LeftAlignedText = value
            End Set
        End Property

        Public WriteOnly Property RightHeader As String
            Set(value As String)
                m_Sheet.HeaderFooter.OddHeader.RightAlignedText = value
            End Set
        End Property
    End Class

    Public Class Range
        Friend Const WHOLE_SHEET = "A1:XFD1048576"
        Friend ReadOnly Owner As Worksheet
        Private ReadOnly m_Address As ExcelAddress
        Private ReadOnly m_RowsMode As Boolean

        Friend Sub New(sheet As Worksheet, address As String, Optional rowsMode As Boolean = False)
            Owner = sheet
            m_Address = New ExcelAddress(address)
            m_RowsMode = rowsMode
        End Sub

        Private ReadOnly Property Cells_ As ExcelRange
            Get
                Return Owner.Sheet.Cells(m_Address.Address)
            End Get
        End Property

        ''' <summary>The used part of the range (a whole-sheet range is cut to the sheet's used cells).</summary>
        Private ReadOnly Property UsedCells As ExcelRange
            Get
                If m_Address.Address <> WHOLE_SHEET Then Return Cells_
                Return If(Owner.Sheet.Dimension Is Nothing, Nothing, Owner.Sheet.Cells(Owner.Sheet.Dimension.Address))
            End Get
        End Property

        Public ReadOnly Property Address As String
            Get
                Return m_Address.Address
            End Get
        End Property

        Public ReadOnly Property Row As Integer
            Get
                Return m_Address.Start.Row
            End Get
        End Property

        Public ReadOnly Property Column As Integer
            Get
                Return m_Address.Start.Column
            End Get
        End Property

        Public ReadOnly Property Application As Application
            Get
                Return Owner.Application
            End Get
        End Property

        ''' <summary>The first cell's value (Excel returns an array for a block; the callers read single cells).</summary>
        Public Property Value As Object
            Get
                Return Owner.Sheet.Cells(m_Address.Start.Row, m_Address.Start.Column).Value
            End Get
            Set(value As Object)
                Cells_.Value = value
            End Set
        End Property

        ''' <summary>In a Rows range, Item(n) is the range's n-th row; otherwise the cell at (row, column) counted from the range's top-left cell.</summary>
        Default Public ReadOnly Property Item(RowIndex As Object, Optional ColumnIndex As Object = Nothing) As Range
            Get
                Dim r = m_Address.Start.Row + CInt(RowIndex) - 1
                If m_RowsMode AndAlso ColumnIndex Is Nothing Then
                    Return New Range(Owner, ExcelCellBase.GetAddress(r, 1, r, ExcelPackage.MaxColumns), rowsMode:=True)
                End If
                Return New Range(Owner, ExcelCellBase.GetAddress(r, m_Address.Start.Column + CInt(If(ColumnIndex, 1)) - 1))
            End Get
        End Property

        Public ReadOnly Property Cells As Range
            Get
                Return New Range(Owner, m_Address.Address)
            End Get
        End Property

        Public ReadOnly Property Rows As Range
            Get
                Return New Range(Owner, m_Address.Address, rowsMode:=True)
            End Get
        End Property

        Public ReadOnly Property Font As Font
            Get
                Return New Font(Cells_.Style.Font)
            End Get
        End Property

        Public WriteOnly Property WrapText As Boolean
            Set(value As Boolean)
                ' In a whole-sheet range only the cells used now get the style, so cells filled
                ' later do not wrap. Excel applies the setting to the whole range.
                Dim used = UsedCells
                If used IsNot Nothing Then used.Style.WrapText = value
            End Set
        End Property

        ''' <summary>
        ''' Merges the range as Excel does: a range that touches merged areas grows to the bounding box of them all, and
        ''' those areas are unmerged into the one merged box (EPPlus alone refuses a range that partly overlaps one).
        ''' </summary>
        Public Sub Merge(Optional Across As Object = Nothing)
            ' Across is ignored, so the whole box is merged as one area. Excel, with Across True,
            ' merges each row of the range separately.
            Dim box = m_Address, current As ExcelAddress, touched As List(Of ExcelAddress)
            Do
                current = box
                touched = Owner.Sheet.MergedCells.Where(Function(a) a IsNot Nothing).Select(Function(a) New ExcelAddress(a)).
                    Where(Function(a) a.Start.Row <= current.End.Row AndAlso current.Start.Row <= a.End.Row AndAlso a.Start.Column <= current.End.Column AndAlso current.Start.Column <= a.End.Column).ToList
                box = New ExcelAddress(touched.Select(Function(a) a.Start.Row).Concat({current.Start.Row}).Min, touched.Select(Function(a) a.Start.Column).Concat({current.Start.Column}).Min,
                                       touched.Select(Function(a) a.End.Row).Concat({current.End.Row}).Max, touched.Select(Function(a) a.End.Column).Concat({current.End.Column}).Max)
            Loop Until box.Address = current.Address
            For Each area In touched
                Owner.Sheet.Cells(area.Address).Merge = False
            Next
            Owner.Sheet.Cells(box.Address).Merge = True
        End Sub

        ''' <summary>Groups the range's rows one outline level deeper.</summary>
        Public Sub Group()
            For r = m_Address.Start.Row To m_Address.End.Row
                Owner.Sheet.Row(r).OutlineLevel += 1
            Next
        End Sub

        ''' <summary>Inserts as many whole rows above this range as it has rows.</summary>
        Public Sub Insert(Optional Shift As Object = Nothing, Optional CopyOrigin As Object = Nothing)
            ' Shift is ignored, and whole sheet rows are inserted even for a range a few columns
            ' wide. Excel inserts cells only within the range's columns and shifts just those.
            Owner.Sheet.InsertRow(m_Address.Start.Row, m_Address.Rows)
        End Sub

        Public Sub [Select]()
            Application.ActiveSheet = Owner
            Application.Selection = Me
        End Sub

        ''' <summary>Writes the recordset from its current record to its end, one row per record, from this range's top-left cell.</summary>
        Public Function CopyFromRecordset(Data As ADODB.Recordset, Optional MaxRows As Object = Nothing, Optional MaxColumns As Object = Nothing) As Integer
            ' MaxColumns is ignored, so every field of each record is written. Excel copies at
            ' most MaxColumns fields per record.
            Dim r = m_Address.Start.Row
            Dim copied = 0
            Do While Not Data.EOF AndAlso (MaxRows Is Nothing OrElse copied < CInt(MaxRows))
                For c = 0 To Data.Fields.Count - 1
                    Owner.Sheet.Cells(r, m_Address.Start.Column + c).Value = Data.Fields(c).Value
                Next
                r += 1
                copied += 1
                Data.MoveNext()
            Loop
            Return copied
        End Function

        Public ReadOnly Property Hyperlinks As New Hyperlinks()

        Public ReadOnly Property FormatConditions As New FormatConditions(Me)
    End Class

    Public Class Font
        Private ReadOnly m_Font As Style.ExcelFont

        Friend Sub New(font As Style.ExcelFont)
            m_Font = font
        End Sub

        Public Property Name As String
            Get
                Return m_Font.Name
            End Get
            Set(value As String)
                m_Font.Name = value
            End Set
        End Property

        Public Property Size As Single
            Get
                Return m_Font.Size
            End Get
            Set(value As Single)
                m_Font.Size = value
            End Set
        End Property

    End Class

    Public Class Hyperlinks
        ''' <summary>Links the anchor cell to the address and shows TextToDisplay in it.</summary>
        Public Function Add(Anchor As Object, Address As String, Optional SubAddress As Object = Nothing, Optional ScreenTip As Object = Nothing, Optional TextToDisplay As Object = Nothing) As Object
            ' SubAddress and ScreenTip are ignored, so the link goes only to Address. In Excel,
            ' SubAddress names a place inside the target and ScreenTip gives the hover text.
            Dim target = DirectCast(Anchor, Range)
            Dim cell = target.Owner.Sheet.Cells(target.Row, target.Column)
            cell.Hyperlink = New Uri(Address, UriKind.RelativeOrAbsolute)
            cell.Value = If(TextToDisplay, Address)
            Return cell.Hyperlink
        End Function
    End Class

    ''' <summary>Conditional formats of a range (1-based, in the order added).</summary>
    Public Class FormatConditions
        Private ReadOnly m_Range As Range

        Friend Sub New(range As Range)
            m_Range = range
        End Sub

        Private ReadOnly Property Rules As List(Of ConditionalFormatting.Contracts.IExcelConditionalFormattingRule)
            Get
                Return m_Range.Owner.Sheet.ConditionalFormatting.Where(Function(cf) cf.Address.Address = m_Range.Address).ToList()
            End Get
        End Property

        ''' <summary>A cell-value rule comparing with Formula1: "=..." is a formula, a number stays a number, other text is compared as text.</summary>
        Public Function Add(Type As XlFormatConditionType, Optional [Operator] As Object = Nothing, Optional Formula1 As Object = Nothing, Optional Formula2 As Object = Nothing) As FormatCondition
            Dim cf = m_Range.Owner.Sheet.ConditionalFormatting
            Dim address = New ExcelAddress(m_Range.Address)
            Dim rule As ConditionalFormatting.Contracts.IExcelConditionalFormattingWithFormula
            If Type = XlFormatConditionType.xlExpression Then
                rule = cf.AddExpression(address)
            Else
                Select Case CType(If([Operator], XlFormatConditionOperator.xlEqual), XlFormatConditionOperator)
                    Case XlFormatConditionOperator.xlNotEqual : rule = cf.AddNotEqual(address)
                    Case XlFormatConditionOperator.xlGreater : rule = cf.AddGreaterThan(address)
                    Case XlFormatConditionOperator.xlLess : rule = cf.AddLessThan(address)
                    Case XlFormatConditionOperator.xlGreaterEqual : rule = cf.AddGreaterThanOrEqual(address)
                    Case XlFormatConditionOperator.xlLessEqual : rule = cf.AddLessThanOrEqual(address)
                    Case Else : rule = cf.AddEqual(address)
                End Select
            End If
            Dim formula = CStr(Formula1)
            rule.Formula = If(formula.StartsWith("="), formula.Substring(1), If(IsNumeric(formula), formula, """" & formula.Replace("""", """""") & """"))
            Return New FormatCondition(rule)
        End Function

        Default Public ReadOnly Property Item(Index As Object) As Object
            Get
                Return New FormatCondition(Rules(CInt(Index) - 1))
            End Get
        End Property
    End Class

    Public Class FormatCondition
        Friend ReadOnly Rule As ConditionalFormatting.Contracts.IExcelConditionalFormattingRule

        Friend Sub New(rule As ConditionalFormatting.Contracts.IExcelConditionalFormattingRule)
            Me.Rule = rule
            Interior = New Interior(rule)
        End Sub

        Public ReadOnly Property Interior As Interior

    End Class

    Public Class Interior
        Private ReadOnly m_Rule As ConditionalFormatting.Contracts.IExcelConditionalFormattingRule

        Friend Sub New(rule As ConditionalFormatting.Contracts.IExcelConditionalFormattingRule)
            m_Rule = rule
        End Sub

        ''' <summary>A System.Drawing.Color or an OLE colour number.</summary>
        Public WriteOnly Property Color As Object
            Set(value As Object)
                m_Rule.Style.Fill.BackgroundColor.Color = If(TypeOf value Is Color, CType(value, Color), ColorTranslator.FromOle(CInt(value)))
            End Set
        End Property
    End Class

End Namespace
