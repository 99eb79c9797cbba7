#Region " Imports "

Imports System.Collections.Specialized
Imports System.ServiceModel
Imports FenvoRix.Foundation

#End Region

<ClassPermissionToken(PermissionCodeEnum.OpenBusinessContact)>
<ClassPermissionToken(PermissionCodeEnum.EditBusinessContact)>
<ClassPermissionToken(PermissionCodeEnum.ViewBusinessContact)>
<ClassPermissionToken(PermissionCodeEnum.CreditBusinessContact)>
<ClassPermissionToken(PermissionCodeEnum.SalesOpenBusinessContact)>
<ClassPermissionToken(PermissionCodeEnum.SalesEditBusinessContact)>
Partial Public Class Person
  Inherits Contact
  Implements IEmailRecipientContainer
  Implements IRootDocumentContainer


#Region " Statics "

  ''' <summary>
  ''' Resolved once, when the type is first used, and shared by every person.
  ''' </summary>
  Private Shared s_ContactCategoryDomain As Domain = GetDomain(DomainEnum.ContactCategory)

#End Region

#Region " Constructors "

  ''' <summary>
  ''' Aligns the default home address as soon as the person is created.
  ''' </summary>
  Public Sub New()
    'Align the Default Home address
    AlignDefaultHomeAddress()
  End Sub

#End Region

#Region " Validation Methods "

  Protected Friend Sub ValidateSettablePersonalAddress(personalAddress As PostalAddress)
    ' Always true for a person, so a Nothing personal address is rejected.
    If Me.DefinedPersonalAddressRequired Then
      If personalAddress Is Nothing Then Throw New Exception("Personal Address is Required")
    End If

  End Sub

  Protected Friend Sub ValidateSettableWorkAddress(workAddress As PostalAddress)
    ' The work address is required regardless of DefinedWorkAddressRequired. It must also
    ' convert to AddressPart, or CType throws before validation.
    If workAddress Is Nothing Then Throw New Exception("Work Address is Required")

    CType(workAddress, AddressPart).CheckIsValid(Me)

  End Sub

#End Region

#Region " Null / Default Overridables "

  ''' <summary>
  ''' The DefaultHomeAddressName in OnSiteBusinessEntityBase
  ''' </summary>
  Protected Overrides Function HomeAddressName() As String
    'The friendly name for the Default Home Name
    Return OnSiteBusinessEntityBase.DefaultHomeAddressName
  End Function

  ''' <summary>
  ''' The HomePhone in OnSiteBusinessEntityBase
  ''' </summary>
  Protected Overrides Function HomePhoneName() As String
    'The friendly name for the Home Phone
    Return OnSiteBusinessEntityBase.DefaultHomePhoneName
  End Function

  ''' <summary>
  ''' The HomeFax in OnSiteBusinessEntityBase
  ''' </summary>
  Protected Overrides Function HomeFaxName() As String
    'The friendly name for the Home Fax
    Return OnSiteBusinessEntityBase.DefaultHomeFaxName
  End Function

  ''' <summary>
  ''' The HomeMobile in OnSiteBusinessEntityBase
  ''' </summary>
  Protected Overrides Function HomeMobileName() As String
    'The friendly name for the Home Mobile
    Return OnSiteBusinessEntityBase.DefaultHomeMobileName
  End Function

  ''' <summary>
  ''' The HomeEmail in OnSiteBusinessEntityBase
  ''' </summary>
  Protected Overrides Function HomeEmailName() As String
    'The friendly name for the Home Email
    Return OnSiteBusinessEntityBase.DefaultHomeEmailName
  End Function

  ''' <summary>
  ''' The WorkMobile in OnSiteBusinessEntityBase
  ''' </summary>
  Protected Overrides Function WorkMobileName() As String
    'The friendly name for the Work Mobile
    Return OnSiteBusinessEntityBase.DefaultWorkMobileName
  End Function

  ''' <summary>
  ''' The OtherAddressName in OnSiteBusinessEntityBase
  ''' </summary>
  Protected Overrides Function OtherAddressName() As String
    Return OnSiteBusinessEntityBase.DefaultOtherAddressName
  End Function

  ''' <summary>
  ''' The OtherNameName in OnSiteBusinessEntityBase
  ''' </summary>
  Protected Overrides Function OtherNameName() As String
    Return OnSiteBusinessEntityBase.DefaultOtherNameName
  End Function

