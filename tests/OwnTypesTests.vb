''' <summary>
''' Document containers, executive workflow report rows and inspections, through src's own classes.
''' </summary>
Public Class OwnTypesTests

    ''' <summary>An inspection question as loaded from its table (no database: rows from a DataTable).</summary>
    Private Shared Function LoadQuestion(name As String, documentDirectoryNumber As Integer) As Inspections.InspectionQuestion
        Dim table As New DataTable()
        table.Columns.Add("InspectionQuestionID", GetType(Guid))
        table.Columns.Add("CreatesDefect", GetType(Boolean))
        table.Columns.Add("Name", GetType(String))
        table.Columns.Add("DocumentDirectoryNumber", GetType(Integer))
        table.Columns.Add("RequiresDetail", GetType(Integer))
        table.Columns.Add("RequiresPhoto", GetType(Integer))
        table.Rows.Add(Guid.NewGuid(), False, name, documentDirectoryNumber, 0, 0)
        Return Inspections.InspectionQuestion.GetLoadBuilder(New Dictionary(Of Guid, ServiceType)).Load(table.CreateDataReader()).Single()
    End Function

    <Fact>
    Public Sub DocumentContainer_ViewShowsItsDocuments_AndPathsFallUnderItsDirectory()
        ' A new container holds its documents in memory; a view of it shows them without a query.
        Dim question As New Inspections.InspectionQuestion With {.Name = "Roof"}
        Dim photo As New Document With {.Description = "Ridge capping"}
        question.Documents.Add(photo)
        Dim view = question.GetSingleContainerView(question)

        Assert.Same(question.Documents, view.Documents)
        Assert.Contains(photo, view.Documents.Cast(Of Document)())
        Assert.Equal("IQDoc", view.DocumentContainerId)
        Assert.Equal("Documents for InspectionQuestion [Roof]", view.DocumentContainerDescription)
        Assert.True(view.ContainsPrimaryContainersView)
        Assert.True(view.DoesDocumentContainerHaveDocuments())

        ' A loaded container's documents go under Docs\<prefix><padded directory number>.
        Dim loaded = LoadQuestion("Gutters", 42)
        Dim directory = IO.Path.Combine("Docs", "IQ00042")
        Assert.Equal(directory, loaded.GetDocumentDirectory())
        Dim documentPath = Document.CalculatePath("Downpipe", ".pdf", loaded)
        Assert.Equal(directory, IO.Path.GetDirectoryName(documentPath))
        Assert.Matches("^IQDoc \(Downpipe\) \d{17}\.pdf$", IO.Path.GetFileName(documentPath))
    End Sub

    ''' <summary>A report column whose value is the length of the template's name.</summary>
    Private Class NameLengthColumn
        Inherits ExecutiveReportColumn

        Public Overrides ReadOnly Property FunctionName As String
            Get
                Return "Name length"
            End Get
        End Property

        Public Overrides Property NumberOutputFormat As IFunctionOutputFormat.NumberOutputFormatEnum

        Protected Overrides Function CloneInternal() As ExecutiveReportColumn
            Return New NameLengthColumn()
        End Function

        Public Overrides Function GetNumberPrecisionError() As String
            Return Nothing
        End Function

        Public Overrides Function GetReturnType() As Type
            Return GetType(Decimal)
        End Function

        Public Overrides Function ReturnType() As Type
            Return GetType(Decimal)
        End Function

        Public Overrides Function GetValue(workflow As Workflow) As Object
            Return CDec(DirectCast(workflow, WorkflowTemplate).Name.Length)
        End Function
    End Class

    <Fact>
    Public Sub ExecutiveWorkflowReportRows_AddOneStatisticRowPerStatistic_AndCalculateThem()
        Dim column As New NameLengthColumn With {.ShowAverage = True, .ShowSubTotal = True}
        Dim wrapper As New ExecutiveReportColumnWrapper(column)
        Dim workflows As Workflow() = {New WorkflowTemplate With {.Name = "ab"},
                                       New WorkflowTemplate With {.Name = "abcd"},
                                       New WorkflowTemplate With {.Name = "abcdef"}}

        Dim rows As New ExecutiveWorkflowReportRowsGrouping(workflows, Enumerable.Empty(Of WorkflowColumnFilter)(), {wrapper})

        ' Three data rows, then the Average and SubTotal rows.
        Assert.Equal(3, rows.InternalCount)
        Assert.Equal(5, rows.Count)
        Assert.IsType(Of WorkflowReportStatisticRow)(rows(3))
        Assert.IsType(Of WorkflowReportStatisticRow)(rows(4))
        Assert.Equal(4D, rows.CalculateStatisticForColumn(wrapper, WorkflowReportStatisticRow.StatisticType.Average))
        Assert.Equal(12D, rows.CalculateStatisticForColumn(wrapper, WorkflowReportStatisticRow.StatisticType.SubTotal))
        ' A column that shows no statistics gives 0.
        Dim plain As New ExecutiveReportColumnWrapper(New NameLengthColumn())
        Assert.Equal(0D, rows.CalculateStatisticForColumn(plain, WorkflowReportStatisticRow.StatisticType.Average))
    End Sub

    <Fact>
    Public Sub Inspection_CreatedFromTemplate_AnswersEachLocation_AndIsCompleted()
        Dim job As New Job()
        Dim kitchen As New Location With {.Name = "Kitchen"}
        Dim bathroom As New Location With {.Name = "Bathroom"}
        job.Locations.Add(kitchen)
        job.Locations.Add(bathroom)

        Dim template As New Inspections.InspectionTemplate With {.Name = "Handover", .DefaultAnswerResponse = Inspections.InspectionQuestionResponseEnum.Unanswered}
        Dim leaks As New Inspections.InspectionQuestion With {.Name = "Leaks", .CreatesDefect = True}
        Dim paint As New Inspections.InspectionQuestion With {.Name = "Paint"}
        template.InspectionTemplateQuestions.Add(New Inspections.InspectionTemplateQuestion With {.InspectionQuestion = paint, .Sequence = 2, .InspectionTemplate = template})
        template.InspectionTemplateQuestions.Add(New Inspections.InspectionTemplateQuestion With {.InspectionQuestion = leaks, .Sequence = 1, .InspectionTemplate = template})
        Dim inspector As New User With {.FirstName = "Ivy", .LastName = "Inspector"}

        Dim inspection As New Inspections.Inspection(job, template, inspector, Nothing)

        ' One location per job location, each with the template's questions in sequence order.
        Assert.Equal("Handover", inspection.Name)
        Assert.Equal(2, inspection.InspectionLocations.Count)
        Assert.Equal({"Leaks", "Paint"}, inspection.InspectionLocations.First().InspectionAnswers.Select(Function(a) a.InspectionQuestion.Name))
        Assert.Equal(4, inspection.AnswerCountDenormalised)
        Assert.Equal(0, inspection.RespondedAnswerCountDenormalised)

        Dim kitchenLeaks = inspection.GetInspectionAnswers(leaks, kitchen).Single()
        kitchenLeaks.Response = Inspections.InspectionQuestionResponseEnum.No
        inspection.GetInspectionAnswers(paint, kitchen).Single().Response = Inspections.InspectionQuestionResponseEnum.Yes
        Assert.Equal(2, inspection.RespondedAnswerCountDenormalised)
        Assert.Equal({kitchenLeaks}, inspection.GetAnswersThatWillCreateDefects())

        inspection.CompleteInspection(inspector, "<svg/>", "Ivy Inspector")

        Assert.True(inspection.Complete)
        Assert.Same(inspector, inspection.CompletedByUser)
        Assert.True(inspection.CompletedOn.HasValue)
        Assert.Equal("Ivy Inspector", inspection.SignOffName)
    End Sub

    <Fact>
    Public Sub OfflineSyncEvent_StepsToRunWait_AndTheOthersAreSkipped()
        Dim syncEvent As New OfflineSyncEvent With {.UploadData = True}

        ' Uploading data runs steps 1 and 2; with no file filters and no download the rest are skipped.
        Assert.Equal(OfflineSyncStatusEnum.Waiting, syncEvent.Step01.Status)
        Assert.Equal(OfflineSyncStatusEnum.Waiting, syncEvent.Step02.Status)
        Assert.Equal(OfflineSyncStatusEnum.Skipped, syncEvent.Step06.Status)
        Assert.Equal(OfflineSyncStatusEnum.Skipped, syncEvent.Step10.Status)

        syncEvent.DownloadData = True
        Assert.Equal(OfflineSyncStatusEnum.Waiting, syncEvent.Step06.Status)
    End Sub

    <Fact>
    Public Sub DocumentTemplate_KindFollowsTheTemplateFileExtension()
        Assert.IsType(Of WordDocumentTemplate)(DocumentTemplate.GetNewDocumentTemplateInstance("C:\Templates\Letter.DOTX", Nothing))
        Assert.IsType(Of ExcelDocumentTemplate)(DocumentTemplate.GetNewDocumentTemplateInstance("Claim.xltm", Nothing))
        Assert.IsType(Of OutlookDocumentTemplate)(DocumentTemplate.GetNewDocumentTemplateInstance("Notice.oft", Nothing))
        Assert.IsType(Of SimpleDocumentTemplate)(DocumentTemplate.GetNewDocumentTemplateInstance("Plan.pdf", Nothing))
        ' The extension checks do not lower-case what they are given.
        Assert.True(DocumentTemplate.ValidExcelExtension(".xlsx"))
        Assert.True(DocumentTemplate.ValidDocumentExtension(".docx"))
        Assert.False(DocumentTemplate.ValidDocumentExtension(".DOCX"))
    End Sub

End Class
