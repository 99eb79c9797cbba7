#If Not _SILVERLIGHT Then
Imports System.ComponentModel

Imports FenvoRix.Foundation
Imports FenvoRix.Foundation.ComponentModelExtensions
Imports FenvoRix.OnSiteBusinessEntities.Inspections
Imports System.Text

Partial Public MustInherit Class Activity
    Inherits OnSiteBusinessEntityBaseWithSavePattern

#Region "{ Properties }"


    ''' <summary>
    ''' Identifies if this Activity is has been marked as 'Contract' relevant.
    ''' </summary>
    ''' <remarks></remarks>
    <Foundation.BusinessEntityPropertyDescriptor(SqlDbType.Bit)>
    Public Property IsContractTrigger As Boolean
        <DebuggerStepThrough()>
        Get
            Return m_IsContractTrigger
        End Get
        Set(value As Boolean)
            ' Only change the value if it does not match.
            If not Equals(value, m_IsContractTrigger) Then

                ' Change notifications go around the field write: OnPropertyChanging before it and
                ' OnPropertyChanged after it.
                OnPropertyChanging()

                m_IsContractTrigger = value

                OnPropertyChanged(IsContractTriggerDescriptor)
            End If
        End Set
    End Property


    ''' <summary>
    ''' Use by the Client Portal to let the user know where time can be saved by bringing the two dates into alignment. 
    ''' </summary>
    ''' <remarks></remarks>
    <Foundation.BusinessEntityPropertyDescriptor(SqlDbType.Bit)>
    Public Property IsContractComparison As Boolean
        <DebuggerStepThrough()>
        Get
            Return m_IsContractComparison
        End Get
        Set(value As Boolean)
            ' Only change the value if it does not match.
            If not Equals(value, m_IsContractComparison) Then

                OnPropertyChanging()

                m_IsContractComparison = value

                OnPropertyChanged(IsContractComparisonDescriptor)
            End If
        End Set
    End Property

    ''' <summary>
    ''' States if it is possible to add a Linked Defect to this Activity 
    ''' </summary>
    Public ReadOnly Property CanCreateLinkedDefect As Boolean
        Get
            ' Not binds to the TypeOf test alone, so this returns False unless the activity is a
            ' JobActivity and also not a DefectActivity. The new DefectActivity below is only a
            ' probe for CanCreateInstance.
            If not TypeOf Me is JobActivity OrElse TypeOf Me Is DefectActivity Then

                Return false

            End If
            Return CanCreateInstance(Of DefectActivity)(New DefectActivity())
        End Get
    End Property


    ''' <summary>
    ''' If Activity Can have an inspection added
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public ReadOnly Property CanCreateInspection As Boolean
        Get
            ' This is an exact type match, so types derived from JobActivity cannot have an
            ' inspection added here.
            If Not Me.GetType() Is GetType(JobActivity) _
                OrElse Me.Service Is Nothing OrElse Me.Service.InspectionTemplate is Nothing _
                Then Return False

            ' The Inspection is built against a new, empty Job only to ask CanCreateInstance.
            Dim testImage As New Inspection(New Job(), Me.Service.InspectionTemplate, User.CurrentlyLoggedInUser, Nothing)
            Return CanCreateInstance(testImage)
        End Get
    End Property

    ''' <summary>
    ''' This is the workflow instance this property is linked to.
    ''' </summary>
    Public Property Workflow As Workflow
        Get
            Return m_Workflow
        End Get
        Set(value As Workflow)
            ' This is a plain assignment with no change notification, unlike the persisted
            ' properties.
            m_Workflow = value
        End Set
    End Property

