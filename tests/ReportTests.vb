''' <summary>
''' Executive reports, the system-function catalogue, custom-field filters and the inspection report,
''' from the test's in-memory jobs and entities.
''' </summary>
Public Class ReportTests

    Private Shared Function JobIn(suburb As String, contractValue As Decimal) As Job
        ' Set as a load sets them: outside loading the value setter reads the GST rate from the database.
        Dim job As New Job
        job.BeginLoadEntity()
        job.ContractValueExGST = contractValue
        job.EndLoadEntity()
        job.Address.Suburb = suburb
        Return job
    End Function

    <Fact>
    Public Sub GroupedReportShowsAHeaderAndStatisticsPerGroup()
        Dim report As New ExecutiveWorkflowReport(ExecutiveWorkflowReport.ExecutiveWorkflowReportType.Job)
        Dim suburb As New ExecutiveReportColumnCustom With {.ParentReport = report, .Function = New SystemFunction("Suburb", "", "Job_SiteSuburb", Nothing)}
        Dim value As New ExecutiveReportColumnCustom With {.ParentReport = report, .Function = New SystemFunction("Value", "", "Job_ContractValueExGST", Nothing), .ShowSubTotal = True}
        Dim jobs = {JobIn("Carlton", 100D), JobIn("Fitzroy", 5D), JobIn("Carlton", 20D)}

        Dim columns = {New ExecutiveReportColumnWrapper(suburb), New ExecutiveReportColumnWrapper(value)}

        Dim rows = New ExecutiveWorkflowReportRowsGrouping(jobs, {}, columns, suburb).ToList()

        ' Each group yields a header with its job count, one undescribed row per job, a
        ' "Sub-Total" row and a blank row. The overall block then adds "Overall" and its own
        ' "Sub-Total". Carlton takes indexes 0 to 4, Fitzroy 5 to 8 and the overall block 9 to 10.
        Assert.Equal({"Carlton (2)", Nothing, Nothing, "Sub-Total", Nothing, "Fitzroy (1)", Nothing, "Sub-Total", Nothing, "Overall", "Sub-Total"}, rows.Select(Function(r) r.ColumnDescription))
        ' The sub-total rows sit at indexes 3, 7 and 10: Carlton 100 + 20 = 120, Fitzroy 5, and
        ' overall 120 + 5 = 125.
        Assert.Equal({120D, 5D, 125D}, {rows(3), rows(7), rows(10)}.Select(Function(r) CDec(r.GetColumnValue(columns(1)))))
    End Sub

    <Fact>
    Public Sub NestedBracketsFilterJobsAndSurviveInTheDescriptionAndSql()
        Dim services = Enumerable.Range(1, 4).Select(Function(i) New Service With {.Description = "S" & i}).ToArray()
        ' Filled as Load fills it: an edit outside loading stamps the logged-in user, and none is logged in here.
        Dim filter As New ExecutiveReportFilter
        filter.BeginLoadEntity()
        For i = 1 To 4
            ' Each item's Sequence is the number that the logical operator string refers to, so
            ' item i stands for service S(i).
            filter.FilterItems.Add(New ExecutiveReportFilterItem With {.Sequence = i, .Service = services(i - 1), .ActivityState = ExecutiveReportFilterItem.ActivityStates.DoesExist})
        Next
        filter.LogicalOperatorString = "(1 or (2 and 3)) and 4"
        filter.EndLoadEntity()
        Dim jobWith = Function(contractNo As String, serviceNumbers As Integer())
                          Dim job As New Job With {.ContractNo = contractNo, .AllowWorkflowStatusRecalculation = False}
                          For Each n In serviceNumbers
                              job.Activities.Add(New JobActivity With {.Service = services(n - 1)})
                          Next
                          Return job
                      End Function
        Dim jobs = {jobWith("J-1", {1}), jobWith("J-2", {2, 3, 4}), jobWith("J-3", {1, 2, 3})}

        ' Traced: J-1 {1} gives (true or …) and false, which is false. J-2 {2,3,4} gives (false or
        ' (true and true)) and true, which is true. J-3 {1,2,3} fails on "and 4". Only J-2 passes,
        ' so the nested brackets are evaluated and not flattened.
        Assert.Equal({"J-2"}, filter.FilterWorkflowsByFilterItems(jobs).Select(Function(j) j.ContractNo))
        ' The description swaps each item number for its service description and state, and keeps
        ' the brackets and operators in place.
        Assert.Equal("(S1 Does Exist or (S2 Does Exist and S3 Does Exist)) and S4 Does Exist", filter.LongLogicalOperatorNormalTextDescription)
        Dim sql = filter.GetMainFilterSqlQuery("JobActivity", "JobID", "JobID", "j").SqlString
        ' The SQL text is checked only for balanced brackets, which a nested expression can break
        ' if a bracket is lost.
        Assert.Equal(sql.Count(Function(c) c = "("c), sql.Count(Function(c) c = ")"c))
    End Sub

    <Fact>
    Public Sub CatalogueCodesReadThePropertiesThatHoldThem()
        ' Each code maps to the type of the property it reads: nullable Date and Decimal for
        ' optional values, and entity types for navigation codes.
        Dim expected As New Dictionary(Of String, Type) From {
            {"Activity_StoppageReason", GetType(String)}, {"Activity_Job", GetType(Job)},
            {"Client_PrimaryContact_WorkCompanyName", GetType(String)}, {"Client_SecondaryContact_WorkCompanyName", GetType(String)},
            {"Client_PrimaryContact_WorkJobDescription", GetType(String)}, {"Client_SecondaryContact_WorkJobDescription", GetType(String)},
            {"Client_CreationDate", GetType(Date?)}, {"JobVariation_MarkUpCostExGst", GetType(Decimal?)},
            {"JobVariation_CreationTime", GetType(Date?)}, {"JobVariation_LastUpdatedTime", GetType(Date?)},
            {"JobVariation_VariationApprovalLastUpdatedOn", GetType(Date?)}, {"JobVariation_VariationApprovalLastUpdatedBy", GetType(String)},
            {"JobVariation_Job", GetType(Job)}, {"JobVariation_JobWorkflowStatus", GetType(WorkflowStatus)}}
        For Each code In expected
            ' The code serves as both name and code. The return type is taken from the code alone,
            ' since the third argument is what varies here.
            Assert.Equal(code.Value, New SystemFunction(code.Key, "", code.Key, Nothing).ReturnType)
        Next

        Dim job As New Job
        ' Assert.Same checks that invoking Activity_Job on an activity returns the very Job
        ' instance assigned to it.
        Assert.Same(job, New SystemFunction("", "", "Activity_Job", Nothing).CalculateInvoke(New JobActivity With {.Job = job}))
    End Sub

    <Fact>
    Public Sub CriticalPathBetweenServicesIsEmptyUntilBothAreChosen()
        Dim slab As New Service With {.Description = "Slab"}
        Dim roof As New Service With {.Description = "Roof"}
        Dim job As New Job With {.AllowWorkflowStatusRecalculation = False}
        job.Activities.Add(New JobActivity With {.Service = slab})
        job.Activities.Add(New JobActivity With {.Service = roof})
        ' Between2Activities needs a start and an end service, and neither is set yet.
        Dim options As New CriticalPathCalculationOptionsService With {.ActivityCalculationOption = CriticalPathCalculationOptions.ActivityCalculationOptionEnum.Between2Activities}

        ' With no start or end service chosen, the calculation gives an empty result and does not
        ' fail.
        Assert.False(CriticalPath.CalculateCriticalPath(options, job).Exists())
        options.StartService = slab
        options.EndService = roof
        ' Once both are set, the pair found is the job's slab activity then its roof activity, in
        ' start and end order.
        Assert.Equal((job.Activities(0), job.Activities(1)), options.GetStartEndActivities(job))
    End Sub

    <Fact>
    Public Sub UncPathCustomFieldIsFilteredAsText()
        ' A custom field whose value type is UncPath, so its value is a path with backslashes.
        Dim field As New CustomControl(CustomControl.CustomControlTypeEnum.Field) With {.ValueType = CustomControl.CustomControlValueTypeEnum.UncPath}
        Dim textColumn = CustomControlValue.TextDescriptor.DatabaseColumnName
        Dim options As New ClientLoadOptions
        options.CustomFieldValues.Add(New CustomControlValueDatabaseFilter(field) With {.Value = "\\fs01\plans"})

        Dim loadSql = options.GetFilterTableSql()
        ' The load filter compares the text column with LIKE against a parameter and uses no "<"
        ' comparison. The path itself travels as a parameter value, not in the SQL text.
        Assert.Contains("ccv." & textColumn & " LIKE '%' + @", loadSql.SqlString)
        Assert.DoesNotContain("<", loadSql.SqlString)
        Assert.Contains(Of Object)("\\fs01\plans", loadSql.SqlParameters.Select(Function(p) p.Value))

        Dim filterSql = CustomControlValueDatabaseFilter.GetCustomFieldFilter(options.CustomFieldValues, "c", "ClientID", "ClientCustomControlValue")
        ' This filter puts the value inline as an N'' literal, and the backslashes come through
        ' unchanged inside the LIKE pattern.
        Assert.Contains("ccv." & textColumn & " LIKE '%' + N'\\fs01\plans' + '%'", filterSql)
        Assert.DoesNotContain("<", filterSql)
    End Sub

    <Fact>
    Public Sub InspectionReportTableIsValidOpenXml()
        ' The location and its answer are added as the constructor adds them from a job's locations and a
        ' template's questions, which it reads from the database.
        Dim inspection As New Inspections.Inspection(New Job, New Inspections.InspectionTemplate With {.Name = "Handover"}, Nothing, Nothing)
        Dim kitchen As New Inspections.InspectionLocation(inspection, New Location With {.Name = "Kitchen"})
        ' One question answered as Unanswered, tied back to the kitchen location so the report can
        ' group it under that location.
        kitchen.InspectionAnswers.Add(New Inspections.InspectionAnswer With {.InspectionQuestion = New Inspections.InspectionQuestion With {.Name = "Benchtop sealed"}, .InspectionLocation = kitchen, .Response = Inspections.InspectionQuestionResponseEnum.Unanswered})
        inspection.InspectionLocations.Add(kitchen)
        ' A defect with a service type, which the report lists under the "Other Identified Issues"
        ' text checked below.
        inspection.InspectionDefects.Add(New Inspections.InspectionDefect With {.Description = "Chipped tile", .ServiceType = New ServiceType With {.Description = "Tiling"}})

        ' A GUID in "N" format gives a fresh folder name on each run, so generated files from
        ' other runs cannot collide with this one.
        Dim folder = IO.Path.Combine(IO.Path.GetTempPath(), Guid.NewGuid().ToString("N"))
        IO.Directory.CreateDirectory(folder)
        Dim templateFile = IO.Path.Combine(folder, "Inspection.dotx")
        Using doc = DocumentFormat.OpenXml.Packaging.WordprocessingDocument.Create(templateFile, DocumentFormat.OpenXml.WordprocessingDocumentType.Template)
            ' The template body holds only a paragraph with the OSC_InspectionReport bookmark, so
            ' the single table asserted later can come only from generation.
            doc.AddMainDocumentPart().Document = New DocumentFormat.OpenXml.Wordprocessing.Document(New DocumentFormat.OpenXml.Wordprocessing.Body(
                New DocumentFormat.OpenXml.Wordprocessing.Paragraph(New DocumentFormat.OpenXml.Wordprocessing.BookmarkStart With {.Name = "OSC_InspectionReport", .Id = "1"},
                                                                   New DocumentFormat.OpenXml.Wordprocessing.BookmarkEnd With {.Id = "1"})))
        End Using
        Dim connectivity = OnSiteBusinessEntityBase.Connectivity
        Dim workingDirectory = connectivity.OnlineFilesWorkingDirectory
        ' The template path "Inspection.dotx" is relative, and is resolved here against this
        ' shared working directory. The old value is kept so it can be put back.
        connectivity.OnlineFilesWorkingDirectory = folder
        Dim generated = IO.Path.Combine(folder, "Report.docx")
        Try
            Dim wordTemplate As New OfficeTests.TestWordTemplate With {.TemplatePath = "Inspection.dotx"}
            wordTemplate.Generate(New WordDocumentTemplateGenerationOptions With {.Inspection = inspection}, generated)
        Finally
            ' This is restored in Finally because Connectivity is shared state, and other tests
            ' must see the original directory even if generation throws.
            connectivity.OnlineFilesWorkingDirectory = workingDirectory
        End Try

        Using doc = DocumentFormat.OpenXml.Packaging.WordprocessingDocument.Open(generated, False)
            ' Single() fails unless generation produced exactly one top-level table in the body.
            Dim table = doc.MainDocumentPart.Document.Body.Elements(Of DocumentFormat.OpenXml.Wordprocessing.Table)().Single()
            Dim texts = table.Descendants(Of DocumentFormat.OpenXml.Wordprocessing.Text)().Select(Function(t) t.Text).ToList()
            ' Each validation error is turned into its XPath and description, so a failure names
            ' where the document breaks the Open XML schema.
            Assert.Empty(New DocumentFormat.OpenXml.Validation.OpenXmlValidator().Validate(doc).Select(Function(e) e.Path.XPath & ": " & e.Description))
            ' Except leaves the expected strings missing from the table's text, so an empty result
            ' means all five appear somewhere in the table.
            Assert.Empty({"Kitchen", "Benchtop sealed", "Unanswered", "Other Identified Issues", "Chipped tile"}.Except(texts))
        End Using
    End Sub

    <Fact>
    Public Sub NotStartedFilterItemTestsTheStartDateInSqlAsInMemory()
        Dim frame As New Service With {.Description = "Frame"}
        Dim item As New ExecutiveReportFilterItem With {.Service = frame, .ActivityState = ExecutiveReportFilterItem.ActivityStates.HasNotStarted}
        ' Booked but not started, set as a load sets it.
        Dim booked As New JobActivity With {.Service = frame}
        booked.BeginLoadEntity()
        ' A booked start date with no actual start date makes the activity booked but not yet
        ' started.
        booked.BookedStartDate = #3/2/2026#
        booked.EndLoadEntity()
        Dim job As New Job With {.AllowWorkflowStatusRecalculation = False}
        job.Activities.Add(booked)

        ' In memory, the booked activity still counts as not started.
        Assert.True(item.DoesWorkflowMeetFilterItem(job))
        Dim sql = item.GetWorkflowSqlFilterStatement("JobActivity", "JobID", "JobID", "j").SqlString
        ' The SQL must test the actual start date column for NULL, matching the in-memory rule
        ' just asserted.
        Assert.Contains("AND " & Activity.StartDateDescriptor.DatabaseColumnName & " IS NULL", sql)
        ' The booked start date takes no part in the SQL test, just as it did not in memory.
        Assert.DoesNotContain(Activity.BookedStartDateDescriptor.DatabaseColumnName, sql)
    End Sub

    <Fact>
    Public Sub RevenueReportOpenedDuringAReloadEndsItsLoadWithTheReport()
        ' Loaded once as Load fills it, so the report is no longer new.
        Dim report As New ExecutiveWorkflowReport(ExecutiveWorkflowReport.ExecutiveWorkflowReportType.Job)
        report.BeginLoadEntity()
        report.MainFilter = New ExecutiveReportFilter
        report.EndLoadEntity()

        ' A reload starts on a report that is already loaded. Enabling the revenue report during
        ' it creates that report, as the non-null description shows.
        report.BeginReloadEntity()
        report.IsRevenueReportEnabled = True
        Assert.NotNull(report.RevenueReportDescription)
        report.EndLoadEntity()

        ' One EndLoadEntity on the parent must end loading on both the report and the revenue
        ' report created during the reload.
        Assert.False(report.IsLoading)
        Assert.False(report.RevenueReport.IsLoading)
    End Sub

    <Fact>
    Public Sub SummaryRowRemovedAndPutBackIsNotDeletedOnSave()
        Dim report As New ExecutiveSummaryReport
        Dim row As New ExecutiveReportRow With {.Title = "Slabs"}
        row.BeginLoadEntity()
        row.EndLoadEntity()
        ' Rows added from the database count as already saved, so taking one out would normally
        ' mark it for deletion.
        report.Rows.AddFromDatabase(row)

        report.Rows.Remove(row)
        ' Putting the same row back must cancel the pending delete.
        report.Rows.Add(row)

        Assert.False(report.Rows.HasDeletedEntities)
        Assert.NotEqual(IPersistenceState.PersistenceStateEnum.Deleted, row.PersistenceState)
        ' As the only row in the collection, it gets sequence 1 back.
        Assert.Equal(1, row.Sequence)
    End Sub

    <Fact>
    Public Sub ActivitySearchByProviderProblemKeepsTheActivitiesOfProvidersInThatState()
        ' A problem state change stamps the logged-on user, who is read from the database at logon: stand one in.
        Dim loggedOn = GetType(User).GetField("s_CurrentlyLoggedInUser", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Static)
        ' The previous user is kept and put back in Finally, so no other test runs with the test
        ' user set.
        Dim previous = loggedOn.GetValue(Nothing)
        loggedOn.SetValue(Nothing, New User With {.LogonName = "ivy"})
        Dim fine As New ServiceProvider, troubled As New ServiceProvider
        Try
            fine.ProblemState = ServiceProvider.Options().EntityOkProblemStateCode
            ' The troubled provider gets a problem state code from the problem-states domain that
            ' is not the OK code.
            troubled.ProblemState = OnSiteBusinessEntityBase.OnSiteBusinessEntityBaseOptions.GetCode(DomainEnum.ServiceProviderProblemStates, 1)
        Finally
            loggedOn.SetValue(Nothing, previous)
        End Try
        Dim job As New Job With {.AllowWorkflowStatusRecalculation = False}
        job.Activities.Add(New JobActivity With {.Service = New Service With {.Description = "Framing"}, .ServiceProvider = fine})
        job.Activities.Add(New JobActivity With {.Service = New Service With {.Description = "Roofing"}, .ServiceProvider = troubled})
        ' Builds the activity group with only the problem filter set, and lists the descriptions
        ' of the activities it keeps.
        Dim shown = Function(hasProblem As Boolean) New CombinedDisplayActivityGroup(job, New ActivitySearchFilterState.ActivitySearchFilterLoadOptions With {.ActivityServiceProviderHasProblem = hasProblem}).
                        GetDynamicActivities().Select(Function(a) CType(a, Activity).Description)

        ' True keeps only the activity whose provider has a problem state; false keeps only the
        ' one in the OK state.
        Assert.Equal({"Roofing"}, shown(True))
        Assert.Equal({"Framing"}, shown(False))
    End Sub

    <Fact>
    Public Sub AReportOrItsFilterUpdatedWithNoUserLoggedInRecordsSystem()
        Dim filter As New ExecutiveReportFilter
        Dim report As New ExecutiveSummaryReport
        ' Last updated by Ann, as a load sets it.
        filter.BeginLoadEntity()
        filter.LastUpdatedBy = "Ann"
        filter.EndLoadEntity()
        report.BeginLoadEntity()
        report.LastUpdatedBy = "Ann"
        report.EndLoadEntity()

        ' Renaming the filter is an edit outside loading, so the filter stamps its updater from
        ' the logged-in user, and none is set.
        filter.Name = "North jobs"
        ' The report is stamped explicitly, and with no user logged in both must record "System"
        ' in place of "Ann".
        report.UpdateLastUpdatedOnAuditing()

        Assert.Equal({"System", "System"}, {filter.LastUpdatedBy, report.LastUpdatedBy})
    End Sub

End Class
