' Maintains the links between activities and the copying of activities. A start link object is
' stored at both ends, in the dependent activity's Predecessors and in the other activity's
' Successors. The add and remove methods therefore update both sides, and each remove calls into
' the opposite side, where a Contains check ends the back-and-forth. Workchain previous/next
' pointers form a separate chain, which is walked to build tooltips, find eligible link targets
' and pick activities to mark not applicable. Most changes run inside a reforecast suppressor from
' the primary activity collection, and the shared range methods and CarbonCopy batch their work
' under such suppressors.
Imports System.Text
Imports FenvoRix.Foundation

Partial Public MustInherit Class Activity
  Inherits OnSiteBusinessEntityBaseWithSavePattern
  Implements FenvoRix.Foundation.IPrimaryKey(Of Guid)
  Implements IDocumentContainer
  Implements IMessageContainer
  Implements FenvoRix.Foundation.ISequencedItem


#Region " Methods "

  ''' <summary>
  ''' Returns True when no direct predecessor is both applicable and incomplete, and every
  ''' not-applicable predecessor passes the same test recursively, so an NA predecessor is looked
  ''' through to its own predecessors. For example, with A &lt;- B(NA) &lt;- C(incomplete), A finds
  ''' B is NA, recurses into B, B finds C applicable and incomplete and returns False, so A returns
  ''' False.
  ''' </summary>
  Public Shared Function AreAllPredecessorsComplete(ByVal activityToCheck As Activity, Optional ByVal checkedActivities As Dictionary(Of Activity, Boolean) = Nothing) As Boolean
    Dim result As Boolean

    ' One dictionary is passed down through the recursion so each NA predecessor's result is
    ' worked out once and reused when another path reaches it.
    If checkedActivities Is Nothing Then checkedActivities = New Dictionary(Of Activity, Boolean)

    If Not activityToCheck.Predecessors.Any Then
      result = True
    Else
      Dim predecessorActivities As IEnumerable(Of Activity) = activityToCheck.Predecessors.GetActivities

      ' A predecessor passes this test if it is complete or marked NA; only the NA ones are
      ' examined further below.
      If predecessorActivities.Any(Function(p) Not p.NotApplicable And Not p.IsComplete) Then
        result = False
      Else
        For Each predecessor As Activity In predecessorActivities.Where(Function(x) x.NotApplicable)
          Dim predecessorAreComplete As Boolean
          ' A cached False ends the whole check at once; a cached True moves on to the next NA
          ' predecessor.
          If checkedActivities.TryGetValue(predecessor, predecessorAreComplete) Then
            If Not predecessorAreComplete Then Return False
          Else
            predecessorAreComplete = Activity.AreAllPredecessorsComplete(predecessor, checkedActivities)
            ' The result is stored after the recursive call returns, so the cache holds only
            ' finished answers.
            checkedActivities.Add(predecessor, predecessorAreComplete)
            If Not predecessorAreComplete Then Return False
          End If
        Next
        result = True
      End If
    End If

    Return result
  End Function

  ''' <summary>
  ''' Equality here rests only on the primary key: m_ActivityID compared with the other activity's
  ''' PrimaryKey.
  ''' </summary>
  Public Overloads Function Equals(ByVal activity As Activity) As Boolean
    Return Me.m_ActivityID.Equals(activity.PrimaryKey)
  End Function

  ''' <summary>
  ''' Nothing happens if the predecessor is already linked. Otherwise one link object is added to
  ''' both collections, so the two sides share the same instance.
  ''' </summary>
  Public Sub AddPredecessor(ByVal predecessor As Activity)
    If Not Me.Predecessors.GetActivities.Contains(predecessor) Then
      Using GetPrimaryActivityCollectionReforecastSuppressor()
        ' The link is built as (source = Me, destination = predecessor). RemovePredecessor looks
        ' up links by DestinationActivity and AddSuccessor by SourceActivity, so both depend on
        ' this orientation.
        Dim newStartLink As New ActivityStartLink(Me, predecessor)
        Me.Predecessors.Add(newStartLink)
        predecessor.Successors.Add(newStartLink)
      End Using
    End If
  End Sub

  Public Sub AddPredecessorFromDatabase(predecessor As Activity)
    Dim predecessorLink As New ActivityStartLink(Me, predecessor)
    ' The new link is put into loading mode before it is associated, which matches the load-only
    ' path below.
    predecessorLink.BeginLoadEntity()
    Me.AddPredecessorFromDatabase(predecessorLink)
  End Sub

  Public Sub AddPredecessorFromDatabase(predecessor As ActivityStartLink)
    ' This path is only for building links while the activity is loading from the database; at any
    ' other time it throws.
    If Not Me.IsLoading Then Throw New InvalidOperationException("Can only call AddPredecessorFromDatabase when the Activity is being loaded from the database.")

    predecessor.AssociateSourceToDestination()
  End Sub

  Public Sub AddSuccessor(ByVal successor As Activity)
    ' Duplicates are detected by the link's source. The new link points from the successor
    ' (source) to Me (destination), the same orientation as AddPredecessor.
    If Not Me.Successors.Any(Function(x) x.SourceActivity Is successor) Then
      Using GetPrimaryActivityCollectionReforecastSuppressor()
        Dim newStartLink As New ActivityStartLink(successor, Me)
        Me.Successors.Add(newStartLink)
        successor.Predecessors.Add(newStartLink)
        ' No SuccessorView change notification is raised while loading.
        If Not Me.IsLoading Then
          Me.OnPropertyChanged(SuccessorViewDescriptor, Foundation.BusinessEntityBase.PropertyChangeBehaviourEnum.Normal)
        End If
      End Using
    End If
  End Sub

  Public Sub RemovePredecessor(ByVal predecessor As Activity)
    ' Finds the link whose destination is the given activity. If there is none, Nothing is passed
    ' on and the overload returns without doing anything.
    RemovePredecessor(Me.Predecessors.FirstOrDefault(Function(x) x.DestinationActivity Is predecessor))
  End Sub

  Public Sub RemovePredecessor(ByVal predecessor As ActivityStartLink)
    ' The Contains check ends the mutual recursion. RemoveSuccessor on the other end calls back
    ' here with the same link, which has already been removed, so this returns.
    If Me.PredecessorsIsNullOrEmpty Or predecessor Is Nothing Or Not Me.Predecessors.Contains(predecessor) Then Return
    Using GetPrimaryActivityCollectionReforecastSuppressor()
      If Me.Predecessors.Remove(predecessor) Then
        ' Removal from this side comes first, then the destination's Successors is updated; that
        ' call re-enters here and stops at the guard above.
        predecessor.DestinationActivity.RemoveSuccessor(predecessor)
      End If
    End Using
  End Sub

  Public Sub RemoveAllPredecessors()
    If Me.PredecessorsIsNullOrEmpty Then Return
    Using GetPrimaryActivityCollectionReforecastSuppressor()
      ' First is read again on each pass because each removal changes the collection, so nothing
      ' enumerates the collection while it is being modified.
      While Me.Predecessors.Any
        Me.RemovePredecessor(Me.Predecessors.First)
      End While
    End Using
  End Sub

  ''' <summary>
  ''' Collects the transitive predecessors. The HashSet removes duplicates where several paths reach
  ''' the same ancestor; the starting activity is not added by this method.
  ''' </summary>
  Public Function GetAllPredecessors() As List(Of Activity)
    Dim AllPredecessors As New HashSet(Of Activity)
    GetAllPredecessors(AllPredecessors)
    Return AllPredecessors.ToList
  End Function

  Private Sub GetAllPredecessors(activities As HashSet(Of Activity))
    If Me.PredecessorsIsNullOrEmpty Then Return
    ' In a diamond A <- B, A <- C, B <- D, C <- D, D is added while B is processed. When C reaches
    ' D again, D returns here at once instead of walking its ancestors a second time.
    If activities.Contains(Me) Then Return 'Do nothing if the activity is already in the collection. It has already been processed

    For Each predecessorActivity As Activity In Me.Predecessors.GetActivities
      predecessorActivity.GetAllPredecessors(activities)
      ' Added after the recursive call, so an activity's ancestors go into the set before the
      ' activity itself.
      activities.Add(predecessorActivity)
    Next
  End Sub

  Public Sub RemoveSuccessor(ByVal successor As Activity)
    ' The link is looked up on the successor's side, as the entry in its Predecessors whose
    ' destination is Me.
    RemoveSuccessor(successor.Predecessors.FirstOrDefault(Function(x) x.DestinationActivity Is Me))
  End Sub

  Public Sub RemoveSuccessor(ByVal successor As ActivityStartLink)
    ' As in RemovePredecessor, the Contains check stops the re-entrant call made from the other
    ' end.
    If successor Is Nothing Or Me.SuccessorsIsNullOrEmpty Or Not Me.Successors.Contains(successor) Then Return

    Using GetPrimaryActivityCollectionReforecastSuppressor()
      If Me.Successors.Remove(successor) Then
        ' The source's Predecessors is updated second; its RemovePredecessor calls back here and
        ' stops at the guard.
        successor.SourceActivity.RemovePredecessor(successor)
        If Not Me.IsLoading Then
          Me.OnPropertyChanged(SuccessorViewDescriptor, Foundation.BusinessEntityBase.PropertyChangeBehaviourEnum.Normal)
        End If
      End If
    End Using
  End Sub

  Public Sub RemoveAllSuccessors()
    If Me.SuccessorsIsNullOrEmpty Then Return
    Using GetPrimaryActivityCollectionReforecastSuppressor()
      ' First is read again after each removal for the same reason as in RemoveAllPredecessors.
      While Me.Successors.Any
        Me.RemoveSuccessor(Me.Successors.First)
      End While
    End Using
  End Sub

  Public Function GetAllSuccessors() As List(Of Activity)
    Dim AllSuccessors As New HashSet(Of Activity)
    GetAllSuccessors(AllSuccessors)
    Return AllSuccessors.ToList
  End Function

  ''' <summary>
  ''' Mirrors the predecessor walk over Successors, with the same guard against processing an
  ''' activity twice.
  ''' </summary>
  Private Sub GetAllSuccessors(activities As HashSet(Of Activity))
    If Me.SuccessorsIsNullOrEmpty Then Return
    If activities.Contains(Me) Then Return 'Do nothing if the activity is already in the collection. It has already been processed

    For Each successorActivity As Activity In Me.Successors.GetActivities
      successorActivity.GetAllSuccessors(activities)
      activities.Add(successorActivity)
    Next
  End Sub

  ''' <summary>
  ''' Every message that already lists userToCompare as a recipient also gets userToAdd. Nothing is
  ''' done if the Messages property is not accessible.
  ''' </summary>
  Public Sub AddUserToAlertMessageContainingUser(userToAdd As User, userToCompare As User)
    If MyBase.IsPropertyAccessible(MessagesDescriptor) Then
      For Each currentMessage As Message In Me.Messages.Where(Function(x) x.GetRecipients.Contains(userToCompare))
        currentMessage.AddMessageRecipient(userToAdd)
      Next
    End If
  End Sub

  ''' <summary>
  ''' The booked start date is cleared only when the activity is booked.
  ''' </summary>
  Public Sub ClearBookedStartDate()
    If Me.IsBooked Then Me.BookedStartDate = Nothing
  End Sub

  Public Sub ClearStartDate()
    If Me.HasStarted Then
      Me.StartDate = Nothing
    End If
  End Sub

  Public Sub ClearBookedCompletionDate()
    If Me.BookedCompletionDate IsNot Nothing Then
      Me.BookedCompletionDate = Nothing
    End If
  End Sub

  Public Sub ClearCompletionDate()
    ' Clearing the completion date also clears NotApplicable, so uncompleting an NA activity
    ' reopens it. Both property sets happen under one suppressor.
    If Me.IsComplete Then
      Using GetPrimaryActivityCollectionReforecastSuppressor()
        Me.CompletionDate = Nothing
        Me.NotApplicable = False
      End Using
    End If
  End Sub

  ''' <summary>
  ''' Builds one line for each workchain neighbour that exists, e.g. "Linked Previous Activity: 3.
  ''' Paint". The result is an empty string when there is neither neighbour.
  ''' </summary>
  Public Function GetWorkChainToolTip() As String
    Dim resultBuilder As New StringBuilder(128)

    If Me.WorkChainPreviousActivity IsNot Nothing Then
      resultBuilder.AppendFormat("Linked Previous Activity: {0}. {1}", Me.WorkChainPreviousActivity.Sequence, Me.WorkChainPreviousActivity.Description).AppendLine()
    End If

    If Me.WorkChainNextActivity IsNot Nothing Then
      resultBuilder.AppendFormat("Linked Next Activity: {0}. {1}", Me.WorkChainNextActivity.Sequence, Me.WorkChainNextActivity.Description).AppendLine()
    End If

    Return resultBuilder.ToString
  End Function

  Public Function LinkNewDefectToActivity() As Boolean
    ' CanCreateLinkedDefect is the only gate. The DirectCast below throws InvalidCastException if
    ' Me is not a JobActivity.
    If Not Me.CanCreateLinkedDefect Then Return False

    Dim srcActivity As JobActivity = DirectCast(Me, JobActivity)
    Dim defect As New DefectActivity
    With defect
      .Job = srcActivity.Job
      .DefectType = srcActivity.Service.Type
      .DefectCategory = DefectCategory.GetDefaultFromActivityCategory()
      .DefectDescription = $"Defect created from ""{srcActivity.Description}"""
      .User = User.CurrentlyLoggedInUser
      .ForecastedStartDate = Date.Today
      .ServiceProvider = srcActivity.ServiceProvider
    End With

    ' The defect is fully filled in before it is linked, added to the job's defects and announced,
    ' so event handlers see a complete object.
    srcActivity.AddDefectActivityLink(defect)
    srcActivity.Job.DefectActivities.Add(defect)
    srcActivity.OnActivityChildCreated(defect, ActivityChildCreatedEventArgs.ChildCreationTypeEnum.DefectActivity)

    Return True
  End Function

  ''' <summary>
  ''' True if some activity would spread NA to a workchain activity outside the given set. For
  ''' example, NA-ing A and B, where A's chain reaches only B, gives False.
  ''' </summary>
  Public Shared Function HasWorkchainActivitiesToNotApplicable(ByVal activities As IEnumerable(Of Activity)) As Boolean
    For Each a As Activity In activities
      If a.GetWorkchainActivitiesToNotApplicable.Except(activities).Any Then Return True
    Next

    Return False
  End Function

  Public Sub TrySetWorkchainActivitiesAsNotApplicable()
    Dim activitiesToNotApplicable As IEnumerable(Of Activity) = Me.GetWorkchainActivitiesToNotApplicable()

    If Not activitiesToNotApplicable.Any Then Return

    ' All the flags are set under one suppressor for this activity's collection.
    Using GetPrimaryActivityCollectionReforecastSuppressor()
      For Each a As Activity In activitiesToNotApplicable
        a.NotApplicable = True
      Next
    End Using
  End Sub

  ''' <summary>
  ''' Forward, an activity is taken while it has not started, is not complete and its previous
  ''' activity allows propagation. Backward, the activity's own flag is checked, because it is the
  ''' one whose completion/NA would propagate. For a chain A -&gt; B -&gt; C called on B, C is
  ''' included if C is open and B's flag is set; A is included if A is open and A's flag is set.
  ''' </summary>
  Private Function GetWorkchainActivitiesToNotApplicable() As IEnumerable(Of Activity)
    Dim nextWorkchainActivities As IEnumerable(Of Activity) = Me _
                                                             .GetAllWorkChainNextActivities() _
                                                             .TakeWhile(Function(a) Not a.HasStarted _
                                                                                And Not a.IsComplete _
                                                                                And a.WorkChainPreviousActivity IsNot Nothing _
                                                                                AndAlso a.WorkChainPreviousActivity.ShouldWorkChainPropagateCompletionNA)
    Dim prevWorkchainActivities As IEnumerable(Of Activity) = Me _
                                                             .GetAllWorkChainPreviousActivities() _
                                                             .TakeWhile(Function(a) Not a.HasStarted _
                                                                                And Not a.IsComplete _
                                                                                And a.ShouldWorkChainPropagateCompletionNA)

    ' Union removes any activity reached in both directions.
    Return nextWorkchainActivities.Union(prevWorkchainActivities)
  End Function

  Public Sub PredecessorItemInserted(insertedItem As ActivityStartLink)
    Me.OnPropertyChanged(Me.PredecessorsDescriptor, Foundation.BusinessEntityBase.PropertyChangeBehaviourEnum.Normal)
    Me.OnPropertyChanged(Me.PredecessorViewDescriptor, Foundation.BusinessEntityBase.PropertyChangeBehaviourEnum.Normal)
    ' Both the collection and its view are notified before the PredecessorListAddedOrRemoved event
    ' is raised; the successor handlers below raise property changes only.
    Me.OnPredecessorItemAddedOrRemoved(insertedItem, ActivityStartLinksChangedEventArgs.LinkChangeTypeEnum.ItemInserted)
  End Sub

  Public Sub PredecessorItemRemoved(removedItem As ActivityStartLink)
    Me.OnPropertyChanged(Me.PredecessorsDescriptor, Foundation.BusinessEntityBase.PropertyChangeBehaviourEnum.Normal)
    Me.OnPropertyChanged(Me.PredecessorViewDescriptor, Foundation.BusinessEntityBase.PropertyChangeBehaviourEnum.Normal)
    Me.OnPredecessorItemAddedOrRemoved(removedItem, ActivityStartLinksChangedEventArgs.LinkChangeTypeEnum.ItemRemoved)
  End Sub

  Public Sub SuccessorItemRemoved(removedItem As ActivityStartLink)
    Me.OnPropertyChanged(Me.SuccessorsDescriptor, Foundation.BusinessEntityBase.PropertyChangeBehaviourEnum.Normal)
    Me.OnPropertyChanged(Me.SuccessorViewDescriptor, Foundation.BusinessEntityBase.PropertyChangeBehaviourEnum.Normal)
  End Sub

  Public Sub SuccessorItemInserted(insertedItem As ActivityStartLink)
    Me.OnPropertyChanged(Me.SuccessorsDescriptor, Foundation.BusinessEntityBase.PropertyChangeBehaviourEnum.Normal)
    Me.OnPropertyChanged(Me.SuccessorViewDescriptor, Foundation.BusinessEntityBase.PropertyChangeBehaviourEnum.Normal)
  End Sub

  Public Overridable Function GetRelevantQuestions() As List(Of QuestionAnswer)
    Return Me.QuestionAnswers.ToList
  End Function

  Protected Overridable Sub OnActivityChildCreated(createdActivity As Activity, childCreationType As ActivityChildCreatedEventArgs.ChildCreationTypeEnum)
    ' The backing field is checked so no event args object is created when nobody is subscribed.
    If ActivityChildCreatedEvent IsNot Nothing Then
      RaiseEvent ActivityChildCreated(Me, New ActivityChildCreatedEventArgs(createdActivity, childCreationType))
    End If
  End Sub

  ''' <summary>
  ''' Overridable so derived activities can supply their own predecessor collection bound to Me.
  ''' </summary>
  Protected Overridable Function GetNewPredecessorCollection() As PredecessorActivityCollection
    Return New PredecessorActivityCollection(Me)
  End Function

  Public Overridable Function GetNewQuestionAnswer(questionToAnswer As ServiceQuestion) As QuestionAnswer
    Return New QuestionAnswer(Me, questionToAnswer, True)
  End Function

  ''' <summary>
  ''' Takes an answer out of QuestionAnswers. A persisted answer goes to the collection's delete
  ''' bucket, so the next save deletes its row.
  ''' </summary>
  Protected Sub RemoveQuestionAnswer(questionAnswerToRemove As QuestionAnswer)
    m_QuestionAnswers.Remove(questionAnswerToRemove)
  End Sub

  Protected Overridable Sub OnPredecessorItemAddedOrRemoved(item As ActivityStartLink, type As ActivityStartLinksChangedEventArgs.LinkChangeTypeEnum)
    If PredecessorListAddedOrRemovedEvent IsNot Nothing Then
      RaiseEvent PredecessorListAddedOrRemoved(Me, New ActivityStartLinksChangedEventArgs(item, type))
    End If
  End Sub

  Protected Function PredecessorsIsNullOrEmpty() As Boolean
    Return Me.m_Predecessors.IsNullOrEmpty
  End Function

  Protected Function SuccessorsIsNullOrEmpty() As Boolean
    Return Me.m_Successors.IsNullOrEmpty
  End Function

  ''' <summary>
  ''' Follows WorkChainPreviousActivity back to the start of the chain and accumulates each activity
  ''' in the shared set. If an activity is already in the set, the walk stops, so a looped chain
  ''' ends. For A -&gt; B -&gt; C, C returns {B, A}; Me is not added unless the chain loops back to
  ''' it.
  ''' </summary>
  Public Function GetAllWorkChainPreviousActivities(Optional ByVal activities As HashSet(Of Activity) = Nothing) As HashSet(Of Activity)
    If activities Is Nothing Then activities = New HashSet(Of Activity)
    If Me.WorkChainPreviousActivity IsNot Nothing Then
      If activities.Contains(Me.WorkChainPreviousActivity) Then Return activities

      activities.Add(Me.WorkChainPreviousActivity)
      Return Me.WorkChainPreviousActivity.GetAllWorkChainPreviousActivities(activities)
    End If

    Return activities
  End Function

  ''' <summary>
  ''' Same walk in the forward direction. For A -&gt; B -&gt; C, A returns {B, C}.
  ''' </summary>
  Public Function GetAllWorkChainNextActivities(Optional ByVal activities As HashSet(Of Activity) = Nothing) As HashSet(Of Activity)
    If activities Is Nothing Then activities = New HashSet(Of Activity)

    If Me.WorkChainNextActivity IsNot Nothing Then
      If activities.Contains(Me.WorkChainNextActivity) Then Return activities

      activities.Add(Me.WorkChainNextActivity)
      Return Me.WorkChainNextActivity.GetAllWorkChainNextActivities(activities)
    End If

    Return activities
  End Function

  Public Function GetEligibleWorkChainPreviousActivities() As IEnumerable(Of Activity)
    ' An activity that is complete or already has a previous link has no candidates.
    If Me.IsComplete Or Me.WorkChainPreviousActivity IsNot Nothing Then Return Enumerable.Empty(Of Activity)

    Dim allWorkChainNextActivities As HashSet(Of Activity) = Me.GetAllWorkChainNextActivities()
    ' Activities downstream on this activity's chain are excluded, because linking one of them as
    ' previous would close a loop. For A -> B, A's candidates exclude A and B.
    Return Me.Workflow.Activities _
                      .Except({Me}) _
                      .Where(Function(a) Not allWorkChainNextActivities.Contains(a))
  End Function

  Public Function GetEligibleWorkChainNextActivities() As IEnumerable(Of Activity)
    ' Unlike the previous-side check, an activity that has started also has no next candidates.
    If Me.HasStarted Or Me.IsComplete Or Me.WorkChainNextActivity IsNot Nothing Then Return Enumerable.Empty(Of Activity)

    Dim allWorkChainPreviousActivities As HashSet(Of Activity) = Me.GetAllWorkChainPreviousActivities()
    Return Me.Workflow.Activities _
                      .Except({Me}) _
                      .Where(Function(a) Not allWorkChainPreviousActivities.Contains(a))
  End Function

