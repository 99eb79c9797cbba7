' Supplies the lookup and calculation functions that FunctionCache exposes for workflows,
' activities, users, people, contacts and their addresses. Most members read one property of the
' object passed in, and differ mainly in how they treat a missing object: some return Nothing
' through an explicit guard or the ?. operator, while others dereference directly and so need a
' non-null argument. The date helpers take nullable inputs and fall back to the default Date or an
' empty Nullable when any input is missing. The work-day helpers leave the day counting to a
' NonWorkDayCalendar. The critical path functions build a fresh CriticalPath calculation on each
' call, and no member keeps state between calls.
Option Strict On
Option Explicit On
Option Infer Off
Imports FenvoRix.FrameworkUtilities
Imports System.IO
Imports Newtonsoft.Json
Imports FenvoRix.DocumentGeneration
Imports FenvoRix.Foundation


Partial Public Class SystemFunction
  Inherits [Function]

  Partial Friend NotInheritable Class FunctionCache

#Region "Workflow Date Methodology Functions"

    ''' <summary>
    ''' Returns a date that is the specified number of days forward from the start date.
    ''' </summary>
    Friend Function AddDaysToDate(startDate As Nullable(Of Date), workDays As Nullable(Of Integer)) As Date

      ' Both inputs must carry a value. Or evaluates both sides, which is harmless here because
      ' HasValue never throws.
      If startDate.HasValue = False Or workDays.HasValue = False Then
        ' The return type is not nullable, so Nothing converts to the default Date value
        ' (Date.MinValue). Callers therefore see that value rather than a null when either input
        ' is missing.
        Return Nothing
      Else
        ' AddDays counts calendar days, not work days, so weekends are included whatever the
        ' parameter is called: a Friday plus 3 gives the following Monday. A negative count moves
        ' backward, and a result outside the Date range makes AddDays throw
        ' ArgumentOutOfRangeException.
        Return startDate.Value.AddDays(workDays.Value)
      End If

    End Function

    ''' <summary>
    ''' Returns a date that is the specified number of days back from the start date.
    ''' </summary>
    Friend Function SubtractDaysFromDate(startDate As Nullable(Of Date), workDays As Nullable(Of Integer)) As Date

      ' Uses the same missing-input rule as AddDaysToDate, returning Date.MinValue when either
      ' value is absent.
      If startDate.HasValue = False Or workDays.HasValue = False Then
        Return Nothing
      Else
        ' Negating the count makes AddDays step backward, so a Monday minus 3 gives the previous
        ' Friday, and a negative workDays moves forward instead. With VB's default integer
        ' overflow checking, negating Integer.MinValue throws OverflowException.
        Return startDate.Value.AddDays(-workDays.Value)
      End If

    End Function

#End Region

#Region "Activity Functions"

    ''' <summary>
    ''' Gets the number of work days between two dates on the current workflow's calendar. 
    ''' </summary>
    Friend Function CountWorkDaysBetween(activityStartDate As Nullable(Of Date), activityEndDate As Nullable(Of Date), currentWorkflowCalendar As NonWorkDayCalendar) As Nullable(Of Long)

      ' A new Nullable(Of Long) starts with no value, so the method returns an empty result unless
      ' every input checked below is present.
      Dim toReturn As New Nullable(Of Long)

      ' The three checks are joined with And, which evaluates each operand, but none of them can
      ' throw. A missing calendar gives an empty result rather than an exception.
      If activityStartDate.HasValue = True And activityEndDate.HasValue = True And currentWorkflowCalendar Is Nothing = False Then
        ' The calendar decides which days count as work days. This method only guards the inputs
        ' and stores the result in the nullable Long.
        toReturn = currentWorkflowCalendar.DifferenceInWorkDays(activityStartDate.Value, activityEndDate.Value)
      End If

      ' Callers must test HasValue, because an empty result means an input was missing, not that
      ' zero work days passed.
      Return toReturn

    End Function

    ''' <summary>
    ''' Gets the number of work days between today and a given date on the current workflow's calendar. 
    ''' </summary>
    ''' <remarks>
    ''' We can't call this GetDurationInWorkDaysSinceActivityStarted, because GetDuration from the day that an activity is completed if the activity then becomes incomplete.
    ''' </remarks>
    Friend Function CountWorkDaysUntilNow(activitiyStartDate As Nullable(Of Date), currentWorkflowCalendar As NonWorkDayCalendar) As Nullable(Of Long)

      ' As in CountWorkDaysBetween, the result stays empty unless both the start date and the
      ' calendar are supplied.
      Dim toReturn As New Nullable(Of Long)

      If activitiyStartDate.HasValue = True And currentWorkflowCalendar Is Nothing = False Then
        ' Date.Now is the local clock including the time of day, so the count depends on when the
        ' function runs and can change between two evaluations of the same document.
        toReturn = currentWorkflowCalendar.DifferenceInWorkDays(activitiyStartDate.Value, Date.Now)
      End If

      Return toReturn

    End Function

    ''' <summary>
    ''' Gets the completion date of the given activity. 
    ''' </summary>
    Friend Function AddWorkDays(activityStartDate As Nullable(Of Date), workDaysDuration As Nullable(Of Integer), calendar As NonWorkDayCalendar) As Date
      ' Any missing input returns Date.MinValue rather than raising, matching AddDaysToDate.
      If activityStartDate.HasValue = False Or workDaysDuration.HasValue = False Or calendar Is Nothing = True Then
        Return Nothing
      End If
      ' The calendar's AddWorkDaysToDate decides which days are skipped. Only the null guards are
      ' done here.
      Return calendar.AddWorkDaysToDate(activityStartDate.Value, workDaysDuration.Value)
    End Function

    ''' <summary>
    ''' Gets the start date of the given activity.
    ''' </summary>
    Friend Function SubtractWorkDays(activityCompletionDate As Nullable(Of Date), workDaysDuration As Nullable(Of Integer), calendar As NonWorkDayCalendar) As Date
      ' Uses the same guard as AddWorkDays and returns Date.MinValue on any missing input.
      If activityCompletionDate.HasValue = False Or workDaysDuration.HasValue = False Or calendar Is Nothing = True Then
        Return Nothing
      End If
      ' Stepping backward reuses AddWorkDaysToDate with a negated duration, so it depends on that
      ' method accepting negative counts. Negating Integer.MinValue throws under the default
      ' overflow checking.
      Return calendar.AddWorkDaysToDate(activityCompletionDate.Value, -workDaysDuration.Value)
    End Function

    ''' <summary>
    ''' Gets the difference in duration between two activities.
    ''' </summary>
    Friend Function SubtractNullableInts(activity1 As Nullable(Of Integer), activity2 As Nullable(Of Integer)) As Nullable(Of Integer)

      ' If either duration is missing, Return Nothing yields an empty Nullable(Of Integer), not
      ' zero.
      If activity1.HasValue = False Or activity2.HasValue = False Then
        Return Nothing
      End If

      ' Durations 12 and 8 give 4, while 8 and 12 give -4, so the sign shows which argument is
      ' larger. Under the default overflow checking, a difference beyond the Integer range throws
      ' OverflowException.
      Return activity1.Value - activity2.Value

    End Function

