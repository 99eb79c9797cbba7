' Job behaviour for setting up new jobs and defects, inserting stoppages into the activity list,
' issuing contract numbers, reacting to property and activity changes, detaching sub-jobs from a
' master job, and totalling stoppages. Both setup methods fill in the client, region and dates,
' and then optionally generate a databuild code inside the caller's connection and transaction.
' AddStoppageToJob places a stoppage ahead of the activities it disrupts, links those activities
' after it, and only then refreshes cached contract fields. The activity insert, remove and
' completion-date hooks call ReCalculateStatusOfWorkflow, and the status overrides below supply
' the job-specific rules for whether a status can be derived and which one applies.
Imports System.Runtime.CompilerServices
Imports FenvoRix.Foundation

Partial Public Class Job
    Inherits ProductionWorkflow(Of JobActivity)
    Implements IMessageContainer, OfflineSyncLog.IOfflineSynchronisable, ICustomControlValueContainer, IRootDocumentContainer

#Region "Properties"

#End Region

    Protected Overridable Function ShouldAutoUpdateContractValueForGst() As Boolean
        ' Returns True only when not loading and the inc-GST value still equals ex-GST times one
        ' plus the rate, within 0.01. For example, ex-GST 100 at a rate of 0.1 gives 110, so a
        ' stored 110.004 passes and 110.02 does not.
        Return If(IsLoading, False, Math.Abs(m_ContractValueExGST * (1 + Workflow(Of JobActivity).GstRate) - ContractValueIncGST) < 0.01)
    End Function

    Public Overrides Function GetExecutiveReportColumnObjects() As IEnumerable(Of Object)
        ' Keeps the base columns in their order and appends the client as the last column object.
        Dim objects = MyBase.GetExecutiveReportColumnObjects().ToList()

        objects.Add(Client)

        Return objects
    End Function

    Protected Overrides Function GetNewWorkflowActivity() As JobActivity
        Return New JobActivity With {.Job = Me}
    End Function