#Region "BookedStartDate Property"

    ''' <summary>
    ''' Expected start date as per the customers requirements.
    ''' </summary>
    <Foundation.BusinessEntityPropertyDescriptor(SqlDbType.DateTime, IsNullable:=True, EditableOffline:=True)>
    <PropertyPermissionToken(PermissionCodeEnum.CanViewField_Activity_BookedStartDate)>
    <PropertyPermissionToken(PermissionCodeEnum.CanEditField_Activity_BookedStartDate)>
    <PropertyPermissionToken(PermissionCodeEnum.CanLoadField_Activity_BookedStartDate)>
    Public Property BookedStartDate() As Date?
        Get
            Return m_BookedStartDate
        End Get
        Set(value As Date?)

            ' Dropping the time part means a value on the same day as the stored date counts as no
            ' change. For example, 10:30 on a day already stored as midnight of that day raises no
            ' notifications.
            If value.HasValue Then value = value.Value.Date ' If this is a datetime field of which we only want to use the date part, strip off the time.

            If Not Equals(value, m_BookedStartDate) Then ' Only change the value if it does not match.

                ' Suppress ReforecastBaseline() althrough currently I cant see how this could trigger, 
                ' to trigger a reforecast, while at the same time BookedStartDate_Changing could do a decision result to change it. Simpler to just suppress all. Could be considered a left field issue.
                Using GetPrimaryActivityCollectionReforecastSuppressor()

                    OnPropertyChanging()

                    m_BookedStartDate = value

                    OnPropertyChanged(BookedStartDateDescriptor)

                    ' WorkChain code for propagation of start dates.
                    If ShouldWorkChainPropagateBookedStartDate AndAlso WorkChainNextActivity IsNot Nothing AndAlso WorkChainNextActivity.HasStarted = False AndAlso WorkChainNextActivity.IsComplete = False Then
                        ' This assignment runs the next activity's own setter, so the date can
                        ' carry on down the chain from activity to activity. It stops at the first
                        ' activity without the propagate flag, or at one that has started or is
                        ' complete.
                        WorkChainNextActivity.BookedStartDate = BookedStartDate
                        ' This completes this activity, not the next one. It happens only when a
                        ' date is set, so clearing the booking never completes anything.
                        If Options().AutoCompleteBookingActivity AndAlso Service IsNot Nothing AndAlso Service.BookingActivity AndAlso value.HasValue Then
                            CompletionDate = DateTime.Now
                        End If
                    End If

                    ' Skipped while IsLoading, so loading from storage never pushes a start time
                    ' to the appointment item.
                    If LinkedAppointmentItemReference IsNot Nothing And Not IsLoading And value.HasValue And Options.ShouldUpdateAppointmentItemReferences Then
                        LinkedAppointmentItemReference.UpdateReferencedAppointmentItemStartTime(value.Value)
                    End If
                End Using

            End If
        End Set
    End Property



#End Region

    ''' <summary>
    ''' Reads the field directly, so a booked date with any value counts as booked.
    ''' </summary>
    Public ReadOnly Property IsBooked As Boolean
        Get
            Return m_BookedStartDate.HasValue
        End Get
    End Property
#Region "WorkChainNextActivity Property"

    <Foundation.BusinessEntityPropertyDescriptor>
    <PropertyPermissionToken(PermissionCodeEnum.CanEditField_Activity_WorkChain)>
    <PropertyPermissionToken(PermissionCodeEnum.CanLoadField_Activity_WorkChain)>
    Public Property WorkChainNextActivity() As Activity
        <DebuggerStepThrough()>
        Get
            Return m_WorkChainNextActivity
        End Get
        Set(value As Activity)
            ' Each link setter also sets the matching link on the other activity. The nested call
            ' ends at this Equals check once both sides hold the same value, which stops the two
            ' setters from calling each other forever.
            If Not Equals(value, m_WorkChainNextActivity) Then
                ' To avoid infinite recursion we set the PreviousActivity on the m_WorkChainNextActivity with this code rather than setting it on the value. 
                ' So we need a copy of the old value so we can remove our code from it.
                Dim original_WorkChainNextActivity As Activity = Me.m_WorkChainNextActivity

                OnPropertyChanging()

                m_WorkChainNextActivity = value

                OnPropertyChanged(WorkChainNextActivityDescriptor)
                OnPropertyChanged(WorkChainDescriptor)

                ' The old neighbour must drop its back-link to this activity, or it would still
                ' point here after the change.
                If original_WorkChainNextActivity IsNot Nothing Then
                    original_WorkChainNextActivity.WorkChainPreviousActivity = Nothing
                End If

                If value IsNot Nothing Then
                    value.WorkChainPreviousActivity = Me
                End If
            End If
        End Set
    End Property

