' Fills the bookmarks of a Word template with report values and writes the result as a Word file
' or a PDF. It also stores, loads and saves the template's bookmark-to-reference mappings.
' Generation takes one of two paths. A .dotx template is filled in memory with the Open XML SDK,
' and Word automation is used only to convert it to PDF. Any other template is filled through Word
' automation. In both paths each bookmark is first offered to the overridable TryPopulate hooks,
' which build databuild-order tables; otherwise it gets its text and hyperlink from
' GetReferenceValue and GetReferenceHyperlink. The WordBookmarks collection is loaded from the
' database on first access and is then saved, validated, cancelled and deleted together with the
' template.
Imports FenvoRix.Foundation
Imports DocumentFormat.OpenXml
Imports DocumentFormat.OpenXml.Packaging
Imports DocumentFormat.OpenXml.Wordprocessing
Imports System.Drawing.Imaging
Imports System.IO
Imports System.Text
Imports System.Windows.Forms
Imports Svg
Imports Word = Microsoft.Office.Interop.Word

''' <summary>
'''     This class handles Word documents.
''' </summary>
Public Class WordDocumentTemplate
    Inherits DocumentTemplate

    Public Const MAX_WORD_TABLE_WIDTH = 1000

    ''' <summary>
    '''     Use this variable to store all bookmarks found in the doc file.
    ''' </summary>
    Private m_WordBookmarks As BusinessEntityCollection(Of DocumentTemplateWordBookmark)

    ''' <summary>
    ''' Identifies the WordBookmarks property to the late-load helper;
    ''' EnsureWordBookmarksAreLateLoaded passes it along with the backing field.
    ''' </summary>
    Public Shared ReadOnly WordBookmarksDescriptor As BusinessEntityPropertyDescriptor = BusinessEntityPropertyDescriptor.GetPropertyDescriptor(Of WordDocumentTemplate, BusinessEntityCollection(Of DocumentTemplateWordBookmark))(Function(wdt) wdt.WordBookmarks)

    <BusinessEntityPropertyDescriptor>
    Public ReadOnly Property WordBookmarks As BusinessEntityCollection(Of DocumentTemplateWordBookmark)
        Get
            ' Nothing means the mappings have not been loaded yet. The first read loads them with
            ' the default connection, and the getter relies on the helper to fill the field it was
            ' given.
            If m_WordBookmarks Is Nothing Then
                EnsureWordBookmarksAreLateLoaded()
            End If
            Return m_WordBookmarks
        End Get
    End Property

    ''' <summary>
    ''' Cache of bookmark names read from the template file by GetWordBookmarks, separate from the
    ''' stored mappings in m_WordBookmarks. Nothing means the file has not been read yet.
    ''' </summary>
    Private m_Bookmarks As List(Of String)

    Public Overrides ReadOnly Property NativeFormat As String
        Get
            Return "Word"
        End Get
    End Property

    Public Overrides Sub ClearCachedFileBookmarks()
        ' The next GetWordBookmarks call will open the template in Word again.
        m_Bookmarks = Nothing
    End Sub

    Public Overrides Function Copy() As DocumentTemplate
        ' The cast relies on the base copy producing a WordDocumentTemplate, which this class's
        ' GetNewTemplateForCopy supplies.
        Dim copiedWordDocTemplate As WordDocumentTemplate = CType(MyBase.Copy(), WordDocumentTemplate)

        ' Reading WordBookmarks loads the source mappings if needed. Each mapping is rebuilt as a
        ' new object owned by the copy, and only Reference, ReportableProperty and
        ' ReferenceService are carried over.
        For Each wordBookmark As DocumentTemplateWordBookmark In WordBookmarks
            Dim copiedWordBookmark = New DocumentTemplateWordBookmark
            copiedWordBookmark.WordDocumentTemplate = copiedWordDocTemplate
            copiedWordBookmark.Reference = wordBookmark.Reference
            copiedWordBookmark.ReportableProperty = wordBookmark.ReportableProperty
            copiedWordBookmark.ReferenceService = wordBookmark.ReferenceService
            copiedWordDocTemplate.WordBookmarks.Add(copiedWordBookmark)
        Next
        Return copiedWordDocTemplate
    End Function

    ''' <summary>
    '''     Gets the word bookmarks in the template file. If the bookmarks have
    '''     not been previously retrieved and stored, then they are retrieved from
    '''     the actual word doc and stored in the m_Bookmarks list.
    ''' </summary>
    ''' <returns>A list of bookmarks found in word doc template</returns>
    Public Function GetWordBookmarks() As List(Of String)
        ' The list is cached even when it stays empty. A missing file or a failed read therefore
        ' keeps returning an empty list until ClearCachedFileBookmarks is called.
        If m_Bookmarks Is Nothing Then
            m_Bookmarks = New List(Of String)
            If File.Exists(TemplateFullPath) Then
                ' Disposing the wrapper quits Word with False, so nothing open in that instance is
                ' saved.
                Using wordApplication = ComWrapper.Wrap(New Word.Application, Sub(app) app.Quit(False))
                    Dim wordDocuments As Word.Documents = wordApplication.WrappedObject.Documents
                    ' Documents.Add creates a new document based on the template instead of
                    ' opening the template file itself.
                    Using wordDocument = ComWrapper.Wrap(wordDocuments.Add(TemplateFullPath), Nothing)
                        Try
                            ' Names matched by s_OscBookmarkRegex are left out of the cached list.
                            m_Bookmarks.AddRange(wordDocument.WrappedObject.Bookmarks.OfType(Of Word.Bookmark)().Select(Function(b) b.Name).Where(Function(s) Not s_OscBookmarkRegex.IsMatch(s)))
                        Catch ex As Exception
                            LogFile.EnterException("WordDocumentTemplate.GetWordBookmarks", ex, "An exception occurred while attempting to retrieve the Word doc's bookmarks.")
                        End Try
                    End Using
                End Using
            Else
                ' In this case nothing is read, and the empty list is cached and returned.
                LogFile.EnterWarning("WordDocumentTemplate.GetWordBookmarks", "DocumentTemplate file not found " & TemplateFullPath)
            End If
        End If
        Return m_Bookmarks
    End Function

    ''' <summary>
    ''' Always returns True, so the calling hook reports the bookmark as handled and the generic
    ''' text fill is skipped.
    ''' </summary>
    Private Function PopulateJobDataBuildOrderTable(databuildOrders As IEnumerable(Of JobDatabuildOrder), wordBookmark As Word.Bookmark) As Boolean
        Dim tableBuilder = New WordInteropTableBuilder(Of JobDatabuildOrder)
        tableBuilder.GenerateWordDocumentTable(wordBookmark, databuildOrders, GetJobDatabuildOrderTableColumns())

        Return True
    End Function

    Private Sub GenerateDocumentFile_UsingMicrosoftWord(options As WordDocumentTemplateGenerationOptions, documentFullPath As String)
        Try
            ' The wrapper quits Word when the block ends, including when an exception leaves it.
            Using wordApplication = ComWrapper.Wrap(New Word.Application, Sub(app) app.Quit)
                Dim wordDocuments As Word.Documents = wordApplication.WrappedObject.Documents
                Using wordDocument = ComWrapper.Wrap(wordDocuments.Add(TemplateFullPath), Nothing)
                    ' The original protection type is kept so the same type can be applied again
                    ' after the bookmarks are filled.
                    Dim documentProtectionType = wordDocument.WrappedObject.ProtectionType
                    If documentProtectionType <> Word.WdProtectionType.wdNoProtection Then
                        If String.IsNullOrEmpty(Password) Then
                            wordDocument.WrappedObject.Unprotect()
                        Else
                            wordDocument.WrappedObject.Unprotect(Password.ToObject())
                        End If
                    End If

                    ' Each bookmark either gets a table from the hook or falls through to plain,
                    ' RTF, hyperlink or form-field filling.
                    For Each wordBookmark As Word.Bookmark In wordDocument.WrappedObject.Bookmarks
                        If Not TryPopulateWordInteropBookmark(options, wordBookmark) Then

                            ' Missing values become empty strings, so a plain bookmark with no
                            ' value has its template text cleared.
                            Dim value = If(GetReferenceValue(wordBookmark.Name, options), String.Empty)
                            Dim hyperLink = If(GetReferenceHyperlink(wordBookmark.Name, options), String.Empty)

                            ' A bookmark that wraps a form field gets its value in the field
                            ' result; replacing the range text would remove the field.
                            Dim formField = wordBookmark.Range.FormFields.OfType(Of Word.FormField).FirstOrDefault()
                            ' RTF is inserted by pasting from the clipboard. This replaces the
                            ' user's clipboard contents, and Windows Forms requires the calling
                            ' thread to be STA for clipboard access.
                            If options.IsRtfBookmark And Not String.IsNullOrEmpty(value) Then
                                Clipboard.SetText(value, TextDataFormat.Rtf)
                                wordBookmark.Range.Paste()
                            ElseIf formField Is Nothing Then
                                If String.IsNullOrWhiteSpace(hyperLink) Then
                                    wordBookmark.Range.Text = value
                                Else
                                    ' The value becomes the visible text of a hyperlink that spans
                                    ' the bookmark range.
                                    wordBookmark.Range.Hyperlinks.Add(wordBookmark.Range, hyperLink, Nothing, Nothing, value)
                                End If
                            Else
                                ' An empty value leaves the form field's existing result
                                ' unchanged.
                                If Not String.IsNullOrEmpty(value) Then
                                    formField.Result = value
                                End If
                            End If
                        End If
                    Next

                    ' The second argument of Protect is NoReset, so the form-field results just
                    ' written are not reset when protection is applied again.
                    If documentProtectionType <> Word.WdProtectionType.wdNoProtection Then
                        If String.IsNullOrEmpty(Password) Then
                            wordDocument.WrappedObject.Protect(documentProtectionType, True)
                        Else
                            wordDocument.WrappedObject.Protect(documentProtectionType, True, Password.ToObject())
                        End If
                    End If

                    If ShouldGenerateAsPdf(options) Then
                        wordDocument.WrappedObject.SaveAs(documentFullPath, Word.WdSaveFormat.wdFormatPDF)
                        ' Marking the document as saved after the PDF export keeps Close and Quit
                        ' from treating the filled content as unsaved.
                        wordDocument.WrappedObject.Saved = True
                    Else
                        wordDocument.WrappedObject.SaveAs(documentFullPath)
                    End If

                    ' The output file has already been written by SaveAs, so closing discards the
                    ' in-memory copy.
                    wordDocument.WrappedObject.Close(Word.WdSaveOptions.wdDoNotSaveChanges)
                End Using
            End Using

        Catch ex As AccessViolationException
            LogFile.EnterException("WordDocumentTemplate.GenerateDocumentFile_UsingMicrosoftWord", ex, "Access Violation Exception")
            Throw
        Catch ex As Exception
            LogFile.EnterException("WordDocumentTemplate.GenerateDocumentFile_UsingMicrosoftWord", ex, "")
            Throw
        End Try
    End Sub

    Private Sub GenerateDocumentFile_UsingOpenXML(options As WordDocumentTemplateGenerationOptions, documentFullpath As String)
        Dim savedInTempDir As String = documentFullpath
        ' For a PDF, the filled .docx is first written under a new GUID name in a temporary
        ' directory. Word then converts it to documentFullpath, and the temporary file is deleted.
        If ShouldGenerateAsPdf(options) Then
            savedInTempDir = Path.Combine(TempFolderCleanup.Get01DayRetentionTemporaryDirectory().GetRawFullPath(), Guid.NewGuid().ToString() & ".docx")
        End If

        ' Passing False to CreateFromTemplate builds a document that does not keep the template
        ' attached.
        Using document = WordprocessingDocument.CreateFromTemplate(TemplateFullPath, False)
            Dim mainDocumentPart As MainDocumentPart = document.MainDocumentPart
            ' Covers bookmarks in the body, in every header and in every footer. Union also drops
            ' any repeated element.
            For Each bookmark As BookmarkStart In mainDocumentPart.RootElement.Descendants(Of BookmarkStart)().Union(mainDocumentPart.HeaderParts.SelectMany(Function(h) h.RootElement.Descendants(Of BookmarkStart)())).Union(mainDocumentPart.FooterParts.SelectMany(Function(f) f.RootElement.Descendants(Of BookmarkStart)()))
                ' The bookmark must sit inside a paragraph; First throws otherwise.
                Dim bookmarkParagraph As Paragraph = bookmark.Ancestors(Of Paragraph).First()
                Dim bookmarkRoot As OpenXmlPartRootElement = bookmark.Ancestors(Of OpenXmlPartRootElement)().First()
                ' Images and hyperlinks need relationships in the part that contains the bookmark,
                ' because relationship ids are per part. A header or footer is found by its root
                ' element, and anything else belongs to the main part.
                Dim bookmarkPart As OpenXmlPart = If(mainDocumentPart.HeaderParts.Cast(Of OpenXmlPart).Concat(mainDocumentPart.FooterParts).FirstOrDefault(Function(p) p.RootElement Is bookmarkRoot), mainDocumentPart)

                ' The formatting of the run after the bookmark is captured before DeleteContent
                ' runs, so the inserted text can copy it later.
                Dim bookmarkNextRunProperties As RunProperties = bookmark.NextSibling(Of Run)()?.GetFirstChild(Of RunProperties)()

                bookmark.DeleteContent()

                ' The hook receives Nothing for the paragraph; when it returns True the bookmark
                ' is fully handled and is not filled with text.
                If Not TryPopulateWordOpenXmlBookmark(options, bookmark, bookmarkNextRunProperties, mainDocumentPart, Nothing) Then
                    Dim value As String = GetReferenceValue(bookmark.Name, options)
                    ' For this bookmark the inspection table is inserted first, and the text value
                    ' below is still applied if one exists.
                    If bookmark.Name = "OSC_InspectionReport" Then
                        Dim parentbody As OpenXmlElement = bookmark
                        ' Walks up to the element that is a direct child of Body, because a table
                        ' must be placed at block level and not inside a paragraph.
                        Do Until TypeOf parentbody.Parent Is Body
                            parentbody = parentbody.Parent
                        Loop
                        InspectionPdfReportGeneratorOpenXML.GenerateInspectionLocationsAndAdHockDefectsReportTable(options.Inspection, DirectCast(parentbody.Parent, Body), mainDocumentPart, bookmarkParagraph, bookmark)
                    End If

                    ' A null or empty value leaves the bookmark empty after DeleteContent.
                    If Not String.IsNullOrEmpty(value) Then
                        If options.IsRtfBookmark Then
                            ' The import part is keyed by bookmark name, for example bookmark
                            ' Notes gets id Notesrtf.
                            Dim altChunkId As String = bookmark.Name.Value & "rtf"
                            Dim chunk As AlternativeFormatImportPart = mainDocumentPart.AddAlternativeFormatImportPart(AlternativeFormatImportPartType.Rtf, altChunkId)
                            Using chunkStream = New MemoryStream(Encoding.ASCII.GetBytes(value))
                                chunk.FeedData(chunkStream)
                            End Using
                            Dim altChunk = New AltChunk()
                            altChunk.Id = altChunkId
                            ' An altChunk is a block-level element, so it goes after the whole
                            ' paragraph. Word imports the RTF content when the file is opened.
                            bookmarkParagraph.Parent.InsertAfter(altChunk, bookmarkParagraph)
                        Else

                            ' For the Signature bookmark the value is Base64-encoded SVG. It is
                            ' drawn as a 400 by 100 bitmap, stored as a PNG image part in the
                            ' owning part, and placed in a run after the bookmark.
                            If bookmark.Name = "Signature" Then
                                Using xmlStream = New MemoryStream(System.Convert.FromBase64String(value))
                                    Using streamPNG = New MemoryStream
                                        Using signatureBitmap = SvgDocument.Open(Of SvgDocument)(xmlStream).Draw(400, 100)
                                            signatureBitmap.Save(streamPNG, ImageFormat.Png)
                                        End Using
                                        ' FeedData reads from the current stream position, so the
                                        ' stream is rewound after the PNG is written.
                                        streamPNG.Position = 0

                                        ' These are passed as the drawing's width and height, and
                                        ' their 4:1 ratio matches the 400 by 100 bitmap.
                                        Dim cx As Int64Value = 2540000
                                        Dim cy As Int64Value = 635000
                                        Dim imagePart As ImagePart = bookmarkPart.AddNewPart(Of ImagePart)("image/png", Nothing)
                                        imagePart.FeedData(streamPNG)
                                        bookmarkParagraph.InsertAfter(New Run(New OpenXmlElement() {InspectionPdfReportGeneratorOpenXML.CreateDrawingElement(mainDocumentPart, bookmarkPart.GetIdOfPart(imagePart), "Signature", cx, cy, Nothing)}), bookmark)
                                        ' Skips the text run below; leaving the Using blocks this
                                        ' way still disposes both streams.
                                        Continue For
                                    End Using
                                End Using
                            End If

                            ' The run properties are cloned because an element can belong to only
                            ' one parent, and the original may still be attached elsewhere.
                            Dim newRun As New Run
                            If bookmarkNextRunProperties IsNot Nothing Then
                                newRun.AppendChild(CType(bookmarkNextRunProperties.Clone, RunProperties))
                            End If
                            newRun.AppendChild(New Wordprocessing.Text(value))
                            Dim hyperLink As String = GetReferenceHyperlink(bookmark.Name, options)
                            If Not String.IsNullOrEmpty(hyperLink) Then
                                ' The link is added as an external relationship on the owning
                                ' part. A string that is not an absolute URI makes New Uri throw.
                                Dim relationship As HyperlinkRelationship = bookmarkPart.AddHyperlinkRelationship(New Uri(hyperLink), True)
                                Dim OpenXMLHyperlink As Hyperlink = New Hyperlink(newRun)
                                OpenXMLHyperlink.Id = relationship.Id
                                ' The new element goes right after the bookmark start, so the text
                                ' appears at the bookmark's position in the paragraph.
                                bookmarkParagraph.InsertAfter(OpenXMLHyperlink, bookmark)
                            Else
                                bookmarkParagraph.InsertAfter(newRun, bookmark)
                            End If

                        End If
                    End If
                End If
            Next

            ' SaveAs writes the filled package to the target path and returns a package on that
            ' file, which the Using disposes.
            Using document.SaveAs(savedInTempDir)
                document.Save()
            End Using
        End Using

        ' The temporary .docx is exported to PDF by Word and deleted only after the export and
        ' close succeed.
        If ShouldGenerateAsPdf(options) Then
            Using wordApplication = ComWrapper.Wrap(New Word.Application, Sub(app) app.Quit)
                Dim wordDocuments As Word.Documents = wordApplication.WrappedObject.Documents
                Using wordDocument = ComWrapper.Wrap(wordDocuments.Open(savedInTempDir.ToObject()), Nothing)
                    wordDocument.WrappedObject.ExportAsFixedFormat(documentFullpath, ExportFormat:=Word.WdExportFormat.wdExportFormatPDF)
                    wordDocument.WrappedObject.Close(Word.WdSaveOptions.wdDoNotSaveChanges)
                End Using
            End Using
            System.IO.File.Delete(savedInTempDir)
        End If
    End Sub

    ''' <summary>
    '''     This function checks if any reportable properties require an activity.
    ''' </summary>
    ''' <returns>True or false</returns>
    Public Overrides Function RequiresActivity() As Boolean
        ' Returns True as soon as a mapping belongs to the activity or defect-activity property
        ' group and has no ReferenceService. Groups are compared by object identity.
        For Each wordBookmark As DocumentTemplateWordBookmark In WordBookmarks
            If wordBookmark.ReportableProperty IsNot Nothing Then
                If wordBookmark.ReportableProperty.Group Is DocumentTemplateReference.ActivityReportablePropertyGroup OrElse wordBookmark.ReportableProperty.Group Is DocumentTemplateReference.DefectActivityReportablePropertyGroup Then
                    If wordBookmark.ReferenceService Is Nothing Then
                        Return True
                    End If
                End If
            End If
        Next
        Return False
    End Function

    ''' <summary>
    '''     Try to get the reference object in the template's bookmark collection.
    ''' </summary>
    ''' <param name="reference">reference string for which to search for the template reference object</param>
    ''' <returns>template reference object if found; Nothing if not found</returns>
    Protected Overrides Function TryGetDocumentTemplateReference(reference As String, options As DocumentTemplateGenerationOptions) As DocumentTemplateReference
        ' When several mappings share a reference, the first one in collection order is used. This
        ' lookup ignores the options argument.
        Return WordBookmarks.Where(Function(b) b.Reference = reference).FirstOrDefault
    End Function

    ''' <summary>
    ''' Provides the empty WordDocumentTemplate that the base Copy fills, which keeps the cast in
    ''' Copy valid.
    ''' </summary>
    Protected Overrides Function GetNewTemplateForCopy() As DocumentTemplate
        Return New WordDocumentTemplate
    End Function

    Protected NotOverridable Overrides Sub GenerateDocumentFile(options As DocumentTemplateGenerationOptions, documentFullPath As String)
        ' Options of another type are turned into Word options by copying their details, so
        ' Word-specific settings keep their defaults.
        Dim wordDocumentTemplateGenerationOptions = TryCast(options, WordDocumentTemplateGenerationOptions)
        If wordDocumentTemplateGenerationOptions Is Nothing Then
            wordDocumentTemplateGenerationOptions = New WordDocumentTemplateGenerationOptions
            wordDocumentTemplateGenerationOptions.GetDetailsFrom(options)
        End If
        ' The generation path is chosen from the template's extension alone; see
        ' DoesTemplateSupportOpenXmlGeneration.
        If DoesTemplateSupportOpenXmlGeneration() Then
            GenerateDocumentFile_UsingOpenXML(wordDocumentTemplateGenerationOptions, documentFullPath)
        Else
            GenerateDocumentFile_UsingMicrosoftWord(wordDocumentTemplateGenerationOptions, documentFullPath)
        End If
    End Sub

    Protected Overrides Function GetDocumentFileExtension() As String
        ' The extension is upper-cased and its last letter checked. For example, .dotx gives
        ' .docx, while .dot, .docm or a path with no extension gives .doc.
        If Not Path.GetExtension(TemplateFullPath).ToUpper().EndsWith("X") Then
            Return ".doc"
        Else
            Return ".docx"
        End If
    End Function

    ''' <summary>
    ''' Returns True only when it inserted a databuild-order table. A bookmark with no mapping or no
    ''' reportable property returns False and is filled as text by the caller.
    ''' </summary>
    Protected Overridable Function TryPopulateWordOpenXmlBookmark(options As WordDocumentTemplateGenerationOptions, bookmark As BookmarkStart, runProperties As RunProperties, Optional mainDocumentPart As MainDocumentPart = Nothing, Optional paragraph As Paragraph = Nothing) As Boolean
        Dim templateReference = TryGetDocumentTemplateReference(bookmark.Name, options)
        If templateReference?.ReportableProperty Is Nothing Then Return False
        ' If a job is present, the job table is checked before the activity table.
        If options.Job IsNot Nothing AndAlso templateReference.ReportableProperty.ReportablePropertyId = DocumentTemplateReference.ReportablePropertyEnum.JobDatabuildOrderTable Then
            Dim tableBuilder = New WordOpenXmlTableBuilder(Of JobDatabuildOrder) With {.RunProperties = runProperties}
            Dim parentbody As OpenXmlElement = bookmark
            ' The table goes after the top-level block that contains the bookmark, because a table
            ' cannot sit inside a paragraph.
            Do Until TypeOf parentbody.Parent Is Body
                parentbody = parentbody.Parent
            Loop
            parentbody.Parent.InsertAfter(tableBuilder.GenerateTable(options.Job.DatabuildOrders, GetJobDatabuildOrderTableColumns()), parentbody)
            Return True
        ElseIf options.Activity IsNot Nothing And TypeOf options.Activity Is JobActivity AndAlso templateReference.ReportableProperty.ReportablePropertyId = DocumentTemplateReference.ReportablePropertyEnum.ActivityDatabuildOrderTable Then
            Dim tableBuilder = New WordOpenXmlTableBuilder(Of JobDatabuildOrder) With {.RunProperties = runProperties}
            Dim parentbody As OpenXmlElement = bookmark
            Do Until TypeOf parentbody.Parent Is Body
                parentbody = parentbody.Parent
            Loop
            parentbody.Parent.InsertAfter(tableBuilder.GenerateTable(CType(options.Activity, JobActivity).DatabuildOrders, GetJobDatabuildOrderTableColumns()), parentbody)
            Return True
        End If
        Return False
    End Function

    <CLSCompliant(False)>
    Protected Overridable Function TryPopulateWordInteropBookmark(options As WordDocumentTemplateGenerationOptions, wordBookmark As Word.Bookmark) As Boolean
        Dim templateReference = TryGetDocumentTemplateReference(wordBookmark.Name, options)
        If templateReference Is Nothing Then
            Return False
        ElseIf options.Job IsNot Nothing And templateReference.ReportableProperty IsNot Nothing AndAlso templateReference.ReportableProperty.ReportablePropertyId = DocumentTemplateReference.ReportablePropertyEnum.JobDatabuildOrderTable Then
            Return PopulateJobDataBuildOrderTable(options.Job.DatabuildOrders, wordBookmark)
        ElseIf options.Activity IsNot Nothing And templateReference.ReportableProperty IsNot Nothing And TypeOf options.Activity Is JobActivity AndAlso templateReference.ReportableProperty.ReportablePropertyId = DocumentTemplateReference.ReportablePropertyEnum.ActivityDatabuildOrderTable Then
            Return PopulateJobDataBuildOrderTable(CType(options.Activity, JobActivity).DatabuildOrders, wordBookmark)
        Else
            Return False
        End If
    End Function

    ''' <summary>
    '''     Returns true if the template supports OpenXML file generation.
    ''' </summary>
    Protected Overridable Function DoesTemplateSupportOpenXmlGeneration() As Boolean
        ' Only .dotx, in any letter case, is filled with Open XML; .docx, .dot, .doc and any other
        ' extension go through Word automation.
        Return String.Equals(Path.GetExtension(TemplateFullPath), ".DOTX", StringComparison.CurrentCultureIgnoreCase)
    End Function

    Protected Overrides Sub CancelSaveEntityInternal()
        ' The check avoids a database load just to cancel; once the field is set, reading
        ' WordBookmarks does not load again.
        If m_WordBookmarks IsNot Nothing Then
            WordBookmarks.CancelSaveEntities()
        End If
        MyBase.CancelSaveEntityInternal()
    End Sub

    Protected Overrides Sub EndSaveEntityInternal()
        ' The End path runs the base step first and then the bookmarks, while the Cancel path runs
        ' them in the reverse order.
        MyBase.EndSaveEntityInternal()
        If m_WordBookmarks IsNot Nothing Then
            WordBookmarks.EndSaveEntities()
        End If
    End Sub

    ''' <summary>
    ''' An optional connection and transaction let the load join the caller's transaction;
    ''' Connectivity.GetConnection() is also handed to the helper.
    ''' </summary>
    Public Sub EnsureWordBookmarksAreLateLoaded(Optional sqlConn As SqlClient.SqlConnection = Nothing, Optional sqlTrans As SqlClient.SqlTransaction = Nothing)
        LateLoadHelper.EnsureCollectionIsLateLoaded(Me, Function(conn, trans, token) DocumentTemplateWordBookmark.Load(Me, conn, trans),
                                                      m_WordBookmarks,
                                                      WordBookmarksDescriptor,
                                                      Connectivity.GetConnection(),
                                                      sqlConn, sqlTrans, Nothing, Nothing)
    End Sub

    ''' <summary>
    ''' Bookmark mappings are saved after the base dependencies, and only if they were loaded,
    ''' because an unloaded collection has no changes.
    ''' </summary>
    Protected Overrides Function SaveDependencies(sqlConn As SqlClient.SqlConnection, Optional sqlTrans As SqlClient.SqlTransaction = Nothing) As Integer
        Dim recordsAffected = MyBase.SaveDependencies(sqlConn, sqlTrans)

        If m_WordBookmarks IsNot Nothing Then
            recordsAffected += Save(WordBookmarks, sqlConn, sqlTrans)
        End If

        Return recordsAffected
    End Function

    ''' <summary>
    ''' Every stored mapping must be known before it can be removed, so the collection is loaded
    ''' here even if it was never read. RemoveAll followed by Save deletes them before the base
    ''' deletion runs.
    ''' </summary>
    Protected Overrides Function SaveDeleted(sqlConn As SqlClient.SqlConnection, Optional sqlTrans As SqlClient.SqlTransaction = Nothing) As Integer
        Dim recordsAffected As Integer = 0

        If m_WordBookmarks Is Nothing Then
            EnsureWordBookmarksAreLateLoaded(sqlConn, sqlTrans)
        End If
        WordBookmarks.RemoveAll()
        recordsAffected += Save(WordBookmarks, sqlConn, sqlTrans)

        recordsAffected += MyBase.SaveDeleted(sqlConn, sqlTrans)

        Return recordsAffected
    End Function

    ''' <summary>
    ''' Mappings that were never loaded are not validated.
    ''' </summary>
    Public Overrides Sub Validate()
        MyBase.Validate()

        If m_WordBookmarks IsNot Nothing Then
            m_WordBookmarks.Validate()
        End If
    End Sub

End Class
