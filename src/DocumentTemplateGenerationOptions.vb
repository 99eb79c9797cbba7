' Gathers the context for generating a document and resolves each related entity lazily. Each
' getter tries a value set explicitly, then one derived from related properties, and last one
' pulled from the message's parent container or from DocumentContainer, EmailRecipientContainer or
' EmailRecipient by runtime type. Because getters call one another, setting a single object such
' as an Activity can fill in Job, Client and Workflow. GetDetailsFrom copies only the backing
' fields, so derived values are worked out again in the copy. DocumentTemplateGeneratedDocument
' holds the result.
Imports FenvoRix.OnSiteBusinessEntities.Inspections

Public Class DocumentTemplateGenerationOptions
  ''' <summary>
  ''' The list is read-only and never replaced. Callers add to it, and GetDetailsFrom appends to it.
  ''' </summary>
  Public ReadOnly Property AdditionalDocumentContainersToSaveTo As New List(Of IDocumentContainer)
  Public Property DocumentContainer As IDocumentContainer
  Public Property EmailRecipientContainer As IEmailRecipientContainer
  Public Property EmailRecipient As IEmailRecipient
  Public Property MessageToAttachDocumentTo As Message
    Get
      If m_MessageToAttachDocumentTo IsNot Nothing Then Return m_MessageToAttachDocumentTo
      ' TryExtractObject is used here, not TryExtractObject_WithMessage, because the latter reads
      ' this property and the two would recurse.
      Return TryExtractObject(Of Message)()
    End Get
    Set(value As Message)
      m_MessageToAttachDocumentTo = value
    End Set
  End Property

  Public Property Client As Client
    Get
      ' The order is explicit value, then the client workflow's client, then the job's client,
      ' then extraction.
      If m_Client IsNot Nothing Then Return m_Client
      If ClientWorkflow IsNot Nothing Then Return ClientWorkflow.Client
      If Job IsNot Nothing Then Return Job.Client
      Return TryExtractObject_WithMessage(Of Client)()
    End Get
    Set(value As Client)
      m_Client = value
    End Set
  End Property
  Public Property ClientWorkflow As ClientWorkflow
    Get
      If m_ClientWorkflow IsNot Nothing Then Return m_ClientWorkflow
      ' When an Activity exists, the cast result is returned even if it is Nothing, so extraction
      ' is never tried. For example, an Activity whose workflow is a Job gives ClientWorkflow =
      ' Nothing. Client then falls through to Job, which returns that Job, and its Client is used.
      If Activity IsNot Nothing Then Return TryCast(Activity.Workflow, ClientWorkflow)

      Return TryExtractObject_WithMessage(Of ClientWorkflow)()
    End Get
    Set(value As ClientWorkflow)
      m_ClientWorkflow = value
    End Set
  End Property
  Public Property PersonWorkflow As PersonWorkflow
    Get
      If m_PersonWorkflow IsNot Nothing Then Return m_PersonWorkflow
      If Activity IsNot Nothing Then Return TryCast(Activity.Workflow, PersonWorkflow)

      Return TryExtractObject_WithMessage(Of PersonWorkflow)()
    End Get
    Set(value As PersonWorkflow)
      m_PersonWorkflow = value
    End Set
  End Property
  Public Property Person As Person
    Get
      If m_Person IsNot Nothing Then Return m_Person
      If PersonWorkflow IsNot Nothing Then Return PersonWorkflow.Person

      Return TryExtractObject_WithMessage(Of Person)()
    End Get
    Set(value As Person)
      m_Person = value
    End Set
  End Property
  Public Property Job As Job
    Get
      If m_Job IsNot Nothing Then Return m_Job
      ' A variation resolves to its parent job ahead of the Activity and Inspection paths.
      If JobVariation IsNot Nothing Then Return JobVariation.ParentJob
      If Activity IsNot Nothing Then Return TryCast(Activity.Workflow, Job)
      If Inspection IsNot Nothing Then Return Inspection.Job

      Return TryExtractObject_WithMessage(Of Job)()
    End Get
    Set(value As Job)
      m_Job = value
    End Set
  End Property
  Public ReadOnly Property Workflow As Workflow
    Get
      ' Except for Activity, only explicitly set backing fields are read, not the derived getters.
      ' This avoids the chains those getters would trigger.
      If Activity IsNot Nothing Then Return Activity.Workflow
      If m_JobVariation IsNot Nothing Then Return m_JobVariation
      If m_Job IsNot Nothing Then Return m_Job
      If m_ClientWorkflow IsNot Nothing Then Return m_ClientWorkflow
      If m_PersonWorkflow IsNot Nothing Then Return m_PersonWorkflow

      Return TryExtractObject_WithMessage(Of Workflow)()
    End Get
  End Property
  Public Property Activity As Activity
    Get
      If m_Activity IsNot Nothing Then Return m_Activity
      Return TryExtractObject_WithMessage(Of Activity)()
    End Get
    Set(value As Activity)
      m_Activity = value
    End Set
  End Property
  Public Property JobVariation As JobVariation
    Get
      If m_JobVariation IsNot Nothing Then Return m_JobVariation
      ' The TypeOf test is already False for Nothing, so only a JobVariationActivity reaches the
      ' cast.
      If TypeOf Activity Is JobVariationActivity And Activity IsNot Nothing Then
        Return DirectCast(Activity, JobVariationActivity).Variation
      End If

      Return TryExtractObject_WithMessage(Of JobVariation)()
    End Get
    Set(value As JobVariation)
      m_JobVariation = value
    End Set
  End Property
  Public Property ServiceProvider As ServiceProvider
    Get
      If m_ServiceProvider IsNot Nothing Then Return m_ServiceProvider
      ' Unlike the other getters, extraction runs before the related-object fallback, so a
      ' ServiceProvider container wins over the Activity's provider.
      Dim extractedServiceProvider As ServiceProvider = TryExtractObject_WithMessage(Of ServiceProvider)()
      If extractedServiceProvider IsNot Nothing Then Return extractedServiceProvider
      Return If(Activity?.ServiceProvider, Nothing)
    End Get
    Set(value As ServiceProvider)
      m_ServiceProvider = value
    End Set
  End Property
  Public Property Inspection As Inspection
    Get
      If m_Inspection IsNot Nothing Then Return m_Inspection
      Return TryExtractObject_WithMessage(Of Inspection)()
    End Get
    Set(value As Inspection)
      m_Inspection = value
    End Set
  End Property
  Public Property IsRtfBookmark As Boolean
  'If null then let the document template decide
  Public Property GenerateAsPDF As Boolean?
  Public Property IsTestDocument As Boolean
  Public Property SendToClientPortal As Boolean

  Private m_MessageToAttachDocumentTo As Message
  Private m_Client As Client
  Private m_ClientWorkflow As ClientWorkflow
  Private m_Person As Person
  Private m_PersonWorkflow As PersonWorkflow
  Private m_Job As Job
  Private m_Activity As Activity
  Private m_JobVariation As JobVariation
  Private m_ServiceProvider As ServiceProvider
  Private m_Inspection As Inspection

  ''' <summary>
  ''' Backing fields are copied instead of getter results, so values this source derived are not
  ''' frozen into the copy. Existing additional containers are kept and the source's are appended,
  ''' so calling this twice adds duplicates.
  ''' </summary>
  Public Overridable Sub GetDetailsFrom(options As DocumentTemplateGenerationOptions)
    DocumentContainer = options.DocumentContainer
    EmailRecipientContainer = options.EmailRecipientContainer
    EmailRecipient = options.EmailRecipient
    m_MessageToAttachDocumentTo = options.m_MessageToAttachDocumentTo
    m_Client = options.m_Client
    m_ClientWorkflow = options.m_ClientWorkflow
    m_Person = options.m_Person
    m_PersonWorkflow = options.m_PersonWorkflow
    m_Job = options.m_Job
    m_Activity = options.m_Activity
    m_JobVariation = options.m_JobVariation
    m_ServiceProvider = options.m_ServiceProvider
    m_Inspection = options.m_Inspection
    IsRtfBookmark = options.IsRtfBookmark
    IsTestDocument = options.IsTestDocument
    GenerateAsPDF = options.GenerateAsPDF
    SendToClientPortal = options.SendToClientPortal
    AdditionalDocumentContainersToSaveTo.AddRange(options.AdditionalDocumentContainersToSaveTo)
  End Sub

  Private Function TryExtractObject_WithMessage(Of TBusinessEntityBase As OnSiteBusinessEntityBase)() As TBusinessEntityBase
    ' The message's parent container takes precedence over the three container sources when it
    ' matches the requested type.
    If MessageToAttachDocumentTo IsNot Nothing AndAlso TypeOf MessageToAttachDocumentTo.ParentContainer Is TBusinessEntityBase AndAlso MessageToAttachDocumentTo.ParentContainer IsNot Nothing Then
      Return DirectCast(MessageToAttachDocumentTo.ParentContainer, TBusinessEntityBase)
    End If
    Return TryExtractObject(Of TBusinessEntityBase)()
  End Function
  ''' <summary>
  ''' The first source whose runtime type is TBusinessEntityBase wins. The order is
  ''' DocumentContainer, then EmailRecipientContainer, then EmailRecipient. If none matches, the
  ''' result is Nothing.
  ''' </summary>
  Private Function TryExtractObject(Of TBusinessEntityBase As OnSiteBusinessEntityBase)() As TBusinessEntityBase
    Dim obj As TBusinessEntityBase = TryCast(DocumentContainer, TBusinessEntityBase)
    If obj IsNot Nothing Then Return obj
    obj = TryCast(EmailRecipientContainer, TBusinessEntityBase)
    If obj IsNot Nothing Then Return obj
    obj = TryCast(EmailRecipient, TBusinessEntityBase)
    If obj IsNot Nothing Then Return obj
    Return Nothing
  End Function
End Class

Public Class DocumentTemplateGeneratedDocument
  Public ReadOnly Property Document As Document
    Get
      Return m_Document
    End Get
  End Property

  Private m_FileFullPath As String
  Public ReadOnly Property FileFullPath As String
    Get
      Return m_FileFullPath
    End Get
  End Property
  Public ReadOnly Property DocumentGenerationSuccessful As Boolean
    Get
      ' Generation counts as failed only when both parts are missing: a Nothing document together
      ' with a null or empty path. Either one alone counts as success.
      Return Not (Document Is Nothing And String.IsNullOrEmpty(FileFullPath))
    End Get
  End Property
  Public Property SavedToDocumentContainer As Boolean

  Private m_Document As Document
  Public Sub New(fileFullPath As String, document As Document)
    Me.m_FileFullPath = fileFullPath
    Me.m_Document = document
  End Sub


End Class