#End Region

#Region "WorkChainPreviousActivity Property"

    ''' <summary>
    ''' Expose via Generated code
    ''' </summary>
    ''' <remarks></remarks>
    <Foundation.BusinessEntityPropertyDescriptor(SqlDbType.UniqueIdentifier, databaseColumnName:="WorkChainPreviousActivityID", IsNullable:=True)>
    <PropertyPermissionToken(PermissionCodeEnum.CanEditField_Activity_WorkChain)>
    <PropertyPermissionToken(PermissionCodeEnum.CanLoadField_Activity_WorkChain)>
    Public Property WorkChainPreviousActivity() As Activity
        <DebuggerStepThrough()>
        Get
            Return m_WorkChainPreviousActivity
        End Get
        Set(value As Activity)
            If Not Equals(value, m_WorkChainPreviousActivity) Then
                ' To avoid infinite recursion we set the NextLinkedActivity on the m_WorkChainPreviousActivity with this code rather than setting it on the value. 
                ' So we need a copy of the old value so we can remove our code from it.
                Dim original_WorkChainPreviousActivity As Activity = Me.m_WorkChainPreviousActivity

                OnPropertyChanging()

                m_WorkChainPreviousActivity = value

                OnPropertyChanged(WorkChainPreviousActivityDescriptor)
                OnPropertyChanged(WorkChainDescriptor)

                If original_WorkChainPreviousActivity IsNot Nothing Then
                    original_WorkChainPreviousActivity.WorkChainNextActivity = Nothing
                End If

                If value IsNot Nothing Then
                    value.WorkChainNextActivity = Me
                End If
            End If
        End Set
    End Property

#End Region

#Region "WorkChainPropagationTypeDescription Property"

    Private ReadOnly Property WorkChainPropagationTypeDescription As String
        Get
            Dim strings As String = String.Empty
            ' The marker is empty when both flags or neither flag is set. "{B}" means only the
            ' booked start date is passed on, and "{N}" means only N/A is passed on.
            If ShouldWorkChainPropagateBookedStartDate And Not ShouldWorkChainPropagateCompletionNA Then
                strings = "{B}"
            ElseIf ShouldWorkChainPropagateCompletionNA And Not ShouldWorkChainPropagateBookedStartDate Then
                strings = "{N}"
            End If
            Return strings
        End Get
    End Property

#End Region

#Region "ShouldWorkChainPropagateBookedStartDate Property"

    ''' <summary>
    ''' Whether to propagate booked start date.
    ''' </summary>
    ''' <remarks></remarks>
    <Foundation.BusinessEntityPropertyDescriptor(SqlDbType.Bit, IsNullable:=True, editableOffline:=False, databaseColumnName:="ShouldWorkChainPropagateBookedStartDate")>
    <PropertyPermissionToken(PermissionCodeEnum.CanEditField_Activity_WorkChain)>
    <PropertyPermissionToken(PermissionCodeEnum.CanLoadField_Activity_WorkChain)>
    Public Property ShouldWorkChainPropagateBookedStartDate As Boolean
        Get
            Return m_ShouldWorkChainPropagateBookedStartDate
        End Get
        Set(value As Boolean)
            If Not Equals(value, m_ShouldWorkChainPropagateBookedStartDate) Then
                OnPropertyChanging()

                m_ShouldWorkChainPropagateBookedStartDate = value

                OnPropertyChanged(ShouldWorkChainPropagateBookedStartDateDescriptor)
            End If
        End Set
    End Property

#End Region

