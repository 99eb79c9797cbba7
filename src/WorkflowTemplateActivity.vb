' An Activity bound to a WorkflowTemplate that also holds an ordered list of service links, stored
' in its own activity and predecessor tables. The template can only be assigned while the entity
' is newly created or reloading, and its ID is written to the save only in the Created state.
' UpdateService swaps in refreshed Service instances from a dictionary keyed by primary key,
' re-binds the question answers and link services, and raises change notifications for the
' properties that depend on the service. Load, save and delete are extended so the ServiceLinks
' list is finalised with the entity, saved as a dependency, and emptied before the deletion.
' Validation checks that the service kind matches the template kind and that every link is valid.
Imports FenvoRix.Foundation

Public Class WorkflowTemplateActivity
  Inherits Activity

  Public Const WORKFLOW_TEMPLATE_ACTIVITY_DATABASE_TABLE As String = "WorkflowTemplateActivity"
  ''' <summary>
  ''' Returned by GetPredecessorDatabaseTableName, paired with Predecessor_WorkflowIDDescriptor
  ''' below.
  ''' </summary>
  Public Const WORKFLOW_TEMPLATE_PREDECESSOR_DATABASE_TABLE As String = "WorkflowTemplateActivityPredecessor"

#Region "Foundation.BusinessEntityPropertyDescriptors"
  Public Shared ReadOnly WorkflowTemplateDescriptor As Foundation.BusinessEntityPropertyDescriptor = Foundation.BusinessEntityPropertyDescriptor.GetPropertyDescriptor(Of WorkflowTemplateActivity, WorkflowTemplate)(Function(x) x.WorkflowTemplate)
  Public Shared ReadOnly ActivityServiceLinksCommaDelimitedDescriptor As Foundation.BusinessEntityPropertyDescriptor = Foundation.BusinessEntityPropertyDescriptor.GetPropertyDescriptor(Of WorkflowTemplateActivity, String)(Function(x) x.ActivityServiceLinksCommaDelimited)
  ''' <summary>
  ''' Built directly from a column name rather than from a property, because predecessor rows need a
  ''' column descriptor that matches no property of this class.
  ''' </summary>
  Public Shared ReadOnly Predecessor_WorkflowIDDescriptor As Foundation.BusinessEntityPropertyDescriptor = New Foundation.BusinessEntityPropertyDescriptor(SqlDbType.UniqueIdentifier) With {.DatabaseColumnName = "WorkflowTemplateID"}
#End Region

  Public Sub New()
    MyBase.new
  End Sub

  ''' <summary>
  ''' Runs the default constructor first so base initialisation happens before the service and
  ''' activity ID are assigned.
  ''' </summary>
  Friend Sub New(ByVal activityID As Guid, ByVal activityService As Service)
    MyClass.New
    Me.Service = activityService
    m_ActivityID = activityID
  End Sub

#Region "Properties with Respective Foundation.BusinessEntityPropertyDescriptors"
  <Foundation.BusinessEntityPropertyDescriptor(SqlDbType.UniqueIdentifier, DatabaseColumnName:="WorkflowTemplateID")>
  Public Property WorkflowTemplate As WorkflowTemplate
    <DebuggerStepThrough()>
    Get
      ' Returns the inherited Workflow value, so this property is a typed view of that storage.
      Return Workflow
    End Get
    Set(value As WorkflowTemplate)
      ' Compares references, so assigning the same instance does nothing and does not throw, even
      ' after creation.
      If Not value Is WorkflowTemplate Then
        ' Throws only when the entity is neither newly created nor reloading, so a saved activity
        ' cannot move to another template.
        If (Me.PersistenceState <> IPersistenceState.PersistenceStateEnum.Created) And Not IsReloading Then Throw New InvalidOperationException($"Can only set the {WorkflowTemplateDescriptor.Name} property when the PersistanceState = Created or the object is in a Reloading state.")
        OnPropertyChanging()
        Workflow = value
        OnPropertyChanged(WorkflowTemplateDescriptor)
      End If
    End Set
  End Property

  Public ReadOnly Property ServiceLinks As New Foundation.PersistedSequencedList(Of WorkflowTemplateActivityServiceLink)()
  Public ReadOnly Property ContactWorkflowStatusName As String
    Get
      Return Service?.ContactWorkflowStatusName
    End Get
  End Property
  Public ReadOnly Property JobWorkflowStatusName As String
    Get
      Return Service?.WorkflowStatusName
    End Get
  End Property

  Public Function GetAutoCarbonCopyUponCompletionToolTip() As String
    If CanSetProperty(Function() AutoCarbonCopyUponCompletion) Then
      Return Nothing
    Else
      Return "This activity hasn't been Carbon Copy enabled"
    End If
  End Function
