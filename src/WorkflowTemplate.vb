' Defines a workflow template: a reusable workflow that can be flagged for contact, job or
' job-variation use, and marked as the default template for each of those kinds. Loading runs one
' SQL batch. It first collects the matching template IDs into a table variable. It then returns
' one result set of templates and, for a deep load, further sets of activities, predecessors and
' service links, which are wired to their parents through ID dictionaries. Changes to tracked
' template or activity properties stamp LastUpdatedBy and LastUpdatedOn, except while the entity
' is loading or reloading. Saving writes the template columns and the template-to-location link
' rows. Permission checks stop a template from being a default for a kind it is not flagged for.
Imports System.Collections.ObjectModel
Imports System.Data.SqlClient
Imports System.Text
Imports FenvoRix.Foundation

''' <summary>
''' The two permission tokens tie writing and deleting this class to the template write and delete
''' permission codes.
''' </summary>
<ClassPermissionToken(PermissionCodeEnum.WorkflowTemplateWrite)>
<ClassPermissionToken(PermissionCodeEnum.WorkflowTemplateDelete)>
Public Class WorkflowTemplate
  Inherits Workflow(Of WorkflowTemplateActivity)

  '-------------------------------------------------------------------------------
  Public Sub New()

      ' The global calendar is assigned inside the workflow calendar's load bracket, and that
      ' bracket is cancelled rather than ended afterwards. If no calendar is both active and the
      ' default for templates, FirstOrDefault leaves GlobalCalendar as Nothing.
      Me.WorkflowCalendar.BeginLoadEntity()
      Me.GlobalCalendar = NonWorkDayCalendar.GlobalCalendars.FirstOrDefault(Function(c) c.Active And c.DefaultWorkflowTemplateCalendar)
      Me.WorkflowCalendar.CancelLoadEntity()

  End Sub

#Region "Properties"

  '-------------------------------------------------------------------------------
  <BusinessEntityPropertyDescriptor(SqlDbType.UniqueIdentifier, DatabaseColumnName:="WorkflowTemplateID")>
  Public Overrides ReadOnly Property PrimaryKey As Guid

  Get
    Return MyBase.PrimaryKey
  End Get

End Property


  '-------------------------------------------------------------------------------
  Public Shared ReadOnly WorkflowTemplateIDDescriptor As BusinessEntityPropertyDescriptor

''' <summary>
''' Another name for PrimaryKey, used as the template ID in the save builder, in SQL parameters and
''' in the location link rows.
''' </summary>
Public ReadOnly Property WorkflowTemplateID As Guid

  <DebuggerStepThrough>
  Get
    Return PrimaryKey
  End Get

End Property


  '-------------------------------------------------------------------------------
  Public Shared ReadOnly IsContactTemplateDescriptor As BusinessEntityPropertyDescriptor

  Private m_IsContactTemplate As Boolean

  <BusinessEntityPropertyDescriptor(SqlDbType.Bit)>
  Public Property IsContactTemplate As Boolean

      <DebuggerStepThrough>
      Get
          Return m_IsContactTemplate
      End Get

      Set(value As Boolean)

          ' The setter does nothing when the value is unchanged, so no change events fire and no
          ' validation runs. The other kind and default flags below follow the same pattern.
          If Not Equals(value, m_IsContactTemplate) Then

              OnPropertyChanging()

              m_IsContactTemplate = value

              ' The activity list is re-validated against the new flag before listeners hear of
              ' the change, so any errors it sets are already in place when OnPropertyChanged
              ' runs.
              Activities.Validate()

              OnPropertyChanged(IsContactTemplateDescriptor)

          End If

      End Set

  End Property


  '-------------------------------------------------------------------------------
  Public Shared ReadOnly IsJobTemplateDescriptor As BusinessEntityPropertyDescriptor

  Private m_IsJobTemplate As Boolean

  <BusinessEntityPropertyDescriptor(SqlDbType.Bit)>
  Public Property IsJobTemplate As Boolean

      <DebuggerStepThrough>
      Get
          Return m_IsJobTemplate
      End Get

      Set(value As Boolean)

          If Not Equals(value, m_IsJobTemplate) Then

              OnPropertyChanging()

              m_IsJobTemplate = value

              Activities.Validate()

              OnPropertyChanged(IsJobTemplateDescriptor)

          End If

      End Set

  End Property


  '-------------------------------------------------------------------------------
  Public Shared ReadOnly IsJobVariationTemplateDescriptor As BusinessEntityPropertyDescriptor

  Private m_IsJobVariationTemplate As Boolean

  <BusinessEntityPropertyDescriptor(SqlDbType.Bit)>
  Public Property IsJobVariationTemplate As Boolean

      <DebuggerStepThrough>
      Get
          Return m_IsJobVariationTemplate
      End Get

      Set(value As Boolean)

          If Not Equals(value, m_IsJobVariationTemplate) Then

              OnPropertyChanging()

              m_IsJobVariationTemplate = value

              Activities.Validate()

              OnPropertyChanged(IsJobVariationTemplateDescriptor)

          End If

      End Set

  End Property


  '-------------------------------------------------------------------------------
  Public Shared ReadOnly IsDefaultContactTemplateDescriptor As BusinessEntityPropertyDescriptor

  Private m_IsDefaultContactTemplate As Boolean

  <BusinessEntityPropertyDescriptor(SqlDbType.Bit)>
  Public Property IsDefaultContactTemplate As Boolean

      <DebuggerStepThrough>
      Get
          Return m_IsDefaultContactTemplate
      End Get

      Set(value As Boolean)

          If Not Equals(value, m_IsDefaultContactTemplate) Then

              OnPropertyChanging()

              m_IsDefaultContactTemplate = value

              Activities.Validate()

              OnPropertyChanged(IsDefaultContactTemplateDescriptor)

          End If

      End Set

  End Property


  '-------------------------------------------------------------------------------
  Public Shared ReadOnly IsDefaultJobTemplateDescriptor As BusinessEntityPropertyDescriptor

  Private m_IsDefaultJobTemplate As Boolean

  <BusinessEntityPropertyDescriptor(SqlDbType.Bit)>
  Public Property IsDefaultJobTemplate As Boolean

      <DebuggerStepThrough>
      Get
          Return m_IsDefaultJobTemplate
      End Get

      Set(value As Boolean)

          If Not Equals(value, m_IsDefaultJobTemplate) Then

              OnPropertyChanging()

              m_IsDefaultJobTemplate = value

              Activities.Validate()

              OnPropertyChanged(IsDefaultJobTemplateDescriptor)

          End If

      End Set

  End Property


  '-------------------------------------------------------------------------------
  Public Shared ReadOnly IsDefaultJobVariationTemplateDescriptor As BusinessEntityPropertyDescriptor

  Private m_IsDefaultJobVariationTemplate As Boolean

  <BusinessEntityPropertyDescriptor(SqlDbType.Bit)>
  Public Property IsDefaultJobVariationTemplate As Boolean

      <DebuggerStepThrough>
      Get
          Return m_IsDefaultJobVariationTemplate
      End Get

      Set(value As Boolean)

          If Not Equals(value, m_IsDefaultJobVariationTemplate) Then

              OnPropertyChanging()

              m_IsDefaultJobVariationTemplate = value

              Activities.Validate()

              OnPropertyChanged(IsDefaultJobVariationTemplateDescriptor)

          End If

      End Set

  End Property


  '-------------------------------------------------------------------------------
  Public Shared ReadOnly NameDescriptor As BusinessEntityPropertyDescriptor

  Private m_Name As String = String.Empty

  <BusinessEntityPropertyDescriptor(SqlDbType.NVarChar, MaxLength:=250)>
  Public Property Name As String

      <DebuggerStepThrough>
      Get
          Return m_Name
      End Get

      Set(value As String)

          ' Only non-empty values are trimmed; Nothing passes through unchanged. For example, "
          ' Alpha  " becomes "Alpha", and if m_Name is already "Alpha" nothing fires. VB string
          ' comparison treats Nothing and "" as equal, so replacing "" with Nothing raises no
          ' change either.
          If Not String.IsNullOrEmpty(value) Then
              value = value.Trim
          End If

          If value <> m_Name Then

              OnPropertyChanging()

              m_Name = value

              ' Only the string rules are checked here; the database uniqueness check runs in
              ' ValidateName.
              ValidateStringProperty(NameDescriptor, Name)

              OnPropertyChanged(NameDescriptor)
              ' Label returns Name, so listeners bound to Label are told as well.
              OnPropertyChanged(LabelDescriptor)

              'Workflow Calendar - The internal calendar for the Workflow is renamed to reflect the name property of the Workflow
              Me.WorkflowCalendar.Name = String.Concat("Internal Calendar for WorkflowTemplate '", Name, "'")

          End If

      End Set

  End Property


  '-------------------------------------------------------------------------------
  Public Shared ReadOnly LabelDescriptor As BusinessEntityPropertyDescriptor

  <BusinessEntityPropertyDescriptor>
  Public Overrides ReadOnly Property Label As String

  Get
      Return Name
  End Get