#End Region

#Region "General Functions"

    ''' <summary>
    ''' This function and AlwaysFalse return constants and read no input or state.
    ''' </summary>
    Friend Function AlwaysTrue() As Boolean
      Return True
    End Function

    Friend Function AlwaysFalse() As Boolean
      Return False
    End Function

    ''' <summary>
    ''' Returns the same fixed text on every call.
    ''' </summary>
    Friend Function GetInvalidFunctionText() As String
      Return "Invalid Function"
    End Function

#End Region

#Region "User Functions"

    Friend Function GetCurrentUser() As User

      ' CurrentlyLoggedInUser is read on each call, so the result follows whoever is logged in at
      ' that moment. Nothing is stored here.
      Return User.CurrentlyLoggedInUser

    End Function

    Friend Function GetUserLogonName(ByVal targetUser As User) As String

      ' Every user getter below follows this pattern: a missing user gives Nothing rather than an
      ' exception. The property value itself, which may also be Nothing, is passed through
      ' unchanged.
      If targetUser Is Nothing Then
        Return Nothing
      End If

      Return targetUser.LogonName

    End Function

    Friend Function GetUserFullName(ByVal targetUser As User) As String

      If targetUser Is Nothing Then
        Return Nothing
      End If

      Return targetUser.FullName

    End Function

    Friend Function GetUserFirstName(ByVal targetUser As User) As String

      If targetUser Is Nothing Then
        Return Nothing
      End If

      Return targetUser.FirstName

    End Function

    Friend Function GetUserLastName(ByVal targetUser As User) As String

      If targetUser Is Nothing Then
        Return Nothing
      End If

      Return targetUser.LastName

    End Function

    Friend Function GetUserWorkEmail(ByVal targetUser As User) As String

      If targetUser Is Nothing Then
        Return Nothing
      End If

      Return targetUser.WorkEmail

    End Function

    Friend Function GetUserJobDescription(ByVal targetUser As User) As String

      If targetUser Is Nothing Then
        Return Nothing
      End If

      Return targetUser.JobDescription

    End Function

    Friend Function GetUserManager(ByVal targetUser As User) As User

      If targetUser Is Nothing Then
        Return Nothing
      End If

      ' TryCast gives Nothing both when there is no manager and when Manager holds an object that
      ' is not a User, so callers cannot tell those two cases apart.
      Return TryCast(targetUser.Manager, User)

    End Function

    Friend Function GetUserWorkDirect(ByVal targetUser As User) As String

      If targetUser Is Nothing Then
        Return Nothing
      End If

      Return targetUser.WorkDirect

    End Function

    Friend Function GetUserWorkMobile(ByVal targetUser As User) As String

      If targetUser Is Nothing Then
        Return Nothing
      End If

      Return targetUser.WorkMobile

    End Function

    Friend Function GetUserWorkPhone(ByVal targetUser As User) As String

      If targetUser Is Nothing Then
        Return Nothing
      End If

      Return targetUser.WorkPhone

    End Function

    Friend Function GetUserWorkFax(ByVal targetUser As User) As String

      If targetUser Is Nothing Then
        Return Nothing
      End If

      Return targetUser.WorkFax

    End Function

    Friend Function GetUserWorkPrimaryCommunicationValue(ByVal targetUser As User) As String

      If targetUser Is Nothing Then
        Return Nothing
      End If

      Return targetUser.WorkPrimaryCommunicationValue

    End Function