#End Region

#Region "Activity Service Links Display"
  <Foundation.BusinessEntityPropertyDescriptor()>
  Public ReadOnly Property ActivityServiceLinksCommaDelimited As String
    Get
      ' Joins each link's LinkDescription, in list order, into one display string.
      Return ServiceLinks.ToCommaSeperatedString(Function(x) x.LinkDescription)
    End Get
  End Property

  ''' <summary>
  ''' The display property has no setter, so callers must call this after changing ServiceLinks so
  ''' that bound views refresh.
  ''' </summary>
  Public Sub UpdateActivityServiceLinksCommaDelimitedDisplay()
    OnPropertyChanged(ActivityServiceLinksCommaDelimitedDescriptor, BusinessEntityBase.PropertyChangeBehaviourEnum.ChangeOnly)
  End Sub
#End Region

#Region "Related Service Update"
  ''' <summary>
  ''' Returns True only when the dictionary holds the current Service's key, and changes nothing on
  ''' False. Service must not be Nothing, because its PrimaryKey is read before the lookup.
  ''' </summary>
  Public Function UpdateService(serviceDictionary As IDictionary(Of Guid, Service)) As Boolean
    Dim _Service As Service = Me.Service
    If serviceDictionary.TryGetValue(Me.Service.PrimaryKey, _Service) Then
      OnPropertyChanging()
      ' Sets the backing field directly, so each dependent property below is notified explicitly.
      m_Service = _Service
      OnPropertyChanged(ServiceDescriptor, BusinessEntityBase.PropertyChangeBehaviourEnum.ChangeOnly)
      OnPropertyChanged(ServiceCostCodeDescriptor, BusinessEntityBase.PropertyChangeBehaviourEnum.ChangeOnly)
      OnPropertyChanged(ServiceTypeDescriptionDescriptor, BusinessEntityBase.PropertyChangeBehaviourEnum.ChangeOnly)
      OnPropertyChanged(ServiceWorkflowStatusNameDescriptor, BusinessEntityBase.PropertyChangeBehaviourEnum.ChangeOnly)
      OnPropertyChanged(DescriptionDescriptor, BusinessEntityBase.PropertyChangeBehaviourEnum.ChangeOnly)
      OnPropertyChanged(ClientPortalFriendlyNameDescriptor, BusinessEntityBase.PropertyChangeBehaviourEnum.ChangeOnly)
      If Not Me.QuestionAnswers.IsNullOrEmpty Then
        ' ToList takes a copy because answers are removed from QuestionAnswers inside the loop.
        ' Example: answers for questions A and B, new service has only A, so the B answer is
        ' removed and the A answer is re-bound to the new A instance.
        For Each _QuestionAnswer In Me.QuestionAnswers.ToList
          Dim _FirstOrDefault = (From _ServiceQuestion In _Service.Questions Where _ServiceQuestion.PrimaryKey = _QuestionAnswer.Question.PrimaryKey).FirstOrDefault
          If _FirstOrDefault Is Nothing Then
            Me.QuestionAnswers.Remove(_QuestionAnswer)
          Else
            _QuestionAnswer.UpdateQuestion(_FirstOrDefault)
          End If
        Next
      End If
      ' Are any of the contained collections affected by the re-assignment of the service
      For Each _WorkflowTemplateActivityServiceLink In Me.ServiceLinks
        ' The link's Service is replaced only when the dictionary holds its key.
        Dim _LinkService As Service = Nothing
        ' A link whose service key is not in the dictionary keeps its current Service instance.
        If serviceDictionary.TryGetValue(_WorkflowTemplateActivityServiceLink.Service.PrimaryKey, _LinkService) Then _WorkflowTemplateActivityServiceLink.Service = _LinkService
      Next
      Return True
    End If
    Return False
  End Function
