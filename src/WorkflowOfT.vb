Imports FenvoRix.Foundation
Imports System.ComponentModel
Imports System.Data.SqlClient

Public MustInherit Class Workflow(Of TWorkflowActivity As Activity)
  Inherits Workflow

  Protected Sub New()
    MyBase.New
    ' Starts dirty so the first read of ContractComparisonActivity works out the comparison
    ' activity from the loaded activities.
    m_RecalculateComparisonActivity = True
  End Sub

#Region " Static Variables "

  Public Shared ReadOnly ActivitiesDescriptor As BusinessEntityPropertyDescriptor = _
                          BusinessEntityPropertyDescriptor.GetPropertyDescriptor(Of Workflow(Of TWorkflowActivity), SequencedActivityList(Of TWorkflowActivity))(Function(w) w.Activities)

  Public Shared Shadows ReadOnly ContractComparisonActivityDescriptor As BusinessEntityPropertyDescriptor = _
                                 BusinessEntityPropertyDescriptor.GetPropertyDescriptor(Of Workflow, Activity)(Function(w) w.ContractComparisonActivity)

#End Region

#Region " Private Members "


#End Region

#Region " Public Interface "

  Protected MustOverride Function GetNewWorkflowActivity() As TWorkflowActivity

  <BusinessEntityPropertyDescriptor()> _
  Public ReadOnly Property Activities() As SequencedActivityList(Of TWorkflowActivity)
    <DebuggerStepThrough()> Get
      EnsureActivitiesAreLateLoaded()
      Return m_Activities
    End Get
  End Property

  Private m_ContractComparisonActivity As Activity
  Private m_RecalculateComparisonActivity As Boolean


  <BusinessEntityPropertyDescriptor()> _
  Public NotOverridable Overrides Property ContractComparisonActivity As Activity
    <DebuggerStepThrough()> Get
      If m_RecalculateComparisonActivity Then
        ReCalculateContractComparisonActivity(Nothing)
      End If
      Return m_ContractComparisonActivity
    End Get
    Set(value As Activity)
      If Not Object.Equals(value, m_ContractComparisonActivity) Then
        OnPropertyChanging()
        m_ContractComparisonActivity = value
        ' An explicit assignment wins over the lazy recalculation, so the getter returns this
        ' value rather than searching the activities again.
        m_RecalculateComparisonActivity = False
        OnPropertyChanged(Workflow(Of TWorkflowActivity).ContractComparisonActivityDescriptor)
        ' Both descriptors are raised because the display value is tied to the same field.
        OnPropertyChanged(Workflow.ContractComparisonActivityDisplayDescriptor)
      End If
    End Set
  End Property

  ''' <summary>
  ''' Gets the multiplier associated with the GST Rate as provided by the option = 1,  10% = return .10
  ''' </summary>
  ''' <value></value>
  ''' <returns></returns>
  ''' <remarks></remarks>
  Protected Shared ReadOnly Property GstRate As Decimal
    Get
      If Not s_GstRate.HasValue Then
        Dim configurationOption = DomainCollection.Instance()(DomainEnum.Options)(5)
        If configurationOption Is Nothing Then
          s_GstRate = 0.1D
        Else
          ' The option holds a percentage: Decimal1 = 10 gives 0.10. A missing option defaults
          ' to 0.1.
          s_GstRate = configurationOption.Decimal1 / 100
        End If
      End If
      Return s_GstRate.Value
    End Get
  End Property
  ''' <summary>
  ''' A Shared field in a generic class exists once per closed type. It is only ever set inside
  ''' GstRate, so a changed option is not picked up once cached.
  ''' </summary>
  Private Shared s_GstRate As Decimal?

  ''' <summary>
  ''' Receives a filtered (completed) Activities List of Activities.  
  ''' This list will be processed to remove completed forecasts and reforecast uncompleted activites.
  ''' The result list which contains uncompleted activities will be recalculated.
  ''' </summary>
  ''' <param name="forWorkflows"></param>
  ''' <value></value>
  ''' <returns>A List of Workflows that were recalculated</returns>
  ''' <remarks></remarks>
  Public Shared Function ReforecastActivities(forWorkflows As IEnumerable(Of Workflow(Of TWorkflowActivity))) As IEnumerable(Of Workflow)
    Dim workflowsToForecast As New Queue(Of Workflow(Of TWorkflowActivity))(forWorkflows)
    Dim rPackage As New Dictionary(Of Guid, Workflow(Of TWorkflowActivity))
    ' A workflow can be queued again when a reforecast moves links into it. rPackage makes each
    ' PrimaryKey run at most once, so the loop ends.
    Do While workflowsToForecast.Any()
      Dim workflowToReforecast = workflowsToForecast.Dequeue
      'We only want to process the Activities list once per Workflow, so if the workflow is already in the 
      'queue or the collection is not loaded/empty, we can skip this workflow.
      If rPackage.ContainsKey(workflowToReforecast.PrimaryKey) Or workflowToReforecast.m_Activities Is Nothing Then
        ' An unloaded list is skipped, which stops this loop from late loading activities from
        ' the database.
        Continue Do
      End If
      'Reforecast
      Dim recalculatedActivities = workflowToReforecast.Activities.Reforecast.OfType(Of Workflow(Of TWorkflowActivity))().ToList
      'If the reforcasting of an activity results in a successor/predeccessor being moved to a different workflow,
      'we need to generate another recalculation request for that respective workflow.
      recalculatedActivities.ForEach(Sub(w) workflowsToForecast.Enqueue(w))
      ' Added after processing, so re-queued copies of this workflow are skipped.
      rPackage.Add(workflowToReforecast.PrimaryKey, workflowToReforecast)
    Loop
    ' Dictionary value order is not guaranteed to match processing order.
    Return rPackage.Values
  End Function

  Public Sub ReforecastActivities()
    Workflow(Of TWorkflowActivity).ReforecastActivities(New Workflow(Of TWorkflowActivity)() {Me})
  End Sub

#Region " Copy Functions "

  ''' <summary>
  ''' Appends <paramref name="workflowToAppend"/>'s Activities to the current collection of activities.  
  ''' Copy includes Contract Definitions if they are not already set
  ''' </summary>
  ''' <param name="workflowToAppend">The workflow whose Activities will be appennded to the current workflow instance</param>
  ''' <param name="insertBeforeActivity">All Copied Activities will be inserted before (visually/sequentially) the specified Activity.</param>
  ''' <param name="stitchWorkflowOption"></param>
  ''' <returns>A dictionary containing how the original activities map to the newly appended activities.  Maps Key:=<paramref name="workflowToAppend"/> Item:=Current Workflow instance.</returns>
  ''' <remarks></remarks>
  <MethodPermissionToken(PermissionCodeEnum.Activity_Workflow_Append_Template_Edit)>
  <MethodPermissionToken(PermissionCodeEnum.WorkRequest_Create_VariationTask_Edit)>
  <MethodPermissionToken(PermissionCodeEnum.Task_Append_Task_Edit)> _
  Public Overridable Function AppendWorkflowTemplate(workflowToAppend As WorkflowTemplate, _
                                             Optional ByVal insertBeforeActivity As TWorkflowActivity = Nothing, _
                                             Optional ByVal stitchWorkflowOption As CopyActivityStitchingEnum = CopyActivityStitchingEnum.None, _
                                             Optional ByRef wereContractDetailsUnableToBeAssigned As Boolean = False, _
                                             Optional ByRef didStichWorkflowOptionFail As Boolean = False) As Dictionary(Of Guid, TWorkflowActivity)

    Dim rPackage = Me.AppendWorkflow(workflowToAppend, insertBeforeActivity, stitchWorkflowOption, wereContractDetailsUnableToBeAssigned, didStichWorkflowOptionFail)

    Dim workflowsWithNewLinks As New List(Of Workflow)
    ' Only template activities that carry service links need them recreated, in Sequence order.
    For Each originalWorkflowActivity In workflowToAppend.Activities.OrderBy(Function(x) x.Sequence).Where(Function(x) x.ServiceLinks.Any())
      Dim mappedNewWorkflowActivity As TWorkflowActivity = Nothing
      ' Links are only made for template activities that were actually copied.
      If rPackage.TryGetValue(originalWorkflowActivity.PrimaryKey, mappedNewWorkflowActivity) Then
        Dim newlyCreatedWorkflowTemplateActivityServiceLinks = originalWorkflowActivity.CreateServiceLinks(mappedNewWorkflowActivity)
        'We must reforecast any Workflow who's Activities involved in a Link, to catch Successor/Predecessor line moves.
        workflowsWithNewLinks.AddRange(newlyCreatedWorkflowTemplateActivityServiceLinks.Select(Function(x) x.DestinationActivity.Workflow).Union(newlyCreatedWorkflowTemplateActivityServiceLinks.Select(Function(x) x.SourceActivity.Workflow)))
      End If
    Next


    'Process Reforecast Activities for all impacted Workflows
    Dim reforecastWorkflows = workflowsWithNewLinks.Distinct().ToList
    ' Each affected workflow is reforecast once after all links exist, not once per link.
    reforecastWorkflows.ForEach(Sub(x) x.Activities.Reforecast)

    Return rPackage
  End Function

  ''' <summary>
  ''' Appends <paramref name="workflowToAppend"/>'s Activities to the current Activities collection.  See <see cref="Workflow.CopyActivitiesFrom(Of TSourceActivity)(IEnumerable(Of TSourceActivity), Func(Of TSourceActivity, Workflow), Activity, CopyActivityStitchingEnum)"/>
  ''' <para>This method will also merge the sources Contract Configuration into the current Workflow's properties.  Sections will be anabled that were previously disabled but enabled by the appended workflow.</para>
  ''' </summary>
  ''' <typeparam name="TActivityToAppend"></typeparam>
  ''' <param name="workflowToAppend">The Workflow to be appended.  All related Activities of this workflow will be copied to the current workflows activity collection.</param>
  ''' <param name="insertBeforeActivity"></param>
  ''' <param name="stitchWorkflowOption">See <seealso cref="CopyActivityStitchingEnum" </param>
  ''' <returns>A dictionary containing a link from the <paramref name="workflowToAppend"/>'s Activities with the Copied versions.</returns>
  ''' <remarks></remarks>
  Protected Function AppendWorkflow(Of TActivityToAppend As Activity)(ByVal workflowToAppend As Workflow(Of TActivityToAppend), _
                                                            Optional ByVal insertBeforeActivity As TWorkflowActivity = Nothing, _
                                                            Optional ByVal stitchWorkflowOption As CopyActivityStitchingEnum = CopyActivityStitchingEnum.None, _
                                                            Optional ByRef wereContractDetailsUnableToBeAssigned As Boolean = False, _
                                                            Optional ByRef didStichWorkflowOptionFail As Boolean = False) As Dictionary(Of Guid, TWorkflowActivity)

    ' Sections that do not apply to the current ContractCalculation count as inactive. This lets
    ' the appended workflow supply them.
    Me.ContractActiveSections = Me.ContractActiveSections And Workflow.GetRelevantContractSections(Me.ContractCalculation)

    'Ensure the List of Activities of the "workflowToAppend" is copied and ontop of that, copy Contract Info into the new Workflow.
    Dim rPackage = Me.CopyActivitiesFrom(Of Activity)(workflowToAppend.Activities.OrderBy(Function(_Act) _Act.Sequence).ToList, _
                                         Function(a) Me.GetNewWorkflowActivity(), _
                                         insertBeforeActivity, _
                                         stitchWorkflowOption, _
                                         workflowToAppend.ContractActiveSections And Not Me.ContractActiveSections, _
                                         didStichWorkflowOptionFail)

    'Assign the current user to all copied activities that don't already have a user assigned or a group of users.
    For Each ActivityWithNoUser In rPackage.Values.Where(Function(a) a.User IsNot Nothing AndAlso a.User.Equals(User.AutoAssignLoggedInUser))
      ' AutoAssignLoggedInUser is a placeholder and is replaced with the current user. If the
      ' current user is the Controller, the activity is left unassigned (Nothing).
      ActivityWithNoUser.User = If(Equals(User.Controller, User.CurrentlyLoggedInUser), Nothing, User.CurrentlyLoggedInUser)
    Next

    'Merges ContractCalculationTypes from each workflow being appended if they are different.
    'If Contract Definitions are different.  Return True indicating some Contract Details were not assigned to the new Workflow.
    wereContractDetailsUnableToBeAssigned = Me.MergeContractDetails(Of TActivityToAppend)(workflowToAppend)

    Return rPackage

  End Function

  ''' <summary>
  ''' <para>Copies the Source <paramref name="sourceActivities"/>' into the current Workflow's collections of Activities.</para>
  ''' <para></para>
  ''' <para>If <paramref name="insertBeforeActivity"/> is <c>NOT</c> specified, paste all <paramref name="sourceActivities"/> at the end of the current workflow's activity sequence.</para>
  ''' <para>Else If <paramref name="insertBeforeActivity"/> IS specified, paste all <paramref name="sourceActivities"/> directly BEFORE (visually in TaskPlanner) the specified activity in the current Workflow.</para>
  ''' <para></para>
  ''' <para></para>
  ''' <para>See <seealso cref="Workflow.CopyActivitiesFrom(Of TSourceActivity)(IEnumerable(Of TSourceActivity), Func(Of TSourceActivity, Workflow), Activity, CopyActivityStitchingEnum)"/> to understand how copied activities can be linked into the Activity Sequence of the current Workflow.</para>
  ''' </summary>
  ''' <returns>A Dictionary mapping the Source's Activities with the newly copied version in the current Workflow.</returns>
  ''' <remarks></remarks>
  Public Function CopyActivitiesFrom(Of TSourceActivity As Activity)(
                                         ByVal sourceActivities As IEnumerable(Of TSourceActivity),
                                         ByVal activityConstructorFunction As Func(Of TSourceActivity, TWorkflowActivity),
                                         Optional ByVal insertBeforeActivity As TWorkflowActivity = Nothing,
                                         Optional ByVal stitchWorkflowOption As CopyActivityStitchingEnum = CopyActivityStitchingEnum.None,
                                         Optional ByVal ContractFieldsToCopy As ContractActiveSectionsEnum = ContractActiveSectionsEnum.None,
                                         Optional ByRef didStichWorkflowOptionFail As Boolean = False) As Dictionary(Of Guid, TWorkflowActivity)


    'Must preserve the Activities to be stiched to the copied collection to after the copy process.
    Dim followingActivity As TWorkflowActivity = Nothing
    ' Taken before the copy, because inserting activities changes the positions in the list.
    Dim hasInsertBeforeOriginalSequence As Integer = Me.Activities.IndexOf(insertBeforeActivity)

    ' With no insert point, the current last activity by Sequence is the one the first copied
    ' activity gets stitched to.
    If insertBeforeActivity Is Nothing Then
      'Paste New Tasks at the end of the current Task
      followingActivity = Me.Activities.OrderByDescending(Function(x) x.Sequence).FirstOrDefault
    Else
      'Paste New Tasks before the specified starting activity
      If hasInsertBeforeOriginalSequence > 0 Then
        ' Only the activity just before the insert point is used. If the insert point is at
        ' index 0, nothing precedes it and the Beginning stitch is skipped.
        followingActivity = Me.Activities(hasInsertBeforeOriginalSequence - 1)
      End If
    End If

    Dim rPackage As Dictionary(Of Guid, TWorkflowActivity)
    ' Reforecasting is suppressed while activities and links are added in bulk.
    Using Me.Activities.GetReforecastSuppressor
      ' The result maps each source PrimaryKey to its copy. Source activities that were not
      ' copied have no entry.
      rPackage = Me.Activities.CopyActivitiesFrom(sourceActivities, activityConstructorFunction, insertBeforeActivity, Nothing, ContractFieldsToCopy)

      ' sourceActivities is enumerated several times here, and First/Last follow its order.
      ' Callers therefore pass a list already sorted by Sequence.
      If sourceActivities.Any Then
        Dim beginningStitched As Boolean = False
        Dim endingStitched As Boolean = False

        'We must link the Beginning of the Source Activtity Collection with the Beginning of the current Workflow

        If stitchWorkflowOption.HasFlag(CopyActivityStitchingEnum.Beginning) And followingActivity IsNot Nothing Then
          Dim firstInsertedActivity As TWorkflowActivity = Nothing
          If rPackage.TryGetValue(sourceActivities.First.PrimaryKey, firstInsertedActivity) Then
            'Have to make sure we can create the Dependency prior to adding it.
            'in the event we are trying to prepend a workflow in which the source has a similar item at the end which contains a successor to the insertBeforeActivity.
            'This would create a circular reference, so we should validate this dependency.
            If OnSiteBusinessEntityBase.CanCreateInstance(New ActivityStartLink(firstInsertedActivity, followingActivity)) Then
              followingActivity.AddSuccessor(firstInsertedActivity)
              beginningStitched = True
            Else
              didStichWorkflowOptionFail = True
            End If
          End If
        End If

        ' Ending needs an insert point: a block appended at the end has nothing after it to link
        ' to.
        If stitchWorkflowOption.HasFlag(CopyActivityStitchingEnum.Ending) And insertBeforeActivity IsNot Nothing Then
          Dim lastInsertedActivity As TWorkflowActivity = Nothing
          If rPackage.TryGetValue(sourceActivities.Last.PrimaryKey, lastInsertedActivity) Then
            If OnSiteBusinessEntityBase.CanCreateInstance(New ActivityStartLink(insertBeforeActivity, lastInsertedActivity)) Then
              insertBeforeActivity.AddPredecessor(lastInsertedActivity)
              endingStitched = True
            Else
              didStichWorkflowOptionFail = True
            End If
          End If
        End If

        ' Exact match, not HasFlag. Once the block sits between two old neighbours, their direct
        ' link is removed.
        If stitchWorkflowOption = CopyActivityStitchingEnum.BeginningAndEnding And insertBeforeActivity IsNot Nothing And followingActivity IsNot Nothing And beginningStitched And endingStitched Then
          followingActivity.RemoveSuccessor(insertBeforeActivity)
        End If
      End If
    End Using

    ' Runs after the suppressor scope ends, against the full list including the copies.
    Me.ValidateMasterSubBulkChangeableActivities()
    Return rPackage
  End Function

  ''' <summary>
  ''' Processes the workflow being appended and copys the ContractCalculation and all contract information to the existing workflow if the option is NOT set. 
  ''' If the Contract option IS set, True is returned indicating the Contract Information of the new workflow is not copied over.  False Otherwise.
  ''' </summary>
  ''' <typeparam name="TActivityToAppend">The Activity type of the workflow being appended.  This is necessary since it is possible to clone Tasks into the workflow to which the 
  ''' workflow you're validating is related.</typeparam>
  ''' <param name="workflowToAppend"></param>
  ''' <returns>True/False: A value indicating if any Contract Info was unable to be merged to the existing workflow.</returns>
  ''' <remarks></remarks>
  Protected Function MergeContractDetails(Of TActivityToAppend As Activity)(ByVal workflowToAppend As Workflow(Of TActivityToAppend)) As Boolean
    ' A source with no active contract sections leaves ContractCalculation and all settings
    ' untouched and reports no conflict.
    If workflowToAppend.ContractActiveSections = ContractActiveSectionsEnum.None Then
      Return False
    ElseIf Not ContractCalculation = workflowToAppend.ContractCalculation And Not ContractCalculation = ContractCalculationEnum.NoContract Then
      'Could Potentially Cascade Prompt here
      Return True
    Else
      ' Reached only when the calculations already match or this workflow has NoContract.
      ContractCalculation = workflowToAppend.ContractCalculation
      Dim contractDetailsUnableToBeAssigned As Boolean = False
      ' Each section follows the same rule: it is copied only if active in the source and
      ' inactive here. If both are active, this workflow keeps its values and the conflict is
      ' reported.
      If workflowToAppend.IsContractStartTimeActive = True Then
        If Me.IsContractStartTimeActive Then
          contractDetailsUnableToBeAssigned = True
        Else  'b = false copy because "Me" is not active
          Me.ContractStartUsesTriggerActivities = workflowToAppend.ContractStartUsesTriggerActivities
          Me.ContractStartIsOffset = workflowToAppend.ContractStartIsOffset
          Me.ContractStartOffset = workflowToAppend.ContractStartOffset
          Me.ContractStartDateFixed = workflowToAppend.ContractStartDateFixed
          Me.IsContractStartTimeActive = True
        End If
      End If
      If workflowToAppend.IsContractDurationActive = True Then
        If Me.IsContractDurationActive Then
          contractDetailsUnableToBeAssigned = True
        Else ''If a = true nothing to bring over
          Me.ContractDurationFixed = workflowToAppend.ContractDurationFixed
          Me.ContractEotAllowanceDays = workflowToAppend.ContractEotAllowanceDays
          Me.IsContractDurationActive = True
        End If
      End If
      If workflowToAppend.IsContractEndTimeActive = True Then
        If Me.IsContractEndTimeActive Then
          contractDetailsUnableToBeAssigned = True
        Else 'b = false copy
          Me.ContractEndDateFixed = workflowToAppend.ContractEndDateFixed
          Me.IsContractEndTimeActive = True
        End If
      End If
      'FOLLOWING CODE ADDED so ensure to warn the user in the event that we dont apply it because one was already set.
      If workflowToAppend.IsContractComparisonSelectionActive Then
        If Me.IsContractComparisonSelectionActive Then
          contractDetailsUnableToBeAssigned = True
        Else
          Me.ContractCompareToActivity = workflowToAppend.ContractCompareToActivity
          Me.IsContractComparisonSelectionActive = True
        End If
      End If

      Return contractDetailsUnableToBeAssigned
    End If
  End Function

  ''' <summary>
  ''' Returns the field without late loading, so this can be Nothing.
  ''' </summary>
  Protected Overrides Function GetActivities() As IActivityCollection(Of Activity)
    Return m_Activities
  End Function

#End Region

#End Region

#Region " Public Methods "

#Region " Protected Methods "

  ''' <summary>
  ''' Compares magnitudes. It answers True whenever |a| + |b| would exceed Decimal.MaxValue, even
  ''' when the signs differ and the real sum would fit. Example: MaxValue - 5 and 10 gives True.
  ''' </summary>
  Protected Function TwoDecimalAddWillOverflow(decimalOne As Decimal, decimalTwo As Decimal) As Boolean
    Return (Decimal.MaxValue - Math.Abs(decimalOne)) < Math.Abs(decimalTwo)
  End Function

#End Region

#End Region

  Private m_Activities As WorkflowActivityList(Of TWorkflowActivity)
  ''' <summary>
  ''' Reads the field, so an unloaded list counts as empty and is not late loaded.
  ''' </summary>
  Protected Overrides Function CanRecalculateWorkflowStatus() As Boolean
    'Workflow is never able to recalculate state if it contains no activities!
    If Not MyBase.CanRecalculateWorkflowStatus() Then
      Return False
    ElseIf m_Activities.IsNullOrEmpty Then
      Return False
    Else
      Return True
    End If
  End Function

