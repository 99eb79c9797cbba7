' Person is a contact entity that extends Contact with personal contact details, name parts,
' employment details, logon settings and five kinds of relationship collections. The attribute on
' each property names its database column and type, and the permission tokens attach permission
' codes to the class and to individual properties. Every editable setter follows the same order:
' normalise the value, compare it with the stored field, raise OnPropertyChanging, assign,
' validate where needed, then raise OnPropertyChanged for the property and for any calculated
' property built from it. Relationship collections and the personal address are filled by
' Ensure…LateLoaded calls the first time they are read, and the calculated properties read through
' those getters, so reading one can trigger a load. Shared descriptors identify each property in
' change notifications, and the private m_ fields at the end hold the state that all the accessors
' share.
Option Strict On
Option Explicit On
Option Infer Off

Imports FenvoRix.Foundation

#If MOBILE Then
Imports System.ComponentModel
#Else
Imports System.Drawing
Imports System.ServiceModel
#End If

<ClassPermissionToken(PermissionCodeEnum.Person_Search)>
<ClassPermissionToken(PermissionCodeEnum.Person_Get)>
<ClassPermissionToken(PermissionCodeEnum.Person_Add)>
<ClassPermissionToken(PermissionCodeEnum.Person_ChangeAudit)>
<ClassPermissionToken(PermissionCodeEnum.Person_CreateUserAccount)>
<ClassPermissionToken(PermissionCodeEnum.Person_Update)>
Public Partial Class Person
  Inherits Contact
  Implements IEmailRecipientContainer, IRootDocumentContainer

#Region "Primary Keys"
  ''' <summary>
  ''' Overridden only so the attribute can map the inherited key to the PersonID column; the value
  ''' itself comes unchanged from Contact.
  ''' </summary>
  <BusinessEntityPropertyDescriptor(SqlDbType.UniqueIdentifier, DatabaseColumnName:="PersonID")>
  Public Overrides ReadOnly Property PrimaryKey As Guid
    Get
      Return MyBase.PrimaryKey
    End Get
  End Property

  ''' <summary>
  ''' Another name for PrimaryKey, so PersonID and PrimaryKey always return the same Guid;
  ''' DebuggerStepThrough stops the debugger from stepping into this getter.
  ''' </summary>
  Public ReadOnly Property PersonID As Guid
    <DebuggerStepThrough> Get
      Return PrimaryKey
    End Get
  End Property

#End Region

#Region "IEquatable/IEquatable"
  ''' <summary>
  ''' The alias follows FullName, so it changes whenever a name part changes; DisplayName below
  ''' returns the same value.
  ''' </summary>
  Public Overrides Function GetAlias() As String
    Return FullName
  End Function