#End Region

  Public Function CreateServiceLinks(ByVal toActivity As Activity) As IEnumerable(Of OnSiteBusinessEntities.IActivityLink)
    ' Links are converted in Sequence order, links that return Nothing are dropped, and ToList
    ' fixes the result so it is not re-run on each enumeration.
    Return (From _Link In Me.ServiceLinks Order By _Link.Sequence Select _Link.CreateActivitiyLink(toActivity)).Where(Function(x) x IsNot Nothing).ToList
  End Function

  Public Overrides Function SupportsEmailingServiceProvider() As Boolean
    Return False
  End Function
  Public Overrides Function GetNewQuestionAnswer(ByVal questionToAnswer As ServiceQuestion) As OnSiteBusinessEntities.QuestionAnswer
    Return New QuestionAnswer(Me, questionToAnswer, False)
  End Function

#Region "Workflow Determination"
  Public Overrides Function GetCalculatableWorkflowStatus() As WorkflowStatus
    ' WorkflowTemplate must be set or this throws. Contact templates use the service's contact
    ' status and all other templates use its job status, with Nothing when no service is attached.
    If WorkflowTemplate.IsContactTemplate Then
      Return Service?.ContactWorkflowStatus
    Else
      Return Service?.WorkflowStatus
    End If
  End Function
#End Region

#Region "Entity overrides"
  Protected Overrides Sub EndLoadEntityInternal()
    MyBase.EndLoadEntityInternal()
    ' Runs after the base has finished so the links are finalised with their owning activity.
    ServiceLinks.EndLoadEntities
  End Sub

  Protected Overrides Sub EndSaveEntityInternal()
    MyBase.EndSaveEntityInternal()
    ServiceLinks.EndSaveEntities
  End Sub

  Protected Overrides ReadOnly Property DatabaseTableName As String
    Get
      Return WORKFLOW_TEMPLATE_ACTIVITY_DATABASE_TABLE
    End Get
  End Property
  Public Overrides Function GetPredecessorDatabaseTableName() As String
    Return WORKFLOW_TEMPLATE_PREDECESSOR_DATABASE_TABLE
  End Function
  Public Overrides Function GetPredecessorWorkflowColumnDescriptor() As Foundation.BusinessEntityPropertyDescriptor
    Return Predecessor_WorkflowIDDescriptor
  End Function

  Protected Overrides Function GetSaveBuilder() As Foundation.SqlBuilder
    Dim _SqlBuilder As Foundation.SqlBuilder = MyBase.GetSaveBuilder
    ' The template ID is only written on insert, which matches the setter rule that the template
    ' cannot change after creation.
    If Me.PersistenceState = Foundation.IPersistenceState.PersistenceStateEnum.Created Then
      _SqlBuilder.AddColumn(WorkflowTemplateDescriptor, Me.WorkflowTemplate.WorkflowTemplateID)
    End If
    Return _SqlBuilder.GetSelf()
  End Function

  Protected Overrides Function SaveDeleted(sqlConn As SqlClient.SqlConnection, Optional sqlTrans As SqlClient.SqlTransaction = Nothing) As Integer
    Dim _DeleteCount As Integer = 0
    ' Necessary to clear the List so the action of removing the link doesn't prevent this Entity from saving to the database
    ServiceLinks.Clear
    ' VB evaluates left to right, so the cleared links are saved before the base deletes the
    ' activity row. _DeleteCount is always zero here.
    Return _DeleteCount + OnSiteBusinessEntityBaseWithSavePattern.Save(ServiceLinks, sqlConn, sqlTrans) + MyBase.SaveDeleted(sqlConn, sqlTrans)
  End Function
  Protected Overrides Function SaveDependencies(ByVal sqlConn As System.Data.SqlClient.SqlConnection, Optional ByVal sqlTrans As System.Data.SqlClient.SqlTransaction = Nothing) As Integer
    Dim _DependsCount As Integer = MyBase.SaveDependencies(sqlConn, sqlTrans)
    ' Links are saved after the base dependencies, and the returned count includes both.
    _DependsCount += OnSiteBusinessEntityBaseWithSavePattern.Save(Me.ServiceLinks, sqlConn, sqlTrans)
    Return _DependsCount
  End Function
#End Region

