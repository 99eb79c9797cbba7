' Part of the abstract Activity entity that supplies configurable options, decides which
' properties are shown, checks permission requests, builds cached sort helpers and turns changes
' in related objects into property notifications on this activity. The options object reads each
' flag or colour through GetCode whenever a property is read, and one shared instance is handed
' out by Options(). A permission check first goes through IsPermissionRelevant, which filters by
' activity subtype and assigned user. IsBusinessRuleCompliant then tests each requested flag in
' turn and sends Set requests on to IsBusinessRuleCompliant_Set.
Imports System.ComponentModel
Imports FenvoRix.Foundation
Imports System.Drawing

Partial Public MustInherit Class Activity
    Inherits OnSiteBusinessEntityBaseWithSavePattern
    Implements IMessageContainer, IPrimaryKey(Of Guid), IDocumentContainer, ISequencedItem

#Region "Options"

    ''' <summary>
    ''' Entry point for all option lookups, including the ones made inside the permission rules
    ''' below.
    ''' </summary>
    Public Shared Function Options() As ActivityOptions
        ' A Static local in a Shared function is initialised on the first call only, so every
        ' caller gets the same ActivityOptions instance. The instance stores no values of its own,
        ' so each property read goes back to GetCode.
        Static OptionsCache As New ActivityOptions
        Return OptionsCache
    End Function

    ''' <summary>
    ''' Each public flag reads the nullable Boolean1 of one configured code through
    ''' GetValueOrDefault, so a code with no value set reads as False.
    ''' </summary>
    Public Class ActivityOptions
        Inherits OnSiteBusinessEntityBaseOptions

        ''' <summary>
        ''' Protected Friend keeps callers outside the assembly or hierarchy from creating their own
        ''' copies, which makes Options() the public way in.
        ''' </summary>
        Protected Friend Sub New()
        End Sub

        ''' <summary>
        ''' Flag for completing booking activities automatically, read from the Options domain.
        ''' </summary>
        Public ReadOnly Property AutoCompleteBookingActivity As Boolean
            Get
                Return AutoCompleteBookingActivityCode.Boolean1.GetValueOrDefault
            End Get
        End Property
        Private ReadOnly Property AutoCompleteBookingActivityCode As Code
            Get
                Return GetCode(DomainEnum.Options, OptionsDomainCodesEnum.AutoCompleteBookingActivities)
            End Get
        End Property

        ''' <summary>
        ''' Flag for showing milestone rows in bold, read from the grid row format domain rather
        ''' than the Options domain.
        ''' </summary>
        Public ReadOnly Property BoldMilestones As Boolean
            Get
                Return BoldMilestonesCode.Boolean1.GetValueOrDefault
            End Get
        End Property
        Private ReadOnly Property BoldMilestonesCode As Code
            Get
                Return GetCode(DomainEnum.JobActivityDataGridViewRowFormat, JobActivityDataGridViewRowFormatDomainCodesEnum.BoldMilestones)
            End Get
        End Property

        ''' <summary>
        ''' The colour for the foreground of completed rows in datagridviews
        ''' </summary>
        Public ReadOnly Property CompletedRowColour As Color
            Get
                ' The Completed code carries both grid colours: Colour1 for normal rows and
                ' Colour2 for alternate rows. The two late-row properties read the Late code the
                ' same way.
                Return CompletedRowColourCode.Colour1
            End Get
        End Property
        ''' <summary>
        ''' The colour for the foreground of completed alternate rows in datagridviews 
        ''' </summary>
        Public ReadOnly Property CompletedAlternateRowColour As Color
            Get
                Return CompletedRowColourCode.Colour2
            End Get
        End Property
        ''' <summary>
        ''' The colour for the foreground of late rows in datagridviews 
        ''' </summary>
        Public ReadOnly Property LateRowColour As Color
            Get
                Return LateRowColourCode.Colour1
            End Get
        End Property
        ''' <summary>
        ''' The colour for the foreground of late alternate rows in datagridviews 
        ''' </summary>
        Public ReadOnly Property LateAlternateRowColour As Color
            Get
                Return LateRowColourCode.Colour2
            End Get
        End Property

        Private ReadOnly Property CompletedRowColourCode As Code
            Get
                Return GetCode(DomainEnum.JobActivityDataGridViewRowFormat, JobActivityDataGridViewRowFormatDomainCodesEnum.Completed)
            End Get
        End Property
        Private ReadOnly Property LateRowColourCode As Code
            Get
                Return GetCode(DomainEnum.JobActivityDataGridViewRowFormat, JobActivityDataGridViewRowFormatDomainCodesEnum.Late)
            End Get
        End Property

        ''' <summary>
        ''' Initial state of the option to change the service provider on all activities of the same
        ''' type.
        ''' </summary>
        Public ReadOnly Property ChangeServiceProviderAllActivitiesOfTypeDefaultState As Boolean
            Get
                Return GetCode(DomainEnum.Options, OptionsDomainCodesEnum.DefaultChangeServiceProviderWhenChangingActivities).Boolean1.GetValueOrDefault
            End Get
        End Property

        ''' <summary>
        ''' Returns only a format string; the number of days is formatted elsewhere.
        ''' </summary>
        Public ReadOnly Property DaysUntilPreferredCompletionFormat As String
            Get
                ' The three sections apply to positive, negative and zero values, and the minus
                ' sign is dropped in the negative section. So 3 formats as "3 Days Time", -2 as "2
                ' Days Ago" and 0 as "Today".
                Return "0 Days Time;0 Days Ago;Today" ' The difference in "day time" from preferred Forecasted date.
            End Get
        End Property
        Public ReadOnly Property WorkDaysAheadOfBaselineFormat As String
            Get
                ' Same three-section layout: 2 gives "2 Ahead", -1 gives "1 Behind" and 0 gives
                ' "On Time".
                Return "0 Ahead;0 Behind;On Time" ' The difference in "work days" from baseline or booking activity.
            End Get
        End Property

        ''' <summary>
        ''' Read again in IsBusinessRuleCompliant, where it alone decides whether CompleteRange may
        ''' run.
        ''' </summary>
        Public ReadOnly Property AllowUseOfBulkCompleteSelectedActivitiesFunctionality As Boolean
            Get
                Return GetCode(DomainEnum.Options, OptionsDomainCodesEnum.AllowUseOfBulkCompleteSelectedActivitiesFunctionality).Boolean1.GetValueOrDefault
            End Get
        End Property
        ''' <summary>
        ''' When False, IsBusinessRuleCompliant_Set stops an activity from being both not applicable
        ''' and a client portal milestone.
        ''' </summary>
        Public ReadOnly Property AllowNAClientPortalMilestones As Boolean
            Get
                Return GetCode(DomainEnum.Options, OptionsDomainCodesEnum.AllowNAClientPortalMilestones).Boolean1.GetValueOrDefault
            End Get
        End Property
        Public ReadOnly Property ShouldColourClientPortalMilestones As Boolean
            Get
                Return ShouldColourClientPortalMilestonesCode.Boolean1.GetValueOrDefault
            End Get
        End Property
        Private ReadOnly Property ShouldColourClientPortalMilestonesCode As Code
            Get
                Return GetCode(DomainEnum.JobActivityDataGridViewRowFormat, JobActivityDataGridViewRowFormatDomainCodesEnum.ShouldColourClientPortalMilestones)
            End Get
        End Property
        Public ReadOnly Property ShouldUpdateAppointmentItemReferences As Boolean
            Get
                Return UpdateAppointmentItemReferencesCode.Boolean1.GetValueOrDefault
            End Get
        End Property
        Private ReadOnly Property UpdateAppointmentItemReferencesCode As Code
            Get
                Return GetCode(DomainEnum.Options, OptionsDomainCodesEnum.UpdateAppointmentItemReferences)
            End Get
        End Property
        Public ReadOnly Property LockConvertedContactWorkflow As Boolean
            Get
                Return GetCode(DomainEnum.Options, OptionsDomainCodesEnum.LockConvertedContactWorkflow).Boolean1.GetValueOrDefault
            End Get
        End Property

    End Class

