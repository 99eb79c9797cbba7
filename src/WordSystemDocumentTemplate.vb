' Fills the bookmarks of built-in Word templates for defect, job, search, to-do and work-release
' documents, and loads those templates by system code. Bookmark filling starts in the interop
' bookmark override. It tries the base class first, then each private handler in a fixed order
' until one claims the bookmark. Each handler checks the options type and the bookmark name before
' building a Word table through the interop object model. Text placeholders are resolved
' separately by the secondary reference lookup, which maps names such as OSC_ReportTitle to values
' taken from the options. The shared retrievers pick a system code and cast the loaded template to
' this class, and document generation logs use of three report codes before handing over to the
' base.
Imports FenvoRix.Foundation

''' <summary>
''' Word template tied to one of the system codes below; the value of Me.SystemCode decides the
''' OpenXML answer and the feature logging applied by this class.
''' </summary>
Public Class WordSystemDocumentTemplate
  Inherits WordDocumentTemplate

  ''' <summary>
  ''' System codes used to look up the built-in templates; the checks in this class compare
  ''' Me.SystemCode against them as exact strings.
  ''' </summary>
  Private Const PRE_HANDOVER_DEFECT_WORK_RELEASE_SYSTEM_CODE As String = "PreHandoverDefectWorkRelease"
  Private Const POST_HANDOVER_DEFECT_WORK_RELEASE_SYSTEM_CODE As String = "PostHandoverDefectWorkRelease"
  Private Const PRE_HANDOVER_BULK_DEFECT_WORK_RELEASE_SYSTEM_CODE As String = "PreHandoverBulkDefectWorkRelease"
  Private Const POST_HANDOVER_BULK_DEFECT_WORK_RELEASE_SYSTEM_CODE As String = "PostHandoverBulkDefectWorkRelease"
  Private Const JOB_WORK_RELEASE_SYSTEM_CODE As String = "JobWorkRelease"
  ''' <summary>
  ''' Public, unlike most of these codes, so code outside the class can compare against it.
  ''' </summary>
  Public Const SERVICE_PROVIDER_WORK_RELEASE_SYSTEM_CODE As String = "ServiceProviderWorkRelease"
  Private Const WORK_RECHEDULE_RELEASE_SYSTEM_CODE As String = "WorkRescheduleRelease"
  Private Const DEFECT_REPORT_SYSTEM_CODE As String = "DefectReport"
  Private Const EXTENSION_OF_TIME_SYSTEM_CODE As String = "ExtensionOfTime"
  Public Const NON_REPORTABLE_DELAY_SYSTEM_CODE As String = "NonClaimableDelay"
  Private Const JOB_REPORT_SYSTEM_CODE As String = "JobReport"
  Private Const SEARCH_REPORT_SYSTEM_CODE As String = "SearchReport"
  Private Const TODO_REPORT_SYSTEM_CODE As String = "ToDoReport"
  Private Const INSPECTION_REPORT_SYSTEM_CODE As String = "InspectionReport"

  ''' <summary>
  ''' Only the inspection report code can answer True, and then only when the base class also does;
  ''' every other system code answers False here.
  ''' </summary>
  Protected Overrides Function DoesTemplateSupportOpenXmlGeneration() As Boolean
    Select Case Me.SystemCode
      Case INSPECTION_REPORT_SYSTEM_CODE
        Return MyBase.DoesTemplateSupportOpenXmlGeneration
      Case Else
        Return False
    End Select
  End Function

  ''' <summary>
  ''' Hands one bookmark to the first handler that claims it. Each handler returns False when the
  ''' options type or bookmark name is not its own, so the chain moves on without side effects.
  ''' </summary>
  <CLSCompliant(False)>
  Protected Overrides Function TryPopulateWordInteropBookmark(options As WordDocumentTemplateGenerationOptions, wordBookmark As Microsoft.Office.Interop.Word.Bookmark) As Boolean
    Dim result As Boolean

    ' Order matters: the base gets first refusal, and later handlers are tried only when every
    ' earlier one returns False. For example, if the options carry a Job and are also search
    ' report options, OSC_ReportTable is filled by the job report handler and the search handler
    ' never runs.
    If MyBase.TryPopulateWordInteropBookmark(options, wordBookmark) Then
      '# Successful Base call
      result = True
    ElseIf Me.TryPopulateWordBookmark_DefectReport(options, wordBookmark) Then
      '# Defect Report
      result = True
    ElseIf Me.TryPopulateWordBookmark_DefectWorkRelease(options, wordBookmark) Then
      '# Defect Work Release
      result = True
    ElseIf Me.TryPopulateWordBookmark_BulkDefectWorkRelease(options, wordBookmark) Then
      '# Bulk Def work Release
      result = True
    ElseIf Me.TryPopulateWordBookmark_JobReport(options, wordBookmark) Then
      '# Job Report
      result = True
    ElseIf Me.TryPopulateWordBookmark_Search_ToDoReport(options, wordBookmark) Then
      '# Search or ToDo Report
      result = True
    ElseIf Me.TryPopulateWordBookmark_WorkRelease(options, wordBookmark) Then
      '# Work Release
      result = True
    Else
      ' False means neither the base nor any handler here recognised this bookmark name for these
      ' options.
      result = False
    End If

    Return result
  End Function

  '# This acts as a "late" binding activity. This allows derived document templates to override this to modify their object values for cofiguration at a later point
  '#  The cons of this method is that we lose some compiler correctness checking on values
  Protected Overrides Function TryGetReferenceValueSecondary(reference As String, options As DocumentTemplateGenerationOptions) As String
    ' A defect activity takes precedence over a job, because the Job branch is reached only when
    ' Activity is not a DefectActivity. A reference that matches no case in either Select does not
    ' return; it falls on to the options-type checks further down.
    If options.Activity IsNot Nothing AndAlso TypeOf options.Activity Is DefectActivity Then
      Dim defectActivity As DefectActivity = DirectCast(options.Activity, DefectActivity)

      Select Case reference
        Case "OSC_DefectAction"
          Return defectActivity.DefectAction
        Case "OSC_DefectDescription"
          Return defectActivity.DefectDescription
        Case "OSC_DefectDetail"
          Return defectActivity.DefectDetail
        Case "OSC_MessageText" '# This is used to show an embedded image - but can also be bound to image size
          ' Returns Nothing when no message is attached, instead of falling through to the base
          ' lookup, so the placeholder resolves to no text.
          Return If(options.MessageToAttachDocumentTo Is Nothing, Nothing, options.MessageToAttachDocumentTo.MessageText)
        Case "OSC_Subject"
          Return If(options.MessageToAttachDocumentTo Is Nothing, Nothing, options.MessageToAttachDocumentTo.Subject)
      End Select
    ElseIf options.Job IsNot Nothing Then
      Select Case reference
        Case "OSC_ReportTitle"
          Return "Job Report"
        Case "OSC_ToDoUser"
          ' Here and in the search branch the user is the one currently logged in, while the to-do
          ' branch uses the user stored on its options.
          Return User.CurrentlyLoggedInUser.FullName
      End Select
    End If

    '# Fall through case when the options does not inherit from DocumentTemplateGenerationOptions is a SearchReportOptions object
    If TypeOf options Is SearchReportOptions Then
      Select Case reference
        Case "OSC_ReportTitle"
          Return "Search Report"
        Case "OSC_ToDoUser"
          Return User.CurrentlyLoggedInUser.FullName
      End Select

    ElseIf TypeOf options Is ToDoReportOptions Then
      Select Case reference
        Case "OSC_ReportTitle"
          Return "ToDo Report"
        Case "OSC_ToDoUser"
          Return DirectCast(options, ToDoReportOptions).User.FullName
      End Select

    ElseIf TypeOf options Is WorkReleaseOptions Then
      Dim defectActivity As WorkReleaseOptions = DirectCast(options, WorkReleaseOptions)

      Select Case reference
        Case "OSC_MessageText"
          ' With no attached message, the note on the options supplies the text, while the subject
          ' becomes an empty string rather than Nothing.
          Return If(defectActivity.MessageToAttachDocumentTo Is Nothing, defectActivity.Note, defectActivity.MessageToAttachDocumentTo.MessageText)
        Case "OSC_Subject"
          Return If(defectActivity.MessageToAttachDocumentTo Is Nothing, String.Empty, options.MessageToAttachDocumentTo.Subject)
      End Select
    End If

    '# If we fall through from all translated refences then call the base Object
    Return MyBase.TryGetReferenceValueSecondary(reference, options)
  End Function

  ''' <summary>
  ''' Builds the column definitions passed to WordInteropTableBuilder. Each entry pairs the
  ''' configured title and width with a function that reads that column's text from a
  ''' DefectActivity. Columns follow Sequence order, so entries with sequences 3 and 1 come out as 1
  ''' then 3. A column whose Name matches no descriptor friendly name is dropped without error, and
  ''' a name listed twice yields two identical columns.
  ''' </summary>
  Private Function GetDefectReportColumns(options As DefectReportOptions) As List(Of (columnTitle As String, columnWidth As Integer, columnValue As Func(Of DefectActivity, String)))
    Dim result As New List(Of (columnTitle As String, columnWidth As Integer, columnValue As Func(Of DefectActivity, String)))

    For Each reportColumn As DefectReportColumn In options.DefectColumnsToInclude.OrderBy(Function(x) x.Sequence)
      Select Case reportColumn.Name
        Case Activity.DescriptionDescriptor.FriendlyName
          result.Add((reportColumn.Name, reportColumn.Width, Function(da) da.Description))
        Case DefectActivity.DefectLocationsDescriptor.FriendlyName
          result.Add((reportColumn.Name, reportColumn.Width, Function(da) da.DefectLocationsCommaDelimited))
        Case Activity.ServiceProviderDescriptor.FriendlyName
          result.Add((reportColumn.Name, reportColumn.Width, Function(da) da.ServiceProviderName))
        ' Either the completion-date friendly name or this literal text selects the same
        ' N/A-or-date value, so columns saved under either name map to it.
        Case Activity.CompletionDateDescriptor.FriendlyName, "N/A or Completion Date" '# This argument was changed from CompletionNAStatus.FriendlyName.
          result.Add((reportColumn.Name, reportColumn.Width, Function(da) da.NaCompletionDisplay))
        Case Activity.BookedStartDateDescriptor.FriendlyName
          ' The booked and actual dates use ?. so an unset date yields Nothing for the cell
          ' instead of an exception; the forecasted dates are formatted directly.
          result.Add((reportColumn.Name, reportColumn.Width, Function(da) da.BookedStartDate?.ToShortDateString))
        Case Activity.ForecastedStartDateDescriptor.FriendlyName
          result.Add((reportColumn.Name, reportColumn.Width, Function(da) da.ForecastedStartDate.ToShortDateString))
        Case Activity.StartDateDescriptor.FriendlyName
          result.Add((reportColumn.Name, reportColumn.Width, Function(da) da.StartDate?.ToShortDateString))
        Case Activity.ForecastedCompletionDateDescriptor.FriendlyName
          result.Add((reportColumn.Name, reportColumn.Width, Function(da) da.ForecastedCompletionDate.ToShortDateString))
        Case Activity.BookedCompletionDateDescriptor.FriendlyName
          result.Add((reportColumn.Name, reportColumn.Width, Function(da) da.BookedCompletionDate?.ToShortDateString))
        Case Activity.UserDescriptor.FriendlyName
          result.Add((reportColumn.Name, reportColumn.Width, Function(da) da.UserFullName))
        Case DefectActivity.DefectTypeDescriptor.FriendlyName
          result.Add((reportColumn.Name, reportColumn.Width, Function(da) da.DefectTypeDescription))
        Case DefectActivity.DefectCategoryDescriptor.FriendlyName
          result.Add((reportColumn.Name, reportColumn.Width, Function(da) da.DefectCategoryDescription))
        Case DefectActivity.DefectDetailDescriptor.FriendlyName
          result.Add((reportColumn.Name, reportColumn.Width, Function(da) da.DefectDetail))
        Case DefectActivity.DefectActionDescriptor.FriendlyName
          result.Add((reportColumn.Name, reportColumn.Width, Function(da) da.DefectAction))
      End Select
    Next

    Return result
  End Function

  ''' <summary>
  ''' Handles only the OSC_DefectTable bookmark for DefectReportOptions. It selects defect
  ''' activities of options.Job by completion state, keeps those in the chosen categories, and
  ''' passes them with the configured columns to WordInteropTableBuilder.
  ''' </summary>
  Private Function TryPopulateWordBookmark_DefectReport(options As WordDocumentTemplateGenerationOptions, wordBookmark As Microsoft.Office.Interop.Word.Bookmark) As Boolean
    If TypeOf options IsNot DefectReportOptions Then
      Return False
    ElseIf wordBookmark.Name = "OSC_DefectTable" Then
      Dim defectReportOptions As DefectReportOptions = DirectCast(options, DefectReportOptions)

      '# Apply defect filtering logic
      Dim relaventDefectActivities As New List(Of DefectActivity)
      ' The three include flags add overlapping sets, and Union keeps one copy of an activity that
      ' meets more than one. For example, an incomplete N/A defect passes both the N/A and the
      ' non-complete filters but appears once. Union keeps first-seen order, so complete defects
      ' come before N/A ones, then incomplete ones, rather than the job's own order. With all
      ' three flags off the list stays empty.
      If defectReportOptions.IncludeCompleteDefects Then
        ' Complete defects here exclude N/A ones, which enter only through the N/A flag.
        relaventDefectActivities = relaventDefectActivities.Union(options.Job.DefectActivities.Where(Function(a) a.IsComplete And Not a.NotApplicable)).ToList
      End If

      If defectReportOptions.IncludeNaDefects Then
        relaventDefectActivities = relaventDefectActivities.Union(options.Job.DefectActivities.Where(Function(a) a.NotApplicable)).ToList
      End If

      If defectReportOptions.IncludeNonCompleteDefects Then
        relaventDefectActivities = relaventDefectActivities.Union(options.Job.DefectActivities.Where(Function(a) Not a.IsComplete)).ToList
      End If

      ' Categories are matched with the comparer from IDataKeySupport.GetComparerByDataKey rather
      ' than default equality, so a separately loaded category instance still matches when that
      ' comparer treats the two as equal. An empty category selection removes every defect from
      ' the list.
      Dim relaventDefectCategories As New HashSet(Of DefectCategory)(defectReportOptions.DefectCategoriesToInclude, IDataKeySupport.GetComparerByDataKey)
      relaventDefectActivities = relaventDefectActivities.Where(Function(da) relaventDefectCategories.Contains(da.DefectCategory)).ToList

      '# Use the WordInteropTableBuilder class to build and add the table to the specified book mark
      Dim wordBuilder As New WordInteropTableBuilder(Of DefectActivity)

      ' The handler reports success whatever the list holds, including an empty one, so no later
      ' handler sees this bookmark.
      wordBuilder.GenerateWordDocumentTable(wordBookmark, relaventDefectActivities, GetDefectReportColumns(defectReportOptions))

      Return True
    Else
      Return False
    End If

  End Function

  ''' <summary>
  ''' Fills OSC_DefectMessages when options.Activity is a DefectActivity, listing each usable image
  ''' attached to the activity's messages beside that message's text.
  ''' </summary>
  Private Function TryPopulateWordBookmark_DefectWorkRelease(options As WordDocumentTemplateGenerationOptions, wordBookmark As Microsoft.Office.Interop.Word.Bookmark) As Boolean
    If options.Activity Is Nothing OrElse TypeOf options.Activity IsNot DefectActivity Then
      Return False

    ElseIf wordBookmark.Name = "OSC_DefectMessages" Then
      '# Using so only wanna know if any messages have images
      Dim messagesWithValidImages = options.Activity.Messages.Select(Function(m) New With {.Text = m.MessageText,
                                                                                          .Images = m.Documents.Where(Function(d)
                                                                                                                        ' A document counts only if IsDocumentAValidImage
                                                                                                                        ' accepts it and, after CalculateFileExists
                                                                                                                        ' refreshes the flag, its file exists. Images is a
                                                                                                                        ' deferred query, so this check runs while Any tests
                                                                                                                        ' the message and runs again when the loop below
                                                                                                                        ' enumerates it.
                                                                                                                        If IsDocumentAValidImage(d) Then
                                                                                                                          d.CalculateFileExists()
                                                                                                                          Return d.FileExists.Value
                                                                                                                        Else
                                                                                                                          Return False
                                                                                                                        End If
                                                                                                                      End Function)}).Where(Function(m) m.Images.Any).ToList

      '# We Will at this point just check if ANY of the messages associated with our Delation Activity have images.
      '#  If we need to calculate based on specific messages we should do it here, rather than against the underlying list (in order to ommit the elements of the list).
      If messagesWithValidImages.Any Then
        ' Tables.Add places a one-row, two-column table at the bookmark range, and that first row
        ' becomes the header. Each Using disposes its wrapper when its block ends.
        Using iopTables = ComWrapper.Wrap(wordBookmark.Range.Tables, Nothing)
          Using iopTable = ComWrapper.Wrap(iopTables.WrappedObject.Add(wordBookmark.Range, 1, 2), Nothing), iopTableFirstRow = ComWrapper.Wrap(iopTable.WrappedObject.Rows.First, Nothing)
            With iopTable.WrappedObject
              .Borders.Enable = 1
              .Range.Font.Name = "Calibri"
              .Rows.Alignment = Microsoft.Office.Interop.Word.WdRowAlignment.wdAlignRowCenter
              .Range.Font.Size = 10
            End With

            '# Add header row
            With iopTableFirstRow.WrappedObject.Cells.OfType(Of Microsoft.Office.Interop.Word.Cell)
              ' With two columns, First is the note cell and Last is the image cell.
              .First.Range.Text = "Image Note"
              .Last.Range.Text = "Images"
            End With

            ' Rows are added per image, not per message, so a message with three images gives
            ' three rows, each repeating the message text.
            For Each m In messagesWithValidImages
              For Each d In m.Images
                Using iopRow = ComWrapper.Wrap(iopTable.WrappedObject.Rows.Add, Nothing)
                  With iopRow.WrappedObject.Cells.OfType(Of Microsoft.Office.Interop.Word.Cell)
                    .First.Range.Text = m.Text
                    ' AddPicture inserts the file at FullPath as an inline shape in the row's
                    ' second cell.
                    .Last.Range.InlineShapes.AddPicture(d.FullPath)
                  End With
                End Using
              Next
            Next
          End Using
        End Using
      End If

      ' Returned even when no message had a usable image and no table was added, so the bookmark
      ' still counts as handled.
      Return True
    End If

    Return False
  End Function

  ''' <summary>
  ''' Builds the bulk defect table at OSC_DefectActivityTable or OSC_DefectActivityImages for
  ''' WorkReleaseOptions. Both bookmarks share one layout and differ only in whether each activity's
  ''' message images follow its row. Every element of Activities must be a DefectActivity, because
  ''' the loop variable is typed that way and any other element fails the cast.
  ''' </summary>
  Private Function TryPopulateWordBookmark_BulkDefectWorkRelease(options As WordDocumentTemplateGenerationOptions, wordBookmark As Microsoft.Office.Interop.Word.Bookmark) As Boolean
    If TypeOf options IsNot WorkReleaseOptions Then
      Return False

    ElseIf wordBookmark.Name = "OSC_DefectActivityTable" Or wordBookmark.Name = "OSC_DefectActivityImages" Then
      Dim defectWorkReleaseOptions As WorkReleaseOptions = DirectCast(options, WorkReleaseOptions)

      ' The bookmark name alone decides whether images are added; no option flag is involved.
      Dim includeImages As Boolean = wordBookmark.Name = "OSC_DefectActivityImages"

      Using iopTables = ComWrapper.Wrap(wordBookmark.Range.Tables, Nothing)
        ' The table starts as a single cell, which becomes the description column; every other
        ' column is appended to its right.
        Using iopTable = ComWrapper.Wrap(iopTables.WrappedObject.Add(wordBookmark.Range, 1, 1), Nothing), iopTableFirstRow = ComWrapper.Wrap(iopTable.WrappedObject.Rows.First, Nothing)
          With iopTable.WrappedObject
            .Borders.Enable = 1
            .Range.Font.Name = "Calibri"
            .Rows.Alignment = Microsoft.Office.Interop.Word.WdRowAlignment.wdAlignRowCenter
            .Range.Font.Size = 10
          End With

          '# Add Columns
          iopTable.WrappedObject.Columns.First.Width = 65 '# Defect Descriptor
          Dim oDefectDescriptionCol = iopTable.WrappedObject.Columns.First
          Dim oDefectDetailCol = iopTable.WrappedObject.Columns.Add
          Dim oDefectActionCol = iopTable.WrappedObject.Columns.Add
          Dim oDefectLocation = iopTable.WrappedObject.Columns.Add
          ' Optional columns are added in this fixed order and stay Nothing when their flag is
          ' off, so every later write checks for Nothing and locates the cell by Index. For
          ' example, with only ShowBookedColumn and ShowCompletionColumn set, Booked is column 5
          ' and Completion is column 6.
          Dim oBookednCol As Microsoft.Office.Interop.Word.Column = If(Not defectWorkReleaseOptions.ShowBookedColumn, Nothing, iopTable.WrappedObject.Columns.Add)
          Dim oForecastedStartColumn As Microsoft.Office.Interop.Word.Column = If(Not defectWorkReleaseOptions.ShowForecastedStartColumn, Nothing, iopTable.WrappedObject.Columns.Add)
          Dim oStartColumn As Microsoft.Office.Interop.Word.Column = If(Not defectWorkReleaseOptions.ShowStartColumn, Nothing, iopTable.WrappedObject.Columns.Add)
          Dim oForecastedCompletionColumn As Microsoft.Office.Interop.Word.Column = If(Not defectWorkReleaseOptions.ShowForecastedCompletionColumn, Nothing, iopTable.WrappedObject.Columns.Add)
          Dim oBookedCompletionColumn As Microsoft.Office.Interop.Word.Column = If(Not defectWorkReleaseOptions.ShowBookedCompletionColumn, Nothing, iopTable.WrappedObject.Columns.Add)
          Dim oCompleteColumn As Microsoft.Office.Interop.Word.Column = If(Not defectWorkReleaseOptions.ShowCompletionColumn, Nothing, iopTable.WrappedObject.Columns.Add)
          ' Contact name and contact info both follow ShowContactNameAndContactInfoColumn, so they
          ' appear or disappear together.
          Dim oUserColumn As Microsoft.Office.Interop.Word.Column = If(Not defectWorkReleaseOptions.ShowContactNameAndContactInfoColumn, Nothing, iopTable.WrappedObject.Columns.Add)
          Dim oWorkPrimaryCommunicationValueColumn As Microsoft.Office.Interop.Word.Column = If(Not defectWorkReleaseOptions.ShowContactNameAndContactInfoColumn, Nothing, iopTable.WrappedObject.Columns.Add)

          '# Track rows for later use
          Dim imagesRows As New List(Of Microsoft.Office.Interop.Word.Row)
          ' Image and spacer rows are collected here and merged only after the loop. A merged row
          ' has a single cell and could no longer be addressed by these column indexes.
          Dim commentsRows As New List(Of Microsoft.Office.Interop.Word.Row)

          '# Populate Header Row
          iopTable.WrappedObject.Rows(1).Range.Bold = 1
          With iopTableFirstRow.WrappedObject
            .Cells(oDefectDescriptionCol.Index).Range.Text = "Defect Description"
            ' Fixed columns get widths of 50, 165, 160 and 150 as their headers are written, 525
            ' points in total; optional columns keep the width they had when added.
            oDefectDescriptionCol.Width = 50
            .Cells(oDefectDetailCol.Index).Range.Text = "Defect Detail"
            oDefectDetailCol.Width = 165
            .Cells(oDefectActionCol.Index).Range.Text = "Defect Action"
            oDefectActionCol.Width = 160
            .Cells(oDefectLocation.Index).Range.Text = "Defect Location"
            oDefectLocation.Width = 150
            .Range.Bold = 1
            If oBookednCol IsNot Nothing Then .Cells(oBookednCol.Index).Range.Text = "Booked"
            If oForecastedStartColumn IsNot Nothing Then .Cells(oForecastedStartColumn.Index).Range.Text = "Forecasted Start"
            If oStartColumn IsNot Nothing Then .Cells(oStartColumn.Index).Range.Text = "Start"
            If oForecastedCompletionColumn IsNot Nothing Then .Cells(oForecastedCompletionColumn.Index).Range.Text = "Forecasted Completion"
            If oBookedCompletionColumn IsNot Nothing Then .Cells(oBookedCompletionColumn.Index).Range.Text = "Booked Completion"
            If oCompleteColumn IsNot Nothing Then .Cells(oCompleteColumn.Index).Range.Text = "Completion"
            If oUserColumn IsNot Nothing Then .Cells(oUserColumn.Index).Range.Text = "Contact Name"
            If oWorkPrimaryCommunicationValueColumn IsNot Nothing Then .Cells(oWorkPrimaryCommunicationValueColumn.Index).Range.Text = "Contact Info"
          End With

          ' Each activity adds one data row. When images are included, it then adds one row per
          ' message with images, followed by a spacer row.
          For Each defectActivity As DefectActivity In defectWorkReleaseOptions.Activities
            Using iopRow = ComWrapper.Wrap(iopTable.WrappedObject.Rows.Add, Nothing)
              With iopRow.WrappedObject
                ' Cleared so the data row's text is not bold like the header.
                .Range.Bold = 0
                .Cells(oDefectDescriptionCol.Index).Range.Text = defectActivity.DefectDescription
                .Cells(oDefectDetailCol.Index).Range.Text = defectActivity.DefectDetail
                .Cells(oDefectActionCol.Index).Range.Text = defectActivity.DefectAction
                .Cells(oDefectLocation.Index).Range.Text = defectActivity.DefectLocationsCommaDelimited

                ' Cells for unset dates are left empty: booked start only shows when IsBooked,
                ' start only when HasStarted, and booked completion or completion only when the
                ' nullable date has a value.
                If oBookednCol IsNot Nothing Then .Cells(oBookednCol.Index).Range.Text = If(Not defectActivity.IsBooked, String.Empty, defectActivity.BookedStartDate.Value.ToShortDateString)
                If oForecastedStartColumn IsNot Nothing Then .Cells(oForecastedStartColumn.Index).Range.Text = defectActivity.ForecastedStartDate.ToShortDateString()
                If oStartColumn IsNot Nothing Then .Cells(oStartColumn.Index).Range.Text = If(Not defectActivity.HasStarted, String.Empty, defectActivity.StartDate.Value.ToShortDateString)
                If oForecastedCompletionColumn IsNot Nothing Then .Cells(oForecastedCompletionColumn.Index).Range.Text = defectActivity.ForecastedCompletionDate.ToShortDateString()
                If oBookedCompletionColumn IsNot Nothing Then .Cells(oBookedCompletionColumn.Index).Range.Text = If(defectActivity.BookedCompletionDate Is Nothing, String.Empty, defectActivity.BookedCompletionDate.Value.ToShortDateString)
                If oCompleteColumn IsNot Nothing Then .Cells(oCompleteColumn.Index).Range.Text = If(defectActivity.CompletionDate Is Nothing, String.Empty, defectActivity.CompletionDate.Value.ToShortDateString)
                If oUserColumn IsNot Nothing Then .Cells(oUserColumn.Index).Range.Text = defectActivity.UserFullName
                ' Contact info is empty when the activity has no user, rather than reading through
                ' a missing object.
                If oWorkPrimaryCommunicationValueColumn IsNot Nothing Then .Cells(oWorkPrimaryCommunicationValueColumn.Index).Range.Text = If(defectActivity.User Is Nothing, String.Empty, defectActivity.User.WorkPrimaryCommunicationValue)
              End With
            End Using

            '# Process Images if required
            '#---------------------------------------------------------
            If includeImages Then
              ' Same image filter as the single-defect handler: a message qualifies only if at
              ' least one of its documents is a valid image whose file exists.
              Dim messagesWithValidImages = defectActivity.Messages.Select(Function(m) New With {.Text = m.MessageText,
                                                                                               .Images = m.Documents.Where(Function(d)
                                                                                                                             If IsDocumentAValidImage(d) Then
                                                                                                                               d.CalculateFileExists()
                                                                                                                               Return d.FileExists.Value
                                                                                                                             Else
                                                                                                                               Return False
                                                                                                                             End If
                                                                                                                           End Function)}).Where(Function(m) m.Images.Any).ToList

              '# We Will at this point just check if ANY of the messages associated with our Delation Activity have images.
              '#  If we need to calculate based on specific messages we should do it here, rather than against the underlying list (in order to ommit the elements of the list).
              If messagesWithValidImages.Any Then
                Dim dtCommentationRow As Microsoft.Office.Interop.Word.Row
                Dim messageRow As Microsoft.Office.Interop.Word.Row

                For Each m In messagesWithValidImages
                  ' Each qualifying message gets its own row. The text goes in the first cell and
                  ' all of that message's images go together into the second cell, before the row
                  ' is later merged.
                  messageRow = iopTable.WrappedObject.Rows.Add
                  With messageRow.Cells.OfType(Of Microsoft.Office.Interop.Word.Cell)
                    .First.Range.Bold = 0
                    ' Appending vbCrLf and trimming gives the text without leading or trailing
                    ' whitespace, and a Nothing message text becomes an empty string.
                    .First.Range.Text = (m.Text & vbCrLf).Trim

                    '# Add the defect images if any
                    For Each messageImageDocument As Document In m.Images
                      ' .First.Next is the row's second cell, so several images from one message
                      ' sit side by side in one cell.
                      .First.Next.Range.InlineShapes.AddPicture(messageImageDocument.FullPath)
                    Next
                  End With
                  ' Remembered so it can be merged after the loop.
                  imagesRows.Add(messageRow)
                Next

                ' A blank row after the activity's message rows, added only when that activity has
                ' images; it becomes a spacer once the loop ends.
                dtCommentationRow = iopTable.WrappedObject.Rows.Add
                commentsRows.Add(dtCommentationRow)
              End If
            End If

          Next

          '# Merge the messages section rows
          For Each tr In imagesRows
            ' Merging turns the message row into one full-width cell holding the text and its
            ' images.
            tr.Cells.Merge()
          Next

          '# Post process spacer rows to remove lines between cells
          For Each tr In commentsRows
            ' The spacer becomes one cell with its side borders hidden, separating one activity's
            ' images from the next activity's row.
            tr.Cells.Merge()
            tr.Borders(Microsoft.Office.Interop.Word.WdBorderType.wdBorderLeft).Visible = False
            tr.Borders(Microsoft.Office.Interop.Word.WdBorderType.wdBorderRight).Visible = False
          Next
        End Using
      End Using

      ' Success is reported even when Activities is empty, which leaves a table with only the
      ' header row.
      Return True
    End If

    Return False
  End Function

  ''' <summary>
  ''' Fills OSC_ReportTable with one row per activity of options.Job, for any options type that
  ''' carries a Job. Because it runs before the search and to-do handler, it takes that bookmark
  ''' whenever a Job is present.
  ''' </summary>
  Private Function TryPopulateWordBookmark_JobReport(options As WordDocumentTemplateGenerationOptions, wordBookmark As Microsoft.Office.Interop.Word.Bookmark) As Boolean
    If options.Job Is Nothing Then
      Return False
    ElseIf wordBookmark.Name = "OSC_ReportTable" Then
      Using iopTables = ComWrapper.Wrap(wordBookmark.Range.Tables, Nothing)
        ' Ten fixed columns; the widths and header texts below are set by position to match.
        Using iopTable = ComWrapper.Wrap(iopTables.WrappedObject.Add(wordBookmark.Range, 1, 10), Nothing), iopTableFirstRow = ComWrapper.Wrap(iopTable.WrappedObject.Rows.First, Nothing)
          With iopTable.WrappedObject
            .Borders.Enable = 1
            .Range.Font.Name = "Calibri"
            .Rows.Alignment = Microsoft.Office.Interop.Word.WdRowAlignment.wdAlignRowCenter
            .Range.Font.Size = 8

            '# Add Columns
            With .Columns
              ' Widths total 680 points: 30 + 130 + five columns of 60 + 100 + 60 + 60.
              .Item(1).Width = 30 '# Sequence
              .Item(2).Width = 130 '# Service Description
              .Item(3).Width = 60 '# Booked Start
              .Item(4).Width = 60 '# Forecasted Start
              .Item(5).Width = 60 '# Start
              .Item(6).Width = 60 '# Forecasted Completion
              .Item(7).Width = 60 '# Completion
              .Item(8).Width = 100 '# Service Provider
              .Item(9).Width = 60 '# Cost Code
              .Item(10).Width = 60 '# Service Type
            End With
          End With

          '# Add header row
          With iopTableFirstRow.WrappedObject.Cells
            .Item(1).Range.Text = "Seq"
            .Item(2).Range.Text = "Service Description"
            .Item(3).Range.Text = "Booked Start"
            .Item(4).Range.Text = "Forecasted Start"
            .Item(5).Range.Text = "Start"
            .Item(6).Range.Text = "Forecasted Completion"
            .Item(7).Range.Text = "Completion"
            .Item(8).Range.Text = "Service Provider"
            .Item(9).Range.Text = "Cost Code"
            .Item(10).Range.Text = "Service Type"
          End With

          For Each activity As JobActivity In options.Job.Activities
            Using iopRow = ComWrapper.Wrap(iopTable.WrappedObject.Rows.Add, Nothing)
              ' Cells are addressed by fixed index 1 to 10, so header texts, widths and these
              ' writes must stay aligned if a column is added or moved.
              iopRow.WrappedObject.Cells.Item(1).Range.Text = activity.Sequence.ToString()
              iopRow.WrappedObject.Cells.Item(2).Range.Text = activity.Description
              iopRow.WrappedObject.Cells.Item(3).Range.Text = If(activity.IsBooked, activity.BookedStartDate.Value.ToShortDateString(), String.Empty)
              iopRow.WrappedObject.Cells.Item(4).Range.Text = activity.ForecastedStartDate.ToShortDateString()
              iopRow.WrappedObject.Cells.Item(5).Range.Text = If(activity.HasStarted, activity.StartDate.Value.ToShortDateString(), String.Empty)
              iopRow.WrappedObject.Cells.Item(6).Range.Text = activity.ForecastedCompletionDate.ToShortDateString()
              ' Completion shows NaCompletionDisplay only for complete activities; an incomplete
              ' one gets an empty cell.
              iopRow.WrappedObject.Cells.Item(7).Range.Text = If(activity.IsComplete, activity.NaCompletionDisplay, String.Empty)
              iopRow.WrappedObject.Cells.Item(8).Range.Text = activity.ServiceProviderName
              iopRow.WrappedObject.Cells.Item(9).Range.Text = activity.ServiceCostCode
              iopRow.WrappedObject.Cells.Item(10).Range.Text = activity.ServiceTypeDescription
            End Using
          Next

        End Using
      End Using
      Return True
    Else
      Return False
    End If

  End Function

  Private Function TryPopulateWordBookmark_Search_ToDoReport(options As WordDocumentTemplateGenerationOptions, wordBookmark As Microsoft.Office.Interop.Word.Bookmark) As Boolean
    If TypeOf options IsNot SearchReportOptions And TypeOf options IsNot ToDoReportOptions Then
      Return False
    ElseIf wordBookmark.Name = "OSC_ReportTable" Then
      Using iopTables = ComWrapper.Wrap(wordBookmark.Range.Tables, Nothing)
        Using iopTable = ComWrapper.Wrap(iopTables.WrappedObject.Add(wordBookmark.Range, 1, 8), Nothing), iopTableFirstRow = ComWrapper.Wrap(iopTable.WrappedObject.Rows.First, Nothing)
          With iopTable.WrappedObject
            .Borders.Enable = 1
            .Range.Font.Name = "Calibri"
            .Rows.Alignment = Microsoft.Office.Interop.Word.WdRowAlignment.wdAlignRowCenter
            .Range.Font.Size = 10

            '# Add Columns 
            With .Columns
              ' Widths total 695 points: 50 + 160 + 160 + five columns of 65.
              .Item(1).Width = 50 '# Contract No
              .Item(2).Width = 160 '# Address 
              .Item(3).Width = 160 '# Description
              .Item(4).Width = 65 '# booked Start
              .Item(5).Width = 65 '# Forecasted Start
              .Item(6).Width = 65 '# Start
              .Item(7).Width = 65 '# Forecasted Completion
              .Item(8).Width = 65 '# Completion
            End With
          End With

          '# Add header row
          With iopTableFirstRow.WrappedObject.Cells
            .Item(1).Range.Text = "Contract No"
            .Item(2).Range.Text = "Address"
            .Item(3).Range.Text = "Description"
            .Item(4).Range.Text = "Booked Start"
            .Item(5).Range.Text = "Forecasted Start"
            .Item(6).Range.Text = "Start"
            .Item(7).Range.Text = "Forecasted Completion"
            .Item(8).Range.Text = "Completion"
          End With

          '# Add the results
          Dim activities As IEnumerable(Of Activity) = Nothing

          ' Activities stays Nothing when neither type applies, and then only the header row is
          ' written.
          If TypeOf options Is SearchReportOptions Then
            activities = DirectCast(options, SearchReportOptions).Activities
          End If

          If TypeOf options Is ToDoReportOptions Then
            activities = DirectCast(options, ToDoReportOptions).Activities
          End If

          If activities IsNot Nothing Then
            For Each activity As Activity In activities
              ' Activities that are not a JobActivity still get a row, with contract number and
              ' address left empty.
              Dim wkJobActivity As JobActivity = TryCast(activity, JobActivity)
              Using iopRow = ComWrapper.Wrap(iopTable.WrappedObject.Rows.Add, Nothing)
                iopRow.WrappedObject.Cells.Item(1).Range.Text = If(wkJobActivity Is Nothing, String.Empty, wkJobActivity.JobContractNo)
                iopRow.WrappedObject.Cells.Item(2).Range.Text = If(wkJobActivity Is Nothing, String.Empty, wkJobActivity.Job.SingleLineAddress)
                iopRow.WrappedObject.Cells.Item(3).Range.Text = activity.Description
                iopRow.WrappedObject.Cells.Item(4).Range.Text = If(activity.IsBooked, activity.BookedStartDate.Value.ToShortDateString(), String.Empty)
                iopRow.WrappedObject.Cells.Item(5).Range.Text = activity.ForecastedStartDate.ToShortDateString()
                iopRow.WrappedObject.Cells.Item(6).Range.Text = If(activity.HasStarted, activity.StartDate.Value.ToShortDateString(), String.Empty)
                iopRow.WrappedObject.Cells.Item(7).Range.Text = activity.ForecastedCompletionDate.ToShortDateString()
                iopRow.WrappedObject.Cells.Item(8).Range.Text = If(activity.IsComplete, activity.NaCompletionDisplay, String.Empty)
              End Using
            Next
          End If

        End Using
      End Using

      Return True
    End If

    Return False
  End Function

  ''' <summary>
  ''' Fills OSC_ActivityTable for WorkReleaseOptions with one row per JobActivity. It uses the same
  ''' scheme as the bulk defect table, starting from one cell and appending columns, but contract,
  ''' address and description are the fixed columns.
  ''' </summary>
  Private Function TryPopulateWordBookmark_WorkRelease(options As WordDocumentTemplateGenerationOptions, wordBookmark As Microsoft.Office.Interop.Word.Bookmark) As Boolean
    If TypeOf options IsNot WorkReleaseOptions Then
      Return False
    ElseIf wordBookmark.Name = "OSC_ActivityTable" Then
      Dim workReleaseOptions As WorkReleaseOptions = DirectCast(options, WorkReleaseOptions)

      Using iopTables = ComWrapper.Wrap(wordBookmark.Range.Tables, Nothing)
        Using iopTable = ComWrapper.Wrap(iopTables.WrappedObject.Add(wordBookmark.Range, 1, 1), Nothing), iopTableFirstRow = ComWrapper.Wrap(iopTable.WrappedObject.Rows.First, Nothing)
          With iopTable.WrappedObject
            .Borders.Enable = 1
            .Range.Font.Name = "Calibri"
            .Rows.Alignment = Microsoft.Office.Interop.Word.WdRowAlignment.wdAlignRowCenter
            .Range.Font.Size = 10
          End With

          '# Add Columns
          iopTable.WrappedObject.Columns.First.Width = 65 '# Contract No
          Dim oContractNoColumn = iopTable.WrappedObject.Columns.First
          Dim oJobAddressColumn = iopTable.WrappedObject.Columns.Add
          Dim oDescriptionColumn = iopTable.WrappedObject.Columns.Add
          ' Defect detail, action and location each depend on their own flag. They are filled only
          ' for rows whose activity is a DefectActivity, and other job activities get no text in
          ' those cells.
          Dim oDefectDetailCol As Microsoft.Office.Interop.Word.Column = If(Not workReleaseOptions.ShowDefectDetail, Nothing, iopTable.WrappedObject.Columns.Add)
          Dim oDefectActionCol As Microsoft.Office.Interop.Word.Column = If(Not workReleaseOptions.ShowDefectAction, Nothing, iopTable.WrappedObject.Columns.Add)
          Dim oDefectLocationActionCol As Microsoft.Office.Interop.Word.Column = If(Not workReleaseOptions.ShowDefectLocation, Nothing, iopTable.WrappedObject.Columns.Add)
          Dim oBookednCol As Microsoft.Office.Interop.Word.Column = If(Not workReleaseOptions.ShowBookedColumn, Nothing, iopTable.WrappedObject.Columns.Add)
          Dim oForecastedStartColumn As Microsoft.Office.Interop.Word.Column = If(Not workReleaseOptions.ShowForecastedStartColumn, Nothing, iopTable.WrappedObject.Columns.Add)
          Dim oStartColumn As Microsoft.Office.Interop.Word.Column = If(Not workReleaseOptions.ShowStartColumn, Nothing, iopTable.WrappedObject.Columns.Add)
          Dim oForecastedCompletionColumn As Microsoft.Office.Interop.Word.Column = If(Not workReleaseOptions.ShowForecastedCompletionColumn, Nothing, iopTable.WrappedObject.Columns.Add)
          Dim oBookedCompletionColumn As Microsoft.Office.Interop.Word.Column = If(Not workReleaseOptions.ShowBookedCompletionColumn, Nothing, iopTable.WrappedObject.Columns.Add)
          Dim oCompleteColumn As Microsoft.Office.Interop.Word.Column = If(Not workReleaseOptions.ShowCompletionColumn, Nothing, iopTable.WrappedObject.Columns.Add)
          Dim oUserColumn As Microsoft.Office.Interop.Word.Column = If(Not workReleaseOptions.ShowContactNameAndContactInfoColumn, Nothing, iopTable.WrappedObject.Columns.Add)
          Dim oWorkPrimaryCommunicationValueColumn As Microsoft.Office.Interop.Word.Column = If(Not workReleaseOptions.ShowContactNameAndContactInfoColumn, Nothing, iopTable.WrappedObject.Columns.Add)

          '# Populate Header Row
          With iopTableFirstRow.WrappedObject
            .Cells(oContractNoColumn.Index).Range.Text = "Contract No"
            ' Fixed columns total 375 points (50, 165 and 160) before any optional columns, whose
            ' widths are left as added.
            oContractNoColumn.Width = 50
            .Cells(oJobAddressColumn.Index).Range.Text = "Address"
            oJobAddressColumn.Width = 165
            .Cells(oDescriptionColumn.Index).Range.Text = "Description"
            oDescriptionColumn.Width = 160
            If oDefectDetailCol IsNot Nothing Then .Cells(oDefectDetailCol.Index).Range.Text = "Defect Detail"
            If oDefectActionCol IsNot Nothing Then .Cells(oDefectActionCol.Index).Range.Text = "Defect Action"
            If oDefectLocationActionCol IsNot Nothing Then .Cells(oDefectLocationActionCol.Index).Range.Text = "Defect Location"
            If oBookednCol IsNot Nothing Then .Cells(oBookednCol.Index).Range.Text = "Booked"
            If oForecastedStartColumn IsNot Nothing Then .Cells(oForecastedStartColumn.Index).Range.Text = "Forecasted Start"
            If oStartColumn IsNot Nothing Then .Cells(oStartColumn.Index).Range.Text = "Start"
            If oForecastedCompletionColumn IsNot Nothing Then .Cells(oForecastedCompletionColumn.Index).Range.Text = "Forecasted Completion"
            If oBookedCompletionColumn IsNot Nothing Then .Cells(oBookedCompletionColumn.Index).Range.Text = "Booked Completion"
            If oCompleteColumn IsNot Nothing Then .Cells(oCompleteColumn.Index).Range.Text = "Completion"
            If oUserColumn IsNot Nothing Then .Cells(oUserColumn.Index).Range.Text = "Contact Name"
            If oWorkPrimaryCommunicationValueColumn IsNot Nothing Then .Cells(oWorkPrimaryCommunicationValueColumn.Index).Range.Text = "Contact Info"
          End With

          ' OfType skips activities that are not a JobActivity, so they produce no row at all,
          ' unlike in the search report.
          For Each jobActivity As JobActivity In workReleaseOptions.Activities.OfType(Of JobActivity)
            Using iopRow = ComWrapper.Wrap(iopTable.WrappedObject.Rows.Add, Nothing)
              Dim defectActivity As DefectActivity = TryCast(jobActivity, DefectActivity)

              iopRow.WrappedObject.Cells(oContractNoColumn.Index).Range.Text = jobActivity.JobContractNo
              iopRow.WrappedObject.Cells(oJobAddressColumn.Index).Range.Text = jobActivity.Job.SingleLineAddress
              ' The address becomes a hyperlink to JobAddressGoogleMapsUrl only when it has
              ' visible text.
              If Not String.IsNullOrWhiteSpace(jobActivity.Job.SingleLineAddress) Then
                iopRow.WrappedObject.Cells(oJobAddressColumn.Index).Range.Hyperlinks.Add(iopRow.WrappedObject.Cells(oJobAddressColumn.Index).Range, jobActivity.JobAddressGoogleMapsUrl)
              End If
              iopRow.WrappedObject.Cells(oDescriptionColumn.Index).Range.Text = jobActivity.Description
              ' Written in location, action, detail order, which differs from the column order;
              ' this works because each write uses that column's own Index.
              If oDefectLocationActionCol IsNot Nothing Then iopRow.WrappedObject.Cells(oDefectLocationActionCol.Index).Range.Text = If(defectActivity Is Nothing, Nothing, defectActivity.DefectLocationsCommaDelimited)
              If oDefectActionCol IsNot Nothing Then iopRow.WrappedObject.Cells(oDefectActionCol.Index).Range.Text = If(defectActivity Is Nothing, Nothing, defectActivity.DefectAction)
              If oDefectDetailCol IsNot Nothing Then iopRow.WrappedObject.Cells(oDefectDetailCol.Index).Range.Text = If(defectActivity Is Nothing, Nothing, defectActivity.DefectDetail)

              If oBookednCol IsNot Nothing Then iopRow.WrappedObject.Cells(oBookednCol.Index).Range.Text = If(jobActivity.IsBooked, jobActivity.BookedStartDate.Value.ToShortDateString(), String.Empty)
              If oForecastedStartColumn IsNot Nothing Then iopRow.WrappedObject.Cells(oForecastedStartColumn.Index).Range.Text = jobActivity.ForecastedStartDate.ToShortDateString
              If oStartColumn IsNot Nothing Then iopRow.WrappedObject.Cells(oStartColumn.Index).Range.Text = If(jobActivity.HasStarted, jobActivity.StartDate.Value.ToShortDateString(), String.Empty)
              If oForecastedCompletionColumn IsNot Nothing Then iopRow.WrappedObject.Cells(oForecastedCompletionColumn.Index).Range.Text = jobActivity.ForecastedCompletionDate.ToShortDateString
              If oBookedCompletionColumn IsNot Nothing Then iopRow.WrappedObject.Cells(oBookedCompletionColumn.Index).Range.Text = If(jobActivity.BookedCompletionDate.HasValue, jobActivity.BookedCompletionDate.Value.ToShortDateString(), String.Empty)
              If oCompleteColumn IsNot Nothing Then iopRow.WrappedObject.Cells(oCompleteColumn.Index).Range.Text = If(jobActivity.CompletionDate.HasValue, jobActivity.CompletionDate.Value.ToShortDateString(), String.Empty)
              If oUserColumn IsNot Nothing Then iopRow.WrappedObject.Cells(oUserColumn.Index).Range.Text = jobActivity.UserFullName
              If oWorkPrimaryCommunicationValueColumn IsNot Nothing Then iopRow.WrappedObject.Cells(oWorkPrimaryCommunicationValueColumn.Index).Range.Text = If(jobActivity.User Is Nothing, String.Empty, jobActivity.User.WorkPrimaryCommunicationValue)
            End Using
          Next

        End Using
      End Using

      Return True
    Else
      Return False
    End If

  End Function

#Region " System Template Shared Retrievers "
  ''' <summary>
  ''' Loads the defect report template by its system code.
  ''' </summary>
  Public Shared Function GetDefectReportTemplate(defectReportOptions As DefectReportOptions) As WordSystemDocumentTemplate
    Return LoadSystemWordTemplate(DEFECT_REPORT_SYSTEM_CODE)
  End Function

  ''' <summary>
  ''' Chooses the pre- or post-handover template from the category type of options.Activity.
  ''' Activity must be a DefectActivity or the DirectCast throws, and any other category type raises
  ''' NotImplementedException.
  ''' </summary>
  Public Shared Function GetDefectWorkReleaseTemplate(defectWorkReleaseOptions As WordDocumentTemplateGenerationOptions) As WordSystemDocumentTemplate
    Dim activity As DefectActivity = DirectCast(defectWorkReleaseOptions.Activity, DefectActivity)
    Dim systemDocumentTemplate As String

    Select Case activity.DefectCategory.Type
      Case DefectCategory.DefectCategoryTypeEnum.PreHandover
        systemDocumentTemplate = PRE_HANDOVER_DEFECT_WORK_RELEASE_SYSTEM_CODE
      Case DefectCategory.DefectCategoryTypeEnum.PostHandover
        systemDocumentTemplate = POST_HANDOVER_DEFECT_WORK_RELEASE_SYSTEM_CODE
      Case Else
        Throw New NotImplementedException("Defect Category value of " & activity.DefectCategory.Type.ToString & " does not have a Correspondance template")
    End Select

    Return LoadSystemWordTemplate(systemDocumentTemplate)
  End Function

  Public Shared Function GetJobReportTemplate(jobReportOptions As WordDocumentTemplateGenerationOptions) As WordSystemDocumentTemplate
    Return LoadSystemWordTemplate(JOB_REPORT_SYSTEM_CODE)
  End Function

  Public Shared Function GetSearchReportTemplate(searchReportOptions As SearchReportOptions) As WordSystemDocumentTemplate
    Return LoadSystemWordTemplate(SEARCH_REPORT_SYSTEM_CODE)
  End Function

  Public Shared Function GetExtentionOfTimeTemplate() As WordSystemDocumentTemplate
    Return LoadSystemWordTemplate(EXTENSION_OF_TIME_SYSTEM_CODE)
  End Function

  Public Shared Function GetNonReportableDelayTemplate() As WordSystemDocumentTemplate
    Return LoadSystemWordTemplate(NON_REPORTABLE_DELAY_SYSTEM_CODE)
  End Function

  Public Shared Function GetToDoReportTemplate(toDoReportOptions As ToDoReportOptions) As WordSystemDocumentTemplate
    Return LoadSystemWordTemplate(TODO_REPORT_SYSTEM_CODE)
  End Function

  Public Shared Function GetInspectionReportTemplate() As WordSystemDocumentTemplate
    Return LoadSystemWordTemplate(INSPECTION_REPORT_SYSTEM_CODE)
  End Function

  ''' <summary>
  ''' IsJobWorkRelease selects the job template; otherwise the service provider template is loaded.
  ''' </summary>
  Public Shared Function GetWorkReleaseTemplate(workReleaseOptions As WorkReleaseOptions) As WordSystemDocumentTemplate
    If workReleaseOptions.IsJobWorkRelease Then
      Return LoadSystemWordTemplate(JOB_WORK_RELEASE_SYSTEM_CODE)
    Else
      Return LoadSystemWordTemplate(SERVICE_PROVIDER_WORK_RELEASE_SYSTEM_CODE)
    End If
  End Function
  Public Shared Function GetWorkRescheduleTemplate() As WordSystemDocumentTemplate
    Return LoadSystemWordTemplate(WORK_RECHEDULE_RELEASE_SYSTEM_CODE)
  End Function

  Public Shared Function GetBulkDefectWorkReleaseTemplate(defectWorkReleaseOptions As WorkReleaseOptions) As WordSystemDocumentTemplate
    ' Uses the post-handover bulk template only when every defect activity's category is
    ' post-handover, so one pre-handover defect selects the pre-handover code. All returns True
    ' for an empty sequence, so options with no DefectActivity elements get the post-handover
    ' code.
    Return LoadSystemWordTemplate(If(defectWorkReleaseOptions.Activities.OfType(Of DefectActivity).Select(Function(da) da.DefectCategory).All(Function(dc) dc.Type = DefectCategory.DefectCategoryTypeEnum.PostHandover), POST_HANDOVER_BULK_DEFECT_WORK_RELEASE_SYSTEM_CODE, PRE_HANDOVER_BULK_DEFECT_WORK_RELEASE_SYSTEM_CODE))
  End Function
