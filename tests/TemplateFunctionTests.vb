' Tests for document template placeholders and the system-function catalogue.
Public Class TemplateFunctionTests

    <Fact>
    Public Sub GetTestData_TurnsTheReportablePropertyIntoAGroupAndNamePlaceholder()
        ' A reportable property with its display name. Its group is set separately, and the
        ' bookmark's test data is built from the group's name and the property's name.
        Dim contractNo As New DocumentTemplateReference.ReportablePropertyClass(DocumentTemplateReference.ReportablePropertyEnum.JobContractNo, "Contract No")
        contractNo.Group = New DocumentTemplateReference.ReportablePropertyGroupClass("Job")
        Dim bookmark As New SmsBookmark With {.ReportableProperty = contractNo}

        ' GetTestData writes the group, a dot and the property name, all inside angle brackets.
        Assert.Equal("<Job.Contract No>", bookmark.GetTestData())
    End Sub

    <Fact>
    Public Sub GetTestData_WithNoReportableProperty_GivesEmptyGroupAndName()
        ' With no reportable property, both parts are empty, so only the brackets and the dot
        ' remain.
        Assert.Equal("<.>", New SmsBookmark().GetTestData())
    End Sub

    <Fact>
    Public Sub SystemFunction_JobContractNo_IsCalculatedFromTheJob()
        Dim job As New Job With {.ContractNo = "C-1042"}
        ' The arguments are the display name, description, code and Nothing. The code decides what
        ' the function takes and returns: Job_ContractNo takes a Job and gives a String.
        Dim contractNoFunction As New SystemFunction("Job's Contract No", "Gets the Contract No of a Job.", "Job_ContractNo", Nothing)

        Assert.Equal({GetType(Job)}, contractNoFunction.ParameterTypes.ToArray())
        Assert.Equal(GetType(String), contractNoFunction.ReturnType)
        ' CalculateInvoke runs the function on the given job and returns that job's ContractNo.
        Assert.Equal("C-1042", contractNoFunction.CalculateInvoke(job))
    End Sub

    <Fact>
    Public Sub SystemFunction_OverloadedCacheMethod_TakesTheCodesEntity()
        ' GetUserFullName exists for a User and for an Activity; the code's prefix picks the overload.
        Dim activityUserName As New SystemFunction("[Activity1]'s User's Full Name", "", "Activity_User_FullName", Nothing)
        Dim userName As New SystemFunction("User's Full Name", "", "User_FullName", Nothing)

        Assert.Equal({GetType(Activity)}, activityUserName.ParameterTypes.ToArray())
        Assert.Equal({GetType(User)}, userName.ParameterTypes.ToArray())
    End Sub

    <Fact>
    Public Sub SystemFunction_PropertyPathCode_ReadsThePropertyAndIsNullable()
        ' Client and Job Variation codes have no FunctionCache method; they are read as property paths.
        Dim databuildCode As New SystemFunction("Client's Databuild Code", "", "Client_DatabuildCode", Nothing)
        Dim primaryContactName As New SystemFunction("Client's Primary Contact First Name", "", "Client_PrimaryContact_FirstName", Nothing)
        Dim variationNumber As New SystemFunction("Job Variation's Variation Number", "", "JobVariation_VariationNumber", Nothing)
        Dim client As New Client With {.DatabuildCode = "DB-7"}

        Assert.Equal("DB-7", databuildCode.CalculateInvoke(client))
        ' This client has no PrimaryContact, so reading FirstName through it gives Nothing instead
        ' of throwing.
        Assert.Null(primaryContactName.CalculateInvoke(client))
        Assert.Equal({GetType(JobVariation)}, variationNumber.ParameterTypes.ToArray())
        ' The return type is Integer?, because a property-path code can yield Nothing, so its
        ' value type is made nullable.
        Assert.Equal(GetType(Integer?), variationNumber.ReturnType)
    End Sub

    ''' <summary>The tree a custom function stores for an [Activity1] catalogue code of its own [Activity1] input.</summary>
    Private Shared Function CustomFunctionOfActivity(code As String) As CustomFunction
        ' One Parameter node of type Activity is used twice, as the lambda's parameter and as the
        ' call's argument, so the call receives whatever the custom function is invoked with.
        Dim input As New FunctionExpression With {.ExpressionNodeType = FunctionExpression.FunctionCall.Parameter, .Value = GetType(Activity)}
        ' The SystemFunction is built from the code alone, with an empty name and description.
        Dim invoke As New FunctionExpression With {.ExpressionNodeType = FunctionExpression.FunctionCall.Invoke, .Value = New SystemFunction("", "", code, Nothing)}
        invoke.ParameterExpressions.Add(New FunctionParameterExpression With {.ParentExpression = invoke, .ParameterExpression = input})
        Dim root As New FunctionExpression With {.ExpressionNodeType = FunctionExpression.FunctionCall.Lambda}
        ' BODY_NODE_EXPRESSION marks this child as the lambda's body.
        root.ChildExpressions.Add(New FunctionExpressionTree With {.ParentExpression = root, .NextExpression = invoke, .ExpressionProperty = CustomFunction.BODY_NODE_EXPRESSION})
        root.ParameterExpressions.Add(New FunctionParameterExpression With {.ParentExpression = root, .ParameterExpression = input})
        Return New CustomFunction With {.LambdaRootNode = root}
    End Function

    <Fact>
    Public Sub CustomFunction_StoppageReasonOfAnyActivity_IsNothingUnlessAJobActivity()
        Dim custom = CustomFunctionOfActivity("Activity_StoppageReason")

        ' CanInvoke with the Activity type is true for this [Activity1] code.
        Assert.True(New SystemFunction("[Activity1]'s Job", "", "Activity_Job", Nothing).CanInvoke(GetType(Activity)))
        Assert.Null(custom.CalculateInvoke(New ClientActivity))
        ' A ClientActivity gives Nothing, while a JobActivity gives the description of its
        ' service.
        Assert.Equal("Rain", custom.CalculateInvoke(New JobActivity With {.Service = New Service With {.Description = "Rain"}}))
    End Sub

    <Fact>
    Public Sub CustomFunction_DatabuildOrderInformationOfAnyActivity_IsNothingUnlessAJobActivity()
        Dim custom = CustomFunctionOfActivity("Activity_DatabuildOrderInformation")
        Dim slab As New ServiceType
        Dim job As New Job
        For Each number In {"PO-9", "PO-10"}
            ' Both orders share the service type that the activity below uses.
            job.DatabuildOrders.Add(New JobDatabuildOrder(job) With {.OrderNumber = number, .ServiceType = slab})
        Next

        Assert.Null(custom.CalculateInvoke(New ClientActivity))
        ' The orders that match the activity's service type are joined with a comma and a space,
        ' in the order they were added.
        Assert.Equal("PO-9, PO-10", custom.CalculateInvoke(New JobActivity With {.Job = job, .Service = New Service With {.Type = slab}}))
    End Sub

    <Fact>
    Public Sub ExcelDatabuildOrderTable_ListsTheOrdersInOrderDownFromItsBookmark()
        ' A new folder under the temp path holds both the template and the generated file.
        Dim folder = IO.Path.Combine(IO.Path.GetTempPath(), Guid.NewGuid().ToString("N"))
        IO.Directory.CreateDirectory(folder)
        Using package As New OfficeOpenXml.ExcelPackage(New IO.FileInfo(IO.Path.Combine(folder, "Orders.xlsx")))
            Dim templateCells = package.Workbook.Worksheets.Add("Job").Cells
            templateCells("A2").Value = "Orders:"
            ' A label in A2 and a total in A3, directly below the bookmark row.
            templateCells("A3").Value = "Total"
            package.Save()
        End Using
        Dim job As New Job
        For Each number In {"PO-301", "PO-302", "PO-303"}
            job.DatabuildOrders.Add(New JobDatabuildOrder(job) With {.OrderNumber = number})
        Next
        Dim template As New OfficeTests.TestExcelTemplate With {.TemplatePath = "Orders.xlsx"}
        Dim sheet As New DocumentTemplateExcelSheet(template) With {.ExcelSheetName = "Job"}
        Dim orders As New DocumentTemplateReference.ReportablePropertyClass(DocumentTemplateReference.ReportablePropertyEnum.JobDatabuildOrderTable, "Orders")
        ' The order table's bookmark is B2, beside the label.
        sheet.ExcelCells.Add(New DocumentTemplateExcelCell With {.DocumentTemplateExcelSheet = sheet, .Reference = "B2", .ReportableProperty = orders})
        template.ExcelSheets.Add(sheet)
        Dim connectivity = OnSiteBusinessEntityBase.Connectivity
        Dim workingDirectory = connectivity.OnlineFilesWorkingDirectory
        ' Generation finds the template by its relative TemplatePath under the working directory,
        ' so that directory is pointed at the new folder and restored in Finally.
        connectivity.OnlineFilesWorkingDirectory = folder
        Try
            template.Generate(New ExcelDocumentTemplateGenerationOptions With {.Job = job}, IO.Path.Combine(folder, "Job 12.xlsx"))
        Finally
            connectivity.OnlineFilesWorkingDirectory = workingDirectory
        End Try

        Using generated As New OfficeOpenXml.ExcelPackage(New IO.FileInfo(IO.Path.Combine(folder, "Job 12.xlsx")))
            Dim cells = generated.Workbook.Worksheets("Job").Cells
            ' Each order takes a row from B2 downwards, with rows inserted below it. Three orders
            ' need two extra rows, so the total moves from A3 to A5, and the inserted rows' A
            ' cells stay empty.
            Assert.Equal({"Orders:", "PO-301", Nothing, "PO-302", Nothing, "PO-303", "Total"}, {"A2", "B2", "A3", "B3", "A4", "B4", "A5"}.Select(Function(a) cells(a).Value))
        End Using
    End Sub

    <Fact>
    Public Sub SystemFunction_UnknownCode_CannotBeCompiled()
        Dim unknown As New SystemFunction("Nothing", "", "Job_NoSuchProperty", Nothing)

        ' Building the function with an unknown code succeeds; only Compile throws
        ' InvalidOperationException.
        Assert.Throws(Of InvalidOperationException)(Sub() unknown.Compile())
    End Sub

End Class