#Region "ShouldWorkChainPropagateCompletionNA Property"

    ''' <summary>
    ''' Whether this activity propagates N/A affectation its adjacent activity in the chain.
    ''' </summary>
    ''' <remarks></remarks>
    <Foundation.BusinessEntityPropertyDescriptor(SqlDbType.Bit, IsNullable:=True, editableOffline:=False, databaseColumnName:="ShouldWorkChainPropagateCompletionNA")>
    <PropertyPermissionToken(PermissionCodeEnum.CanEditField_Activity_WorkChain)>
    <PropertyPermissionToken(PermissionCodeEnum.CanLoadField_Activity_WorkChain)>
    Public Property ShouldWorkChainPropagateCompletionNA As Boolean
        Get
            Return m_ShouldWorkChainPropagateCompletionNA
        End Get
        Set(value As Boolean)
            If Not Equals(value, m_ShouldWorkChainPropagateCompletionNA) Then
                OnPropertyChanging()

                m_ShouldWorkChainPropagateCompletionNA = value

                OnPropertyChanged(ShouldWorkChainPropagateCompletionNADescriptor)
            End If
        End Set
    End Property

#End Region

    <Foundation.BusinessEntityPropertyDescriptor(SqlDbType.Int, databaseColumnName:="AnsweredQuestions")>
    Public Overridable ReadOnly Property AnsweredQuestionsIndicator As AnsweredServiceQuestionsIndicatorEnum
        Get
            ' No questions at all gives NoQuestions. A mix of answered and unanswered gives
            ' SomeAnswered. If every question has the same state, the result is AllAnswered or
            ' AllUnanswered.
            Dim someCompleted As Boolean = GetRelevantQuestions().Any(Function(qa)
                                                                          Return qa.IsAnswered
                                                                      End Function)

            Dim someUnAnswered As Boolean = GetRelevantQuestions().Any(Function(qa)
                                                                           Return Not qa.IsAnswered
                                                                       End Function)


            If someCompleted And someUnAnswered Then
                Return AnsweredServiceQuestionsIndicatorEnum.SomeAnswered

            ElseIf someCompleted Then
                Return AnsweredServiceQuestionsIndicatorEnum.AllAnswered

            ElseIf someUnAnswered Then
                Return AnsweredServiceQuestionsIndicatorEnum.AllUnanswered

            Else
                Return AnsweredServiceQuestionsIndicatorEnum.NoQuestions

            End If

        End Get
    End Property

#Region "DaysUntilPreferredCompletion Property"

    ''' <summary>
    ''' Calculated in code of how many work days into the future or past the current date is relative to the activities preferred completion date.
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    <Foundation.BusinessEntityPropertyDescriptor()>
    Public ReadOnly Property DaysUntilPreferredCompletion As Integer?
        Get
            ' Gives Nothing for complete or not-applicable activities. Otherwise it gives a signed
            ' weekday count, which the tooltip reads as past when negative.
            Return If(IsComplete Or NotApplicable, New Integer?, DateTimeExtensions.DifferenceInWeekDays(Date.Today, PreferredCompletionDate))
        End Get
    End Property

#End Region


#Region "EstimatedTime Property"

    ''' <summary>
    ''' Calculated in code of how much time this JobActivity should take, in hours as per the service.estimatedtime.
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    <Foundation.BusinessEntityPropertyDescriptor()>
    Public ReadOnly Property EstimatedTime As Decimal?
        Get
            ' Gives Nothing when there is no Service.
            Return Service?.EstimatedTime
        End Get
    End Property

#End Region

#Region "LinkedAppointmentItemBookedStatus"

    ''' <summary>
    ''' Return the Appointment Item booked status if exists 
    ''' </summary>    
    ''' <value>Flag that indicates the states that the Appointment record are currently in</value>    
    <CLSCompliant(False)>
    Public ReadOnly Property LinkedAppointmentItemBookedStatus As AppointmentItemReference.AppointmentItemBookedStatusEnum?
        Get
            ' A complete activity always reports NotSent, whatever state the appointment item is
            ' in.
            Return If(LinkedAppointmentItemReference Is Nothing Or IsComplete, AppointmentItemReference.AppointmentItemBookedStatusEnum.NotSent, LinkedAppointmentItemReference.AppointmentItemBookedStatus)
        End Get
    End Property

#End Region

#Region "NaCompletionDisplay Property"

    ''' <summary>
    ''' Displays N/A if the activity is non applicable or the completion date
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public ReadOnly Property NaCompletionDisplay As String
        Get
            If NotApplicable Then Return "N/A"
            If CompletionDate.HasValue Then
                Return CompletionDate.Value.ToShortDateString
            End If
            Return String.Empty
        End Get
    End Property