#End Region

#Region " Static Methods "

  <FenvoRix.Foundation.MethodPermissionTokenAttribute(FenvoRix.Foundation.PermissionCodeEnum.CompleteActivity)>
  Public Shared Sub CompleteRange(ByVal activities As List(Of Activity))
    If activities Is Nothing Then Throw New ArgumentNullException("activities", "The list of activities cannot be null.")

    ' Activities that are already complete keep their existing completion date; only open ones get
    ' the current time.
    ChangeCompletionStateRange(Sub(a)
                                 If Not a.IsComplete Then
                                   a.CompletionDate = Date.Now
                                 End If
                               End Sub, activities)
  End Sub

  <FenvoRix.Foundation.MethodPermissionTokenAttribute(FenvoRix.Foundation.PermissionCodeEnum.NotApplicableActivity)>
  Public Shared Sub NARange(ByVal activities As List(Of Activity), ByVal propergateWorkchain As Boolean)
    If activities Is Nothing Then Throw New ArgumentNullException("activities", "The list of activities cannot be null.")
    ' NotApplicable is set on every activity in the list. The flag decides whether it also
    ' spreads along each activity's workchain.
    ChangeCompletionStateRange(Sub(a)
                                 a.NotApplicable = True
                                 If propergateWorkchain Then a.TrySetWorkchainActivitiesAsNotApplicable()
                               End Sub,
                              activities)
  End Sub

  <FenvoRix.Foundation.MethodPermissionTokenAttribute(FenvoRix.Foundation.PermissionCodeEnum.UnCompleteActivities)>
  Public Shared Sub UncompleteRange(ByVal activities As List(Of Activity))
    If activities Is Nothing Then Throw New ArgumentNullException("activities", "The list of activities cannot be null.")

    ' Only complete activities are changed, and ClearCompletionDate also resets NotApplicable.
    ChangeCompletionStateRange(Sub(a)
                                 If a.IsComplete Then
                                   a.ClearCompletionDate()
                                 End If
                               End Sub, activities)

  End Sub

  ''' <summary>
  ''' Before each action runs, a suppressor is taken from that activity's collection. The
  ''' suppressors are kept and disposed only after the whole list is done, so the batch is covered
  ''' even when activities belong to different collections.
  ''' </summary>
  Private Shared Sub ChangeCompletionStateRange(ByVal completionStateAction As Action(Of Activity), ByVal activities As List(Of Activity))
    If activities Is Nothing Then Throw New ArgumentNullException("activities", "The list of activities cannot be null.")
    If completionStateAction Is Nothing Then Throw New ArgumentNullException("action", "The action cannot be null.")

    Dim suppressors As New List(Of FenvoRix.Foundation.Suppressor)
    Dim tempWorkflowSuppressor As Suppressor
    Try
      Dim changeCompletionState As Action(Of Activity) = Sub(a)
                                                           tempWorkflowSuppressor = a.GetPrimaryActivityCollectionReforecastSuppressor
                                                           If tempWorkflowSuppressor IsNot Nothing Then suppressors.Add(tempWorkflowSuppressor)
                                                           completionStateAction.Invoke(a)
                                                         End Sub
      activities.ForEach(changeCompletionState)

    Finally
      ' Runs in Finally, so suppressors taken before an action throws are still disposed.
      suppressors.ForEach(Sub(rs) rs.Dispose())
    End Try
  End Sub

  <FenvoRix.Foundation.MethodPermissionTokenAttribute(FenvoRix.Foundation.PermissionCodeEnum.CarbonCopyActivity)>
  <FenvoRix.Foundation.MethodPermissionTokenAttribute(FenvoRix.Foundation.PermissionCodeEnum.CreateActivity)>
  Public Shared Function CarbonCopy(Of TActivity As Activity)(ByVal sourceActivity As TActivity) As TActivity
    ' All preconditions are checked before the new activity is created, so a rejected copy leaves
    ' the workflow unchanged.
    If sourceActivity Is Nothing Then Throw New ArgumentNullException(NameOf(sourceActivity), "CarbonCopy must be provided with a sourceActivity.")
    If sourceActivity.PrimaryActivityCollection Is Nothing Then Throw New InvalidOperationException("Activity cannot be Carbon Copied because it does not have a PrimaryActivityCollection. IE it is not in a Workflow.")
    If Not sourceActivity.IsCarbonCopyable Then Throw New InvalidOperationException($"Activities of type ""{sourceActivity.GetType.Name}"" cannot be Carbon Copied.")
    If sourceActivity.Service Is Nothing Then Throw New InvalidOperationException("Activity cannot be Carbon Copied because it does not have a Service.")
    If sourceActivity.Service Is Nothing OrElse Not sourceActivity.Service.CarbonCopyable Then Throw New InvalidOperationException($"Activity cannot be Carbon Copied because its Service ""{sourceActivity.Service.GetAlias}"" is not flagged as Carbon Copyable.")
    If Not sourceActivity.CanCarbonCopyActivity Then Throw New InvalidOperationException("Activity cannot be Carbon Copied because the User does not have permission to either Create OR Carbon Copy it.")

    ' GetNewCarbonCopyActivity is overridden by copyable types. The base version throws
    ' NotSupportedException, and the cast requires the returned object to be a TActivity.
    Dim newActivity As TActivity = DirectCast(sourceActivity.GetNewCarbonCopyActivity(), TActivity)
    Dim tempReforecastSuppressor As Suppressor = sourceActivity.PrimaryActivityCollection.GetReforecastSuppressor
    Try
      sourceActivity.CopyCarbonCopyProperties(newActivity)
      ' The copy is inserted just after its source, e.g. a source at index 4 puts the copy at
      ' index 5.
      Dim currentActivityIndex As Integer = sourceActivity.PrimaryActivityCollection.IndexOf(sourceActivity)
      sourceActivity.PrimaryActivityCollection.Insert(currentActivityIndex + 1, newActivity)

    Finally
      If tempReforecastSuppressor IsNot Nothing Then tempReforecastSuppressor.Dispose()
    End Try
    ' The child-created event is raised after the suppressor has been disposed.
    sourceActivity.OnActivityChildCreated(newActivity, ActivityChildCreatedEventArgs.ChildCreationTypeEnum.CarbonCopy)
    Return newActivity
  End Function

#End Region

#Region " Helpers "

  ''' <summary>
  ''' Fields are copied directly and bypass their property setters, while Workflow and User are set
  ''' through properties. The copy also picks up the source's dependents and itself depends on the
  ''' source.
  ''' </summary>
  Protected Overridable Sub CopyCarbonCopyProperties(ByVal destActivity As Activity)
    destActivity.Workflow = Me.Workflow
    destActivity.m_Service = Me.m_Service
    destActivity.m_ServiceDescriptionFreeTextOverride = Me.m_ServiceDescriptionFreeTextOverride
    destActivity.m_ServiceProvider = Me.m_ServiceProvider
    destActivity.m_Offset = Me.m_Offset
    destActivity.m_Duration = Me.m_Duration
    destActivity.m_AutoCarbonCopyUponCompletion = Me.m_AutoCarbonCopyUponCompletion
    destActivity.m_ReforecastBaseline = Me.m_ReforecastBaseline

    destActivity.User = User.CurrentlyLoggedInUser

    ' The backing field is tested rather than the Successors property. The loop only changes the
    ' copy's Successors and each dependent's Predecessors, so the collection being enumerated does
    ' not change.
    If Me.m_Successors IsNot Nothing Then
      For Each item As ActivityStartLink In Me.Successors
        destActivity.AddSuccessor(item.SourceActivity)
      Next
    End If

    ' Makes the copy depend on the source, so it comes after the original in the start-link graph.
    destActivity.AddPredecessor(Me)
  End Sub

  Protected Overridable Function GetNewCarbonCopyActivity() As Activity
    Throw New NotSupportedException("This Activity class does not support the CarbonCopy functionality.")
  End Function

  Public Function CanCarbonCopyActivity() As Boolean
    ' Passes a lambda that calls CarbonCopy(Me), and returns what CanAccessMethod reports for it.
    Return CanAccessMethod(Me, Sub() CarbonCopy(Me))
  End Function

  ''' <summary>
  ''' False by default; a type becomes copyable only by overriding this together with
  ''' GetNewCarbonCopyActivity.
  ''' </summary>
  Protected Overridable Function IsCarbonCopyable() As Boolean
    Return False
  End Function

  Protected Overridable ReadOnly Property ShouldRecalculateForecastedStartDate As Boolean
    Get
      ' True for an activity that has not started and is not complete, or for any activity with no
      ' forecast start date. A started activity that has a forecast date gives False.
      Return (Not Me.IsComplete And Not Me.HasStarted) OrElse
             (Me.ForecastedStartDate = Nothing)
    End Get
  End Property

  Private ReadOnly Property ShouldRecalculateForecastedCompletionDate As Boolean
    Get
      ' Completion is the only state that keeps an existing forecast completion date; a missing
      ' date is recalculated in every case.
      Return (Not Me.IsComplete) OrElse
             (Me.ForecastedCompletionDate = Nothing)
    End Get
  End Property

  Public Function GetPrimaryActivityCollectionReforecastSuppressor() As Foundation.Suppressor
    If Me.PrimaryActivityCollection Is Nothing Then
      ' With no collection, a ReforecastSuppressor over Nothing is still returned, so Using blocks
      ' on a detached activity have an object to dispose.
      Return New ReforecastSuppressor(Nothing)
    Else
      Return Me.PrimaryActivityCollection.GetReforecastSuppressor()
    End If
  End Function

  Private Function IsPrimaryActivityCollectionReforecastSuppressed() As Boolean
    ' An activity with no collection is treated as suppressed.
    Return Me.PrimaryActivityCollection Is Nothing OrElse Me.PrimaryActivityCollection.IsReforecastSuppressed
  End Function

  Protected Overridable Function IsForecastPassthrough() As Boolean
    ' By default an NA activity counts as a forecast passthrough; derived types can override this.
    Return Me.NotApplicable
  End Function

#End Region

#Region " Member Variables "


  'Messaging

#End Region

End Class