#End Region

#Region "Person Functions"

    Friend Function GetPersonFullName(targetPerson As Person) As String
      ' This getter uses an explicit guard. Most of the person getters that follow use ?. to get
      ' the same result, Nothing for a missing person.
      If targetPerson Is Nothing Then
        Return Nothing
      End If

      Return targetPerson.FullName
    End Function

    Friend Function GetPersonHonorific(targetPerson As Person) As String
      ' ?. short-circuits when targetPerson is Nothing, so the whole expression becomes Nothing
      ' and Honorific is never read.
      Return targetPerson?.Honorific
    End Function

    Friend Function GetPersonFirstName(targetPerson As Person) As String
      Return targetPerson?.FirstName
    End Function

    Friend Function GetPersonMiddleNames(targetPerson As Person) As String
      Return targetPerson?.MiddleNames
    End Function

    Friend Function GetPersonLastName(targetPerson As Person) As String
      Return targetPerson?.LastName
    End Function

    Friend Function GetPersonReferralSourceDescription(targetPerson As Person) As String
      Return targetPerson?.ReferralSourceDescription
    End Function

    Friend Function GetPersonPersonalMobile(targetPerson As Person) As String
      Return targetPerson?.PersonalMobile
    End Function

    Friend Function GetPersonPersonalPhone(targetPerson As Person) As String
      Return targetPerson?.PersonalPhone
    End Function

    Friend Function GetPersonPersonalFax(targetPerson As Person) As String
      Return targetPerson?.PersonalFax
    End Function

    Friend Function GetPersonPersonalEmail(targetPerson As Person) As String
      Return targetPerson?.PersonalEmail
    End Function

    Friend Function GetPersonPersonalPrimaryCommunicationMethod(targetPerson As Person) As Nullable(Of Contact.PrimaryCommunicationMethodEnum)
      ' The enum is a value type, so ?. lifts it into a Nullable enum. A missing person gives an
      ' empty value rather than the enum's zero member.
      Return targetPerson?.PersonalPrimaryCommunicationMethod
    End Function

    Friend Function GetPersonPersonalPrimaryCommunicationValue(targetPerson As Person) As String
      Return targetPerson?.PersonalPrimaryCommunicationValue
    End Function

    Friend Function GetPersonPersonalAddressSingleLine(targetPerson As Person) As String
      ' ?. guards only targetPerson. If the person exists but PersonalAddress is Nothing, reading
      ' SingleLineAddress throws NullReferenceException. The same holds for every PersonalAddress,
      ' WorkAddress and PostalAddress getter below.
      Return targetPerson?.PersonalAddress.SingleLineAddress
    End Function

    Friend Function GetPersonPersonalAddressMultiLine(targetPerson As Person) As String
      Return targetPerson?.PersonalAddress.MultiLineAddress
    End Function

    Friend Function GetPersonPersonalAddressLotNumber(targetPerson As Person) As String
      Return targetPerson?.PersonalAddress.LotNumber
    End Function

    Friend Function GetPersonPersonalAddressDpLotNumber(targetPerson As Person) As String
      Return targetPerson?.PersonalAddress.DpLotNumber
    End Function

    Friend Function GetPersonPersonalAddressBlockNumber(targetPerson As Person) As String
      Return targetPerson?.PersonalAddress.BlockNumber
    End Function

    Friend Function GetPersonPersonalAddressSectionNumber(targetPerson As Person) As String
      Return targetPerson?.PersonalAddress.SectionNumber
    End Function

    Friend Function GetPersonPersonalAddressPoBoxNumber(targetPerson As Person) As String
      Return targetPerson?.PersonalAddress.PoBoxNumber
    End Function

    Friend Function GetPersonPersonalAddressPropertyName(targetPerson As Person) As String
      Return targetPerson?.PersonalAddress.PropertyName
    End Function

    Friend Function GetPersonPersonalAddressSuburb(targetPerson As Person) As String
      Return targetPerson?.PersonalAddress.Suburb
    End Function

    Friend Function GetPersonPersonalAddressState(targetPerson As Person) As String
      Return targetPerson?.PersonalAddress.State
    End Function

    Friend Function GetPersonPersonalAddressPostCode(targetPerson As Person) As String
      Return targetPerson?.PersonalAddress.PostCode
    End Function

    Friend Function GetPersonPersonalAddressAddress1(targetPerson As Person) As String
      Return targetPerson?.PersonalAddress.Address1
    End Function

    Friend Function GetPersonPersonalAddressAddress2(targetPerson As Person) As String
      Return targetPerson?.PersonalAddress.Address2
    End Function

    Friend Function GetPersonPersonalAddressCountry(targetPerson As Person) As String
      Return targetPerson?.PersonalAddress.Country
    End Function

    Friend Function GetPersonPersonalAddressGoogleMapsUrl(targetPerson As Person) As String
      ' GetGoogleMapsUrl is called on the address itself. As with the other address getters, a
      ' missing person gives Nothing without calling it.
      Return targetPerson?.PersonalAddress.GetGoogleMapsUrl
    End Function

    Friend Function GetPersonCompanyName(targetPerson As Person) As String
      Return targetPerson?.CompanyName
    End Function

    Friend Function GetPersonJobDescription(targetPerson As Person) As String
      Return targetPerson?.JobDescription
    End Function

    Friend Function GetPersonWorkMobile(targetPerson As Person) As String

      ' This explicit guard has the same effect as ?. in the neighbouring getters.
      If targetPerson Is Nothing Then
        Return Nothing
      End If

      Return targetPerson.WorkMobile

    End Function

    Friend Function GetPersonWorkPhone(targetPerson As Person) As String

      If targetPerson Is Nothing Then
        Return Nothing
      End If

      Return targetPerson.WorkPhone

    End Function

    Friend Function GetPersonWorkDirect(targetPerson As Person) As String

      If targetPerson Is Nothing Then
        Return Nothing
      End If

      Return targetPerson.WorkDirect

    End Function

    Friend Function GetPersonWorkFax(targetPerson As Person) As String

      If targetPerson Is Nothing Then
        Return Nothing
      End If

      Return targetPerson.WorkFax

    End Function

    Friend Function GetPersonWorkEmail(targetPerson As Person) As String

      If targetPerson Is Nothing Then
        Return Nothing
      End If

      Return targetPerson.WorkEmail

    End Function

    Friend Function GetPersonWorkUrl(targetPerson As Person) As String
      Return targetPerson?.WorkUrl
    End Function

    Friend Function GetPersonWorkPrimaryCommunicationMethod(targetPerson As Person) As Nullable(Of Contact.PrimaryCommunicationMethodEnum)

      ' Returning Nothing as a Nullable enum gives an empty value, which keeps the missing-person
      ' case distinct from every enum member.
      If targetPerson Is Nothing Then
        Return Nothing
      End If

      Return targetPerson.WorkPrimaryCommunicationMethod

    End Function

    Friend Function GetPersonWorkPrimaryCommunicationValue(targetPerson As Person) As String
      Return targetPerson?.WorkPrimaryCommunicationValue
    End Function

    Friend Function GetPersonWorkAddressSingleLine(targetPerson As Person) As String
      ' Reads from WorkAddress. The person may be missing, but when the person is present
      ' WorkAddress must be set.
      Return targetPerson?.WorkAddress.SingleLineAddress
    End Function

    Friend Function GetPersonWorkAddressMultiLine(targetPerson As Person) As String
      Return targetPerson?.WorkAddress.MultiLineAddress
    End Function

    Friend Function GetPersonWorkAddressLotNumber(targetPerson As Person) As String
      Return targetPerson?.WorkAddress.LotNumber
    End Function

    Friend Function GetPersonWorkAddressDpLotNumber(targetPerson As Person) As String
      Return targetPerson?.WorkAddress.DpLotNumber
    End Function

    Friend Function GetPersonWorkAddressBlockNumber(targetPerson As Person) As String
      Return targetPerson?.WorkAddress.BlockNumber
    End Function

    Friend Function GetPersonWorkAddressSectionNumber(targetPerson As Person) As String
      Return targetPerson?.WorkAddress.SectionNumber
    End Function

    Friend Function GetPersonWorkAddressPoBoxNumber(targetPerson As Person) As String
      Return targetPerson?.WorkAddress.PoBoxNumber
    End Function

    Friend Function GetPersonWorkAddressPropertyName(targetPerson As Person) As String
      Return targetPerson?.WorkAddress.PropertyName
    End Function

    Friend Function GetPersonWorkAddressSuburb(targetPerson As Person) As String
      Return targetPerson?.WorkAddress.Suburb
    End Function

    Friend Function GetPersonWorkAddressState(targetPerson As Person) As String
      Return targetPerson?.WorkAddress.State
    End Function

    Friend Function GetPersonWorkAddressPostCode(targetPerson As Person) As String
      Return targetPerson?.WorkAddress.PostCode
    End Function

    Friend Function GetPersonWorkAddressAddress1(targetPerson As Person) As String
      Return targetPerson?.WorkAddress.Address1
    End Function

    Friend Function GetPersonWorkAddressAddress2(targetPerson As Person) As String
      Return targetPerson?.WorkAddress.Address2
    End Function

    Friend Function GetPersonWorkAddressCountry(targetPerson As Person) As String
      Return targetPerson?.WorkAddress.Country
    End Function

    Friend Function GetPersonWorkAddressGoogleMapsUrl(targetPerson As Person) As String
      Return targetPerson?.WorkAddress.GetGoogleMapsUrl
    End Function

    Friend Function GetPostalAddressSingleLine(targetPerson As Person) As String
      ' The postal getters take a Person and read its PostalAddress. The same rule applies: the
      ' address must be set whenever the person is.
      Return targetPerson?.PostalAddress.SingleLineAddress
    End Function

    Friend Function GetPostalAddressMultiLine(targetPerson As Person) As String
      Return targetPerson?.PostalAddress.MultiLineAddress
    End Function

    Friend Function GetPostalAddressLotNumber(targetPerson As Person) As String
      Return targetPerson?.PostalAddress.LotNumber
    End Function

    Friend Function GetPostalAddressDpLotNumber(targetPerson As Person) As String
      Return targetPerson?.PostalAddress.DpLotNumber
    End Function

    Friend Function GetPostalAddressBlockNumber(targetPerson As Person) As String
      Return targetPerson?.PostalAddress.BlockNumber
    End Function

    Friend Function GetPostalAddressSectionNumber(targetPerson As Person) As String
      Return targetPerson?.PostalAddress.SectionNumber
    End Function

    Friend Function GetPostalAddressPoBoxNumber(targetPerson As Person) As String
      Return targetPerson?.PostalAddress.PoBoxNumber
    End Function

    Friend Function GetPostalAddressPropertyName(targetPerson As Person) As String
      Return targetPerson?.PostalAddress.PropertyName
    End Function

    Friend Function GetPostalAddressSuburb(targetPerson As Person) As String
      Return targetPerson?.PostalAddress.Suburb
    End Function

    Friend Function GetPostalAddressState(targetPerson As Person) As String
      Return targetPerson?.PostalAddress.State
    End Function

    Friend Function GetPostalAddressAddress1(targetPerson As Person) As String
      Return targetPerson?.PostalAddress.Address1
    End Function

    Friend Function GetPostalAddressAddress2(targetPerson As Person) As String
      Return targetPerson?.PostalAddress.Address2
    End Function

    Friend Function GetPostalAddressCountry(targetPerson As Person) As String
      Return targetPerson?.PostalAddress.Country
    End Function

    Friend Function GetPostalAddressPostCode(targetPerson As Person) As String
      Return targetPerson?.PostalAddress.PostCode
    End Function

    Friend Function GetPostalAddressCountryText(targetPerson As Person) As String
      ' Returns the same Country value as GetPostalAddressCountry, with no formatting or lookup
      ' applied.
      Return targetPerson?.PostalAddress.Country
    End Function

    Friend Function GetPostalAddressGoogleMapsUrl(targetPerson As Person) As String
      Return targetPerson?.PostalAddress.GetGoogleMapsUrl
    End Function

    Friend Function GetPersonDateOfBirthShortDate(targetPerson As Person) As String
      ' OrElse stops before reading DateOfBirth when the person is missing. The Is Nothing test on
      ' the nullable date then catches an absent birth date.
      If targetPerson Is Nothing OrElse targetPerson.DateOfBirth Is Nothing Then
        Return Nothing
      End If

      ' ToShortDateString formats with the current thread culture, so the same birth date can
      ' render differently under different regional settings.
      Return targetPerson.DateOfBirth.Value.ToShortDateString
    End Function