#End Region

#Region " Overrides "

  ''' <summary>
  ''' The client of a person is its own Client property.
  ''' </summary>
  Protected Overrides Function CalculateClient() As Client
    Return Me.Client
  End Function

#End Region

#Region " Show PreferredName friend method "

  ''' <summary>
  ''' Builds "Honorific LastName, FirstName", for example "Dr Smith, Jane". A blank or whitespace
  ''' honorific is left out, giving "Smith, Jane". With no usable last name only the first name is
  ''' returned.
  ''' </summary>
  Friend Function CalculatePreferredName() As String
    'If we have a surname
    Dim LastName As String = Me.LastName
    If Not String.IsNullOrWhiteSpace(LastName) Then
      'The Honourific
      Dim Honourific As String = Me.Honorific
      If String.IsNullOrWhiteSpace(Honourific) Then
        Return LastName + ", " + Me.FirstName
      Else
        Return Honourific + " " + LastName + ", " + Me.FirstName
      End If

    Else
      'We must have a firstname then
      Return Me.FirstName
    End If

  End Function


  ''' <summary>
  ''' Imports a Person into the System using Data from an External System linked to a Local System
  ''' </summary>
  ''' <param name="columns"></param>
  Friend Shared Function ImportPerson(columns As ColumnList) As Person
    ' Add field to the list
    Dim aNewPerson As New Person()

    ' The Contact Categories are loaded once, when first needed
    Dim loadedContactCategories As IEnumerable(Of ContactCategory) = Nothing

    ' Set what we can
    columns.Set(Of String)(NameOf(FirstName), Sub(s) aNewPerson.FirstName = s)
    columns.Set(Of String)(NameOf(MiddleNames), Sub(s) aNewPerson.MiddleNames = s)
    columns.Set(Of String)(NameOf(LastName), Sub(s) aNewPerson.LastName = s)
    columns.Set(Of String)(NameOf(Comment), Sub(s) aNewPerson.Comment = s)
    columns.Set(Of String)(NameOf(ReferralSource), Sub(s)
                                                     ' Looks the code up by Field1, the same value the
                                                     ' export writes. An unmatched value leaves the
                                                     ' referral source as it was.
                                                     Dim referralSourceCode As Code = Options.FindReferralSourceWithField1(s)
                                                     If referralSourceCode IsNot Nothing Then
                                                       aNewPerson.ReferralSource = referralSourceCode
                                                     End If
                                                   End Sub)
    ' Parses with Date.TryParse in the current culture. Text that fails to parse leaves
    ' DateOfBirth unchanged, and the export writes ToShortDateString, so a round trip relies on
    ' both sides using the same culture.
    columns.Set(Of String)(NameOf(DateOfBirth), Sub(s)
                                                  Dim dateOfBirth As Date
                                                  If Date.TryParse(s, dateOfBirth) = True Then
                                                    aNewPerson.DateOfBirth = dateOfBirth
                                                  End If
                                                End Sub)
    columns.Set(Of String)(NameOf(Honorific), Sub(s) aNewPerson.Honorific = s)
    columns.Set(Of String)(NameOf(PersonalEmail), Sub(s) aNewPerson.PersonalEmail = s)
    columns.Set(Of String)(NameOf(PersonalFax), Sub(s) aNewPerson.PersonalFax = s)
    columns.Set(Of String)(NameOf(PersonalMobile), Sub(s) aNewPerson.PersonalMobile = s)
    columns.Set(Of String)(NameOf(PersonalPhone), Sub(s) aNewPerson.PersonalPhone = s)
    columns.Set(Of String)(NameOf(CompanyName), Sub(s) aNewPerson.CompanyName = s)
    columns.Set(Of String)(NameOf(JobDescription), Sub(s) aNewPerson.JobDescription = s)
    ' Matches a user whose full name equals the cell exactly, case-sensitively, and the first
    ' match wins. When no user matches, FirstOrDefault returns Nothing and Salesperson is set to
    ' Nothing.
    columns.Set(Of String)(NameOf(Salesperson), Sub(s)
                                                  Using conn = Connectivity.GetSqlConnection()
                                                    conn.Open()

                                                    'Find the user with the supplied full name
                                                    aNewPerson.Salesperson = User.Users.FirstOrDefault(Function(u) String.Equals(u.CalculateFullName, s))

                                                  End Using
                                                End Sub)
    columns.Set(Of String)(NameOf(WorkDirect), Sub(s) aNewPerson.WorkDirect = s)
    columns.Set(Of String)(NameOf(WorkEmail), Sub(s) aNewPerson.WorkEmail = s)
    columns.Set(Of String)(NameOf(WorkFax), Sub(s) aNewPerson.WorkFax = s)
    columns.Set(Of String)(NameOf(WorkMobile), Sub(s) aNewPerson.WorkMobile = s)
    columns.Set(Of String)(NameOf(WorkPhone), Sub(s) aNewPerson.WorkPhone = s)
    columns.Set(Of String)(NameOf(WorkUrl), Sub(s) aNewPerson.WorkUrl = s)
    ' The categories are loaded at most once per import call and reused for later cells. The
    ' cell is split on ";" and matched on lowercased descriptions, and parts are not trimmed, so
    ' "a; b" does not match "b". Repeated names collapse in the set, and a category is added
    ' only when CanAddItemToList accepts it.
    columns.Set(Of String)(NameOf(ContactCategories), Sub(s)
                                                        'Load the Contact Categories if we have not done so yet
                                                        If loadedContactCategories Is Nothing Then
                                                          Using conn = Connectivity.GetSqlConnection()
                                                            conn.Open()
                                                            loadedContactCategories = ContactCategory.Load(conn, Nothing)
                                                          End Using
                                                        End If

                                                        'The descriptions to search for
                                                        Dim searchContactCategoryDescriptions As New HashSet(Of String)(s.ToLower.Split(";"c))

                                                        'Get the collection of Codes to add
                                                        Dim ccToAdd = loadedContactCategories.Where(Function(cc) searchContactCategoryDescriptions.Contains(cc.Description.ToLower) AndAlso BusinessEntityBase.CanAddItemToList(Sub() aNewPerson.ContactCategories.Add(cc)))

                                                        aNewPerson.ContactCategories.AddRange(ccToAdd)
                                                      End Sub)

    Return aNewPerson
  End Function

  ''' <summary>
  ''' Exports a Person into a Local System
  ''' </summary>
  ''' <param name="columns"></param>
  Friend Shared Function ExportPerson(columns As ColumnList, p As Person) As ColumnList

    ' Addresses are exported through Address.ExportAddress.
    columns.Set(Of Address)(NameOf(WorkAddress), Function(x) x.WorkAddress, AddressOf Address.ExportAddress)
    columns.Set(Of Address)(NameOf(PersonalAddress), Function(x) x.PersonalAddress, AddressOf Address.ExportAddress)
    columns.Set(Of String)(NameOf(FirstName), Function(x) x.FirstName)
    columns.Set(Of String)(NameOf(MiddleNames), Function(x) x.MiddleNames)
    columns.Set(Of String)(NameOf(LastName), Function(x) x.LastName)
    columns.Set(Of String)(NameOf(Comment), Function(x) x.Comment)
    ' Field1 is the key the import uses to find the referral source code again.
    columns.Set(Of String)(NameOf(ReferralSource), Function(x) If(x.ReferralSource Is Nothing = True, Nothing, x.ReferralSource.Field1))
    columns.Set(Of String)(NameOf(DateOfBirth), Function(x) If(x.DateOfBirth.HasValue = False, Nothing, x.DateOfBirth.Value.ToShortDateString))
    columns.Set(Of String)(NameOf(Honorific), Function(x) x.Honorific)
    columns.Set(Of String)(NameOf(PersonalEmail), Function(x) x.PersonalEmail)
    columns.Set(Of String)(NameOf(PersonalFax), Function(x) x.PersonalFax)
    columns.Set(Of String)(NameOf(PersonalMobile), Function(x) x.PersonalMobile)
    columns.Set(Of String)(NameOf(PersonalPhone), Function(x) x.PersonalPhone)
    columns.Set(Of String)(NameOf(CompanyName), Function(x) x.CompanyName)
    columns.Set(Of String)(NameOf(JobDescription), Function(x) x.JobDescription)
    ' Exports the full name, which is the text the import compares when looking up the
    ' salesperson. A missing salesperson exports Nothing.
    columns.Set(Of String)(NameOf(Salesperson), Function(x) If(x.Salesperson Is Nothing = True, Nothing, x.Salesperson.CalculateFullName))
    columns.Set(Of String)(NameOf(WorkDirect), Function(x) x.WorkDirect)
    columns.Set(Of String)(NameOf(WorkEmail), Function(x) x.WorkEmail)
    columns.Set(Of String)(NameOf(WorkFax), Function(x) x.WorkFax)
    columns.Set(Of String)(NameOf(WorkMobile), Function(x) x.WorkMobile)
    columns.Set(Of String)(NameOf(WorkPhone), Function(x) x.WorkPhone)
    columns.Set(Of String)(NameOf(WorkUrl), Function(x) x.WorkUrl)
    ' Joined with ";" so the import can split it back into descriptions.
    columns.Set(Of String)(NameOf(ContactCategories), Function(x) String.Join(";", x.ContactCategories.Select(Function(cc) cc.Description)))
    columns.Set(Of Address)(NameOf(WorkAddress), Function(x) x.WorkAddress, AddressOf Address.ExportAddress)
    columns.Set(Of Address)(NameOf(PersonalAddress), Function(x) x.PersonalAddress, AddressOf Address.ExportAddress)

    Return columns

  End Function