#End Region

#Region "PreferredDurationCalendarDays Property"

    Public ReadOnly Property PreferredDurationCalendarDays As Integer
        Get
            ' The count includes both ends. For example, a start on the 1st and a completion on
            ' the 3rd give 3.
            Return (PreferredCompletionDate - PreferredStartDate).Days + 1
        End Get
    End Property


#End Region

#Region "UserFullName Property" ' Used to bypass binding to multiple user properties in the VW. Will remove when upgrading FAST.

    <Foundation.BusinessEntityPropertyDescriptor, PropertyPermissionToken(PermissionCodeEnum.ModuleJobsPage_CanLoad_Job), PropertyPermissionToken(PermissionCodeEnum.CanLoadField_Activity_User)>
    Public ReadOnly Property UserFullName As String
        <DebuggerStepThrough()>
        Get
            If User Is Nothing Then
                Return String.Empty
            End If
            Return User.FullName
        End Get
    End Property

#End Region

#Region "WorkChain Property"

    <Foundation.BusinessEntityPropertyDescriptor> _
    <PropertyPermissionToken(PermissionCodeEnum.CanLoadField_Activity_WorkChain)> _
    Public ReadOnly Property WorkChain As String
        Get
            Dim bulletCharacter As String = "●"
            Dim returnString As String = bulletCharacter
            If WorkChainPreviousActivity IsNot Nothing Then
                ' The arrow marker comes from the previous activity, because the propagation flags
                ' belong to the activity that passes values on. For example, with previous 3
                ' passing booked dates, this activity passing N/A and next 7, the result is
                ' "3<-{B}●{N}->7".
                returnString = $"{WorkChainPreviousActivity.Sequence.ToString}<-{WorkChainPreviousActivity.WorkChainPropagationTypeDescription}{bulletCharacter}"
            End If
            If WorkChainNextActivity IsNot Nothing Then
                returnString = $"{returnString}{WorkChainPropagationTypeDescription}->{WorkChainNextActivity.Sequence.ToString}"
            End If
            ' An activity with no work chain links gives Nothing, not a lone bullet.
            Return If(Not String.Equals(returnString, bulletCharacter), returnString, Nothing)
        End Get
    End Property

#End Region

#Region "Client Portal Properties"

    ''' <summary>
    ''' The detailed description of the service, for display on the Client Portal.
    ''' </summary>
    <Foundation.BusinessEntityPropertyDescriptor>
    Public ReadOnly Property ClientPortalDetailedDescription As String
        <DebuggerStepThrough()>
        Get
            Return Service?.DetailedDescription
        End Get
    End Property

    ''' <summary>
    ''' The client friendly name of the service, or the description of this Activity when the service has none.
    ''' </summary>
    <Foundation.BusinessEntityPropertyDescriptor>
    Public ReadOnly Property ClientPortalFriendlyName As String
        <DebuggerStepThrough()>
        Get
            ' This falls back to Description when there is no Service, or when its friendly name
            ' is Nothing or empty.
            If String.IsNullOrEmpty(Service?.ClientFriendlyName) Then
                Return Description
            End If
            Return Service.ClientFriendlyName
        End Get
    End Property

    <Foundation.BusinessEntityPropertyDescriptor>
    Public ReadOnly Property ClientPortalProgressActivityDisplay As String
        Get
            If Not ClientPortalProgressActivity.HasValue Then Return Nothing
            ' True gives "Progress Activity", False gives "Non-Progress Activity", and no value
            ' gives Nothing.
            Return If(Not ClientPortalProgressActivity.Value, "Non-", String.Empty) & "Progress Activity"
        End Get
    End Property

#End Region