#End Region

  ''' <summary>
  ''' Records a feature-use entry for the job, to-do and search report codes, with the current
  ''' user's name or Nothing when nobody is logged in, then generates through the base unchanged.
  ''' </summary>
  Public Overrides Function GenerateDocument(options As DocumentTemplateGenerationOptions, nonDefaultDocumentDescriptionRetriever As Func(Of String, String)) As DocumentTemplateGeneratedDocument
    If String.Equals(Me.SystemCode, JOB_REPORT_SYSTEM_CODE) _
    Or String.Equals(Me.SystemCode, TODO_REPORT_SYSTEM_CODE) _
    Or String.Equals(Me.SystemCode, SEARCH_REPORT_SYSTEM_CODE) Then
      FeatureUseLog.LogFeatureUsed("System Template: " & Me.SystemCode, User.CurrentlyLoggedInUser?.FullName)
    End If

    Return MyBase.GenerateDocument(options, nonDefaultDocumentDescriptionRetriever)
  End Function

  ''' <summary>
  ''' Casts the loaded template to this class; DirectCast throws InvalidCastException if the
  ''' template for the code is of another type.
  ''' </summary>
  Private Shared Function LoadSystemWordTemplate(systemCode As String) As WordSystemDocumentTemplate
    Return DirectCast(DocumentTemplate.LoadSystemTemplate(systemCode), WordSystemDocumentTemplate)
  End Function
End Class