#End Region
  ''' <summary>
  ''' Sets defaults that differ from the type defaults: no screen opens on logon, the person starts
  ''' active, zoom starts at 100, and the document directory number gets its own WriteOnce(Of
  ''' Integer) instance, so that field is not Nothing after construction.
  ''' </summary>
  Public Sub New()
    MyBase.New()
    m_AutoScreenOpenOnLogon = AutoScreenEnum.NoScreen
    m_IsActive = True
    m_ZoomPercentage = 100
    m_DocumentDirectoryNumber = New WriteOnce(Of Integer)()
  End Sub

  ''' <summary>
  ''' The foreign key is stored in the PersonalAddressID column. Unlike the collection getters, this
  ''' getter calls the loader on every read without first checking the field, so that loader must
  ''' itself skip work once the address is present.
  ''' </summary>
  <BusinessEntityPropertyDescriptor(System.Data.SqlDbType.UniqueIdentifier, IsForeignKey:=True, DatabaseColumnName:="PersonalAddressID", EditableOffline:=True)>
  Public ReadOnly Property PersonalAddress As Address
    Get
      EnsurePersonalAddressIsLateLoaded(Nothing, Nothing)
      Return m_PersonalAddress
    End Get
  End Property

  <BusinessEntityPropertyDescriptor(SqlDbType.NVarChar, IsNullable:=True, MaxLength:=250, EditableOffline:=True)>
  <PropertyPermissionToken(PermissionCodeEnum.Person_Update_PrivilegedUpdateSensitivePersonalInfo)>
  <PropertyPermissionToken(PermissionCodeEnum.Person_Update_PrivilegedViewSensitivePersonalInfo)>
  Public Property PersonalEmail() As String
    Get
      Return m_PersonalEmail
    End Get
    Set(ByVal value As String)
      If Not String.IsNullOrEmpty(value) Then value = value.Trim
      ' Nothing is raised unless the value really changed. OnPropertyChanging must come before the
      ' assignment so listeners can still see the old value.
      If Not String.Equals(value, m_PersonalEmail) Then
        OnPropertyChanging()
        m_PersonalEmail = value
        ' Validation reads the value back through the getter after the assignment, and this field
        ' uses the email check rather than the plain string check used by the other contact
        ' fields.
        ValidateEmailProperty(PersonalEmailDescriptor, PersonalEmail)
        OnPropertyChanged(PersonalEmailDescriptor, PropertyChangeBehaviourEnum.Normal)
        ' PersonalPrimaryCommunicationValue may return this email, so its change is also
        ' announced. That happens whatever communication method is selected, and the fax, mobile
        ' and phone setters do the same.
        OnPropertyChanged(PersonalPrimaryCommunicationValueDescriptor, PropertyChangeBehaviourEnum.Normal)
      End If
    End Set
  End Property

  <BusinessEntityPropertyDescriptor(SqlDbType.NVarChar, IsNullable:=True, MaxLength:=50, EditableOffline:=True)>
  <PropertyPermissionToken(PermissionCodeEnum.Person_Update_PrivilegedUpdateSensitivePersonalInfo)>
  <PropertyPermissionToken(PermissionCodeEnum.Person_Update_PrivilegedViewSensitivePersonalInfo)>
  Public Property PersonalFax() As String
    Get
      Return m_PersonalFax
    End Get
    Set(ByVal value As String)
      If Not String.IsNullOrEmpty(value) Then value = value.Trim
      If Not String.Equals(value, m_PersonalFax) Then
        OnPropertyChanging()
        m_PersonalFax = value
        ' The same trim, compare and notify sequence as PersonalEmail, but the value goes through
        ' ValidateStringProperty instead of the email check.
        ValidateStringProperty(PersonalFaxDescriptor, PersonalFax)
        OnPropertyChanged(PersonalFaxDescriptor, PropertyChangeBehaviourEnum.Normal)
        OnPropertyChanged(PersonalPrimaryCommunicationValueDescriptor, PropertyChangeBehaviourEnum.Normal)
      End If
    End Set
  End Property

  <BusinessEntityPropertyDescriptor(SqlDbType.NVarChar, IsNullable:=True, MaxLength:=50, EditableOffline:=True)>
  <PropertyPermissionToken(PermissionCodeEnum.Person_Update_PrivilegedUpdateSensitivePersonalInfo)>
  <PropertyPermissionToken(PermissionCodeEnum.Person_Update_PrivilegedViewSensitivePersonalInfo)>
  Public Property PersonalMobile() As String
    Get
      Return m_PersonalMobile
    End Get
    Set(ByVal value As String)
      If Not String.IsNullOrEmpty(value) Then value = value.Trim
      If Not String.Equals(value, m_PersonalMobile) Then
        OnPropertyChanging()
        m_PersonalMobile = value
        ' Mobile follows the fax pattern exactly; any change here also refreshes the derived
        ' communication value.
        ValidateStringProperty(PersonalMobileDescriptor, PersonalMobile)
        OnPropertyChanged(PersonalMobileDescriptor, PropertyChangeBehaviourEnum.Normal)
        OnPropertyChanged(PersonalPrimaryCommunicationValueDescriptor, PropertyChangeBehaviourEnum.Normal)
      End If
    End Set
  End Property

  <BusinessEntityPropertyDescriptor(SqlDbType.NVarChar, IsNullable:=True, MaxLength:=50, EditableOffline:=True)>
  <PropertyPermissionToken(PermissionCodeEnum.Person_Update_PrivilegedUpdateSensitivePersonalInfo)>
  <PropertyPermissionToken(PermissionCodeEnum.Person_Update_PrivilegedViewSensitivePersonalInfo)>
  Public Property PersonalPhone() As String
    Get
      Return m_PersonalPhone
    End Get
    Set(ByVal value As String)
      If Not String.IsNullOrEmpty(value) Then value = value.Trim
      If Not String.Equals(value, m_PersonalPhone) Then
        OnPropertyChanging()
        m_PersonalPhone = value
        ' Phone follows the fax pattern exactly; any change here also refreshes the derived
        ' communication value.
        ValidateStringProperty(PersonalPhoneDescriptor, PersonalPhone)
        OnPropertyChanged(PersonalPhoneDescriptor, PropertyChangeBehaviourEnum.Normal)
        OnPropertyChanged(PersonalPrimaryCommunicationValueDescriptor, PropertyChangeBehaviourEnum.Normal)
      End If
    End Set
  End Property

  <BusinessEntityPropertyDescriptor(SqlDbType.Int, EditableOffline:=True)>
  <PropertyPermissionToken(PermissionCodeEnum.Person_Update_PrivilegedUpdateSensitivePersonalInfo)>
  <PropertyPermissionToken(PermissionCodeEnum.Person_Update_PrivilegedViewSensitivePersonalInfo)>
  Public Property PersonalPrimaryCommunicationMethod() As PrimaryCommunicationMethodEnum
    Get
      Return m_PersonalPrimaryCommunicationMethod
    End Get
    Set(ByVal value As PrimaryCommunicationMethodEnum)
      ' Object.Equals boxes both enum values and compares them by value. Three notifications
      ' follow, because both the displayed method text and the selected contact value depend on
      ' this field.
      If Not Object.Equals(value, m_PersonalPrimaryCommunicationMethod) Then
        OnPropertyChanging()
        m_PersonalPrimaryCommunicationMethod = value
        OnPropertyChanged(PersonalPrimaryCommunicationMethodDescriptor, PropertyChangeBehaviourEnum.Normal)
        OnPropertyChanged(PersonalPrimaryCommunicationValueDescriptor, PropertyChangeBehaviourEnum.Normal)
        OnPropertyChanged(PersonalPrimaryCommunicationMethodGuiDescriptor, PropertyChangeBehaviourEnum.Normal)
      End If
    End Set
  End Property

#Region "System"


#End Region

#Region "System Activity Security"
#End Region

#Region "System Activity How"
#End Region