#End Region

#Region " BEPropertyDescriptor Overrides "

  ''' <summary>
  ''' Shadows the base key with PersonId.
  ''' </summary>
  Public Overloads ReadOnly Property PrimaryKey As Guid
    Get
      Return PersonId
    End Get
  End Property

  Public ReadOnly Property PersonClientRelationships As IEnumerable(Of PersonClientRelationship)
    Get
      Return OkToReadAndLoad(m_PersonClientRelationshipsDescriptor)
    End Get
  End Property
  ''' <summary>
  ''' Each relationship collection is read through its descriptor. The loader receives the
  ''' connection and transaction and loads the relationships of this person.
  ''' </summary>
  Private ReadOnly m_PersonClientRelationshipsDescriptor As New BEApplyMultiReadPropertyDescriptor(Of Person, ClientBusinessEntityIdMap, PersonClientRelationship)(Function(conn, trans, token) PersonClientRelationship.Load(Me, conn, trans))

  Public ReadOnly Property PersonJobRelationships As IEnumerable(Of PersonJobRelationship)
    Get
      Return OkToReadAndLoad(m_PersonJobRelationshipsDescriptor)
    End Get
  End Property
  Private ReadOnly m_PersonJobRelationshipsDescriptor As New BEApplyMultiReadPropertyDescriptor(Of Person, JobBusinessEntityIdMap, PersonJobRelationship)(Function(conn, trans, token) PersonJobRelationship.Load(Me, conn, trans))

  Public ReadOnly Property PersonPersonRelationships As IEnumerable(Of PersonPersonRelationship)
    Get
      Return OkToReadAndLoad(m_PersonPersonRelationshipsDescriptor)
    End Get
  End Property
  Private ReadOnly m_PersonPersonRelationshipsDescriptor As New BEApplyMultiReadPropertyDescriptor(Of Person, PersonBusinessEntityIdMap, PersonPersonRelationship)(Function(conn, trans, token) PersonPersonRelationship.Load(Me, conn, trans))

  Public ReadOnly Property PersonOtherRelationships As IEnumerable(Of PersonOtherRelationship)
    Get
      Return OkToReadAndLoad(m_PersonOtherRelationshipsDescriptor)
    End Get
  End Property
  Private ReadOnly m_PersonOtherRelationshipsDescriptor As New BEApplyMultiReadPropertyDescriptor(Of Person, OtherBusinessEntityIdMap, PersonOtherRelationship)(Function(conn, trans, token) PersonOtherRelationship.Load(Me, conn, trans))

  Public ReadOnly Property PersonServiceProviderRelationships As IEnumerable(Of PersonServiceProviderRelationship)
    Get
      Return OkToReadAndLoad(m_PersonServiceProviderRelationshipsDescriptor)
    End Get
  End Property
  Private ReadOnly m_PersonServiceProviderRelationshipsDescriptor As New BEApplyMultiReadPropertyDescriptor(Of Person, ContactBusinessEntityIdMap, PersonServiceProviderRelationship)(Function(conn, trans, token) PersonServiceProviderRelationship.Load(Me, conn, trans))

  Public ReadOnly Property PersonJobEnquiries As IEnumerable(Of PersonJobEnquiry)
    Get
      Return OkToReadAndLoad(m_PersonJobEnquiriesDescriptor)
    End Get
  End Property
  Private ReadOnly m_PersonJobEnquiriesDescriptor As New BEApplyMultiReadPropertyDescriptor(Of Person, JobEnquiryBusinessEntityIdMap, PersonJobEnquiry)(Function(conn, trans, token) PersonJobEnquiry.Load(Me, conn, trans))

#End Region

#Region " Properties "

#Region " Salesperson "

  ''' <summary>
  ''' Every person can carry a salesperson.
  ''' </summary>
  Public Overrides ReadOnly Property HasSalesperson As Boolean
    Get
      Return True
    End Get
  End Property