End Property


  '-------------------------------------------------------------------------------
  Public Shared ReadOnly ActiveDescriptor As BusinessEntityPropertyDescriptor

  ''' <summary>
  ''' New templates start active; the load query sorts active templates ahead of inactive ones.
  ''' </summary>
  Private m_Active As Boolean = True

  <BusinessEntityPropertyDescriptor(SqlDbType.Bit)>
  Public Property Active As Boolean

      <DebuggerStepThrough>
      Get
          Return m_Active
      End Get

      Set(value As Boolean)

          ' Unlike the kind flags, toggling Active does not re-validate the activities.
          If value <> m_Active Then
              OnPropertyChanging()

              m_Active = value

              OnPropertyChanged(ActiveDescriptor)

          End If

      End Set

  End Property

  '-------------------------------------------------------------------------------
  Public Shared ReadOnly LocationsDescriptor As BusinessEntityPropertyDescriptor

  ''' <summary>
  ''' Stays Nothing until the Locations getter late-loads it. SaveDependencies reads this field
  ''' rather than the property, so a save never triggers the load.
  ''' </summary>
  Private m_Locations As Location.LocationReferenceCollection

  <BusinessEntityPropertyDescriptor(SqlDbType.Bit)>
  Public ReadOnly Property Locations As Location.LocationReferenceCollection

  Get
    ' The first read fetches this template's location references through LateLoadHelper; later
    ' reads return the cached collection.
    EnsureLocationsAreLateLoaded()
    Return m_Locations
  End Get

End Property

''' <summary>
''' Templates answer False here, in CanContractDurationBeAdjusted, in UseBaseline and in
''' CanRecalculateWorkflowStatus, so the base workflow skips those behaviours for templates.
''' </summary>
Protected Overrides ReadOnly Property ContractFriendlyDescriptionUsesActualDates As Boolean
  Get
    Return False
  End Get
End Property

#End Region


#Region "Methods"

  '-------------------------------------------------------------------------------
  Public Overrides Function GetAlias() As String
      Return Me.Name
  End Function

  '-------------------------------------------------------------------------------
  Public Sub AppendJob(job As Job)
      ' Appends a job's activities to this template through the generic base routine, typed for
      ' JobActivity.
      Me.AppendWorkflow(Of JobActivity)(job)
  End Sub

  '-------------------------------------------------------------------------------
  Public Overrides Function AppendWorkflowTemplate(workflowToAppend As WorkflowTemplate,
                                           Optional insertBeforeActivity As WorkflowTemplateActivity = Nothing,
                                           Optional stitchWorkflowOption As CopyActivityStitchingEnum = CopyActivityStitchingEnum.None,
                                           Optional ByRef wereContractDetailsUnableToBeAssigned As Boolean = False,
                                           Optional ByRef didStichWorkflowOptionFail As Boolean = False) _
                                           As Dictionary(Of Guid, WorkflowTemplateActivity)

      ' The base call copies the activities and returns a map from each original activity's key to
      ' its copy. Service links are not included in that copy, so they are rebuilt below.
      Dim basicVersion = MyBase.AppendWorkflowTemplate(workflowToAppend, insertBeforeActivity, stitchWorkflowOption, wereContractDetailsUnableToBeAssigned, didStichWorkflowOptionFail)

      ' Only source activities that have at least one service link need extra work.
      Dim contested = workflowToAppend.Activities.Where(Function(a) a.ServiceLinks.Any)
      For Each originaActivity In contested
          Dim copy As WorkflowTemplateActivity = Nothing
          ' A source activity with no entry in the map is skipped, so its links are not copied.
          If basicVersion.TryGetValue(originaActivity.PrimaryKey, copy) Then
              ' Each link is rebuilt on the copy with the same service, link types, sequence and
              ' gateway flag. Activity points at the copy, so the new links belong to this
              ' template and not to the source.
              copy.ServiceLinks.AddRange(originaActivity.ServiceLinks.Select(Function(l) New WorkflowTemplateActivityServiceLink() With {
                                          .Activity = copy,
                                          .ActivityLinkType = l.ActivityLinkType,
                                          .Sequence = l.Sequence,
                                          .Service = l.Service,
                                          .SynchronisedByGateway = l.SynchronisedByGateway,
                                          .WorkflowLinkType = l.WorkflowLinkType
                                      })
                                  )
          End If
      Next
      Return basicVersion

  End Function

'-------------------------------------------------------------------------------
Public Overrides Function GetWorkflowType() As WorkflowTypeEnum
  Return WorkflowTypeEnum.WorkflowTemplate
End Function

Public Sub UpdateLastUpdatedOnProperties(updatingUser As User)
  ' Audit stamping is skipped during load and reload, so values read from the database are not
  ' overwritten.
  If IsLoading Or IsReloading Then Return
  UpdateLastUpdatedOnProperties(updatingUser.FullName)
End Sub 

''' <summary>
''' When no time is passed, the current local time is used. This matches Load, which converts the
''' stored UTC value to local time.
''' </summary>
Public Sub UpdateLastUpdatedOnProperties(updatingName As String, Optional updatedTime As DateTime? = Nothing)
  If IsLoading Or IsReloading Then Return
  Me.LastUpdatedBy = updatingName
  Me.LastUpdatedOn = If(updatedTime.HasValue, updatedTime.Value, DateTime.Now)
End Sub 

Public Overrides Function CanContractDurationBeAdjusted() As Boolean
  Return False
End Function

''' <summary>
''' The audit stamp is applied after the base has processed the inserted or removed activity. The
''' loading guard inside UpdateLastUpdatedOnProperties keeps bulk loads from stamping.
''' </summary>
Public Overrides Sub ProcessActivityInserted(activity As Activity)
  MyBase.ProcessActivityInserted(activity)
  Me.UpdateLastUpdatedOnProperties(User.CurrentlyLoggedInUser)
End Sub

Public Overrides Sub ProcessActivityRemoved(activity As Activity)
  MyBase.ProcessActivityRemoved(activity)
  Me.UpdateLastUpdatedOnProperties(User.CurrentlyLoggedInUser)
End Sub

Public Overrides Sub ProcessActivityPropertyChanged(activity As Activity, propertyName As String)
  ' The load check comes first, so reloads neither resolve the descriptor nor stamp the template.
  ' They still do not reach the base handler.
  If IsLoading Or IsReloading Then Return
  ' The descriptor is found from the Activity type and the property name. It is then matched
  ' against the tracked template-activity descriptors, so only those property changes mark the
  ' template as updated.
  If WorkflowTemplate.IsActivityPropertyDescriptorTrackedForAuditing(BusinessEntityPropertyDescriptor.GetPropertyDescriptorFromTypeAndPropertyName(GetType(Activity), propertyName)) Then
    Me.UpdateLastUpdatedOnProperties(User.CurrentlyLoggedInUser)
  End If
  MyBase.ProcessActivityPropertyChanged(activity, propertyName)
End Sub

Protected Overrides Function UseBaseline() As Boolean
    Return False
End Function

Protected Overrides Function CanRecalculateWorkflowStatus() As Boolean
      Return False
End Function

Protected Overrides Function GetNewWorkflowActivity() As WorkflowTemplateActivity
  ' New activities are created already pointing at this template.
  Return New WorkflowTemplateActivity With {.Workflow = Me}
End Function

Protected Overrides Function GetNewNonWorkDayCalendar() As NonWorkDayWorkflowCalendar
  ' Templates use a private calendar subclass whose events are never written to the database.
  Return New NonWorkDayWorkflowTemplateCalendar()
End Function

Private Class NonWorkDayWorkflowTemplateCalendar
  Inherits NonWorkDayWorkflowCalendar

  Public Overrides Function GetNewEvent() As NonWorkDayEvent
    Return New NonWorkDayWorkflowTemplateEvent
  End Function
End Class

Private Class NonWorkDayWorkflowTemplateEvent
  Inherits NonWorkDayEvent

  ''' <summary>
  ''' Returning False keeps non-work-day events created under a template calendar out of the
  ''' database when saving.
  ''' </summary>
  Protected Overrides Function ShouldPersistEntityToDatabase() As Boolean
    Return False
  End Function

End Class

''' <summary>
''' The base change notification runs first. The audit stamp is then added only for tracked
''' descriptors, not for the Setting behaviour, and not while loading or reloading.
''' </summary>
Protected Overrides Sub OnPropertyChanged(propertyDescriptor As BusinessEntityPropertyDescriptor, Optional behaviour As PropertyChangeBehaviourEnum = PropertyChangeBehaviourEnum.Normal)
  MyBase.OnPropertyChanged(propertyDescriptor, behaviour)
  ' The three default-template flags and Locations are not in the tracked set, so changing them
  ' does not update LastUpdatedBy or LastUpdatedOn.
  If WorkflowTemplate.IsPropertyDescriptorTrackedForAuditing(propertyDescriptor) And behaviour <> PropertyChangeBehaviourEnum.Setting And Not IsLoading And Not IsReloading Then
    Me.UpdateLastUpdatedOnProperties(User.CurrentlyLoggedInUser)
  End If
End Sub

''' <summary>
''' A shared set that is built on first use and then reused by every template instance.
''' </summary>
Private Shared m_TrackedProperties As HashSet(Of BusinessEntityPropertyDescriptor)
''' <summary>
''' Membership is by descriptor identity in a HashSet, so lookups cost the same however many
''' descriptors are tracked.
''' </summary>
Private Shared Function IsPropertyDescriptorTrackedForAuditing(propertyDescriptor As BusinessEntityPropertyDescriptor) As Boolean
  If m_TrackedProperties Is Nothing Then
    m_TrackedProperties = New HashSet(Of BusinessEntityPropertyDescriptor)({
      WorkflowTemplate.IsContactTemplateDescriptor,
      WorkflowTemplate.IsJobTemplateDescriptor,
      WorkflowTemplate.IsJobVariationTemplateDescriptor,
      WorkflowTemplate.NameDescriptor,
      WorkflowTemplate.ContractCompareToActivityDescriptor,
      Workflow(Of WorkflowTemplateActivity).ContractComparisonActivityDescriptor,
      WorkflowTemplate.ContractDurationFixedDescriptor,
      WorkflowTemplate.ContractEndDateFixedDescriptor,
      WorkflowTemplate.ContractStartDateFixedDescriptor,
      WorkflowTemplate.ContractStartIsOffsetDescriptor,
      WorkflowTemplate.ContractStartOffsetDescriptor,
      WorkflowTemplate.ContractStartUsesTriggerActivitiesDescriptor,
      WorkflowTemplate.LabelDescriptor,
      WorkflowTemplate.ActiveDescriptor,
      WorkflowTemplate.ActivitiesDescriptor
      })
  End If
  Return m_TrackedProperties.Contains(propertyDescriptor)
  End Function