#Region "Demographic Data"
  <BusinessEntityPropertyDescriptor(SqlDbType.NVarChar, MaxLength:=20, IsNullable:=True, EditableOffline:=True)>
  Public Property Honorific() As String
    Get
      Return m_Honorific
    End Get
    Set(ByVal value As String)
      ' Trimmed and compared in the same way as the contact fields, but it is validated only as a
      ' plain string with a maximum length of 20 in its attribute.
      If Not String.IsNullOrEmpty(value) Then value = value.Trim
      If Not String.Equals(value, m_Honorific) Then
        OnPropertyChanging()
        m_Honorific = value
        ValidateStringProperty(HonorificDescriptor, Honorific)
        OnPropertyChanged(HonorificDescriptor, PropertyChangeBehaviourEnum.Normal)
      End If
    End Set
  End Property


  <BusinessEntityPropertyDescriptor(SqlDbType.NVarChar, MaxLength:=50, IsNullable:=True, EditableOffline:=True)>
  Public Property FirstName() As String
    <DebuggerStepThrough()>
    Get
      ' The getter turns a stored Nothing into String.Empty, so callers never receive Nothing. The
      ' setter, however, compares against the raw field, so assigning "" when the field holds
      ' Nothing still counts as a change and raises notifications.
      If Not String.IsNullOrEmpty(m_FirstName) Then Return m_FirstName
      Return String.Empty
    End Get
    Set(ByVal value As String)
      If Not String.IsNullOrEmpty(value) Then value = value.Trim
      If Not String.Equals(value, m_FirstName) Then
        OnPropertyChanging()
        m_FirstName = value
        ValidateStringProperty(FirstNameDescriptor, FirstName)
        OnPropertyChanged(FirstNameDescriptor, PropertyChangeBehaviourEnum.Normal)
        ' FullName is calculated on every read, so each name-part setter must announce it or bound
        ' views keep showing the old full name.
        OnPropertyChanged(FullNameDescriptor, PropertyChangeBehaviourEnum.Normal)
      End If
    End Set
  End Property

  <BusinessEntityPropertyDescriptor(SqlDbType.NVarChar, MaxLength:=50, IsNullable:=True, EditableOffline:=True)>
  Public Property MiddleNames() As String
    <DebuggerStepThrough()>
    Get
      ' Same rule as FirstName: readers get String.Empty rather than Nothing.
      If Not String.IsNullOrEmpty(m_MiddleNames) Then Return m_MiddleNames
      Return String.Empty
    End Get
    Set(ByVal value As String)
      If Not String.IsNullOrEmpty(value) Then value = value.Trim
      If Not String.Equals(value, m_MiddleNames) Then
        OnPropertyChanging()
        m_MiddleNames = value
        ValidateStringProperty(MiddleNamesDescriptor, MiddleNames)
        OnPropertyChanged(MiddleNamesDescriptor, PropertyChangeBehaviourEnum.Normal)
        OnPropertyChanged(FullNameDescriptor, PropertyChangeBehaviourEnum.Normal)
      End If
    End Set
  End Property

  <BusinessEntityPropertyDescriptor(SqlDbType.NVarChar, MaxLength:=50, IsNullable:=True, EditableOffline:=True)>
  Public Property LastName() As String
    <DebuggerStepThrough()>
    Get
      ' Same rule as FirstName: readers get String.Empty rather than Nothing.
      If Not String.IsNullOrEmpty(m_LastName) Then Return m_LastName
      Return String.Empty
    End Get
    Set(ByVal value As String)
      If Not String.IsNullOrEmpty(value) Then value = value.Trim
      If Not String.Equals(value, m_LastName) Then
        OnPropertyChanging()
        m_LastName = value
        ValidateStringProperty(LastNameDescriptor, LastName)
        OnPropertyChanged(LastNameDescriptor, PropertyChangeBehaviourEnum.Normal)
        OnPropertyChanged(FullNameDescriptor, PropertyChangeBehaviourEnum.Normal)
      End If
    End Set
  End Property

  ''' <summary>
  ''' Overridden only to attach the salesperson view and update permission tokens; both accessors go
  ''' straight to Contact.
  ''' </summary>
  <PropertyPermissionToken(PermissionCodeEnum.Person_Update_PrivilegedViewSalesperson)>
  <PropertyPermissionToken(PermissionCodeEnum.Person_Update_PrivilegedUpdateSalesperson)>
  Public Overrides Property Salesperson() As Person
    Get
      Return MyBase.Salesperson
    End Get
    Set(ByVal value As Person)
      MyBase.Salesperson = value
    End Set
  End Property

#End Region