#End Region

#Region "Contact Functions"

    Friend Function GetContactCategoriesCommaDelimited(targetContact As Contact) As String
      ' Returns the comma-delimited category text built by Contact. A missing contact gives
      ' Nothing.
      Return targetContact?.ContactCategoriesCommaDelimited
    End Function

    Friend Function GetContactSalesperson(targetContact As Contact) As Person
      ' targetContact is dereferenced directly here, so a contact must be supplied.
      Return targetContact.Salesperson
    End Function

    Friend Function GetSalespersonLogonName(targetContact As Contact) As String

      ' The salesperson getters guard twice. This check covers a missing contact, and the ?. below
      ' covers a contact with no salesperson, so either case returns Nothing.
      If targetContact Is Nothing Then
        Return Nothing
      End If

      Return targetContact.Salesperson?.LogonName
    End Function

    Friend Function GetSalespersonFullName(targetContact As Contact) As String
      If targetContact Is Nothing Then
        Return Nothing
      End If

      Return targetContact.Salesperson?.FullName
    End Function

    Friend Function GetSalespersonFirstName(targetContact As Contact) As String
      If targetContact Is Nothing Then
        Return Nothing
      End If

      Return targetContact.Salesperson?.FirstName
    End Function

    Friend Function GetSalespersonLastName(targetContact As Contact) As String
      If targetContact Is Nothing Then
        Return Nothing
      End If

      Return targetContact.Salesperson?.LastName
    End Function

    Friend Function GetSalespersonJobDescription(targetContact As Contact) As String
      If targetContact Is Nothing Then
        Return Nothing
      End If

      Return targetContact.Salesperson?.JobDescription
    End Function

    Friend Function GetSalespersonWorkPrimaryCommunicationValue(targetContact As Contact) As String
      If targetContact Is Nothing Then
        Return Nothing
      End If

      Return targetContact.Salesperson?.WorkPrimaryCommunicationValue
    End Function

    Friend Function GetSalespersonWorkDirect(targetContact As Contact) As String
      If targetContact Is Nothing Then
        Return Nothing
      End If

      Return targetContact.Salesperson?.WorkDirect
    End Function

    Friend Function GetSalespersonWorkMobile(targetContact As Contact) As String
      If targetContact Is Nothing Then
        Return Nothing
      End If

      Return targetContact.Salesperson?.WorkMobile
    End Function

    Friend Function GetSalespersonWorkEmail(targetContact As Contact) As String
      If targetContact Is Nothing Then
        Return Nothing
      End If

      Return targetContact.Salesperson?.WorkEmail
    End Function

    Friend Function GetSalespersonWorkPhone(targetContact As Contact) As String
      If targetContact Is Nothing Then
        Return Nothing
      End If

      Return targetContact.Salesperson?.WorkPhone
    End Function

    Friend Function GetSalespersonManagerFullName(targetContact As Contact) As String
      If targetContact Is Nothing Then
        Return Nothing
      End If

      ' With two ?. steps, Nothing is returned when the salesperson or the salesperson's manager
      ' is missing, as well as when the contact is.
      Return targetContact.Salesperson?.Manager?.FullName
    End Function

