' Tests for document template placeholders and the system-function catalogue.
Public Class TemplateFunctionTests

    <Fact>
    Public Sub GetTestData_TurnsTheReportablePropertyIntoAGroupAndNamePlaceholder()
        Dim contractNo As New DocumentTemplateReference.ReportablePropertyClass(DocumentTemplateReference.ReportablePropertyEnum.JobContractNo, "Contract No")
        contractNo.Group = New DocumentTemplateReference.ReportablePropertyGroupClass("Job")
        Dim bookmark As New SmsBookmark With {.ReportableProperty = contractNo}

        Assert.Equal("<Job.Contract No>", bookmark.GetTestData())
    End Sub

    <Fact>
    Public Sub GetTestData_WithNoReportableProperty_GivesEmptyGroupAndName()
        Assert.Equal("<.>", New SmsBookmark().GetTestData())
    End Sub

    <Fact>
    Public Sub SystemFunction_JobContractNo_IsCalculatedFromTheJob()
        Dim job As New Job With {.ContractNo = "C-1042"}
        Dim contractNoFunction As New SystemFunction("Job's Contract No", "Gets the Contract No of a Job.", "Job_ContractNo", Nothing)

        Assert.Equal({GetType(Job)}, contractNoFunction.ParameterTypes.ToArray())
        Assert.Equal(GetType(String), contractNoFunction.ReturnType)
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
        Assert.Null(primaryContactName.CalculateInvoke(client))
        Assert.Equal({GetType(JobVariation)}, variationNumber.ParameterTypes.ToArray())
        Assert.Equal(GetType(Integer?), variationNumber.ReturnType)
    End Sub

    <Fact>
    Public Sub SystemFunction_UnknownCode_CannotBeCompiled()
        Dim unknown As New SystemFunction("Nothing", "", "Job_NoSuchProperty", Nothing)

        Assert.Throws(Of InvalidOperationException)(Sub() unknown.Compile())
    End Sub

End Class