#Region "Employment Details"
  <BusinessEntityPropertyDescriptor(SqlDbType.DateTime, IsNullable:=True, EditableOffline:=True)>
  <PropertyPermissionToken(PermissionCodeEnum.Person_Update_PrivilegedUpdateSensitivePersonalInfo)>
  <PropertyPermissionToken(PermissionCodeEnum.Person_Update_PrivilegedViewSensitivePersonalInfo)>
  Public Property DateOfBirth() As Date?
    Get
      Return m_DateOfBirth
    End Get
    Set(value As Date?)
      ' Nullable.Equals treats two Nothing values as equal and Nothing against a date as
      ' different, so clearing a set date raises a change.
      If Not Nullable.Equals(value, m_DateOfBirth) Then
        OnPropertyChanging()
        m_DateOfBirth = value
        ValidateDateProperty(DateOfBirthDescriptor, DateOfBirth)
        OnPropertyChanged(DateOfBirthDescriptor, PropertyChangeBehaviourEnum.Normal)
      End If
    End Set
  End Property

  <BusinessEntityPropertyDescriptor(SqlDbType.NVarChar, IsNullable:=True, MaxLength:=100, EditableOffline:=True)>
  <PropertyPermissionToken(PermissionCodeEnum.Person_Update_PrivilegedUpdateSensitivePersonalInfo)>
  <PropertyPermissionToken(PermissionCodeEnum.Person_Update_PrivilegedViewSensitivePersonalInfo)>
  Public Property CompanyName() As String
    Get
      Return m_CompanyName
    End Get
    Set(ByVal value As String)
      ' Trimmed, compared and validated like the other free-text fields; the attribute allows up
      ' to 100 characters.
      If Not String.IsNullOrEmpty(value) Then value = value.Trim
      If Not String.Equals(value, m_CompanyName) Then
        OnPropertyChanging()
        m_CompanyName = value
        ValidateStringProperty(CompanyNameDescriptor, CompanyName)
        OnPropertyChanged(CompanyNameDescriptor, PropertyChangeBehaviourEnum.Normal)
      End If
    End Set
  End Property

  <BusinessEntityPropertyDescriptor(SqlDbType.NVarChar, MaxLength:=200, IsNullable:=True, EditableOffline:=True)>
  <PropertyPermissionToken(PermissionCodeEnum.Person_Update_PrivilegedCanSyncOffline)>
  <PropertyPermissionToken(PermissionCodeEnum.Person_Update_PrivilegedUpdateSensitivePersonalInfo)>
  <PropertyPermissionToken(PermissionCodeEnum.Person_Update_PrivilegedViewSensitivePersonalInfo)>
  Public Property JobDescription() As String
    <DebuggerStepThrough()>
    Get
      Return m_JobDescription
    End Get
    Set(ByVal value As String)
      ' Besides the sensitive-info tokens, this property also carries the CanSyncOffline
      ' permission code. Its value is trimmed, compared and validated like the other free-text
      ' fields.
      If Not String.IsNullOrEmpty(value) Then value = value.Trim
      If Not String.Equals(value, m_JobDescription) Then
        OnPropertyChanging()
        m_JobDescription = value
        ValidateStringProperty(JobDescriptionDescriptor, JobDescription)
        OnPropertyChanged(JobDescriptionDescriptor, PropertyChangeBehaviourEnum.Normal)
      End If
    End Set
  End Property
#End Region

#Region "Relationships to Business Entities"
  <BusinessEntityPropertyDescriptor>
  <PropertyPermissionToken(PermissionCodeEnum.Person_GetJobEnquiries)>
  <PropertyPermissionToken(PermissionCodeEnum.Person_UpdateJobEnquiries)>
  Public ReadOnly Property JobEnquiries As BusinessEntityCollection(Of PersonJobEnquiry)
    Get
      ' The loader runs only while the field is Nothing, so later reads return the same collection
      ' object. The getter returns whatever the loader left in the field.
      If m_JobEnquiries Is Nothing Then EnsureJobEnquiriesAreLateLoaded(Nothing, Nothing)
      Return m_JobEnquiries
    End Get
  End Property

  <BusinessEntityPropertyDescriptor>
  <PropertyPermissionToken(PermissionCodeEnum.Person_GetSubscriptions)>
  <PropertyPermissionToken(PermissionCodeEnum.Person_UpdateSubscriptions)>
  Public ReadOnly Property PersonSubscriptions As BusinessEntityCollection(Of PersonSubscription)
    Get
      ' Loaded on first read in the same way as JobEnquiries, and
      ' PersonSubscriptionsCommaDelimited reads through this getter.
      If m_PersonSubscriptions Is Nothing Then EnsurePersonSubscriptionsAreLateLoaded(Nothing, Nothing)
      Return m_PersonSubscriptions
    End Get
  End Property

  <BusinessEntityPropertyDescriptor>
  <PropertyPermissionToken(PermissionCodeEnum.Person_GetRelationships)>
  <PropertyPermissionToken(PermissionCodeEnum.Person_UpdateRelationships)>
  Public ReadOnly Property PersonServiceProviderRelationships As BusinessEntityCollection(Of PersonServiceProviderRelationship)
    Get
      ' This getter and the four relationship getters below each load on first read, and
      ' PersonRelationships and AllEntitiesFullNameInRelationshipsCommaDelimited read all five of
      ' them.
      If m_PersonServiceProviderRelationships Is Nothing Then EnsurePersonServiceProviderRelationshipsAreLateLoaded(Nothing, Nothing)
      Return m_PersonServiceProviderRelationships
    End Get
  End Property

  <BusinessEntityPropertyDescriptor>
  <PropertyPermissionToken(PermissionCodeEnum.Person_GetRelationships)>
  <PropertyPermissionToken(PermissionCodeEnum.Person_UpdateRelationships)>
  Public ReadOnly Property PersonClientRelationships As BusinessEntityCollection(Of PersonClientRelationship)
    Get
      If m_PersonClientRelationships Is Nothing Then EnsurePersonClientRelationshipsAreLateLoaded(Nothing, Nothing)
      Return m_PersonClientRelationships
    End Get
  End Property

  <BusinessEntityPropertyDescriptor>
  <PropertyPermissionToken(PermissionCodeEnum.Person_GetRelationships)>
  <PropertyPermissionToken(PermissionCodeEnum.Person_UpdateRelationships)>
  Public ReadOnly Property PersonJobRelationships As BusinessEntityCollection(Of PersonJobRelationship)
    Get
      If m_PersonJobRelationships Is Nothing Then EnsurePersonJobRelationshipsAreLateLoaded(Nothing, Nothing)
      Return m_PersonJobRelationships
    End Get
  End Property

  <BusinessEntityPropertyDescriptor>
  <PropertyPermissionToken(PermissionCodeEnum.Person_GetRelationships)>
  <PropertyPermissionToken(PermissionCodeEnum.Person_UpdateRelationships)>
  Public ReadOnly Property PersonPersonRelationships As BusinessEntityCollection(Of PersonPersonRelationship)
    Get
      If m_PersonPersonRelationships Is Nothing Then EnsurePersonPersonRelationshipsAreLateLoaded(Nothing, Nothing)
      Return m_PersonPersonRelationships
    End Get
  End Property

  <BusinessEntityPropertyDescriptor>
  <PropertyPermissionToken(PermissionCodeEnum.Person_GetRelationships)>
  <PropertyPermissionToken(PermissionCodeEnum.Person_UpdateRelationships)>
  Public ReadOnly Property PersonOtherRelationships() As BusinessEntityCollection(Of PersonOtherRelationship)
    Get
      If m_PersonOtherRelationships Is Nothing Then EnsurePersonOtherRelationshipsAreLateLoaded(Nothing, Nothing)
      Return m_PersonOtherRelationships
    End Get
  End Property