#Region "Service Properties"

    <Foundation.BusinessEntityPropertyDescriptor>
    Public ReadOnly Property ServiceCostCode As String
        Get
            Return Service?.CostCode
        End Get
    End Property

    <Foundation.BusinessEntityPropertyDescriptor>
    Public ReadOnly Property ServiceProviderCompliance As OnSiteBusinessEntities.ServiceProvider.ComplianceStateEnum?
        <DebuggerStepThrough()>
        Get
            Return m_ServiceProvider?.ComplianceState
        End Get
    End Property

    <Foundation.BusinessEntityPropertyDescriptor>
    <PropertyPermissionToken(PermissionCodeEnum.CanViewField_Activity_ServiceProvider)>
    <PropertyPermissionToken(PermissionCodeEnum.CanLoadField_Activity_ServiceProvider)>
    <PropertyPermissionToken(PermissionCodeEnum.CanEditField_Activity_ServiceProvider)>
    Public ReadOnly Property ServiceProviderName As String
        Get
            If m_ServiceProvider Is Nothing Then
                Return String.Empty
            End If
            Return m_ServiceProvider.OrganisationPreferredName
        End Get
    End Property

    <Foundation.BusinessEntityPropertyDescriptor>
    Public Overridable ReadOnly Property ServiceTypeDescription As String
        Get
            If Service Is Nothing OrElse Service.Type Is Nothing Then
                Return String.Empty
            End If
            Return Service.Type.Description
        End Get
    End Property

    <Foundation.BusinessEntityPropertyDescriptor>
    Public ReadOnly Property ServiceWorkflowStatusName As String
        Get
            Return GetCalculatableWorkflowStatus()?.Name
        End Get
    End Property

#End Region

#Region "Baseline Properties"

    ''' <summary>
    ''' How many work days this Activity is ahead of (positive) or behind (negative) its Baseline Activity.
    ''' </summary>
    <Foundation.BusinessEntityPropertyDescriptor>
    Public ReadOnly Property WorkDaysAheadOfBaseline As Integer?
        Get
            ' Every read recalculates the baseline through Workflow, so Workflow must be set
            ' before this or BaselineActivity is read.
            Workflow.ReCalculateBaseline()
            If BaselineActivity Is Nothing Then
                Return Nothing
            End If
            If CompletionDate.HasValue Then
                Return Workflow.WorkflowCalendar.DifferenceInWorkDays(CompletionDate.Value, BaselineActivity.PreferredCompletionDate)
            End If
            ' An open activity whose forecast is already in the past is measured as if it were
            ' completed today. For example, a forecast two days ago is measured from today's date
            ' instead.
            Return Workflow.WorkflowCalendar.DifferenceInWorkDays(If(ForecastedCompletionDate > Date.Today, ForecastedCompletionDate, Date.Today), BaselineActivity.PreferredCompletionDate)
        End Get
    End Property

    Public Property BaselineActivity As BaselineActivity
        Get
            Workflow.ReCalculateBaseline()
            Return m_BaselineActivity
        End Get
        Set(value As BaselineActivity)
            m_BaselineActivity = value
        End Set
    End Property

#End Region

#End Region

#Region "{ Methods }"

#Region "GetBookedStartDateToolTip Function"

    ''' <summary>
    ''' Provide formated text for Booking Date tooltip display
    ''' </summary>
    ''' <returns>Text containing details of BookedStartDate</returns>
    ''' <remarks></remarks>
    Public Function GetBookedStartDateToolTip() As String

        ' There is no booking tooltip unless a next work chain activity exists.
        If WorkChainNextActivity Is Nothing Then Return Nothing

        Dim toolTipString As New Text.StringBuilder(128)
        toolTipString.AppendFormat("Next Linked Activity:" & vbCrLf & vbTab & "{0}. {1}", WorkChainNextActivity.Sequence, WorkChainNextActivity.Description).AppendLine()
        toolTipString.AppendFormat("Next Linked Forecasted Start Date: " & vbCrLf & vbTab & "{0}", WorkChainNextActivity.ForecastedStartDate.ToShortDateString)
        Return toolTipString.ToString()
    End Function