#End Region

#Region "Contact Workflow Functions"

    Friend Function GetContactWorkflowName(targetContactWorkflow As ContactWorkflow) As String
      ' Every contact workflow getter dereferences its argument directly, so the workflow must not
      ' be Nothing.
      Return targetContactWorkflow.Name
    End Function

    Friend Function GetContactWorkflowAddressSingleLine(targetContactWorkflow As ContactWorkflow) As String
      ' The address getters also need Address to be set, since neither the workflow nor its
      ' address is guarded.
      Return targetContactWorkflow.Address.SingleLineAddress
    End Function

    Friend Function GetContactWorkflowAddressMultiLine(targetContactWorkflow As ContactWorkflow) As String
      Return targetContactWorkflow.Address.MultiLineAddress
    End Function

    Friend Function GetContactWorkflowAddressDpLotNumber(targetContactWorkflow As ContactWorkflow) As String
      Return targetContactWorkflow.Address.DpLotNumber
    End Function

    Friend Function GetContactWorkflowAddressLotNumber(targetContactWorkflow As ContactWorkflow) As String
      Return targetContactWorkflow.Address.LotNumber
    End Function

    Friend Function GetContactWorkflowAddressBlockNumber(targetContactWorkflow As ContactWorkflow) As String
      Return targetContactWorkflow.Address.BlockNumber
    End Function

    Friend Function GetContactWorkflowAddressSectionNumber(targetContactWorkflow As ContactWorkflow) As String
      Return targetContactWorkflow.Address.SectionNumber
    End Function

    Friend Function GetContactWorkflowAddressPoBoxNumber(targetContactWorkflow As ContactWorkflow) As String
      Return targetContactWorkflow.Address.PoBoxNumber
    End Function

    Friend Function GetContactWorkflowAddressPropertyName(targetContactWorkflow As ContactWorkflow) As String
      Return targetContactWorkflow.Address.PropertyName
    End Function

    Friend Function GetContactWorkflowAddressCountry(targetContactWorkflow As ContactWorkflow) As String
      Return targetContactWorkflow.Address.Country
    End Function

    Friend Function GetContactWorkflowAddressGoogleMapsUrl(targetContactWorkflow As ContactWorkflow) As String
      ' URL building is left to the address's GetGoogleMapsUrl.
      Return targetContactWorkflow.Address.GetGoogleMapsUrl
    End Function

    Friend Function GetContactWorkflowAddressAddress1(targetContactWorkflow As ContactWorkflow) As String
      Return targetContactWorkflow.Address.Address1
    End Function

    Friend Function GetContactWorkflowAddressAddress2(targetContactWorkflow As ContactWorkflow) As String
      Return targetContactWorkflow.Address.Address2
    End Function

    Friend Function GetContactWorkflowAddressSuburb(targetContactWorkflow As ContactWorkflow) As String
      Return targetContactWorkflow.Address.Suburb
    End Function

    Friend Function GetContactWorkflowAddressState(targetContactWorkflow As ContactWorkflow) As String
      Return targetContactWorkflow.Address.State
    End Function

    Friend Function GetContactWorkflowAddressPostCode(targetContactWorkflow As ContactWorkflow) As String
      Return targetContactWorkflow.Address.PostCode
    End Function