#End Region

#Region "Property Descriptors"
    ''' <summary>
    ''' Returns whether or not a property is used in this class by intent
    ''' </summary>
    ''' <param name="propertyDescriptor">The property to query</param>
    ''' <param name="intent">The intent to use in the query</param>
    Protected Overloads Shared Function IsPropertyUsedInClass(ByVal propertyDescriptor As BusinessEntityPropertyDescriptor, ByVal intent As IsPropertyUsedIntentEnum) As Boolean

        ' The checks compare descriptors by reference with Is, so only these exact shared
        ' descriptor objects match. Each descriptor in this first group is reported as unused for
        ' every intent.
        If propertyDescriptor Is BookedStartDateDescriptor Then
            Return False
        End If

        If propertyDescriptor Is StartDateDescriptor Then
            Return False
        End If

        If propertyDescriptor Is CompletionDateDescriptor Then
            Return False
        End If

        If propertyDescriptor Is BaselineDurationDescriptor Then
            Return False 'Should not be used 
        End If
        If propertyDescriptor Is BaselineOffsetDescriptor Then
            Return False 'Should not be used 
        End If

        If propertyDescriptor Is MessagesDescriptor Then
            Return False 'Should not be used
        End If

        If propertyDescriptor Is BookedCompletionDateDescriptor Then
            Return False
        End If

        If propertyDescriptor Is LinkedAppointmentItemReferenceDescriptor Then
            Return False
        End If


        ' The second group is hidden only for the UI intent; other intents let these descriptors
        ' fall through to the base class.
        If intent = IsPropertyUsedIntentEnum.UI Then
            'virtual and extended 
            If propertyDescriptor Is ForecastedStartDateDescriptor Then
                Return False 'Should not be used since this property is hidden from end users.
            End If
            If propertyDescriptor Is ForecastedCompletionDateDescriptor Then
                Return False 'Should not be used since this property is hidden from end users.
            End If
            If propertyDescriptor Is LateCompletionDescriptor Then
                Return False 'Should only be used for viewing purposes 
            End If
            If propertyDescriptor Is NotApplicableDescriptor Then
                Return False 'Should only be used for extension classes and not visible
            End If
            If propertyDescriptor Is ReforecastBaselinesDescriptor Then
                Return False 'Should only be used for viewing purposes
            End If
            If propertyDescriptor Is MasterSubBulkChangeableDescriptor Then
                Return False 'Should not be used
            End If
            If propertyDescriptor Is IsContractTriggerDescriptor Then
                Return False
            End If
            If propertyDescriptor Is IsContractComparisonDescriptor Then
                Return False
            End If
            If propertyDescriptor Is ClientPortalProgressActivityDescriptor Then
                Return False
            End If
            If propertyDescriptor Is ClientPortalContractWeightDescriptor Then
                Return False
            End If
        End If


        ' Anything not excluded above is decided by the base class, so this override can only
        ' narrow the set of used properties, never widen it.
        Return OnSiteBusinessEntityBaseWithSavePattern.IsPropertyUsedInClass(propertyDescriptor, intent)

    End Function

#End Region

#Region "Permissions"


#Region "Document"

    ''' <summary>
    ''' Document permission rules for activities, layered on the base document assister.
    ''' </summary>
    Private Class ActivityDocumentPermissionAssister
        Inherits IDocumentContainer.DocumentPermissionAssister

        Public Overrides Function IsBusinessRuleCompliant(permissionAssister As PermissionAssister) As Boolean

            ' The base rules must pass first; after that only a removal is allowed.
            If MyBase.IsBusinessRuleCompliant(permissionAssister) = False Then Return False

            ' This compares with =, not HasFlag, so a request that combines Remove with any other
            ' flag also ends in False.
            If permissionAssister.PermissionRequest = PermissionRequestEnum.Remove Then

                Return True

            End If

            Return False

        End Function

    End Class
