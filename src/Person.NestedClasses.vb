#Region " Imports "

Imports FenvoRix.Foundation

#End Region

<ClassPermissionToken(PermissionCodeEnum.ClientIsActive)>
<ClassPermissionToken(PermissionCodeEnum.JobSiteIsApproved)>
<ClassPermissionToken(PermissionCodeEnum.JobIsActive)>
<ClassPermissionToken(PermissionCodeEnum.TradieIsActive)>
<ClassPermissionToken(PermissionCodeEnum.TeamIsActive)>
<ClassPermissionToken(PermissionCodeEnum.OrderIsActive)>
Partial Public Class Person
  Inherits Contact
  Implements IEmailRecipientContainer, IRootDocumentContainer

#Region " Classes "

  ''' <summary>
  ''' Permission assister for documents held by a person. It keeps the owning person so the
  ''' business rule can read that person's gateway synchronisation.
  ''' </summary>
  Private Class ContactDocumentPermissionAssister
    Inherits IDocumentContainer.DocumentPermissionAssister

    Public Sub New(owningPerson As Person)
      'Set the Object on which we will be calling the relevant properties
      m_OwningPerson = owningPerson
    End Sub

    ''' <summary>
    ''' Maps a property or method request on a person's documents to the permission code that
    ''' guards it. Returns Nothing when no code applies.
    ''' </summary>
    Public Overrides Function GetPermissionCode(permissionAssister As PermissionAssister) As PermissionCodeEnum?
      'Get whether we are dealing with a top level document
      Dim PermissionCode As PermissionCodeEnum? = MyBase.GetPermissionCode(permissionAssister)

      ' A code from the base assister always wins. The name checks below only run when the base
      ' returns none.
      If PermissionCode.HasValue = True Then Return PermissionCode

      ' The request flags can be combined, so each block is tested in turn and the first
      ' matching name returns. A read of the document maps to open, while a store of the same
      ' name maps to update.
      If permissionAssister.PermissionRequest.HasFlag(PermissionRequestEnum.PropertyRead) = True Then
        'Requesting a property
        If permissionAssister.Name = s_DocumentName Then Return PermissionCodeEnum.OpenDocument
      End If

      If permissionAssister.PermissionRequest.HasFlag(PermissionRequestEnum.PropertyStore) = True Then
        'If we want to store the Document(image)
        If permissionAssister.Name = s_DocumentName Then Return PermissionCodeEnum.UpdateDocument
        'If we want to store a Historic File(image)
        If permissionAssister.Name = s_DocumentHistoricFileName Then Return PermissionCodeEnum.UpdateDocumentHistoricFile
      End If

      If permissionAssister.PermissionRequest.HasFlag(PermissionRequestEnum.PropertyInitialise) = True Then
        'Requesting a property
        If (permissionAssister.Name = Document.AvailableOfflineDescriptor.Name) Then Return PermissionCodeEnum.DocumentExportFlags
        If (permissionAssister.Name = Document.DocumentTypeDescriptor.Name) Then Return PermissionCodeEnum.DocumentType
        If permissionAssister.Name = DocumentHistoricFile.VersionDescriptor.Name Then Return PermissionCodeEnum.DocumentHistoricFileVersion
        If permissionAssister.Name = DocumentHistoricFile.NoteDescriptor.Name Then Return PermissionCodeEnum.DocumentHistoricFileNote
        If String.Equals(permissionAssister.Name, Document.DescriptionDescriptor.Name) = True Then Return PermissionCodeEnum.DocumentNote
      End If

      If permissionAssister.PermissionRequest.HasFlag(PermissionRequestEnum.MethodExecute) = True Then
        If permissionAssister.Name = s_DocumentTemplate_GenerateDocumentDescriptor.Name Then Return PermissionCodeEnum.GenerateTemplate

        If String.Equals(permissionAssister.Name, s_Unversion) Then Return PermissionCodeEnum.UnVersionDocument
      End If

      'Be explicit
      Return Nothing
    End Function

    ''' <summary>
    ''' Runs the base rules first, then refuses any change while the person is synchronised by the
    ''' Sugar or Sage Accounting gateway. Either gateway alone is enough to block it, so edits to
    ''' those contacts must come through the gateway and not through this entity.
    ''' </summary>
    Public Overrides Function IsBusinessRuleCompliant(permissionAssister As PermissionAssister) As Boolean
      'Continue down the(chain of business rules)
      If MyBase.IsBusinessRuleCompliant(permissionAssister) = False Then Return False

      'We cannot edit persons that are synchronised by Sugar or Sage
      If m_OwningPerson.SynchronisedByGateway.Contains(GatewayApplicationEnum.Sugar) Or m_OwningPerson.SynchronisedByGateway.Contains(GatewayApplicationEnum.SageAccounting) Then Return False

      Return True
    End Function

    Private m_OwningPerson As Person
  End Class

  ''' <summary>
  ''' Contact options for persons, adding the add-without-editing option and the contact problems
  ''' domain.
  ''' </summary>
  Public Class PersonOptions
    Inherits Contact.ContactOptions

    Protected Friend Sub New()
      MyBase.New()
    End Sub

    Public ReadOnly Property AddContactsWithoutEditing As Boolean
      Get
        ' Unset option values read as False.
        Return AddContactsWithoutEditingCode.Boolean1.GetValueOrDefault()
      End Get
    End Property

    Public ReadOnly Property ContactProblemsDomain As Domain
      Get
        Return GetDomain(DomainEnum.ContactProblems)
      End Get
    End Property

    Public ReadOnly Property EntityOkProblemStateCode As Code
      Get
        Return GetCode(DomainEnum.ContactProblems, 0)
      End Get
    End Property

    Private ReadOnly Property AddContactsWithoutEditingCode As Code
      Get
        Return GetCode(DomainEnum.Options, OptionsDomainCodesEnum.AddContactsWithoutEditing)
      End Get
    End Property

  End Class

  ''' <summary>
  ''' Address owned by a person, whose permission relevance depends on that person.
  ''' </summary>
  Private Class PersonAddress
    Inherits Address

    Sub New(person As Person, isEditableOffline As Boolean)
      'Initialise the inherited
      MyBase.New(isEditableOffline)

      'Store the person
      m_Person = person
    End Sub

    ''' <summary>
    ''' While the owning person is still New this returns False for initialise requests, because
    ''' the creation permission cannot be validated against an unsaved owner when offline. Outside
    ''' that case, it is relevant only when the request carries the edit-address or
    ''' sales-edit-address permission.
    ''' </summary>
    Protected Overrides Function IsPermissionRelevant(permissionAssister As PermissionAssister) As Boolean
      'If we are enquiring about the creation permission on an offline creatable entity
      If permissionAssister.PermissionRequest.HasFlag(PermissionRequestEnum.PropertyInitialise) = True Then
        'If the owning person is still new then we have a potential problem as owning person prevents validating the
        'creation permission for instances of this type in Offline mode
        If (m_Person.PersistenceState = IPersistenceState.PersistenceStateEnum.[New]) = True Then Return False

        'If we are not relevant then signal 
        If Not AreSalespersonPermissionsRelevent(m_Person, permissionAssister, PermissionCodeEnum.EditBusinessContactAddress, PermissionCodeEnum.SalesEditBusinessContactAddress) Then Return False
      End If

      'Try for permissions on the address
      Return permissionAssister.Permission IsNot Nothing AndAlso (permissionAssister.PermissionIs(PermissionCodeEnum.EditBusinessContactAddress) Or permissionAssister.PermissionIs(PermissionCodeEnum.SalesEditBusinessContactAddress))
    End Function

    Private m_Person As Person

  End Class

#End Region

End Class