#End Region
    ''' <summary>
    ''' Provide formated text for DaysUntilPreferredCompletion tooltip display
    ''' </summary>
    ''' <returns>Text containing details of DaysUntilPreferredCompletion</returns>
    ''' <remarks></remarks>
    Public Function GetDaysUntilPreferredCompletionToolTip() As String
        If DaysUntilPreferredCompletion.HasValue Then
            Dim toolTipString As New Text.StringBuilder(64)
            toolTipString.Append("Expected to be completed ")
            Dim days As Integer = DaysUntilPreferredCompletion.Value
            ' For example, 0 gives "today", -3 gives "3 Work Days ago" and 1 gives "in 1 Work Days
            ' time".
            Select Case days
                Case 0
                    toolTipString.Append("today")
                Case Is < 0
                    toolTipString.Append(System.Math.Abs(days) & " Work Days ago")
                Case Else
                    toolTipString.Append("in " & days & " Work Days time")
            End Select
            Return toolTipString.ToString()
        End If
        Return Nothing
    End Function

#Region "GetServiceProviderComplianceToolTip Function"


    ''' <summary>
    ''' Provide formated text for ServiceProviderCompliance tooltip display
    ''' </summary>
    ''' <returns>Text containing details of ServiceProviderCompliance</returns>
    ''' <remarks></remarks>
    Public Function GetServiceProviderComplianceToolTip() As String
        If ServiceProvider Is Nothing Then Return String.Empty
        ' If ServiceProviderCompliance is Nothing, both comparisons give Nothing and the If treats
        ' that as False. So an unknown state still shows the compliance string. Only Compliant and
        ' InRetrospect show nothing.
        If (ServiceProviderCompliance = OnSiteBusinessEntities.ServiceProvider.ComplianceStateEnum.Compliant) _
        Or (ServiceProviderCompliance = OnSiteBusinessEntities.ServiceProvider.ComplianceStateEnum.InRetrospect) Then
            Return String.Empty

        End If
        Return ServiceProvider.GetComplianceString()
    End Function

#End Region

#Region "GetNumberOfBaselineAheadDaysTooltip Function"


    ''' <summary>
    ''' Provide formated text for DaysAheadOfBaseline tooltip display
    ''' </summary>
    ''' <returns>Text containing details of DaysAheadOfBaseline</returns>
    ''' <remarks></remarks>
    Public Function GetWorkDaysAheadOfBaselineTooltip() As String
        ' The ahead/behind text needs a baseline, so without one a fixed explanation is returned.
        If Me.BaselineActivity Is Nothing Then Return "This Activty does not have a Baseline Activity to calculate the Ahead/Behind day count against."

        ' Start with this Activity
        Dim toolTipString As New Text.StringBuilder(64)
        toolTipString.Append("This Activity ")
        toolTipString.Append(GetWorkDaysAheadOfBaselineTooltip_Information())

        If WorkChainNextActivity IsNot Nothing Then
            ' Go to next Linked Activity if it exists.
            toolTipString.AppendLine.AppendLine.Append("The Next Linked Ahead/Behind Activity ").Append(WorkChainNextActivity.GetWorkDaysAheadOfBaselineTooltip_Information())
        End If

        Return toolTipString.ToString
    End Function

    Private Function GetWorkDaysAheadOfBaselineTooltip_Information() As Text.StringBuilder
        Dim toolTipString As New Text.StringBuilder(64)

        Dim workDaysAhead As Integer? = WorkDaysAheadOfBaseline
        Dim isBehind As Boolean? = workDaysAhead < 0
        Dim isOnTime As Boolean? = workDaysAhead = 0

        ' If the activity is running behind, the count is negative and is displayed as positive.
        Dim countString = $"{If(isBehind, workDaysAhead * -1, workDaysAhead).ToString} day{If(workDaysAhead < -1 Or workDaysAhead > 1, "s", Nothing)} {If(isBehind, "behind", "ahead")}"
        If IsComplete Then
            If isOnTime Then
                toolTipString.Append("was completed On-Time compared to the Baseline Completion Date.")
            Else
                toolTipString.Append("was completed " + countString + " the Baseline Completion Date.")
            End If
        Else
            ' This matches the today rule in WorkDaysAheadOfBaseline. When the forecast date has
            ' passed, the count was taken from today, so the text says "if completed today".
            If ForecastedCompletionDate.Date < Date.Today Then
                'Activity has been forecasted backwards since last reforecasting.
                If isOnTime Then
                    toolTipString.Append("will be On-Time if completed today, when compared to the Baseline Completion Date.")
                Else
                    toolTipString.Append("will be " + countString + " the Baseline Completion Date if it is completed today.")
                End If
            Else
                If isOnTime Then
                    toolTipString.Append("will be On Time if completed on the Forecasted Completion date, when compared to the Baseline Completion Date.")
                Else
                    toolTipString.Append("will be " + countString + " the Baseline Completion Date if it is completed on the Forecasted Completion Date.")
                End If
            End If
        End If
        Return toolTipString
    End Function

#End Region

#Region "GetMessagesTooltip Function"

    ''' <summary>
    ''' Provide formated text for Messages tooltip display
    ''' </summary>
    ''' <returns>Text containing details of Messages</returns>
    ''' <remarks></remarks>
    Public Function GetMessagesTooltip() As String
        If MessageIndicator = Activity.MessageIndicatorEnum.NoMessages Then Return String.Empty
        ' Is compares references, so a recipient counts only if it is the same object as
        ' CurrentlyLoggedInUser.
        Dim unreadAlert As Integer = Messages.Where(Function(message) message.MessageRecipients.Any(
                                                               Function(mr) mr.Recipient Is User.CurrentlyLoggedInUser And mr.OpenedDate = Nothing)).Count
        If unreadAlert = 0 Then Return String.Empty
        If unreadAlert = 1 Then Return unreadAlert.ToString & " unread alert message."
        Return unreadAlert.ToString & " unread alert messages."
    End Function


