' Stand-in for Microsoft Word reached through COM interop (Microsoft.Office.Interop.Word): a document is an OpenXML package held in memory (read from and saved as .docx); bookmarks, form fields and hyperlinks edit it in place, and tables added at a bookmark are held as rows and cells and written into it on save.
Imports System.IO
Imports System.Text.RegularExpressions
Imports DocumentFormat.OpenXml
Imports DocumentFormat.OpenXml.Packaging
Imports W = DocumentFormat.OpenXml.Wordprocessing
Imports Wp = DocumentFormat.OpenXml.Drawing.Wordprocessing
Imports A = DocumentFormat.OpenXml.Drawing
Imports Pic = DocumentFormat.OpenXml.Drawing.Pictures

Namespace Microsoft.Office.Interop.Word

    Public Enum WdProtectionType
        wdNoProtection = -1
        wdAllowOnlyRevisions = 0
        wdAllowOnlyComments = 1
        wdAllowOnlyFormFields = 2
        wdAllowOnlyReading = 3
    End Enum

    Public Enum WdSaveFormat
        wdFormatPDF = 17
    End Enum

    Public Enum WdSaveOptions
        wdSaveChanges = -1
        wdDoNotSaveChanges = 0
    End Enum

    Public Enum WdExportFormat
        wdExportFormatPDF = 17
    End Enum

    Public Enum WdRowAlignment
        wdAlignRowCenter = 1
    End Enum

    Public Enum WdAutoFitBehavior
        wdAutoFitFixed = 0
        wdAutoFitWindow = 2
    End Enum

    Public Enum WdColorIndex
        wdBlack = 1
    End Enum

    Public Enum WdBorderType
        wdBorderTop = -1
        wdBorderLeft = -2
        wdBorderBottom = -3
        wdBorderRight = -4
    End Enum

    ''' <summary>One Word instance. Instances stay listed in Running until Quit.</summary>
    Public Class Application
        Public Shared ReadOnly Property Running As New List(Of Application)

        Public Sub New()
            Documents = New Documents()
            SyncLock Running
                Running.Add(Me)
            End SyncLock
        End Sub

        Public ReadOnly Property Documents As Documents
        ''' <summary>
        ''' Setting Visible only stores the value in this stub; no window is shown or hidden, unlike
        ''' Word.
        ''' </summary>
        Public Property Visible As Boolean

        Public Sub Quit(Optional SaveChanges As Object = Nothing, Optional OriginalFormat As Object = Nothing, Optional RouteDocument As Object = Nothing)
            For Each doc As Document In Documents
                doc.Close(SaveChanges)
            Next
            SyncLock Running
                Running.Remove(Me)
            End SyncLock
        End Sub
    End Class

    Public Class Documents
        Implements IEnumerable

        Private ReadOnly m_Documents As New List(Of Document)

        ''' <summary>A new document based on the template file (a blank one without a template).</summary>
        Public Function Add(Optional Template As Object = Nothing, Optional NewTemplate As Object = Nothing, Optional DocumentType As Object = Nothing, Optional Visible As Object = Nothing) As Document
            Dim doc = New Document(Me, If(Template Is Nothing, Nothing, CStr(Template)), newFromTemplate:=True)
            m_Documents.Add(doc)
            Return doc
        End Function

        ''' <summary>
        ''' ReadOnly and PasswordDocument are ignored here, so the file is read into memory and can
        ''' always be edited and saved back. Word honors read-only opening and passwords.
        ''' </summary>
        Public Function Open(FileName As Object, Optional ConfirmConversions As Object = Nothing, Optional [ReadOnly] As Object = Nothing, Optional AddToRecentFiles As Object = Nothing, Optional PasswordDocument As Object = Nothing) As Document
            Dim doc = New Document(Me, CStr(FileName), newFromTemplate:=False)
            m_Documents.Add(doc)
            Return doc
        End Function

        Friend Sub Remove(doc As Document)
            m_Documents.Remove(doc)
        End Sub

        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return m_Documents.ToList().GetEnumerator()
        End Function
    End Class

    Public Class Document
        Private ReadOnly m_Documents As Documents
        Private ReadOnly m_Stream As MemoryStream
        Friend ReadOnly Package As WordprocessingDocument
        Private ReadOnly m_PendingTables As New List(Of (Anchor As OpenXmlElement, Table As Table))
        Private ReadOnly m_PendingPictures As New List(Of (Anchor As OpenXmlElement, Path As String))
        Private m_PictureCount As UInteger

        ' Text mode: an Outlook item body seen through its inspector's Word editor; bookmarks are the pattern's
        ' "name" groups and their text the "text" groups.
        Friend Text As String
        Private ReadOnly m_BookmarkPattern As Regex
        Private ReadOnly m_Encode As Func(Of String, String)

        Friend Sub New(documents As Documents, path As String, newFromTemplate As Boolean)
            m_Documents = documents
            m_Stream = New MemoryStream()
            If path Is Nothing Then
                Package = WordprocessingDocument.Create(m_Stream, WordprocessingDocumentType.Document)
                Package.AddMainDocumentPart().Document = New W.Document(New W.Body())
            Else
                Dim bytes = File.ReadAllBytes(path)
                m_Stream.Write(bytes, 0, bytes.Length)
                Package = WordprocessingDocument.Open(m_Stream, True)
                If newFromTemplate AndAlso Package.DocumentType <> WordprocessingDocumentType.Document Then Package.ChangeDocumentType(WordprocessingDocumentType.Document)
                If Not newFromTemplate Then FullName = path
            End If
        End Sub

        Friend Sub New(text As String, bookmarkPattern As Regex, encode As Func(Of String, String))
            Me.Text = text
            m_BookmarkPattern = bookmarkPattern
            m_Encode = encode
        End Sub

        Public Property FullName As String
        Public Property Saved As Boolean

        Private ReadOnly Property Body As W.Body
            Get
                Return Package.MainDocumentPart.Document.Body
            End Get
        End Property

        ''' <summary>Bookmarks of the body, headers and footers in document order; hidden ones ("_...") are left out, as Word does.</summary>
        Public ReadOnly Property Bookmarks As Bookmarks
            Get
                If Package Is Nothing Then
                    Return New Bookmarks(m_BookmarkPattern.Matches(Text).Cast(Of Match)().Select(Function(m) New Bookmark(m.Groups("name").Value, TextRange(m.Groups("name").Value))))
                End If
                Dim main = Package.MainDocumentPart
                Dim roots = {main.RootElement}.Concat(main.HeaderParts.Select(Function(h) h.RootElement)).Concat(main.FooterParts.Select(Function(f) f.RootElement))
                Return New Bookmarks(roots.SelectMany(Function(r) r.Descendants(Of W.BookmarkStart)()).
                                     Where(Function(b) Not b.Name.Value.StartsWith("_")).
                                     Select(Function(b) New Bookmark(b.Name.Value, BookmarkRange(b))))
            End Get
        End Property

        Private Function TextRange(name As String) As Range
            Dim find = Function() m_BookmarkPattern.Matches(Text).Cast(Of Match)().First(Function(m) m.Groups("name").Value = name).Groups("text")
            Return New Range(Me, Function() find().Value,
                             Sub(value)
                                 Dim g = find()
                                 Text = Text.Substring(0, g.Index) & m_Encode(value) & Text.Substring(g.Index + g.Length)
                             End Sub)
        End Function

        ''' <summary>The elements after a bookmark start, up to its end (or the end of its parent).</summary>
        Friend Shared Function Between(start As W.BookmarkStart) As List(Of OpenXmlElement)
            Dim result As New List(Of OpenXmlElement)
            Dim e = start.NextSibling()
            Do While e IsNot Nothing AndAlso Not (TypeOf e Is W.BookmarkEnd AndAlso DirectCast(e, W.BookmarkEnd).Id?.Value = start.Id?.Value)
                result.Add(e)
                e = e.NextSibling()
            Loop
            Return result
        End Function

        ''' <summary>Replaces what a bookmark encloses (other bookmarks' marks stay) with one element.</summary>
        Friend Shared Sub ReplaceContent(start As W.BookmarkStart, element As OpenXmlElement)
            For Each e In Between(start).Where(Function(x) TypeOf x IsNot W.BookmarkStart AndAlso TypeOf x IsNot W.BookmarkEnd)
                e.Remove()
            Next
            start.InsertAfterSelf(If(TypeOf start.Parent Is W.Body AndAlso TypeOf element Is W.Run, New W.Paragraph(element), element))
        End Sub

        Private Function BookmarkRange(start As W.BookmarkStart) As Range
            Return New Range(Me, Function() String.Concat(Between(start).SelectMany(Function(e) e.Descendants(Of W.Text)()).Select(Function(t) t.Text)),
                             Sub(value)
                                 Dim runProperties = Between(start).OfType(Of W.Run)().FirstOrDefault()?.RunProperties
                                 Dim run = New W.Run(New W.Text(If(value, String.Empty)) With {.Space = SpaceProcessingModeValues.Preserve})
                                 If runProperties IsNot Nothing Then run.PrependChild(runProperties.CloneNode(True))
                                 ReplaceContent(start, run)
                             End Sub) With {.Anchor = start}
        End Function

        Friend Sub AddTable(anchor As OpenXmlElement, table As Table)
            m_PendingTables.Add((anchor, table))
        End Sub

        Friend Sub AddPicture(anchor As OpenXmlElement, path As String)
            m_PendingPictures.Add((anchor, path))
        End Sub

        ''' <summary>Writes the tables and pictures added at bookmarks into the package: each after its bookmark's paragraph.</summary>
        Private Sub Flush()
            For Each pending In Enumerable.Reverse(m_PendingTables)
                Dim paragraph = pending.Anchor.Ancestors(Of W.Paragraph)().FirstOrDefault()
                Dim xml = pending.Table.ToOpenXml(Me)
                If paragraph Is Nothing Then pending.Anchor.InsertAfterSelf(xml) Else paragraph.InsertAfterSelf(xml)
            Next
            For Each pending In Enumerable.Reverse(m_PendingPictures)
                pending.Anchor.InsertAfterSelf(PictureRun(pending.Path))
            Next
            m_PendingTables.Clear()
            m_PendingPictures.Clear()
        End Sub

        ''' <summary>A run showing the image file at its pixel size (96 dpi).</summary>
        Friend Function PictureRun(path As String) As W.Run
            Dim main = Package.MainDocumentPart
            Dim part = main.AddImagePart(ImagePartTypeOf(IO.Path.GetExtension(path).ToLowerInvariant()))
            Using stream = File.OpenRead(path)
                part.FeedData(stream)
            End Using
            Dim cx, cy As Long
            Using img = System.Drawing.Image.FromFile(path)
                cx = img.Width * 9525L
                cy = img.Height * 9525L
            End Using
            m_PictureCount += 1UI
            Dim name = IO.Path.GetFileName(path)
            Dim graphic = New A.Graphic(New A.GraphicData(
                New Pic.Picture(
                    New Pic.NonVisualPictureProperties(New Pic.NonVisualDrawingProperties With {.Id = 0UI, .Name = name}, New Pic.NonVisualPictureDrawingProperties()),
                    New Pic.BlipFill(New A.Blip With {.Embed = main.GetIdOfPart(part)}, New A.Stretch(New A.FillRectangle())),
                    New Pic.ShapeProperties(New A.Transform2D(New A.Offset With {.X = 0L, .Y = 0L}, New A.Extents With {.Cx = cx, .Cy = cy}),
                                            New A.PresetGeometry(New A.AdjustValueList()) With {.Preset = A.ShapeTypeValues.Rectangle}))) With {.Uri = "http://schemas.openxmlformats.org/drawingml/2006/picture"})
            Return New W.Run(New W.Drawing(New Wp.Inline(New Wp.Extent With {.Cx = cx, .Cy = cy},
                                                         New Wp.DocProperties With {.Id = m_PictureCount, .Name = "Picture " & m_PictureCount},
                                                         graphic)))
        End Function

        Private Shared Function ImagePartTypeOf(extension As String) As ImagePartType
            Select Case extension
                Case ".png" : Return ImagePartType.Png
                Case ".gif" : Return ImagePartType.Gif
                Case ".bmp" : Return ImagePartType.Bmp
                Case ".tif", ".tiff" : Return ImagePartType.Tiff
                Case Else : Return ImagePartType.Jpeg
            End Select
        End Function

        Private ReadOnly Property Protection As W.DocumentProtection
            Get
                Return Package.MainDocumentPart.DocumentSettingsPart?.Settings?.GetFirstChild(Of W.DocumentProtection)()
            End Get
        End Property

        Public ReadOnly Property ProtectionType As WdProtectionType
            Get
                Dim p = Protection
                If p Is Nothing OrElse p.Enforcement Is Nothing OrElse Not p.Enforcement.Value OrElse p.Edit Is Nothing Then Return WdProtectionType.wdNoProtection
                Select Case p.Edit.Value
                    Case W.DocumentProtectionValues.ReadOnly : Return WdProtectionType.wdAllowOnlyReading
                    Case W.DocumentProtectionValues.Comments : Return WdProtectionType.wdAllowOnlyComments
                    Case W.DocumentProtectionValues.TrackedChanges : Return WdProtectionType.wdAllowOnlyRevisions
                    Case W.DocumentProtectionValues.Forms : Return WdProtectionType.wdAllowOnlyFormFields
                    Case Else : Return WdProtectionType.wdNoProtection
                End Select
            End Get
        End Property

        ''' <summary>
        ''' The password is ignored here and enforcement is simply switched off. Word raises an
        ''' error when a protected document is unprotected with a wrong password.
        ''' </summary>
        Public Sub Unprotect(Optional Password As Object = Nothing)
            Dim p = Protection
            If p IsNot Nothing Then p.Enforcement = False
        End Sub

        ''' <summary>
        ''' The password is ignored in this stub, so no password is stored with the protection. Word
        ''' stores a hash of the password it is given.
        ''' </summary>
        Public Sub Protect(Type As WdProtectionType, Optional NoReset As Object = Nothing, Optional Password As Object = Nothing)
            Dim main = Package.MainDocumentPart
            If main.DocumentSettingsPart Is Nothing Then main.AddNewPart(Of DocumentSettingsPart)().Settings = New W.Settings()
            Dim p = Protection
            If p Is Nothing Then p = main.DocumentSettingsPart.Settings.PrependChild(New W.DocumentProtection())
            Dim edit = {W.DocumentProtectionValues.TrackedChanges, W.DocumentProtectionValues.Comments, W.DocumentProtectionValues.Forms, W.DocumentProtectionValues.ReadOnly}
            p.Edit = edit(Type)
            p.Enforcement = True
        End Sub

        Public Sub SaveAs(FileName As Object, Optional FileFormat As Object = Nothing)
            Flush()
            ' Only wdFormatPDF is recognised; any other FileFormat writes the package unchanged as
            ' .docx, where Word would convert it to the format asked for. The PDF holds only each
            ' paragraph's text, not Word's layout.
            If FileFormat IsNot Nothing AndAlso CInt(FileFormat) = WdSaveFormat.wdFormatPDF Then
                TextPdf.Write(CStr(FileName), TextLines())
            Else
                Package.Clone(CStr(FileName)).Dispose()
                FullName = CStr(FileName)
            End If
            Saved = True
        End Sub

        Public Sub Save()
            SaveAs(FullName)
        End Sub

        ''' <summary>
        ''' ExportFormat and OpenAfterExport are ignored, and the output is always the text-only PDF
        ''' of TextLines, unlike Word's rendered export.
        ''' </summary>
        Public Sub ExportAsFixedFormat(OutputFileName As String, ExportFormat As WdExportFormat, Optional OpenAfterExport As Boolean = False)
            Flush()
            TextPdf.Write(OutputFileName, TextLines())
        End Sub

        ''' <summary>The text of each paragraph (table cells included), in document order.</summary>
        Friend Function TextLines() As List(Of String)
            Return Body.Descendants(Of W.Paragraph)().Select(Function(p) String.Concat(p.Descendants(Of W.Text)().Select(Function(t) t.Text))).ToList()
        End Function

        Public Sub Close(Optional SaveChanges As Object = Nothing, Optional OriginalFormat As Object = Nothing, Optional RouteDocument As Object = Nothing)
            ' Only an explicit wdSaveChanges saves, and only for a document that already has a
            ' file name. Otherwise changes are dropped without a prompt, where Word's default
            ' would ask the user.
            If SaveChanges IsNot Nothing AndAlso CInt(SaveChanges) = WdSaveOptions.wdSaveChanges AndAlso FullName IsNot Nothing Then Save()
            m_Documents?.Remove(Me)
            Package?.Dispose()
        End Sub
    End Class

    Public Class Bookmarks
        Implements IEnumerable

        Private ReadOnly m_Bookmarks As List(Of Bookmark)

        Friend Sub New(bookmarks As IEnumerable(Of Bookmark))
            m_Bookmarks = bookmarks.ToList()
        End Sub

        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return m_Bookmarks.GetEnumerator()
        End Function
    End Class

    Public Class Bookmark
        Friend Sub New(name As String, range As Range)
            Me.Name = name
            Me.Range = range
        End Sub

        Public ReadOnly Property Name As String
        Public ReadOnly Property Range As Range
    End Class

    ''' <summary>A stretch of a document: a bookmark's content (Anchor is its start), a table cell, a row or a whole table.</summary>
    Public Class Range
        Private ReadOnly m_Document As Document
        Private ReadOnly m_Get As Func(Of String)
        Private ReadOnly m_Set As Action(Of String)
        Private ReadOnly m_Cells As Func(Of IEnumerable(Of Cell))
        Friend Anchor As W.BookmarkStart

        Friend Sub New(document As Document, getText As Func(Of String), setText As Action(Of String), Optional cells As Func(Of IEnumerable(Of Cell)) = Nothing, Optional font As Font = Nothing)
            m_Document = document
            m_Get = getText
            m_Set = setText
            m_Cells = If(cells, Function() Enumerable.Empty(Of Cell)())
            Me.Font = If(font, New Font())
            Tables = New Tables()
            Hyperlinks = New Hyperlinks()
            InlineShapes = New InlineShapes(Me)
        End Sub

        Friend ReadOnly Property Document As Document
            Get
                Return m_Document
            End Get
        End Property

        Public Property Text As String
            Get
                Return m_Get()
            End Get
            Set(value As String)
                m_Set(value)
            End Set
        End Property

        ''' <summary>
        ''' On a bookmark range this Font is a fresh object that nothing reads, so setting it
        ''' changes nothing, unlike Word, which formats the range's text. Only a table's Font,
        ''' shared by its rows and cells, is written, and only on save.
        ''' </summary>
        Public ReadOnly Property Font As Font
        Public ReadOnly Property Tables As Tables
        Public ReadOnly Property Hyperlinks As Hyperlinks
        Public ReadOnly Property InlineShapes As InlineShapes

        ''' <summary>Bold for every cell of the range (0 off, non-zero on).</summary>
        Public WriteOnly Property Bold As Integer
            Set(value As Integer)
                ' Bold touches only table cells. A bookmark range has no cells, so its text stays
                ' as it is, unlike Word.
                For Each c In m_Cells()
                    c.Bold = value <> 0
                Next
            End Set
        End Property

        ''' <summary>The legacy form fields inside a bookmark's content.</summary>
        Public ReadOnly Property FormFields As FormFields
            Get
                If Anchor Is Nothing Then Return New FormFields(Enumerable.Empty(Of FormField)())
                Return New FormFields(Word.Document.Between(Anchor).OfType(Of W.Run)().
                                      Where(Function(r) r.GetFirstChild(Of W.FieldChar)()?.FormFieldData IsNot Nothing).
                                      Select(Function(r) New FormField(r)))
            End Get
        End Property

        Friend ReadOnly Property Cells As IEnumerable(Of Cell)
            Get
                Return m_Cells()
            End Get
        End Property

        ''' <summary>Pastes the clipboard: RTF is imported after a bookmark's paragraph (the bookmark emptied), plain text replaces the range's text.</summary>
        Public Sub Paste()
            ' Only RTF and plain text are read from the clipboard; images, HTML and other formats
            ' are ignored. RTF becomes an altChunk after the bookmark's paragraph, which Word
            ' converts on opening, rather than being pasted at the range itself.
            Dim rtf = System.Windows.Forms.Clipboard.GetText(System.Windows.Forms.TextDataFormat.Rtf)
            If Anchor IsNot Nothing AndAlso Not String.IsNullOrEmpty(rtf) Then
                Dim main = m_Document.Package.MainDocumentPart
                Dim chunk = main.AddAlternativeFormatImportPart(AlternativeFormatImportPartType.Rtf)
                Using stream = New MemoryStream(System.Text.Encoding.ASCII.GetBytes(rtf))
                    chunk.FeedData(stream)
                End Using
                Word.Document.ReplaceContent(Anchor, New W.Run())
                Dim paragraph = Anchor.Ancestors(Of W.Paragraph)().FirstOrDefault()
                Dim altChunk = New W.AltChunk() With {.Id = main.GetIdOfPart(chunk)}
                If paragraph Is Nothing Then Anchor.InsertAfterSelf(altChunk) Else paragraph.InsertAfterSelf(altChunk)
            Else
                Text = System.Windows.Forms.Clipboard.GetText()
            End If
        End Sub
    End Class

    Public Class Font
        Public Property Name As String
        Public Property Size As Single
    End Class

    Public Class FormFields
        Implements IEnumerable

        Private ReadOnly m_Fields As List(Of FormField)

        Friend Sub New(fields As IEnumerable(Of FormField))
            m_Fields = fields.ToList()
        End Sub

        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return m_Fields.GetEnumerator()
        End Function
    End Class

    ''' <summary>A legacy form field: the runs from its begin mark to its end mark; the result is the text after its separate mark.</summary>
    Public Class FormField
        Private ReadOnly m_Begin As W.Run

        Friend Sub New(beginRun As W.Run)
            m_Begin = beginRun
        End Sub

        Private Function Parts() As (Separate As W.Run, Result As List(Of W.Run), EndRun As W.Run)
            Dim separate As W.Run = Nothing
            Dim result As New List(Of W.Run)
            Dim e = m_Begin.NextSibling()
            Do While e IsNot Nothing
                Dim run = TryCast(e, W.Run)
                Dim mark = run?.GetFirstChild(Of W.FieldChar)()?.FieldCharType?.Value
                If mark = W.FieldCharValues.End Then Return (separate, result, run)
                If mark = W.FieldCharValues.Separate Then
                    separate = run
                ElseIf separate IsNot Nothing AndAlso run IsNot Nothing Then
                    result.Add(run)
                End If
                e = e.NextSibling()
            Loop
            Return (separate, result, Nothing)
        End Function

        Public WriteOnly Property Result As String
            Set(value As String)
                Dim p = Parts()
                p.Result.ForEach(Sub(r) r.Remove())
                Dim separate = p.Separate
                If separate Is Nothing Then
                    separate = New W.Run(New W.FieldChar With {.FieldCharType = W.FieldCharValues.Separate})
                    If p.EndRun Is Nothing Then m_Begin.Parent.AppendChild(separate) Else p.EndRun.InsertBeforeSelf(separate)
                End If
                separate.InsertAfterSelf(New W.Run(New W.Text(If(value, String.Empty)) With {.Space = SpaceProcessingModeValues.Preserve}))
            End Set
        End Property
    End Class

    Public Class Hyperlinks
        ''' <summary>Replaces the anchor range with a link to Address showing TextToDisplay.</summary>
        Public Function Add(Anchor As Object, Optional Address As Object = Nothing, Optional SubAddress As Object = Nothing, Optional ScreenTip As Object = Nothing, Optional TextToDisplay As Object = Nothing, Optional Target As Object = Nothing) As Object
            Dim range = DirectCast(Anchor, Range)
            Dim text = CStr(If(TextToDisplay, Address))
            ' A range without a bookmark, such as a cell, gets no link: its text is set and
            ' Nothing is returned, unlike Word, which returns a Hyperlink. SubAddress, ScreenTip
            ' and Target are ignored.
            If range.Anchor Is Nothing Then
                range.Text = text
                Return Nothing
            End If
            Dim relationship = range.Document.Package.MainDocumentPart.AddHyperlinkRelationship(New Uri(CStr(Address), UriKind.RelativeOrAbsolute), True)
            Dim link = New W.Hyperlink(New W.Run(New W.RunProperties(New W.RunStyle With {.Val = "Hyperlink"}), New W.Text(text) With {.Space = SpaceProcessingModeValues.Preserve})) With {.Id = relationship.Id}
            Document.ReplaceContent(range.Anchor, link)
            Return link
        End Function
    End Class

    Public Class InlineShapes
        Private ReadOnly m_Range As Range

        Friend Sub New(range As Range)
            m_Range = range
        End Sub

        ''' <summary>Adds the picture to the range's cell, or after its bookmark.</summary>
        Public Function AddPicture(FileName As String, Optional LinkToFile As Object = Nothing, Optional SaveWithDocument As Object = Nothing, Optional Range As Object = Nothing) As Object
            Dim cell = m_Range.Cells.FirstOrDefault()
            If cell IsNot Nothing Then
                cell.Pictures.Add(FileName)
            ElseIf m_Range.Anchor IsNot Nothing Then
                m_Range.Document.AddPicture(m_Range.Anchor, FileName)
            End If
            ' Returns the file name instead of an InlineShape as Word does. LinkToFile and
            ' SaveWithDocument are ignored, and a range with neither a cell nor a bookmark gets no
            ' picture.
            Return FileName
        End Function
    End Class

    Public Class Tables
        ''' <summary>A new table of empty cells in place of the range's text (written after the bookmark's paragraph on save).</summary>
        Public Function Add(Range As Range, NumRows As Integer, NumColumns As Integer, Optional DefaultTableBehavior As Object = Nothing, Optional AutoFitBehavior As Object = Nothing) As Table
            Dim table = New Table(Range.Document, NumRows, NumColumns)
            ' A table added at a range without a bookmark is returned but never written. One added
            ' at a bookmark reaches the package only when SaveAs or ExportAsFixedFormat flushes
            ' it, and it goes after the bookmark's paragraph rather than at the range as in Word.
            If Range.Anchor IsNot Nothing Then
                Range.Text = String.Empty
                Range.Document.AddTable(Range.Anchor, table)
            End If
            Return table
        End Function
    End Class

    Public Class Table
        Friend ReadOnly RowList As New List(Of Row)
        Friend ReadOnly ColumnList As New List(Of Column)
        Friend ReadOnly Font As New Font()
        Private m_AutoFit As WdAutoFitBehavior = WdAutoFitBehavior.wdAutoFitFixed

        Friend Sub New(document As Document, numRows As Integer, numColumns As Integer)
            For c = 1 To numColumns
                ColumnList.Add(New Column(Me))
            Next
            Rows = New Rows(Me)
            Columns = New Columns(Me)
            For r = 1 To numRows
                Rows.Add()
            Next
            ' Setting the text of a table or row range is ignored here, and Row.Range has no
            ' document, whereas Word replaces the content.
            Range = New Range(document, Function() String.Join(vbCr, RowList.Select(Function(r) r.Range.Text)), Sub(v) Return, Function() RowList.SelectMany(Function(r) r.CellList), Font)
        End Sub

        Public ReadOnly Property Rows As Rows
        Public ReadOnly Property Columns As Columns
        Public ReadOnly Property Range As Range
        ''' <summary>
        ''' Hiding a side through the table's own Borders has no effect on output, unlike Word. Only
        ''' Enable and the rows' Borders are read when the table is written.
        ''' </summary>
        Public ReadOnly Property Borders As New Borders()
        Public Sub AutoFitBehavior(Behavior As WdAutoFitBehavior)
            m_AutoFit = Behavior
        End Sub

        Friend Function ToOpenXml(document As Document) As W.Table
            Dim props = New W.TableProperties(If(m_AutoFit = WdAutoFitBehavior.wdAutoFitWindow,
                                                 New W.TableWidth With {.Type = W.TableWidthUnitValues.Pct, .Width = "5000"},
                                                 New W.TableWidth With {.Type = W.TableWidthUnitValues.Auto, .Width = "0"}))
            Dim jc = {W.TableRowAlignmentValues.Left, W.TableRowAlignmentValues.Center, W.TableRowAlignmentValues.Right}
            props.Append(New W.TableJustification With {.Val = jc(Rows.Alignment)})
            If Borders.Enable <> 0 Then
                props.Append(New W.TableBorders(New W.TopBorder With {.Val = W.BorderValues.Single, .Size = 4UI},
                                                New W.LeftBorder With {.Val = W.BorderValues.Single, .Size = 4UI},
                                                New W.BottomBorder With {.Val = W.BorderValues.Single, .Size = 4UI},
                                                New W.RightBorder With {.Val = W.BorderValues.Single, .Size = 4UI},
                                                New W.InsideHorizontalBorder With {.Val = W.BorderValues.Single, .Size = 4UI},
                                                New W.InsideVerticalBorder With {.Val = W.BorderValues.Single, .Size = 4UI}))
            End If
            Dim xml = New W.Table(props, New W.TableGrid(ColumnList.Select(Function(c) New W.GridColumn With {.Width = CInt(c.Width * 20).ToString()})))
            For Each row In RowList
                Dim tr = New W.TableRow()
                For Each tableCell In row.CellList
                    Dim cellProps = New W.TableCellProperties()
                    If tableCell.Span > 1 Then cellProps.Append(New W.GridSpan With {.Val = tableCell.Span})
                    If row.Borders.HiddenSides.Any() Then
                        Dim sides As New W.TableCellBorders()
                        If row.Borders.HiddenSides.Contains(WdBorderType.wdBorderTop) Then sides.Append(New W.TopBorder With {.Val = W.BorderValues.Nil})
                        If row.Borders.HiddenSides.Contains(WdBorderType.wdBorderLeft) Then sides.Append(New W.LeftBorder With {.Val = W.BorderValues.Nil})
                        If row.Borders.HiddenSides.Contains(WdBorderType.wdBorderBottom) Then sides.Append(New W.BottomBorder With {.Val = W.BorderValues.Nil})
                        If row.Borders.HiddenSides.Contains(WdBorderType.wdBorderRight) Then sides.Append(New W.RightBorder With {.Val = W.BorderValues.Nil})
                        cellProps.Append(sides)
                    End If
                    If tableCell.ShadingColor = WdColorIndex.wdBlack Then cellProps.Append(New W.Shading With {.Val = W.ShadingPatternValues.Clear, .Fill = "000000"})
                    Dim tc = New W.TableCell(cellProps)
                    For Each line In If(tableCell.Text, String.Empty).Split({vbCrLf, vbCr, vbLf}, StringSplitOptions.None)
                        Dim runProps = New W.RunProperties()
                        If Font.Name IsNot Nothing Then runProps.Append(New W.RunFonts With {.Ascii = Font.Name, .HighAnsi = Font.Name})
                        If tableCell.Bold Then runProps.Append(New W.Bold())
                        If Font.Size > 0 Then runProps.Append(New W.FontSize With {.Val = CInt(Font.Size * 2).ToString()})
                        tc.Append(New W.Paragraph(New W.Run(runProps, New W.Text(line) With {.Space = SpaceProcessingModeValues.Preserve})))
                    Next
                    For Each picture In tableCell.Pictures
                        tc.Append(New W.Paragraph(document.PictureRun(picture)))
                    Next
                    tr.Append(tc)
                Next
                xml.Append(tr)
            Next
            Return xml
        End Function
    End Class

    Public Class Borders
        Public Property Enable As Integer
        Friend ReadOnly HiddenSides As New List(Of WdBorderType)

        Default Public ReadOnly Property Item(Index As WdBorderType) As Border
            Get
                Return New Border(Me, Index)
            End Get
        End Property
    End Class

    Public Class Border
        Private ReadOnly m_Borders As Borders
        Private ReadOnly m_Side As WdBorderType

        Friend Sub New(borders As Borders, side As WdBorderType)
            m_Borders = borders
            m_Side = side
        End Sub

        Public WriteOnly Property Visible As Boolean
            Set(value As Boolean)
                m_Borders.HiddenSides.Remove(m_Side)
                If Not value Then m_Borders.HiddenSides.Add(m_Side)
            End Set
        End Property
    End Class

    Public Class Rows
        Implements IEnumerable

        Private ReadOnly m_Table As Table

        Friend Sub New(table As Table)
            m_Table = table
        End Sub

        Public Property Alignment As WdRowAlignment

        Default Public ReadOnly Property Item(Index As Integer) As Row
            Get
                Return m_Table.RowList(Index - 1)
            End Get
        End Property

        Public ReadOnly Property First As Row
            Get
                Return m_Table.RowList.First()
            End Get
        End Property

        ''' <summary>A new last row laid out and formatted like the row above it.</summary>
        Public Function Add(Optional BeforeRow As Object = Nothing) As Row
            ' BeforeRow is ignored, so the new row always goes at the end, unlike Word, which
            ' inserts it before the given row.
            Dim above = m_Table.RowList.LastOrDefault()
            Dim row = New Row(m_Table)
            If above Is Nothing Then
                row.CellList.AddRange(m_Table.ColumnList.Select(Function(c) New Cell(row)))
            Else
                row.CellList.AddRange(above.CellList.Select(Function(c) New Cell(row) With {.Span = c.Span, .Bold = c.Bold, .ShadingColor = c.ShadingColor}))
            End If
            m_Table.RowList.Add(row)
            Return row
        End Function

        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return m_Table.RowList.ToList().GetEnumerator()
        End Function
    End Class

    Public Class Row
        Friend ReadOnly Table As Table
        Friend ReadOnly CellList As New List(Of Cell)

        Friend Sub New(table As Table)
            Me.Table = table
            Cells = New Cells(Me)
        End Sub

        Public ReadOnly Property Cells As Cells
        Public ReadOnly Property Borders As New Borders()

        Public ReadOnly Property Index As Integer
            Get
                Return Table.RowList.IndexOf(Me) + 1
            End Get
        End Property

        Public ReadOnly Property Range As Range
            Get
                Return New Range(Nothing, Function() String.Join(vbTab, CellList.Select(Function(c) c.Text)), Sub(v) Return, Function() CellList, Table.Font)
            End Get
        End Property
    End Class

    Public Class Cells
        Implements IEnumerable

        Private ReadOnly m_Row As Row

        Friend Sub New(row As Row)
            m_Row = row
            Shading = New Shading(Function() m_Row.CellList)
        End Sub

        Public ReadOnly Property Shading As Shading

        Default Public ReadOnly Property Item(Index As Integer) As Cell
            Get
                Return m_Row.CellList(Index - 1)
            End Get
        End Property

        ''' <summary>Merges the row's cells into its first: texts become its paragraphs, pictures and width are joined.</summary>
        Public Sub Merge(Optional MergeTo As Object = Nothing)
            Dim first = m_Row.CellList.First()
            For Each other In m_Row.CellList.Skip(1).ToList()
                If Not String.IsNullOrEmpty(other.Text) Then first.Text = If(String.IsNullOrEmpty(first.Text), other.Text, first.Text & vbCr & other.Text)
                first.Pictures.AddRange(other.Pictures)
                first.Span += other.Span
                m_Row.CellList.Remove(other)
            Next
        End Sub

        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return m_Row.CellList.ToList().GetEnumerator()
        End Function
    End Class

    Public Class Shading
        Private ReadOnly m_Cells As Func(Of IEnumerable(Of Cell))

        Friend Sub New(cells As Func(Of IEnumerable(Of Cell)))
            m_Cells = cells
        End Sub

        Public WriteOnly Property BackgroundPatternColorIndex As WdColorIndex
            Set(value As WdColorIndex)
                ' Only wdBlack shading is written out; any other color index is stored but leaves
                ' the saved table unshaded, unlike Word.
                For Each c In m_Cells()
                    c.ShadingColor = value
                Next
            End Set
        End Property
    End Class

    Public Class Cell
        Private ReadOnly m_Row As Row
        Friend Span As Integer = 1
        Friend Bold As Boolean
        Friend ShadingColor As WdColorIndex
        Friend ReadOnly Pictures As New List(Of String)
        Friend Text As String = String.Empty

        Friend Sub New(row As Row)
            m_Row = row
        End Sub

        Public ReadOnly Property Range As Range
            Get
                Return New Range(Nothing, Function() Text, Sub(v) Text = If(v, String.Empty), Function() {Me}, m_Row.Table.Font)
            End Get
        End Property

        ''' <summary>The next cell in the row, then the first cell of the next row.</summary>
        Public ReadOnly Property [Next] As Cell
            Get
                Dim i = m_Row.CellList.IndexOf(Me)
                If i < m_Row.CellList.Count - 1 Then Return m_Row.CellList(i + 1)
                Dim r = m_Row.Index
                Return If(r < m_Row.Table.RowList.Count, m_Row.Table.RowList(r).CellList.FirstOrDefault(), Nothing)
            End Get
        End Property

    End Class

    Public Class Columns
        Private ReadOnly m_Table As Table

        Friend Sub New(table As Table)
            m_Table = table
        End Sub

        Default Public ReadOnly Property Item(Index As Integer) As Column
            Get
                Return m_Table.ColumnList(Index - 1)
            End Get
        End Property

        Public ReadOnly Property First As Column
            Get
                Return m_Table.ColumnList.First()
            End Get
        End Property

        ''' <summary>A new last column: one more empty cell on every row.</summary>
        Public Function Add(Optional BeforeColumn As Object = Nothing) As Column
            ' BeforeColumn is ignored, so the column is always appended at the right, unlike Word.
            Dim column = New Column(m_Table)
            m_Table.ColumnList.Add(column)
            For Each row In m_Table.RowList
                row.CellList.Add(New Cell(row) With {.Bold = row.CellList.Count > 0 AndAlso row.CellList.Last().Bold})
            Next
            Return column
        End Function
    End Class

    Public Class Column
        Private ReadOnly m_Table As Table

        Friend Sub New(table As Table)
            m_Table = table
        End Sub

        ''' <summary>Width in points.</summary>
        Public Property Width As Single = 72

        Public ReadOnly Property Index As Integer
            Get
                Return m_Table.ColumnList.IndexOf(Me) + 1
            End Get
        End Property
    End Class

End Namespace