#Region "Methods"

    ''' <summary>
    ''' Assigns the client, falls back to the empty region when none is set, and sets start and end
    ''' to the same date before the template's activities are appended with no stitching. The
    ''' connection and transaction are passed only to databuild code generation, which runs only
    ''' when both options are on.
    ''' </summary>
    <MethodPermissionToken(PermissionCodeEnum.ModifyJobs)>
    Public Sub CompleteStandardSetup(jobClient As Client, workflowTemplate As WorkflowTemplate, startDate As Date, Optional sqlConn As SqlClient.SqlConnection = Nothing, Optional sqlTrans As SqlClient.SqlTransaction = Nothing)
        m_Client = jobClient
        If (Region Is Nothing) Then
            m_Region = Region.EmptyRegion
        End If
        Me.StartDate = startDate
        ' End date is written to the field directly, whereas StartDate goes through its property.
        m_EndDate = startDate
        AppendWorkflowTemplate(workflowTemplate, stitchWorkflowOption:=Workflow.CopyActivityStitchingEnum.None)

        If (Options.GenerateJobDatabuildCode_AutoGenerate And Options.GenerateJobDatabuildCode_ActiveState) Then
            JobDatabuildCode_Generate(sqlConn, sqlTrans)
        End If
    End Sub

    ''' <summary>
    ''' Does the same as the standard setup but appends no workflow template, and it is guarded by
    ''' the defects permission rather than the jobs permission.
    ''' </summary>
    <MethodPermissionToken(PermissionCodeEnum.ModifyDefects)>
    Public Sub CompleteDefectSetup(ByRef jobClient As Client, startDate As Date, Optional sqlConn As SqlClient.SqlConnection = Nothing, Optional sqlTrans As SqlClient.SqlTransaction = Nothing)
        m_Client = jobClient
        Me.StartDate = startDate
        m_EndDate = startDate

        If (Me.Region Is Nothing) Then
            m_Region = Region.EmptyRegion
        End If

        If (Options.GenerateJobDatabuildCode_AutoGenerate And Options.GenerateJobDatabuildCode_ActiveState) Then
            JobDatabuildCode_Generate(sqlConn, sqlTrans)
        End If
    End Sub

    ''' <summary>
    ''' Builds a non-milestone stoppage whose forecast and actual dates are both the given range,
    ''' booked today by the current user. It is inserted and linked inside a reforecast suppressor,
    ''' and the cached contract fields are recalculated afterwards. activityAdded ends up True on
    ''' both insertion paths, so the new activity is what gets returned.
    ''' </summary>
    Public Function AddStoppageToJob(stoppageStartDate As Date, stoppageEndDate As Date, stoppageService As Service, stoppageType As JobActivity.StoppageTypeEnum) As JobActivity
        Dim activityToAdd = New JobActivity With {.Job = Me, .Service = stoppageService, .Stoppage = stoppageType, .Milestone = False}
        activityToAdd.SetForecastedStartDate(stoppageStartDate)
        activityToAdd.ForecastedCompletionDate = stoppageEndDate
        activityToAdd.BookedStartDate = Date.Today
        activityToAdd.StartDate = stoppageStartDate
        activityToAdd.CompletionDate = stoppageEndDate
        activityToAdd.User = User.CurrentlyLoggedInUser

        Dim activityAdded As Boolean = False

        ' The suppressor is held across every insert and duration, offset and predecessor change,
        ' and is released at End Using before the contract fields are recalculated.
        Using Activities.GetReforecastSuppressor()


            ' An activity is affected if its actual or forecast range overlaps the stoppage, or if
            ' it starts after the stoppage ends. With a stoppage from the 10th to the 12th, an
            ' activity running from the 8th to the 11th and one starting on the 20th are both
            ' affected, but one running from the 1st to the 5th is not. Ordering by preferred
            ' start and then sequence fixes which one is handled first.
            Dim affectedActivities = (From act In Me.Activities Where DateTimeExtensions.Overlaps(stoppageStartDate, stoppageEndDate, act.StartDate, act.CompletionDate) OrElse DateTimeExtensions.Overlaps(stoppageStartDate, stoppageEndDate, act.ForecastedStartDate, act.ForecastedCompletionDate) OrElse act.StartDate > stoppageEndDate OrElse act.ForecastedStartDate > stoppageEndDate Order By act.PreferredStartDate, act.Sequence Select act).ToList
            Dim reForecast = Sub(act As JobActivity)
                             End Sub

            While affectedActivities.Any()
                ' Each pass takes the head of the ordered list, so activities are processed in
                ' preferred-start order until the list is empty.
                Dim actToReforecast = affectedActivities.FirstOrDefault()
                If (Not actToReforecast Is Nothing) Then
                    affectedActivities.Remove(actToReforecast)
                    reForecast(actToReforecast)

                    If Not activityAdded Then
                        ' The stoppage is inserted once, directly before the earliest affected
                        ' activity; later passes only adjust and link.
                        Activities.Insert(Activities.IndexOf(actToReforecast), activityToAdd)
                        activityAdded = True
                    End If

                    If (actToReforecast.HasStarted) Then
                        ' A started activity is extended from whichever is later, its own start or
                        ' the stoppage start, through the stoppage end, with the +1 making the
                        ' range inclusive. If DifferenceInWorkDays gives 2 for a
                        ' Wednesday-to-Friday stoppage, the duration grows by 3.
                        Dim incompleteActivityStart As Date = DateTimeExtensions.GetGreater(actToReforecast.StartDate.Value, activityToAdd.StartDate.Value)
                        Dim duration As Integer = WorkflowCalendar.DifferenceInWorkDays(incompleteActivityStart, activityToAdd.CompletionDate.Value) + 1
                        actToReforecast.Duration += duration
                    Else
                        ' An activity that has not started is pushed by an offset of 1 instead of
                        ' being lengthened.
                        actToReforecast.Offset = 1
                    End If

                    ' Every affected activity becomes a successor of the stoppage, whatever its
                    ' state.
                    actToReforecast.AddPredecessor(activityToAdd)
                End If
            End While

            If Not activityAdded Then
                ' When no activity is affected, the stoppage goes just after the completed
                ' non-stoppage activity with the latest completion date. The >= comparison means
                ' ties go to the later element in sequence order, and Nullable.Compare ranks a
                ' missing date below any value.
                Dim completedActivities = (From ja In Activities Where (Not ja.IsStoppage() And ja.IsComplete) Order By ja.Sequence)
                Dim highestCompletedActivity = If(completedActivities.Any(),
                    completedActivities.Aggregate(Function(high As JobActivity, current As JobActivity) If(Nullable.Compare(current.CompletionDate, high.CompletionDate) >= 0, current, high)),
                    Nothing)
                ' With no completed activity the stoppage is inserted at index 0.
                Dim index = If(highestCompletedActivity IsNot Nothing, Activities.IndexOf(highestCompletedActivity) + 1, 0)
                Activities.Insert(index, activityToAdd)
                activityAdded = True
            End If
        End Using

        RecalculateCachedContractFields()
        Return If(Not activityAdded, Nothing, activityToAdd)
    End Function

    ''' <summary>
    ''' Every job message that already includes userToCompare as a recipient gains userToAdd.
    ''' Activity messages are searched only when a list is supplied, never the job's own activities
    ''' by default.
    ''' </summary>
    Public Sub AddUserToAlertMessageContainingUser(userToAdd As User, userToCompare As User, Optional activitiesToSearch As List(Of JobActivity) = Nothing)
        'Messages
        For Each message In (From m In Me.Messages Where m.HasUserAddedAsMessageRecipient(userToCompare))
            message.AddMessageRecipient(userToAdd)
        Next

        'Activity Messages
        If activitiesToSearch IsNot Nothing Then
            For Each activity In activitiesToSearch
                activity.AddUserToAlertMessageContainingUser(userToCompare, userToAdd)
            Next
        End If
    End Sub

#End Region

#Region "Shared Methods"

    Public Shared Function DoesContractNoExist(contractNo As String) As Boolean
        ' Compares against every existing contract number and returns on the first match.
        Return GetContractNumbers.Any(Function(c) c = contractNo)
    End Function

    ''' <summary>
    ''' Builds candidates from the JobContractNoCode settings: Field1 as prefix, Integer2 as start,
    ''' Integer3 as step, Decimal1 as zero-pad width and Field2 as suffix. It throws when Integer1
    ''' is 0 or when the start or step is unset. With prefix "J", start 5, step 1, pad 3 and "J005"
    ''' taken, it tries J005 and then J006, returns J006, and sets contractNoStartNum to 6.
    ''' </summary>
    Public Shared Function GetNextUniqueContractNo(ByRef contractNoStartNum As Integer?) As String
        Dim jobContractNoCode As Code = Options().JobContractNoCode

        If jobContractNoCode.Integer1 = 0 Then
            Throw New Exception("Cannot generate a ContractNo in Disabled mode.")
        End If

        Dim incrementNum As Integer
        Dim startNum As Integer
        Dim zeroPads As Integer

        If jobContractNoCode.Integer2 Is Nothing Then
            Throw New Exception("ContractNo start number has not been initialised.")
        Else
            startNum = jobContractNoCode.Integer2.Value
        End If

        If jobContractNoCode.Integer3 Is Nothing Then
            Throw New Exception("ContractNo increment number has not been initialised.")
        Else
            incrementNum = jobContractNoCode.Integer3.Value
        End If

        zeroPads = Convert.ToInt32(jobContractNoCode.Decimal1.GetValueOrDefault)

        Dim newContractNo As String = String.Empty
        Dim existingContractNos As List(Of String) = Job.GetLabels("ContractNo", JOB_DATABASE_TABLE, ContractNoDescriptor)

        ' The empty check forces at least one candidate to be built before the existing numbers
        ' are consulted.
        While String.IsNullOrEmpty(newContractNo) Or existingContractNos.Any(Function(contract) contract = newContractNo)
            newContractNo = jobContractNoCode.Field1 & startNum.ToString.PadLeft(zeroPads, "0"c) & jobContractNoCode.Field2
            startNum += incrementNum
        End While

        ' Undoing the final increment leaves the caller with the number embedded in the returned
        ' contract number.
        contractNoStartNum = startNum - incrementNum ' Subtract off the last increment.

        Return newContractNo
    End Function

    ''' <summary>
    ''' Created on first use and then shared by all jobs; it holds the descriptors whose changes
    ''' update the last-updated details.
    ''' </summary>
    Private Shared _auditedPropertyDescriptors As HashSet(Of BusinessEntityPropertyDescriptor)

    Private Shared Function IsPropertyDescriptorTrackedForAuditing(propertyDescriptor As BusinessEntityPropertyDescriptor) As Boolean
        If (_auditedPropertyDescriptors Is Nothing) Then
            _auditedPropertyDescriptors = New HashSet(Of BusinessEntityPropertyDescriptor)({ContractNoDescriptor, StartDateDescriptor, WorkflowStatusDescriptor, RegionDescriptor, DatabuildCodeDescriptor, ContractValueExGSTDescriptor, ContractValueIncGSTDescriptor, ClientDescriptor, ContractStartOffsetDescriptor, ContractStartUsesTriggerActivitiesDescriptor, ContractStartDateFixedDescriptor, ContractStartIsOffsetDescriptor, ContractEndDateFixedDescriptor, ContractDurationFixedDescriptor, ContractComparisonActivityDescriptor})
        End If

        Return _auditedPropertyDescriptors.Contains(propertyDescriptor)
    End Function

    ''' <summary>
    ''' Runs the base handling first and then cascades. A change to the contract start, duration or
    ''' end re-raises both preferred-relative-to-contract properties, and on a master job it
    ''' forwards the same descriptor to each sub-job that uses the master's contract. Those sub-jobs
    ''' then run this same override and cascade in turn.
    ''' </summary>
    Protected Overrides Sub OnPropertyChanged(propertyDescriptor As BusinessEntityPropertyDescriptor, Optional behaviour As BusinessEntityBase.PropertyChangeBehaviourEnum = BusinessEntityBase.PropertyChangeBehaviourEnum.None)
        MyBase.OnPropertyChanged(propertyDescriptor, behaviour)

        If (propertyDescriptor Is ContractStartDateDescriptor) Or (propertyDescriptor Is ContractDurationDescriptor) Or (propertyDescriptor Is ContractEndDateDescriptor) Then
            OnPropertyChanged(PreferredRelativeToContractInWorkDaysDescriptor)
            OnPropertyChanged(PreferredRelativeToContractInCalendarDaysDescriptor)
            If Me.IsMasterJob() Then
                For Each sj In SubJobs.Where(Function(j) j.ContractCalculation = Workflow.ContractCalculationEnum.UseContractOfMasterJob)
                    sj.OnPropertyChanged(propertyDescriptor)
                Next
            End If
        End If

        ' Audited changes stamp the current user as last updater, except while loading or when the
        ' caller passes NoAuditLog.
        If IsPropertyDescriptorTrackedForAuditing(propertyDescriptor) And Not behaviour = PropertyChangeBehaviourEnum.NoAuditLog And Not IsLoading Then
            UpdateLastUpdatedOnProperties(User.CurrentlyLoggedInUser)
        End If

        ' The progress state is re-raised only for the contract end, after the other cascades have
        ' run.
        If (propertyDescriptor Is ContractEndDateDescriptor) Then
            OnPropertyChanged(ContractProgressStateDescriptor)
        End If

    End Sub
    Protected Overrides Function IsAddressEditableOffline() As Boolean
        Return False
    End Function


    Protected Overloads Overrides Function GetNewNonWorkDayCalendar() As NonWorkDayWorkflowCalendar
        Return New NonWorkDayJobCalendar
    End Function

    Public Overrides Function GetWorkflowType() As Workflow.WorkflowTypeEnum
        Return Workflow.WorkflowTypeEnum.Job
    End Function

    Public Shared Function GenerateSubJobContractNumber(subJobNumber As Integer, masterJob As Job) As String
        ' Returns Nothing without a master job. With master "C100", separator "-", padding 2 and
        ' sub-job 3, the result is "C100-03".
        Return If(masterJob Is Nothing, Nothing, masterJob.ContractNo & Options.SubJobContractNoSeperator & subJobNumber.ToString.PadLeft(Options.SubJobContractNoPadding, "0"c))
    End Function

    ''' <summary>
    ''' Clears all hold details and blanks the status so that recalculation starts fresh. If
    ''' recalculation is not requested, or it leaves no status, the previous status is restored, so
    ''' the status is not left empty by this method.
    ''' </summary>
    Public Sub RemoveFromOnHold(ReclaculateStatusOfWorkflow As Boolean)
        HoldEndDate = Nothing
        HoldStartDate = Nothing
        HoldNote = Nothing
        Dim actStatus = Me.m_WorkflowStatus
        Me.m_WorkflowStatus = Nothing
        If ReclaculateStatusOfWorkflow Then
            ReCalculateStatusOfWorkflow()
        End If
        If Me.m_WorkflowStatus Is Nothing Then
            Me.m_WorkflowStatus = actStatus
        End If
    End Sub