#End Region


#Region "Permissions Specific"

    ''' <summary>
    ''' Returns False when a permission has no bearing on this activity, so the permission is not
    ''' applied to it at all. The base check runs first and can rule it out before any of the
    ''' subtype tests.
    ''' </summary>
    Protected Overrides Function IsPermissionRelevant(ByVal permissionAssister As PermissionAssister) As Boolean


        If Not MyBase.IsPermissionRelevant(permissionAssister) Then Return False

        ' Comparing GetType by value matches only the exact JobActivity or
        ' WorkflowTemplateActivity types and not their subclasses. The TypeOf tests below do
        ' accept subclasses.
        If permissionAssister.DoesPermissionInheritFrom(PermissionCodeEnum.JobService) Then
            ' Job Service Rules.  These apply only to JobActivities.

            If Me.GetType IsNot GetType(JobActivity) And Me.GetType IsNot GetType(WorkflowTemplateActivity) Then
                Return False
            End If
        End If

        ' Contact activity permissions are relevant only to ContactActivity and its subclasses.
        If permissionAssister.DoesPermissionInheritFrom(PermissionCodeEnum.ContactActivty) Then
            If TypeOf Me IsNot ContactActivity Then
                Return False
            End If
        End If

        ' Job permissions are relevant only to JobActivity and its subclasses.
        If permissionAssister.DoesPermissionInheritFrom(PermissionCodeEnum.Job) Then
            ' Job permissions.   These apply only to JobActivities.
            If TypeOf Me IsNot JobActivity Then
                Return False
            End If
        End If
        ' The user is compared by reference with the logged-in user object. For an activity
        ' assigned to that user, the two access permissions are treated as not relevant.
        If Me.User Is User.CurrentlyLoggedInUser Then 'Indicates that the activity is assigned to the current user.
            If permissionAssister.PermissionIs(PermissionCodeEnum.AccessActivitiesAssignedToUser) = True Then
                Return False
            ElseIf permissionAssister.PermissionIs(PermissionCodeEnum.AccessJobActivitiesWorkflow) = True Then
                Return False
            End If
        End If

        Return True

    End Function

    ''' <summary>
    ''' PermissionRequest is a flag set and each flag is tested in its own block. A request that
    ''' combines flags, such as Read and Set, must pass every block that applies, and True comes
    ''' back only when none of them refuses.
    ''' </summary>
    Protected Overrides Function IsBusinessRuleCompliant(ByVal permissionAssister As PermissionAssister) As Boolean

        If MyBase.IsBusinessRuleCompliant(permissionAssister) = False Then Return False

        ' Read and Write are refused outright while offline. Set and Add instead check the
        ' property's EditableOffline setting.
        If permissionAssister.PermissionRequest.HasFlag(PermissionRequestEnum.Read) Then
            If Connectivity.IsOffline Then
                Return False
            End If
        End If
        If permissionAssister.PermissionRequest.HasFlag(PermissionRequestEnum.Write) Then
            If Connectivity.IsOffline Then
                Return False
            End If
        End If

        If permissionAssister.PermissionRequest.HasFlag(PermissionRequestEnum.[Set]) Then

            ' Set requests are expected to arrive as a PropertyPermissionAssister, which carries
            ' the proposed value used by the property rules.
            Dim propertyPermissionAssistor As PropertyPermissionAssister = permissionAssister
            ' The descriptor is looked up by name among those of the runtime type. An unknown name
            ' yields Nothing, and the request is then refused.
            Dim propertyDescriptor As BusinessEntityPropertyDescriptor = BusinessEntityPropertyDescriptor.GetPropertyDescriptors(Me.GetType).GetValueOrDefault(permissionAssister.Name)


            If propertyDescriptor Is Nothing Then Return False

            If Not Me.IsBusinessRuleCompliant_Set(propertyPermissionAssistor, propertyDescriptor) Then
                Return False
            End If

        End If

        ' Add requests cover adding items to collection properties such as Predecessors and
        ' Successors.
        If permissionAssister.PermissionRequest.HasFlag(PermissionRequestEnum.[Add]) Then

            Dim propertyPermissionAssistor As PropertyPermissionAssister = permissionAssister
            Dim propertyDescriptor As BusinessEntityPropertyDescriptor = BusinessEntityPropertyDescriptor.GetPropertyDescriptors(Me.GetType).GetValueOrDefault(permissionAssister.Name)


            ' While offline, an Add is allowed only for a known descriptor marked EditableOffline;
            ' an unknown name is refused.
            If Connectivity.IsOffline And (propertyDescriptor Is Nothing OrElse Not propertyDescriptor.EditableOffline) Then
                Return False
            End If

            ' After completion no Add passes, so the Successors and Predecessors checks further
            ' down are never reached for a complete activity.
            If IsComplete Then
                'Not permitted after completion.
                Return False
            End If

            ' Once started, predecessors can no longer be added, although other collections still
            ' can.
            If HasStarted Then
                ' No changes after started:
                If permissionAssister.Name = PredecessorsDescriptor.Name Then
                    Return False
                End If
            End If

            If IsComplete Then

                ' Requirement 2011.19: Successors should not be changeable.
                If permissionAssister.Name = SuccessorsDescriptor.Name Then
                    Return False
                End If

                'No changes to be added or removed after started:
                If permissionAssister.Name = PredecessorsDescriptor.Name Then
                    Return False
                End If

            End If

        End If

        ' Clear rules depend on the activity subtype. Defect and job variation activities cannot
        ' clear MasterSubBulkChangeable, and any activity that is not a JobActivity cannot clear
        ' the baseline fields.
        If permissionAssister.PermissionRequest.HasFlag(PermissionRequestEnum.Clear) Then

            If permissionAssister.Name = MasterSubBulkChangeableDescriptor.Name And (TypeOf Me Is DefectActivity Or TypeOf Me Is JobVariationActivity) Then
                Return False
            End If
            If permissionAssister.Name = BaselineDurationDescriptor.Name And (Not TypeOf Me Is JobActivity) Then 'Only JobActivity has baseline related fields
                Return False
            End If
            If permissionAssister.Name = BaselineOffsetDescriptor.Name And (Not TypeOf Me Is JobActivity) Then 'Only JobActivity has baseline related fields
                Return False
            End If
        End If

        ' Execute requests are actions named by a descriptor, such as carbon copy or completing a
        ' range of activities.
        If permissionAssister.PermissionRequest.HasFlag(PermissionRequestEnum.Execute) Then

            '01. Carbon Copy
            If permissionAssister.Name = CarbonCopyDescriptor.Name Then
                ' Both conditions must hold: the activity must allow carbon copying, and so must
                ' its service.
                If Not IsCarbonCopyable() Then Return False ' this property means, activity could be carbonCopied or not
                If Not Me.Service.CarbonCopyable Then Return False ' this property means,service could be selcted for the activity
            End If

            If permissionAssister.Name = CompleteRangeDescriptor.Name Then
                ' Returns at once, so a CompleteRange request depends only on this option and
                ' skips the final True.
                Return Activity.Options.AllowUseOfBulkCompleteSelectedActivitiesFunctionality
            End If

        End If

        Return True

    End Function

    ''' <summary>
    ''' Rules for setting one property value, applied in order; the first rule that fails refuses
    ''' the request. The offline check runs first, so no other rule matters while offline for a
    ''' property that is not EditableOffline.
    ''' </summary>
    Private Function IsBusinessRuleCompliant_Set(propertyPermissionAssistor As PropertyPermissionAssister, propertyDescriptor As BusinessEntityPropertyDescriptor) As Boolean
        ' Sequence changable  in the predecessors/successors grid

        If Connectivity.IsOffline And Not propertyDescriptor.EditableOffline Then
            Return False
        End If

        ' A completed activity may change only three things: its client portal milestone, its
        ' sequence, or clearing its completion date. For example, setting CompletionDate to a new
        ' date gives removeCompletionDate False and is refused, while setting it to Nothing
        ' passes. Those three may still be refused by the rules further down.
        If Me.IsComplete Then


            Dim instance = (propertyDescriptor Is ClientPortalProgressActivityDescriptor)
            Dim sequence = (propertyDescriptor Is SequenceDescriptor)
            Dim removeCompletionDate = (propertyDescriptor Is CompletionDateDescriptor) And propertyPermissionAssistor.IsValueSet And propertyPermissionAssistor.Value Is Nothing

            If Not instance And Not sequence And Not removeCompletionDate Then
                Return False
            End If

        End If


        ' Once started, the offset, the previous work chain link and the forecasted start date are
        ' fixed.
        If Me.HasStarted Then

            If propertyDescriptor Is OffsetDescriptor Then
                Return False
            End If

            If propertyDescriptor Is WorkChainPreviousActivityDescriptor Then
                Return False
            End If
            ' Start date should not be changed once the activity is started; it may still be defined on creation.
            If propertyDescriptor Is ForecastedStartDateDescriptor Then
                Return False
            End If
        End If

        ' Step 1 : Always lock this field after new activity object initiated.
        If Not Me.PersistenceState = IPersistenceState.PersistenceStateEnum.WaitingToBeFirstSaved Then
            ' After the first save, the service and its derived workflow status and type
            ' description can no longer be changed.
            If propertyDescriptor Is ServiceWorkflowStatusNameDescriptor Then
                Return False
            End If
            If propertyDescriptor Is ServiceTypeDescriptionDescriptor Then
                Return False
            End If
            If propertyDescriptor Is ServiceDescriptor Then
                Return False
            End If
        End If
        ' Clearing a work chain link that is already empty is refused, so setting Nothing when the
        ' previous activity is Nothing fails. Clearing an existing link is still allowed.
        If propertyDescriptor Is WorkChainPreviousActivityDescriptor AndAlso (propertyPermissionAssistor.IsValueSet And propertyPermissionAssistor.Value Is Nothing And Me.WorkChainPreviousActivity Is Nothing) Then
            Return False
        End If
        If propertyDescriptor Is WorkChainNextActivityDescriptor AndAlso (propertyPermissionAssistor.IsValueSet And propertyPermissionAssistor.Value Is Nothing And Me.WorkChainNextActivity Is Nothing) Then
            Return False
        End If
        ' This rule and the NotApplicable rule below stop an activity from being both not
        ' applicable and a client portal milestone. Setting a milestone on a not applicable
        ' activity is refused, and so is marking a milestone as not applicable. Either is allowed
        ' only when AllowNAClientPortalMilestones is on.
        If propertyDescriptor Is ClientPortalProgressActivityDescriptor AndAlso (Me.NotApplicable And propertyPermissionAssistor.IsValueSet And propertyPermissionAssistor.Value IsNot Nothing And Not Options.AllowNAClientPortalMilestones) Then
            Return False
        End If

        If propertyDescriptor Is NotApplicableDescriptor Then
            If ClientPortalProgressActivity.HasValue And propertyPermissionAssistor.IsValueSet And CBool(propertyPermissionAssistor.Value) And Not Options.AllowNAClientPortalMilestones Then
                Return False
            End If
        End If

        ' The free-text description override can be set only when a service exists and that
        ' service allows the override.
        If propertyDescriptor Is ServiceDescriptionFreeTextOverrideDescriptor And (Me.Service Is Nothing OrElse Not Me.Service.FreeTextOverride) Then Return False

        If propertyDescriptor Is SequenceDescriptor Then
            If Connectivity.IsOffline Then
                Return False
            End If

            ' Resequencing needs a non-empty primary collection, because the Min and Max below
            ' would otherwise have nothing to compare with.
            If Me.PrimaryActivityCollection Is Nothing OrElse Not Me.PrimaryActivityCollection.Any Then
                Return False
            End If

            ' CInt turns a Nothing value into 0.
            Dim newSequence As Integer = CInt(propertyPermissionAssistor.Value)

            ' The first activity cannot move earlier and the last cannot move later. With
            ' sequences 1 to 5, the activity at 1 asking for 0 is refused, the one at 5 asking for
            ' 6 is refused, and the one at 3 may ask for any value.
            If Me.Sequence = Me.PrimaryActivityCollection.Min(Function(a) a.Sequence) And newSequence < Me.Sequence Then
                Return False
            End If

            If Me.Sequence = Me.PrimaryActivityCollection.Max(Function(a) a.Sequence) And newSequence > Me.Sequence Then
                Return False
            End If
        End If

        ' Each propagation flag is locked while it is the only one that is True, so this check
        ' never leaves both False. For example, with CompletionNA True and BookedStartDate False,
        ' CompletionNA cannot be set.
        If propertyDescriptor Is ShouldWorkChainPropagateCompletionNADescriptor AndAlso (Me.ShouldWorkChainPropagateCompletionNA And Not Me.ShouldWorkChainPropagateBookedStartDate) Then
            Return False
        End If

        If propertyDescriptor Is ShouldWorkChainPropagateBookedStartDateDescriptor AndAlso (Me.ShouldWorkChainPropagateBookedStartDate And Not Me.ShouldWorkChainPropagateCompletionNA) Then
            Return False
        End If


        ' Automatic carbon copy on completion can be set only when a service exists and that
        ' service is carbon copyable.
        If propertyDescriptor Is AutoCarbonCopyUponCompletionDescriptor Then
            If Me.Service Is Nothing OrElse Not Me.Service.CarbonCopyable Then
                Return False
            End If
        End If

        Return True

    End Function

#End Region

#End Region

#Region "Sorting Supporters"

    ''' <summary>
    ''' The sorter is held through a WeakReference, so it can be collected when it is not in use and
    ''' is then rebuilt on the next call. CompareExchange creates the WeakReference only when the
    ''' Static is still Nothing, so calls that race keep one holder.
    ''' </summary>
    Public Shared Function GetSortByCompletionDate() As SortingSupporter(Of Activity)
        Static ExtraWeakCache As WeakReference
        If ExtraWeakCache Is Nothing Then Threading.Interlocked.CompareExchange(ExtraWeakCache, New WeakReference(Nothing), Nothing)
        Dim m_SortByCompletionDate As SortingSupporter(Of Activity) = ExtraWeakCache.Target

        If m_SortByCompletionDate Is Nothing Then
            ' Descending order, so the latest completion date comes first.
            m_SortByCompletionDate = SortingSupporter(Of Activity).Create(
            CompletionDateDescriptor.Name, ListSortDirection.Descending)

            ' The sorter returned by StoreUnlessCached replaces the one just built, and that
            ' returned sorter is the one given back to the caller.
            m_SortByCompletionDate = StoreUnlessCached(ExtraWeakCache, m_SortByCompletionDate)
        End If

        Return m_SortByCompletionDate

    End Function

    ''' <summary>
    ''' Same weak caching as GetSortByCompletionDate, but in ascending sequence order.
    ''' </summary>
    Public Shared Function GetSortBySequence() As SortingSupporter(Of Activity)
        Static SecondaryWeakCache As WeakReference
        If SecondaryWeakCache Is Nothing Then Threading.Interlocked.CompareExchange(SecondaryWeakCache, New WeakReference(Nothing), Nothing)
        Dim m_SortBySequence As SortingSupporter(Of Activity) = SecondaryWeakCache.Target

        If m_SortBySequence Is Nothing Then
            m_SortBySequence = SortingSupporter(Of Activity).Create(
            SequenceDescriptor.Name, ListSortDirection.Ascending)

            m_SortBySequence = StoreUnlessCached(SecondaryWeakCache, m_SortBySequence)
        End If

        Return m_SortBySequence

    End Function

#End Region

#Region "Event Handlers"


    ''' <summary>
    ''' A change to the previous linked activity's Sequence changes how this activity's work chain
    ''' reads. WorkChain raises a Normal change, while the link itself is only announced with
    ''' NotifyOnly, since the link did not change.
    ''' </summary>
    Private Sub m_WorkChainPreviousActivity_PropertyChanged(senter As Object, e As PropertyChangedEventArgs) Handles m_WorkChainPreviousActivity.PropertyChanged

        If String.Equals(e.PropertyName, SequenceDescriptor.Name) Then
            OnPropertyChanged(WorkChainDescriptor, PropertyChangeBehaviourEnum.Normal)
            OnPropertyChanged(WorkChainPreviousActivityDescriptor, PropertyChangeBehaviourEnum.NotifyOnly)
        End If

    End Sub

    ''' <summary>
    ''' Mirrors the previous-activity handler for the next linked activity.
    ''' </summary>
    Private Sub m_WorkChainNextActivity_PropertyChanged(senter As Object, e As PropertyChangedEventArgs) Handles m_WorkChainNextActivity.PropertyChanged

        If String.Equals(e.PropertyName, SequenceDescriptor.Name) Then
            OnPropertyChanged(WorkChainDescriptor, PropertyChangeBehaviourEnum.Normal)
            OnPropertyChanged(WorkChainNextActivityDescriptor, PropertyChangeBehaviourEnum.NotifyOnly)
        End If

    End Sub

    ''' <summary>
    ''' Only adds, deletes and resets change the membership of the successors list. Item edits and
    ''' moves do not raise Successors or SuccessorView changes.
    ''' </summary>
    Private Sub m_Successors_ListChanged(ByVal sender As Object, ByVal e As System.ComponentModel.ListChangedEventArgs)

        'If we are loading then changes to the successors collection are purely database related, therefore no changes are needed to the properties of this activity.
        If Me.IsLoading Then Return

        If e.ListChangedType = ListChangedType.ItemAdded OrElse e.ListChangedType = ListChangedType.ItemDeleted OrElse e.ListChangedType = ListChangedType.Reset Then
            OnPropertyChanged(SuccessorsDescriptor, PropertyChangeBehaviourEnum.Normal)
            OnPropertyChanged(SuccessorViewDescriptor, PropertyChangeBehaviourEnum.Normal)
        End If

    End Sub

    ''' <summary>
    ''' Any change to the messages list refreshes both the collection and its indicator.
    ''' </summary>
    Private Sub m_Messages_ListChanged(ByVal sender As Object, ByVal e As ListChangedEventArgs)

        OnPropertyChanged(MessagesDescriptor, PropertyChangeBehaviourEnum.Normal)
        OnPropertyChanged(MessageIndicatorDescriptor, PropertyChangeBehaviourEnum.Normal)

    End Sub

    ''' <summary>
    ''' Any change to the question answers refreshes both the answers and the answered-questions
    ''' indicator.
    ''' </summary>
    Private Sub m_QuestionAnswers_ListChanged(ByVal sender As Object, ByVal e As System.ComponentModel.ListChangedEventArgs)

        OnPropertyChanged(QuestionAnswersDescriptor, PropertyChangeBehaviourEnum.Normal)
        OnPropertyChanged(AnsweredQuestionsIndicatorDescriptor, PropertyChangeBehaviourEnum.Normal)

    End Sub

    ''' <summary>
    ''' Keeps this activity in step with its linked appointment item reference; each change is run
    ''' through SafeInvoke.
    ''' </summary>
    Private Sub m_LinkedAppointmentItemReference_PropertyChanged(sender As Object, e As PropertyChangedEventArgs)

        If String.Equals(e.PropertyName, AppointmentItemReference.AppointmentItemBookedStatusDescriptor.Name) Then
            ' A change in booked status changes only how BookedStartDate is shown, so a
            ' notification is raised but no value is set.
            SafeInvoke(Sub() OnPropertyChanged(BookedStartDateDescriptor, PropertyChangeBehaviourEnum.NotifyOnly), False)

        ElseIf String.Equals(e.PropertyName, AppointmentItemReference.StartDateDescriptor.Name) Then
            ' A new start date on the appointment is copied into BookedStartDate, except once this
            ' activity is complete.
            If Not Me.IsComplete Then 'Do not change using Appointment item reference once activity is complete
                SafeInvoke(Sub() BookedStartDate = LinkedAppointmentItemReference.StartDate, False)
            End If
        End If

    End Sub
#End Region

End Class
