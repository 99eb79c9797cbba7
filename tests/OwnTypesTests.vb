''' <summary>
''' Document containers, executive workflow report rows and inspections, through src's own classes.
''' </summary>
Public Class OwnTypesTests

    ''' <summary>An inspection question as loaded from its table (no database: rows from a DataTable).</summary>
    Private Shared Function LoadQuestion(name As String, documentDirectoryNumber As Integer) As Inspections.InspectionQuestion
        ' Builds an in-memory table whose column names and types match what the question load
        ' builder reads. The question then takes the same load path as one read from the database,
        ' and its key and directory number come from the row instead of from defaults.
        Dim table As New DataTable()
        table.Columns.Add("InspectionQuestionID", GetType(Guid))
        table.Columns.Add("CreatesDefect", GetType(Boolean))
        table.Columns.Add("Name", GetType(String))
        table.Columns.Add("DocumentDirectoryNumber", GetType(Integer))
        table.Columns.Add("RequiresDetail", GetType(Integer))
        table.Columns.Add("RequiresPhoto", GetType(Integer))
        ' A single row: a fresh key, no defect, the given name and directory number, and 0 for
        ' both requirement columns, which are typed Integer here rather than Boolean.
        table.Rows.Add(Guid.NewGuid(), False, name, documentDirectoryNumber, 0, 0)
        ' The service-type dictionary is empty, and the table has no service-type column. Single()
        ' throws unless the builder yields exactly one question, so one row must give one entity.
        Return Inspections.InspectionQuestion.GetLoadBuilder(New Dictionary(Of Guid, ServiceType)).Load(table.CreateDataReader()).Single()
    End Function

    <Fact>
    Public Sub DocumentContainer_ViewShowsItsDocuments_AndPathsFallUnderItsDirectory()
        ' A new container holds its documents in memory; a view of it shows them without a query.
        Dim question As New Inspections.InspectionQuestion With {.Name = "Roof"}
        ' The document is added straight into the question's in-memory collection; nothing is
        ' saved or queried.
        Dim photo As New Document With {.Description = "Ridge capping"}
        question.Documents.Add(photo)
        ' The question is passed as its own container. The Assert.Same below requires the view to
        ' hand back the very same collection instance, not a copy.
        Dim view = question.GetSingleContainerView(question)

        Assert.Same(question.Documents, view.Documents)
        Assert.Contains(photo, view.Documents.Cast(Of Document)())
        ' This id is also the file-name prefix expected in the path check at the end of the test.
        Assert.Equal("IQDoc", view.DocumentContainerId)
        ' The expected format is "Documents for <type name> [<Name>]", with the question's Name in
        ' square brackets.
        Assert.Equal("Documents for InspectionQuestion [Roof]", view.DocumentContainerDescription)
        Assert.True(view.ContainsPrimaryContainersView)
        Assert.True(view.DoesDocumentContainerHaveDocuments())

        ' A loaded container's documents go under Docs\<prefix><padded directory number>.
        Dim loaded = LoadQuestion("Gutters", 42)
        ' The directory number is padded to five digits after the prefix: 42 becomes "IQ00042".
        ' Path.Combine supplies the platform's separator, so the expectation holds on any OS.
        Dim directory = IO.Path.Combine("Docs", "IQ00042")
        Assert.Equal(directory, loaded.GetDocumentDirectory())
        ' CalculatePath is given a description, an extension that includes its dot, and the loaded
        ' container whose directory was checked just above.
        Dim documentPath = Document.CalculatePath("Downpipe", ".pdf", loaded)
        Assert.Equal(directory, IO.Path.GetDirectoryName(documentPath))
        ' The file name must be the container id, the description in parentheses, a run of exactly
        ' seventeen digits, then the extension unchanged. The pattern is anchored at both ends, so
        ' nothing else may appear.
        Assert.Matches("^IQDoc \(Downpipe\) \d{17}\.pdf$", IO.Path.GetFileName(documentPath))
    End Sub

    ''' <summary>A report column whose value is the length of the job's contract number.</summary>
    Private Class NameLengthColumn
        Inherits ExecutiveReportColumn

        Public Overrides ReadOnly Property FunctionName As String
            Get
                Return "Name length"
            End Get
        End Property

        ''' <summary>
        ''' Auto-property that nothing in these tests sets, so it keeps the enum's default value.
        ''' </summary>
        Public Overrides Property NumberOutputFormat As IFunctionOutputFormat.NumberOutputFormatEnum

        ''' <summary>
        ''' The clone is a fresh column with default settings; ShowAverage and ShowSubTotal are not
        ''' copied onto it.
        ''' </summary>
        Protected Overrides Function CloneInternal() As ExecutiveReportColumn
            Return New NameLengthColumn()
        End Function

        ''' <summary>
        ''' Nothing means there is no precision error to report for this column.
        ''' </summary>
        Public Overrides Function GetNumberPrecisionError() As String
            Return Nothing
        End Function

        ''' <summary>
        ''' Both return-type members give Decimal, matching the CDec in GetValue, so the statistics
        ''' below compare as Decimal values such as 4D.
        ''' </summary>
        Public Overrides Function GetReturnType() As Type
            Return GetType(Decimal)
        End Function

        Public Overrides Function ReturnType() As Type
            Return GetType(Decimal)
        End Function

        ''' <summary>
        ''' The value is the contract number's character count: "J100" gives 4D. Any workflow that
        ''' is not a Job makes the DirectCast throw InvalidCastException.
        ''' </summary>
        Public Overrides Function GetValue(workflow As Workflow) As Object
            Return CDec(DirectCast(workflow, Job).ContractNo.Length)
        End Function
    End Class

    <Fact>
    Public Sub ExecutiveWorkflowReportRows_AddOneStatisticRowPerStatistic_AndCalculateThem()
        ' The two flags on the column decide which statistic rows the grouping appends after the
        ' data rows.
        Dim column As New NameLengthColumn With {.ShowAverage = True, .ShowSubTotal = True}
        Dim wrapper As New ExecutiveReportColumnWrapper(column)
        ' The contract numbers have lengths 2, 4 and 6.
        Dim workflows As Workflow() = {New Job With {.ContractNo = "J1"},
                                       New Job With {.ContractNo = "J100"},
                                       New Job With {.ContractNo = "J10000"}}

        ' An empty filter sequence, so every workflow becomes a data row.
        Dim rows As New ExecutiveWorkflowReportRowsGrouping(workflows, Enumerable.Empty(Of WorkflowColumnFilter)(), {wrapper})

        ' Three data rows, then the Average and SubTotal rows.
        Assert.Equal(3, rows.InternalCount)
        ' Count includes the statistic rows: 3 data rows plus Average and SubTotal gives 5.
        ' InternalCount covers only the data rows.
        Assert.Equal(5, rows.Count)
        ' The statistic rows come after the data rows, at indexes 3 and 4.
        Assert.IsType(Of WorkflowReportStatisticRow)(rows(3))
        Assert.IsType(Of WorkflowReportStatisticRow)(rows(4))
        ' Average of the lengths: (2 + 4 + 6) / 3 = 4.
        Assert.Equal(4D, rows.CalculateStatisticForColumn(wrapper, WorkflowReportStatisticRow.StatisticType.Average))
        ' Subtotal of the lengths: 2 + 4 + 6 = 12.
        Assert.Equal(12D, rows.CalculateStatisticForColumn(wrapper, WorkflowReportStatisticRow.StatisticType.SubTotal))
        ' A column that shows no statistics gives 0.
        Dim plain As New ExecutiveReportColumnWrapper(New NameLengthColumn())
        ' A fresh column has neither flag set, so its average comes back as 0 even though the same
        ' data rows would give 4.
        Assert.Equal(0D, rows.CalculateStatisticForColumn(plain, WorkflowReportStatisticRow.StatisticType.Average))
    End Sub

    <Fact>
    Public Sub ExecutiveWorkflowReportRows_KeepOnlyTheWorkflowsMeetingTheActiveColumnFilters()
        ' Only the subtotal is enabled here; it is the statistic checked after filtering.
        Dim column As New NameLengthColumn With {.ShowSubTotal = True}
        Dim wrapper As New ExecutiveReportColumnWrapper(column)
        Dim workflows As Workflow() = {New Job With {.ContractNo = "J1"},
                                       New Job With {.ContractNo = "J100"},
                                       New Job With {.ContractNo = "J10000"}}
        ' A number column gets a number filter: contract numbers longer than 3.
        Dim filter As New WorkflowColumnFilter With {.ExecutiveReportColumn = column}
        ' The filter's state is created from its column. The cast relies on the column's Decimal
        ' return type producing a number filter state; any other state type would make DirectCast
        ' throw.
        Dim state = DirectCast(filter.ColumnFilterState, ExecutiveReportColumnNumberFilterState)
        state.FilterOption = ExecutiveReportColumnNumberFilterState.NumberFilterOptionEnum.GreaterThan
        ' Greater than 3 drops "J1" (length 2) and keeps "J100" (4) and "J10000" (6).
        state.PrimaryNumber = 3

        Dim filtered As New ExecutiveWorkflowReportRowsGrouping(workflows, {filter}, {wrapper})
        Assert.Equal(2, filtered.InternalCount)
        ' The subtotal covers only the rows that passed the filter: 4 + 6 = 10.
        Assert.Equal(10D, filtered.CalculateStatisticForColumn(wrapper, WorkflowReportStatisticRow.StatisticType.SubTotal))

        ' An inactive filter lets every workflow through.
        filter.Active = False
        ' The same filter object, with its GreaterThan 3 state still set, no longer removes
        ' anything once it is inactive.
        Assert.Equal(3, New ExecutiveWorkflowReportRowsGrouping(workflows, {filter}, {wrapper}).InternalCount)
    End Sub

    <Fact>
    Public Sub Inspection_CreatedFromTemplate_CountsItsAnswers_AndIsCompleted()
        ' A job with no locations: the template's questions (read from the database) are not needed.
        Dim job As New Job()
        Dim template As New Inspections.InspectionTemplate With {.Name = "Handover"}
        Dim inspector As New User With {.FirstName = "Ivy", .LastName = "Inspector"}

        ' The last argument is Nothing. The inspection takes its Name from the template and keeps
        ' the given user.
        Dim inspection As New Inspections.Inspection(job, template, inspector, Nothing)

        Assert.Equal("Handover", inspection.Name)
        Assert.Same(inspector, inspection.User)
        ' The job has no locations, so the constructor creates no inspection locations.
        Assert.Empty(inspection.InspectionLocations)

        ' A location with answers, as the constructor builds one for each job location.
        Dim kitchen As New Inspections.InspectionLocation(inspection, New Location With {.Name = "Kitchen"})
        ' The question creates defects, but its answer is still Unanswered, so it must not yet
        ' count as responded or produce a defect.
        Dim leaks As New Inspections.InspectionAnswer With {
            .InspectionQuestion = New Inspections.InspectionQuestion With {.Name = "Leaks", .CreatesDefect = True},
            .InspectionLocation = kitchen, .Response = Inspections.InspectionQuestionResponseEnum.Unanswered}
        ' This answer is Yes to a question that creates no defect: it counts as responded and
        ' never yields a defect.
        Dim paint As New Inspections.InspectionAnswer With {
            .InspectionQuestion = New Inspections.InspectionQuestion With {.Name = "Paint"},
            .InspectionLocation = kitchen, .Response = Inspections.InspectionQuestionResponseEnum.Yes, .Sequence = 1}
        ' The location is added to the inspection only after both answers are in it, so the counts
        ' below see both.
        kitchen.InspectionAnswers.Add(leaks)
        kitchen.InspectionAnswers.Add(paint)
        inspection.InspectionLocations.Add(kitchen)

        ' Unanswered answers are not counted as responded.
        Assert.Equal(2, inspection.AnswerCountDenormalised)
        ' Only the Yes answer counts as responded: 1.
        Assert.Equal(1, inspection.RespondedAnswerCountDenormalised)
        ' The defect question is unanswered and the answered one creates no defects, so the list
        ' is empty.
        Assert.Empty(inspection.GetAnswersThatWillCreateDefects())

        ' A No on the defect question raises the responded count to 2 and makes that answer the
        ' only one that will create a defect.
        leaks.Response = Inspections.InspectionQuestionResponseEnum.No
        Assert.Equal(2, inspection.RespondedAnswerCountDenormalised)
        Assert.Equal({leaks}, inspection.GetAnswersThatWillCreateDefects())

        ' Completion takes the completing user, a signature string and the sign-off name.
        inspection.CompleteInspection(inspector, "<svg/>", "Ivy Inspector")

        Assert.True(inspection.Complete)
        Assert.Same(inspector, inspection.CompletedByUser)
        ' Only the presence of a completion time is checked, not its value.
        Assert.True(inspection.CompletedOn.HasValue)
        Assert.Equal("Ivy Inspector", inspection.SignOffName)
    End Sub

    <Fact>
    Public Sub InspectionQuestion_LocationsAreFoundThroughItsLinkTable()
        ' The late load of a question's locations (an inspection made from a template asks them per job location).
        Dim question = LoadQuestion("Gutters", 42)
        ' The load options carry the question, and the filter built from them holds both the SQL
        ' fragment and its parameters.
        Dim filter = New LocationLoadOptions With {.InspectionQuestionToLoadFor = question}.GetFilterTableSql()
        ' The join runs through the InspectionQuestionLocation link table. The parameter's name
        ' after the @ is not checked.
        Assert.Contains(".LocationID = InspectionQuestionLocation.LocationID AND InspectionQuestionLocation.InspectionQuestionID = @", filter.SqlString)
        ' Exactly one parameter is expected, and its value is the question's key.
        Assert.Equal(question.PrimaryKey, filter.SqlParameters.Single().Value)
    End Sub

    <Fact>
    Public Sub OfflineSyncEvent_StepsToRunWait_AndTheOthersAreSkipped()
        ' Only the upload flag is set; file filters and downloading are left off.
        Dim syncEvent As New OfflineSyncEvent With {.UploadData = True}

        ' Uploading data runs steps 1 and 2; with no file filters and no download the rest are skipped.
        Assert.Equal(OfflineSyncStatusEnum.Waiting, syncEvent.Step01.Status)
        Assert.Equal(OfflineSyncStatusEnum.Waiting, syncEvent.Step02.Status)
        Assert.Equal(OfflineSyncStatusEnum.Skipped, syncEvent.Step06.Status)
        Assert.Equal(OfflineSyncStatusEnum.Skipped, syncEvent.Step10.Status)

        ' Setting the download flag after construction changes Step06's status on the next read,
        ' so the step statuses follow the current flags.
        syncEvent.DownloadData = True
        Assert.Equal(OfflineSyncStatusEnum.Waiting, syncEvent.Step06.Status)
    End Sub

    <Fact>
    Public Sub DocumentTemplate_KindFollowsTheTemplateFileExtension()
        ' An upper-case extension behind a full path still yields a Word template, so this factory
        ' matches extensions regardless of case, unlike the checks at the end of the test.
        Assert.IsType(Of WordDocumentTemplate)(DocumentTemplate.GetNewDocumentTemplateInstance("C:\Templates\Letter.DOTX", Nothing))
        Assert.IsType(Of ExcelDocumentTemplate)(DocumentTemplate.GetNewDocumentTemplateInstance("Claim.xltm", Nothing))
        Assert.IsType(Of OutlookDocumentTemplate)(DocumentTemplate.GetNewDocumentTemplateInstance("Notice.oft", Nothing))
        ' An extension that is not a Word, Excel or Outlook template yields the simple template.
        Assert.IsType(Of SimpleDocumentTemplate)(DocumentTemplate.GetNewDocumentTemplateInstance("Plan.pdf", Nothing))
        ' The extension checks do not lower-case what they are given.
        Assert.True(DocumentTemplate.ValidExcelExtension(".xlsx"))
        Assert.True(DocumentTemplate.ValidDocumentExtension(".docx"))
        ' The same extension in upper case fails, because the check is case-sensitive.
        Assert.False(DocumentTemplate.ValidDocumentExtension(".DOCX"))
    End Sub

    <Fact>
    Public Sub DefectCategories_AFailedReloadLeavesTheCategoriesAlreadyLoaded()
        ' Sets up DefectCategory's column descriptors so the DatabaseColumnName values read below
        ' are available.
        BusinessEntityBase.DefineColumnProperties(GetType(DefectCategory))
        Dim categories As New DataTable
        categories.Columns.Add(DefectCategory.DefectCategoryIDDescriptor.DatabaseColumnName, GetType(Guid))
        categories.Columns.Add(DefectCategory.NameDescriptor.DatabaseColumnName, GetType(String))
        categories.Columns.Add(DefectCategory.IsDefaultNewDescriptor.DatabaseColumnName, GetType(Boolean))
        ' One category, flagged as the default for new defects; it is the one the final assertion
        ' looks up.
        categories.Rows.Add(Guid.NewGuid(), "Paint", True)
        ' The first load succeeds and fills the categories from this row.
        SqlTests.LoadFrom({categories}, Function(conn, trans) DefectCategory.Load(conn, trans, True))

        ' The reload fails on the database; the cache must not be left empty for the calls that follow.
        Assert.Throws(Of InvalidOperationException)(Sub() SqlTests.LoadFrom({categories}, Function(conn, trans) DefectCategory.Load(conn, trans, True), failure:=New InvalidOperationException("The server went away.")))

        ' The ?. turns a missing default category into Nothing, so an emptied cache fails the
        ' Equal assertion rather than throwing NullReferenceException.
        Assert.Equal("Paint", DefectCategory.GetDefaultNewDefectCategory()?.Name)
    End Sub

    <Fact>
    Public Sub DocumentHistoricFile_AVersionWithNoRecordedCreatorStillLoads()
        Dim versions As New DataTable
        versions.Columns.Add(DocumentHistoricFile.HistoricFileIDDescriptor.DatabaseColumnName, GetType(Guid))
        versions.Columns.Add(DocumentHistoricFile.VersionDescriptor.DatabaseColumnName, GetType(Integer))
        versions.Columns.Add(DocumentHistoricFile.OnSitePathDescriptor.DatabaseColumnName, GetType(String))
        versions.Columns.Add(DocumentHistoricFile.CreatedByDescriptor.DatabaseColumnName, GetType(String))
        ' DBNull in the creator column is the case under test; the on-site path is an ordinary
        ' relative string.
        versions.Rows.Add(Guid.NewGuid(), 1, "Docs\JB00001\Plan.pdf", DBNull.Value)

        ' A new, unsaved Document is passed as the owner of the loaded versions.
        Dim loaded = SqlTests.LoadFrom({versions}, Function(conn, trans) DocumentHistoricFile.Load(New Document, conn, trans))

        Assert.Equal(1, loaded.Single().Version)
        ' A DBNull creator loads as Nothing instead of failing the load.
        Assert.Null(loaded.Single().CreatedBy)
    End Sub

    <Fact>
    Public Sub SystemControls_LoadTheirLabelTooltipAndOfflineSetting()
        ' Collects the text of each command the load sends.
        Dim sql As New List(Of String)
        ' An empty result table: no controls are read, and only the SELECT text matters.
        SqlTests.LoadFrom({New DataTable}, Function(conn, trans) SystemControl.Load(conn, trans), sql)

        ' Single() requires the load to send exactly one command.
        Dim selected = sql.Single()
        ' Column names are expected in square brackets, so a match on a column name alone would
        ' not pass.
        Assert.Contains("[" & CustomisableControl.LabelDescriptor.DatabaseColumnName & "]", selected)
        Assert.Contains("[" & CustomisableControl.TooltipDescriptor.DatabaseColumnName & "]", selected)
        Assert.Contains("[" & CustomisableControl.IsEditableOfflineDescriptor.DatabaseColumnName & "]", selected)
    End Sub

    <Fact>
    Public Sub ClientWorkflow_LoadedConvertedWorkflowSavesItsConvertedJobBack()
        Dim client As New Client
        Dim jobID = Guid.NewGuid()
        Dim rows As New DataTable
        rows.Columns.Add(ContactWorkflow.WorkflowIDDescriptor.DatabaseColumnName, GetType(Guid))
        rows.Columns.Add(ClientWorkflow.ClientDescriptor.DatabaseColumnName, GetType(Guid))
        rows.Columns.Add(ClientWorkflow.ConvertedJobDescriptor.DatabaseColumnName, GetType(Guid))
        ' The converted-job column holds an ID for which no Job object exists anywhere in the
        ' test.
        rows.Rows.Add(Guid.NewGuid(), client.PrimaryKey, jobID)
        ' The dictionary maps the client's key to the client, so the row's client column resolves
        ' to that instance.
        Dim builder = SqlTests.LoadFrom({New DataTable}, Function(conn, trans) ClientWorkflow.GetLoadBuilder(New Dictionary(Of Guid, Client) From {{client.PrimaryKey, client}}, conn, trans))
        Dim loaded = builder.Load(rows.CreateDataReader()).Single()
        loaded.GatewayProblem = "Timed out"
        ' As after the late load of the detailed description, which the save reads (it needs a server).
        GetType(ContactWorkflow).GetField("m_IsDetailedDescriptionInitialised", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).SetValue(loaded, True)
        ' GetSaveBuilder is non-public and reached by name; a rename makes Invoke fail on Nothing.
        Dim getSaveBuilder = GetType(ClientWorkflow).GetMethod("GetSaveBuilder", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance)
        ' The lambda builds a fresh save builder on each call, so the second call reflects
        ' ConvertedJob as it is then. The parameter name is "@" plus the column name.
        Dim savedJobID = Function() DirectCast(getSaveBuilder.Invoke(loaded, Nothing), SqlBuilder).GetCommand(ClientWorkflow.CLIENT_WORKFLOW_DATABASE_TABLE).Parameters("@" & ClientWorkflow.ConvertedJobDescriptor.DatabaseColumnName).Value
        ' With no Job object loaded, the save writes back the ID read from the row.
        Assert.Equal(jobID, savedJobID())
        ' A job set on it takes the place of the one read.
        Dim job As New Job With {.AllowWorkflowStatusRecalculation = False}
        loaded.ConvertedJob = job
        ' Once a Job is assigned, the saved value is that job's ID rather than the ID from the
        ' row.
        Assert.Equal(job.JobID, savedJobID())
    End Sub

    <Fact>
    Public Sub UserPermissionGroups_LoadReadsTheirPermissionsFromTheDatabase()
        Dim users As New List(Of User) From {New User With {.FirstName = "Ann", .LastName = "Lee"}}
        Dim sql As New List(Of String)
        ' The read fails at the database; what matters is that it was made.
        Assert.Throws(Of InvalidOperationException)(Sub() SqlTests.LoadFrom({New DataTable}, Function(conn, trans)
                                                                                               UserPermissionGroup.Load(users, conn, trans)
                                                                                               Return 0
                                                                                           End Function, sql, New InvalidOperationException("The server went away.")))
        ' The \s after the table name keeps the match from passing on a longer table name that
        ' merely starts with it.
        Assert.Matches("FROM " & UserPermissionGroup.USER_PERMISSION_REFERENCE_TABLE & "\s", sql.Single())
    End Sub

End Class
