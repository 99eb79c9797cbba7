' Resolves template references to plain text or generated HTML while Outlook correspondence is
' built, and chooses which stored system template to load for each kind of correspondence.
' TryGetReferenceValueSecondary inspects the generation options and hands the reference to one
' helper per kind: single defect, stoppage, bulk defect, plain work release or service-provider
' compliance. A table reference in its OSC_ form returns a bracketed [HTML_…] token, and the same
' helper builds the HTML when that token is passed in as the reference. Tables come from the
' EmailTableBuilder of the options' OutlookDocumentHelper, and image cells call AttachInlineImage
' with that helper's AttachmentCollection as rows are rendered.
Imports System.Net.Mime.MediaTypeNames
Imports System.Text
Imports DocumentFormat.OpenXml
Imports System.Windows.Forms
Imports FenvoRix.Foundation.ComWrapper

Partial Public Class OutlookSystemDocumentTemplate
    Inherits OutlookDocumentTemplate

    ''' <summary>
    ''' Checks, in this order, for a defect activity, stoppage options, work-release options, then a
    ''' service provider. The first match wins and its result is returned as is, even Nothing, so
    ''' the base lookup runs only when no branch matches. For example,
    ''' WorkReleaseCorrespondenceOptions whose Activity is a DefectActivity goes to the
    ''' single-defect helper, not the work-release one.
    ''' </summary>
    Protected Overrides Function TryGetReferenceValueSecondary(reference As String, options As DocumentTemplateGenerationOptions) As String
        ' And evaluates both operands, but TypeOf on Nothing yields False, so a missing activity
        ' simply falls through to the later checks.
        If options.Activity IsNot Nothing And TypeOf options.Activity Is DefectActivity Then
            Return TryGetReferenceValueSecondary_DefectWorkRelease(reference, options)

        ElseIf TypeOf options Is StoppageCorrespondenceOptions Then
            Return TryGetReferenceValueSecondary_Stoppage(reference, options)

        ElseIf TypeOf options Is WorkReleaseCorrespondenceOptions Then
            ' BulkDefectWorkRelease splits work-release options between the per-defect tables with
            ' images and the plain activity table.
            If DirectCast(options, WorkReleaseCorrespondenceOptions).BulkDefectWorkRelease Then
                Return TryGetReferenceValueSecondary_BulkDefectWorkRelease(reference, options)
            Else
                Return TryGetReferenceValueSecondary_WorkRelease(reference, options)
            End If

        ElseIf options.ServiceProvider IsNot Nothing Then
            Return TryGetReferenceValueSecondary_ServiceProviderCompliance(reference, options)

        End If

        Return MyBase.TryGetReferenceValueSecondary(reference, options)

    End Function

    Private Function TryGetReferenceValueSecondary_DefectWorkRelease(reference As String, options As DocumentTemplateGenerationOptions) As String

        ' The dispatcher routes here only when Activity is a DefectActivity, so this conversion
        ' holds.
        Dim defect As DefectActivity = options.Activity

        Select Case reference

            Case "OSC_DefectAction"
                Return defect.DefectAction

            Case "OSC_DefectDescription"
                Return defect.DefectDescription

            Case "OSC_DefectDetail"
                Return defect.DefectDetail

            ' Without an attached message the text is Nothing, while the subject below falls back
            ' to an empty string.
            Case "OSC_MessageText"
                Return If(options.MessageToAttachDocumentTo IsNot Nothing,
                          options.MessageToAttachDocumentTo.MessageText,
                          Nothing)

            Case "OSC_MessageSubject"
                Return If(options.MessageToAttachDocumentTo IsNot Nothing,
                          options.MessageToAttachDocumentTo.Subject,
                          String.Empty)

            Case "OSC_DefectLocation"
                Return defect.DefectLocationsCommaDelimited

            ' Returns a token rather than HTML; that token is itself a reference this method
            ' resolves in the next case.
            Case "OSC_DefectMessages"

                Return "[HTML_DefectMessages]"

            Case "[HTML_DefectMessages]"

                ' Implicit conversion: these options must be
                ' OutlookDocumentTemplateGenerationOptions to supply the table generator and
                ' attachment collection used below.
                Dim outlookOptions As OutlookDocumentTemplateGenerationOptions = options

                ' Flattens every message into one (message text, image document) pair per image,
                ' so a message with three images yields three rows repeating its text. The query
                ' is deferred: the filter, including CalculateFileExists, runs once for Any and
                ' again when the table is generated.
                Dim imageFilesAndCommentsInTuple = options.Activity.Messages _
                        .SelectMany(Function(m)
                                        Return m.Documents.
                                               Where(Function(d)
                                                         ' Only documents passing IsDocumentAValidImage are
                                                         ' looked up on disk; FileExists is computed just
                                                         ' before it is read, so an image whose file is
                                                         ' missing is left out.
                                                         If IsDocumentAValidImage(d) Then
                                                             d.CalculateFileExists()
                                                             Return d.FileExists.Value
                                                         Else
                                                             Return False
                                                         End If
                                                     End Function).
                                               Select(Function(d)
                                                          Return New Tuple(Of String, Document)(m.MessageText, d)
                                                      End Function)
                                    End Function)

                If imageFilesAndCommentsInTuple.Any Then
                    ' Rows are the pairs built above, one per image, in message order.
                    Dim imageFilesAndCommentsTableGenerator As EmailTableBuilder(Of Tuple(Of String, Document))
                    Dim imageFilesAndCommentsEmailTable As String

                    imageFilesAndCommentsTableGenerator = outlookOptions.OutlookDocumentHelper _
                        .GetNewTableGenerator(Of Tuple(Of String, Document))

                    imageFilesAndCommentsTableGenerator.Columns.Add(("Message Text", Function(m) m.Item1))

                    ' Each image cell attaches its picture inline while the row is rendered, and
                    ' the Using block disposes the COM wrapper once the cell is done. If the
                    ' attachment comes back Nothing or renders to blank HTML, the cell holds the
                    ' fallback sentence instead.
                    imageFilesAndCommentsTableGenerator.Columns.Add(("Images", Function(m)
                                                                                   Using iamge As ComWrapper(Of Microsoft.Office.Interop.Outlook.Attachment) = Wrap(AttachInlineImage(m.Item2.PreferredFullFilePath, outlookOptions.OutlookDocumentHelper.AttachmentCollection))
                                                                                       If iamge.WrappedObject Is Nothing Then
                                                                                           Return "Please see attachment(s) for image(s)."
                                                                                       Else
                                                                                           Dim wrappedImage As String = imageFilesAndCommentsTableGenerator.WrapImageForDisplay(iamge.WrappedObject)
                                                                                           Return If(String.IsNullOrWhiteSpace(wrappedImage), "Please see attachment(s) for image(s).", wrappedImage)
                                                                                       End If
                                                                                   End Using
                                                                               End Function))

                    ' If evaluates only the chosen branch, so without Outlook 2007 or later no
                    ' table is generated and the whole reference becomes the fallback sentence.
                    imageFilesAndCommentsEmailTable = If(
                        FenvoRix.Foundation.MsOffice.IsOutlook2007OrLaterInstalled,
                        imageFilesAndCommentsTableGenerator.GenerateHtmlTable(imageFilesAndCommentsInTuple, True).ToString(),
                        "Please see attachment(s) for image(s).")

                    Return imageFilesAndCommentsEmailTable

                End If

                ' No message has a valid image that exists on disk, so the reference resolves to
                ' Nothing.
                Return Nothing

        End Select

        ' Unknown references yield Nothing here; for defect activities the base lookup is never
        ' consulted.
        Return Nothing

    End Function

    ''' <summary>
    ''' Serves single or multi-activity work release; message text falls back to the options' Note
    ''' when no message is attached.
    ''' </summary>
    Private Function TryGetReferenceValueSecondary_WorkRelease(reference As String, options As WorkReleaseCorrespondenceOptions) As String

        Select Case reference

            Case "OSC_MessageText"
                Return If(options.MessageToAttachDocumentTo IsNot Nothing,
                          options.MessageToAttachDocumentTo.MessageText,
                          options.Note)

            Case "OSC_MessageSubject"
                Return If(options.MessageToAttachDocumentTo IsNot Nothing,
                          options.MessageToAttachDocumentTo.Subject,
                          String.Empty)

            ' Token form again; the next case builds the activity table when the token is passed
            ' in.
            Case "OSC_ActivityTable"

                Return "[HTML_ActivityTable]"

            Case "[HTML_ActivityTable]"
                Dim activitiesTableInHtml As String

                ' Columns render in the order added: Contract No, Address and Description always,
                ' then each optional column whose flag is set, in the fixed order below. With only
                ' ShowBookedColumn and ShowCompletionColumn set, the table has five columns.
                Dim activitiesTableGenerator As EmailTableBuilder(Of JobActivity) =
                    options.OutlookDocumentHelper.GetNewTableGenerator(Of JobActivity)

                activitiesTableGenerator.Columns.Add(("Contract No", Function(ja) ja.JobContractNo))
                ' A blank address gives an empty cell; otherwise the address text is wrapped as a
                ' link to AddressGoogleMapsUrl.
                activitiesTableGenerator.Columns.Add(("Address", Function(ja) If(
                    String.IsNullOrWhiteSpace(ja.Job.SingleLineAddress),
                        Nothing, activitiesTableGenerator.
                        WrapUrlForDisplay(ja.Job.AddressGoogleMapsUrl, ja.Job.SingleLineAddress) _
                )))
                activitiesTableGenerator.Columns.Add(("Description", Function(ja) ja.Description))

                ' The defect columns apply to every job activity but hold Nothing for rows that
                ' are not DefectActivity.
                If options.ShowDefectAction Then activitiesTableGenerator.Columns.Add(("Defect Action", _
                    Function(ja) If(TypeOf ja Is DefectActivity, DirectCast(ja, DefectActivity).DefectAction, Nothing)))

                If options.ShowDefectDetail Then activitiesTableGenerator.Columns.Add(("Defect Detail", _
                    Function(ja) If(TypeOf ja Is DefectActivity, DirectCast(ja, DefectActivity).DefectDetail, Nothing)))

                If options.ShowDefectLocation Then activitiesTableGenerator.Columns.Add(("Defect Location", _
                    Function(ja) If(TypeOf ja Is DefectActivity, DirectCast(ja, DefectActivity).DefectLocationsCommaDelimited, Nothing)))

                ' BookedStartDate.Value is read only when IsBooked is True, so IsBooked must imply
                ' a booked start date.
                If options.ShowBookedColumn Then activitiesTableGenerator.Columns.Add(("Booked", _
                    Function(ja) If(ja.IsBooked, ja.BookedStartDate.Value.ToShortDateString, Nothing)))

                ' Forecast dates are formatted without a check, so every row shows one.
                If options.ShowForecastedStartColumn Then activitiesTableGenerator.Columns.Add(("Forecasted Start", _
                    Function(ja) ja.ForecastedStartDate.ToShortDateString))

                If options.ShowStartColumn Then activitiesTableGenerator.Columns.Add(("Start", _
                    Function(ja) If(ja.HasStarted, ja.StartDate.Value.ToShortDateString, Nothing)))

                If options.ShowForecastedCompletionColumn Then activitiesTableGenerator.Columns.Add(("Forecasted Completion", _
                    Function(ja) ja.ForecastedCompletionDate.ToShortDateString))

                If options.ShowBookedCompletionColumn Then activitiesTableGenerator.Columns.Add(("Booked Completion", _
                    Function(ja) If(ja.BookedCompletionDate.HasValue, ja.BookedCompletionDate.Value.ToShortDateString, Nothing)))

                If options.ShowCompletionColumn Then activitiesTableGenerator.Columns.Add(("Completion", _
                    Function(ja) If(ja.CompletionDate.HasValue, ja.CompletionDate.Value.ToShortDateString, Nothing)))

                ' Adds both columns together; Contact Info is Nothing when the activity has no
                ' user.
                If options.ShowContactNameAndContactInfoColumn Then

                    activitiesTableGenerator.Columns.Add(("Contact Name", Function(ja) ja.UserFullName))
                    activitiesTableGenerator.Columns.Add(("Contact Info", Function(ja) If(ja.User Is Nothing, Nothing, ja.User.WorkPrimaryCommunicationValue)))

                End If

                ' OfType drops any activity that is not a JobActivity, so such entries never reach
                ' the table.
                activitiesTableInHtml = activitiesTableGenerator.GenerateHtmlTable(options.Activities.OfType(Of JobActivity), True)

                Return activitiesTableInHtml

        End Select

        Return Nothing

    End Function

    ''' <summary>
    ''' Stoppage correspondence has one table reference, listing the affected jobs.
    ''' </summary>
    Private Function TryGetReferenceValueSecondary_Stoppage(reference As String, options As StoppageCorrespondenceOptions) As String

        Select Case reference

            Case "OSC_AffectedJobs"
                Return "[HTML_AffectedJobs]"

            Case "[HTML_AffectedJobs]"
                Dim jobTable As EmailTableBuilder(Of Job) = options.OutlookDocumentHelper.GetNewTableGenerator(Of Job)
                jobTable.Columns.Add(("Contract No", Function(j) j.ContractNo))
                jobTable.Columns.Add(("Site Address", Function(j) jobTable.WrapUrlForDisplay(j.AddressGoogleMapsUrl, j.SingleLineAddress)))
                ' Rows are sorted by ContractNo, so table order does not depend on the order of
                ' options.Jobs.
                Return jobTable.GenerateHtmlTable(options.Jobs.OrderBy(Function(j) j.ContractNo), True)

        End Select

        Return Nothing

    End Function

    ''' <summary>
    ''' Splits the service provider's statutory requirements by state into three tables, plus a
    ''' reference for the configured period text.
    ''' </summary>
    Private Function TryGetReferenceValueSecondary_ServiceProviderCompliance(reference As String, options As DocumentTemplateGenerationOptions) As String

        Select Case reference

            Case "OSC_CompliantStatutoryRequirementTable"
                Return "[HTML_CompliantStatutoryRequirementTable]"

            Case "OSC_ExpiringStatutoryRequirementTable"
                Return "[HTML_ExpiringStatutoryRequirementTable]"

            Case "OSC_UncompliantStatutoryRequirementTable"
                Return "[HTML_UncompliantStatutoryRequirementTable]"

            Case "[HTML_CompliantStatutoryRequirementTable]"
                Dim compliantStatutoryRequirements As IEnumerable(Of ServiceProvider.StatutoryRequirement) = options.ServiceProvider.StatutoryRequirements _
                    .Where(Function(sr) sr.GetRequirementState() = ServiceProvider.StatutoryRequirement.RequirementStateEnum.Compliant)
                ' GetHtmlTableForStatutoryRequirements returns Nothing for an empty set, and the
                ' two-argument If then substitutes the sentence.
                Return If(GetHtmlTableForStatutoryRequirements(compliantStatutoryRequirements, options),
                          "We have no compliant statutory requirement records for you.")

            Case "[HTML_ExpiringStatutoryRequirementTable]"
                Dim expiringStatutoryRequirements As IEnumerable(Of ServiceProvider.StatutoryRequirement) = options.ServiceProvider.StatutoryRequirements _
                    .Where(Function(sr) sr.GetRequirementState() = ServiceProvider.StatutoryRequirement.RequirementStateEnum.LeadUp)
                Return If(GetHtmlTableForStatutoryRequirements(expiringStatutoryRequirements, options),
                          "We have no expiring statutory requirement records for you.")

            Case "[HTML_UncompliantStatutoryRequirementTable]"
                ' Noncompliant covers three states: ComplianceLeeway, Expired and Uncollected. Or
                ' evaluates every operand, so GetRequirementState runs three times per
                ' requirement.
                Dim unCompliantStatutoryRequirements As IEnumerable(Of ServiceProvider.StatutoryRequirement) = options.ServiceProvider.StatutoryRequirements _
                    .Where(Function(sr) sr.GetRequirementState() = ServiceProvider.StatutoryRequirement.RequirementStateEnum.ComplianceLeeway Or _
                                        sr.GetRequirementState() = ServiceProvider.StatutoryRequirement.RequirementStateEnum.Expired Or _
                                        sr.GetRequirementState() = ServiceProvider.StatutoryRequirement.RequirementStateEnum.Uncollected)
                Return If(GetHtmlTableForStatutoryRequirements(unCompliantStatutoryRequirements, options),
                          "We have no noncompliant statutory requirement records for you.")

            Case "OSC_WithinPeriod"
                ' Reads the code at index 1 of the ServiceProviderOptions domain. Integer1 is
                ' printed as the count, and Integer2 is cast to PeriodEnum and printed by member
                ' name, so an Integer1 of 30 gives "(30 " then that member name then ")".
                Dim snCode As Code = DomainCollection.Instance()(DomainEnum.ServiceProviderOptions)(1)
                Return "(" & snCode.Integer1.Value.ToString & " " & CType(snCode.Integer2.Value, ServiceProvider.PeriodEnum).ToString & ")"

        End Select

        Return Nothing

    End Function

    ''' <summary>
    ''' Bulk defect release offers a combined table of all defects and a per-defect section with
    ''' images. Unlike the plain work-release table, there is no Start column and the four defect
    ''' columns are always present.
    ''' </summary>
    Private Function TryGetReferenceValueSecondary_BulkDefectWorkRelease(reference As String, options As WorkReleaseCorrespondenceOptions) As String

        Select Case reference

            ' Message text and subject use the same fallbacks as the plain work-release helper.
            Case "OSC_MessageText"
                Return If(options.MessageToAttachDocumentTo IsNot Nothing,
                          options.MessageToAttachDocumentTo.MessageText,
                          options.Note)

            Case "OSC_MessageSubject"
                Return If(options.MessageToAttachDocumentTo IsNot Nothing,
                          options.MessageToAttachDocumentTo.Subject,
                          String.Empty)

            Case "OSC_DefectActivityTable"

                Return "[HTML_DefectActivityTable]"

            Case "[HTML_DefectActivityTable]"

                Dim activitiesTableInHtml As String

                Dim activitiesTableGenerator As EmailTableBuilder(Of DefectActivity) =
                    options.OutlookDocumentHelper.GetNewTableGenerator(Of DefectActivity)

                activitiesTableGenerator.Columns.Add(("Defect Description", Function(da) da.DefectDescription))
                activitiesTableGenerator.Columns.Add(("Defect Detail", Function(da) da.DefectDetail))
                activitiesTableGenerator.Columns.Add(("Defect Action", Function(da) da.DefectAction))
                activitiesTableGenerator.Columns.Add(("Defect Location", Function(da) da.DefectLocationsCommaDelimited))

                If options.ShowBookedColumn Then activitiesTableGenerator.Columns.Add(("Booked", _
                    Function(da) If(da.IsBooked, da.BookedStartDate.Value.ToShortDateString, Nothing)))

                If options.ShowForecastedStartColumn Then activitiesTableGenerator.Columns.Add(("Forecasted Start", _
                    Function(da) da.ForecastedStartDate.ToShortDateString))

                If options.ShowForecastedCompletionColumn Then activitiesTableGenerator.Columns.Add(("Forecasted Completion", _
                    Function(da) da.ForecastedCompletionDate.ToShortDateString))

                If options.ShowBookedCompletionColumn Then activitiesTableGenerator.Columns.Add(("Booked Completion", _
                    Function(da) If(da.BookedCompletionDate.HasValue, da.BookedCompletionDate.Value.ToShortDateString, Nothing)))

                If options.ShowCompletionColumn Then activitiesTableGenerator.Columns.Add(("Completion", _
                    Function(da) If(da.CompletionDate.HasValue, da.CompletionDate.Value.ToShortDateString, Nothing)))

                If options.ShowContactNameAndContactInfoColumn Then

                    activitiesTableGenerator.Columns.Add(("Contact Name", Function(da) da.UserFullName))
                    activitiesTableGenerator.Columns.Add(("Contact Info", Function(da) If(da.User Is Nothing, Nothing, da.User.WorkPrimaryCommunicationValue)))

                End If

                ' OfType keeps only defect activities for the combined table.
                activitiesTableInHtml = activitiesTableGenerator.GenerateHtmlTable(options.Activities.OfType(Of DefectActivity), True)

                Return activitiesTableInHtml

            ' Token form for the per-defect image section built in the next case.
            Case "OSC_DefectActivityImages"

                Return "[HTML_DefectActivityImages]"

            Case "[HTML_DefectActivityImages]"

                ' Builds one block per defect: its one-row activity table, then an image table if
                ' its messages carry images, then two line breaks.
                Dim activitiesTableInHtml As New StringBuilder(128)

                ' Uses the same columns and flags as the combined table above, so each defect's
                ' one-row table matches it.
                Dim activitiesTableGenerator As EmailTableBuilder(Of DefectActivity) =
                    options.OutlookDocumentHelper.GetNewTableGenerator(Of DefectActivity)

                activitiesTableGenerator.Columns.Add(("Defect Description", Function(da) da.DefectDescription))
                activitiesTableGenerator.Columns.Add(("Defect Detail", Function(da) da.DefectDetail))
                activitiesTableGenerator.Columns.Add(("Defect Action", Function(da) da.DefectAction))
                activitiesTableGenerator.Columns.Add(("Defect Location", Function(da) da.DefectLocationsCommaDelimited))

                If options.ShowBookedColumn Then activitiesTableGenerator.Columns.Add(("Booked", _
                    Function(da) If(da.IsBooked, da.BookedStartDate.Value.ToShortDateString, Nothing)))

                If options.ShowForecastedStartColumn Then activitiesTableGenerator.Columns.Add(("Forecasted Start", _
                    Function(da) da.ForecastedStartDate.ToShortDateString))

                If options.ShowForecastedCompletionColumn Then activitiesTableGenerator.Columns.Add(("Forecasted Completion", _
                    Function(da) da.ForecastedCompletionDate.ToShortDateString))

                If options.ShowBookedCompletionColumn Then activitiesTableGenerator.Columns.Add(("Booked Completion", _
                    Function(da) If(da.BookedCompletionDate.HasValue, da.BookedCompletionDate.Value.ToShortDateString, Nothing)))

                If options.ShowCompletionColumn Then activitiesTableGenerator.Columns.Add(("Completion", _
                    Function(da) If(da.CompletionDate.HasValue, da.CompletionDate.Value.ToShortDateString, Nothing)))

                If options.ShowContactNameAndContactInfoColumn Then

                    activitiesTableGenerator.Columns.Add(("Contact Name", Function(da) da.UserFullName))
                    activitiesTableGenerator.Columns.Add(("Contact Info", Function(da) If(da.User Is Nothing, Nothing, da.User.WorkPrimaryCommunicationValue)))

                End If

                ' The loop variable converts each element of Activities to DefectActivity, so here
                ' every activity must be a defect.
                For Each da As DefectActivity In options.Activities
                    ' A single-element array gives a one-row table holding just this defect.
                    activitiesTableInHtml.AppendLine(activitiesTableGenerator.GenerateHtmlTable({da}, True))

                    ' Same test as in the single-defect helper: a valid image type whose file
                    ' exists on disk.
                    Dim imageFilter As UnaryTransform(Of Document, Boolean) = Function(d)
                                                                                  If IsDocumentAValidImage(d) Then
                                                                                      d.CalculateFileExists()
                                                                                      Return d.FileExists.Value
                                                                                  Else
                                                                                      Return False
                                                                                  End If
                                                                              End Function

                    'Retrieve the messages with image(s) attached and get the list of "comment - image files" groups in Tuple format
                    Dim imageFileGroupsInTuple As IEnumerable(Of Tuple(Of String, IEnumerable(Of Document))) = da.Messages _
                        .Select(Function(m) New Tuple(Of String, IEnumerable(Of Document))(m.MessageText, m.Documents.Where(Function(d) imageFilter(d)))) _
                        .Where(Function(m) Not FenvoRix.Foundation.IEnumerableExtensions.IsNullOrEmpty(m.Item2))

                    ' The groups are deferred, so the filter runs on Any and again during table
                    ' generation. A defect with two messages, only one carrying an image, yields a
                    ' single group.
                    If imageFileGroupsInTuple.Any Then
                        'If at least one file attached to the message, generate the table to store the "image file - comment" group
                        Dim imageFileGroupsTableGenerator As EmailTableBuilder(Of Tuple(Of String, IEnumerable(Of Document))) = options.OutlookDocumentHelper.GetNewTableGenerator(Of Tuple(Of String, IEnumerable(Of Document)))
                        ' One column per group: the message text, a <br>, then each image's inline
                        ' HTML.
                        imageFileGroupsTableGenerator.Columns.Add(("Images", Function(m)
                                                                                 Dim imageFileGroup As New StringBuilder(128)
                                                                                 imageFileGroup.AppendLine(m.Item1)
                                                                                 imageFileGroup.AppendLine("<br>")

                                                                                 Dim imageFiles As New StringBuilder(128)
                                                                                 Dim imageFileHtml As String

                                                                                 If m.Item2.Any() Then
                                                                                     For Each imageFile As Document In m.Item2
                                                                                         Using anImage As ComWrapper(Of Microsoft.Office.Interop.Outlook.Attachment) = Wrap(AttachInlineImage(imageFile.PreferredFullFilePath, options.OutlookDocumentHelper.AttachmentCollection))
                                                                                             If anImage.WrappedObject Is Nothing Then
                                                                                                 ' One failed attachment replaces the entire cell
                                                                                                 ' with the fallback sentence, dropping any images
                                                                                                 ' already rendered for that group.
                                                                                                 Return "Please see attachment(s) for image(s)."
                                                                                             Else
                                                                                                 imageFileHtml = imageFileGroupsTableGenerator.WrapImageForDisplay(anImage.WrappedObject)
                                                                                                 imageFiles.AppendLine(If(String.IsNullOrWhiteSpace(imageFileHtml), "Please see attachment(s) for image(s).", imageFileHtml))
                                                                                             End If
                                                                                         End Using
                                                                                     Next
                                                                                 End If

                                                                                 ' Checked after the loop, so images are still passed
                                                                                 ' to AttachInlineImage even when the cell ends up
                                                                                 ' showing only the fallback sentence.
                                                                                 If Not FenvoRix.Foundation.MsOffice.IsOutlook2007OrLaterInstalled Then
                                                                                     imageFileGroup.AppendLine("Please see attachment(s) for image(s).")
                                                                                 Else
                                                                                     imageFileGroup.AppendLine(imageFiles.ToString)
                                                                                 End If

                                                                                 Return imageFileGroup.ToString
                                                                             End Function))

                        activitiesTableInHtml.AppendLine(imageFileGroupsTableGenerator.GenerateHtmlTable(imageFileGroupsInTuple, False))

                    End If

                    ' Two breaks separate one defect's block from the next.
                    activitiesTableInHtml.AppendLine("<br />")
                    activitiesTableInHtml.AppendLine("<br />")

                Next

                Return activitiesTableInHtml.ToString

        End Select

        Return Nothing

    End Function


#Region "Private functions"

    ''' <summary>
    ''' Returns Nothing for an empty set so callers can substitute their own sentence; otherwise
    ''' builds a two-column table of name and state.
    ''' </summary>
    Private Function GetHtmlTableForStatutoryRequirements(statutoryRequirements As IEnumerable(Of ServiceProvider.StatutoryRequirement), options As OutlookDocumentTemplateGenerationOptions) As String

        ' Any enumerates the filtered query and GenerateHtmlTable enumerates it again, so the
        ' state filter runs on both passes.
        If Not statutoryRequirements.Any Then Return Nothing

        Dim requirementsTableInHtml As String

        Dim requirementsTableGenerator As EmailTableBuilder(Of ServiceProvider.StatutoryRequirement) =
            options.OutlookDocumentHelper.GetNewTableGenerator(Of ServiceProvider.StatutoryRequirement)

        requirementsTableGenerator.Columns.Add(("Statutory Requirement", Function(sr) sr.Name))
        requirementsTableGenerator.Columns.Add(("State", Function(sr)
                                                             Select Case sr.GetRequirementState()
                                                                 Case ServiceProvider.StatutoryRequirement.RequirementStateEnum.Uncollected
                                                                     Return "Uncollected"
                                                                 ' Compliant and LeadUp both read as EXPIRING, and
                                                                 ' every state other than these and Uncollected reads
                                                                 ' as EXPIRED. All but Uncollected read
                                                                 ' ExpiryDate.Value, so those requirements need an
                                                                 ' expiry date; a LeadUp requirement shows "EXPIRING
                                                                 ' on" followed by its short-form date.
                                                                 Case ServiceProvider.StatutoryRequirement.RequirementStateEnum.Compliant, ServiceProvider.StatutoryRequirement.RequirementStateEnum.LeadUp
                                                                     Return $"EXPIRING on {sr.ExpiryDate.Value.ToShortDateString}"
                                                                 Case Else
                                                                     Return $"EXPIRED on {sr.ExpiryDate.Value.ToShortDateString}"
                                                             End Select
                                                         End Function))

        requirementsTableInHtml = requirementsTableGenerator.GenerateHtmlTable(statutoryRequirements, True)

        Return requirementsTableInHtml

    End Function

#End Region

#Region "Get template based on emailing purpose"

    ''' <summary>
    ''' Each accessor maps a correspondence purpose to a system code and loads that template through
    ''' LoadSystemOutlookTemplate.
    ''' </summary>
    Public Shared Function GetClientCorrespondenceTemplate() As OutlookSystemDocumentTemplate
        Return LoadSystemOutlookTemplate(CLIENT_CORRESPONDENCE_SYSTEM_CODE)
    End Function
    Public Shared Function GetJobContactCorrespondenceTemplate() As OutlookSystemDocumentTemplate
        Return LoadSystemOutlookTemplate(JOB_CONTACT_CORRESPONDENCE_SYSTEM_CODE)
    End Function


    ''' <summary>
    ''' Chooses by the defect's category type: PreHandover and PostHandover have templates, and any
    ''' other type throws NotImplementedException.
    ''' </summary>
    Public Shared Function GetDefectWorkReleaseCorrespondenceTemplate(options As OutlookDocumentTemplateGenerationOptions) As OutlookSystemDocumentTemplate
        Dim defect As DefectActivity = options.Activity
        Dim correspondenceTemplateCode As String

        Select Case defect.DefectCategory.Type
            Case DefectCategory.DefectCategoryTypeEnum.PreHandover
                correspondenceTemplateCode = PRE_HANDOVER_DEFECT_WORK_RELEASE_CORRESPONDENCE_SYSTEM_CODE
            Case DefectCategory.DefectCategoryTypeEnum.PostHandover
                correspondenceTemplateCode = POST_HANDOVER_DEFECT_WORK_RELEASE_CORRESPONDENCE_SYSTEM_CODE
            Case Else
                Throw New NotImplementedException("Defect Category value of " & defect.DefectCategory.Type.ToString & " does not have a Correspondance template")
        End Select

        Return LoadSystemOutlookTemplate(correspondenceTemplateCode)
    End Function

    Public Shared Function GetBulkDefectWorkReleaseCorrespondenceTemplate(options As WorkReleaseCorrespondenceOptions) As OutlookSystemDocumentTemplate
        Dim correspondenceTemplateCode As String

        ' The post-handover bulk template is used only if every defect activity's category is
        ' PostHandover, so one pre-handover defect among ten post-handover ones selects the
        ' pre-handover template. All returns True on an empty sequence, so a list without defect
        ' activities selects post-handover.
        If options.Activities.OfType(Of DefectActivity).Select(Function(da) da.DefectCategory).All(Function(dc) dc.Type = DefectCategory.DefectCategoryTypeEnum.PostHandover) Then
            correspondenceTemplateCode = POST_HANDOVER_BULK_DEFECT_WORK_CORRESPONDENCE_RELEASE_SYSTEM_CODE
        Else
            correspondenceTemplateCode = PRE_HANDOVER_BULK_DEFECT_WORK_RELEASE_CORRESPONDENCE_SYSTEM_CODE
        End If

        Return LoadSystemOutlookTemplate(correspondenceTemplateCode)
    End Function

    Public Shared Function GetServiceProviderCorrespondenceTemplate() As OutlookSystemDocumentTemplate
        Return LoadSystemOutlookTemplate(SERVICE_PROVIDER_CORRESPONDENCE_SYSTEM_CODE)
    End Function

    Public Shared Function GetServiceProviderComplianceCorrespondenceTemplate() As OutlookSystemDocumentTemplate
        Return LoadSystemOutlookTemplate(SERVICE_PROVIDER_COMPLIANCE_CORRESPONDENCE_SYSTEM_CODE)
    End Function

    ''' <summary>
    ''' The claimable stoppage template uses the stoppage code, while the non-reportable variant
    ''' below uses the delay code.
    ''' </summary>
    Public Shared Function GetClaimableStoppageCorrespondenceTemplate() As OutlookSystemDocumentTemplate
        Return LoadSystemOutlookTemplate(STOPPAGE_CORRESPONDENCE_SYSTEM_CODE)
    End Function

    Public Shared Function GetNonReportableStoppageCorrespondenceTemplate() As OutlookSystemDocumentTemplate
        Return LoadSystemOutlookTemplate(NON_REPORTABLE_DELAY_CORRESPONDENCE_SYSTEM_CODE)
    End Function

    ''' <summary>
    ''' IsJobWorkRelease selects the job template; otherwise the service-provider template is
    ''' loaded.
    ''' </summary>
    Public Shared Function GetWorkReleaseCorrespondenceTemplate(options As WorkReleaseCorrespondenceOptions) As OutlookSystemDocumentTemplate
        Return If(options.IsJobWorkRelease,
                    LoadSystemOutlookTemplate(JOB_WORK_RELEASE_CORRESPONDENCE_SYSTEM_CODE),
                    LoadSystemOutlookTemplate(SERVICE_PROVIDER_WORK_RELEASE_CORRESPONDENCE_SYSTEM_CODE))
    End Function

    Public Shared Function GetMessageCoreespondenceTemplate() As OutlookSystemDocumentTemplate
        Return LoadSystemOutlookTemplate(MESSAGE_CORRESPONDENCE_SYSTEM_CODE)
    End Function

    Public Shared Function GetWorkRecheduleCorrespondenceTemplate() As OutlookSystemDocumentTemplate
        Return LoadSystemOutlookTemplate(WORK_RECHEDULE_RELEASE_CORRESPONDENCE_SYSTEM_CODE)
    End Function

#Region "Load system template"
    ''' <summary>
    ''' Every system-code accessor above loads through this point, which returns the loaded template
    ''' typed as OutlookSystemDocumentTemplate.
    ''' </summary>
    Private Shared Function LoadSystemOutlookTemplate(systemCode As String) As OutlookSystemDocumentTemplate
        Return LoadSystemTemplate(systemCode)
    End Function

    ''' <summary>
    ''' Not a system-code template: a plain template read from the .oft file under Supporting
    ''' Materials in the application's startup folder. It is created on the first call and cached in
    ''' s_OscSupportEmailTemplate for every later call.
    ''' </summary>
    Public Shared Function GetOscSupportEmailTemplate() As OutlookDocumentTemplate
        If s_OscSupportEmailTemplate Is Nothing Then
            s_OscSupportEmailTemplate = New OutlookDocumentTemplate With {.TemplatePath = System.IO.Path.Combine(System.Windows.Forms.Application.StartupPath, "Supporting Materials\OSC_Support.oft")}
        End If
        Return s_OscSupportEmailTemplate
    End Function


#End Region


#End Region

End Class