#End Region

#Region "Workflow Functions"

    Friend Function GetWorkflowStartDate(targetWorkflow As Workflow) As Date
      ' Most workflow getters in this region read targetWorkflow directly and need a non-null
      ' workflow. Only the status and calendar getters use ?.
      Return targetWorkflow.StartDate
    End Function

    Friend Function GetWorkflowPercentComplete(targetWorkflow As Workflow) As Decimal
      Return targetWorkflow.PercentComplete
    End Function

    Friend Function GetWorkflowStatusName(targetWorkflow As Workflow) As String
      Return targetWorkflow.WorkflowStatusName
    End Function

    Friend Function GetWorkflowRunningTotalActualDays(targetWorkflow As Workflow) As Long
      Return targetWorkflow.RunningTotalActualDays
    End Function

    Friend Function GetWorkflowEstimatedTotalWorkDays(targetWorkflow As Workflow) As Integer
      Return targetWorkflow.EstimatedTotalWorkDays
    End Function

    Friend Function GetWorkflowRunningTotalWorkDays(targetWorkflow As Workflow) As Integer
      Return targetWorkflow.RunningTotalWorkDays
    End Function

    Friend Function GetWorkflowActualTotalWorkDays(targetWorkflow As Workflow) As Integer
      ' The three total and three remaining work-day getters differ only in the
      ' DaysCalculationTypeEnum value they pass. Each passes Nothing as the second argument and
      ' leaves its handling to Workflow.
      Return targetWorkflow.GetTotalWorkDays(Workflow.DaysCalculationTypeEnum.Actual, Nothing)
    End Function

    Friend Function GetWorkflowBaselineTotalWorkDays(targetWorkflow As Workflow) As Integer
      Return targetWorkflow.GetTotalWorkDays(Workflow.DaysCalculationTypeEnum.Baseline, Nothing)
    End Function

    Friend Function GetWorkflowForecastTotalWorkDays(targetWorkflow As Workflow) As Integer
      Return targetWorkflow.GetTotalWorkDays(Workflow.DaysCalculationTypeEnum.Forecast, Nothing)
    End Function

    Friend Function GetWorkflowActualRemainingWorkDays(targetWorkflow As Workflow) As Integer
      Return targetWorkflow.GetRemainingWorkDays(Workflow.DaysCalculationTypeEnum.Actual, Nothing)
    End Function

    Friend Function GetWorkflowBaselineRemainingWorkDays(targetWorkflow As Workflow) As Integer
      Return targetWorkflow.GetRemainingWorkDays(Workflow.DaysCalculationTypeEnum.Baseline, Nothing)
    End Function

    Friend Function GetWorkflowForecastRemainingWorkDays(targetWorkflow As Workflow) As Integer
      Return targetWorkflow.GetRemainingWorkDays(Workflow.DaysCalculationTypeEnum.Forecast, Nothing)
    End Function

    Friend Function GetWorkflowMaximumActivityCompletionDate(targetWorkflow As Workflow) As Date
      Return targetWorkflow.MaximumActivityCompletionDate
    End Function

    Friend Function GetWorkflowMaximumActivityForecastedCompletionDate(targetWorkflow As Workflow) As Date
      Return targetWorkflow.MaximumActivityForecastedCompletionDate
    End Function

    Friend Function GetWorkflowStatusLastUpdatedBy(targetWorkflow As Workflow) As String
      ' ?. returns Nothing for a missing workflow instead of throwing.
      Return targetWorkflow?.WorkflowStatusLastUpdatedBy
    End Function

    Friend Function GetWorkflowStatusLastUpdatedOn(targetWorkflow As Workflow) As Nullable(Of Date)
      ' Because the return type is Nullable(Of Date), ?. can express a missing workflow as an
      ' empty date.
      Return targetWorkflow?.WorkflowStatusLastUpdatedOn
    End Function

    Friend Function GetWorkflowCalendar(targetWorkflow As Workflow) As NonWorkDayWorkflowCalendar
      Return targetWorkflow?.WorkflowCalendar
    End Function

    Friend Function CountActivitiesForService(targetWorkflow As Workflow, targetService As Service) As Integer
      ' Is compares references, so only activities holding this exact Service instance are
      ' counted. A Nothing targetService counts the activities whose Service is Nothing. For
      ' example, three activities, two of which refer to the passed service object, give 2.
      Return (From act In targetWorkflow.Activities
              Where act.Service Is targetService).Count
    End Function

    Friend Function CountActivities(targetWorkflow As Workflow) As Integer
      ' Reads the collection's own Count instead of filtering through a query.
      Return targetWorkflow.Activities.Count
    End Function

