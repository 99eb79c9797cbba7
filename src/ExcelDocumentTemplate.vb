' Defines an Excel-based document template that maps named worksheets and cell references to
' reportable properties and fills them in through Excel automation. Sheet definitions are loaded
' from the database on first access to ExcelSheets, and are then saved, validated, cancelled and
' deleted along with the base template. Generation first saves a copy of the template file at the
' destination, then reopens that copy and writes each single-cell reference. Table references are
' filled afterwards, so the rows they insert cannot shift cells that are still to be written. The
' template's file extension decides both the output extension and the Excel save format.
Imports FenvoRix.Foundation
Imports System.IO

Public Class ExcelDocumentTemplate
  Inherits DocumentTemplate

  ''' <summary>
  ''' Stays Nothing until late-loaded. The save, cancel and validate members test this field rather
  ''' than the property, so they never start a database load just to do nothing.
  ''' </summary>
  Private m_ExcelSheets As BusinessEntityCollection(Of DocumentTemplateExcelSheet)

  ''' <summary>
  ''' Chosen from the template's extension by GetDocumentFileExtensionInformation, and used in
  ''' GenerateDocumentFile to pick the SaveAs format.
  ''' </summary>
  Public Enum ExcelFileFormatEnum
    EXCEL_97_TO_2003_FILE_FORMAT = 0
    EXCEL_2007_FILE_FORMAT = 1
    EXCEL_2007_OpenXMLWorkbookMacroEnabled_FILE_FORMAT = 2
  End Enum

  ''' <summary>
  ''' Identifies the ExcelSheets property to the late-load helper called by
  ''' EnsureExcelSheetsAreLateLoaded.
  ''' </summary>
  Public Shared ReadOnly ExcelSheetsDescriptor As BusinessEntityPropertyDescriptor = BusinessEntityPropertyDescriptor.GetPropertyDescriptor(Of ExcelDocumentTemplate, BusinessEntityCollection(Of DocumentTemplateExcelSheet))(Function(edt As ExcelDocumentTemplate) edt.ExcelSheets)
  <BusinessEntityPropertyDescriptor()>
  Public ReadOnly Property ExcelSheets As BusinessEntityCollection(Of DocumentTemplateExcelSheet)
    Get
      ' The first read loads the sheets from the database, and later reads return the same
      ' collection.
      If m_ExcelSheets Is Nothing Then
        EnsureExcelSheetsAreLateLoaded()
      End If
      Return m_ExcelSheets
    End Get
  End Property

  Public Overrides ReadOnly Property NativeFormat As String
    Get
      '  This is an Excel template, so its native format is Excel
      Return "Excel"
    End Get
  End Property

  Public Overrides Sub ClearCachedFileBookmarks()
    '  There is nothing to clear for Excel files
  End Sub

  ''' <summary>
  ''' Returns True at the first cell, on any sheet, that references a property from the activity or
  ''' defect-activity groups and has no ReferenceService. Cells without a ReportableProperty are
  ''' skipped, and no sheets or cells gives False. Reading ExcelSheets here may trigger the late
  ''' load.
  ''' </summary>
  Public Overrides Function RequiresActivity() As Boolean
    For Each sheet In ExcelSheets
      For Each referenceCell In sheet.ExcelCells
        If referenceCell.ReportableProperty IsNot Nothing Then
          If referenceCell.ReportableProperty.Group Is DocumentTemplateReference.ActivityReportablePropertyGroup OrElse
     referenceCell.ReportableProperty.Group Is DocumentTemplateReference.DefectActivityReportablePropertyGroup Then
            If referenceCell.ReferenceService Is Nothing Then
              Return True
            End If
          End If
        End If
      Next
    Next
    Return False
  End Function

  ''' <summary>
  ''' Ignores the reference string and returns whatever cell is currently stored on the options.
  ''' Callers must therefore set options.ExcelCell before each lookup. The DirectCast throws if the
  ''' options are not Excel generation options.
  ''' </summary>
  Protected Overrides Function TryGetDocumentTemplateReference(reference As String, options As DocumentTemplateGenerationOptions) As DocumentTemplateReference
    Return DirectCast(options, ExcelDocumentTemplateGenerationOptions).ExcelCell
  End Function

  ''' <summary>
  ''' Builds new sheet and cell objects owned by the new template for each existing one.
  ''' ReportableProperty and ReferenceService are assigned as they are.
  ''' </summary>
  Public Overrides Function Copy() As DocumentTemplate
    ' The cast requires the base copy to be an ExcelDocumentTemplate, which is the type
    ' GetNewTemplateForCopy creates.
    Dim newExcelDocumentTemplate As ExcelDocumentTemplate = DirectCast(MyBase.Copy, ExcelDocumentTemplate)
    For Each excelSheet In Me.ExcelSheets
      Dim newExcelSheet As New DocumentTemplateExcelSheet(newExcelDocumentTemplate)
      With newExcelSheet
        .ExcelSheetName = excelSheet.ExcelSheetName
        For Each excelCell In excelSheet.ExcelCells
          Dim newExcelCell As New DocumentTemplateExcelCell
          newExcelCell.DocumentTemplateExcelSheet = newExcelSheet
          newExcelCell.Reference = excelCell.Reference
          newExcelCell.ReportableProperty = excelCell.ReportableProperty
          newExcelCell.ReferenceService = excelCell.ReferenceService
          .ExcelCells.Add(newExcelCell)
        Next
      End With
      newExcelDocumentTemplate.ExcelSheets.Add(newExcelSheet)
    Next
    Return newExcelDocumentTemplate
  End Function

  Protected Overrides Function GetNewTemplateForCopy() As DocumentTemplate
    Return New ExcelDocumentTemplate()
  End Function

  ''' <summary>
  ''' Yields the output extension, not the template's own. For example, a .xltx template produces
  ''' "xlsx".
  ''' </summary>
  Protected Overrides Function GetDocumentFileExtension() As String
    Return GetDocumentFileExtensionInformation(TemplateFullPath).Item2
  End Function
  ''' <summary>
  ''' Takes the path's extension, strips the dot and compares it case-insensitively with Item1.
  ''' Item2 is the output extension and Item3 the save format. For example, "Plan.XLTM" gives
  ''' "XLTM", which matches ("xltm", "xlsm", macro-enabled). Any extension not in the table returns
  ''' Nothing.
  ''' </summary>
  Protected Shared Function GetDocumentFileExtensionInformation(ByVal templateFullPath As String) As Tuple(Of String, String, ExcelFileFormatEnum)
    ' A Static local in a Shared function, so the table is built once and reused by every call.
    Static allInfo As List(Of Tuple(Of String, String, ExcelFileFormatEnum)) = New List(Of Tuple(Of String, String, ExcelFileFormatEnum)) From {
        Tuple.Create("xls", "xls", ExcelFileFormatEnum.EXCEL_97_TO_2003_FILE_FORMAT),
        Tuple.Create("xlt", "xls", ExcelFileFormatEnum.EXCEL_97_TO_2003_FILE_FORMAT),
        Tuple.Create("xlm", "xlm", ExcelFileFormatEnum.EXCEL_97_TO_2003_FILE_FORMAT),
        Tuple.Create("xlsx", "xlsx", ExcelFileFormatEnum.EXCEL_2007_FILE_FORMAT),
        Tuple.Create("xlsm", "xlsm", ExcelFileFormatEnum.EXCEL_2007_FILE_FORMAT),
        Tuple.Create("xltx", "xlsx", ExcelFileFormatEnum.EXCEL_2007_FILE_FORMAT),
        Tuple.Create("xltm", "xlsm", ExcelFileFormatEnum.EXCEL_2007_OpenXMLWorkbookMacroEnabled_FILE_FORMAT)
    }
    Return allInfo.Where(Function(t) String.Equals(Path.GetExtension(templateFullPath).Replace(".", String.Empty), t.Item1, StringComparison.OrdinalIgnoreCase)).FirstOrDefault()
  End Function

  ''' <summary>
  ''' Options of another type are copied into fresh Excel options so that the per-cell ExcelCell
  ''' slot exists for reference lookups.
  ''' </summary>
  Protected Overrides Sub GenerateDocumentFile(options As DocumentTemplateGenerationOptions, documentFullPath As String)
    Dim excelOptions As ExcelDocumentTemplateGenerationOptions = TryCast(options, ExcelDocumentTemplateGenerationOptions)
    If excelOptions Is Nothing Then
      excelOptions = New ExcelDocumentTemplateGenerationOptions()
      excelOptions.GetDetailsFrom(options)
    End If

    Try
      ' Keeps the folder and base name of documentFullPath but uses the template-derived
      ' extension. For example, C:\out\Report.pdf with a .xltx template gives C:\out\Report.xlsx.
      ' For PDF output the workbook goes here and the PDF goes to documentFullPath.
      Dim documentDestination = Path.Combine(Path.GetDirectoryName(documentFullPath), String.Concat(Path.GetFileNameWithoutExtension(documentFullPath), ".", GetDocumentFileExtension()))

      ' Quit is passed as the wrapper's release action for the end of this Using block, which also
      ' ends it when an exception propagates.
      Using xlApp = ComWrapper.Wrap(New Microsoft.Office.Interop.Excel.Application(), Sub(app As Microsoft.Office.Interop.Excel.Application)
                                                                                        app.Quit()
                                                                                      End Sub)

        Using xlBooks = ComWrapper.Wrap(xlApp.WrappedObject.Workbooks, Sub(books As Microsoft.Office.Interop.Excel.Workbooks)
                                                                         books.Close()
                                                                       End Sub)
          '  When saving a file from Excel, you open the file, make the changes, then SAVE the file.  You can't save-as to
          '  a different location.  We have to generate from a template though, so we will save the file with the temporary file first
          Dim tempFilename = documentDestination.Replace("["c, "("c).Replace("]"c, ")"c)
          ' The template is saved under the temporary name, in which square brackets are swapped
          ' for parentheses; for example, "Job[12].xlsx" becomes "Job(12).xlsx". No release action
          ' is given because Close is called explicitly below.
          Using xlWorkbook = ComWrapper.Wrap(xlBooks.WrappedObject.Open(TemplateFullPath), Nothing)
            ' .xltm files use the macro-enabled Open XML format. Every other 2007 extension,
            ' including .xlsm, goes through SaveAs with Excel's default format, and the 97–2003
            ' group uses xlWorkbookNormal.
            Select Case GetDocumentFileExtensionInformation(TemplateFullPath).Item3
              Case ExcelFileFormatEnum.EXCEL_97_TO_2003_FILE_FORMAT
                xlWorkbook.WrappedObject.SaveAs(tempFilename, Microsoft.Office.Interop.Excel.XlFileFormat.xlWorkbookNormal)
              Case ExcelFileFormatEnum.EXCEL_2007_OpenXMLWorkbookMacroEnabled_FILE_FORMAT
                xlWorkbook.WrappedObject.SaveAs(tempFilename, Microsoft.Office.Interop.Excel.XlFileFormat.xlOpenXMLWorkbookMacroEnabled)
              Case ExcelFileFormatEnum.EXCEL_2007_FILE_FORMAT
                xlWorkbook.WrappedObject.SaveAs(tempFilename)
            End Select
            xlWorkbook.WrappedObject.Close()
          End Using

          ' Runs only when brackets were swapped. RenameFile takes just the new file name, so the
          ' file stays in the destination folder.
          If tempFilename <> documentDestination Then
            My.Computer.FileSystem.RenameFile(tempFilename, Path.GetFileName(documentDestination))
          End If

          ' Reopens the saved copy, so every value is written into the copy and the template file
          ' is left as it was.
          Using xlWorkbook = ComWrapper.Wrap(xlBooks.WrappedObject.Open(documentDestination), Sub(book As Microsoft.Office.Interop.Excel.Workbook)
                                                                                                book.Close()
                                                                                              End Sub)
            Using xlWorksheets = ComWrapper.Wrap(xlWorkbook.WrappedObject.Sheets, Nothing)
              ' Both protection flags are recorded so that exactly the same options can be
              ' restored after filling. Unprotect and Protect both use the template's Password.
              Dim protectStructure As Boolean = xlWorkbook.WrappedObject.ProtectStructure
              Dim protectWindows As Boolean = xlWorkbook.WrappedObject.ProtectWindows
              Dim wasProtected As Boolean = protectStructure Or protectWindows
              If wasProtected Then
                xlWorkbook.WrappedObject.Unprotect(Password)
              End If

              ' Sheet-level protection is lifted and restored one sheet at a time. A sheet with no
              ' matching definition in ExcelSheets is left with its contents as they were.
              For Each obj In xlWorksheets.WrappedObject
                Dim worksheet As Microsoft.Office.Interop.Excel.Worksheet = DirectCast(obj, Microsoft.Office.Interop.Excel.Worksheet)
                Dim sheetName = worksheet.Name
                Dim sheetIsProtected As Boolean = worksheet.ProtectContents
                If sheetIsProtected Then
                  worksheet.Unprotect(Password)
                End If
                '  Find out if we have cells predetermined on this sheet
                Dim excelSheet = ExcelSheets.FirstOrDefault(Function(dtxs) dtxs.ExcelSheetName = sheetName)
                If excelSheet IsNot Nothing Then
                  '  We have predetermined references on this sheet, so add data for each one
                  Dim excelData As New List(Of DocumentTemplateExcelCell)()
                  ' ExcelCell is assigned before the table check because
                  ' TryGetDocumentTemplateReference returns that cell rather than looking up the
                  ' reference string.
                  For Each excelCell In excelSheet.ExcelCells
                    '  Single cells are filled right away, tables are filled once all the single cells are done
                    excelOptions.ExcelCell = excelCell
                    If Not IsReferenceExcelTableBookmark(excelCell.Reference, excelOptions) Then
                      ' Indexing the worksheet with the reference text, such as "B4", yields that
                      ' cell's Range.
                      Using xlCell = ComWrapper.Wrap(worksheet(excelCell.Reference), Nothing)
                        ' A Nothing value or hyperlink becomes an empty string, so an unresolved
                        ' reference clears the cell rather than failing.
                        Dim cellValue As String = If(GetReferenceValue(excelCell.Reference, excelOptions), String.Empty)

                        Dim cellHyperlink As String = If(GetReferenceHyperlink(excelCell.Reference, excelOptions), String.Empty)

                        ' The flag is read after GetReferenceValue has run. RTF is loaded into a
                        ' RichTextBox, and only its plain text is written to the cell.
                        If excelOptions.IsRtfBookmark Then
                          Dim rtfText As New System.Windows.Forms.RichTextBox()
                          rtfText.Rtf = cellValue
                          cellValue = rtfText.Text
                        End If

                        ' A blank hyperlink writes the plain value. Otherwise the cell becomes a
                        ' link whose display text is the value.
                        If String.IsNullOrWhiteSpace(cellHyperlink) Then
                          xlCell.WrappedObject.Value = cellValue
                        Else
                          xlCell.WrappedObject.Hyperlinks.Add(xlCell.WrappedObject, cellHyperlink, String.Empty, String.Empty, cellValue)
                        End If
                      End Using

                    Else
                      '  This is an Excel table and we will need to handle it a special way
                      excelData.Add(excelCell)
                    End If
                  Next
                  '  Add any cells that are tables
                  For Each excelCell In excelData
                    ' Each table inserts rows below its anchor. This pass comes after all single
                    ' cells, so their references point at rows that have not yet moved.
                    excelOptions.ExcelCell = excelCell
                    Using xlCell = ComWrapper.Wrap(worksheet(excelCell.Reference), Nothing)
                      TryPopulateExcelTableBookMark(excelCell.Reference, excelOptions, worksheet, xlCell.WrappedObject)
                    End Using
                  Next
                End If
                If sheetIsProtected Then
                  worksheet.Protect(Password)
                End If
                ' Exists only to dispose a wrapper around the worksheet at the end of each
                ' iteration.
                Using xlWorksheet = ComWrapper.Wrap(worksheet, Nothing)
                End Using
              Next
              If wasProtected Then
                xlWorkbook.WrappedObject.Protect(Password, protectStructure, protectWindows)
              End If

              ' Marking the workbook as saved means the filled values are exported to the PDF but
              ' not written back into the copy at documentDestination, so the release action's
              ' Close has no pending changes.
              If ShouldGenerateAsPdf(options) Then
                xlWorkbook.WrappedObject.Saved = True
                xlWorkbook.WrappedObject.ExportAsFixedFormat(Microsoft.Office.Interop.Excel.XlFixedFormatType.xlTypePDF, documentFullPath)
              Else
                ' Saves in place over the copy, which already has the target name and format.
                xlWorkbook.WrappedObject.Save()
              End If
            End Using
          End Using

        End Using
      End Using
    Catch ex As AccessViolationException
      ' Both handlers log the failure under this method's name and rethrow it unchanged. Access
      ' violations get their own message.
      LogFile.EnterException("ExcelDocumentTemplate.GenerateDocumentFile", ex, "Access Violation Exception")
      '  Rethrow the error
      Throw
    Catch ex As Exception
      LogFile.EnterException("ExcelDocumentTemplate.GenerateDocumentFile", ex, "")
      Throw
    End Try
  End Sub
  '  Returns the sheet names for any template document
  Public Function GetExcelSheets() As List(Of String)
    ' A Static local in an instance method is kept per instance. Once filled, later calls return
    ' the same list without starting Excel.
    Static excelSheetsInDoc As List(Of String)
    If excelSheetsInDoc Is Nothing AndAlso File.Exists(TemplateFullPath) Then
      '  We can only retrieve the template's excel sheets if the template exists
      Using xlApp = ComWrapper.Wrap(New Microsoft.Office.Interop.Excel.Application(), Sub(app As Microsoft.Office.Interop.Excel.Application)
                                                                                        app.Quit()
                                                                                      End Sub)

        Using xlBooks = ComWrapper.Wrap(xlApp.WrappedObject.Workbooks, Sub(books As Microsoft.Office.Interop.Excel.Workbooks)
                                                                         books.Close()
                                                                       End Sub)
          ' Workbooks.Add creates a new workbook based on the template file instead of opening the
          ' file itself.
          Using xlWorkbook = ComWrapper.Wrap(xlBooks.WrappedObject.Add(TemplateFullPath), Sub(book As Microsoft.Office.Interop.Excel.Workbook)
                                                                                            book.Close()
                                                                                          End Sub)
            Using xlWorksheets = ComWrapper.Wrap(xlWorkbook.WrappedObject.Sheets, Nothing)
              Try
                excelSheetsInDoc = New List(Of String)
                For Each obj In xlWorksheets.WrappedObject
                  Dim worksheet As Microsoft.Office.Interop.Excel.Worksheet = DirectCast(obj, Microsoft.Office.Interop.Excel.Worksheet)
                  excelSheetsInDoc.Add(worksheet.Name)
                  Using xlWorksheet = ComWrapper.Wrap(worksheet, Nothing)
                  End Using
                Next

              Catch ex As Exception
                ' Reset so a later call tries the read again rather than returning a partial list.
                excelSheetsInDoc = Nothing
                LogFile.EnterException("ExcelDocumentTemplate.GetExcelSheets", ex, "An exception occurred while attempting to retrieve the Excel doc's sheets.")
              End Try
            End Using
          End Using
        End Using
      End Using
    Else
      LogFile.EnterWarning("ExcelDocumentTemplate.GetExcelSheets", "DocumentTemplate file not found " + TemplateFullPath)
    End If
    Return excelSheetsInDoc
  End Function
  ''' <summary>
  ''' True for the job databuild-order table when options.Job is set, or for the activity table when
  ''' options.Activity is set. The reference is resolved from options.ExcelCell, so that property
  ''' must already hold the current cell.
  ''' </summary>
  Private Function IsReferenceExcelTableBookmark(reference As String, options As ExcelDocumentTemplateGenerationOptions) As Boolean
    Dim referenceInfo = TryGetDocumentTemplateReference(reference, options)
    If referenceInfo Is Nothing Then
      Return False
    End If

    If options.Job IsNot Nothing And referenceInfo.ReportableProperty IsNot Nothing AndAlso
       referenceInfo.ReportableProperty.ReportablePropertyId = DocumentTemplateReference.ReportablePropertyEnum.JobDatabuildOrderTable Then
      Return True
    ElseIf options.Activity IsNot Nothing And referenceInfo.ReportableProperty IsNot Nothing AndAlso
       referenceInfo.ReportableProperty.ReportablePropertyId = DocumentTemplateReference.ReportablePropertyEnum.ActivityDatabuildOrderTable Then
      Return True
    End If

    Return False
  End Function

  ''' <summary>
  ''' Repeats the table check, but the activity case also requires a JobActivity. Any reference that
  ''' does not qualify returns False without writing anything.
  ''' </summary>
  Private Function TryPopulateExcelTableBookMark(reference As String, options As ExcelDocumentTemplateGenerationOptions, worksheet As Microsoft.Office.Interop.Excel.Worksheet, xlRange As Microsoft.Office.Interop.Excel.Range) As Boolean
    Dim referenceInfo = TryGetDocumentTemplateReference(reference, options)
    If referenceInfo Is Nothing Then
      Return False
    End If

    If options.Job IsNot Nothing And referenceInfo.ReportableProperty IsNot Nothing AndAlso
       referenceInfo.ReportableProperty.ReportablePropertyId = DocumentTemplateReference.ReportablePropertyEnum.JobDatabuildOrderTable Then
      Me.PopulateJobDatabuildOrderTable(options.Job.DatabuildOrders, worksheet, xlRange)
      Return True
    ElseIf options.Activity IsNot Nothing And referenceInfo.ReportableProperty IsNot Nothing And TypeOf options.Activity Is JobActivity AndAlso
       referenceInfo.ReportableProperty.ReportablePropertyId = DocumentTemplateReference.ReportablePropertyEnum.ActivityDatabuildOrderTable Then
      PopulateJobDatabuildOrderTable(DirectCast(options.Activity, JobActivity).DatabuildOrders, worksheet, xlRange)
      Return True
    End If

    Return False
  End Function

  ''' <summary>
  ''' Each column's text comes from the Item2 function of the corresponding entry in
  ''' GetJobDatabuildOrderTableColumns, in that order.
  ''' </summary>
  Private Function PopulateJobDatabuildOrderTable(databuildOrders As IEnumerable(Of JobDatabuildOrder), worksheet As Microsoft.Office.Interop.Excel.Worksheet, initialRange As Microsoft.Office.Interop.Excel.Range) As Integer
    Return GenerateExcelDocumentTable(worksheet, initialRange, databuildOrders, GetJobDatabuildOrderTableColumns().Select(Function(tc) tc.Item2).ToList())
  End Function

  ''' <summary>
  ''' Rows are written in order downward from the bookmark's row and column, each inserted below
  ''' the last. For n items, n - 1 rows are inserted and that count is returned. An empty
  ''' sequence writes nothing and leaves the bookmark row untouched.
  ''' </summary>
  <CLSCompliant(False)>
  Protected Function GenerateExcelDocumentTable(Of tObject)(worksheet As Microsoft.Office.Interop.Excel.Worksheet, bookmarkLocation As Microsoft.Office.Interop.Excel.Range, rowInformation As IEnumerable(Of tObject), columnInformation As List(Of Func(Of tObject, String))) As Integer
    ' The anchor's row and column fix where the first item is written. For example, with anchor C5
    ' and three orders, rows 5, 6 and 7 are filled from column C and the method returns 2.
    Dim rowIndex As Integer = bookmarkLocation.Row()
    Dim columnIndex As Integer = bookmarkLocation.Column()
    Dim initialFont = bookmarkLocation.Font

    Dim rowsInsertedCount As Integer = 0

    For Each row In rowInformation
      Dim xlRow As Microsoft.Office.Interop.Excel.Range = RetrieveRow(worksheet, rowIndex)
      SetRow(xlRow, columnIndex, columnInformation.Select(Function(ci) ci(row)))
      ' A row is inserted only between items, so no blank row is left after the last one.
      If Not Object.Equals(row, rowInformation.Last) Then
        rowIndex += 1
        InsertNewRow(RetrieveRow(worksheet, rowIndex))
        rowsInsertedCount += 1
      End If
    Next
    Return rowsInsertedCount
  End Function

  Private Function RetrieveRow(worksheet As Microsoft.Office.Interop.Excel.Worksheet, indexOfRowToRetrieve As Integer) As Microsoft.Office.Interop.Excel.Range
    ' Worksheet row numbers are 1-based, matching the value of Range.Row.
    Return DirectCast(worksheet.Rows(indexOfRowToRetrieve), Microsoft.Office.Interop.Excel.Range)
  End Function

  Private Sub InsertNewRow(rowToInsertBefore As Microsoft.Office.Interop.Excel.Range)
    ' The new blank row takes this index and pushes the existing row down, so the next SetRow
    ' writes into the blank row.
    rowToInsertBefore.Insert(Microsoft.Office.Interop.Excel.XlDirection.xlDown, 1)
  End Sub

  Private Sub SetRow(xlRow As Microsoft.Office.Interop.Excel.Range, columnStart As Integer, valuesInRow As IEnumerable(Of String))
    ' Pairs each value with its position, so the first value goes to columnStart. For example,
    ' values (a, b) with columnStart 3 go to columns 3 and 4.
    For Each cell In valuesInRow.Select(Function(v, i) New With {.Value = v, .Index = i})
      SetCell(xlRow, cell.Value, columnStart + cell.Index)
    Next
  End Sub

  Private Sub SetCell(range As Microsoft.Office.Interop.Excel.Range, value As Object, columnOffset As Integer)
    ' Cells is relative to the range. Because xlRow is a whole row starting at column A,
    ' columnOffset 3 is column C.
    DirectCast(range.Cells(1, columnOffset), Microsoft.Office.Interop.Excel.Range).Value = value
  End Sub

  ''' <summary>
  ''' Child sheets are cancelled first, then the base. Sheets that were never loaded are skipped.
  ''' </summary>
  Protected Overrides Sub CancelSaveEntityInternal()
    If m_ExcelSheets IsNot Nothing Then
      ExcelSheets.CancelSaveEntities()
    End If
    MyBase.CancelSaveEntityInternal()
  End Sub
  ''' <summary>
  ''' Ends the base save before the child sheets, which is the reverse of the cancel order.
  ''' </summary>
  Protected Overrides Sub EndSaveEntityInternal()
    MyBase.EndSaveEntityInternal()
    If m_ExcelSheets IsNot Nothing Then
      ExcelSheets.EndSaveEntities()
    End If
  End Sub
  ''' <summary>
  ''' Loads the sheets through DocumentTemplateExcelSheet.Load for this template. The optional
  ''' connection and transaction are handed to the helper along with the default connection.
  ''' </summary>
  Public Sub EnsureExcelSheetsAreLateLoaded(Optional ByVal sqlConn As SqlClient.SqlConnection = Nothing, Optional ByVal sqlTrans As SqlClient.SqlTransaction = Nothing)
    LateLoadHelper.EnsureCollectionIsLateLoaded(Of DocumentTemplateExcelSheet, BusinessEntityCollection(Of DocumentTemplateExcelSheet))(Me, Function(conn, trans, token) DocumentTemplateExcelSheet.Load(Me, conn, trans), m_ExcelSheets, ExcelSheetsDescriptor, Connectivity.GetConnection(), sqlConn, sqlTrans, Nothing, Nothing)
  End Sub

  ''' <summary>
  ''' The sheets are loaded inside the caller's connection and transaction so that all of them can
  ''' be marked removed. Their deletion is saved before the base deletion, and cnt starts at zero.
  ''' </summary>
  Protected Overrides Function SaveDeleted(sqlConn As System.Data.SqlClient.SqlConnection, Optional ByVal sqlTrans As SqlClient.SqlTransaction = Nothing) As Integer
    Dim cnt As Integer = 0
    If m_ExcelSheets Is Nothing Then
      EnsureExcelSheetsAreLateLoaded(sqlConn, sqlTrans)
    End If
    ExcelSheets.RemoveAll()
    Return cnt + OnSiteBusinessEntityBaseWithSavePattern.Save(ExcelSheets, sqlConn, sqlTrans) + MyBase.SaveDeleted(sqlConn, sqlTrans)
  End Function

  ''' <summary>
  ''' Saves the sheets only when they have been loaded, after the base dependencies. Their count is
  ''' added to the base's count.
  ''' </summary>
  Protected Overrides Function SaveDependencies(sqlConn As System.Data.SqlClient.SqlConnection, Optional ByVal sqlTrans As SqlClient.SqlTransaction = Nothing) As Integer
    Dim cnt As Integer = MyBase.SaveDependencies(sqlConn, sqlTrans)
    If m_ExcelSheets IsNot Nothing Then
      cnt += OnSiteBusinessEntityBaseWithSavePattern.Save(ExcelSheets, sqlConn, sqlTrans)
    End If
    Return cnt
  End Function

  ''' <summary>
  ''' Validates the sheets only when loaded, so validation never starts a database load.
  ''' </summary>
  Public Overrides Sub Validate()
    MyBase.Validate()
    If m_ExcelSheets IsNot Nothing Then
      ExcelSheets.Validate()
    End If
  End Sub

End Class