#End Region

#Region "Calculated Properties"
  Public ReadOnly Property AutoScreenOpenOnLogonDescription As String
    Get
      ' NoScreen, which is the constructor default, gives an empty string. Any other value is
      ' shown as its enum name run through ToSpaceSeperatedPascalCaseString.
      Return If(AutoScreenOpenOnLogon = AutoScreenEnum.NoScreen, String.Empty, AutoScreenOpenOnLogon.ToString.ToSpaceSeperatedPascalCaseString)
    End Get
  End Property

  <BusinessEntityPropertyDescriptor>
  Public ReadOnly Property ManagerName As String
    Get
      ' Returns Nothing, not String.Empty, when there is no manager, so callers must handle a null
      ' name.
      If Manager Is Nothing Then Return Nothing Else Return Manager.FullName
    End Get
  End Property

  <BusinessEntityPropertyDescriptor>
  Public ReadOnly Property PersonalPrimaryCommunicationMethodGui As String
    Get
      ' Built from the enum name on each read, so it changes only through the method setter, which
      ' announces this property.
      Return PersonalPrimaryCommunicationMethod.ToString.ToSpaceSeperatedPascalCaseString
    End Get
  End Property


  <BusinessEntityPropertyDescriptor>
  Public ReadOnly Property PersonalPrimaryCommunicationValue As String
    Get
      ' Email, Fax, Mobile and Phone each map to their own personal field, and those fields can
      ' still be Nothing. Any other method value falls to Case Else and gives String.Empty.
      Select Case PersonalPrimaryCommunicationMethod
        Case PrimaryCommunicationMethodEnum.Email
          Return PersonalEmail
        Case PrimaryCommunicationMethodEnum.Fax
          Return PersonalFax
        Case PrimaryCommunicationMethodEnum.Mobile
          Return PersonalMobile
        Case PrimaryCommunicationMethodEnum.Phone
          Return PersonalPhone
        Case Else : Return String.Empty
      End Select
    End Get
  End Property

  <BusinessEntityPropertyDescriptor>
  Public ReadOnly Property PersonSubscriptionsCommaDelimited As String
    Get
      ' Reading this can trigger the subscriptions load. Only rows with IsSubscribed set
      ' contribute, each through its EmailingList description.
      Return PersonSubscriptions.Where(Function(ps) ps.IsSubscribed).ToCommaSeperatedString(Function(ps) ps.EmailingList.Description)
    End Get
  End Property


#Region "Full Name"
  <BusinessEntityPropertyDescriptor>
  <PropertyPermissionToken(PermissionCodeEnum.Person_Update_PrivilegedCanSyncOffline)>
  <PropertyPermissionToken(PermissionCodeEnum.Person_Update_PrivilegedViewSensitivePersonalInfo)>
  <PropertyPermissionToken(PermissionCodeEnum.Person_Update_PrivilegedUpdateSensitivePersonalInfo)>
  Public Overridable ReadOnly Property FullName As String
    Get
      ' Nothing is cached, so every read recalculates the name; that is why the first, middle and
      ' last name setters raise FullNameDescriptor.
      Return CalculateFullName()
    End Get
  End Property
#End Region

#End Region

