' Represents a workflow owned by a person contact, specializing the contact workflow base with its
' own tables, document container settings, activity type, permission routing and batch loading.
' The batch Load fills a filter table from the load options and builds a load builder that
' resolves status and person from preloaded dictionaries. It can chain a PersonActivity load and a
' reference load whose start links are linked afterwards, then calls EndLoadEntity on every
' workflow. Permission checks have two layers: the nested assister maps document requests to
' person-workflow codes, while IsPermissionRelevant and IsBusinessRuleCompliant gate requests on
' salesperson rules, converted-to-job status and offline connectivity.
Imports System.Collections.Concurrent
Imports System.Data.SqlClient
Imports FenvoRix.Foundation

<ClassPermissionToken(PermissionCodeEnum.PersonMaintenanceViewWorkflow),
ClassPermissionToken(PermissionCodeEnum.PersonMaintenanceViewOtherSalespersonPersonWorkflow),
ClassPermissionToken(PermissionCodeEnum.PersonMaintenanceViewWorkflowSalesperson),
ClassPermissionToken(PermissionCodeEnum.PersonMaintenanceCreateOtherSalespersonPersonWorkflow),
ClassPermissionToken(PermissionCodeEnum.PersonMaintenanceCreateWorkflow)>
Public Class PersonWorkflow
  Inherits ContactWorkflow

#Region "Properties"

  ''' <summary>
  ''' Table holding this workflow's custom control values, returned by
  ''' CustomControlValueDatabaseTable.
  ''' </summary>
  Public Const PERSON_WORKFLOW_CUSTOM_CONTROL_VALUE_TABLE As String = "PersonWorkflowCustomControlValue"
  ''' <summary>
  ''' Main table name, used both by DatabaseTableName for saves and by GetLoadBuilder for loads.
  ''' </summary>
  Public Const PERSON_WORKFLOW_DATABASE_TABLE As String = "PersonWorkflow"

#End Region

#Region "Properties"

  ''' <summary>
  ''' Descriptor for the Person property, mapped to the PersonID column; the load reads the owner
  ''' through it and the save writes Person.PersonID through it.
  ''' </summary>
  Public Shared ReadOnly PersonDescriptor As BusinessEntityPropertyDescriptor = BusinessEntityPropertyDescriptor.GetPropertyDescriptor(Of PersonWorkflow, Person)(Function(pw As PersonWorkflow) pw.Person)

  ''' <summary>
  ''' The constructor is private, so instances come only from GetNewPersonWorkflow or the load
  ''' builder's entity factory.
  ''' </summary>
  Private Sub New()
  End Sub

  ''' <summary>
  ''' Person which the workflow belongs to
  ''' </summary>
  <BusinessEntityPropertyDescriptor(SqlDbType.UniqueIdentifier, DatabaseColumnName:="PersonID")>
  Public ReadOnly Property Person As Person
    Get
      ' The person is stored as the base owning contact, set either by GetNewPersonWorkflow or by
      ' the PersonDescriptor column during load.
      Return OwningContact
    End Get
  End Property

  Public Overrides ReadOnly Property CustomControlValueDatabaseTable As String
    Get
      Return PERSON_WORKFLOW_CUSTOM_CONTROL_VALUE_TABLE
    End Get
  End Property

  Public Overrides ReadOnly Property DocumentContainerDescription As String
    Get
      ' Person and Address must both be set, as their members are read without a null check.
      Return "Documents for Person Workflow [" & Person.FullName & " - " & Name & " - " & Address.SingleLineAddress & "]"
    End Get
  End Property

  Public Overrides ReadOnly Property DocumentContainerPrefix As String
    Get
      Return "PW"
    End Get
  End Property

  Public Overrides ReadOnly Property DocumentReferenceTable As String
    Get
      Return "PersonWorkflowDocument"
    End Get
  End Property

#End Region