#End Region


#Region " Contact Options "

  Public Shared ReadOnly Property Options As PersonOptions
    Get
      Return m_Options
    End Get
  End Property
  ''' <summary>
  ''' One options instance is shared by all persons.
  ''' </summary>
  Private Shared ReadOnly m_Options As New PersonOptions

#End Region

#Region " Optional and Mandatory Properties "

  Public Overrides ReadOnly Property IsNameRequired As Boolean
    Get
      'Returns true for persons
      Return True
    End Get
  End Property

  Public Overrides ReadOnly Property DefinedPersonalAddressRequired As Boolean
    Get
      'Returns true for persons
      Return True
    End Get
  End Property

  Public Overrides ReadOnly Property DefinedWorkAddressRequired As Boolean
    Get
      'Returns true for persons
      Return True
    End Get
  End Property

  Public Overrides ReadOnly Property ParentClient As BusinessEntity
    Get
      'Get the parent client
      Dim Client As Client = Me.Client
      ' Returns Nothing when there is no client, otherwise the client as a BusinessEntity.
      Return If(Client Is Nothing, Client, CType(Client, BusinessEntity))
    End Get
  End Property

#End Region

#Region " Full Name Only Base Person "

  ''' <summary>
  ''' Marks this person as a full-name-only contact.
  ''' </summary>
  Protected Friend Sub PreInitialiseFullNameOnlyInstance()
    'Check that we are not both a person and an organisation
    If TypeOf CType(Me, BusinessEntity) Is Organisation Then Throw New Exception("PreInitialiseFullNameOnlyInstance is only accessible from Organisation")

    'Mark as FullNameOnly Contact
    Me.ContactType = OnSiteBusinessEntityBase.PersonContactTypeEnum.FullNameOnlyPersonEnum

  End Sub


