Imports System.Linq.Expressions
Imports FenvoRix.Foundation

Partial Public Class SystemFunction
    Inherits [Function]

    ''' <summary>
    ''' Answers False for every instance, whatever its system code, so no catalogue entry built in
    ''' this class or its nested subclasses reports itself as needing to be stored.
    ''' </summary>
    Protected Overrides Function ShouldPersistEntityToDatabase() As Boolean
        Return False
    End Function

    ''' <summary>
    ''' Both checks must pass. The base check runs first and can deny on its own. A Read request
    ''' that the base check allows is the only combination that returns True, so write or delete
    ''' requests are refused even when the base class would allow them.
    ''' </summary>
    Protected Overrides Function IsBusinessRuleCompliant(permissionAssister As PermissionAssister) As Boolean
        'return base condition, System, apps, reports can only be read
        If Not MyBase.IsBusinessRuleCompliant(permissionAssister) Then Return False

        ' Only read requests pass, even when the base check allows more.
        Return permissionAssister.PermissionRequest = PermissionRequestEnum.Read
    End Function

    ''' <summary>
    ''' Counts calendar days from the activity's completion date to today, using the workflow's own
    ''' calendar. For example, an activity completed three days ago on an ordinary calendar gives 3.
    ''' </summary>
    Private Function CalendarDaysSinceCompletion(a As Activity) As Long?
        ' With no completion date the result stays Nothing, so formulas can tell an open activity
        ' from one completed today.
        Dim result As Long? = Nothing
        ' The activity's Workflow is only read inside this branch, so an open activity never needs
        ' a workflow here. A completed activity must have one, because the calendar is taken from
        ' it.
        If a.CompletionDate.HasValue Then
            ' GetDaysBetween's result is stored in a Long?, while the catalogue delegates below
            ' declare Integer? for the same helper.
            Dim intervalInDays = GetDaysBetween(a.CompletionDate, Date.Today, "CalendarDaysBetween", a.Workflow.WorkflowCalendar, False)
            result = intervalInDays
        End If
        Return result
    End Function


    ''' <summary>
    ''' Leaves Name, Description and the system code unset. m_SystemCode must be assigned before
    ''' GetInnerFunction runs, because a Nothing key makes the Dictionary.TryGetValue lookup throw
    ''' ArgumentNullException.
    ''' </summary>
    Public Sub New()
    End Sub

    ''' <summary>
    ''' A catalogue entry: name, instructions (the description) and system code (FunctionID). The
    ''' function is also listed in the category when one is given.
    ''' </summary>
    Public Sub New(name As String, instructions As String, systemCode As String, category As FunctionCategory)
        ' Me is needed because the parameter has the same name as the property and would otherwise
        ' assign to itself.
        Me.Name = name
        Description = instructions
        ' The system code drives every later lookup: the FunctionCache table, the Select Case,
        ' then the property path.
        m_SystemCode = systemCode
        ' When category is Nothing the function is still built, but it is not listed in any
        ' category.
        category?.Functions.AddFromDatabase(Me)
    End Sub

    ''' <summary>
    ''' System code to the FunctionCache method that calculates it. Codes not listed here are
    ''' calculated in GetInnerFunction, or read as a property path (see GetPropertyPathFunction).
    ''' </summary>
    Private Shared ReadOnly s_FunctionCacheMethodNames As New Dictionary(Of String, String) From {
            {"User_CurrentlyLoggedInUser", "GetCurrentUser"}, {"System_InvalidFunction", "GetInvalidFunctionText"},
            {"User_LogonName", "GetUserLogonName"}, {"User_FullName", "GetUserFullName"},
            {"User_FirstName", "GetUserFirstName"}, {"User_Surname", "GetUserLastName"},
            {"User_WorkEmail", "GetUserWorkEmail"}, {"User_JobDescription", "GetUserJobDescription"},
            {"User_Manager", "GetUserManager"}, {"User_WorkDirect", "GetUserWorkDirect"},
            {"User_WorkMobile", "GetUserWorkMobile"}, {"User_WorkPhone", "GetUserWorkPhone"},
            {"User_WorkPrimaryCommunicationValue", "GetUserWorkPrimaryCommunicationValue"}, {"User_WorkFax", "GetUserWorkFax"},
            {"Job_ContractNo", "GetContractNo"}, {"Job_SingleLineAddress", "GetSingleLineAddress"},
            {"Job_MultiLineAddress", "GetMultiLineAddress"}, {"Job_DpLot", "GetDpLotNumber"},
            {"Job_Block", "GetBlockNumber"}, {"Job_Section", "GetSectionNumber"},
            {"Job_PoBox", "GetPoBoxNumber"}, {"Job_PropertyName", "GetPropertyName"},
            {"Job_SiteLot", "GetLotNumber"}, {"Job_SiteAddress1", "GetAddress1"},
            {"Job_SiteAddress2", "GetAddress2"}, {"Job_SiteSuburb", "GetSuburb"},
            {"Job_SiteState", "GetState"}, {"Job_SitePostcode", "GetPostCode"},
            {"Job_Country", "GetCountry"}, {"Job_GoogleMap", "GetGoogleMapsUrl"},
            {"Job_ContractEotAllowanceDays", "GetContractEotAllowanceDays"}, {"Job_ContractValueExGST", "GetContractValueExGst"},
            {"Job_ContractValueIncGST", "GetContractValueIncGst"}, {"Job_ContractOnTimeValue", "GetContractProgressStateText"},
            {"Job_ContractStartDate", "GetContractStartDate"}, {"Job_ContractEndDate", "GetContractEndDate"},
            {"Job_RemainingContractWorkDays", "GetRemainingContractWorkDays"}, {"Job_RemainingContractCalendarDays", "GetRemainingContractDays"},
            {"Job_ContractDuration", "GetContractDuration"}, {"Job_ContractComparison", "GetContractEndComparisonDate"},
            {"Job_PreferredvsContract", "GetPreferredRelativeWorkDays"}, {"Job_Region", "GetRegionDescription"},
            {"Job_StoppageCount", "GetStoppageCount"}, {"Job_ClaimableStoppageCount", "GetClaimableStoppageCount"},
            {"Job_NonReportableStoppageCount", "GetNonReportableStoppageCount"}, {"Job_TotalStoppageCalendarDays", "GetStoppageDayCount"},
            {"Job_TotalStoppageWorkDays", "GetStoppageWorkDayCount"}, {"Job_AcceptedVariationCount", "GetAcceptedVariationsCount"},
            {"Job_AcceptedVariationFinalCostSum", "GetTotalAcceptedVariationsCost"}, {"Job_DatabuildOrderInformation", "GetDatabuildOrderNumbers"},
            {"Job_DatabuildCode", "GetDatabuildCode"}, {"Job_DatabuildCompany", "GetDatabuildCompany"},
            {"Job_MasterJobRelationship", "GetMasterJobRelationshipDescription"}, {"Job_IsMasterJob", "GetMasterJobFlag"},
            {"Job_TotalClaimableStoppageWorkDays", "GetClaimableStoppageWorkDayCount"}, {"Job_TotalClaimableStoppageCalendarDays", "GetClaimableStoppageMixedDayCount"},
            {"Job_TotalNonReportableStoppageWorkDays", "GetNonReportableStoppageWorkDayCount"}, {"Job_TotalNonReportableStoppageCalendarDays", "GetNonReportableStoppageDayCount"},
            {"Job_LatestCreatedMessage", "GetLatestJobMessageText"}, {"Job_LatestCreatedMessageDateTime", "GetLatestJobMessageDate"},
            {"Job_LatestCreatedMessageWithSubject", "GetJobMessageTextMatching"}, {"Job_LatestCreatedMessageWithSubjectDateTime", "GetJobMessageDateMatching"},
            {"Contact_Name", "GetContactWorkflowName"}, {"ContactWorkflow_SingleLineAddress", "GetContactWorkflowAddressSingleLine"},
            {"ContactWorkflow_MultiLineAddress", "GetContactWorkflowAddressMultiLine"}, {"ContactWorkflow_DpLot", "GetContactWorkflowAddressDpLotNumber"},
            {"ContactWorkflow_Block", "GetContactWorkflowAddressBlockNumber"}, {"ContactWorkflow_Section", "GetContactWorkflowAddressSectionNumber"},
            {"ContactWorkflow_PoBox", "GetContactWorkflowAddressPoBoxNumber"}, {"ContactWorkflow_PropertyName", "GetContactWorkflowAddressPropertyName"},
            {"ContactWorkflow_SiteLot", "GetContactWorkflowAddressLotNumber"}, {"ContactWorkflow_SiteAddress1", "GetContactWorkflowAddressAddress1"},
            {"ContactWorkflow_SiteAddress2", "GetContactWorkflowAddressAddress2"}, {"ContactWorkflow_SiteSuburb", "GetContactWorkflowAddressSuburb"},
            {"ContactWorkflow_SiteState", "GetContactWorkflowAddressState"}, {"ContactWorkflow_SitePostcode", "GetContactWorkflowAddressPostCode"},
            {"ContactWorkflow_Country", "GetContactWorkflowAddressCountry"}, {"ContactWorkflow_GoogleMap", "GetContactWorkflowAddressGoogleMapsUrl"},
            {"Person_FullName", "GetPersonFullName"}, {"Person_Honourific", "GetPersonHonorific"},
            {"Person_FirstName", "GetPersonFirstName"}, {"Person_MiddleNames", "GetPersonMiddleNames"},
            {"Person_LastName", "GetPersonLastName"}, {"Person_ReferralSource", "GetPersonReferralSourceDescription"},
            {"Person_PersonalMobileNumber", "GetPersonPersonalMobile"}, {"Person_PersonalPhoneNumber", "GetPersonPersonalPhone"},
            {"Person_PersonalFaxNumber", "GetPersonPersonalFax"}, {"Person_PersonalEmail", "GetPersonPersonalEmail"},
            {"Person_PersonalPrimaryCommunication", "GetPersonPersonalPrimaryCommunicationMethod"}, {"Person_PersonalPrimaryCommunicationValue", "GetPersonPersonalPrimaryCommunicationValue"},
            {"Person_PersonalAddressSingleLineAddress", "GetPersonPersonalAddressSingleLine"}, {"Person_PersonalAddressMultiLineAddress", "GetPersonPersonalAddressMultiLine"},
            {"Person_PersonalAddressPostalCode", "GetPersonPersonalAddressPostCode"}, {"Person_WorkCompanyName", "GetPersonCompanyName"},
            {"Person_WorkJobDescription", "GetPersonJobDescription"}, {"Person_WorkMobileNumber", "GetPersonWorkMobile"},
            {"Person_WorkPhoneNumber", "GetPersonWorkPhone"}, {"Person_WorkDirectNumber", "GetPersonWorkDirect"},
            {"Person_WorkFaxNumber", "GetPersonWorkFax"}, {"Person_WorkEmail", "GetPersonWorkEmail"},
            {"Person_WorkUrl", "GetPersonWorkUrl"}, {"Person_WorkPrimaryCommunication", "GetPersonWorkPrimaryCommunicationMethod"},
            {"Person_WorkPrimaryCommunicationValue", "GetPersonWorkPrimaryCommunicationValue"}, {"Person_WorkAddressSingleLineAddress", "GetPersonWorkAddressSingleLine"},
            {"Person_WorkAddressMultiLineAddress", "GetPersonWorkAddressMultiLine"}, {"Person_WorkAddressPostalCode", "GetPersonWorkAddressPostCode"},
            {"Person_PostalAddressSingleLineAddress", "GetPostalAddressSingleLine"}, {"Person_PostalAddressMultiLineAddress", "GetPostalAddressMultiLine"},
            {"Person_PostalAddressPostalCode", "GetPostalAddressPostCode"}, {"Person_DateOfBirth", "GetPersonDateOfBirthShortDate"},
            {"Workflow_StartDate", "GetWorkflowStartDate"}, {"Workflow_Status", "GetWorkflowStatusName"},
            {"Workflow_EfficiencyPercentage", "GetCriticalPathEfficiencyPercentage"}, {"Workflow_PercentageCompleteDuration", "GetCriticalPathCompletionPercentage"},
            {"Workflow_BaselinePercentageCompleteDuration", "GetBaselineCriticalPathCompletionPercentage"}, {"Workflow_PercentageComplete", "GetWorkflowPercentComplete"},
            {"Workflow_RunningTotalActualDays", "GetWorkflowRunningTotalActualDays"}, {"Workflow_EstimatedTotalWorkDays", "GetWorkflowEstimatedTotalWorkDays"},
            {"Workflow_RunningTotalWorkDays", "GetWorkflowRunningTotalWorkDays"}, {"Workflow_MaxActivityCompletionDate", "GetWorkflowMaximumActivityCompletionDate"},
            {"Workflow_MaxActivityForecastedCompletionDate", "GetWorkflowMaximumActivityForecastedCompletionDate"}, {"Workflow_ServiceCount", "CountActivitiesForService"},
            {"Workflow_ActualTotalWorkDays", "GetWorkflowActualTotalWorkDays"}, {"Workflow_BaselineTotalWorkDays", "GetWorkflowBaselineTotalWorkDays"},
            {"Workflow_ForecastTotalWorkDays", "GetWorkflowForecastTotalWorkDays"}, {"Workflow_ActualRemainingWorkDays", "GetWorkflowActualRemainingWorkDays"},
            {"Workflow_BaselineRemainingWorkDays", "GetWorkflowBaselineRemainingWorkDays"}, {"Workflow_ForecastRemainingWorkDays", "GetWorkflowForecastRemainingWorkDays"},
            {"Workflow_StatusLastUpdatedBy", "GetWorkflowStatusLastUpdatedBy"}, {"Workflow_StatusLastUpdatedOn", "GetWorkflowStatusLastUpdatedOn"},
            {"Workflow_NonWorkDayCalendar", "GetWorkflowCalendar"}, {"Workflow_OccuranceCount", "CountActivitiesForService2"},
            {"Workflow_ActivityCount", "CountActivities"}, {"Workflow_CurrentActivities", "GetReadyActivityDescriptions"},
            {"Workflow_LatestCriticalPathActivity", "GetCriticalPathLatestCompletedActivity"}, {"Workflow_LatestCriticalPathActivityDescription", "GetCriticalPathLatestCompletedActivityDescription"},
            {"Workflow_LastMilestoneDescription", "GetLatestCompletedMilestoneDescription"}, {"Workflow_NextMilestoneDescription", "GetFirstOpenMilestoneDescription"},
            {"Workflow_LastMilestone", "GetLatestCompletedMilestone"}, {"Workflow_NextMilestone", "GetFirstOpenMilestone"},
            {"Workflow_ForecastRelativeToBaselineInWorkDays", "GetForecastRelativeToBaselineInWorkDays"}, {"Workflow_MaxBaselineActivityForecastedCompletionDate", "GetMaximumBaselineActivityForecastedCompletionDate"},
            {"Workflow_BaselineOnTime", "IsOnTime"}, {"Workflow_PreferredvsBaseline", "GetPreferredRelativeToBaselineInWorkDays"},
            {"Activity_Workflow", "GetActivityWorkflow"}, {"Activity_NotApplicable", "IsActivityNotApplicable"},
            {"Activity_BookedStartDate", "GetBookedStartDate"}, {"Activity_ForecastedStartDate", "GetForecastedStartDate"},
            {"Activity_StartDate", "GetActualStartDate"}, {"Activity_PreferredStartDate", "GetPreferredStartDate"},
            {"Activity_ForecastedCompletionDate", "GetForecastedCompletionDate"}, {"Activity_BookedCompletionDate", "GetBookedCompletionDate"},
            {"Activity_CompletionDate", "GetCompletionDate"}, {"Activity_PreferredCompletionDate", "GetPreferredCompletionDate"},
            {"Activity_NaCompletionDisplay", "GetNaCompletionDisplay"}, {"Activity_Baseline_StartDate", "GetBaselinePreferredStartDate"},
            {"Activity_Baseline_CompletionDate", "GetBaselinePreferredCompletionDate"}, {"Activity_Service", "GetActivityService"},
            {"Activity_Service_CostCode", "GetServiceCostCode"}, {"Activity_ServiceProvider", "GetActivityServiceProvider"},
            {"Activity_ServiceProvider_OrganisationName", "GetServiceProviderName"}, {"Activity_ServiceProvider_OrganisationTradingAsName", "GetServiceProviderTradingName"},
            {"Activity_ServiceProvider_OrganisationPreferredName", "GetServiceProviderPreferredName"}, {"Activity_ServiceProvider_SingleLineAddress", "GetServiceProviderSingleLineAddress"},
            {"Activity_ServiceProvider_WorkPhoneNo", "GetServiceProviderWorkPhone"}, {"Activity_ServiceProvider_PrimaryContact_FullName", "GetServiceProviderPrimaryContactName"},
            {"Activity_ServiceProvider_PrimaryContact_WorkEmail", "GetServiceProviderPrimaryContactEmail"}, {"Activity_ServiceProvider_PrimaryContact_MobileNo", "GetServiceProviderPrimaryContactMobile"},
            {"Activity_User", "GetActivityUser"}, {"Activity_User_FullName", "GetUserFullName"},
            {"Activity_User_FirstName", "GetUserFirstName"}, {"Activity_User_Surname", "GetUserLastName"},
            {"Activity_User_WorkEmail", "GetUserWorkEmail"}, {"Activity_DaysUntilPreferredCompletion", "GetDaysUntilPreferredCompletion"},
            {"Activity_Description", "GetActivityDescription"}, {"Activity_Duration", "GetActivityDuration"},
            {"Activity_Milestone", "IsActivityMilestone"}, {"Activity_Offset", "GetActivityOffset"},
            {"Activity_SequenceNo", "GetActivitySequence"}, {"Activity_ServiceType_Description", "GetServiceTypeDescription"},
            {"Activity_TotalCalendarDays", "GetCalendarDurationDays"}, {"Activity_TotalWorkDays", "GetWorkDurationDays"},
            {"Activity_IsCompleteNotNAd", "IsActivityCompletedApplicable"}, {"Activity_IsComplete", "IsActivityComplete"},
            {"Activity_LatestCreatedMessage", "GetLatestActivityMessageText"}, {"Activity_LatestCreatedMessageDateTime", "GetLatestActivityMessageDate"},
            {"Activity_LatestCreatedMessageWithSubject", "GetActivityMessageTextMatching"}, {"Activity_LatestCreatedMessageWithSubjectDateTime", "GetActivityMessageDateMatching"},
            {"Contact_AssignedCategories", "GetContactCategoriesCommaDelimited"}, {"Contact_Salesperson", "GetContactSalesperson"},
            {"Contact_SalespersonLogonName", "GetSalespersonLogonName"}, {"Contact_SalespersonFullName", "GetSalespersonFullName"},
            {"Contact_SalespersonFirstName", "GetSalespersonFirstName"}, {"Contact_SalespersonSurname", "GetSalespersonLastName"},
            {"Contact_SalespersonJobDescription", "GetSalespersonJobDescription"}, {"Contact_SalespersonWorkPrimaryCommunicationValue", "GetSalespersonWorkPrimaryCommunicationValue"},
            {"Contact_SalespersonWorkDirectNumber", "GetSalespersonWorkDirect"}, {"Contact_SalespersonWorkMobile", "GetSalespersonWorkMobile"},
            {"Contact_SalespersonWorkEmail", "GetSalespersonWorkEmail"}, {"Contact_SalespersonWorkPhone", "GetSalespersonWorkPhone"},
            {"Contact_SalespersonManager", "GetSalespersonManagerFullName"}, {"System_DifferenceBetween", "SubtractNullableInts"},
            {"System_DaysAfterDateCalendar", "AddDaysToDate"}, {"System_DaysBeforeDateCalendar", "SubtractDaysFromDate"},
            {"System_DaysAfterDateWork", "AddWorkDays"}, {"System_DaysBeforeDateWork", "SubtractWorkDays"},
            {"System_DaysBetweenDatesWork", "CountWorkDaysBetween"}, {"System_DaysSinceDateWork", "CountWorkDaysUntilNow"},
            {"System_True", "AlwaysTrue"}, {"System_False", "AlwaysFalse"},
            {"Person_PersonalAddressLotNumber", "GetPersonPersonalAddressLotNumber"}, {"Person_PersonalAddressDpLotNumber", "GetPersonPersonalAddressDpLotNumber"},
            {"Person_PersonalAddressBlockNumber", "GetPersonPersonalAddressBlockNumber"}, {"Person_PersonalAddressSectionNumber", "GetPersonPersonalAddressSectionNumber"},
            {"Person_PersonalAddressPoBoxNumber", "GetPersonPersonalAddressPoBoxNumber"}, {"Person_PersonalAddressPropertyName", "GetPersonPersonalAddressPropertyName"},
            {"Person_PersonalAddressAddress1", "GetPersonPersonalAddressAddress1"}, {"Person_PersonalAddressAddress2", "GetPersonPersonalAddressAddress2"},
            {"Person_PersonalAddressSuburb", "GetPersonPersonalAddressSuburb"}, {"Person_PersonalAddressState", "GetPersonPersonalAddressState"},
            {"Person_PersonalAddressCountry", "GetPersonPersonalAddressCountry"}, {"Person_PersonalAddressGoogleMapsUrl", "GetPersonPersonalAddressGoogleMapsUrl"},
            {"Person_WorkAddressLotNumber", "GetPersonWorkAddressLotNumber"}, {"Person_WorkAddressDpLotNumber", "GetPersonWorkAddressDpLotNumber"},
            {"Person_WorkAddressBlockNumber", "GetPersonWorkAddressBlockNumber"}, {"Person_WorkAddressSectionNumber", "GetPersonWorkAddressSectionNumber"},
            {"Person_WorkAddressPoBoxNumber", "GetPersonWorkAddressPoBoxNumber"}, {"Person_WorkAddressPropertyName", "GetPersonWorkAddressPropertyName"},
            {"Person_WorkAddressAddress1", "GetPersonWorkAddressAddress1"}, {"Person_WorkAddressAddress2", "GetPersonWorkAddressAddress2"},
            {"Person_WorkAddressSuburb", "GetPersonWorkAddressSuburb"}, {"Person_WorkAddressState", "GetPersonWorkAddressState"},
            {"Person_WorkAddressCountry", "GetPersonWorkAddressCountry"}, {"Person_WorkAddressGoogleMapsUrl", "GetPersonWorkAddressGoogleMapsUrl"},
            {"Person_PostalAddressLotNumber", "GetPostalAddressLotNumber"}, {"Person_PostalAddressDpLotNumber", "GetPostalAddressDpLotNumber"},
            {"Person_PostalAddressBlockNumber", "GetPostalAddressBlockNumber"}, {"Person_PostalAddressSectionNumber", "GetPostalAddressSectionNumber"},
            {"Person_PostalAddressPoBoxNumber", "GetPostalAddressPoBoxNumber"}, {"Person_PostalAddressPropertyName", "GetPostalAddressPropertyName"},
            {"Person_PostalAddressAddress1", "GetPostalAddressAddress1"}, {"Person_PostalAddressAddress2", "GetPostalAddressAddress2"},
            {"Person_PostalAddressSuburb", "GetPostalAddressSuburb"}, {"Person_PostalAddressState", "GetPostalAddressState"},
            {"Person_PostalAddressCountry", "GetPostalAddressCountry"}, {"Person_PostalAddressGoogleMapsUrl", "GetPostalAddressGoogleMapsUrl"},
            {"ServiceProvider_OrganisationName", "GetServiceProviderName"}, {"ServiceProvider_OrganisationTradingAsName", "GetServiceProviderTradingName"},
            {"ServiceProvider_OrganisationPreferredName", "GetServiceProviderPreferredName"}, {"ServiceProvider_MultiAddress", "GetServiceProviderMultiLineAddress"},
            {"ServiceProvider_Postcode", "GetServiceProviderPostCode"}, {"ServiceProvider_WorkPhoneNo", "GetServiceProviderWorkPhone"},
            {"ServiceProvider_WorkFaxNo", "GetServiceProviderWorkFax"}, {"ServiceProvider_LicenseNo", "GetServiceProviderLicenseNumber"},
            {"ServiceProvider_LicenseNo2", "GetServiceProviderLicenseNumber2"}, {"ServiceProvider_ABN", "GetServiceProviderAbn"},
            {"ServiceProvider_SingleLineAddress", "GetServiceProviderSingleLineAddress"}, {"ServiceProvider_LotNumber", "GetServiceProviderLotNumber"},
            {"ServiceProvider_DpLotNumber", "GetServiceProviderDpLotNumber"}, {"ServiceProvider_BlockNumber", "GetServiceProviderBlockNumber"},
            {"ServiceProvider_SectionNumber", "GetServiceProviderSectionNumber"}, {"ServiceProvider_PoBoxNumber", "GetServiceProviderPoBoxNumber"},
            {"ServiceProvider_PropertyName", "GetServiceProviderPropertyName"}, {"ServiceProvider_Address1", "GetServiceProviderAddress1"},
            {"ServiceProvider_Address2", "GetServiceProviderAddress2"}, {"ServiceProvider_Suburb", "GetServiceProviderSuburb"},
            {"ServiceProvider_State", "GetServiceProviderState"}, {"ServiceProvider_Country", "GetServiceProviderCountry"},
            {"ServiceProvider_GoogleMapsUrl", "GetServiceProviderGoogleMapsUrl"}, {"ServiceProvider_EntityCode", "GetServiceProviderEntityCode"}}

    ''' <summary>
    ''' Resolves the code in a fixed order: the FunctionCache name table first, then the codes
    ''' handled inline here, then the reflective property path. A code present in the table
    ''' therefore never reaches the later tiers, even if a property of the same name exists.
    ''' </summary>
    Protected Overrides Function GetInnerFunction() As [Delegate]
        Dim methodName As String = Nothing
        ' The part before the first underscore names the entity and picks the overload. For
        ' example, "Activity_User_FullName" passes "Activity", while "User_FullName" passes
        ' "User", although both map to GetUserFullName. The lookup uses the dictionary's default
        ' comparer, so the code's case must match exactly.
        If s_FunctionCacheMethodNames.TryGetValue(m_SystemCode, methodName) Then Return FunctionCache.Instance.GetDelegate(methodName, m_SystemCode.Split("_"c).First)

        Select Case m_SystemCode
            Case "System_CurrentDateAndTime"
                ' Date.Now is read each time the delegate is invoked, not when it is built, so a
                ' cached delegate keeps giving the current time.
                Return New Func(Of Date)(Function() Date.Now)
            Case "System_DaysBetweenDatesCalendar"
                ' Calendar-day counts pass Nothing as the workflow calendar. The two dates come
                ' straight from the caller in from/to order.
                Return New Func(Of Date?, Date?, Integer?)(Function(fromDate, toDate) GetDaysBetween(fromDate, toDate, "CalendarDaysBetween", Nothing, False))
            Case "System_DaysSinceDateCalendar"
                Return New Func(Of Date?, Integer?)(Function(fromDate) GetDaysBetween(fromDate, Date.Today, "CalendarDaysBetween", Nothing, False))
            Case "System_DaysUntilDateCalendar"
                Return New Func(Of Date?, Integer?)(Function(toDate) GetDaysBetween(Date.Today, toDate, "CalendarDaysBetween", Nothing, False))
            Case "System_DaysUntilDateWork"
                ' Work-day counts need a calendar, so the caller supplies it as the delegate's
                ' second parameter. This contrasts with the calendar-day variants above, which
                ' take none.
                Return New Func(Of Date?, NonWorkDayWorkflowCalendar, Integer?)(Function(toDate, calendar) GetDaysBetween(Date.Today, toDate, "WorkDaysBetween", calendar, False))
            Case "Activity_DatabuildOrderInformation"
                ' TryCast yields Nothing for an Activity that is not a JobActivity. The ?. then
                ' makes the whole result Nothing instead of reading order numbers.
                Return New Func(Of Activity, String)(Function(a) TryCast(a, JobActivity)?.DatabuildOrders.ToCommaSeperatedString(Function(db) db.OrderNumber))
            Case "Activity_LatestCompletedActivityDate"
                ' GetCompletedActivities sorts by completion date ascending, so LastOrDefault is
                ' the latest completion. For an empty or all-open list, LastOrDefault gives
                ' Nothing and ?. turns that into a Nothing date. The list itself must not be
                ' Nothing, since Where throws on a Nothing source.
                Return New Func(Of IEnumerable(Of Activity), Date?)(Function(activities) GetCompletedActivities(activities).LastOrDefault?.CompletionDate)
            Case "Activity_LatestCompletedActivityName"
                ' Same selection as the date variant above, returning the Description of the
                ' latest completed activity instead.
                Return New Func(Of IEnumerable(Of Activity), String)(Function(activities) GetCompletedActivities(activities).LastOrDefault?.Description)
            Case "Activity_EarliestCompletedActivityDate"
                ' FirstOrDefault on the ascending order gives the earliest completion. Its date is
                ' Nothing when nothing is completed.
                Return New Func(Of IEnumerable(Of Activity), Date?)(Function(activities) GetCompletedActivities(activities).FirstOrDefault?.CompletionDate)
            Case "Activity_EarliestCompletedActivityName"
                ' Same selection as the earliest-date variant, returning the Description instead.
                Return New Func(Of IEnumerable(Of Activity), String)(Function(activities) GetCompletedActivities(activities).FirstOrDefault?.Description)
        End Select

        ' Any code not handled above is read as a property path. A code that cannot be resolved
        ' that way throws InvalidOperationException here, when the delegate is built, rather than
        ' when it is called.
        Return GetPropertyPathFunction()
    End Function

    ''' <summary>Completed activities, earliest completion first.</summary>
    Private Shared Function GetCompletedActivities(activities As IEnumerable(Of Activity)) As IEnumerable(Of Activity)
        ' Nothing entries and incomplete activities are dropped before sorting, so callers may
        ' pass sparse lists. OrderBy is stable, so activities with equal dates keep their input
        ' order. A Nothing CompletionDate sorts before any date. The query is deferred and is
        ' re-evaluated on each enumeration.
        Return activities.Where(Function(a) a IsNot Nothing AndAlso a.IsComplete).OrderBy(Function(a) a.CompletionDate)
    End Function

    ''' <summary>
    ''' Catalogue codes whose path reads the entity under other names: a Client's numbers, email
    ''' and addresses are its Work* values, WorkAddress and PostalAddress; its code is EntityCode.
    ''' A contact's Work company and job description are CompanyName and JobDescription, creation
    ''' times are CreatedOn, an Activity's stoppage reason and Job are a JobActivity's (Nothing for
    ''' another Activity), and a variation's Job is its ParentJob.
    ''' </summary>
    Private Shared ReadOnly s_PropertyPathAliases As New Dictionary(Of String, String) From {
            {"Client_MobileNumber", "Client_WorkMobile"}, {"Client_PhoneNumber", "Client_WorkPhone"},
            {"Client_DirectNumber", "Client_WorkDirect"}, {"Client_FaxNumber", "Client_WorkFax"},
            {"Client_Email", "Client_WorkEmail"}, {"Client_Url", "Client_WorkUrl"},
            {"Client_PrimaryCommunication", "Client_WorkPrimaryCommunicationMethod"}, {"Client_PrimaryCommunicationValue", "Client_WorkPrimaryCommunicationValue"},
            {"Client_ClientCode", "Client_EntityCode"}, {"Client_MultilineAddress", "Client_WorkAddress_MultiLineAddress"},
            {"Client_SingleLineAddress", "Client_WorkAddress_SingleLineAddress"}, {"Client_LotNumber", "Client_WorkAddress_LotNumber"},
            {"Client_DpLotNumber", "Client_WorkAddress_DpLotNumber"}, {"Client_BlockNumber", "Client_WorkAddress_BlockNumber"},
            {"Client_SectionNumber", "Client_WorkAddress_SectionNumber"}, {"Client_PoBoxNumber", "Client_WorkAddress_PoBoxNumber"},
            {"Client_PropertyName", "Client_WorkAddress_PropertyName"}, {"Client_Address1", "Client_WorkAddress_Address1"},
            {"Client_Address2", "Client_WorkAddress_Address2"}, {"Client_Suburb", "Client_WorkAddress_Suburb"},
            {"Client_State", "Client_WorkAddress_State"}, {"Client_Postcode", "Client_WorkAddress_PostCode"},
            {"Client_Country", "Client_WorkAddress_Country"}, {"Client_GoogleMapsUrl", "Client_WorkAddress_GoogleMapsUrl"},
            {"Client_PostalMultilineAddress", "Client_PostalAddress_MultiLineAddress"}, {"Client_PostalSingleLineAddress", "Client_PostalAddress_SingleLineAddress"},
            {"Client_PostalLotNumber", "Client_PostalAddress_LotNumber"}, {"Client_PostalDpLotNumber", "Client_PostalAddress_DpLotNumber"},
            {"Client_PostalBlockNumber", "Client_PostalAddress_BlockNumber"}, {"Client_PostalSectionNumber", "Client_PostalAddress_SectionNumber"},
            {"Client_PostalPoBoxNumber", "Client_PostalAddress_PoBoxNumber"}, {"Client_PostalPropertyName", "Client_PostalAddress_PropertyName"},
            {"Client_PostalAddress1", "Client_PostalAddress_Address1"}, {"Client_PostalAddress2", "Client_PostalAddress_Address2"},
            {"Client_PostalSuburb", "Client_PostalAddress_Suburb"}, {"Client_PostalState", "Client_PostalAddress_State"},
            {"Client_PostalPostcode", "Client_PostalAddress_PostCode"}, {"Client_PostalCountry", "Client_PostalAddress_Country"},
            {"Client_PostalGoogleMapsUrl", "Client_PostalAddress_GoogleMapsUrl"},
            {"Client_PrimaryContact_WorkCompanyName", "Client_PrimaryContact_CompanyName"}, {"Client_SecondaryContact_WorkCompanyName", "Client_SecondaryContact_CompanyName"},
            {"Client_PrimaryContact_WorkJobDescription", "Client_PrimaryContact_JobDescription"}, {"Client_SecondaryContact_WorkJobDescription", "Client_SecondaryContact_JobDescription"},
            {"Client_CreationDate", "Client_CreatedOn"}, {"Activity_StoppageReason", "JobActivity_StoppageReason"}, {"Activity_Job", "JobActivity_Job"},
            {"JobVariation_MarkUpCostExGst", "JobVariation_MarkedUpCostExGst"}, {"JobVariation_CreationTime", "JobVariation_CreatedOn"},
            {"JobVariation_LastUpdatedTime", "JobVariation_LastUpdatedOn"}, {"JobVariation_VariationApprovalLastUpdatedOn", "JobVariation_ApprovalStateLastUpdatedOn"},
            {"JobVariation_VariationApprovalLastUpdatedBy", "JobVariation_ApprovalStateLastUpdatedBy"}, {"JobVariation_Job", "JobVariation_ParentJob"},
            {"JobVariation_JobWorkflowStatus", "JobVariation_ParentJob_WorkflowStatus"}}

    ''' <summary>
    ''' Reads a code such as "Client_PrimaryContact_FirstName" as a path from the entity named
    ''' first: each step is the parameterless method Get&lt;step&gt; when there is one (here
    ''' Client.GetPrimaryContact, a Person), else the property &lt;step&gt;, in any case
    ''' (Person.FirstName).
    ''' A Nothing on the way gives Nothing. The input is the code's own entity; an alias that reads
    ''' a subclass of it gives Nothing for any other kind.
    ''' </summary>
    Private Function GetPropertyPathFunction() As [Delegate]
        ' TryGetValue fills this only when the code has an alias. Otherwise the code itself is
        ' split.
        Dim path As String = Nothing
        ' For example, "Client_Email" becomes "Client_WorkEmail" and then {"Client", "WorkEmail"},
        ' while "Client_PrimaryContact_FirstName" has no alias and splits into three segments.
        Dim segments = If(s_PropertyPathAliases.TryGetValue(m_SystemCode, path), path, m_SystemCode).Split("_"c)
        ' The first segment is looked up as a type in SystemFunction's own assembly and namespace.
        ' Assembly.GetType returns Nothing when no such type exists, and then every later segment
        ' fails to resolve and the loop throws.
        Dim currentType As Type = GetType(SystemFunction).Assembly.GetType(GetType(SystemFunction).Namespace & "." & segments.First)
        ' The input type comes from the code itself, not the alias. For "Activity_Job" the path
        ' starts at JobActivity, but the delegate still accepts any Activity.
        Dim inputType As Type = GetType(SystemFunction).Assembly.GetType(GetType(SystemFunction).Namespace & "." & m_SystemCode.Split("_"c).First)
        ' A separate copy is kept because the lambda on the next line captures a variable, not its
        ' value. Capturing currentType would see the final return type after the loop has advanced
        ' it.
        Dim pathType As Type = currentType
        ' The first step turns an input of the wrong kind into Nothing. For example, a plain
        ' Activity given to "Activity_Job" yields Nothing instead of a reflection error on the
        ' JobActivity property.
        Dim steps As New List(Of Func(Of Object, Object)) From {Function(o) If(pathType.IsInstanceOfType(o), o, Nothing)}
        For Each segment In segments.Skip(1)
            ' A public parameterless Get<segment> method takes precedence over a property. The
            ' method name match is case-sensitive, whereas the property match on the next line is
            ' not.
            Dim getter = currentType?.GetMethod("Get" & segment, Type.EmptyTypes)
            ' Among public properties whose names differ only by case, the first one returned by
            ' reflection wins.
            Dim segmentProperty = currentType?.GetProperties().FirstOrDefault(Function(p) String.Equals(p.Name, segment, StringComparison.OrdinalIgnoreCase))
            If getter IsNot Nothing Then
                ' getter and segmentProperty are declared inside the loop, so each step's lambda
                ' keeps the member resolved in its own iteration.
                steps.Add(Function(o) getter.Invoke(o, Nothing))
                ' The path advances by the declared return type, not the runtime type. A member
                ' that exists only on a subclass of that type is therefore not found in a later
                ' segment.
                currentType = getter.ReturnType
            ElseIf segmentProperty IsNot Nothing Then
                steps.Add(Function(o) segmentProperty.GetValue(o))
                currentType = segmentProperty.PropertyType
            Else
                ' An unresolvable segment fails when the delegate is built. No partial reader is
                ' ever returned.
                Throw New InvalidOperationException($"System Function ""{m_SystemCode}"" cannot be calculated.")
            End If
        Next
        ' Aggregate threads the value through each step and skips the remaining steps once a value
        ' is Nothing. For example, "Client_PrimaryContact_FirstName" on a Client with no primary
        ' contact yields Nothing after the second step, and FirstName is never read.
        Return CreateTypedReader(inputType, currentType, Function(o) steps.Aggregate(o, Function(value, readStep) If(value Is Nothing, Nothing, readStep(value))))
    End Function

    ''' <summary>
    ''' Wraps an untyped reader as Func(Of input, result), so that ParameterTypes and ReturnType
    ''' describe it. Value-type results become Nullable, so a missing value stays Nothing.
    ''' </summary>
    Private Shared Function CreateTypedReader(inputType As Type, resultType As Type, read As Func(Of Object, Object)) As [Delegate]
        ' For example, Integer becomes Integer?, while a String or an existing Date? is left
        ' unchanged. Without this, converting a Nothing result to a non-nullable value type would
        ' throw inside the compiled lambda.
        If resultType.IsValueType AndAlso Nullable.GetUnderlyingType(resultType) Is Nothing Then resultType = GetType(Nullable(Of )).MakeGenericType(resultType)
        ' The parameter is typed as the entity, so the compiled delegate's signature shows the
        ' real input type rather than Object.
        Dim input = Expression.Parameter(inputType)
        ' Builds input => CType(read(CObj(input)), resultType) and compiles it on every call;
        ' nothing is cached here. The final conversion throws InvalidCastException if read returns
        ' an object of another type.
        Return Expression.Lambda(Expression.Convert(Expression.Invoke(Expression.Constant(read), Expression.Convert(input, GetType(Object))), resultType), input).Compile()
    End Function

    Partial Friend NotInheritable Class FunctionCache

        ''' <summary>
        ''' A single shared instance. Every delegate from GetDelegate is bound to it, so any state
        ''' it holds is shared by all system functions.
        ''' </summary>
        Friend Shared ReadOnly Instance As New FunctionCache

        ''' <summary>
        ''' The named method bound to this cache as a Func. Of overloads, the one whose first
        ''' parameter is the code's entity is taken (e.g. Activity for "Activity_User_FullName").
        ''' </summary>
        Friend Function GetDelegate(methodName As String, entityTypeName As String) As [Delegate]
            ' Only non-public instance methods are candidates, and the name must match exactly.
            ' Public or Shared methods of the same name are never bound.
            Dim candidates = GetType(FunctionCache).GetMethods(Reflection.BindingFlags.Instance Or Reflection.BindingFlags.NonPublic).Where(Function(m) m.Name = methodName).ToList()
            ' The entity is compared with the parameter type's short Name, so namespaces are
            ' ignored. If no overload's first parameter matches, Single requires exactly one
            ' candidate and throws InvalidOperationException for none or for several.
            Dim method = If(candidates.FirstOrDefault(Function(m) m.GetParameters().FirstOrDefault()?.ParameterType.Name = entityTypeName), candidates.Single())
            ' Parameter types followed by the return type, so a method taking an Activity and
            ' returning a String becomes Func(Of Activity, String). A Sub has no usable return
            ' type and cannot be bound this way.
            Dim funcTypes = method.GetParameters().Select(Function(p) p.ParameterType).Concat({method.ReturnType}).ToArray()
            ' Bound to Me, so invoking the delegate runs the method on this shared instance.
            Return [Delegate].CreateDelegate(Expression.GetFuncType(funcTypes), Me, method)
        End Function

        ''' <summary>
        ''' Holds a service and exposes MatchesService as a predicate over activities.
        ''' </summary>
        Private Class ActivityServiceFilter
            Public Property TargetService As Service
            Public Function MatchesService(a As Activity) As Boolean
                ' Compares through IDataKeySupport.Equivalent rather than by reference, so two
                ' separately loaded copies of a service can still match.
                Return IDataKeySupport.Equivalent(a.Service, TargetService)
            End Function
        End Class

        ''' <summary>Matches messages by subject, ignoring case.</summary>
        Private Class MessageSubjectFilter
            ''' <summary>
            ''' The subject every matching message must have.
            ''' </summary>
            Public Property Subject As String
            Public Function MatchesSubject(m As Message) As Boolean
                ' Uses current-culture rules. Two Nothing subjects count as equal, but Nothing
                ' does not equal an empty string.
                Return String.Equals(m.Subject, Subject, StringComparison.CurrentCultureIgnoreCase)
            End Function
        End Class

        ''' <summary>
        ''' These four classes add no members. They differ from MessageSubjectFilter and from each
        ''' other only by type.
        ''' </summary>
        Private Class JobMessageDateFilter : Inherits MessageSubjectFilter : End Class
        Private Class JobMessageTextFilter : Inherits MessageSubjectFilter : End Class
        Private Class ActivityMessageDateFilter : Inherits MessageSubjectFilter : End Class
        Private Class ActivityMessageTextFilter : Inherits MessageSubjectFilter : End Class

    End Class

    ''' <summary>
    ''' Exists / Has Value. The pre-canned value is what a Nothing input gives (NothingReturnValue).
    ''' </summary>
    Private Class BooleanFunction
        Inherits SystemFunction

        ''' <summary>
        ''' Passes Nothing as the category to no special effect: the base constructor lists the
        ''' function only when a category is given.
        ''' </summary>
        Public Sub New(name As String, instructions As String, systemCode As String, preCannedValue As Object, category As FunctionCategory)
            MyBase.New(name, instructions, systemCode, category)
            ' The base-class field that the summary describes as the result for a Nothing input.
            m_NothingReturnValue = preCannedValue
        End Sub

        Protected Overrides Function GetInnerFunction() As [Delegate]
            ' The code must match exactly. "Boolean_HasValue" also rejects empty and
            ' whitespace-only text: "  " gives False, while a number 0 gives True because its text
            ' is "0".
            If m_SystemCode = "Boolean_HasValue" Then Return New Func(Of Object, Boolean)(Function(input) input IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(input.ToString()))
            ' Every other code is a pure Nothing check, so an empty string counts as existing and
            ' gives True.
            Return New Func(Of Object, Boolean)(Function(input) input IsNot Nothing)
        End Function
    End Class

    ''' <summary>
    ''' One value (expiry date, comment, company or policy number) of a statutory requirement of
    ''' the Activity's Service Provider.
    ''' </summary>
    Private Class StatutoryRequirementFunction
        Inherits SystemFunction

        ''' <summary>
        ''' The requirement whose CodeNumber selects which of the provider's requirements to read.
        ''' </summary>
        Private ReadOnly m_Requirement As Code
        ''' <summary>
        ''' The StatutoryRequirement property to return. It is resolved once, when the function is
        ''' built.
        ''' </summary>
        Private ReadOnly m_ValueProperty As Reflection.PropertyInfo

        Public Sub New(requirement As Code, descriptor As BusinessEntityPropertyDescriptor, category As FunctionCategory)
            ' The system code embeds both the requirement's code number and the property name, so
            ' each requirement and property pair gets its own code. GetInnerFunction is
            ' overridden, so that code is never parsed as a property path.
            MyBase.New($"Service Provider's {requirement.Name} {descriptor.Name.ToSpaceSeperatedPascalCaseString}",
                       $"Gets the {descriptor.Name.ToSpaceSeperatedPascalCaseString} of a Service Provider's {requirement.Name}.",
                       $"ServiceProvider_StatutoryRequirement_{requirement.CodeNumber}_{descriptor.Name}", category)
            m_Requirement = requirement
            ' descriptor.Name must name a public property of ServiceProvider.StatutoryRequirement
            ' with matching case. Its PropertyType later becomes the delegate's result type.
            m_ValueProperty = GetType(ServiceProvider.StatutoryRequirement).GetProperty(descriptor.Name)
        End Sub

        Protected Overrides Function GetInnerFunction() As [Delegate]
            ' The input is always an Activity. CreateTypedReader makes a value-typed property,
            ' such as an expiry date, nullable, so a missing requirement reads as Nothing.
            Return CreateTypedReader(GetType(Activity), m_ValueProperty.PropertyType,
                                     Function(a)
                                         ' A Nothing activity or service provider stops the chain
                                         ' with Nothing. StatutoryRequirements itself is read
                                         ' without ?., so a provider that is present must supply a
                                         ' list. When several requirements share the code number,
                                         ' the first is used.
                                         Dim requirement = DirectCast(a, Activity)?.ServiceProvider?.StatutoryRequirements.FirstOrDefault(Function(sr) sr.StatutoryRequirementCode?.CodeNumber = m_Requirement.CodeNumber)
                                         ' No matching requirement gives Nothing rather than the
                                         ' property's default value.
                                         Return If(requirement Is Nothing, Nothing, m_ValueProperty.GetValue(requirement))
                                     End Function)
        End Function
    End Class

    ''' <summary>
    ''' A catalogue entry for one custom control. TFunctionParameter is whatever entity the supplied
    ''' function turns into a value container.
    ''' </summary>
    Private Class SystemCustomControlFunction(Of TFunctionParameter)
        Inherits SystemFunction

        Public Sub New(customField As CustomControl, nameTemplate As String, descriptionTemplate As String, systemCodeTemplate As String, customValueContainerOrErrorMessageFunction As Func(Of TFunctionParameter, Object))
            ' The label replaces "<Label>" in the name and description, and the control's ID
            ' replaces the template text in the system code. Category is Nothing, so these entries
            ' are not added to any category.
            MyBase.New(nameTemplate.Replace("<Label>", customField.Label), descriptionTemplate.Replace("<Label>", customField.Label),
                       systemCodeTemplate.Replace(CUSTOM_CONTROL_TEMPLATE_RELACEMENT_TEXT, customField.CustomControlID.ToString()), Nothing)
            CustomControl = customField
            ' Me is needed because the parameter has the same name as the property.
            Me.CustomValueContainerOrErrorMessageFunction = customValueContainerOrErrorMessageFunction
        End Sub

        Private _CustomValueContainerOrErrorMessageFunction As Func(Of TFunctionParameter, Object)
        ''' <summary>
        ''' Maps the function's input either to an ICustomControlValueContainer or to some other
        ''' object. The text branch treats that other object as an error message.
        ''' </summary>
        Public Property CustomValueContainerOrErrorMessageFunction As Func(Of TFunctionParameter, Object)
            Get
                Return _CustomValueContainerOrErrorMessageFunction
            End Get
            Set(value As Func(Of TFunctionParameter, Object))
                _CustomValueContainerOrErrorMessageFunction = value
            End Set
        End Property

        Private _CustomControl As CustomControl
        ''' <summary>
        ''' Values are matched to this instance by reference in GetInnerFunction, so replacing it
        ''' with an equal but distinct object stops matches.
        ''' </summary>
        Public Property CustomControl As CustomControl
            Get
                Return _CustomControl
            End Get
            Set(value As CustomControl)
                _CustomControl = value
            End Set
        End Property

        Protected Overrides Function GetInnerFunction() As [Delegate]
            ' The value type picks the delegate's return type: Decimal, nullable DateTime or
            ' String.
            Select Case Me.CustomControl.ValueType
                Case CustomControl.CustomControlValueTypeEnum.Number, CustomControl.CustomControlValueTypeEnum.Currency
                    Return New Func(Of TFunctionParameter, Decimal)(
                        Function(p As TFunctionParameter)
                            Dim vc = TryCast(CustomValueContainerOrErrorMessageFunction(p), ICustomControlValueContainer)
                            ' Because the delegate returns Decimal, Nothing here and at the next
                            ' check becomes 0, so a missing container or value reads as zero
                            ' rather than null.
                            If vc Is Nothing Then Return Nothing

                            ' Matches by reference, so CustomControl must be the same instance
                            ' held in the container's values; if several match, the first is used.
                            Dim v = vc.CustomControlValues.FirstOrDefault(Function(ccv) ccv.CustomControl Is Me.CustomControl)
                            ' Covers both a container with no value for this control and a value
                            ' that is Nothing.
                            If v?.Value Is Nothing Then
                                Return Nothing
                            End If

                            ' The stored value must be boxed as Decimal; a boxed Double or Integer
                            ' throws InvalidCastException.
                            Return DirectCast(v.Value, Decimal)
                        End Function)

                Case CustomControl.CustomControlValueTypeEnum.Date, CustomControl.CustomControlValueTypeEnum.DateAndTime
                    Return New Func(Of TFunctionParameter, DateTime?)(
                        Function(p As TFunctionParameter)
                            Dim vc = TryCast(CustomValueContainerOrErrorMessageFunction(p), ICustomControlValueContainer)
                            ' Here Nothing stays a null DateTime?, unlike the Decimal branch, so a
                            ' missing container is distinguishable from a real date.
                            If vc Is Nothing Then Return Nothing

                            ' Same reference match as the number branch: the first value whose
                            ' CustomControl is this very instance.
                            Dim v = vc.CustomControlValues.FirstOrDefault(Function(ccv) ccv.CustomControl Is Me.CustomControl)
                            ' No matching value gives null. A matching value holding Nothing is
                            ' handled by the DirectCast below.
                            If v Is Nothing Then Return Nothing

                            ' Works for a boxed DateTime or Nothing, so an unset date stays null
                            ' instead of becoming a default date.
                            Return DirectCast(v.Value, DateTime?)
                        End Function)

                Case CustomControl.CustomControlValueTypeEnum.Text, CustomControl.CustomControlValueTypeEnum.Email, CustomControl.CustomControlValueTypeEnum.Url, CustomControl.CustomControlValueTypeEnum.UncPath
                    ' No Func type is written out here, so the delegate type is the one the
                    ' compiler infers from a lambda that takes TFunctionParameter and returns
                    ' String.
                    Return Function(p As TFunctionParameter)
                               ' The supplied function must not return Nothing. The ToString call
                               ' below would then fail instead of giving a message.
                               Dim vcOrMessage = CustomValueContainerOrErrorMessageFunction(p)
                               Dim vc = TryCast(vcOrMessage, ICustomControlValueContainer)
                               ' Anything that is not a container is taken as an error message and
                               ' returned as the text.
                               If vc Is Nothing Then Return vcOrMessage.ToString

                               ' Same first-match-by-reference rule as the other branches.
                               Dim v = vc.CustomControlValues.FirstOrDefault(Function(ccv) ccv.CustomControl Is Me.CustomControl)
                               ' A missing value or control gives an empty string, not Nothing.
                               Return If(v?.Value, String.Empty).ToString
                           End Function

                Case CustomControl.CustomControlValueTypeEnum.FunctionCall
                    ' FunctionCall controls get no delegate. Building one throws, and the message
                    ' is not meant for display.
                    Throw New NotImplementedException("Function Calls are not supported as Functions. This will not happen. Fuck that and all it stands for.")

                Case Else
                    ' Any value type not listed above also fails at build time, with the type's
                    ' name in the message so the unhandled kind can be identified.
                    Throw New NotImplementedException("Custom control value type """ & Me.CustomControl.ValueType.ToString & """ not implemented.")
            End Select
        End Function
    End Class

End Class
