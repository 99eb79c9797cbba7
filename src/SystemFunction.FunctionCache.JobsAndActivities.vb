Imports FenvoRix.Foundation

Partial Public Class SystemFunction
    Inherits [Function]

    Partial Friend NotInheritable Class FunctionCache

        ''' <summary>
        ''' These are Shared fields, so each holds a single delegate for the whole process, and an
        ''' assignment affects every caller. Each selector maps a Message to a Date key.
        ''' </summary>
        Public Shared JobLatestTextSelector As Func(Of Message, Date)
        Public Shared JobLatestDateSelector As Func(Of Message, Date)
        Public Shared JobFilteredDateSelector As Func(Of Message, Date)
        Public Shared JobFilteredTextSelector As Func(Of Message, Date)
        ''' <summary>
        ''' Shared like the message selectors, but this one maps a JobDatabuildOrder to a String.
        ''' </summary>
        Public Shared JobDatabuildOrderNumberSelector As Func(Of JobDatabuildOrder, String)
        Public Shared ActivityLatestTextSelector As Func(Of Message, Date)
        Public Shared ActivityLatestDateSelector As Func(Of Message, Date)
        Public Shared ActivityFilteredDateSelector As Func(Of Message, Date)
        Public Shared ActivityFilteredTextSelector As Func(Of Message, Date)

#Region "Workflow"

#Region "Job"

#Region "Primitives"

#Region "Engaged Multi-Workflow"

        Friend Function GetCriticalPathCompletionPercentage(ByVal w As Workflow, ByVal startActivity As Activity, ByVal endActivity As Activity) As Double?

            ' Either missing endpoint gives Nothing. Or evaluates both sides, which is harmless
            ' here because each side is only a null test.
            If startActivity Is Nothing Or endActivity Is Nothing Then Return Nothing

            ' The critical path is recalculated on every call. Asking for both completion and
            ' efficiency for the same endpoints runs the calculation twice.
            Dim cp = CriticalPath.CalculateCriticalPath(New CriticalPathCalculationOptionsActivity(w, startActivity, endActivity))

            ' An empty or missing critical path gives Nothing rather than a percentage, so callers
            ' can tell "no path" apart from a real 0.
            If cp.AsReadonlyCollection.IsNullOrEmpty Then Return Nothing

            Return cp.GetCompletionPercentage

        End Function

        Friend Function GetCriticalPathEfficiencyPercentage(ByVal w As Workflow, ByVal startActivity As Activity, ByVal endActivity As Activity) As Double?

            If startActivity Is Nothing Or endActivity Is Nothing Then Return Nothing

            Dim cp = CriticalPath.CalculateCriticalPath(New CriticalPathCalculationOptionsActivity(w, startActivity, endActivity))

            If cp.AsReadonlyCollection.IsNullOrEmpty Then Return Nothing

            Return cp.GetEfficiencyPercentage

        End Function

        Friend Function GetBaselineCriticalPathCompletionPercentage(ByVal w As Workflow, ByVal startActivity As Activity, ByVal endActivity As Activity) As Double?

            If startActivity Is Nothing Or endActivity Is Nothing Then Return Nothing

            ' The path is computed between the baseline counterparts of both endpoints, but within
            ' the live workflow w. The Nothing check above applies only to startActivity and
            ' endActivity themselves.
            Dim cp = CriticalPath.CalculateCriticalPath(New CriticalPathCalculationOptionsActivity(w, startActivity.BaselineActivity, endActivity.BaselineActivity))

            If cp.AsReadonlyCollection.IsNullOrEmpty Then Return Nothing

            Return cp.GetCompletionPercentage

        End Function

#End Region

#End Region

        ''' <summary>
        ''' Counts the workflow's activities which are based on the provided service.
        ''' </summary>
        ''' <param name="s">Service for which we're counting activities.</param>
        ''' <returns>Number of workflow activities which are based on the provided service</returns>
        Friend Function CountActivitiesForService2(ByVal w As Workflow, ByVal s As Service) As Integer

            Dim filter As New ActivityServiceFilter()
            filter.TargetService = s
            ' AsEnumerable makes the Count run in memory over the activities. The explicit Func
            ' wraps the instance method filter.MatchesService so that it carries the TargetService
            ' set above.
            Return w.Activities.AsEnumerable().Count(New Func(Of Activity, Boolean)(AddressOf filter.MatchesService))

        End Function