#End Region

#Region "Workflow Critical Path Functions"

    Friend Function GetLatestCompletedMilestone(targetWorkflow As Workflow) As Activity

      ' The filter uses And, so IsComplete is read even for non-milestones. Sorting by Sequence
      ' descending and taking the first picks the highest-sequenced completed milestone: completed
      ' milestones at 2, 5 and 7 give the one at 7. FirstOrDefault returns Nothing when none is
      ' complete. On equal Sequence values the one earlier in Activities wins, because the
      ' ordering is stable.
      Return (From act In targetWorkflow.Activities
                                                  Where act.Milestone = True And act.IsComplete = True
                                                  Order By act.Sequence Descending).FirstOrDefault

    End Function

    Friend Function GetFirstOpenMilestone(targetWorkflow As Workflow) As Activity

      ' Ascending order picks the lowest-sequenced open milestone: open milestones at 3 and 8 give
      ' the one at 3. The result is Nothing when every milestone is complete or none exist.
      Return (From act In targetWorkflow.Activities
                                              Where act.Milestone = True And act.IsComplete = False
                                              Order By act.Sequence).FirstOrDefault

    End Function

    Friend Function GetLatestCompletedMilestoneDescription(targetWorkflow As Workflow) As String

      ' This repeats the query of GetLatestCompletedMilestone instead of calling it, so a change
      ' to the selection rule must be made in both places for the two to agree.
      Dim latestCompleteMilestone As Activity = (From act In targetWorkflow.Activities
                                                 Where act.Milestone = True And act.IsComplete = True
                                                 Order By act.Sequence Descending).FirstOrDefault

      ' When no milestone is complete there is no description, and Nothing is returned.
      If latestCompleteMilestone Is Nothing Then
        Return Nothing
      End If

      Return latestCompleteMilestone.Description

    End Function

    Friend Function GetFirstOpenMilestoneDescription(targetWorkflow As Workflow) As String

      ' This repeats the query of GetFirstOpenMilestone, so both must keep the same filter and
      ' ordering.
      Dim nextIncompleteMilestone As Activity = (From act In targetWorkflow.Activities
                                                 Where act.Milestone = True And act.IsComplete = False
                                                 Order By act.Sequence).FirstOrDefault

      If nextIncompleteMilestone Is Nothing Then
        Return Nothing
      End If

      Return nextIncompleteMilestone.Description

    End Function

    Friend Function GetForecastRelativeToBaselineInWorkDays(targetWorkflow As Workflow) As Integer
      ' Reads a value that Workflow computes. Nothing is calculated here, and a Nothing workflow
      ' throws.
      Return targetWorkflow.ForecastRelativeToBaselineInWorkDays
    End Function

    Friend Function GetMaximumBaselineActivityForecastedCompletionDate(targetWorkflow As Workflow) As Date
      Return targetWorkflow.MaximumBaselineActivityForecastedCompletionDate
    End Function

    Friend Function IsOnTime(targetWorkflow As Workflow) As Boolean
      Return targetWorkflow.OnTime
    End Function

    Friend Function GetPreferredRelativeToBaselineInWorkDays(targetWorkflow As Workflow) As Integer
      Return targetWorkflow.PreferredRelativeToBaselineInWorkDays
    End Function

    Friend Function GetReadyActivityDescriptions(targetWorkflow As Workflow) As String
      Dim incompleteActivitiesWithNoIncompletePredecessors As IEnumerable(Of Activity)
      ' The query is lazy: Activities is read only when ToCommaSeperatedString enumerates it. An
      ' activity is included only when it is incomplete and AreAllPredecessorsComplete returns
      ' True for it. And still calls that method for completed activities.
      incompleteActivitiesWithNoIncompletePredecessors = (From a As Activity In targetWorkflow.Activities
                                                          Where a.IsComplete = False And
                        Activity.AreAllPredecessorsComplete(a, Nothing) = True)

      ' Each selected activity contributes its Description, in Activities order. With A complete,
      ' and B and C incomplete where AreAllPredecessorsComplete is True for B and False for C,
      ' only B's description appears.
      Return incompleteActivitiesWithNoIncompletePredecessors.ToCommaSeperatedString(Function(a) a.Description)
    End Function

    Friend Function GetCriticalPathLatestCompletedActivity(targetWorkflow As Workflow, startActivity As Activity, endActivity As Activity) As Activity

      ' Both ends of the path must be given; if either is missing, Nothing is returned before any
      ' calculation. targetWorkflow is passed on without a check.
      If startActivity Is Nothing = True Or endActivity Is Nothing = True Then
        Return Nothing
      End If

      ' A full critical path is calculated on every call from the workflow and the two end
      ' activities, and only its latest completed activity is kept, so repeated calls repeat the
      ' whole calculation.
      Return CriticalPath.CalculateCriticalPath(New CriticalPathCalculationOptionsActivity(targetWorkflow, startActivity, endActivity)).GetLatestCompletedActivity

    End Function

    Friend Function GetCriticalPathLatestCompletedActivityDescription(targetWorkflow As Workflow, startActivity As Activity, endActivity As Activity) As String

      If startActivity Is Nothing = True Or endActivity Is Nothing = True Then
        Return Nothing
      End If

      ' This runs the same calculation as GetCriticalPathLatestCompletedActivity instead of
      ' calling it, so the two must be changed together.
      Dim latestCompletedActivity As Activity = CriticalPath.CalculateCriticalPath(New CriticalPathCalculationOptionsActivity(targetWorkflow, startActivity, endActivity)).GetLatestCompletedActivity

      ' GetLatestCompletedActivity can return Nothing, and in that case this method returns
      ' Nothing rather than a description.
      If latestCompletedActivity Is Nothing Then
        Return Nothing
      End If

      Return latestCompletedActivity.Description

    End Function

#End Region

  End Class

End Class