#End Region

#Region " Contact Flags "

  Public ReadOnly Property ContactFlags As String
    Get
      Return m_ContactFlags
    End Get
  End Property

#End Region

#Region " Client Unique Id Descriptor "

  ''' <summary>
  ''' Returns Nothing when the person has no client.
  ''' </summary>
  Public ReadOnly Property ClientUniqueId As String
    Get
      'If there isn't a client return nothing
      If Me.Client Is Nothing Then Return Nothing

      'Return The UniqueId
      Return Me.Client.ClientUniqueId
    End Get
  End Property

#End Region

#Region " Contact Category "

  ''' <summary>
  ''' Default property that tests category membership by descriptor. It is False when the domain
  ''' yields no codes for the descriptor, and True when any of this person's categories uses one
  ''' of them.
  ''' </summary>
  Default Protected ReadOnly Property HasContactCategory(contactCategoryDescriptor As String) As Boolean
    Get
      'Get the collection of Contact Category Descriptions to search
      Dim contactCategories As IEnumerable(Of Code) = OnSiteBusinessEntityBase.Code.GetDescriptorCodes(s_ContactCategoryDomain, contactCategoryDescriptor)

      'If there are none then mark us as not
      If contactCategories Is Nothing Then Return False

      'Return the value
      Return Me.ContactCategories.Any(Function(cc) contactCategories.Contains(cc.ContactCategoryCode))
    End Get
  End Property