#Region "Private Methods"

  Private Sub ReCalculateContractComparisonActivity(activityWhichChanged As Activity)
    ' A Static local in an instance method is kept per instance. It blocks re-entry: clearing
    ' IsContractComparison on siblings raises ProcessActivityPropertyChanged, which would call
    ' back into this method.
    Static _isRecalculatingComparisonActivity As Boolean = False
    ' Skipped while loading, so flags read from the database are not rewritten during the load.
    If Not _isRecalculatingComparisonActivity AndAlso Not IsLoading Then
      _isRecalculatingComparisonActivity = True
      Try
        ' The changed activity is kept only if it is still flagged. If it was switched off, or
        ' no activity is given, the first flagged activity by Sequence takes over.
        Dim newWorkflowContractComparisonActivity As TWorkflowActivity = activityWhichChanged
        If activityWhichChanged Is Nothing OrElse Not activityWhichChanged.IsContractComparison Then
          newWorkflowContractComparisonActivity = _
                Me.Activities.OrderBy(Function(a) a.Sequence).FirstOrDefault(Function(a) a.IsContractComparison)
        End If

        ' When no activity is flagged, the siblings are left alone and the comparison activity
        ' becomes Nothing.
        If newWorkflowContractComparisonActivity IsNot Nothing Then 'Clear out comparison from siblings
          For Each workflowActivitySibling In Me.Activities.Except({newWorkflowContractComparisonActivity}).ToList
            workflowActivitySibling.IsContractComparison = False
          Next
        End If

        ' The getter passes Nothing, so this path stores the value without raising change
        ' notifications from inside a property read.
        If activityWhichChanged Is Nothing Then
          'Set private variable directly to avoid infinite recursion
          m_ContractComparisonActivity = newWorkflowContractComparisonActivity
        Else
          'Fire normal code in the event the comparison variable allowed activities to change
          Me.ContractComparisonActivity = newWorkflowContractComparisonActivity
        End If
      Finally
        _isRecalculatingComparisonActivity = False
      End Try
    End If
  End Sub

  Public Overrides Sub ProcessActivityPropertyChanged(activity As Activity, propertyName As String)
    MyBase.ProcessActivityPropertyChanged(activity, propertyName)

    If propertyName = Activity.IsContractComparisonDescriptor.Name Then
      ReCalculateContractComparisonActivity(activity)
    End If

  End Sub

  Protected Overrides Sub CancelSaveEntityInternal()
    ' Guarded on the field so cancelling never triggers a late load.
    If m_Activities IsNot Nothing Then Me.Activities.CancelSaveEntities()
    MyBase.CancelSaveEntityInternal()
  End Sub

  Protected Overrides Sub EndLoadEntityInternal()
    If m_Activities IsNot Nothing Then
      Me.Activities.EndLoadEntities()
      'We only enforce the Sub/Bulk Change property against all activities if we are save the entity.
      ValidateMasterSubBulkChangeableActivities()
    End If
    MyBase.EndLoadEntityInternal()
  End Sub

  Protected Overrides Sub EndSaveEntityInternal()
    MyBase.EndSaveEntityInternal()
    ' The base finishes its save before the activities end theirs; the cancel path runs in the
    ' opposite order.
    If m_Activities IsNot Nothing Then Me.Activities.EndSaveEntities()
  End Sub

  ''' <summary>
  ''' This Procedure will attempt to late load the activities list if it has not already been loaded.
  ''' </summary>
  ''' <returns>Faulse: No connection, This object was not late loaded.  True: The List of Activities exists.</returns>
  ''' <remarks></remarks>
  Public Function EnsureActivitiesAreLateLoaded(Optional sqlConn As SqlConnection = Nothing, Optional sqlTrans As SqlTransaction = Nothing) As Boolean

    If LateLoadHelper.EnsurePersistedListIsLateLoaded(Me, 
                                            Function(conn, trans, token) GetLateLoadedActivities(conn, trans), 
                                            m_Activities, 
                                            Function() New WorkflowActivityList(Of TWorkflowActivity)(Me), 
                                            ActivitiesDescriptor, Connectivity.GetConnection(), sqlConn, sqlTrans,
                                            Nothing,
                                            Function(c) c.GetReforecastSuppressor()) Then

      AddHandler m_Activities.ReforecastStarting, AddressOf OnReforecastActivitiesStarting
      AddHandler m_Activities.ReforecastCompleted, AddressOf OnReforecastActivitiesComplete

      ' When the workflow is loading itself, its EndLoadEntityInternal ends the activities'
      ' load. Otherwise they must all still be loading, and their load is ended here.
      If Not Me.IsLoading And Me.PersistenceState <> PersistenceStateEnum.Loading Then
        If m_Activities.Any(Function(x) Not x.IsLoading) Then
          Throw New Exception("Late Loaded Activity should still be flagged as ""Loading"" from the Database.")
        Else
          m_Activities.EndLoadEntities()
        End If
      End If

      ' Runs before the Sub/Bulk validation so overrides can prepare the collection first.
      FinalizeInitializationOfActivitiesCollection(m_Activities)

      If Not Me.IsLoading Then
        'We only enforce the Sub/Bulk Change property against all activities if we are save the entity.
        ValidateMasterSubBulkChangeableActivities()
        'We must reset the recalculate contract comparison activity flag since we are not inside the loading/load procedure.
        'The late-loaded activities will not call the standard property changed code and recalculate the comparison activity.  We need to reset m_RecalculateComparison.
        m_RecalculateComparisonActivity = True
      End If
      Return True
    End If


    Return False
  End Function


  ''' <summary>
  ''' This procedure is called by <see cref="EnsureActivitiesAreLateLoaded()"/> after the private variable for activities 'm_Activities' has been set
  ''' This option can be used to handle any post processing activities.  
  ''' MAKE SURE TO CALL YOUR PARENT's Implementation.
  ''' </summary>
  ''' <remarks></remarks>
  Protected Overridable Sub FinalizeInitializationOfActivitiesCollection(collection As WorkflowActivityList(Of TWorkflowActivity))

  End Sub

  ''' <summary>
  ''' Types that do not override this get an empty, but loaded, list.
  ''' </summary>
  Protected Overridable Function GetLateLoadedActivities(sqlConn As SqlConnection, sqlTrans As SqlTransaction) As IEnumerable(Of TWorkflowActivity)
    Return Enumerable.Empty(Of TWorkflowActivity)
  End Function


  Protected Overrides Function SaveDeleted(sqlConn As SqlConnection, Optional sqlTrans As SqlTransaction = Nothing) As Integer
    Dim rowsAffected As Integer = 0

    'Lazy load activities and clear them
    Me.EnsureActivitiesAreLateLoaded(sqlConn, sqlTrans)
    ' The list is loaded first so that Clear marks every persisted activity for deletion. Save
    ' then removes those rows before the base deletes the workflow row, because VB evaluates the
    ' sum from left to right.
    Me.Activities.Clear()
    Return rowsAffected + Save(Of TWorkflowActivity)(Me.Activities, sqlConn, sqlTrans) + _
    MyBase.SaveDeleted(sqlConn, sqlTrans)
  End Function

  Protected Overrides Function SaveDependencies(sqlConn As SqlConnection, Optional sqlTrans As SqlTransaction = Nothing) As Integer
    Dim rowsAffected = MyBase.SaveDependencies(sqlConn, sqlTrans)

    If m_Activities IsNot Nothing Then
      ' Only a loaded list is saved; if it was never late loaded, nothing in it can have
      ' changed.
      Dim intActivityRowsAffected = Save(Of TWorkflowActivity)(Me.Activities, sqlConn, sqlTrans)
      rowsAffected += intActivityRowsAffected
      ' Receives the activity row count so overrides can react to what was written.
      rowsAffected += PostActivityRecordsSaved(intActivityRowsAffected, sqlConn, sqlTrans)
    End If

    Return rowsAffected
  End Function

  Protected Overridable Function PostActivityRecordsSaved(affectedRowsDuringActSave As Integer, sqlConn As SqlConnection, Optional sqlTrans As SqlTransaction = Nothing) As Integer

    Return 0
  End Function

  Public Overrides ReadOnly Property HasErrors As Boolean
    Get
      If MyBase.HasErrors Then Return True
      If m_Activities IsNot Nothing AndAlso Me.Activities.HasErrors Then Return True
      Return False
    End Get
  End Property


  Protected Overrides Sub OnPropertyChanged(propertyDescriptor As BusinessEntityPropertyDescriptor, Optional behaviour As PropertyChangeBehaviourEnum = PropertyChangeBehaviourEnum.None)
    ' A new start date shifts every forecast, so the activities are reforecast before the base
    ' raises the change. Skipped while loading.
    If Not Me.IsLoading And propertyDescriptor Is Workflow.StartDateDescriptor Then
      Me.ReforecastActivities()
    End If

    MyBase.OnPropertyChanged(propertyDescriptor, behaviour)
  End Sub
#End Region
End Class