#Region "Object Level Permission Requests"
  ''' <summary>
  ''' Shadows the base shared method. For permission requests the listed Activity descriptors count
  ''' as used and QuestionAnswers does not. LinkedAppointmentItemReference is unused for every
  ''' intent, and everything else defers to Activity.
  ''' </summary>
  Protected Shared Shadows Function IsPropertyUsedInClass(ByVal propertyDescriptor As Foundation.BusinessEntityPropertyDescriptor, ByVal intent As BusinessEntityBase.IsPropertyUsedIntentEnum) As Boolean
    If intent = BusinessEntityBase.IsPropertyUsedIntentEnum.PermissionRequest Then
      If propertyDescriptor Is Activity.ReforecastBaselinesDescriptor Then Return True
      If propertyDescriptor Is Activity.MasterSubBulkChangeableDescriptor Then Return True

      If propertyDescriptor Is Activity.IsContractTriggerDescriptor Then Return True
      If propertyDescriptor Is Activity.IsContractComparisonDescriptor Then Return True
      If propertyDescriptor Is Activity.ClientPortalProgressActivityDescriptor Then Return True
      If propertyDescriptor Is Activity.ClientPortalContractWeightDescriptor Then Return True

      If propertyDescriptor Is Activity.QuestionAnswersDescriptor Then Return False
    End If

    If propertyDescriptor Is Activity.LinkedAppointmentItemReferenceDescriptor Then Return False
    Return Activity.IsPropertyUsedInClass(propertyDescriptor, intent)
  End Function

  Protected Overrides Function IsPermissionRelevant(permissionAssister As Foundation.PermissionAssister) As Boolean
    If Not MyBase.IsPermissionRelevant(permissionAssister) Then Return False
    ' For visibility requests on the client-portal progress property, the permission matters only
    ' when it is Invisible, and any other code makes it irrelevant.
    If permissionAssister.PermissionRequest.HasFlag(PermissionRequestEnum.IsVisible) AndAlso permissionAssister.Name = Activity.ClientPortalProgressActivityDescriptor.Name Then
      If Not permissionAssister.PermissionIs(PermissionCodeEnum.Invisible) Then Return False
    End If
    Return True
  End Function
#End Region

#Region "Validation"
  Public Overrides Sub Validate()
    MyBase.Validate()
    ' Service kind is checked before the links. Each check sets its own error, so neither one
    ' hides the other.
    ValidateService()
    ValidateServiceLinks()
  End Sub

  Private Sub ValidateServiceLinks()
    Dim _Error As String = String.Empty
    Me.ServiceLinks.Validate()
    If Me.ServiceLinks.HasErrors Then _Error = "The Service Links contain an error."
    ' Always called, so an empty string clears an error left by an earlier validation.
    SetError(ActivityServiceLinksCommaDelimitedDescriptor, _Error)
  End Sub

  Private Sub ValidateService()
    ' And and Or do not short-circuit, so WorkflowTemplate and Service must both be set. Example:
    ' a job template with a service that is not a job service sets _IsInvalidJobService, giving
    ' the heading plus the line "- Service cannot be added to a Job."
    Dim _IsInvalidContactService = Me.WorkflowTemplate.IsContactTemplate And Not Me.Service.IsContactService
    Dim _IsInvalidJobService = Me.WorkflowTemplate.IsJobTemplate And Not Me.Service.IsJobService
    Dim _IsInvalidJobVariationService = Me.WorkflowTemplate.IsJobVariationTemplate And Not Me.Service.IsJobVariationService
    Dim _Error As String = String.Empty
    If _IsInvalidContactService Or _IsInvalidJobService Or _IsInvalidJobVariationService Then
      _Error = "The Service is not valid for this type of Template."
      If _IsInvalidContactService Then _Error &= ($"{vbNewLine}{vbTab} - Service cannot be added to a Contact.")
      If _IsInvalidJobService Then _Error &= ($"{vbNewLine}{vbTab} - Service cannot be added to a Job.")
      If _IsInvalidJobVariationService Then _Error &= ($"{vbNewLine}{vbTab} - Service cannot be added to a Job Variation.")
    End If
    ' The service-kind error is attached to the Description property.
    SetError(DescriptionDescriptor, _Error)
  End Sub
#End Region

End Class
