Imports System.IO
Imports DocumentFormat.OpenXml.Packaging
Imports Microsoft.Office.Interop
Imports W = DocumentFormat.OpenXml.Wordprocessing

''' <summary>
''' What src's classes put into the Office stand-ins (Excel, Word, Outlook) from the test's input: the
''' permission matrix's cells, a Word bookmark's table, a document template's bookmarks, a mail's
''' recipients, subject and body, and a calendar link's details.
''' </summary>
Public Class OfficeTests

    ''' <summary>
    ''' Builds only a path and does not create the file. The GUID in "N" format is 32 hex digits
    ''' with no hyphens, so each call names a distinct file in the temp folder. The tests never
    ''' delete these files.
    ''' </summary>
    Private Shared Function TempFile(extension As String) As String
        Return Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString("N") & extension)
    End Function

    ''' <summary>A .docx with one paragraph per bookmark name, each bookmark enclosing the text "x".</summary>
    Private Shared Function NewDocx(ParamArray bookmarks As String()) As String
        Dim file = TempFile(".docx")
        ' Disposing the package at End Using writes and closes the file, so Word, Outlook or a
        ' later Open XML read can open it afterwards.
        Using doc = WordprocessingDocument.Create(file, DocumentFormat.OpenXml.WordprocessingDocumentType.Document)
            ' The index overload of Select gives the i-th name the id i on both its BookmarkStart
            ' and its BookmarkEnd, which is how an end is paired with its start. For example,
            ' NewDocx("A", "B") gives ids "0" and "1".
            doc.AddMainDocumentPart().Document = New W.Document(New W.Body(bookmarks.Select(
                Function(name, i) New W.Paragraph(New W.BookmarkStart With {.Name = name, .Id = i.ToString()},
                                                  New W.Run(New W.Text("x")),
                                                  New W.BookmarkEnd With {.Id = i.ToString()}))))
        End Using
        ' The caller gets the path of the closed file.
        Return file
    End Function

    <Fact>
    Public Sub PermissionMatrixExportMarksEachGroupsLeafPermissionsInExcel()
        ' Leaves are the permissions with no children, and they are the only ones that get a row.
        ' The list keeps the order GetPermissions returns, and the assertions below treat that as
        ' the sheet's row order.
        Dim leaves = CsPermission.GetPermissions().Where(Function(p) Not p.ChildrenPermissions.Any()).ToList()
        Dim office As New GlobalPermissionGroup With {.Name = "Office staff"}
        ' Only the first leaf is granted. In the group's column, that leaf's row gets the mark and
        ' every other leaf row gets "X".
        office.InheritPermission(leaves(0))
        ' Counted before the export, so the assertion below can show that exactly one new Excel
        ' instance was started and left running.
        Dim before = Excel.Application.Running.Count

        OscPermissionGroup.PermissionReport.GenerateAndExport({office})

        ' Excel is left open for the user, with the one report sheet.
        Dim book = Excel.Application.Running.Last().Workbooks.Cast(Of Excel.Workbook)().Single()
        Assert.Equal(before + 1, Excel.Application.Running.Count)
        Assert.Single(book.Sheets.Cast(Of Object)())
        ' Excel collections are 1-based, so Sheets(1) is the first and only sheet.
        Dim sheet = book.Sheets(1)
        Assert.Equal("Permission Matrix", sheet.Name)
        ' Row 1 holds the group's name; each leaf permission then has a row, in tree order.
        Dim column = Enumerable.Range(1, 60).First(Function(c) Equals(sheet.Range("A1").Item(1, c).Value, "Office staff"))
        ' Relative to A2, Item(1, column) is row 2, the first leaf's row, which holds the mark
        ' because the group was granted that leaf.
        Assert.Equal(ChrW(&H2714), sheet.Range("A2").Item(1, column).Value)
        ' Row 3 is the second leaf, which the group was not granted.
        Assert.Equal("X", sheet.Range("A3").Item(1, column).Value)
        ' Row 1 is the header, so the last leaf sits in row leaves.Count + 1. With 30 leaves, that
        ' is row 31.
        Assert.Equal("X", sheet.Range("A1").Item(leaves.Count + 1, column).Value)
        ' The granted leaf's description must appear in row 2 in one of the columns to the left of
        ' the group's column.
        Assert.Contains(leaves(0).Description, Enumerable.Range(1, column - 1).Select(Function(c) CStr(sheet.Range("A2").Item(1, c).Value)).ToList())
        ' FormatConditions is 1-based, so index 2 existing means the rows carry at least two
        ' conditional formats.
        Assert.NotNull(sheet.Rows.FormatConditions(2))
    End Sub

    <Fact>
    Public Sub PermissionMatrixExportsWholeWithAnUnnamedReportCategory()
        ' ToList enumerates the result, so whatever the call produces for a category with no name
        ' is done before the export runs.
        OscReportCategoryPermission.Load(40, {New ReportCategory}).ToList()
        Dim leafCount = CsPermission.GetPermissions().Count(Function(p) Not p.ChildrenPermissions.Any())
        ' These three groups hold no permissions at all, so every leaf cell in their columns is
        ' expected to be "X".
        Dim groups = {"Office", "Site", "Accounts"}.Select(Function(n) New GlobalPermissionGroup With {.Name = n}).ToList()

        OscPermissionGroup.PermissionReport.GenerateAndExport(groups)

        ' The unnamed category's cell merges into its heading's merged cell, and every group's column is filled to the last leaf.
        Dim sheet = Excel.Application.Running.Last().Workbooks.Cast(Of Excel.Workbook)().Single().Sheets(1)
        ' "Accounts" is the last of the three groups, so its column is the rightmost one that has
        ' to be filled.
        Dim column = Enumerable.Range(1, 60).First(Function(c) Equals(sheet.Range("A1").Item(1, c).Value, "Accounts"))
        ' An "X" in the last leaf row of the last group shows that the export finished the whole
        ' sheet rather than stopping at the unnamed category.
        Assert.Equal("X", sheet.Range("A1").Item(leafCount + 1, column).Value)
    End Sub

    <Fact>
    Public Sub WordInteropTableBuilderPutsHeaderAndOneRowPerItemAtTheBookmark()
        ' Starts a Word instance of its own, which is quit below once the result is saved.
        Dim word As New Word.Application
        ' Documents.Add treats the path as a template, so the builder works on a new, unsaved
        ' document and the temp .docx stays as built.
        Dim document = word.Documents.Add(NewDocx("Orders"))
        ' Each column pairs its header text with a function that turns one item into that column's
        ' cell text.
        Dim columns As New List(Of (String, Func(Of KeyValuePair(Of String, Integer), String))) From {
            ("Item", Function(o) o.Key),
            ("Qty", Function(o) o.Value.ToString())}

        ' In VB, Call is needed to invoke a method directly on a New expression. The bookmark is
        ' looked up by name, and Single fails if the document does not hold exactly one.
        Call New WordInteropTableBuilder(Of KeyValuePair(Of String, Integer))().GenerateWordDocumentTable(
            document.Bookmarks.Cast(Of Word.Bookmark)().Single(Function(b) b.Name = "Orders"), {New KeyValuePair(Of String, Integer)("Tiles", 40), New KeyValuePair(Of String, Integer)("Grout", 2)}, columns)

        ' The document is saved under a new path before Quit, so the result survives Word closing
        ' and can be read back through Open XML.
        Dim saved = TempFile(".docx")
        document.SaveAs(saved)
        word.Quit()
        Using doc = WordprocessingDocument.Open(saved, False)
            ' Single over all descendants means exactly one table anywhere in the body.
            Dim table = doc.MainDocumentPart.Document.Body.Descendants(Of W.Table)().Single()
            ' The table takes the place of the bookmark's text.
            Assert.Equal("", doc.MainDocumentPart.Document.Body.Elements(Of W.Paragraph)().Single().InnerText)
            ' Each row becomes an array of its cells' texts, so a row can be compared in one
            ' assertion.
            Dim rows = table.Elements(Of W.TableRow)().Select(Function(r) r.Elements(Of W.TableCell)().Select(Function(c) c.InnerText).ToArray()).ToList()
            ' The header row comes first, and the item rows follow in the order the items were
            ' passed.
            Assert.Equal({"Item", "Qty"}, rows(0))
            Assert.Equal({"Tiles", "40"}, rows(1))
            Assert.Equal({"Grout", "2"}, rows(2))
            ' Three rows: one header plus one per item.
            Assert.Equal(3, rows.Count)
            ' Only the header row is shaded.
            Assert.Equal(2, table.Descendants(Of W.Shading)().Count())
        End Using
    End Sub

    <Fact>
    Public Sub WordTemplateReadsItsBookmarksThroughWordLeavingOutSystemOnes()
        ' The middle bookmark is named like the report table the code places itself, and it is
        ' expected to be left out of the list.
        Dim file = NewDocx("ClientName", "OSC_ReportTable", "JobAddress")
        ' Connectivity is shared, static state. Its working directory is switched so the
        ' template's bare file name resolves to the temp folder.
        Dim connectivity = OnSiteBusinessEntityBase.Connectivity
        Dim workingDirectory = connectivity.OnlineFilesWorkingDirectory
        connectivity.OnlineFilesWorkingDirectory = Path.GetDirectoryName(file)
        Try
            Dim template As New WordDocumentTemplate With {.TemplatePath = Path.GetFileName(file)}
            ' The two other bookmarks come back in document order.
            Assert.Equal({"ClientName", "JobAddress"}, template.GetWordBookmarks())
        Finally
            ' Restored in Finally, so a failed assertion does not leave other tests resolving
            ' files in the temp folder.
            connectivity.OnlineFilesWorkingDirectory = workingDirectory
        End Try
    End Sub

    <Fact>
    Public Sub OutlookMailHelperPutsRecipientsSubjectAndFinishedBodyIntoTheMail()
        Dim ol As New Outlook.Application
        Dim mail = DirectCast(ol.CreateItem(Outlook.OlItemType.olMailItem), Outlook.MailItem)
        ' Using disposes the helper before the mail is checked, so the assertions below show the
        ' values stay on the mail item itself.
        Using helper = OutlookObjectWrapper.GetNewOutlookDocumentTemplateGenerationHelper(mail)
            ' Recipients are separated by semicolons. An entry may give a display name with the
            ' address in angle brackets, and only the address is expected to reach the mail.
            helper.ToRecipients = "ann@example.com;Bob Builder <bob@example.com>"
            helper.CcRecipients = "office@example.com"
            helper.Subject = "Job 42 booked"
            ' Bracketed tokens in this text are placeholders, each replaced by the value
            ' registered for it below.
            helper.SpecialFormattingText = "<p>Dear [Client], see [Link]</p>"
            helper.AddSpecialItemFormat("[Client]", "Acme")
            ' The value is inserted as raw HTML, not escaped, so the link reaches the body as a
            ' working anchor.
            helper.AddSpecialItemFormat("[Link]", "<a href=""http://x/42"">job 42</a>")
            helper.FinalizeDocument(New OutlookDocumentTemplateGenerationOptions())
            ' For a mail, InsertIdentifier hands back the identifier it was given, and
            ' GetIdentifier then reads the same value back.
            Assert.Equal("ID-42", helper.InsertIdentifier("ID-42"))
            Assert.Equal("ID-42", helper.GetIdentifier())
        End Using

        Assert.Equal("Job 42 booked", mail.Subject)
        ' Both placeholders were replaced, and the rest of the HTML was left as written.
        Assert.Equal("<p>Dear Acme, see <a href=""http://x/42"">job 42</a></p>", mail.HTMLBody)
        ' Only To recipients are kept, in the order they were given, as bare addresses.
        Assert.Equal({"ann@example.com", "bob@example.com"}, mail.Recipients.Cast(Of Outlook.Recipient)().Where(Function(r) r.Type = Outlook.OlMailRecipientType.olTo).Select(Function(r) r.Address))
        Assert.Equal("office@example.com", mail.Recipients.Cast(Of Outlook.Recipient)().Single(Function(r) r.Type = Outlook.OlMailRecipientType.olCC).Address)
    End Sub

    <Fact>
    Public Sub AppointmentItemReferenceCopiesTheCalendarItemAndFindsItAgain()
        Dim ol As New Outlook.Application
        Dim appointment = DirectCast(ol.CreateItem(Outlook.OlItemType.olAppointmentItem), Outlook.AppointmentItem)
        ' The GUID suffix makes the subject unique, so an item left in the calendar by an earlier
        ' run cannot match.
        appointment.Subject = "Tiling, 1 Main St " & Guid.NewGuid().ToString("N")
        appointment.Location = "1 Main St"
        appointment.Start = New Date(2026, 3, 3, 9, 0, 0)
        appointment.End = New Date(2026, 3, 3, 17, 0, 0)
        appointment.RequiredAttendees = "ann@example.com; bob@example.com"
        ' Recipients is 1-based, so this marks the second attendee as accepted. One acceptance is
        ' expected to make the reference's booked status Accepted.
        appointment.Recipients(2).MeetingResponseStatus = Outlook.OlResponseStatus.olResponseAccepted

        Dim reference = AppointmentItemReference.CreateNewAppointmentItemReference(appointment)

        ' The global appointment ID and the other details are copied onto the reference.
        Assert.Equal(appointment.GlobalAppointmentID, reference.GlobalAppointmentID)
        Assert.Equal(appointment.Subject, reference.Subject)
        Assert.Equal("1 Main St", reference.Location)
        ' The reference keeps the start in UTC, matching StartUTC rather than the local Start.
        Assert.Equal(appointment.StartUTC, reference.StartDateUtc)
        ' OrderBy makes the check independent of the order in which the reference lists its
        ' recipients.
        Assert.Equal({"ann@example.com", "bob@example.com"}, reference.AppointmentItemReferenceRecipients.Select(Function(r) r.Email).OrderBy(Function(e) e))
        Assert.Equal(AppointmentItemReference.AppointmentItemBookedStatusEnum.Accepted, reference.AppointmentItemBookedStatus)
        ' The identifier was stamped on the item, which was saved to the calendar.
        Dim calendar = ol.Session.GetDefaultFolder(Outlook.OlDefaultFolders.olFolderCalendar).Items
        ' Assert.Same checks object identity, so the lookup must return the very item created
        ' above, which shows it was saved to the calendar.
        Assert.Same(appointment, reference.GetLinkedAppointmentItem(calendar))
    End Sub

    <Fact>
    Public Sub UnstampedCalendarItemIsFoundBySubjectAndItsGlobalId()
        Dim ol As New Outlook.Application
        Dim subject = "Unstamped " & Guid.NewGuid().ToString("N")
        ' Two items with the same subject, so the subject alone cannot tell them apart.
        Dim calendarItems = Enumerable.Range(1, 2).Select(Function(i) DirectCast(ol.CreateItem(Outlook.OlItemType.olAppointmentItem), Outlook.AppointmentItem)).ToList()
        For Each item In calendarItems
            item.Subject = subject
            ' Save stores each new appointment, so both can be found in the calendar below.
            item.Save()
        Next
        Dim calendar = ol.Session.GetDefaultFolder(Outlook.OlDefaultFolders.olFolderCalendar).Items
        ' The reference carries the second item's global ID but no stamped identifier, so the
        ' lookup has to fall back on subject and global ID.
        Dim reference As New AppointmentItemReference With {.GlobalAppointmentID = calendarItems(1).GlobalAppointmentID, .Subject = subject}

        ' The second item is picked even though both items share the subject.
        Assert.Same(calendarItems(1), reference.GetLinkedAppointmentItem(calendar))
        reference.GlobalAppointmentID = "not in the calendar"
        ' With an unknown global ID, a subject that matches two items is not enough, and no item
        ' is returned.
        Assert.Null(reference.GetLinkedAppointmentItem(calendar))
    End Sub

    ''' <summary>A Word template whose references come from the test's delegates instead of its stored bookmarks.</summary>
    Friend Class TestWordTemplate
        Inherits WordDocumentTemplate
        ''' <summary>
        ''' Gives the tests access to the protected GenerateDocumentFile, which writes the filled
        ''' document to the given path.
        ''' </summary>
        Public Sub Generate(options As DocumentTemplateGenerationOptions, documentFullPath As String)
            GenerateDocumentFile(options, documentFullPath)
        End Sub
        ''' <summary>
        ''' Returning Nothing for every name means no stored reference is found, which is why the
        ''' test's delegates supply the values.
        ''' </summary>
        Protected Overrides Function TryGetDocumentTemplateReference(reference As String, options As DocumentTemplateGenerationOptions) As DocumentTemplateReference
            Return Nothing
        End Function
    End Class

    <Fact>
    Public Sub WordTemplateThroughWordFillsTextLinkAndFormFieldBookmarks()
        ' This document is built by hand rather than with NewDocx because its third bookmark must
        ' enclose a text form field. The field has begin, separate and end markers, and its old
        ' result "old" sits between separate and end.
        Dim file = TempFile(".docx")
        Using doc = WordprocessingDocument.Create(file, DocumentFormat.OpenXml.WordprocessingDocumentType.Document)
            doc.AddMainDocumentPart().Document = New W.Document(New W.Body(
                New W.Paragraph(New W.BookmarkStart With {.Name = "Client", .Id = "1"}, New W.Run(New W.Text("x")), New W.BookmarkEnd With {.Id = "1"}),
                New W.Paragraph(New W.BookmarkStart With {.Name = "Site", .Id = "2"}, New W.Run(New W.Text("x")), New W.BookmarkEnd With {.Id = "2"}),
                New W.Paragraph(New W.BookmarkStart With {.Name = "Notes", .Id = "3"},
                                New W.Run(New W.FieldChar(New W.FormFieldData(New W.FormFieldName With {.Val = "Notes"})) With {.FieldCharType = W.FieldCharValues.Begin}),
                                New W.Run(New W.FieldCode(" FORMTEXT ")),
                                New W.Run(New W.FieldChar With {.FieldCharType = W.FieldCharValues.Separate}),
                                New W.Run(New W.Text("old")),
                                New W.Run(New W.FieldChar With {.FieldCharType = W.FieldCharValues.End}),
                                New W.BookmarkEnd With {.Id = "3"})))
        End Using
        ' One value per bookmark name. The lambda below indexes the dictionary directly.
        Dim values As New Dictionary(Of String, String) From {{"Client", "Acme"}, {"Site", "1 Main St"}, {"Notes", "Call first"}}
        Dim connectivity = OnSiteBusinessEntityBase.Connectivity
        Dim workingDirectory = connectivity.OnlineFilesWorkingDirectory
        connectivity.OnlineFilesWorkingDirectory = Path.GetDirectoryName(file)
        ' The output goes to its own path, so the template file is never overwritten.
        Dim generated = TempFile(".docx")
        Try
            Dim template As New TestWordTemplate With {.TemplatePath = Path.GetFileName(file)}
            template.TryGetReferenceValueFunction = Function(reference) values(reference)
            ' Only "Site" gets a link. The other names get Nothing and stay plain text.
            template.TryGetReferenceHyperlinkFunction = Function(reference) If(reference = "Site", "https://maps.example/1", Nothing)
            template.Generate(New WordDocumentTemplateGenerationOptions(), generated)
        Finally
            connectivity.OnlineFilesWorkingDirectory = workingDirectory
        End Try

        Using doc = WordprocessingDocument.Open(generated, False)
            Dim paragraphs = doc.MainDocumentPart.Document.Body.Elements(Of W.Paragraph)().ToList()
            ' The texts are joined because the new value may be split across several runs.
            Assert.Equal("Acme", String.Concat(paragraphs(0).Descendants(Of W.Text)().Select(Function(t) t.Text)))
            ' A bookmark with a link gets a hyperlink showing the value.
            Dim link = paragraphs(1).Descendants(Of W.Hyperlink)().Single()
            Assert.Equal("1 Main St", link.InnerText)
            ' The hyperlink's Id is a relationship id. It is resolved in the main part's
            ' relationships, where the link's target is stored.
            Assert.Equal("https://maps.example/1", doc.MainDocumentPart.HyperlinkRelationships.Single(Function(r) r.Id = link.Id.Value).Uri.ToString())
            ' A form field keeps its field and takes the value as its result.
            Assert.Equal("Call first", String.Concat(paragraphs(2).Descendants(Of W.Text)().Select(Function(t) t.Text)))
            ' Three field characters (begin, separate and end) remain, so the field itself
            ' survived the fill.
            Assert.Equal(3, paragraphs(2).Descendants(Of W.FieldChar)().Count())
        End Using
    End Sub

    <Fact>
    Public Sub AHandlerCancellingTheSendKeepsTheMailOutOfSentItems()
        Dim ol As New Outlook.Application
        Dim mail = DirectCast(ol.CreateItem(Outlook.OlItemType.olMailItem), Outlook.MailItem)
        ' A unique subject keeps the sent-items checks free of mail from other runs.
        mail.Subject = "Held back " & Guid.NewGuid().ToString("N")
        mail.To = "ann@example.com"
        Dim sentItems = ol.Session.GetDefaultFolder(Outlook.OlDefaultFolders.olFolderSentMail).Items
        ' The lambda captures this local, so each Send reads its current value. Setting it to
        ' False later lets the second send go through.
        Dim cancel = True
        Using helper = OutlookObjectWrapper.GetNewOutlookDocumentTemplateGenerationHelper(mail)
            AddHandler helper.OutlookDocumentSend, Sub(sender, e) e.Cancel = cancel
            helper.Send()
            ' A cancelled send leaves the mail unsent and out of Sent Items.
            Assert.False(mail.Sent)
            Assert.DoesNotContain(mail, sentItems.Cast(Of Object)())

            cancel = False
            ' The same helper and the same mail are sent again, this time without cancelling.
            helper.Send()
            Assert.True(mail.Sent)
            Assert.Contains(mail, sentItems.Cast(Of Object)())
        End Using
    End Sub

    ''' <summary>An Excel template whose references come from the test's delegate.</summary>
    Friend Class TestExcelTemplate
        Inherits ExcelDocumentTemplate
        Public Sub Generate(options As DocumentTemplateGenerationOptions, documentFullPath As String)
            GenerateDocumentFile(options, documentFullPath)
        End Sub
    End Class

    <Fact>
    Public Sub ExcelTemplateThroughExcelFillsItsCellsInACopyOfTheTemplate()
        Dim file = TempFile(".xlsx")
        ' EPPlus creates a new package when the file does not yet exist. Save writes the two
        ' sheets and the label in A1.
        Using package As New OfficeOpenXml.ExcelPackage(New FileInfo(file))
            package.Workbook.Worksheets.Add("Job").Cells("A1").Value = "Client:"
            package.Workbook.Worksheets.Add("Notes")
            package.Save()
        End Using
        Dim folder = Path.GetDirectoryName(file)
        Dim connectivity = OnSiteBusinessEntityBase.Connectivity
        Dim workingDirectory = connectivity.OnlineFilesWorkingDirectory
        connectivity.OnlineFilesWorkingDirectory = folder
        ' A fresh base name for the output, so its .xlsx can be found next to the template.
        Dim name = Guid.NewGuid().ToString("N")
        Try
            Dim template As New TestExcelTemplate With {.TemplatePath = Path.GetFileName(file)}
            ' The sheet definition names the worksheet "Job", and its single cell definition asks
            ' for a value for reference "B1".
            Dim sheet As New DocumentTemplateExcelSheet(template) With {.ExcelSheetName = "Job"}
            sheet.ExcelCells.Add(New DocumentTemplateExcelCell With {.DocumentTemplateExcelSheet = sheet, .Reference = "B1"})
            template.ExcelSheets.Add(sheet)
            ' The delegate answers only "B1". Any other reference gets Nothing.
            template.TryGetReferenceValueFunction = Function(reference) If(reference = "B1", "Acme", Nothing)
            ' The generated workbook keeps the template's kind of file, whatever the asked-for extension.
            template.Generate(New ExcelDocumentTemplateGenerationOptions(), Path.Combine(folder, name & ".pdf"))
        Finally
            connectivity.OnlineFilesWorkingDirectory = workingDirectory
        End Try

        ' Generate was asked for a .pdf, but the workbook is read back under the same base name
        ' with the template's .xlsx extension.
        Using generated As New OfficeOpenXml.ExcelPackage(New FileInfo(Path.Combine(folder, name & ".xlsx")))
            Assert.Equal("Acme", generated.Workbook.Worksheets("Job").Cells("B1").Value)
            ' A1 still holds the template's label, so the output is a filled copy of the template
            ' rather than a new workbook.
            Assert.Equal("Client:", generated.Workbook.Worksheets("Job").Cells("A1").Value)
        End Using
        Using original As New OfficeOpenXml.ExcelPackage(New FileInfo(file))
            ' B1 stays empty in the template, so the filling happened only in the copy.
            Assert.Null(original.Workbook.Worksheets("Job").Cells("B1").Value)
        End Using
    End Sub

    <Fact>
    Public Sub AppointmentHelperPutsAttendeesRtfBodyAndItsIdentifierIntoTheAppointment()
        Dim ol As New Outlook.Application
        Dim appointment = DirectCast(ol.CreateItem(Outlook.OlItemType.olAppointmentItem), Outlook.AppointmentItem)
        Using helper = OutlookObjectWrapper.GetNewOutlookDocumentTemplateGenerationHelper(appointment)
            helper.ToRecipients = "ann@example.com"
            helper.CcRecipients = "bob@example.com"
            ' A display name with the address in angle brackets is allowed here too. Only the
            ' address is expected on the appointment.
            helper.BccRecipients = "Room 1 <room1@example.com>"
            helper.Subject = "Site meeting"
            ' An RTF body for an appointment, with a bracketed placeholder that is filled like the
            ' HTML one in the mail test.
            helper.SpecialFormattingText = "{\rtf1 Meet at [Site]}"
            helper.AddSpecialItemFormat("[Site]", "1 Main St")
            helper.FinalizeDocument(New OutlookDocumentTemplateGenerationOptions())
            ' An appointment is identified by its global ID, whatever identifier is offered.
            Assert.Equal(appointment.GlobalAppointmentID, helper.InsertIdentifier("ignored"))
        End Using

        ' Disposing the helper leaves the subject and the other values on the appointment.
        Assert.Equal("Site meeting", appointment.Subject)
        ' RTFBody is a byte array. The expected text is plain ASCII, so decoding it as ASCII
        ' compares it as a string.
        Assert.Equal("{\rtf1 Meet at 1 Main St}", Text.Encoding.ASCII.GetString(DirectCast(appointment.RTFBody, Byte())))
        ' To, Cc and Bcc become the required, optional and resource attendees.
        Assert.Equal({"1 ann@example.com", "2 bob@example.com", "3 room1@example.com"}, appointment.Recipients.Cast(Of Outlook.Recipient)().Select(Function(r) r.Type & " " & r.Address))
        ' The global ID is also stored in a user property, under the name the reference class uses
        ' as its stamp.
        Assert.Equal(appointment.GlobalAppointmentID, appointment.UserProperties.Find(AppointmentItemReference.GLOBAL_USER_APPOINTMENT_USER_PROPERTY_NAME).Value)
    End Sub

    ''' <summary>Waits for the quick-send queue to send or fail each email.</summary>
    Private Shared Sub WaitUntilProcessed(ParamArray emails As Email())
        ' Capped at 30 seconds, so a stuck queue ends the wait and the state assertions then fail
        ' instead of the test hanging.
        Dim deadline = Date.Now.AddSeconds(30)
        ' The comparison relies on the enum's order: any state at or after Sent counts as finished
        ' for that email.
        Do Until emails.All(Function(e) e.EmailState >= Email.EmailStateEnum.Sent) OrElse Date.Now > deadline
            ' The state is polled every 100 milliseconds.
            Threading.Thread.Sleep(100)
        Loop
    End Sub

    ''' <summary>An Outlook template whose file is generated directly: GenerateDocument first reads the document types from SQL Server.</summary>
    Private Class TestOutlookTemplate
        Inherits OutlookDocumentTemplate
        ''' <summary>
        ''' Gives the test access to the protected GenerateDocumentFile, so the template's file can
        ''' be written without GenerateDocument's database read.
        ''' </summary>
        Public Sub Generate(options As DocumentTemplateGenerationOptions, documentFullPath As String)
            GenerateDocumentFile(options, documentFullPath)
        End Sub
    End Class

    <Fact>
    Public Sub QuickSentTemplateEmailGoesOutFilledFromTheJobWithItsMeetingInTheCalendar()
        Dim ol As New Outlook.Application
        ' The tag makes the subject and one recipient address unique. The sent mail and the
        ' calendar item are found by them below.
        Dim tag = Guid.NewGuid().ToString("N")
        Dim file = TempFile(".oft")
        Dim templateMail = DirectCast(ol.CreateItem(Outlook.OlItemType.olMailItem), Outlook.MailItem)
        templateMail.Subject = "Job [Contract] booked " & tag
        ' The named anchor serves as the body's bookmark "Site". Its text "address" is expected to
        ' be replaced by the job's address.
        templateMail.HTMLBody = "<p>Site: <a name=""Site"">address</a></p>"
        ' Saved as an Outlook template (.oft), which is the kind of file the Outlook template
        ' reads.
        templateMail.SaveAs(file, Outlook.OlSaveAsType.olTemplate)
        Dim job As New Job With {.ContractNo = "C-42"}
        job.Address.Address1 = "1 Main St"
        ' QuickSendEmail is set on the options that both emails share.
        Dim options As New OutlookDocumentTemplateGenerationOptions With {.Job = job, .QuickSendEmail = True}
        Dim connectivity = OnSiteBusinessEntityBase.Connectivity
        Dim workingDirectory = connectivity.OnlineFilesWorkingDirectory
        connectivity.OnlineFilesWorkingDirectory = Path.GetDirectoryName(file)
        ' As GenerateDocument does: the template's file, then the email from it and the linked meeting, queued for quick send.
        Dim mail As New Email With {.OutlookItemType = Outlook.OlItemType.olMailItem, .GenerationOptions = options}
        ' The meeting has no template file. It is marked as made from a blank template, and it
        ' shares the mail's options and job.
        Dim meeting As New Email With {.OutlookItemType = Outlook.OlItemType.olAppointmentItem, .GenerationOptions = options, .CreatedUsingBlankTemplate = True}
        Try
            Dim template As New TestOutlookTemplate With {.TemplatePath = Path.GetFileName(file)}
            ' "Contract" gets the contract number, and every other reference, here only "Site",
            ' gets the address line.
            template.TryGetReferenceValueFunction = Function(reference) If(reference = "Contract", job.ContractNo, job.Address.Address1)
            ' This sets SourceFullPath, which the next line uses as the output path, so the order
            ' matters.
            mail.GenerateFullSourcePath()
            template.Generate(options, mail.SourceFullPath)
        Finally
            connectivity.OnlineFilesWorkingDirectory = workingDirectory
        End Try
        For Each email In {mail, meeting}
            ' Both items get the same tagged recipient. That is how the calendar item is matched
            ' to the sent mail below.
            email.ToRecipients.Add("ann." & tag & "@example.com")
            email.CCRecipients.Add("bob@example.com")
            ' Queuing returns at once, and the emails are sent in the background. That is why the
            ' test waits afterwards.
            email.QueueForQuickSend()
        Next
        WaitUntilProcessed(mail, meeting)

        Assert.Equal({Email.EmailStateEnum.Sent, Email.EmailStateEnum.Sent}, {mail.EmailState, meeting.EmailState})
        ' The subject expected after filling identifies the sent mail, and Single fails if none or
        ' several match.
        Dim sent = ol.Session.GetDefaultFolder(Outlook.OlDefaultFolders.olFolderSentMail).Items.OfType(Of Outlook.MailItem)().Single(Function(m) m.Subject = "Job C-42 booked " & tag)
        ' The plain-text body shows the anchor's text was replaced by the address.
        Assert.Equal("Site: 1 Main St", sent.Body)
        ' Recipients added to the Email object reach the mail's To and CC fields.
        Assert.Equal({"ann." & tag & "@example.com", "bob@example.com"}, {sent.To, sent.CC})
        ' The meeting reaches the calendar, and its reference finds it there again.
        Dim appointment = ol.Session.GetDefaultFolder(Outlook.OlDefaultFolders.olFolderCalendar).Items.OfType(Of Outlook.AppointmentItem)().Single(Function(a) a.RequiredAttendees = sent.To)
        ' The meeting's CC recipient became its optional attendee.
        Assert.Equal("bob@example.com", appointment.OptionalAttendees)
        ' The overload without an items collection is expected to find the item itself, returning
        ' the same object.
        Assert.Same(appointment, AppointmentItemReference.CreateNewAppointmentItemReference(appointment).GetLinkedAppointmentItem())
    End Sub

    <Fact>
    Public Sub OutlookTemplateReadsItsTypeAndBookmarksThroughOutlook()
        Dim appointment = DirectCast(New Outlook.Application().CreateItem(Outlook.OlItemType.olAppointmentItem), Outlook.AppointmentItem)
        appointment.Subject = "Visit [Contract]"
        ' RTF bookmark start and end control words enclose "x", which makes "Site" a body
        ' bookmark.
        appointment.RTFBody = Text.Encoding.ASCII.GetBytes("{\rtf1 At {\*\bkmkstart Site}x{\*\bkmkend Site}}")
        Dim file = TempFile(".oft")
        ' Saving as .oft lets the template below read the item type and its bookmarks from the
        ' file.
        appointment.SaveAs(file, Outlook.OlSaveAsType.olTemplate)
        Dim connectivity = OnSiteBusinessEntityBase.Connectivity
        Dim workingDirectory = connectivity.OnlineFilesWorkingDirectory
        connectivity.OnlineFilesWorkingDirectory = Path.GetDirectoryName(file)
        Try
            Dim template As New OutlookDocumentTemplate With {.TemplatePath = Path.GetFileName(file)}
            ' The item type comes from the saved file, which holds an appointment.
            Assert.Equal(DocumentTemplate.SupportedOutlookItemTypesEnum.AppointmentItem, template.OutlookTemplateType)
            ' The bracketed word in the subject is reported without its brackets.
            Assert.Equal({"Contract"}, template.GetOutlookSubjectBookmarks())
            Assert.Equal({"Site"}, template.GetOutlookBodyBookmarks())
        Finally
            connectivity.OnlineFilesWorkingDirectory = workingDirectory
        End Try
    End Sub

    <Fact>
    Public Sub LinkedMessageFileTakesTheMailsReceivedTimeThroughOutlook()
        Dim mail = DirectCast(New Outlook.Application().CreateItem(Outlook.OlItemType.olMailItem), Outlook.MailItem)
        mail.To = "ann@example.com"
        ' The mail is sent first so it has a received time to copy.
        mail.Send()
        Dim file = TempFile(".msg")
        mail.SaveAs(file)

        ' The file name goes into Path and the full location into SourceFullPath.
        Dim document As New Document With {.Path = Path.GetFileName(file), .SourceFullPath = file}
        ' True means a creation time could be found for the .msg file.
        Assert.True(document.CalculateFileApplicableCreationTime())
        ' That time is the mail's received time, not the file system's creation time.
        Assert.Equal(mail.ReceivedTime, document.FileApplicableCreationTime.Value)
    End Sub

    <Fact>
    Public Sub QuickSentBlankEmailGoesOutOnlyWithARecipient()
        ' Two blank quick-send mails that differ only in recipients: the first gets one, the
        ' second none.
        Dim emails = Enumerable.Range(0, 2).Select(Function(i) New Email With {.OutlookItemType = Outlook.OlItemType.olMailItem, .CreatedUsingBlankTemplate = True, .GenerationOptions = New OutlookDocumentTemplateGenerationOptions()}).ToArray()
        emails(0).ToRecipients.Add("ann." & Guid.NewGuid().ToString("N") & "@example.com")
        For Each email In emails
            email.QueueForQuickSend()
        Next
        ' Both are waited for, so the failure of the second is recorded before the assertions run.
        WaitUntilProcessed(emails)

        Assert.Equal(Email.EmailStateEnum.Sent, emails(0).EmailState)
        Dim sentItems = New Outlook.Application().Session.GetDefaultFolder(Outlook.OlDefaultFolders.olFolderSentMail).Items
        ' Exactly one sent mail carries the first email's unique recipient.
        Assert.Single(sentItems.OfType(Of Outlook.MailItem)(), Function(m) m.To = emails(0).ToRecipients.Single())
        ' Outlook refuses to send a mail to no one.
        Assert.Equal(Email.EmailStateEnum.Failed, emails(1).EmailState)
    End Sub

    <Fact>
    Public Sub WordTemplateThroughOpenXmlLinksAHeaderBookmarkFromItsHeader()
        ' A fresh folder, so the fixed names Letter.dotx and Letter.docx cannot clash with another
        ' run.
        Dim folder = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(folder)
        Dim templateFile = Path.Combine(folder, "Letter.dotx")
        ' Created as a template package (.dotx). The generated output is written as a .docx.
        Using doc = WordprocessingDocument.Create(templateFile, DocumentFormat.OpenXml.WordprocessingDocumentType.Template)
            Dim mainPart = doc.AddMainDocumentPart()
            Dim headerPart = mainPart.AddNewPart(Of HeaderPart)()
            ' The bookmark exists only in the header, so filling it needs the header part and not
            ' just the body.
            headerPart.Header = New W.Header(New W.Paragraph(New W.BookmarkStart With {.Name = "Site", .Id = "1"}, New W.Run(New W.Text("x")), New W.BookmarkEnd With {.Id = "1"}))
            ' The section properties link the header through its relationship id. Without this
            ' reference, the header part would not be used by the document.
            mainPart.Document = New W.Document(New W.Body(New W.Paragraph(New W.Run(New W.Text("Body"))),
                                                          New W.SectionProperties(New W.HeaderReference With {.Type = W.HeaderFooterValues.Default, .Id = mainPart.GetIdOfPart(headerPart)})))
        End Using
        Dim connectivity = OnSiteBusinessEntityBase.Connectivity
        Dim workingDirectory = connectivity.OnlineFilesWorkingDirectory
        connectivity.OnlineFilesWorkingDirectory = folder
        Dim generated = Path.Combine(folder, "Letter.docx")
        Try
            ' The bare file name resolves against the working directory set above.
            Dim template As New TestWordTemplate With {.TemplatePath = "Letter.dotx"}
            template.TryGetReferenceValueFunction = Function(reference) If(reference = "Site", "1 Main St", Nothing)
            template.TryGetReferenceHyperlinkFunction = Function(reference) If(reference = "Site", "https://maps.example/1", Nothing)
            template.Generate(New WordDocumentTemplateGenerationOptions(), generated)
        Finally
            connectivity.OnlineFilesWorkingDirectory = workingDirectory
        End Try

        Using doc = WordprocessingDocument.Open(generated, False)
            ' The output keeps exactly one header part, and the hyperlink is looked for there.
            Dim header = doc.MainDocumentPart.HeaderParts.Single()
            Dim link = header.Header.Descendants(Of W.Hyperlink)().Single()
            Assert.Equal("1 Main St", link.InnerText)
            ' The link's relationship belongs to the header, whose part resolves its id.
            Assert.Equal("https://maps.example/1", header.HyperlinkRelationships.Single(Function(r) r.Id = link.Id.Value).Uri.ToString())
        End Using
    End Sub

    <Fact>
    Public Sub AppointmentTableStartsEachRowFromAFreshRowDefinition()
        Dim appointment = DirectCast(New Outlook.Application().CreateItem(Outlook.OlItemType.olAppointmentItem), Outlook.AppointmentItem)
        Using helper = OutlookObjectWrapper.GetNewOutlookDocumentTemplateGenerationHelper(appointment)
            ' The generator is created by the appointment's helper, so its table comes out in the
            ' appointment's RTF rather than HTML, despite the method's name.
            Dim table = helper.GetNewTableGenerator(Of Job)()
            table.Columns.Add(("Contract No", Function(j) j.ContractNo))
            table.Columns.Add(("Site", Function(j) j.Address.Address1))
            ' Each RTF table row ends with the \row control word. Splitting on it and dropping the
            ' blank pieces left after trimming yields one string per row.
            Dim rows = table.GenerateHtmlTable({New Job With {.ContractNo = "J1"}, New Job With {.ContractNo = "J2"}}).Split({"\row"}, StringSplitOptions.None).Select(Function(r) r.Trim()).Where(Function(r) r <> "").ToList()

            ' The header and a row per job, each defining its two cells anew.
            Assert.Equal(3, rows.Count)
            ' Each row opens with \trowd, which starts a new row definition instead of reusing the
            ' previous row's.
            Assert.All(rows, Sub(r) Assert.StartsWith("\trowd", r))
        End Using
    End Sub

End Class