#Region "Methods"

  Public Overrides Function GetPermissionAssister() As IDocumentContainer.DocumentPermissionAssister
    ' The assister keeps this workflow so its document rules can read the current workflow status.
    Return New PersonWorkflowDocumentPermissionAssister(Me)
  End Function
  Public Overrides Function GetDocumentDirectory() As String
    ' Documents live in the owning person's directory, so every workflow of one person shares that
    ' directory.
    Return Person.GetDocumentDirectory()
  End Function
  ''' <summary>
  ''' Types accepted as inputs for single-use workflow functions.
  ''' </summary>
  Public Shared Function GetValidFunctionInputTypes() As IEnumerable(Of Type)
    Return New Type() {
      GetType(Person),
      GetType(PersonWorkflow),
      GetType(IEnumerable(Of PersonActivity)),
      GetType(NonWorkDayWorkflowCalendar),
      GetType(Service)}
  End Function
  ''' <summary>
  ''' PersonActivity is the only type accepted for multiple-use functions.
  ''' </summary>
  Public Shared Function GetValidMultipleUseFunctionInputTypes() As IEnumerable(Of Type)
    Return New Type() {GetType(PersonActivity)}
  End Function

  Public Overrides Function GetExecutiveReportColumnObjects() As IEnumerable(Of Object)
    ' Base report columns come first and the person is appended as the last column.
    Dim columnObjects As List(Of Object) = MyBase.GetExecutiveReportColumnObjects().ToList()
    columnObjects.Add(Person)
    Return columnObjects
  End Function

  ''' <summary>
  ''' Implements IDocumentContainer.DocumentPermissionAssister
  ''' </summary>
  Protected Class PersonWorkflowDocumentPermissionAssister
    Inherits IDocumentContainer.DocumentPermissionAssister

    ''' <summary>
    ''' Workflow whose status decides whether document requests are allowed in
    ''' IsBusinessRuleCompliant.
    ''' </summary>
    Private m_ContactWorkflow As ContactWorkflow

    Public Sub New(contactWorkflow As ContactWorkflow)
      m_ContactWorkflow = contactWorkflow
    End Sub

    ''' <summary>
    ''' A code from the base class always wins; otherwise the request flags are tested in order
    ''' Create, ReadAll, Modify, Function, and the first name match returns. Example: a ReadAll plus
    ''' Modify request on the historic file name returns the file access code before the Modify
    ''' block is reached.
    ''' </summary>
    Public Overrides Function GetPermissionCode(permissionAssister As PermissionAssister) As PermissionCodeEnum?

      Dim permissionCode As PermissionCodeEnum? = MyBase.GetPermissionCode(permissionAssister)

      If permissionCode.HasValue Then
        Return permissionCode
      ElseIf permissionAssister.PermissionRequest.HasFlag(PermissionRequestEnum.Create) AndAlso
        permissionAssister.Name = IDocumentContainer.DocumentPermissionAssister.s_DocumentName Then
        ' Create only maps here for the document itself; a Create request on another name falls
        ' through to the flag blocks below.
        Return PermissionCodeEnum.PersonWorkflowCreateDocument
      Else

        If permissionAssister.PermissionRequest.HasFlag(PermissionRequestEnum.ReadAll) Then

          If permissionAssister.Name = IDocumentContainer.DocumentPermissionAssister.s_DocumentName Then
            Return PermissionCodeEnum.PersonWorkflowViewDocument
          ElseIf permissionAssister.Name = IDocumentContainer.DocumentPermissionAssister.s_DocumentHistoricFileName Then
            Return PermissionCodeEnum.PersonWorkflowDocumentFileAccess
          End If

        End If

        If permissionAssister.PermissionRequest.HasFlag(PermissionRequestEnum.Modify) Then

          If permissionAssister.Name = Document.AvailableOfflineDescriptor.Name Then
            Return PermissionCodeEnum.PersonWorkflowDocumentAvailabilityOffline
          ElseIf permissionAssister.Name = Document.DocumentTypeDescriptor.Name Then
            Return PermissionCodeEnum.PersonWorkflowChangeDocumentType
          ElseIf permissionAssister.Name = DocumentHistoricFile.VersionDescriptor.Name Then
            Return PermissionCodeEnum.PersonWorkflowDocumentFileModifyVersion
          ElseIf permissionAssister.Name = DocumentHistoricFile.NoteDescriptor.Name Then
            Return PermissionCodeEnum.PersonWorkflowDocumentFileModifyNote
          ElseIf String.Equals(permissionAssister.Name, Document.DescriptionDescriptor.Name) Then
            Return PermissionCodeEnum.PersonWorkflowModifyDocumentDescription
          End If

        End If

        If permissionAssister.PermissionRequest.HasFlag(PermissionRequestEnum.Function) Then

          If permissionAssister.Name = IDocumentContainer.DocumentPermissionAssister.s_DocumentTemplate_GenerateDocumentDescriptor.Name Then
            Return PermissionCodeEnum.PersonWorkflowCreateDocumentFromDocumentTemplate
          ElseIf String.Equals(permissionAssister.Name, IDocumentContainer.DocumentPermissionAssister.s_Unversion) Then
            Return PermissionCodeEnum.PersonWorkflowUnversionDocument
          End If

        End If

        ' Nothing means no person-workflow code applies to this request.
        Return Nothing

      End If

    End Function

    ''' <summary>
    ''' On a converted-to-job workflow every request is refused unless it carries the Lock or
    ''' Archive flag. Example: plain Modify returns False, while Modify combined with Lock makes the
    ''' inner condition False and returns True.
    ''' </summary>
    Public Overrides Function IsBusinessRuleCompliant(permissionAssister As PermissionAssister) As Boolean

      If Not MyBase.IsBusinessRuleCompliant(permissionAssister) Then
        Return False
      ElseIf Object.Equals(m_ContactWorkflow.WorkflowStatus, ContactWorkflowStatus.GetConvertedToJobWorkflowStatus) _
        AndAlso (Not permissionAssister.PermissionRequest.HasFlag(PermissionRequestEnum.Lock) _
        And Not permissionAssister.PermissionRequest.HasFlag(PermissionRequestEnum.Archive)) Then
        Return False
      Else
        Return True
      End If

    End Function

  End Class