#End Region


    ''' <summary>
    ''' Provide formated text for QuestionAnswers tooltip display
    ''' </summary>
    ''' <returns>Text containing details of QuestionAnswers</returns>
    ''' <remarks></remarks>
    Public Function GetQuestionAnswersToolTip() As String
        If Not QuestionAnswers.Any Then Return String.Empty

        ' Uses N0 formatting, so large counts get group separators that follow the current
        ' culture.
        Return $"This Activity has {QuestionAnswers.Count:N0} Question(s)"
    End Function

#Region "IsApplicable Function"

    Public Function IsApplicable() As Boolean
        Return Not NotApplicable
    End Function

#End Region

#Region "Baseline Functions"

    Public Overridable Function GetNewBaselineActivityInstance() As BaselineActivity
        Return New BaselineActivity()
    End Function

    ''' <summary>
    ''' Copies the baseline relevant values of this Activity onto the given Baseline Activity.
    ''' </summary>
    Public Overridable Sub PopulateBaselineActivity(baselineActivity As BaselineActivity)
        With baselineActivity
            .Sequence = Sequence
            .BaselineOffset = BaselineOffset
            .BaselineDuration = BaselineDuration
            .NotApplicable = NotApplicable
            ' Dates are copied only when ReforecastBaselines is set. Otherwise the baseline keeps
            ' the dates it already had, and only the sequence, offset, duration and N/A flag are
            ' updated.
            If ReforecastBaselines Then
                .BookedStartDate = BookedStartDate
                .StartDate = StartDate
                .CompletionDate = CompletionDate
            End If
        End With
    End Sub

#End Region

#Region "Activity Link Functions"

    Public Overridable Sub CopyActivityInformation(activity As Activity)
    End Sub

    Public Function CanAddActivityAsSuccessor(activityToAdd As Activity, Optional ByRef unavailableActivities As HashSet(Of Activity) = Nothing) As Boolean
        Return CanCreateInstance(Of ActivityStartLink)(New ActivityStartLink(activityToAdd, Me))
    End Function

    ''' <summary>
    ''' Removes all predecessor and successor links and the work chain links of this Activity.
    ''' </summary>
    Public Overridable Sub RemoveAllActivityLinks()
        ' The reforecast suppressor covers both removals together.
        If Successors.Any Or Predecessors.Any Then
            Using GetPrimaryActivityCollectionReforecastSuppressor()
                RemoveAllPredecessors()
                RemoveAllSuccessors()
            End Using
        End If
        ' The work chain is cleared even when there are no successor or predecessor links. Going
        ' through the setters also clears the back-links held by the neighbouring activities.
        WorkChainNextActivity = Nothing
        WorkChainPreviousActivity = Nothing
    End Sub

#End Region

#End Region

End Class
#End If