#End Region

#End Region

#Region " Methods "

#Region " Add Contact Category "

  ''' <summary>
  ''' Adds the Contact Categories whose descriptions are in the supplied list
  ''' </summary>
  ''' <param name="contactCategoryDescriptorList">A semicolon separated list of the descriptions of the Contact Categories you wish to add</param>
  Public Sub AddContactCategories(contactCategoryDescriptorList As String)

    'Get the collection of Contact Category Descriptions to search
    Dim contactCategoryCodes As IEnumerable(Of ContactCategory) = ContactCategory.Load(Nothing)

    'Get the code that matches the descriptor
    Dim searchContactCategoryCodes As HashSet(Of String) = New HashSet(Of String)(contactCategoryDescriptorList.ToLower.Split(";"c))

    'Get the collection of Codes to add
    Dim ccToAdd = contactCategoryCodes.Where(Function(cc) searchContactCategoryCodes.Contains(cc.Description.ToLower) AndAlso BusinessEntityBase.CanAddItemToList(Sub() Me.ContactCategories.Add(cc)))

    ' Same matching rules as the import: split on ";", compared in lower case, no trimming. The
    ' list passed in must not be Nothing, since ToLower is called on it.
    Me.ContactCategories.AddRange(ccToAdd)

  End Sub

#End Region

#End Region

#Region " Overrides "

  Protected Overloads Overrides Function GetRootDocumentContainer(permissionAssister As PermissionAssister, persisting As Boolean) As ReferenceDocumentCollection
    'Get our container
    Return MyBase.GetRootDocumentContainer(permissionAssister, persisting)
  End Function

  Public Overrides ReadOnly Property Connection As System.Data.SqlClient.SqlConnection
    Get
      'Return the Connection
      Return MyBase.Connection
    End Get
  End Property

  Public Overrides ReadOnly Property Transaction As System.Data.SqlClient.SqlTransaction
    Get
      'Return the Transaction
      Return MyBase.Transaction
    End Get
  End Property

  ''' <summary>
  ''' The document number is the contact id left-padded with zeros to 15 characters. For example,
  ''' 42 becomes "000000000000042". Longer ids are not cut.
  ''' </summary>
  Protected Overrides Sub AddDefaultDocumentTags(taggedNames As NameValueCollection)

    'Document Number 
    taggedNames.Add(s_DocumentNumberDescriptor.Name, CStr(Me.ContactId).PadLeft(15, "0"c))

  End Sub

#End Region

#Region " Reset "

  ''' <summary>
  ''' Realigns the default home address before the inherited reset, matching what the constructor
  ''' does.
  ''' </summary>
  Protected Overrides Sub Reset()
    'Align the Default Home address
    AlignDefaultHomeAddress()

    'Reset the Inherited
    MyBase.Reset()
  End Sub