#Region "Derived and Calculated Properties"

  Public ReadOnly Property PersonalAddressSingleLine As String
    Get
      ' Reads through PersonalAddress, so it triggers the address loader and depends on it having
      ' produced an address.
      Return PersonalAddress.SingleLineAddress
    End Get
  End Property

  Public ReadOnly Property ExternallyLinked As Boolean
    Get
      ' Any non-zero value of SynchronisedByGateway after CInt counts as externally linked; zero
      ' means not linked.
      Return (CInt(SynchronisedByGateway) <> 0)
    End Get
  End Property

  Public ReadOnly Property PersonRelationships As IEnumerable(Of PersonRelationship)
    Get
      ' OfType lifts the first collection to PersonRelationship so that the other four can be
      ' unioned with it. Reading this property touches all five getters and so loads every
      ' relationship kind. Union drops duplicates under default equality and is deferred, so the
      ' collections are enumerated only when the result is enumerated.
      Return PersonServiceProviderRelationships.OfType(Of PersonRelationship).Union(
                         PersonClientRelationships).Union(
                         PersonJobRelationships).Union(
                         PersonPersonRelationships).Union(
                         PersonOtherRelationships)
    End Get
  End Property


  ''' <summary>
  ''' Same value as GetAlias; both follow FullName.
  ''' </summary>
  Public Overrides ReadOnly Property DisplayName As String
    Get
      Return FullName
    End Get
  End Property


#End Region


  Public ReadOnly Property AllEntitiesFullNameInRelationshipsCommaDelimited() As String
    Get
      ' Each relationship kind becomes its own comma-separated string, taken from job contract
      ' numbers, client and service-provider preferred names, the related person's full name, and
      ' the Other value.
      Dim jobs As String = PersonJobRelationships.ToCommaSeperatedString(Function(x) x.Job.ContractNo)
      Dim clients As String = PersonClientRelationships.ToCommaSeperatedString(Function(x) x.Client.OrganisationPreferredName)
      Dim conversation As String = PersonPersonRelationships.ToCommaSeperatedString(Function(x) x.Person2.FullName)
      Dim others As String = PersonOtherRelationships.ToCommaSeperatedString(Function(x) x.Other)
      Dim serviceProviders As String = PersonServiceProviderRelationships.ToCommaSeperatedString(Function(x) x.ServiceProvider.OrganisationPreferredName)
      ' Kinds whose string is empty or whitespace are dropped before joining, so no blank entries
      ' appear. For example, if jobs gives "A", others gives "B" and the other three give "", the
      ' result is "A, B". The order here differs from the order used by PersonRelationships.
      Return String.Join(", ", {jobs, clients, conversation, others, serviceProviders}.Where(Function(x) Not String.IsNullOrWhiteSpace(x)))
    End Get
  End Property

  Public Function GetLastLogonToolTip() As String
    ' A LastLogon with no value gives the never-logged-on message rather than formatting an empty
    ' date.
    If Not LastLogon.HasValue Then
      Return $"{FullName} has never logged on."
    Else
      ' The interpolated string formats with the current culture: D gives the long date and T
      ' gives the long time of the same timestamp.
      Return $"{FullName} last logged-on on {LastLogon:D} at {LastLogon:T}."
    End If
  End Function


#Region "Logon"
  ''' <summary>
  ''' Stored as a bit column. Unlike the personal fields, it is not marked EditableOffline, and it
  ''' is gated by its own privileged permission code.
  ''' </summary>
  <BusinessEntityPropertyDescriptor(SqlDbType.Bit)>
  <PropertyPermissionToken(PermissionCodeEnum.Person_Update_PrivilegedCanSyncOffline)>
  Public Property CanSyncOffline() As Boolean
    <DebuggerStepThrough()>
    Get
      Return m_CanSyncOffline
    End Get
    Set(ByVal value As Boolean)
      ' Object.Equals compares the boxed Booleans by value, so assigning the current value raises
      ' nothing.
      If Not Object.Equals(value, m_CanSyncOffline) Then
        m_CanSyncOffline = value
        OnPropertyChanged(CanSyncOfflineDescriptor, PropertyChangeBehaviourEnum.Normal)
      End If
    End Set
  End Property

  <BusinessEntityPropertyDescriptor(SqlDbType.Int, FriendlyName:="Auto Screen Open", IsNullable:=True)>
  <PropertyPermissionToken(PermissionCodeEnum.Person_Update_PrivilegedCanSyncOffline)>
  Public Property AutoScreenOpenOnLogon() As AutoScreenEnum
    <DebuggerStepThrough()>
    Get
      Return m_AutoScreenOpenOnLogon
    End Get
    Set(ByVal value As AutoScreenEnum)
      ' The constructor starts this at NoScreen, which AutoScreenOpenOnLogonDescription shows as
      ' an empty string.
      If Not Object.Equals(value, m_AutoScreenOpenOnLogon) Then
        OnPropertyChanging()
        m_AutoScreenOpenOnLogon = value
        OnPropertyChanged(AutoScreenOpenOnLogonDescriptor, PropertyChangeBehaviourEnum.Normal)
      End If
    End Set
  End Property

  ''' <summary>
  ''' Stored as a bit column and gated by its own privileged permission code, separate from the
  ''' sensitive-info codes.
  ''' </summary>
  <BusinessEntityPropertyDescriptor(SqlDbType.Bit)>
  <PropertyPermissionToken(PermissionCodeEnum.Person_Update_PrivilegedLoggedOn)>
  Public Property LoggedOn() As Boolean
    <DebuggerStepThrough()>
    Get
      Return m_LoggedOn
    End Get
    Set(ByVal value As Boolean)
      If Not Object.Equals(value, m_LoggedOn) Then
        OnPropertyChanging()
        m_LoggedOn = value
        OnPropertyChanged(LoggedOnDescriptor, PropertyChangeBehaviourEnum.Normal)
      End If
    End Set
  End Property

  <BusinessEntityPropertyDescriptor(SqlDbType.DateTime, IsNullable:=True, FriendlyName:="Last Login", EditableOffline:=True)>
  Public Property LastLogon() As Date?
    <DebuggerStepThrough()>
    Get
      Return m_LastLogon
    End Get
    Set(ByVal value As Date?)
      ' Object.Equals on the boxed Date? values treats two empty values as equal, so repeatedly
      ' setting Nothing raises nothing. GetLastLogonToolTip reads this value.
      If Not Object.Equals(value, m_LastLogon) Then
        OnPropertyChanging()
        m_LastLogon = value
        OnPropertyChanged(LastLogonDescriptor, PropertyChangeBehaviourEnum.Normal)
      End If
    End Set
  End Property
#End Region

#Region " Descriptors, Fields and Constants "

  ''' <summary>
  ''' These are the database table names for the person row, its contact-category links and its
  ''' custom control values.
  ''' </summary>
  Public Const PERSON_DATABASE_TABLE As String = "Person"
  Public Const PERSON_CONTACT_CATEGORY_DATABASE_TABLE As String = "PersonContactCategory"
  Public Const PERSON_CUSTOM_CONTROL_VALUE_DATABASE_TABLE As String = "PersonCustomControlValue"

  ''' <summary>
  ''' Name the personal and work details, as CSV column prefixes and in "Personal/Work Email".
  ''' </summary>
  Private Const PERSONAL_ADDRESS_PREFIX As String = "Personal"
  Private Const WORK_ADDRESS_PREFIX As String = "Work"

  ''' <summary>
  ''' The PersonID column of the PersonContactCategory link table, which has no property.
  ''' </summary>
  Public Shared ReadOnly PersonContactCategory_PersonID As New BusinessEntityPropertyDescriptor With {.Name = "PersonID", .DataType = GetType(Guid)}
  ''' <summary>
  ''' NameOf keeps the descriptor's method name in step if ExportPeopleToCsvFile is renamed.
  ''' </summary>
  Public Shared ReadOnly ExportPeopleToCsvFileDescriptor As New BusinessEntityMethodDescriptor(NameOf(ExportPeopleToCsvFile))

  ''' <summary>
  ''' Shared ReadOnly fields can be assigned only in an initializer or a Shared constructor. Until
  ''' that happens they are Nothing, and the setters above pass them to OnPropertyChanged.
  ''' </summary>
  Public Shared ReadOnly PersonIDDescriptor As BusinessEntityPropertyDescriptor
  Public Shared ReadOnly PersonalAddressDescriptor As BusinessEntityPropertyDescriptor
  Public Shared ReadOnly PersonalEmailDescriptor As BusinessEntityPropertyDescriptor
  Public Shared ReadOnly PersonalFaxDescriptor As BusinessEntityPropertyDescriptor
  Public Shared ReadOnly PersonalMobileDescriptor As BusinessEntityPropertyDescriptor
  Public Shared ReadOnly PersonalPhoneDescriptor As BusinessEntityPropertyDescriptor
  Public Shared ReadOnly PersonalPrimaryCommunicationMethodDescriptor As BusinessEntityPropertyDescriptor
  Public Shared ReadOnly PersonalPrimaryCommunicationMethodGuiDescriptor As BusinessEntityPropertyDescriptor
  Public Shared ReadOnly PersonalPrimaryCommunicationValueDescriptor As BusinessEntityPropertyDescriptor
  Public Shared ReadOnly HonorificDescriptor As BusinessEntityPropertyDescriptor
  Public Shared ReadOnly FirstNameDescriptor As BusinessEntityPropertyDescriptor
  Public Shared ReadOnly MiddleNamesDescriptor As BusinessEntityPropertyDescriptor
  Public Shared ReadOnly LastNameDescriptor As BusinessEntityPropertyDescriptor
  Public Shared ReadOnly FullNameDescriptor As BusinessEntityPropertyDescriptor
  Public Shared ReadOnly DateOfBirthDescriptor As BusinessEntityPropertyDescriptor
  Public Shared ReadOnly CompanyNameDescriptor As BusinessEntityPropertyDescriptor
  Public Shared ReadOnly JobDescriptionDescriptor As BusinessEntityPropertyDescriptor
  Public Shared ReadOnly ManagerNameDescriptor As BusinessEntityPropertyDescriptor
  Public Shared ReadOnly JobEnquiriesDescriptor As BusinessEntityPropertyDescriptor
  Public Shared ReadOnly PersonSubscriptionsDescriptor As BusinessEntityPropertyDescriptor
  Public Shared ReadOnly PersonServiceProviderRelationshipsDescriptor As BusinessEntityPropertyDescriptor
  Public Shared ReadOnly PersonClientRelationshipsDescriptor As BusinessEntityPropertyDescriptor
  Public Shared ReadOnly PersonJobRelationshipsDescriptor As BusinessEntityPropertyDescriptor
  Public Shared ReadOnly PersonPersonRelationshipsDescriptor As BusinessEntityPropertyDescriptor
  Public Shared ReadOnly PersonOtherRelationshipsDescriptor As BusinessEntityPropertyDescriptor
  Public Shared ReadOnly CanSyncOfflineDescriptor As BusinessEntityPropertyDescriptor
  Public Shared ReadOnly AutoScreenOpenOnLogonDescriptor As BusinessEntityPropertyDescriptor
  Public Shared ReadOnly LoggedOnDescriptor As BusinessEntityPropertyDescriptor
  Public Shared ReadOnly LastLogonDescriptor As BusinessEntityPropertyDescriptor
  Public Shared ReadOnly IsActiveDescriptor As BusinessEntityPropertyDescriptor
  Public Shared ReadOnly ReferralSourceDomainNumberDescriptor As BusinessEntityPropertyDescriptor
  Public Shared ReadOnly IsOnSiteUserDescriptor As BusinessEntityPropertyDescriptor
  Public Shared ReadOnly LogonNameDescriptor As BusinessEntityPropertyDescriptor
  Public Shared ReadOnly PasswordDescriptor As BusinessEntityPropertyDescriptor
  Public Shared ReadOnly WindowsLogonNameDescriptor As BusinessEntityPropertyDescriptor
  Public Shared ReadOnly IsManagerDescriptor As BusinessEntityPropertyDescriptor
  Public Shared ReadOnly ManagerDescriptor As BusinessEntityPropertyDescriptor
  Public Shared ReadOnly IsPlaceholderDescriptor As BusinessEntityPropertyDescriptor
  Public Shared ReadOnly IsDefaultManagerDescriptor As BusinessEntityPropertyDescriptor
  Public Shared ReadOnly ZoomPercentageDescriptor As BusinessEntityPropertyDescriptor
  Public Shared ReadOnly LastSyncDataToServerDescriptor As BusinessEntityPropertyDescriptor
  Public Shared ReadOnly LastSyncFilesToServerDescriptor As BusinessEntityPropertyDescriptor
  Public Shared ReadOnly LastSyncDataToOfflineDescriptor As BusinessEntityPropertyDescriptor
  Public Shared ReadOnly LastSyncFilesToOfflineDescriptor As BusinessEntityPropertyDescriptor
  Public Shared ReadOnly DocumentDirectoryNumberDescriptor As BusinessEntityPropertyDescriptor

  ''' <summary>
  ''' The loaded address object. Its key is held separately in m_PersonalAddressID.
  ''' </summary>
  Private m_PersonalAddress As Address
  Private m_PersonalAddressID As Guid?
  Private m_PersonalEmail As String
  Private m_PersonalFax As String
  Private m_PersonalMobile As String
  Private m_PersonalPhone As String
  ''' <summary>
  ''' The selected communication method drives both PersonalPrimaryCommunicationValue and
  ''' PersonalPrimaryCommunicationMethodGui.
  ''' </summary>
  Private m_PersonalPrimaryCommunicationMethod As PrimaryCommunicationMethodEnum
  Private m_Honorific As String
  ''' <summary>
  ''' The name fields may hold Nothing or String.Empty; their getters show both as String.Empty.
  ''' </summary>
  Private m_FirstName As String
  Private m_MiddleNames As String
  Private m_LastName As String
  Private m_DateOfBirth As Date?
  Private m_CompanyName As String
  Private m_JobDescription As String
  ''' <summary>
  ''' Each collection field stays Nothing until its getter first runs the matching loader.
  ''' </summary>
  Private m_JobEnquiries As BusinessEntityCollection(Of PersonJobEnquiry)
  Private m_PersonSubscriptions As BusinessEntityCollection(Of PersonSubscription)
  Private m_PersonServiceProviderRelationships As BusinessEntityCollection(Of PersonServiceProviderRelationship)
  Private m_PersonClientRelationships As BusinessEntityCollection(Of PersonClientRelationship)
  Private m_PersonJobRelationships As BusinessEntityCollection(Of PersonJobRelationship)
  Private m_PersonPersonRelationships As BusinessEntityCollection(Of PersonPersonRelationship)
  Private m_PersonOtherRelationships As BusinessEntityCollection(Of PersonOtherRelationship)
  Private m_CanSyncOffline As Boolean
  Private m_AutoScreenOpenOnLogon As AutoScreenEnum
  Private m_LoggedOn As Boolean
  Private m_LastLogon As Date?
  ''' <summary>
  ''' Set to True by the constructor, so a new person starts active.
  ''' </summary>
  Private m_IsActive As Boolean
  ''' <summary>
  ''' User sets these two itself for a new user.
  ''' </summary>
  Protected m_IsOnSiteUser As Boolean
  Protected m_LogonName As String
  ''' <summary>
  ''' Holds the SHA512 hash, never the entered text.
  ''' </summary>
  Private m_Password As String
  Private m_WindowsLogonName As String
  ''' <summary>
  ''' The manager flags and the Manager reference are exposed through descriptors declared above.
  ''' </summary>
  Private m_IsManager As Boolean
  Private m_Manager As Person
  ''' <summary>
  ''' The key read from the ManagerUserID column, kept until Manager first resolves it.
  ''' </summary>
  Private m_ManagerID As Guid?
  Private m_IsPlaceholder As Boolean
  Private m_IsDefaultManager As Boolean
  ''' <summary>
  ''' Set to 100 by the constructor rather than left at 0.
  ''' </summary>
  Private m_ZoomPercentage As Integer
  ''' <summary>
  ''' These sync timestamps are non-nullable Date values, so a never-synced person holds
  ''' Date.MinValue rather than Nothing.
  ''' </summary>
  Private m_LastSyncDataToServer As Date
  Private m_LastSyncFilesToServer As Date
  Private m_LastSyncDataToOffline As Date
  Private m_LastSyncFilesToOffline As Date
  ''' <summary>
  ''' The constructor assigns a new WriteOnce(Of Integer) here, so the field is not Nothing on a new
  ''' instance.
  ''' </summary>
  Private m_DocumentDirectoryNumber As WriteOnce(Of Integer)

#End Region
End Class