Private Shared m_TrackedActivityProperties As HashSet(Of BusinessEntityPropertyDescriptor)
''' <summary>
''' Lazily builds the shared set of activity descriptors whose changes count as a template update.
''' It covers sequence, assignment, timing, service, provider and predecessor/successor and
''' work-chain links.
''' </summary>
Private Shared Function IsActivityPropertyDescriptorTrackedForAuditing(propertyDescriptor As BusinessEntityPropertyDescriptor) As Boolean
  If m_TrackedActivityProperties Is Nothing Then
    m_TrackedActivityProperties = New HashSet(Of BusinessEntityPropertyDescriptor)({
      WorkflowTemplateActivity.SequenceDescriptor,
      WorkflowTemplateActivity.UserDescriptor,
      WorkflowTemplateActivity.OffsetDescriptor,
      WorkflowTemplateActivity.DurationDescriptor,
      WorkflowTemplateActivity.MilestoneDescriptor,
      WorkflowTemplateActivity.ReforecastBaselinesDescriptor,
      WorkflowTemplateActivity.AutoCarbonCopyUponCompletionDescriptor,
      WorkflowTemplateActivity.ServiceDescriptionFreeTextOverrideDescriptor,
      WorkflowTemplateActivity.ServiceProviderDescriptor,
      WorkflowTemplateActivity.MasterSubBulkChangeableDescriptor,
      WorkflowTemplateActivity.ServiceWorkflowStatusNameDescriptor,
      WorkflowTemplateActivity.ServiceTypeDescriptionDescriptor,
      WorkflowTemplateActivity.ServiceDescriptor,
      WorkflowTemplateActivity.PredecessorsDescriptor,
      WorkflowTemplateActivity.SuccessorsDescriptor,
      WorkflowTemplateActivity.WorkChainDescriptor,
      WorkflowTemplateActivity.WorkChainNextActivityDescriptor,
      WorkflowTemplateActivity.WorkChainPreviousActivityDescriptor
      })
  End If
  Return m_TrackedActivityProperties.Contains(propertyDescriptor)
  End Function

Public Overrides Sub Validate()
  ' The name is checked before the activities so its error, including the uniqueness check, is set
  ' even when activity validation adds its own errors.
  Me.ValidateName()
  Me.Activities.Validate()
End Sub

Public Sub ValidateName()

  ValidateStringProperty(NameDescriptor, Name)

  ' The uniqueness query runs only when the string rules passed and the entity is not loading,
  ' which keeps loads from running one query per template.
  If (Not HasError(NameDescriptor)) AndAlso (Not (IsLoading Or IsReloading)) Then
    If Not IsNameUnique() Then
      SetError(NameDescriptor, String.Format("The {0} is already in use by another Workflow Template.", NameDescriptor.FriendlyName))
      ' SettingWithError tells listeners that the name now carries an error. OnPropertyChanged
      ' does not stamp audit fields for this behaviour, because it is not Setting.
      OnPropertyChanged(NameDescriptor, PropertyChangeBehaviourEnum.SettingWithError)
    End If
  End If

End Sub

Public Const WORKFLOW_TEMPLATE_DATABASE_TABLE As String = "WorkflowTemplate"
''' <summary>
''' The link table that holds one row per template-and-location pair. Its two columns are described
''' by the descriptors below.
''' </summary>
Public Const WORKFLOW_TEMPLATE_LOCATION_DATABASE_TABLE As String = "WorkflowTemplateLocation"
Public Shared ReadOnly WorkflowTemplateLocationWorkflowTemplateIDColumn As BusinessEntityPropertyDescriptor
Public Shared ReadOnly WorkflowTemplateLocationLocationIDColumn As BusinessEntityPropertyDescriptor

Protected Overrides ReadOnly Property DatabaseTableName As String
  Get
    Return WORKFLOW_TEMPLATE_DATABASE_TABLE
  End Get
End Property

''' <summary>
''' The base builder already holds the inherited workflow columns. This adds the template key,
''' marked as the primary key, and the template's own flag and name columns.
''' </summary>
Protected Overrides Function GetSaveBuilder() As SqlBuilder
  Dim builder As SqlBuilder = MyBase.GetSaveBuilder

  builder.AddColumn(WorkflowTemplateIDDescriptor, WorkflowTemplateID).IsPrimaryKeyColumn = True
  builder.AddColumn(ActiveDescriptor, Active)

  builder.AddColumn(IsContactTemplateDescriptor, IsContactTemplate)
  builder.AddColumn(IsJobTemplateDescriptor, IsJobTemplate)
  builder.AddColumn(IsJobVariationTemplateDescriptor, IsJobVariationTemplate)
  builder.AddColumn(IsDefaultContactTemplateDescriptor, IsDefaultContactTemplate)
  builder.AddColumn(IsDefaultJobTemplateDescriptor, IsDefaultJobTemplate)
  builder.AddColumn(IsDefaultJobVariationTemplateDescriptor, IsDefaultJobVariationTemplate)

  builder.AddColumn(NameDescriptor, Name)

  Return builder.GetSelf

End Function

  Protected Overrides Sub FinalizeInitializationOfActivitiesCollection(collection As WorkflowActivityList(Of WorkflowTemplateActivity))

      MyBase.FinalizeInitializationOfActivitiesCollection(collection)

      ' Gives the activity list a readable name.
      collection.Name = "Workflow Template Activities Collection"

  End Sub

  ''' <summary>
  ''' Turns a shallow template into a deep one by loading a deep copy and moving its activities into
  ''' this instance. The template row must still exist in the database.
  ''' </summary>
  Public Sub GoDeep(sqlConn As SqlConnection)
      ' Anything other than Shallow, including an already deep template, returns at once.
      If Not Me.LoadType = LoadTypeEnum.Shallow Then Return

      ' When called from RefreshFromDatabase the entity is already reloading. In that case no
      ' bracket is opened here, so the caller's bracket is not ended early.
      Dim suppressPreSave = Not Me.IsReloading
      If suppressPreSave Then Me.BeginReloadEntity()

      Dim loaded = WorkflowTemplate.Load(New WorkflowTemplateLoadOptions() With {.LoadType = LoadTypeEnum.Deep, .WorkflowTemplateID = Me.WorkflowTemplateID}, sqlConn).FirstOrDefault

      ' Reforecasting and resequencing are suppressed while activities arrive one by one, so
      ' neither runs on a partial list.
      Using Me.Activities.GetReforecastSuppressor
          Using Me.Activities.GetResequenceSuppressor

              ' Activities are added in Sequence order. Each is put in reload state and
              ' re-parented to this template, so the list's references point at Me and not at the
              ' temporary copy.
              For Each loadedActivity In loaded.Activities.OfType(Of WorkflowTemplateActivity).OrderBy(Function(a) a.Sequence)
                  loadedActivity.BeginReloadEntity()
                  Me.Activities.AddFromDataBase(loadedActivity)
                  loadedActivity.WorkflowTemplate = Me
              Next

              Me.Activities.EndLoadEntities()
              ' The temporary copy's list is cleared so the moved activities are held only by this
              ' template.
              loaded.Activities.Clear()

          End Using
      End Using

      ' LoadType is set to Deep before any bracket opened here is closed, so a later GoDeep call
      ' returns at once.
      Me.LoadType = LoadTypeEnum.Deep

      If suppressPreSave Then Me.EndLoadEntity()

  End Sub


  Public Function IsNameUnique() As Boolean

      Dim nameColumn = WorkflowTemplate.NameDescriptor
      Dim workflowTemplateIDColumn = WorkflowTemplate.WorkflowTemplateIDDescriptor

      Dim sb As New Global.System.Text.StringBuilder
      sb.AppendLine("SELECT COUNT(*)")
      ' The built query is "SELECT COUNT(*) WHERE EXISTS (SELECT NULL FROM [WorkflowTemplate]
      ' WHERE <id column> <> @<id column> AND <name column> = @<name column>)". With no FROM on
      ' the outer SELECT it returns one row: 1 if another template already has this name,
      ' otherwise 0.
      sb.Append("WHERE EXISTS (SELECT NULL FROM [").Append(DatabaseTableName).AppendLine("]")
      sb.Append("              WHERE ").Append(workflowTemplateIDColumn.DatabaseColumnName).Append(" <> @").Append(workflowTemplateIDColumn.DatabaseColumnName)
      sb.Append(" AND ").Append(nameColumn.DatabaseColumnName).Append(" = @").Append(nameColumn.DatabaseColumnName).AppendLine(")")

      ' Opens its own connection on each call, independent of any connection or transaction the
      ' caller holds.
      Using sqlConn = Connectivity.GetSqlConnection
          sqlConn.Open()
          Using sqlCmd = New SqlClient.SqlCommand(sb.ToString, sqlConn)

              sqlCmd.Parameters.AddDescriptor(nameColumn).Value = Me.Name
              sqlCmd.Parameters.AddDescriptor(workflowTemplateIDColumn).Value = Me.WorkflowTemplateID
              ' Excluding this template's own ID lets a saved template keep its name. For example,
              ' renaming A to "Roof" when B is named "Roof" returns 1, so the method returns
              ' False.
              Return CInt(sqlCmd.ExecuteScalar) = 0

          End Using
      End Using

  End Function


  Public Sub RefreshFromDatabase(sqlConn As SqlConnection)

      ' A template already marked deleted is not refreshed.
      If Me.PersistenceState = IPersistenceState.PersistenceStateEnum.Deleted Then Exit Sub

      Me.BeginReloadEntity()


      'These are the properties that make sense to refresh - the rest presumably 
      'are managed by the business logic.

      Dim dbItem = WorkflowTemplate.Load(New WorkflowTemplateLoadOptions() With {.WorkflowTemplateID = Me.WorkflowTemplateID}, sqlConn).
                                    FirstOrDefault

      ' A template no longer in the database cancels the reload, so the entity keeps its state.
      If dbItem Is Nothing Then
          Me.CancelLoadEntity()
          Exit Sub
      End If

      ' Setters run while the entity is reloading, so OnPropertyChanged stamps nothing and the
      ' Name setter also renames the internal calendar.
      Me.Name = dbItem.Name
      Me.Active = dbItem.Active

      Me.IsJobTemplate = dbItem.IsJobTemplate
      Me.IsJobVariationTemplate = dbItem.IsJobVariationTemplate
      Me.IsContactTemplate = dbItem.IsContactTemplate

      Me.IsDefaultJobTemplate = dbItem.IsDefaultJobTemplate
      Me.IsDefaultJobVariationTemplate = dbItem.IsDefaultJobVariationTemplate
      Me.IsDefaultContactTemplate = dbItem.IsDefaultContactTemplate

      Me.StartDate = dbItem.StartDate

      ' Activities are dropped because the shallow load above brought none. The cached
      ' contract-start trigger activities are cleared so they are not kept for the removed
      ' activities.
      Me.Activities.Clear()
      Me.m_ContractStartTriggerActivities = Nothing

      ' A deep template is marked shallow so that GoDeep, which acts only on shallow templates,
      ' reloads its activities. It sees IsReloading and so reuses this method's bracket.
      If Me.LoadType = LoadTypeEnum.Deep Then
          Me.LoadType = LoadTypeEnum.Shallow
          GoDeep(sqlConn)
      End If

      ' The audit fields are assigned last, after the activities have been replaced, so they end
      ' up holding the database values.
      Me.LastUpdatedBy = dbItem.LastUpdatedBy
      Me.LastUpdatedOn = dbItem.LastUpdatedOn

      Me.EndLoadEntity()

      EndSaveEntity()

  End Sub

  Public Sub EnsureLocationsAreLateLoaded(Optional sqlConn As SqlConnection = Nothing,
                                          Optional sqlTrans As SqlTransaction = Nothing)

      ' The loader lambda filters locations by this template. The optional connection and
      ' transaction parameters are not passed to the helper.
      LateLoadHelper.EnsureCollectionIsLateLoaded(Of Location, Location.LocationReferenceCollection)(Me,
                                                            Function(conn, trans, token) Location.Load(New LocationLoadOptions() With {.WorkflowTemplateToLoadFor = Me}, conn, trans),
                                                            m_Locations, LocationsDescriptor, OnSiteBusinessEntityBase.Connectivity.GetConnection)

  End Sub


#End Region


  '*******************************************************************************
  ' WorkflowTemplateLoadOptions
  '*******************************************************************************
  Public Class WorkflowTemplateLoadOptions

      ''' <summary>
      ''' A property left as Nothing adds no filter. For example, Active Nothing loads both active
      ''' and inactive templates.
      ''' </summary>
      Public Property Active As Boolean?

      ''' <summary>
      ''' Shallow loads only the template rows. Deep also loads activities, predecessors and service
      ''' links, plus the lookups they need.
      ''' </summary>
      Public Property LoadType As LoadTypeEnum = LoadTypeEnum.Shallow

      Public Property WorkflowTemplateID As Guid?

      Public Property WorkflowType As WorkflowTypeEnum?

  End Class

  Public Shared Function Load(sqlConn As SqlConnection,
                              Optional sqlTrans As SqlTransaction = Nothing) As WorkflowTemplateCollection

      ' Loads every template, shallow, with no filters.
      Return WorkflowTemplate.Load(New WorkflowTemplateLoadOptions, sqlConn, sqlTrans)

  End Function

  '------------------------------------------------------------------------------
  Public Shared Function Load(loadOptions As WorkflowTemplateLoadOptions,
                            sqlConn As SqlConnection,
                            Optional sqlTrans As SqlTransaction = Nothing) As WorkflowTemplateCollection

      Dim collection As New WorkflowTemplateCollection
      Dim dependentServices As IDictionary(Of Guid, Service) = Nothing
      Dim dependentServiceProviders As IDictionary(Of Guid, ServiceProvider) = Nothing
      ' The user index is built only for deep loads, the only case that reads the activity UserID
      ' column.
      Dim dependentUsers = If(loadOptions.LoadType = Workflow.LoadTypeEnum.Deep, User.AllUsers.GuidIndex(), Nothing)

      '' Need to track what workflowTemplates have been loaded so that subelements can link back to the parent property
      Dim workflowTemplates As New Dictionary(Of Guid, WorkflowTemplate)
      ' Maps activity ID to instance, used to resolve work chains, predecessors and service-link
      ' parents across the later result sets.
      Dim workflowActivities As New Dictionary(Of Guid, WorkflowTemplateActivity)

      Using sqlCmd As New SqlClient.SqlCommand

          sqlCmd.Connection = sqlConn
          sqlCmd.Transaction = sqlTrans

          Dim strSql As New StringBuilder(1024)
          ' The filter is evaluated once into a table variable, and every later SELECT joins to
          ' it, so all result sets cover the same templates.
          strSql.AppendLine("DECLARE @FilteredWorkflowTemplates TABLE (WorkflowTemplateID uniqueidentifier NOT NULL)")
          strSql.AppendLine("INSERT @FilteredWorkflowTemplates")
          strSql.AppendLine("SELECT WorkflowTemplateID ")
          strSql.AppendLine("FROM   WorkflowTemplate ")
          ' The always-true condition lets each optional filter below be appended with a leading
          ' AND.
          strSql.AppendLine("WHERE  (1 = 1) ")

          If loadOptions.WorkflowTemplateID.HasValue Then
              strSql.AppendLine("         AND WorkflowTemplateID = @WorkflowTemplateID ")
              sqlCmd.Parameters.AddDescriptor(WorkflowTemplateIDDescriptor).Value = loadOptions.WorkflowTemplateID
          End If

          If loadOptions.Active.HasValue Then
              strSql.AppendLine("         AND Active = @Active ")
              sqlCmd.Parameters.AddDescriptor(WorkflowTemplate.ActiveDescriptor).Value = loadOptions.Active
          End If

          ' Only Job, JobVariation and Contact map to a flag column; any other workflow type adds
          ' no filter.
          If loadOptions.WorkflowType.HasValue Then
              If loadOptions.WorkflowType = WorkflowTypeEnum.Job Then
                  strSql.AppendFormat("         AND {0} = 1 ", WorkflowTemplate.IsJobTemplateDescriptor.DatabaseColumnName).AppendLine()
              ElseIf loadOptions.WorkflowType = WorkflowTypeEnum.JobVariation Then
                  strSql.AppendFormat("         AND {0} = 1 ", WorkflowTemplate.IsJobVariationTemplateDescriptor.DatabaseColumnName).AppendLine()
              ElseIf loadOptions.WorkflowType = WorkflowTypeEnum.Contact Then
                  strSql.AppendFormat("         AND {0} = 1 ", WorkflowTemplate.IsContactTemplateDescriptor.DatabaseColumnName).AppendLine()
              End If
          End If

          strSql.AppendLine(";")

          strSql.AppendLine("SELECT   wt.WorkflowTemplateId, wt.Name, wt.Active, wt.IsContactTemplate, wt.IsJobTemplate, wt.IsJobVariationTemplate, ")
          strSql.AppendLine("         wt.IsDefaultContactTemplate, wt.IsDefaultJobTemplate, wt.IsDefaultJobVariationTemplate, ")
          strSql.AppendLine("         wt.ContractCalculation, wt.ContractStartUsesTriggerActivities, wt.ContractStartIsOffset, wt.ContractStartOffset, ")
          strSql.AppendLine("         wt.ContractCompareToActivity, wt.ContractDurationFixed, wt.ContractExtensionOfTimeAllowanceDays, wt.ContractActiveSections, ")
          strSql.AppendLine("         wt.LastUpdatedOnUTC, wt.LastUpdatedBy ")
          strSql.AppendLine("FROM     WorkflowTemplate wt  ")
          strSql.AppendLine("         INNER JOIN @FilteredWorkflowTemplates fwt ON wt.WorkflowTemplateId = fwt.WorkflowTemplateId ")
          ' Active templates come first, each group sorted by name. The collection keeps this
          ' order because templates are added as they are read.
          strSql.AppendLine("ORDER BY wt.Active DESC, wt.Name ASC ")

          If loadOptions.LoadType = LoadTypeEnum.Deep Then

              strSql.AppendLine(";")
              strSql.AppendLine("SELECT wta.WorkflowTemplateID, wta.ActivityID, wta.Sequence, wta.ServiceID, ")
              strSql.AppendLine("       wta.ServiceProviderID, wta.Offset, wta.Duration, wta.IsContractTrigger, wta.IsContractComparison, ")
              strSql.AppendLine("       wta.Milestone, wta.FreeTextOverride, wta.UserID, wta.ReforecastBaseline, wta.WorkChainPreviousActivityID, wta.MasterSubBulkChangeable, ")
              strSql.AppendLine("       wta.ClientPortalProgressActivity, wta.ClientPortalContractWeight, ")
              strSql.AppendLine("       wta.ShouldWorkChainPropagateBookedStartDate, wta.ShouldWorkChainPropagateCompletionNA, ")
              strSql.AppendLine("       wta.AutoCarbonCopyUponCompletion ")
              strSql.AppendLine("FROM   WorkflowTemplateActivity wta ")
              strSql.AppendLine("       INNER JOIN @FilteredWorkflowTemplates fwt ON wta.WorkflowTemplateId = fwt.WorkflowTemplateId ")
              ' Activities come grouped by template and in Sequence order, so each template's list
              ' is filled in sequence.
              strSql.AppendLine("ORDER BY wta.WorkflowTemplateID, wta.Sequence ")


              strSql.AppendLine(";")
              strSql.AppendLine("SELECT p.ActivityID, p.PredecessorID, p.WorkflowTemplateID ")
              strSql.AppendLine("FROM   <WorkflowTemplateActivityPredecessor> p")
              strSql.AppendLine("       INNER JOIN @FilteredWorkflowTemplates fwt ON p.WorkflowTemplateID = fwt.WorkflowTemplateId ")

              strSql.AppendLine(";")
              ' The placeholders in angle brackets are replaced below with column names taken from
              ' the descriptors.
              strSql.AppendLine("SELECT t.<WorkflowTepmlateActivityServiceLinkID>, t.<Activity>, t.<Service>, t.<ActivityLinkType>, t.<WorkflowLinkType>, t.<Sequence>")
              strSql.AppendLine("FROM <WorkflowTepmlateActivityServiceLinkTable> t")
              strSql.AppendLine("INNER JOIN <WorkflowTemplateActivtyTable> wta ON t.<Activity> = wta.<ActivityID>")
              strSql.AppendLine("INNER JOIN @FilteredWorkflowTemplates fwt ON wta.<WorkflowTemplateID> = fwt.WorkflowTemplateId ")

              ' StringBuilder.Replace rewrites every occurrence in the whole buffer, so one call
              ' covers a placeholder used in several clauses.
              strSql.Replace("<WorkflowTepmlateActivityServiceLinkID>", WorkflowTemplateActivityServiceLink.WorkflowTemplateActivityServiceLinkIDDescriptor.DatabaseColumnName)
              strSql.Replace("<WorkflowTemplateActivityPredecessor>", "WorkflowTemplateActivityPredecessor")
              strSql.Replace("<Activity>", WorkflowTemplateActivityServiceLink.ActivityDescriptor.DatabaseColumnName)
              strSql.Replace("<Service>", WorkflowTemplateActivityServiceLink.ServiceDescriptor.DatabaseColumnName)
              strSql.Replace("<ActivityLinkType>", WorkflowTemplateActivityServiceLink.ActivityLinkTypeDescriptor.DatabaseColumnName)
              strSql.Replace("<WorkflowLinkType>", WorkflowTemplateActivityServiceLink.WorkflowLinkTypeDescriptor.DatabaseColumnName)
              strSql.Replace("<Sequence>", WorkflowTemplateActivityServiceLink.SequenceDescriptor.DatabaseColumnName)
              strSql.Replace("<WorkflowTepmlateActivityServiceLinkTable>", "WorkflowTemplateActivityServiceLink")
              strSql.Replace("<WorkflowTemplateActivtyTable>", "WorkflowTemplateActivity")
              strSql.Replace("<ActivityID>", Activity.ActivityIDDescriptor.DatabaseColumnName)
              strSql.Replace("<WorkflowTemplateID>", WorkflowTemplate.WorkflowTemplateIDDescriptor.DatabaseColumnName)
              strSql.Replace("<WorkflowTemplateActivty>", "WorkflowTemplateActivity")

              strSql.Replace("<Activity>", WorkflowTemplateActivityServiceLink.ActivityDescriptor.DatabaseColumnName)
              strSql.Replace("<ActivityID>", Activity.ActivityIDDescriptor.DatabaseColumnName)
              strSql.Replace("<WorkflowTemplateID>", WorkflowTemplate.WorkflowTemplateIDDescriptor.DatabaseColumnName)

          End If

          sqlCmd.CommandText = strSql.ToString

          ' Services and service providers are loaded into dictionaries before the batch runs,
          ' because activity and link rows are resolved against them while the reader is open.
          If loadOptions.LoadType = LoadTypeEnum.Deep Then
              dependentServices = Service.Load(sqlConn, sqlTrans).ToDictionary(
                  Function(s) s.PrimaryKey
                  )
              ' Providers are filtered by the requested template ID. When WorkflowTemplateID is
              ' Nothing, that value is passed in the filter.
              dependentServiceProviders = ServiceProvider.Load(New ServiceProvider.ServiceProviderDatabaseFilter() With {.WorkflowTemplateID = loadOptions.WorkflowTemplateID},
                                                              sqlConn, sqlTrans).ToDictionary(
                  Function(sp) sp.ServiceProviderID
                  )
          End If

          ' Execute data reader
          Using sqlDR As SqlClient.SqlDataReader = sqlCmd.ExecuteReader

              ' With no template rows, the column ordinals are never looked up and the collection
              ' stays empty.
              If sqlDR.HasRows Then

                  Dim workflowTemplateIDOrdinal = sqlDR.GetOrdinal(WorkflowTemplate.WorkflowTemplateIDDescriptor)
                  Dim nameOrdinal = sqlDR.GetOrdinal(WorkflowTemplate.NameDescriptor)
                  Dim activeOrdinal = sqlDR.GetOrdinal(WorkflowTemplate.ActiveDescriptor)

                  Dim isContactTemplateOrdinal = sqlDR.GetOrdinal(WorkflowTemplate.IsContactTemplateDescriptor)
                  Dim isJobTemplateOrdinal = sqlDR.GetOrdinal(WorkflowTemplate.IsJobTemplateDescriptor)
                  Dim isJobVariationTemplateOrdinal = sqlDR.GetOrdinal(WorkflowTemplate.IsJobVariationTemplateDescriptor)

                  Dim isDefaultContactTemplateOrdinal = sqlDR.GetOrdinal(WorkflowTemplate.IsDefaultContactTemplateDescriptor)
                  Dim isDefaultJobTemplateOrdinal = sqlDR.GetOrdinal(WorkflowTemplate.IsDefaultJobTemplateDescriptor)
                  Dim isDefaultJobVariationTemplateOrdinal = sqlDR.GetOrdinal(WorkflowTemplate.IsDefaultJobVariationTemplateDescriptor)

                  Dim contractCalculationOrdinal = sqlDR.GetOrdinal(Workflow.ContractCalculationDescriptor)
                  Dim contractStartUsesTriggerActivitiesOrdinal = sqlDR.GetOrdinal(WorkflowTemplate.ContractStartUsesTriggerActivitiesDescriptor)

                  Dim contractStartIsOffsetOrdinal = sqlDR.GetOrdinal(WorkflowTemplate.ContractStartIsOffsetDescriptor)
                  Dim contractStartOffsetOrdinal = sqlDR.GetOrdinal(WorkflowTemplate.ContractStartOffsetDescriptor)

                  Dim contractCompareToActivityOrdinal = sqlDR.GetOrdinal(WorkflowTemplate.ContractCompareToActivityDescriptor)
                  Dim contractDurationFixedOrdinal = sqlDR.GetOrdinal(WorkflowTemplate.ContractDurationFixedDescriptor)
                  Dim contractEotAllowanceDaysOrdinal = sqlDR.GetOrdinal(WorkflowTemplate.ContractEotAllowanceDaysDescriptor)
                  Dim contractActiveSectionsOrdinal = sqlDR.GetOrdinal(WorkflowTemplate.ContractActiveSectionsDescriptor)

                  Dim lastUpdatedByOrdinal = sqlDR.GetOrdinal(WorkflowTemplate.LastUpdatedByDescriptor)
                  Dim lastUpdatedOnUtcOrdinal = sqlDR.GetOrdinal(WorkflowTemplate.LastUpdatedOnDescriptor)

                  Dim newWorkflowTemplate As WorkflowTemplate

                  Dim tempLastUpdateOn As Global.System.Nullable(Of Date)

                  Do While sqlDR.Read

                      newWorkflowTemplate = New WorkflowTemplate
                      newWorkflowTemplate.BeginLoadEntity()

                      ' The key is written straight to the base field, since PrimaryKey is
                      ' read-only.
                      newWorkflowTemplate.m_WorkflowID = sqlDR.GetGuid(workflowTemplateIDOrdinal)
                      ' Property setters run inside the load bracket opened just above, so the
                      ' audit guards in OnPropertyChanged and UpdateLastUpdatedOnProperties skip
                      ' stamping.
                      newWorkflowTemplate.Name = sqlDR.GetString(nameOrdinal)
                      newWorkflowTemplate.Active = sqlDR.GetBoolean(activeOrdinal)
                      newWorkflowTemplate.IsContactTemplate = sqlDR.GetBoolean(isContactTemplateOrdinal)
                      newWorkflowTemplate.IsJobTemplate = sqlDR.GetBoolean(isJobTemplateOrdinal)
                      newWorkflowTemplate.IsJobVariationTemplate = sqlDR.GetBoolean(isJobVariationTemplateOrdinal)

                      newWorkflowTemplate.IsDefaultContactTemplate = sqlDR.GetBoolean(isDefaultContactTemplateOrdinal)
                      newWorkflowTemplate.IsDefaultJobTemplate = sqlDR.GetBoolean(isDefaultJobTemplateOrdinal)
                      newWorkflowTemplate.IsDefaultJobVariationTemplate = sqlDR.GetBoolean(isDefaultJobVariationTemplateOrdinal)

                      newWorkflowTemplate.m_ContractCalculation = CType(sqlDR.GetInt32(contractCalculationOrdinal), Workflow.ContractCalculationEnum)
                      newWorkflowTemplate.m_ContractStartUsesTriggerActivities = sqlDR.GetNullableBoolean(contractStartUsesTriggerActivitiesOrdinal)
                      newWorkflowTemplate.m_ContractStartIsOffset = sqlDR.GetNullableBoolean(contractStartIsOffsetOrdinal)
                      newWorkflowTemplate.m_ContractStartOffset = sqlDR.GetNullableInt32(contractStartOffsetOrdinal)

                      newWorkflowTemplate.m_ContractCompareToActivity = sqlDR.GetNullableBoolean(contractCompareToActivityOrdinal)
                      newWorkflowTemplate.m_ContractDurationFixed = sqlDR.GetNullableInt32(contractDurationFixedOrdinal)
                      newWorkflowTemplate.ContractEotAllowanceDays = sqlDR.GetInt32(contractEotAllowanceDaysOrdinal)
                      newWorkflowTemplate.m_ContractActiveSections = CType(sqlDR.GetInt32(contractActiveSectionsOrdinal), Workflow.ContractActiveSectionsEnum)

                      newWorkflowTemplate.m_LastUpdatedBy = sqlDR.GetNullableString(lastUpdatedByOrdinal)
                      tempLastUpdateOn = sqlDR.GetNullableDateTime(lastUpdatedOnUtcOrdinal)
                      ' The stored value is UTC and is kept in local time. A null column leaves
                      ' m_LastUpdatedOn unset.
                      If tempLastUpdateOn IsNot Nothing Then newWorkflowTemplate.m_LastUpdatedOn = tempLastUpdateOn.Value.ToLocalTime

                      newWorkflowTemplate.LoadType = loadOptions.LoadType
                      collection.AddFromDataBase(newWorkflowTemplate)
                      workflowTemplates.Add(newWorkflowTemplate.WorkflowTemplateID, newWorkflowTemplate)
                  Loop

              End If

              If loadOptions.LoadType = LoadTypeEnum.Deep Then

                  ' Moves to the activity result set whether or not the template set had rows. The
                  ' batch always emits four result sets for a deep load.
                  sqlDR.NextResult()

                  If sqlDR.HasRows Then

                      ' Holds each activity's previous work-chain ID until every activity has been
                      ' read, because the previous activity may appear later in the result set.
                      Dim activityWorkChainCache = New Dictionary(Of Activity, Guid)

                      Dim workflowTemplateOrdinal = sqlDR.GetOrdinal(WorkflowTemplateActivity.WorkflowTemplateDescriptor)

                      Dim activityIDOrdinal = sqlDR.GetOrdinal(Activity.ActivityIDDescriptor)
                      Dim sequenceOrdinal = sqlDR.GetOrdinal(WorkflowTemplateActivity.SequenceDescriptor)
                      Dim serviceOrdinal = sqlDR.GetOrdinal(WorkflowTemplateActivity.ServiceDescriptor)
                      Dim serviceProviderOrdinal = sqlDR.GetOrdinal(WorkflowTemplateActivity.ServiceProviderDescriptor)
                      Dim offsetOrdinal = sqlDR.GetOrdinal(WorkflowTemplateActivity.OffsetDescriptor)
                      Dim durationOrdinal = sqlDR.GetOrdinal(WorkflowTemplateActivity.DurationDescriptor)

                      Dim milestoneOrdinal = sqlDR.GetOrdinal(WorkflowTemplateActivity.MilestoneDescriptor)
                      Dim freeTextOverrideOrdinal = sqlDR.GetOrdinal(WorkflowTemplateActivity.ServiceDescriptionFreeTextOverrideDescriptor)
                      Dim userOrdinal = sqlDR.GetOrdinal(WorkflowTemplateActivity.UserDescriptor)
                      Dim reforecastBaselinesOrdinal = sqlDR.GetOrdinal(WorkflowTemplateActivity.ReforecastBaselinesDescriptor)
                      Dim workChainPreviousActivityOrdinal = sqlDR.GetOrdinal(WorkflowTemplateActivity.WorkChainPreviousActivityDescriptor)

                      Dim masterSubBulkChangeableOrdinal = sqlDR.GetOrdinal(WorkflowTemplateActivity.MasterSubBulkChangeableDescriptor)
                      Dim isContractTriggerOrdinal = sqlDR.GetOrdinal(WorkflowTemplateActivity.IsContractTriggerDescriptor)
                      Dim isContractComparisonOrdinal = sqlDR.GetOrdinal(WorkflowTemplateActivity.IsContractComparisonDescriptor)

                      Dim clientPortalContractWeightOrdinal = sqlDR.GetOrdinal(WorkflowTemplateActivity.ClientPortalContractWeightDescriptor)
                      Dim clientPortalProgressActivityOrdinal = sqlDR.GetOrdinal(WorkflowTemplateActivity.ClientPortalProgressActivityDescriptor)

                      Dim shouldWorkChainPropagateBookedStartDateOrdinal = sqlDR.GetOrdinal(WorkflowTemplateActivity.ShouldWorkChainPropagateBookedStartDateDescriptor)
                      Dim shouldWorkChainPropagateCompletionNAOrdinal = sqlDR.GetOrdinal(WorkflowTemplateActivity.ShouldWorkChainPropagateCompletionNADescriptor)

                      Dim autoCarbonCopyUponCompletionOrdinal = sqlDR.GetOrdinal(WorkflowTemplateActivity.AutoCarbonCopyUponCompletionDescriptor)

                      Dim newWorkflowTemplateActivity As WorkflowTemplateActivity

                      Do While sqlDR.Read

                          Dim parentWorkflowTemplate As WorkflowTemplate = Nothing
                          ' Only rows whose template was loaded above create an activity.
                          If workflowTemplates.TryGetValue(sqlDR.GetGuid(workflowTemplateOrdinal), parentWorkflowTemplate) Then
                              newWorkflowTemplateActivity = New WorkflowTemplateActivity
                              newWorkflowTemplateActivity.BeginLoadEntity()

                              newWorkflowTemplateActivity.m_ActivityID = sqlDR.GetGuid(activityIDOrdinal)
                              ' The service is read with the dictionary indexer, so a service ID
                              ' not among the loaded services throws KeyNotFoundException and
                              ' stops the load.
                              newWorkflowTemplateActivity.Service = dependentServices(sqlDR.GetGuid(serviceOrdinal))
                              newWorkflowTemplateActivity.Sequence = sqlDR.GetInt32(sequenceOrdinal)
                              newWorkflowTemplateActivity.Offset = sqlDR.GetInt32(offsetOrdinal)
                              newWorkflowTemplateActivity.Duration = sqlDR.GetInt32(durationOrdinal)

                              newWorkflowTemplateActivity.Milestone = sqlDR.GetBoolean(milestoneOrdinal)
                              newWorkflowTemplateActivity.ServiceDescriptionFreeTextOverride = sqlDR.GetString(freeTextOverrideOrdinal, Nothing)
                              ' Passing a property ByRef makes VB write TryGetValue's result back
                              ' into it, so an unmatched provider or user ID sets the property to
                              ' Nothing.
                              dependentServiceProviders.TryGetValue(sqlDR.GetGuid(serviceProviderOrdinal, Guid.Empty), newWorkflowTemplateActivity.ServiceProvider)
                              dependentUsers.TryGetValue(sqlDR.GetGuid(userOrdinal, Guid.Empty), newWorkflowTemplateActivity.User)
                              newWorkflowTemplateActivity.ReforecastBaselines = sqlDR.GetBoolean(reforecastBaselinesOrdinal, False)
                              newWorkflowTemplateActivity.MasterSubBulkChangeable = sqlDR.GetBoolean(masterSubBulkChangeableOrdinal)
                              newWorkflowTemplateActivity.IsContractTrigger = sqlDR.GetBoolean(isContractTriggerOrdinal)
                              newWorkflowTemplateActivity.IsContractComparison = sqlDR.GetBoolean(isContractComparisonOrdinal)
                              newWorkflowTemplateActivity.ClientPortalContractWeight = sqlDR.GetNullableInt32(clientPortalContractWeightOrdinal)
                              newWorkflowTemplateActivity.ClientPortalProgressActivity = sqlDR.GetNullableBoolean(clientPortalProgressActivityOrdinal)
                              newWorkflowTemplateActivity.ShouldWorkChainPropagateBookedStartDate = sqlDR.GetBoolean(shouldWorkChainPropagateBookedStartDateOrdinal)
                              newWorkflowTemplateActivity.ShouldWorkChainPropagateCompletionNA = sqlDR.GetBoolean(shouldWorkChainPropagateCompletionNAOrdinal)
                              newWorkflowTemplateActivity.AutoCarbonCopyUponCompletion = sqlDR.GetBoolean(autoCarbonCopyUponCompletionOrdinal)

                              ' Only activities with a non-null previous-activity column are
                              ' queued for chain resolution.
                              If Not sqlDR.IsDBNull(workChainPreviousActivityOrdinal) Then activityWorkChainCache.Add(newWorkflowTemplateActivity, sqlDR.GetGuid(workChainPreviousActivityOrdinal))

                              parentWorkflowTemplate.Activities.AddFromDataBase(newWorkflowTemplateActivity)
                              workflowActivities.Add(newWorkflowTemplateActivity.PrimaryKey, newWorkflowTemplateActivity)

                          End If

                      Loop

                      ' Once all activities exist, each cached ID is resolved. If the ID is not
                      ' among the loaded activities, TryGetValue leaves chain as Nothing and the
                      ' link is cleared.
                      For Each chainEntry In activityWorkChainCache

                          Dim chain As WorkflowTemplateActivity = Nothing
                          workflowActivities.TryGetValue(chainEntry.Value, chain)
                          chainEntry.Key.WorkChainPreviousActivity = chain

                      Next

                      activityWorkChainCache.Clear()

                  End If

                  ' Predecessor rows are linked only when both the activity and its predecessor
                  ' were loaded. Rows that point elsewhere are ignored.
                  sqlDR.NextResult()
                  If sqlDR.HasRows Then
                      Dim currentActivityIDOrdinal = sqlDR.GetOrdinal("ActivityID")
                      Dim predecessorIDOrdinal = sqlDR.GetOrdinal("PredecessorID")

                      Dim currentActivity As WorkflowTemplateActivity = Nothing
                      Dim predecessor As WorkflowTemplateActivity = Nothing

                      Do While sqlDR.Read
                          If workflowActivities.TryGetValue(sqlDR.GetGuid(currentActivityIDOrdinal), currentActivity) AndAlso
                              workflowActivities.TryGetValue(sqlDR.GetGuid(predecessorIDOrdinal), predecessor) Then

                              currentActivity.AddPredecessorFromDatabase(predecessor)

                          End If
                      Loop
                  End If

                  sqlDR.NextResult()
                  If sqlDR.HasRows Then
                      Dim workflowTemplateActivityServiceLinkIDOrdinal = sqlDR.GetOrdinal(WorkflowTemplateActivityServiceLink.WorkflowTemplateActivityServiceLinkIDDescriptor)
                      Dim activityOrdinal = sqlDR.GetOrdinal(WorkflowTemplateActivityServiceLink.ActivityDescriptor)
                      Dim serviceIdOrdinal = sqlDR.GetOrdinal(WorkflowTemplateActivityServiceLink.ServiceDescriptor)
                      Dim activityLinkTypeOrdinal = sqlDR.GetOrdinal(WorkflowTemplateActivityServiceLink.ActivityLinkTypeDescriptor)
                      Dim workflowLinkTypeOrdinal = sqlDR.GetOrdinal(WorkflowTemplateActivityServiceLink.WorkflowLinkTypeDescriptor)
                      Dim sequenceIOrdinal = sqlDR.GetOrdinal(WorkflowTemplateActivityServiceLink.SequenceDescriptor)

                      Do While sqlDR.Read
                          ' Each link is created with its stored ID and put into load state before
                          ' its fields are filled.
                          Dim newLink = New WorkflowTemplateActivityServiceLink(sqlDR.GetGuid(workflowTemplateActivityServiceLinkIDOrdinal))
                          newLink.BeginLoadEntity()
                          ' Both lookups write their results back into the link's properties. The
                          ' link is attached to its activity only when both the activity and the
                          ' service were found.
                          Dim parentExists = workflowActivities.TryGetValue(sqlDR.GetGuid(activityOrdinal), newLink.Activity)
                          Dim serviceExists = dependentServices.TryGetValue(sqlDR.GetGuid(serviceIdOrdinal), newLink.Service)

                          If parentExists = True And serviceExists = True Then
                              newLink.Activity.ServiceLinks.Add(newLink)
                          End If

                          ' The link types and sequence are assigned after the link has been
                          ' added, while it is still in load state.
                          newLink.ActivityLinkType = CType(sqlDR.GetInt32(activityLinkTypeOrdinal), WorkflowTemplateActivityServiceLink.ActivityLinkTypeEnum)
                          newLink.WorkflowLinkType = CType(sqlDR.GetInt32(workflowLinkTypeOrdinal), WorkflowTemplateActivityServiceLink.WorkflowLinkTypeEnum)
                          newLink.Sequence = sqlDR.GetInt32(sequenceIOrdinal)
                      Loop
                  End If
              End If
          End Using

          ' Called once every result set has been read and all activities, predecessors and links
          ' have been attached.
          collection.EndLoadEntities()

      End Using

      Return collection

  End Function

  '------------------------------------------------------------------------------
  Protected Overrides Function SaveDeleted(ByVal sqlConn As SqlConnection, _
                                          Optional ByVal sqlTrans As SqlTransaction = Nothing) As Integer

      Dim rowsAffected As Integer = 0

      ' The location link rows are deleted first, before the base class deletes the template
      ' itself.
      Using sqlCmd As New SqlClient.SqlCommand

          sqlCmd.Connection = sqlConn
          sqlCmd.Transaction = sqlTrans

          '----------
          'Workflow Template Location - need to delete links first
          sqlCmd.CommandText = String.Format("DELETE FROM {0} WHERE {1} = @Param", WORKFLOW_TEMPLATE_LOCATION_DATABASE_TABLE, WorkflowTemplateLocationWorkflowTemplateIDColumn.DatabaseColumnName)
          ' WorkflowTemplateID is passed as a parameter rather than concatenated into the SQL
          ' text.
          sqlCmd.Parameters.AddWithValue("@Param", WorkflowTemplateID)
          rowsAffected += sqlCmd.ExecuteNonQuery

      End Using

      ' The returned count is the location rows plus whatever the base delete reports.
      rowsAffected += MyBase.SaveDeleted(sqlConn, sqlTrans)

      ' Logged only after the base delete has returned.
      LogFile.EnterInformation("WorkflowTemplate.SaveDeleted", "WorkflowTemplate '" & Me.Label & "' has been removed from the database")

      Return rowsAffected

  End Function

  Protected Overrides Function SaveDependencies(ByVal sqlConn As SqlConnection, _
                                              Optional ByVal sqlTrans As SqlTransaction = Nothing) As Integer

      Dim rowsAffected = MyBase.SaveDependencies(sqlConn, sqlTrans)

      '----------
      'Workflow Template Location
      If Not m_Locations Is Nothing Then
          ' New location links are inserted, then removed ones are deleted. The rows affected by
          ' each call are added to the total.
          rowsAffected += Me.Locations.InsertBucket.Sum(Function(x) Me.SaveCreatedLocationReference(x, sqlConn, sqlTrans))
          rowsAffected += Me.Locations.DeleteBucket.Sum(Function(x) Me.SaveDeletedLocationReference(x, sqlConn, sqlTrans))
      End If

      Return rowsAffected

  End Function

  ''' <summary>
  ''' Both helpers pass the link table, its two column names and the descriptor's EditableOffline
  ''' flag to the shared Location routines, keyed by this template's ID.
  ''' </summary>
  Private Function SaveDeletedLocationReference(deletedLocation As Location, sqlConn As SqlConnection, Optional sqlTrans As SqlTransaction = Nothing) As Integer
      Return Location.SaveDeletedReference(deletedLocation,
                                           Me.WorkflowTemplateID,
                                           WORKFLOW_TEMPLATE_LOCATION_DATABASE_TABLE,
                                           WorkflowTemplateLocationWorkflowTemplateIDColumn.DatabaseColumnName,
                                           WorkflowTemplateLocationLocationIDColumn.DatabaseColumnName,
                                           LocationsDescriptor.EditableOffline,
                                           sqlConn, sqlTrans)
  End Function

  Private Function SaveCreatedLocationReference(createdLocation As Location, sqlConn As SqlConnection, Optional sqlTrans As SqlTransaction = Nothing) As Integer
      Return Location.SaveCreatedReferenace(createdLocation,
                                                 Me.WorkflowTemplateID,
                                                 WORKFLOW_TEMPLATE_LOCATION_DATABASE_TABLE,
                                                 WorkflowTemplateLocationWorkflowTemplateIDColumn.DatabaseColumnName,
                                                 WorkflowTemplateLocationLocationIDColumn.DatabaseColumnName,
                                                 LocationsDescriptor.EditableOffline,
                                                 sqlConn, sqlTrans)
  End Function

  ''' <summary>
  ''' Shadows the workflow version for this class. For full-text search it adds the contract
  ''' calculation and start settings. For every intent it adds EOT allowance, active sections and
  ''' the audit fields. Anything else falls back to Workflow.
  ''' </summary>
  Protected Overloads Shared Function IsPropertyUsedInClass(propertyDescriptor As BusinessEntityPropertyDescriptor, intent As IsPropertyUsedIntentEnum) As Boolean

      If intent = IsPropertyUsedIntentEnum.SqlFullTextSearchInclusion Then

          ' These contract descriptors count only for full-text search; for any other intent they
          ' go to the Workflow check.
          If propertyDescriptor Is Workflow.ContractCalculationDescriptor Then Return True
          If propertyDescriptor Is Workflow.ContractDurationFixedDescriptor Then Return True
          If propertyDescriptor Is Workflow.ContractStartUsesTriggerActivitiesDescriptor Then Return True
          If propertyDescriptor Is Workflow.ContractStartIsOffsetDescriptor Then Return True
          If propertyDescriptor Is Workflow.ContractStartOffsetDescriptor Then Return True
          If propertyDescriptor Is Workflow.ContractCompareToActivityDescriptor Then Return True

      End If

      If propertyDescriptor Is Workflow.ContractEotAllowanceDaysDescriptor Then Return True

  If propertyDescriptor Is Workflow.ContractActiveSectionsDescriptor Then Return True

  If propertyDescriptor Is OnSiteBusinessEntityBaseWithSavePattern.LastUpdatedByDescriptor Then Return True
  If propertyDescriptor Is OnSiteBusinessEntityBaseWithSavePattern.LastUpdatedOnDescriptor Then Return True

  Return Workflow.IsPropertyUsedInClass(propertyDescriptor, intent)