#End Region

#Region "Get New Workflow"

  ''' <summary>
  ''' Get a new person workflow
  ''' </summary>
  Public Shared Function GetNewPersonWorkflow(person As Person) As PersonWorkflow
    ' Only the owning contact is set here; everything else keeps its default value.
    Return New PersonWorkflow() With {.m_OwningContact = person}
  End Function

  Public Overrides Function GetAlias() As String

    ' The alias is simply the workflow name.
    Return Name

  End Function

  Protected Overrides Function GetNewNonWorkDayCalendar() As NonWorkDayWorkflowCalendar

    Return New NonWorkDayContactCalendar

  End Function

  Protected Overrides Function GetNewWorkflowActivity() As ContactActivity
    ' Each new activity is created already pointing back to this workflow.
    Return New PersonActivity With {.Workflow = Me}
  End Function

#End Region

#Region "IWorkflow"

  ''' <summary>
  ''' Recalculation stops once every activity is complete; since All returns True for an empty
  ''' collection, a workflow with no activities cannot recalculate either.
  ''' </summary>
  Protected Overrides Function CanRecalculateWorkflowStatus() As Boolean
    If Not MyBase.CanRecalculateWorkflowStatus Then
      Return False
    ElseIf Activities.All(Function(a) a.IsComplete) Then
      Return False
    Else
      Return True
    End If
  End Function

  ''' <summary>
  ''' Falls back to the default contact status when the base class gives no automatic status.
  ''' </summary>
  Protected Overrides Function GetAutomaticWorkflowStatus() As WorkflowStatus
    Dim automaticStatus As WorkflowStatus = MyBase.GetAutomaticWorkflowStatus()
    If automaticStatus IsNot Nothing Then
      Return automaticStatus
    Else
      Return ContactWorkflowStatus.GetDefaultContactWorkflowStatus()
    End If
  End Function

#End Region