#End Region

    ''' <summary>
    ''' Does nothing unless a master job exists and no activity has cross-job links; in either case
    ''' it returns without any signal. Otherwise it clears the sub-job number and sequence, resets
    ''' the calendar, removes itself from the master's list, and finally clears the master
    ''' reference.
    ''' </summary>
    <MethodPermissionToken(PermissionCodeEnum.ModifySubJob)>
    Public Sub UnlinkFromMasterJob()
        If (MasterJob IsNot Nothing) Then
            If (Not Activities.Any(Function(x) x.HasCrossJobLinks())) Then
                'Remove Subjob information from job
                If (m_SubJobNumber.HasValue) Then
                    m_SubJobNumber = Nothing
                    ' The notification is raised only when a sub-job number was actually present.
                    OnPropertyChanged(SubJobNumberDescriptor)
                End If

                SubJobSequence = Nothing

                ' The region's calendar is preferred. Failing that, the first global calendar
                ' marked as the template default is used, which may be Nothing when none is
                ' marked.
                Dim newDefaultCalendar As NonWorkDayCalendar = Me.Region.GetCalculatableCalendar
                If (newDefaultCalendar Is Nothing) Then
                    newDefaultCalendar = NonWorkDayCalendar.GlobalCalendars.FirstOrDefault(Function(x) x.DefaultWorkflowTemplateCalendar)
                End If
                Me.GlobalCalendar = newDefaultCalendar

                MasterJob.UnlinkSubJob(Me)
                ' MasterJob is read again after the master has dropped this job, and it is cleared
                ' and notified only if still set.
                If (MasterJob IsNot Nothing) Then
                    m_MasterJob = Nothing
                    OnPropertyChanged(MasterJobDescriptor)
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Removes the sub-job, and once the last one is gone, also clears the relationship.
    ''' </summary>
    Private Sub UnlinkSubJob(subJob As Job)
        If (subJob IsNot Nothing) Then
            InnerSubJobs.Remove(subJob)
            If (Not InnerSubJobs.Any()) Then
                SubJobRelationship = Nothing
            End If
        End If
    End Sub

    Public Overrides Function AppendWorkflowTemplate(workflowToAppend As WorkflowTemplate, Optional insertBeforeActivity As JobActivity = Nothing, Optional stitchWorkflowOption As Workflow.CopyActivityStitchingEnum = Workflow.CopyActivityStitchingEnum.None, Optional ByRef wereContractDetailsUnableToBeAssigned As Boolean = False, Optional ByRef stichWorkflowOptionFailed As Boolean = False) As Dictionary(Of Guid, JobActivity)
        Dim guidActivityPair = MyBase.AppendWorkflowTemplate(workflowToAppend, insertBeforeActivity, stitchWorkflowOption, wereContractDetailsUnableToBeAssigned, stichWorkflowOptionFailed)
        ' Adds only template locations whose data key is not already on the job, so the same
        ' location is never listed twice; the activity map from the base call is returned
        ' unchanged.
        Locations.AddRange(workflowToAppend.Locations.Except(Locations, CType(IDataKeySupport.GetComparerByDataKey(), IEqualityComparer(Of Location))))
        Return guidActivityPair
    End Function

    ''' <summary>
    ''' Raises the contract number together with the label, document and message descriptions shown
    ''' alongside it.
    ''' </summary>
    Public Sub RaiseOnPropertyPropertyChangedForContractNo()
        OnPropertyChanged(ContractNoDescriptor)
        OnPropertyChanged(LabelDescriptor)
        OnPropertyChanged(DocumentContainerDescriptionDescriptor)
        OnPropertyChanged(DocumentContainerIDDescriptor)
        OnPropertyChanged(MessageContainerShortDescriptionDescriptor)
    End Sub


    ''' <summary>
    ''' Removing a defect activity only triggers a status recalculation. Any other removal gets the
    ''' base handling and is also taken out of every variation's affected activities.
    ''' </summary>
    Public Overrides Sub ProcessActivityRemoved(activity As Activity)
        If (TypeOf activity Is DefectActivity) Then
            ReCalculateStatusOfWorkflow()
        Else
            MyBase.ProcessActivityRemoved(activity)
            For Each variation In Variations
                variation.AffectedActivities.Remove(activity)
            Next
        End If
    End Sub

    Public Overrides Sub ProcessActivityInserted(activity As Activity)
        If (TypeOf activity Is DefectActivity) Then
            ReCalculateStatusOfWorkflow()
        Else
            MyBase.ProcessActivityInserted(activity)
        End If
    End Sub

    ''' <summary>
    ''' A completion-date change recalculates the status instead of running the base handling; every
    ''' other property goes to the base.
    ''' </summary>
    Public Overrides Sub ProcessActivityPropertyChanged(activity As Activity, propertyName As String)
        If (String.Equals(propertyName, Activity.CompletionDateDescriptor.Name)) Then
            ReCalculateStatusOfWorkflow()
        Else
            MyBase.ProcessActivityPropertyChanged(activity, propertyName)
        End If
    End Sub

    ''' <summary>
    ''' Recalculation needs the base to allow it and at least one regular or defect activity to
    ''' exist.
    ''' </summary>
    Protected Overrides Function CanRecalculateWorkflowStatus() As Boolean
        If MyBase.CanRecalculateWorkflowStatus() = False Then
            Return False
        End If

        If Not Activities.Any And Not DefectActivities.Any Then
            Return False
        End If

        Return True
    End Function

    ''' <summary>
    ''' A status from the base always wins. After that, any incomplete regular activity gives the
    ''' default job status before defects are considered; incomplete defects give the defect status;
    ''' otherwise the job is complete.
    ''' </summary>
    Protected Overrides Function GetAutomaticWorkflowStatus() As WorkflowStatus
        Dim res = MyBase.GetAutomaticWorkflowStatus()

        If res IsNot Nothing Then
            Return res
        End If

        If Activities.Any(Function(a) Not a.IsComplete) Then
            Return JobWorkflowStatus.GetDefaultJobWorkflowStatus(Nothing, Nothing)
        End If

        If DefectActivities.Any(Function(da) Not da.IsComplete) Then
            Return JobWorkflowStatus.GetDefectStatus()
        End If

        Return JobWorkflowStatus.GetCompleteWorkflowStatus()
    End Function

    ''' <summary>
    ''' Sums Duration, which holds work days, or PreferredDurationCalendarDays when asWorkDays is
    ''' False. Passing no type totals every stoppage.
    ''' </summary>
    Public Function TotalStoppageDayCount(Optional stoppageTypeToCount As JobActivity.StoppageTypeEnum? = Nothing, Optional asWorkDays As Boolean = True) As Integer
        Dim durationDelegate As UnaryProjection(Of Activity, Integer)

        If (Not asWorkDays) Then
            durationDelegate = Function(a As Activity) a.PreferredDurationCalendarDays
        Else
            durationDelegate = Function(a As Activity) a.Duration
        End If

        Return GetStoppages(stoppageTypeToCount).Sum(durationDelegate)
    End Function

    Public Function TotalStoppageCount(Optional stoppageTypeToCount As JobActivity.StoppageTypeEnum? = Nothing) As Integer
        Return GetStoppages(stoppageTypeToCount).Count
    End Function

    ''' <summary>
    ''' A specific type filters on an exact match, while no type takes every activity for which
    ''' IsStoppage is true. NotStoppage throws ArgumentException and any unlisted value throws
    ''' NotImplementedException. The query is deferred, so each Sum or Count re-reads the current
    ''' activities.
    ''' </summary>
    Private Function GetStoppages(Optional stoppageTypeToGet As JobActivity.StoppageTypeEnum? = Nothing) As IEnumerable(Of Activity)
        Dim stoppages As IEnumerable(Of Activity)
        If (stoppageTypeToGet IsNot Nothing) Then
            Select Case stoppageTypeToGet.Value
                Case JobActivity.StoppageTypeEnum.ClaimableStoppageIncEot
                    stoppages = (From a In Activities Where a.Stoppage = JobActivity.StoppageTypeEnum.ClaimableStoppageIncEot)
                Case JobActivity.StoppageTypeEnum.ClaimableStoppageNotIncEot
                    stoppages = (From a In Activities Where a.Stoppage = JobActivity.StoppageTypeEnum.ClaimableStoppageNotIncEot)
                Case JobActivity.StoppageTypeEnum.NonReportableStoppage
                    stoppages = (From a In Activities Where a.Stoppage = JobActivity.StoppageTypeEnum.NonReportableStoppage)
                Case JobActivity.StoppageTypeEnum.NotStoppage
                    Throw New ArgumentException("stoppageTypeToCount")
                Case Else
                    Throw New NotImplementedException("Stoppage Type " & Chr(34) & stoppageTypeToGet.Value.ToString() & Chr(34) & " not implemented.")
            End Select
        Else
            stoppages = (From a In Activities Where a.IsStoppage)
        End If
        Return stoppages
    End Function

End Class