End Function

''' <summary>
''' Requests for audit-friendly fields are not relevant when the permission being checked is the
''' template audit permission, so that permission does not apply to them.
''' </summary>
Protected Overrides Function IsPermissionRelevant(permissionAssister As PermissionAssister) As Boolean

  If MyBase.IsPermissionRelevant(permissionAssister) = False Then
    Return False
  End If

  If permissionAssister.PermissionRequest.HasFlag(PermissionRequestEnum.AuditFriendlyFields) Then
    If permissionAssister.PermissionIs(PermissionCodeEnum.WorkflowTemplateAudit) Then
      Return False
    End If
  End If

  Return True

End Function

''' <summary>
''' For property writes, each default flag requires its kind flag. IsDefaultJobTemplate cannot
''' become True while IsJobTemplate is False, and IsJobTemplate cannot become False while
''' IsDefaultJobTemplate is True. The contact and job-variation pairs follow the same rule.
''' </summary>
Protected Overrides Function IsBusinessRuleCompliant(permissionAssister As PermissionAssister) As Boolean

  If MyBase.IsBusinessRuleCompliant(permissionAssister) = False Then Return False

  If permissionAssister.PermissionRequest = PermissionRequestEnum.WriteProperty Then

    ' A WriteProperty request is cast directly to PropertyPermissionAssister to read the proposed
    ' value, so another assister type here throws InvalidCastException.
    Dim propertyAssister = DirectCast(permissionAssister, PropertyPermissionAssister)

    ' Example: a contact template with IsContactTemplate False asking to set
    ' IsDefaultContactTemplate to True is refused. Once the kind flag is True, the same request
    ' passes this line.
    If permissionAssister.Name = WorkflowTemplate.IsDefaultContactTemplateDescriptor.Name AndAlso CBool(propertyAssister.Value) = True AndAlso IsContactTemplate = False Then Return False
    If permissionAssister.Name = WorkflowTemplate.IsContactTemplateDescriptor.Name AndAlso CBool(propertyAssister.Value) = False AndAlso IsDefaultContactTemplate = True Then Return False

    If permissionAssister.Name = WorkflowTemplate.IsDefaultJobTemplateDescriptor.Name AndAlso CBool(propertyAssister.Value) = True AndAlso IsJobTemplate = False Then Return False
    If permissionAssister.Name = WorkflowTemplate.IsJobTemplateDescriptor.Name AndAlso CBool(propertyAssister.Value) = False AndAlso IsDefaultJobTemplate = True Then Return False

    If permissionAssister.Name = WorkflowTemplate.IsDefaultJobVariationTemplateDescriptor.Name AndAlso CBool(propertyAssister.Value) = True AndAlso IsJobVariationTemplate = False Then Return False
    If permissionAssister.Name = WorkflowTemplate.IsJobVariationTemplateDescriptor.Name AndAlso CBool(propertyAssister.Value) = False AndAlso IsDefaultJobVariationTemplate = True Then Return False

  End If

  ' Any request that passes the base and pair checks is compliant only while connectivity reports
  ' online, so every change is blocked offline.
  Return OnSiteBusinessEntityBase.Connectivity.IsOnline

End Function

End Class