#End Region

#Region " Contact Addresses "

  Private Function CreateAndAlignWorkAddress() As Address

    'Set the Default Work Name
    Dim name As String = OnSiteBusinessEntityBase.DefaultWorkAddressName
    Return CreateNewAddressWithValues(name)
  End Function

  Private Function CreateAndAlignPersonalAddress() As Address

    'Set the Default Home Name
    Dim name As String = OnSiteBusinessEntityBase.DefaultHomeAddressName

    Return CreateNewAddressWithValues(name)

  End Function

  ''' <summary>
  ''' Each address is a PersonAddress bound to this person, so its permission checks see this
  ''' person's persistence state. Defaults are applied first, then the address is initialised with
  ''' the supplied name and a single-line layout.
  ''' </summary>
  Private Function CreateNewAddressWithValues(name As String) As Address
    Dim layout As String =
        "{SingleLineAddress}"

    'Create/return a new Address and initialise it with the supplied name
    Dim PersonalAddress As New PersonAddress(Me, IsEditableOffline)

    'Call Load Defaults
    PersonalAddress.SetDefaults()

    'Initialise it
    CreateNewAddressWithValues = PersonalAddress.InitialiseAddress(name, layout, True)

  End Function

#End Region

#Region " Document Management "

  ''' <summary>
  ''' Returns a name that will describe the files that relate to this document
  ''' </summary>
  Public Overrides ReadOnly Property MultipleFilePrefix As String
    Get
      ' Prefix used when naming files that belong to a person's documents.
      Return "Person_"
    End Get
  End Property

#End Region

#Region " Validate "

  Public Overrides Sub Validate()
    'Validate the inherited
    MyBase.Validate()

    'Check that we are not both a person and an organisation
    If TypeOf CType(Me, BusinessEntity) Is Organisation Then Throw New Exception("Validate: Person Attributes exist in Organisation")
  End Sub

#End Region

#Region " Name Parsing For Person "

  ''' <summary>
  ''' The work email is preferred over the personal one, and whitespace-only addresses count as
  ''' absent. Returns an empty string when neither is set.
  ''' </summary>
  Private Function EmailAddressToExtractNameFrom() As String
    'If we have an email address
    If Not String.IsNullOrWhiteSpace(Me.WorkEmail) Then

      'Yes. Use the work email address
      Return Me.WorkEmail

    ElseIf Not String.IsNullOrWhiteSpace(Me.PersonalEmail) Then
      'Yes. Use the home email address
      Return Me.PersonalEmail

    Else
      'No email addresses
      Return ""
    End If

  End Function

  ''' <summary>
  ''' The name is derived from whichever email EmailAddressToExtractNameFrom picks.
  ''' </summary>
  Public Sub UpdateNames()

    'Derive name from the work email address if it is present. The home email address otherwise
    Me.BeforeFormatFullName(EmailAddressToExtractNameFrom)

  End Sub

#End Region

#Region " General Entity Links "

  ''' <summary>
  ''' The message is addressed through the recipients chain to this person.
  ''' </summary>
  Public Function CreateNewEmailMessageToContact(from As ServiceProviderUser) As Message
    'Create the base message
    Return CreateNewEmailMessage(from, New PropertyChain(m_MessageRecipientsDescriptor, PersonMessageRecipient.PersonDescriptor))
  End Function

#End Region

#Region " Workflow "

  ''' <summary>
  ''' Return the first workflow, if any, or create a new Unstarted One. If a new one was created, then it is not automatically associated with this client
  ''' </summary>
  Public Function CreateDefaultWorkflow() As PersonWorkflow

    'If we are
    If Me.Workflows.Count() <> 0 Then Return CType(Me.Workflows(0), PersonWorkflow)

    'we need to create a workflow, but not start it.
    Return CType(Me.CreateNewWorkflow(OnSiteBusinessEntityBase.OnSiteBusinessEntityBaseOptions.DefaultWorkflow), PersonWorkflow)
  End Function

#End Region

End Class