#Region "Contact Workflow Populated"

        Friend Function GetContactWorkflowName2(ByVal cw As ContactWorkflow) As String
            Return cw.Name
        End Function

        Friend Function GetContractNo(ByVal j As Job) As String
            Return j.ContractNo
        End Function

        Friend Function GetSingleLineAddress(ByVal j As Job) As String
            Return j.Address.SingleLineAddress
        End Function

        Friend Function GetMultiLineAddress(ByVal j As Job) As String
            Return j.Address.MultiLineAddress
        End Function

        Friend Function GetDpLotNumber(ByVal j As Job) As String
            Return j.Address.DpLotNumber
        End Function

        Friend Function GetLotNumber(ByVal j As Job) As String
            Return j.Address.LotNumber
        End Function

        Friend Function GetBlockNumber(ByVal j As Job) As String
            Return j.Address.BlockNumber
        End Function

        Friend Function GetSectionNumber(ByVal j As Job) As String
            Return j.Address.SectionNumber
        End Function

        Friend Function GetPoBoxNumber(ByVal j As Job) As String
            Return j.Address.PoBoxNumber
        End Function

        Friend Function GetPropertyName(ByVal j As Job) As String
            Return j.Address.PropertyName
        End Function

        Friend Function GetCountry(ByVal j As Job) As String
            Return j.Address.Country
        End Function

        Friend Function GetGoogleMapsUrl(ByVal j As Job) As String
            Return j.Address.GetGoogleMapsUrl()
        End Function

        Friend Function GetAddress1(ByVal j As Job) As String
            Return j.Address.Address1
        End Function

        Friend Function GetAddress2(ByVal j As Job) As String
            Return j.Address.Address2
        End Function

        Friend Function GetSuburb(ByVal j As Job) As String
            Return j.Address.Suburb
        End Function

        Friend Function GetState(ByVal j As Job) As String
            Return j.Address.State
        End Function

        Friend Function GetPostCode(ByVal j As Job) As String
            Return j.Address.PostCode
        End Function

        Friend Function GetContractEotAllowanceDays(ByVal j As Job) As Integer
            Return j.ContractEotAllowanceDays
        End Function

        Friend Function GetContractValueExGst(ByVal j As Job) As Decimal
            Return j.ContractValueExGST
        End Function

        Friend Function GetContractValueIncGst(ByVal j As Job) As Decimal
            Return j.ContractValueIncGST
        End Function

        Friend Function GetContractProgressStateText(ByVal j As Job) As String
            ' The text is built from the enum member's name, so renaming an enum member changes
            ' the displayed text.
            Return j.ContractProgressState.ToString.ToSpaceSeperatedPascalCaseString
        End Function

        Friend Function GetContractStartDate(ByVal j As Job) As Date?
            Return j.ContractStartDate
        End Function

        Friend Function GetContractEndDate(ByVal j As Job) As Date?
            Return j.ContractEndDate
        End Function

        Friend Function GetContractDuration(ByVal j As Job) As Integer?
            Return j.ContractDuration
        End Function

        Friend Function GetRemainingContractDays(ByVal j As Job) As Integer?
            ' Differs from GetRemainingContractWorkDays only in the False argument.
            Return j.GetRemainingContractDays(False)
        End Function

        Friend Function GetRemainingContractWorkDays(ByVal j As Job) As Integer?
            Return j.GetRemainingContractDays(True)
        End Function

        ''' <summary>
        ''' Returns the contract end comparison date for the job.
        ''' </summary>
        ''' <param name="j">Job for which we're returning the contract end comparison date.</param>
        ''' <returns>Contract end comparison date.</returns>
        Friend Function GetContractEndComparisonDate(ByVal j As Job) As Date
            Return j.ContractEndComparisonDate
        End Function

        Friend Function GetPreferredRelativeWorkDays(ByVal j As Job) As Integer?
            Return j.PreferredRelativeToContractInWorkDays
        End Function

        Friend Function GetMasterJobRelationshipDescription(ByVal j As Job) As String
            Return j.MasterJobRelationshipDescription
        End Function

        Friend Function GetMasterJobFlag(ByVal j As Job) As Boolean
            Return j.IsMasterJob()
        End Function

        Friend Function GetRegionDescription(ByVal j As Job) As String
            Return j.RegionDescription
        End Function

        Friend Function GetStoppageCount(ByVal j As Job) As Integer
            Return j.StoppageCount
        End Function

        ''' <summary>
        ''' Counts the total number of claimable stoppages incurred by the job.
        ''' </summary>
        ''' <param name="j">Job for which we're counting the claimable stoppages.</param>
        ''' <returns>Number of claimable stoppages incurred by the job.</returns>
        Friend Function GetClaimableStoppageCount(ByVal j As Job) As Integer
            ' The total is the sum of both claimable types, with EoT and without. Non-reportable
            ' stoppages are counted separately by GetNonReportableStoppageCount.
            Return j.TotalStoppageCount(JobActivity.StoppageTypeEnum.ClaimableStoppageIncEot) +
                    j.TotalStoppageCount(JobActivity.StoppageTypeEnum.ClaimableStoppageNotIncEot)
        End Function

        ''' <summary>
        ''' Counts the total number of non-reportable stoppages incurred by the job.
        ''' </summary>
        ''' <param name="j">Job for which we're counting the non-reportable stoppages.</param>
        ''' <returns>Number of non-reportable stoppages incurred by the job.</returns>
        Friend Function GetNonReportableStoppageCount(ByVal j As Job) As Integer
            Return j.TotalStoppageCount(JobActivity.StoppageTypeEnum.NonReportableStoppage)
        End Function

        ''' <summary>
        ''' Counts the number of accepted variations a job has.
        ''' </summary>
        ''' <param name="j">Job for which we're counting the accepted variations</param>
        ''' <returns>The number of accepted variations a job has</returns>
        Friend Function GetAcceptedVariationsCount(ByVal j As Job) As Integer
            Return j.AcceptedVariationsCount
        End Function

        ''' <summary>
        ''' Calculates the total cost of accepted variations for a job.
        ''' </summary>
        ''' <param name="j">Job for which we're calculating the total cost of accepted variations.</param>
        ''' <returns>Total cost of accepted variations for the job.</returns>
        Friend Function GetTotalAcceptedVariationsCost(ByVal j As Job) As Decimal
            Return j.TotalAcceptedVariationsCost
        End Function

        ''' <summary>
        ''' Calculates the total number of stoppage days for a job.
        ''' </summary>
        ''' <param name="j">Job for which we're calculating the total number of days that it has been stopped.</param>
        ''' <returns>Total number of stoppage days for a job.</returns>
        Friend Function GetStoppageDayCount(ByVal j As Job) As Integer
            ' Nothing is passed as the stoppage type. This differs from GetStoppageWorkDayCount
            ' only in the False flag.
            Return j.TotalStoppageDayCount(Nothing, False)
        End Function

        ''' <summary>
        ''' Calculates the total number of stoppage days for a job, including EoT.
        ''' </summary>
        ''' <param name="j">Job for which we're calculating the total number of days that it has been stopped.</param>
        ''' <returns>Total number of stoppage days for a job.</returns>
        Friend Function GetStoppageWorkDayCount(ByVal j As Job) As Integer
            ' Same call as GetStoppageDayCount except for the True flag, which the *WorkDayCount
            ' functions also pass.
            Return j.TotalStoppageDayCount(Nothing, True)
        End Function

        ''' <summary>
        ''' Counts the total number of EoT and Non EoT (Claimable) stoppage days incurred by the job.
        ''' </summary>
        ''' <param name="j">Job for which we're calculating the total number of EoT and Non EoT (Claimable) stoppage days.</param>
        ''' <returns>Number of EoT and Non EoT (Claimable) stoppage days incurred by the job.</returns>
        Friend Function GetClaimableStoppageWorkDayCount(ByVal j As Job) As Integer
            ' Both claimable types are counted with the True flag, in line with the other
            ' *WorkDayCount functions.
            Return j.TotalStoppageDayCount(JobActivity.StoppageTypeEnum.ClaimableStoppageIncEot, True) + j.TotalStoppageDayCount(JobActivity.StoppageTypeEnum.ClaimableStoppageNotIncEot, True)
        End Function

        ''' <summary>
        ''' Counts the total number of non-reportable stoppage days incurred by the job.
        ''' </summary>
        ''' <param name="j">Job for which we're calculating the total number of non-reportable stoppage days.</param>
        ''' <returns>Number of non-reportable stoppage days incurred by the job.</returns>
        Friend Function GetNonReportableStoppageWorkDayCount(ByVal j As Job) As Integer
            ' Uses the True flag. GetNonReportableStoppageDayCount makes the same call with False.
            Return j.TotalStoppageDayCount(JobActivity.StoppageTypeEnum.NonReportableStoppage, True)
        End Function

        ''' <summary>
        ''' Calculates the total number of combined EoT and Non EoT (Claimable) stoppage days for a job.
        ''' </summary>
        ''' <param name="j">Job for which we're calculating the total number of days that it has been stopped.</param>
        ''' <returns>Total number of stoppage days for a job.</returns>
        Friend Function GetClaimableStoppageMixedDayCount(ByVal j As Job) As Integer
            ' Mixes the flags on purpose: ClaimableStoppageIncEot is counted with False while
            ' ClaimableStoppageNotIncEot is counted with True. That is the only difference from
            ' GetClaimableStoppageWorkDayCount, which passes True for both types, so changing
            ' either flag changes the reported total.
            Return j.TotalStoppageDayCount(JobActivity.StoppageTypeEnum.ClaimableStoppageIncEot, False) + j.TotalStoppageDayCount(JobActivity.StoppageTypeEnum.ClaimableStoppageNotIncEot, True)
        End Function

        ''' <summary>
        ''' Counts the total number of non-reportable stoppage days incurred by the job.
        ''' </summary>
        ''' <param name="j">Job for which we're calculating the total number of non-reportable stoppage days.</param>
        ''' <returns>Number of non-reportable stoppage days incurred by the job.</returns>
        Friend Function GetNonReportableStoppageDayCount(ByVal j As Job) As Integer
            Return j.TotalStoppageDayCount(JobActivity.StoppageTypeEnum.NonReportableStoppage, False)
        End Function

        ''' <summary>
        ''' Causes major performance issues on large datasets, should not be used in linq expressions, make sure that it is an opt in feature.
        ''' When calculating a ton of entities, this repeated noticeably increases calculation time beyond acceptable levels.
        ''' </summary>
        Friend Function GetLatestJobMessageText(ByVal j As Job) As String
            ' The whole message list is sorted just to take its first item. OrderBy is stable, so
            ' when several messages share the latest EnteredDate, the one that comes first in
            ' j.Messages wins. With no messages, FirstOrDefault gives Nothing and ?. carries that
            ' through as the result.
            Return (From x As Message In j.Messages
                    Order By x.EnteredDate Descending).FirstOrDefault?.TextAndParentMessage
        End Function

        Friend Function GetLatestJobMessageDate(ByVal j As Job) As Date?
            ' Because EnteredDate is read through ?., the result is a Nullable Date. A job with no
            ' messages returns Nothing, not a default date.
            Return (From x As Message In j.Messages
                    Order By x.EnteredDate Descending).FirstOrDefault?.EnteredDate
        End Function

        Friend Function GetJobMessageDateMatching(ByVal j As Job, ByVal s As String) As Date?
            Dim filter As New JobMessageDateFilter()
            filter.Subject = s
            ' The Where is lazy. filter.MatchesSubject runs for each message only when the query
            ' below is enumerated, using the Subject set just above.
            Dim matching As IEnumerable(Of Message) = j.Messages.Where(New Func(Of Message, Boolean)(AddressOf filter.MatchesSubject))
            ' If no message matches s, the result is Nothing. Ties on EnteredDate resolve to the
            ' earliest matching message in list order.
            Return (From x As Message In matching
                    Order By x.EnteredDate Descending).FirstOrDefault?.EnteredDate
        End Function

        Friend Function GetJobMessageTextMatching(ByVal j As Job, ByVal s As String) As String
            Dim filter As New JobMessageTextFilter()
            filter.Subject = s
            Dim matching As IEnumerable(Of Message) = j.Messages.Where(New Func(Of Message, Boolean)(AddressOf filter.MatchesSubject))
            ' Same ordering and empty-result rules as GetJobMessageDateMatching, but it returns
            ' TextAndParentMessage instead of the date.
            Return (From x As Message In matching
                    Order By x.EnteredDate Descending).FirstOrDefault?.TextAndParentMessage
        End Function

        Friend Function GetDatabuildOrderNumbers(ByVal j As Job) As String
            ' All of the job's databuild order numbers are joined into one comma-separated string.
            Return j.DatabuildOrders.ToCommaSeperatedString(Function(db) db.OrderNumber)
        End Function

        Friend Function GetDatabuildCode(ByVal j As Job) As String
            Return j.DatabuildCode
        End Function

        Friend Function GetDatabuildCompany(ByVal j As Job) As String
            Return j.DatabuildCompany
        End Function

#End Region

#Region "Activity"

        Friend Function IsActivityNotApplicable(ByVal a As Activity) As Boolean
            Return a.NotApplicable
        End Function

        Friend Function GetActivityWorkflow(ByVal a As Activity) As Workflow
            Return a.Workflow
        End Function

        ''' <summary>
        ''' Booked Start Date
        ''' </summary>
        Friend Function GetBookedStartDate(ByVal a As Activity) As Date?
            Dim result As Date? = Nothing
            ' A booked start date is reported only for booked activities. An unbooked or null
            ' activity gives Nothing even if BookedStartDate holds a value.
            If a IsNot Nothing AndAlso a.IsBooked Then
                result = a.BookedStartDate
            End If

            Return result
        End Function

        ''' <summary>
        '''  Forecasted Start Date
        ''' </summary>
        Friend Function GetForecastedStartDate(ByVal a As Activity) As Date?
            Dim result As Date? = Nothing
            If a IsNot Nothing Then
                result = a.ForecastedStartDate
            End If
            Return result
        End Function

        ''' <summary>
        '''  Actual Start Date
        ''' </summary>
        Friend Function GetActualStartDate(ByVal a As Activity) As Date?
            Dim result As Date? = Nothing
            ' StartDate is reported only once the activity has started. Otherwise the result is
            ' Nothing.
            If a IsNot Nothing AndAlso a.HasStarted Then
                result = a.StartDate
            End If
            Return result
        End Function

        ''' <summary>
        '''Preferred Start Date
        ''' </summary>
        Friend Function GetPreferredStartDate(ByVal a As Activity) As Date?
            Dim result As Date? = Nothing
            If a IsNot Nothing Then
                result = a.PreferredStartDate
            End If
            Return result
        End Function

        ''' <summary>
        '''   Forecasted Completion Date
        ''' </summary>
        Friend Function GetForecastedCompletionDate(ByVal a As Activity) As Date?

            Dim result As Date? = Nothing
            If a IsNot Nothing Then
                result = a.ForecastedCompletionDate
            End If

            Return result
        End Function

        ''' <summary>
        '''   Actual Completion Date 
        ''' </summary>
        Friend Function GetCompletionDate(ByVal a As Activity) As Date?
            Dim result As Date? = Nothing
            ' CompletionDate is reported only for a complete activity, so an incomplete activity
            ' gives Nothing whatever the stored value.
            If a IsNot Nothing AndAlso a.IsComplete Then
                result = a.CompletionDate
            End If
            Return result
        End Function

        ''' <summary>
        '''   Booked Completion Date
        ''' </summary>
        Friend Function GetBookedCompletionDate(ByVal a As Activity) As Date?
            Dim result As Date? = Nothing
            If a IsNot Nothing Then
                ' When BookedCompletionDate has no value, result stays Nothing. The outcome is the
                ' same as assigning the property directly.
                If a.BookedCompletionDate.HasValue Then
                    result = a.BookedCompletionDate
                End If
            End If
            Return result
        End Function

        ''' <summary>
        '''   Preferred Completion Date
        ''' </summary>
        Friend Function GetPreferredCompletionDate(ByVal a As Activity) As Date?
            Dim result As Date? = Nothing
            If a IsNot Nothing Then
                result = a.PreferredCompletionDate
            End If
            Return result
        End Function

        ''' <summary>
        ''' N/A Completion Display
        ''' </summary>
        Friend Function GetNaCompletionDisplay(ByVal a As Activity) As String
            Dim result As String = Nothing
            ' The N/A display text is given only for a complete activity. Otherwise the result is
            ' Nothing.
            If a IsNot Nothing AndAlso a.IsComplete Then
                result = a.NaCompletionDisplay
            End If
            Return result
        End Function

        Friend Function GetActivityService(ByVal a As Activity) As Service
            Return a.Service
        End Function

        Friend Function GetServiceCostCode(ByVal a As Activity) As String
            ' A null activity gives Nothing here, not the "No Service Provider" placeholder used
            ' by the provider getters below.
            Return a?.Service.CostCode
        End Function

        Friend Function GetActivityServiceProvider(ByVal a As Activity) As ServiceProvider
            Return a.ServiceProvider
        End Function

        Friend Function GetServiceProviderName(ByVal a As Activity) As String
            ' The placeholder is returned when the activity is Nothing, when it has no
            ' ServiceProvider, and also when the provider exists but this field is Nothing. An
            ' empty string from the provider is returned as is. Callers cannot tell a missing
            ' provider from a missing field by the text alone.
            Return If(a?.ServiceProvider?.OrganisationName, "No Service Provider")
        End Function

        Friend Function GetServiceProviderTradingName(ByVal a As Activity) As String
            Return If(a?.ServiceProvider?.OrganisationTradingAsName, "No Service Provider")
        End Function

        Friend Function GetServiceProviderPreferredName(ByVal a As Activity) As String
            Return If(a?.ServiceProvider?.OrganisationPreferredName, "No Service Provider")
        End Function

        Friend Function GetServiceProviderSingleLineAddress(ByVal a As Activity) As String
            Return If(a?.ServiceProvider?.WorkAddress.SingleLineAddress, "No Service Provider")
        End Function

        Friend Function GetServiceProviderMultiLineAddress(ByVal a As Activity) As String
            Return If(a?.ServiceProvider?.WorkAddress.MultiLineAddress, "No Service Provider")
        End Function

        Friend Function GetServiceProviderLotNumber(ByVal a As Activity) As String
            Return If(a?.ServiceProvider?.WorkAddress.LotNumber, "No Service Provider")
        End Function

        Friend Function GetServiceProviderDpLotNumber(ByVal a As Activity) As String
            Return If(a?.ServiceProvider?.WorkAddress.DpLotNumber, "No Service Provider")
        End Function

        Friend Function GetServiceProviderBlockNumber(ByVal a As Activity) As String
            Return If(a?.ServiceProvider?.WorkAddress.BlockNumber, "No Service Provider")
        End Function

        Friend Function GetServiceProviderSectionNumber(ByVal a As Activity) As String
            Return If(a?.ServiceProvider?.WorkAddress.SectionNumber, "No Service Provider")
        End Function

        Friend Function GetServiceProviderPoBoxNumber(ByVal a As Activity) As String
            Return If(a?.ServiceProvider?.WorkAddress.PoBoxNumber, "No Service Provider")
        End Function

        Friend Function GetServiceProviderPropertyName(ByVal a As Activity) As String
            Return If(a?.ServiceProvider?.WorkAddress.PropertyName, "No Service Provider")
        End Function

        Friend Function GetServiceProviderAddress1(ByVal a As Activity) As String
            Return If(a?.ServiceProvider?.WorkAddress.Address1, "No Service Provider")
        End Function

        Friend Function GetServiceProviderAddress2(ByVal a As Activity) As String
            Return If(a?.ServiceProvider?.WorkAddress.Address2, "No Service Provider")
        End Function

        Friend Function GetServiceProviderSuburb(ByVal a As Activity) As String
            Return If(a?.ServiceProvider?.WorkAddress.Suburb, "No Service Provider")
        End Function

        Friend Function GetServiceProviderState(ByVal a As Activity) As String
            Return If(a?.ServiceProvider?.WorkAddress.State, "No Service Provider")
        End Function

        Friend Function GetServiceProviderPostCode(ByVal a As Activity) As String
            Return If(a?.ServiceProvider?.WorkAddress.PostCode, "No Service Provider")
        End Function

        Friend Function GetServiceProviderCountry(ByVal a As Activity) As String
            Return If(a?.ServiceProvider?.WorkAddress.Country, "No Service Provider")
        End Function

        Friend Function GetServiceProviderGoogleMapsUrl(ByVal a As Activity) As String
            Return If(a?.ServiceProvider?.WorkAddress.GetGoogleMapsUrl(), "No Service Provider")
        End Function

        Friend Function GetServiceProviderWorkPhone(ByVal a As Activity) As String
            Return If(a?.ServiceProvider?.WorkPhone, "No Service Provider")
        End Function

        Friend Function GetServiceProviderWorkFax(ByVal a As Activity) As String
            Return If(a?.ServiceProvider?.WorkFax, "No Service Provider")
        End Function

        Friend Function GetServiceProviderLicenseNumber(ByVal a As Activity) As String
            Return If(a?.ServiceProvider?.LicenseNumber, "No Service Provider")
        End Function

        Friend Function GetServiceProviderLicenseNumber2(ByVal a As Activity) As String
            Return If(a?.ServiceProvider?.LicenseNumber2, "No Service Provider")
        End Function

        Friend Function GetServiceProviderAbn(ByVal a As Activity) As String
            Return If(a?.ServiceProvider?.ABN, "No Service Provider")
        End Function

        Friend Function GetServiceProviderEntityCode(ByVal a As Activity) As String
            Return If(a?.ServiceProvider?.EntityCode, "No Service Provider")
        End Function

        Friend Function GetServiceProviderPrimaryContactName(ByVal a As Activity) As String
            Return If(a?.ServiceProvider?.PrimaryContactFullName, "No Service Provider")
        End Function

        Friend Function GetServiceProviderPrimaryContactEmail(ByVal a As Activity) As String
            Return If(a?.ServiceProvider?.PrimaryContactWorkEmail, "No Service Provider")
        End Function

        Friend Function GetServiceProviderPrimaryContactMobile(ByVal a As Activity) As String
            Return If(a?.ServiceProvider?.PrimaryContactMobile, "No Service Provider")
        End Function

        Friend Function GetActivityUser(ByVal a As Activity) As User
            Return a.User
        End Function

        Friend Function GetUserFullName(ByVal a As Activity) As String
            ' As with the service provider getters, "No User" covers a null activity, a null User
            ' and a null field value alike.
            Return If(a?.User?.FullName, "No User")
        End Function

        Friend Function GetUserFirstName(ByVal a As Activity) As String
            Return If(a?.User?.FirstName, "No User")
        End Function

        Friend Function GetUserLastName(ByVal a As Activity) As String
            Return If(a?.User?.LastName, "No User")
        End Function

        Friend Function GetUserWorkEmail(ByVal a As Activity) As String
            Return If(a?.User?.WorkEmail, "No User")
        End Function

        Friend Function GetDaysUntilPreferredCompletion(ByVal a As Activity) As Integer?
            Return a.DaysUntilPreferredCompletion
        End Function

        Friend Function GetActivityDescription(ByVal a As Activity) As String
            Return a.Description
        End Function

        Friend Function GetActivityDuration(ByVal a As Activity) As Integer
            Return a.Duration
        End Function

        Friend Function IsActivityMilestone(ByVal a As Activity) As Boolean
            Return a.Milestone
        End Function

        Friend Function GetActivityOffset(ByVal a As Activity) As Integer
            Return a.Offset
        End Function

        Friend Function GetActivitySequence(ByVal a As Activity) As Integer
            Return a.Sequence
        End Function

        ''' <summary>
        ''' Calculates the service type description value based on a.ServiceTypeDescription value.
        ''' </summary>
        ''' <param name="a">Activity for which we're calculating the service type description.</param>
        ''' <returns>Service type description value based on a.ServiceTypeDescription value.</returns>
        Friend Function GetServiceTypeDescription(ByVal a As Activity) As String

            ' A null activity gives Nothing instead of failing.
            If a Is Nothing Then Return Nothing

            Return a.ServiceTypeDescription

        End Function

        ''' <summary>
        ''' Calculates the preferred days value based on a.PreferredStartDate and a.PreferredCompletionDate values.
        ''' </summary>
        ''' <param name="a">Activity for which we're calculating the preferred duration.</param>
        ''' <returns>Preferred duration in days based on a.PreferredStartDate and a.PreferredCompletionDate values.</returns>
        Friend Function GetCalendarDurationDays(ByVal a As Activity) As Long
            ' The +1 makes the count include both ends. For example, a preferred start on the 1st
            ' and completion on the 3rd (both at midnight) gives DateDiff 2, so the result is 3. A
            ' same-day activity gives 1.
            Return DateDiff(DateInterval.Day, a.PreferredStartDate, a.PreferredCompletionDate) + 1
        End Function

        ''' <summary>
        ''' Calculates the preferred work days value based on a.PreferredStartDate and a.PreferredCompletionDate values.
        ''' </summary>
        ''' <param name="a">Activity for which we're calculating the preferred duration.</param>
        ''' <returns>Preferred duration in work days based on a.PreferredStartDate and a.PreferredCompletionDate values.</returns>
        Friend Function GetWorkDurationDays(ByVal a As Activity) As Integer
            ' The +1 includes both ends, in line with GetCalendarDurationDays. The work-day
            ' difference itself comes from the workflow's calendar, so a is expected to have a
            ' Workflow with a WorkflowCalendar.
            Return a.Workflow.WorkflowCalendar.DifferenceInWorkDays(a.PreferredStartDate, a.PreferredCompletionDate) + 1
        End Function

        Friend Function GetBaselineActivity(ByVal a As Activity) As BaselineActivity
            Return a?.BaselineActivity
        End Function

        ''' <summary>
        ''' Baseline Preferred Start Date
        ''' </summary>
        Friend Function GetBaselinePreferredStartDate(ByVal a As Activity) As Date?
            Dim result As Date? = Nothing
            If a IsNot Nothing Then
                ' Only a is tested for Nothing before its BaselineActivity is read.
                result = a.BaselineActivity.PreferredStartDate
            End If
            Return result
        End Function

        ''' <summary>
        ''' Baseline Preferred Completion Date
        ''' </summary>
        Friend Function GetBaselinePreferredCompletionDate(ByVal a As Activity) As Date?
            Dim result As Date? = Nothing
            If a IsNot Nothing Then
                ' Only a is tested for Nothing before its BaselineActivity is read.
                result = a.BaselineActivity.PreferredCompletionDate
            End If
            Return result
        End Function

        Friend Function IsActivityCompletedApplicable(ByVal a As Activity) As Boolean
            ' True only for an activity that is complete and not marked not-applicable. And
            ' evaluates both properties.
            Return a.IsComplete And Not a.NotApplicable
        End Function

        Friend Function GetLatestActivityMessageText(ByVal a As Activity) As String
            ' Same rules as GetLatestJobMessageText, applied to the activity's own messages:
            ' sorted newest first, ties keep list order, and Nothing when the list is empty.
            Return (From x As Message In a.Messages
                    Order By x.EnteredDate Descending).FirstOrDefault?.TextAndParentMessage
        End Function

        Friend Function GetLatestActivityMessageDate(ByVal a As Activity) As Date?
            Return (From x As Message In a.Messages
                    Order By x.EnteredDate Descending).FirstOrDefault?.EnteredDate
        End Function

        Friend Function GetActivityMessageDateMatching(ByVal a As Activity, ByVal s As String) As Date?
            Dim filter As New ActivityMessageDateFilter()
            filter.Subject = s
            Dim matching As IEnumerable(Of Message) = a.Messages.Where(New Func(Of Message, Boolean)(AddressOf filter.MatchesSubject))
            ' Nothing when no activity message matches s. Ties on EnteredDate keep the earliest
            ' match in list order.
            Return (From x As Message In matching
                    Order By x.EnteredDate Descending).FirstOrDefault?.EnteredDate
        End Function

        Friend Function GetActivityMessageTextMatching(ByVal a As Activity, ByVal s As String) As String
            Dim filter As New ActivityMessageTextFilter()
            filter.Subject = s
            Dim matching As IEnumerable(Of Message) = a.Messages.Where(New Func(Of Message, Boolean)(AddressOf filter.MatchesSubject))
            Return (From x As Message In matching
                    Order By x.EnteredDate Descending).FirstOrDefault?.TextAndParentMessage
        End Function

        Friend Function IsActivityComplete(ByVal a As Activity) As Boolean
            Return a.IsComplete
        End Function

#End Region

#End Region

#End Region

    End Class

End Class