#Region "Save / Load"

  Protected Overrides ReadOnly Property DatabaseTableName As String
    Get
      Return PERSON_WORKFLOW_DATABASE_TABLE
    End Get
  End Property

  ''' <summary>
  ''' Loads only this workflow's activities and leaves EndLoadData to the caller by passing
  ''' ShouldCallEndLoadData as False.
  ''' </summary>
  Protected Overrides Function GetLateLoadedActivities(sqlConn As SqlConnection, sqlTrans As SqlTransaction) As IEnumerable(Of ContactActivity)

    Return PersonActivity.Load(New PersonActivityLoadOptions With {
      .ContactWorkflow = Me,
      .ShouldCallEndLoadData = False}, sqlConn, sqlTrans)

  End Function

  ''' <summary>
  ''' Shadows the base load builder. Status and owner are looked up in dictionaries, so every status
  ''' ID and PersonID returned by the query must be a key, or the indexer throws
  ''' KeyNotFoundException.
  ''' </summary>
  Public Shared Shadows Function GetLoadBuilder(personDictionary As IDictionary(Of Guid, Person), sqlConn As SqlConnection, Optional sqlTrans As SqlTransaction = Nothing) As SqlLoadBuilderWithContext(Of PersonWorkflow)

    ' All contact workflow statuses are read once per call; duplicate primary keys would make
    ' ToDictionary throw.
    Dim contactWorkflowStatusDictionary As Dictionary(Of Guid, ContactWorkflowStatus) = (From cws In ContactWorkflowStatus.Load(sqlConn, sqlTrans) Select cws).ToDictionary(Function(cws) cws.PrimaryKey)

    Dim loadBuilder As SqlLoadBuilderWithContext(Of PersonWorkflow) = ContactWorkflow.GetLoadBuilder(Of PersonWorkflow)()
    loadBuilder.DatabaseTable = PERSON_WORKFLOW_DATABASE_TABLE

    'Create the PersonWorkflow
    With loadBuilder.GetAndSetEntityFactory(Of Guid)(Function() New PersonWorkflow, False)

      'Load the data key from the database
      .AddDataKeyElement(Of Guid)(ContactWorkflow.WorkflowIDDescriptor, Sub(dataKey, valueFromDatabase) dataKey.Element1 = valueFromDatabase)

    End With

    'Set the other properties from the database
    loadBuilder.AddColumn(Of Guid, PersonWorkflow)(Workflow.WorkflowStatusDescriptor, Sub(pw, valueFromDatabase) pw.m_WorkflowStatus = contactWorkflowStatusDictionary(valueFromDatabase))
    ' personDictionary must contain every PersonID the query returns.
    loadBuilder.AddColumn(Of Guid, PersonWorkflow)(PersonDescriptor, Sub(pw, valueFromDatabase) pw.m_OwningContact = personDictionary(valueFromDatabase))

    Return loadBuilder.GetSelf

  End Function

  ''' <summary>
  ''' Extends the base save with the PersonID column and, for a newly created record only, queues an
  ''' offline sync log insert to run before the save.
  ''' </summary>
  Protected Overrides Function GetSaveBuilder() As SqlBuilder

    Dim saveBuilder As SqlBuilder = MyBase.GetSaveBuilder()

    saveBuilder.AddColumn(PersonDescriptor, Person.PersonID)

    If PersistenceState = IPersistenceState.PersistenceStateEnum.Created Then
      saveBuilder.AddPreSaveFunction(Function(sqlConn, sqlTrans) OfflineSyncLog.Insert(Me, OfflineSyncLog.ActionEnum.Insert, sqlConn, sqlTrans))
    End If

    Return saveBuilder.GetSelf

  End Function

#Region "Batch Load"

  ''' <summary>
  ''' Everything from the builder to the reference load runs inside the Using, so the filter table
  ''' exists for each join; EndLoadEntity runs after it is disposed.
  ''' </summary>
  Public Shared Function Load(loadOptions As PersonWorkflowLoadOptions, sqlConn As SqlConnection, Optional sqlTrans As SqlTransaction = Nothing) As List(Of PersonWorkflow)

    Dim personWorkflowList As List(Of PersonWorkflow) = Nothing

    Using loadOptions.CreateAndPopulateFilterTable(sqlConn, sqlTrans)

      ' Only Person contacts go into the lookup; a duplicate PersonID among them makes
      ' ToDictionary throw.
      Dim loadBuilder As SqlLoadBuilderWithContext(Of PersonWorkflow) = GetLoadBuilder((From p In loadOptions.Contacts Where TypeOf p Is Person Select DirectCast(p, Person)).ToDictionary(Function(p) p.PersonID), sqlConn, sqlTrans)
      ' Defers end of load so activities and their references are attached before EndLoadEntity is
      ' called below.
      loadBuilder.EndLoadData = False

      'Load associated activities
      If loadOptions.LoadActivities Then

        'Get all the lookups needed by the associated activities
        Dim userDictionary As Dictionary(Of Guid, User) = (From u In User.AllUsers Select u).ToDictionary(Function(u) u.PrimaryKey)
        ' Lookups are loaded once and shared by every activity row instead of being resolved per
        ' row.
        Dim serviceDictionary As Dictionary(Of Guid, Service) = (From s In Service.Load(sqlConn, sqlTrans) Select s).ToDictionary(Function(s) s.PrimaryKey)
        Dim serviceProviderDictionary As Dictionary(Of Guid, ServiceProvider) = (From sp In ServiceProvider.Load(sqlConn, sqlTrans, Nothing) Select sp).ToDictionary(Function(sp) sp.ServiceProviderID)

        ' Maps workflow ID to loaded workflow so each activity row can find its parent; TryAdd
        ' keeps the first instance if an ID repeats.
        Dim workflowDictionary As New ConcurrentDictionary(Of Guid, PersonWorkflow)

        With loadBuilder
          'Set the workflow on the activity
          .AddColumn(Of Guid, PersonWorkflow)(ContactWorkflow.WorkflowIDDescriptor, Sub(pw, valueFromDatabase)
                                                                                      ' Each workflow row registers itself before activity
                                                                                      ' rows look it up by ID.
                                                                                      workflowDictionary.TryAdd(valueFromDatabase, pw)
                                                                                      pw.EnsureActivitiesAreLateLoaded(sqlConn, sqlTrans)
                                                                                    End Sub)

          'Create the activity load builder and add it to the load builder
          With .AddLoadBuilder(PersonActivity.GetLoadBuilder(serviceDictionary, serviceProviderDictionary, userDictionary, workflowDictionary))

            'Set the Person Workflow on the person activities
            Dim sbPersonWorkflowJoin As New Text.StringBuilder(256)
            ' Restricts activities to those whose workflow column matches a workflow ID in the
            ' filter table; the placeholders are replaced by the table name, alias and column
            ' names below.
            sbPersonWorkflowJoin.AppendLine(" INNER JOIN <FilterTable> pw ON <DatabaseTableAlias>.<PersonWorkflow> = pw.<PersonWorkflowID>")
            sbPersonWorkflowJoin.Replace("<FilterTable>", loadOptions.FilterTableName)
            sbPersonWorkflowJoin.Replace("<DatabaseTableAlias>", .DatabaseTableAlias)
            sbPersonWorkflowJoin.Replace("<PersonWorkflow>", PersonActivity.PersonWorkflowDescriptor.DatabaseColumnName)
            sbPersonWorkflowJoin.Replace("<PersonWorkflowID>", ContactWorkflow.WorkflowIDDescriptor.DatabaseColumnName)

            .DatabaseTableJoinQuery = sbPersonWorkflowJoin.ToString()
            ' Attaches each activity to its workflow's collection; an activity whose workflow ID
            ' was never registered makes the indexer throw.
            .AddColumn(Of Guid, PersonActivity)(PersonActivity.PersonWorkflowDescriptor, Sub(ca, valueFromDatabase) workflowDictionary(valueFromDatabase).Activities.AddFromDataBase(ca))

          End With

        End With
      End If

      ' Without a filter table no join is added and the workflow rows are not restricted here.
      If loadOptions.WasFilterTableCreated Then

        Dim sbPersonWorkflowJoin As New Text.StringBuilder(256)
        ' Here the workflow ID column is matched against the same-named column in the filter
        ' table.
        sbPersonWorkflowJoin.AppendLine("INNER JOIN <FilterTable> pw ON <DatabaseTableAlias>.<PersonWorkflowID> = pw.<PersonWorkflowID>")
        sbPersonWorkflowJoin.Replace("<FilterTable>", loadOptions.FilterTableName)
        sbPersonWorkflowJoin.Replace("<DatabaseTableAlias>", loadBuilder.DatabaseTableAlias)
        sbPersonWorkflowJoin.Replace("<PersonWorkflowID>", ContactWorkflow.WorkflowIDDescriptor.DatabaseColumnName)

        loadBuilder.DatabaseTableJoinQuery = sbPersonWorkflowJoin.ToString()

      End If

      personWorkflowList = loadBuilder.Load(sqlConn, sqlTrans)

      'Load all references of the late loaded activities
      If loadOptions.LoadActivities Then

        ' Collects start links produced while references load, so they can be connected once all
        ' activities exist.
        Dim startLinks As New ConcurrentBag(Of ActivityStartLink)

        ' Loads question answers, predecessors and messages for every loaded activity, using the
        ' filter table and the PersonActivity table and column names.
        Activity.GetReferenceLoadBuilder(Of PersonActivity)(
          personWorkflowList.SelectMany(Function(w) w.Activities).OfType(Of PersonActivity)(),
          loadOptions.FilterTableName,
          ContactWorkflow.WorkflowIDDescriptor.DatabaseColumnName,
          "PersonActivity",
          Activity.ActivityIDDescriptor.DatabaseColumnName,
          PersonActivity.PersonWorkflowDescriptor.DatabaseColumnName,
          "PersonActivityQuestionAnswer",
          QuestionAnswer.ActivityDescriptor.DatabaseColumnName,
          "PersonActivityPredecessor",
          PersonActivity.Predecessor_WorkflowIDDescriptor,
          PersonActivity.Predecessor_WorkflowIDDescriptor.DatabaseColumnName,
          "PersonActivityMessage",
          startLinks).Load(sqlConn, sqlTrans)

        Dim startLink As ActivityStartLink = Nothing
        ' TryTake drains the bag until empty, associating each link's source with its destination.
        While startLinks.TryTake(startLink)
          startLink.AssociateSourceToDestination()
        End While

      End If

    End Using

    ' Ends loading for each workflow only after activities and references are attached.
    personWorkflowList.ForEach(Sub(lw) lw.EndLoadEntity())

    Return personWorkflowList

  End Function

#End Region

#End Region

#Region "Manage Properties"

  ''' <summary>
  ''' The workflow status fields, their last-updated fields and the created fields are always used;
  ''' every other property is decided by the contact workflow rules.
  ''' </summary>
  Protected Overloads Shared Function IsPropertyUsedInClass(propertyDescriptor As BusinessEntityPropertyDescriptor, intent As IsPropertyUsedIntentEnum) As Boolean

    If propertyDescriptor Is Workflow.WorkflowStatusDescriptor Then
      Return True
    ElseIf propertyDescriptor Is Workflow.WorkflowStatusLastUpdatedByDescriptor Then
      Return True
    ElseIf propertyDescriptor Is Workflow.WorkflowStatusLastUpdatedOnDescriptor Then
      Return True
    ElseIf propertyDescriptor Is CreatedByDescriptor Then
      Return True
    ElseIf propertyDescriptor Is CreatedOnDescriptor Then
      Return True
    Else
      Return ContactWorkflow.IsPropertyUsedInClass(propertyDescriptor, intent)
    End If

  End Function

#End Region

#Region "Permission / Business Rule Compliance"

  ''' <summary>
  ''' Each flag present in the request must pass its salesperson check, since a false ElseIf falls
  ''' through to the next flag. Modify needs both the modify-workflow and the modify-salesperson
  ''' checks. Example: a Create plus ReadAll request fails if either the create or the view check
  ''' fails.
  ''' </summary>
  Protected Overrides Function IsPermissionRelevant(permissionAssister As PermissionAssister) As Boolean

    If Not MyBase.IsPermissionRelevant(permissionAssister) Then
      Return False
    ElseIf permissionAssister.PermissionRequest.HasFlag(PermissionRequestEnum.Create) AndAlso
     Not Contact.AreSalespersonPermissionsRelevent(Person, permissionAssister,
                                              PermissionCodeEnum.PersonMaintenanceCreateWorkflow,
                                              PermissionCodeEnum.PersonMaintenanceCreateOtherSalespersonPersonWorkflow) Then
      Return False
    ElseIf permissionAssister.PermissionRequest.HasFlag(PermissionRequestEnum.ReadAll) AndAlso
      Not Contact.AreSalespersonPermissionsRelevent(Person, permissionAssister,
                                                   PermissionCodeEnum.PersonMaintenanceViewWorkflow,
                                                   PermissionCodeEnum.PersonMaintenanceViewOtherSalespersonPersonWorkflow,
                                                   PermissionCodeEnum.PersonMaintenanceViewWorkflowSalesperson) Then
      Return False
    ElseIf permissionAssister.PermissionRequest.HasFlag(PermissionRequestEnum.Function) AndAlso
      Not Contact.AreSalespersonPermissionsRelevent(Person, permissionAssister,
                                                   PermissionCodeEnum.PersonMaintenanceProgressWorkflow,
                                                   PermissionCodeEnum.PersonMaintenanceProgressOtherSalespersonPersonWorkflow) Then
      Return False
    ElseIf permissionAssister.PermissionRequest.HasFlag(PermissionRequestEnum.Modify) AndAlso
     Not (Contact.AreSalespersonPermissionsRelevent(Person, permissionAssister,
                                               PermissionCodeEnum.PersonMaintenanceModifyWorkflow,
                                               PermissionCodeEnum.PersonMaintenanceModifyOtherSalespersonPersonWorkflow) AndAlso
          Contact.AreSalespersonPermissionsRelevent(Person, permissionAssister,
                                                   PermissionCodeEnum.PersonMaintenanceModifyWorkflowSalesperson,
                                                   PermissionCodeEnum.PersonMaintenanceModifyOtherSalespersonWorkflowSalesperson)) Then
      Return False
    Else
      Return True
    End If

  End Function

  ''' <summary>
  ''' Two stages run in turn: the first chain only rejects Modify requests, and when none of its
  ''' branches returns, including an allowed Sequence change, the second chain checks Delete,
  ''' ModifyChild and MultipleUseFunction.
  ''' </summary>
  Protected Overrides Function IsBusinessRuleCompliant(permissionAssister As PermissionAssister) As Boolean

    If Not MyBase.IsBusinessRuleCompliant(permissionAssister) Then
      Return False
    ElseIf permissionAssister.PermissionRequest.HasFlag(PermissionRequestEnum.Modify) AndAlso
      WorkflowStatus Is ContactWorkflowStatus.GetConvertedToJobWorkflowStatus() AndAlso
      permissionAssister.Name = ContactWorkflow.NameDescriptor.Name Then
      Return False
    ElseIf permissionAssister.PermissionRequest.HasFlag(PermissionRequestEnum.Modify) AndAlso
      WorkflowStatus Is ContactWorkflowStatus.GetConvertedToJobWorkflowStatus() AndAlso
      permissionAssister.Name = Workflow.StartDateDescriptor.Name Then
      Return False
    ElseIf permissionAssister.PermissionRequest.HasFlag(PermissionRequestEnum.Modify) AndAlso
      WorkflowStatus Is ContactWorkflowStatus.GetConvertedToJobWorkflowStatus() AndAlso
      permissionAssister.Name = ContactWorkflow.CreatedJobContractNoDescriptor.Name Then
      Return False
    ElseIf permissionAssister.PermissionRequest.HasFlag(PermissionRequestEnum.Modify) AndAlso
      WorkflowStatus Is ContactWorkflowStatus.GetConvertedToJobWorkflowStatus() AndAlso
      permissionAssister.Name = Workflow.WorkflowStatusNameDescriptor.Name Then
      Return False
    ElseIf permissionAssister.PermissionRequest.HasFlag(PermissionRequestEnum.Modify) AndAlso
      WorkflowStatus Is ContactWorkflowStatus.GetConvertedToJobWorkflowStatus() AndAlso
      (permissionAssister.Name = ProductionWorkflow(Of ContactActivity).AddressDescriptor.Name Or
       permissionAssister.Name = ProductionWorkflow(Of ContactActivity).SingleLineAddressDescriptor.Name) Then
      Return False
    ElseIf permissionAssister.PermissionRequest.HasFlag(PermissionRequestEnum.Modify) AndAlso
      WorkflowStatus Is ContactWorkflowStatus.GetConvertedToJobWorkflowStatus() AndAlso
      permissionAssister.Name = ContactWorkflow.DetailedDescriptionDescriptor.Name Then
      Return False
    ElseIf permissionAssister.PermissionRequest.HasFlag(PermissionRequestEnum.Modify) AndAlso
      (String.Equals(permissionAssister.Name, ContactWorkflow.CreatedJobContractNoDescriptor.Name) And
      OnSiteBusinessEntityBase.Connectivity.IsOffline()) Then
      Return False
    ElseIf permissionAssister.PermissionRequest.HasFlag(PermissionRequestEnum.Modify) AndAlso
      permissionAssister.Name = ContactWorkflow.SequenceDescriptor.Name Then
      If OnSiteBusinessEntityBase.Connectivity.IsOffline() Then
        Return False
      Else
        ' A Sequence request must be a PropertyPermissionAssister, and its value is the requested
        ' new sequence.
        Dim newSequence As Integer = DirectCast(permissionAssister, PropertyPermissionAssister).Value
        ' Moving earlier is refused for the first workflow of the person and moving later for the
        ' last. Example: the first workflow at sequence 2 asked to become 1 returns False.
        If newSequence < Me.Sequence And Me Is Me.Person.Workflows.First Then
          Return False
        ElseIf newSequence > Me.Sequence And Me Is Me.Person.Workflows.Last Then
          Return False
        End If
      End If
    End If

    ' Deleting a converted-to-job workflow is refused.
    If permissionAssister.PermissionRequest.HasFlag(PermissionRequestEnum.Delete) AndAlso
      WorkflowStatus Is ContactWorkflowStatus.GetConvertedToJobWorkflowStatus() Then
      Return False
    ElseIf permissionAssister.PermissionRequest.HasFlag(PermissionRequestEnum.ModifyChild) AndAlso
      WorkflowStatus Is ContactWorkflowStatus.GetConvertedToJobWorkflowStatus() Then
      Return False
    ElseIf permissionAssister.PermissionRequest.HasFlag(PermissionRequestEnum.ModifyChild) AndAlso
              String.Equals(permissionAssister.Name, Workflow(Of ContactActivity).ActivitiesDescriptor.Name) AndAlso
              OnSiteBusinessEntityBase.Connectivity.IsOffline() Then
      Return False
    ElseIf permissionAssister.PermissionRequest.HasFlag(PermissionRequestEnum.MultipleUseFunction) AndAlso
      WorkflowStatus Is ContactWorkflowStatus.GetConvertedToJobWorkflowStatus() Then
      Return False
    ElseIf permissionAssister.PermissionRequest.HasFlag(PermissionRequestEnum.MultipleUseFunction) AndAlso
              String.Equals(permissionAssister.Name, Workflow(Of ContactActivity).ActivitiesDescriptor.Name) AndAlso
              OnSiteBusinessEntityBase.Connectivity.IsOffline() Then
      Return False
    Else
      Return True
    End If

  End Function

#End Region

End Class
