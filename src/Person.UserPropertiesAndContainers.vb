' Adds the user-account side of a person: an active flag, logon names, a password, manager links,
' view and sync settings, and the document, message and email container members. Most setters
' follow one sequence: normalise the value, return early if nothing changed, call
' OnPropertyChanging, assign the field, validate, then call OnPropertyChanged with the property's
' descriptor. Manager is stored as a pending key that is resolved against User.AllUsers on first
' use. IsDefaultManager clears the flag on every other user. The document directory number is read
' from the database once and then cached. A shared factory copies a person's details into a new
' Client.
Imports FenvoRix.Foundation
Imports FenvoRix.OnSiteBusinessEntities.ScheduledDocumentTemplate
Imports FenvoRix.OnSiteBusinessEntities.Person.IDescriptors

<ClassPermissionToken(CType(105, PermissionCodeEnum))>
<ClassPermissionToken(CType(108, PermissionCodeEnum))>
<ClassPermissionToken(CType(109, PermissionCodeEnum))>
<ClassPermissionToken(CType(113, PermissionCodeEnum))>
<ClassPermissionToken(CType(117, PermissionCodeEnum))>
<ClassPermissionToken(CType(121, PermissionCodeEnum))>
Partial Public Class Person
    Inherits Contact
    Implements IEmailRecipientContainer, IRootDocumentContainer


#Region " Database Properties "

    <BusinessEntityPropertyDescriptor(SqlDbType.Bit), PropertyPermissionToken(PermissionCodeEnum.cViewProperty Or PermissionCodeEnum.cModifyProperty)>
    Public Property IsActive As Boolean
        <DebuggerStepThrough()>
        Get
            Return m_IsActive
        End Get
        Set(value As Boolean)
            ' Object.Equals compares the boxed Boolean values. Assigning the current value
            ' therefore raises no change events and leaves LoggedOn untouched.
            If Not Object.Equals(value, m_IsActive) Then
                OnPropertyChanging()

                m_IsActive = value
                ' Any real change of the active flag clears LoggedOn, whether the person is being
                ' activated or deactivated.
                LoggedOn = False
                OnPropertyChanged(IsActiveDescriptor, PropertyChangeBehaviourEnum.cDefault)
            End If
        End Set
    End Property

    <BusinessEntityPropertyDescriptor(SqlDbType.Int)>
    Public ReadOnly Property ReferralSourceDomainNumber As Integer
        Get
            ' This value is not stored in a field. It is read through ReferralSource and its
            ' Domain each time, so both must be set whenever the property is read.
            Return ReferralSource.Domain.DomainNumber
        End Get
    End Property

    <BusinessEntityPropertyDescriptor(SqlDbType.Bit)>
    Public Property IsOnSiteUser As Boolean
        Get
            Return m_IsOnSiteUser
        End Get
        Set(ByVal value As Boolean)
            ' A person that CanBeUnflaggedAsUser(Nothing) rejects cannot be turned off as a user.
            ' Setting False on such a person turns value back into True, and if the flag was
            ' already True no events fire.
            value = value OrElse Not CanBeUnflaggedAsUser(Nothing)
            If Not Object.Equals(value, m_IsOnSiteUser) Then
                OnPropertyChanging()

                m_IsOnSiteUser = value
                OnPropertyChanged(IsOnSiteUserDescriptor, PropertyChangeBehaviourEnum.cDefault)
            End If
        End Set
    End Property

    <BusinessEntityPropertyDescriptor(SqlDbType.NVarChar, IsNullable:=True, MaxLength:=50, BusinessRequirement:=ValidationRequirementEnum.cOptional)>
    Public Property LogonName() As String
        Get
            Return m_LogonName
        End Get
        Set(ByVal value As String)
            ' Null and empty values pass through unchanged; anything else is trimmed, so " jsmith
            ' " becomes "jsmith". The comparison runs after trimming, so a change that only adds
            ' padding raises nothing.
            If Not String.IsNullOrEmpty(value) Then value = value.Trim()

            If Not String.Equals(value, m_LogonName) Then
                OnPropertyChanging()

                m_LogonName = value
                ' Validation runs after the field is assigned and reads it back through the
                ' getter, so it checks the trimmed value. It runs between the Changing and Changed
                ' notifications.
                ValidateStringProperty(LogonNameDescriptor, LogonName)
                OnPropertyChanged(LogonNameDescriptor, PropertyChangeBehaviourEnum.cDefault)
            End If
        End Set
    End Property

    <BusinessEntityPropertyDescriptor(SqlDbType.VarChar, IsNullable:=True, MaxLength:=250), PropertyPermissionToken(PermissionCodeEnum.cViewProperty Or PermissionCodeEnum.cModifyProperty)>
    Public Property Password() As String
        <DebuggerStepThrough()>
        Get
            Return m_Password
        End Get
        Set(ByVal value As String)
            ' Trimming happens before hashing, so passwords that differ only in surrounding spaces
            ' give the same hash. The getter returns m_Password, which this setter never assigns
            ' directly; only SetPassword, given the hash, can change it.
            If Not String.IsNullOrEmpty(value) Then value = value.Trim()
            If SetPassword(ComputePasswordHash(value)) Then
                ' Validation runs only when SetPassword returns True, and it checks the trimmed
                ' plain value, not the hash, against the descriptor limits.
                ValidateStringProperty(PasswordDescriptor, value)
            End If
        End Set
    End Property

    <BusinessEntityPropertyDescriptor(SqlDbType.VarChar, MaxLength:=50, IsNullable:=True), PropertyPermissionToken(PermissionCodeEnum.cViewProperty Or PermissionCodeEnum.cModifyProperty)>
    Public Property WindowsLogonName() As String
        <DebuggerStepThrough()>
        Get
            Return m_WindowsLogonName
        End Get
        Set(ByVal value As String)
            If Not String.IsNullOrEmpty(value) Then value = value.Trim()

            If Not String.Equals(value, m_WindowsLogonName) Then
                OnPropertyChanging()

                m_WindowsLogonName = value
                ' The uniqueness check runs on the newly assigned trimmed name, after the field is
                ' set and before listeners receive the Changed notification.
                ValidateUnique(WindowsLogonNameDescriptor, WindowsLogonName, " is already in use by ", True)
                OnPropertyChanged(WindowsLogonNameDescriptor, PropertyChangeBehaviourEnum.cDefault)
            End If
        End Set
    End Property

    <BusinessEntityPropertyDescriptor(SqlDbType.Bit), PropertyPermissionToken(PermissionCodeEnum.cViewProperty Or PermissionCodeEnum.cModifyProperty)>
    Public Property IsManager As Boolean
        <DebuggerStepThrough()>
        Get
            Return m_IsManager
        End Get
        Set(ByVal value As Boolean)
            If Not Object.Equals(value, m_IsManager) Then
                OnPropertyChanging()

                m_IsManager = value
                OnPropertyChanged(IsManagerDescriptor, PropertyChangeBehaviourEnum.cDefault)
            End If
        End Set
    End Property

    <BusinessEntityPropertyDescriptor(SqlDbType.UniqueIdentifier, DatabaseColumnName:="ManagerUserID", IsNullable:=True), PropertyPermissionToken(PermissionCodeEnum.cViewProperty Or PermissionCodeEnum.cModifyProperty)>
    Public Property Manager As Person
        <DebuggerStepThrough()>
        Get
            ' A key loaded from the database is resolved against User.AllUsers on first read.
            If m_ManagerID.HasValue Then m_Manager = User.AllUsers.FirstOrDefault(Function(u) u.UserID = m_ManagerID.Value)
            ' The key is cleared whether or not a user matched. Later reads return the cached
            ' m_Manager without searching again, and a key with no matching UserID leaves Manager
            ' as Nothing for good.
            m_ManagerID = Nothing
            Return m_Manager
        End Get
        Set(ByVal value As Person)
            ' A key still waiting is resolved first, so the comparison sees the loaded manager.
            If m_ManagerID.HasValue Then m_Manager = Manager
            ' Equality uses Object.Equals, which calls Person's Equals. Because of the resolution
            ' step above, a pending key is never compared against a stale m_Manager.
            If Not Object.Equals(value, m_Manager) Then
                OnPropertyChanging()

                m_Manager = value
                OnPropertyChanged(ManagerDescriptor, PropertyChangeBehaviourEnum.cDefault)
                ' A second notification is raised for the manager-name descriptor, so listeners
                ' bound to that descriptor also learn that the manager changed.
                OnPropertyChanged(ManagerNameDescriptor, PropertyChangeBehaviourEnum.cDefault)
            End If
        End Set
    End Property

    <BusinessEntityPropertyDescriptor(SqlDbType.Bit)>
    Public Property IsPlaceholder As Boolean
        <DebuggerStepThrough()>
        Get
            Return m_IsPlaceholder
        End Get
        Set(ByVal value As Boolean)
            If Not Object.Equals(value, m_IsPlaceholder) Then
                OnPropertyChanging()

                m_IsPlaceholder = value
                OnPropertyChanged(IsPlaceholderDescriptor, PropertyChangeBehaviourEnum.cDefault)
            End If
        End Set
    End Property

    <BusinessEntityPropertyDescriptor(SqlDbType.Bit), PropertyPermissionToken(PermissionCodeEnum.cViewProperty Or PermissionCodeEnum.cModifyProperty)>
    Public Property IsDefaultManager As Boolean
        <DebuggerStepThrough()>
        Get
            Return m_IsDefaultManager
        End Get
        Set(ByVal value As Boolean)
            ' Only setting True touches other users. Setting False clears just this person, so at
            ' most one user keeps the flag as long as changes go through this setter.
            If Not Object.Equals(value, m_IsDefaultManager) Then

                ' unset all others
                If value Then
                    ' Each user in User.AllUsers, including this instance if it is listed, goes
                    ' through its own setter with False. For this instance that call is a no-op,
                    ' because its field is still False at that point. Each other user that held
                    ' the flag raises its own change events before this user's Changing event.
                    For Each otherUser In User.AllUsers
                        otherUser.IsDefaultManager = False
                    Next
                End If

                OnPropertyChanging()

                m_IsDefaultManager = value
                OnPropertyChanged(IsDefaultManagerDescriptor, PropertyChangeBehaviourEnum.cDefault)
            End If
        End Set
    End Property

    <BusinessEntityPropertyDescriptor(SqlDbType.Int)>
    Public Property ZoomPercentage As Integer
        Get
            Return m_ZoomPercentage
        End Get
        Set(ByVal value As Integer)
            ' Any Integer is accepted. No range or clamping is applied here.
            If Not Object.Equals(value, m_ZoomPercentage) Then
                OnPropertyChanging()

                m_ZoomPercentage = value
                OnPropertyChanged(ZoomPercentageDescriptor, PropertyChangeBehaviourEnum.cDefault)
            End If
        End Set
    End Property

    <BusinessEntityPropertyDescriptor(SqlDbType.DateTime, IsNullable:=True, FriendlyName:="Last Syncronisation of Data to Server")>
    Public Property LastSyncDataToServer As Date
        <DebuggerStepThrough()>
        Get
            Return m_LastSyncDataToServer
        End Get
        Set(ByVal value As Date)
            ' Date.Equals compares ticks only, so two values for the same instant with different
            ' Kind count as unchanged and raise no events. The three sync properties below follow
            ' the same rule.
            If Not Date.Equals(value, m_LastSyncDataToServer) Then
                OnPropertyChanging()

                m_LastSyncDataToServer = value
                OnPropertyChanged(LastSyncDataToServerDescriptor, PropertyChangeBehaviourEnum.cDefault)
            End If
        End Set
    End Property

    <BusinessEntityPropertyDescriptor(SqlDbType.DateTime, IsNullable:=True, FriendlyName:="Last Syncronisation of Files to Server")>
    Public Property LastSyncFilesToServer As Date
        <DebuggerStepThrough()>
        Get
            Return m_LastSyncFilesToServer
        End Get
        Set(ByVal value As Date)
            If Not Date.Equals(value, m_LastSyncFilesToServer) Then
                OnPropertyChanging()

                m_LastSyncFilesToServer = value
                OnPropertyChanged(LastSyncFilesToServerDescriptor, PropertyChangeBehaviourEnum.cDefault)
            End If
        End Set
    End Property

    <BusinessEntityPropertyDescriptor(SqlDbType.DateTime, IsNullable:=True, FriendlyName:="Last Syncronisation of Data to Offline")>
    Public Property LastSyncDataToOffline As Date
        <DebuggerStepThrough()>
        Get
            Return m_LastSyncDataToOffline
        End Get
        Set(ByVal value As Date)
            If Not Date.Equals(value, m_LastSyncDataToOffline) Then
                OnPropertyChanging()

                m_LastSyncDataToOffline = value
                OnPropertyChanged(LastSyncDataToOfflineDescriptor, PropertyChangeBehaviourEnum.cDefault)
            End If
        End Set
    End Property

    <BusinessEntityPropertyDescriptor(SqlDbType.DateTime, IsNullable:=True, FriendlyName:="Last Syncronisation of Files to Offline")>
    Public Property LastSyncFilesToOffline As Date
        <DebuggerStepThrough()>
        Get
            Return m_LastSyncFilesToOffline
        End Get
        Set(ByVal value As Date)
            If Not Date.Equals(value, m_LastSyncFilesToOffline) Then
                OnPropertyChanging()

                m_LastSyncFilesToOffline = value
                OnPropertyChanged(LastSyncFilesToOfflineDescriptor, PropertyChangeBehaviourEnum.cDefault)
            End If
        End Set
    End Property

#End Region

#Region " IRootDocumentContainer Implementation "

    Public Overrides ReadOnly Property DocumentContainerPrefix As String
        Get
            ' A constant prefix that identifies person containers, overriding the base member.
            Return "P"
        End Get
    End Property

    Public Overrides ReadOnly Property DocumentReferenceTable As String
        Get
            Return "PersonDocument"
        End Get
    End Property

    Public ReadOnly Property DocumentDirectoryNumber As Integer Implements IRootDocumentContainer.DocumentDirectoryNumber
        Get
            ' The number is fetched from the database only while the holder is unset. Once the
            ' assignment succeeds, every later read returns the cached value without a connection.
            If Not m_DocumentDirectoryNumber.IsSet Then
                ' The Using block disposes the connection even if the calculation throws. In that
                ' case nothing is cached and the next read tries again.
                Using cn As SqlClient.SqlConnection = Connectivity.GetSqlConnection()
                    cn.Open()
                    ' The current offline state is passed along with the open connection, so the
                    ' stored number comes from whichever database Connectivity served at first
                    ' read.
                    m_DocumentDirectoryNumber.Value = Me.CalculateDocumentDirectoryNumber(Connectivity.IsOffline(), cn)
                End Using
            End If

            Return m_DocumentDirectoryNumber.Value
        End Get
    End Property

    Public Overrides Function GetPermissionAssister() As IDocumentContainer.DocumentPermissionAssister
        ' A new assister wrapping this person is built on each call; none is cached.
        Return New ContactDocumentPermissionAssister(Me)
    End Function

    Public Function GetDocumentDirectoryNumberDatabaseColumnName() As String Implements IRootDocumentContainer.GetDocumentDirectoryNumberDatabaseColumnName
        Return DocumentDirectoryNumberDescriptor.DatabaseColumnName
    End Function

    Public Function GetPrimaryKeyDatabaseTableName() As String Implements IRootDocumentContainer.GetPrimaryKeyDatabaseTableName
        ' Returns the PersonID descriptor's database column name, which is also used as
        ' MessageContainerPrimaryKeyName below.
        Return PersonIDDescriptor.DatabaseColumnName
    End Function

    Public Function GetDocumentDirectoryNumberDatabaseSequence() As String Implements IRootDocumentContainer.GetDocumentDirectoryNumberDatabaseSequence
        ' A fixed sequence name handed back to the document container code.
        Return "PersonDocumentDirectoryNumber"
    End Function

    Public Function GetPrimaryKeyValue() As Guid Implements IRootDocumentContainer.GetPrimaryKeyValue
        Return PersonID
    End Function

    Public Overrides Function GetDocumentDirectory() As String
        Return Me.CalculateDocumentDirectory()
    End Function

    Private Function IRootDocumentContainer_GetDatabaseTableName() As String Implements IRootDocumentContainer.GetDatabaseTableName
        ' This is a private explicit implementation, so it can only be reached through an
        ' IRootDocumentContainer reference.
        Return PERSON_DATABASE_TABLE
    End Function

#End Region

#Region " IMessageContainer Implementation "

    Public Overrides ReadOnly Property MessageContainerShortDescription As String
        Get
            Return FullName
        End Get
    End Property

    Public Overrides ReadOnly Property MessageContainerPrimaryKeyName As String
        Get
            Return PersonIDDescriptor.DatabaseColumnName
        End Get
    End Property

    Public Overrides ReadOnly Property MessageReferenceTable As String
        Get
            Return "PersonMessage"
        End Get
    End Property

    Public Overrides ReadOnly Property IsMessageContainerActive As Boolean
        Get
            ' `Is` compares references, so the container counts as active only when ProblemState
            ' is the exact object held in Options().EntityOkProblemStateCode.
            Return Me.ProblemState Is Options().EntityOkProblemStateCode
        End Get
    End Property

#End Region


#Region " ICustomControlValueContainer Implementation "

    Public Overrides ReadOnly Property CustomControlValueDatabaseTable As String
        Get
            Return PERSON_CUSTOM_CONTROL_VALUE_DATABASE_TABLE
        End Get
    End Property

#End Region

#Region " IdentifyingString Implementation "

    Public Overrides ReadOnly Property IdentifyingString As String Implements IEmailRecipientContainer.IdentifyingString
        Get
            ' Person identifies itself to email features by CompanyName, while PrimaryIdentifier
            ' and MessageContainerShortDescription use FullName.
            Return CompanyName
        End Get
    End Property

#End Region

#Region " IEmailRecipientContainer Implementation "

    Public Overloads Function CalculateEmailRecipientRelationshipDescription(emailRecipient As EmailRecipientWithContainer) As String Implements IEmailRecipientContainer.CalculateEmailRecipientRelationshipDescription
        ' Unwraps the recipient and passes it to the EmailRecipient overload below.
        Return CalculateEmailRecipientRelationshipDescription(emailRecipient.EmailRecipient)
    End Function

    Public Overridable Function CalculateEmailRecipientRelationshipType(emailRecipient As EmailRecipientWithContainer) As EmailRecipient.EmailSource Implements IEmailRecipientContainer.CalculateEmailRecipientRelationshipType
        ' The result always comes from CalculateEmailRecipientEmailSource, which for Person
        ' returns EmailSource.Person.
        Return CalculateEmailRecipientEmailSource(emailRecipient.EmailRecipient)
    End Function

    Public Overridable Function GenerateEmailRecipientsWithContainer() As IEnumerable(Of EmailRecipientWithContainer) Implements IEmailRecipientContainer.GenerateEmailRecipientsWithContainer
        ' Recipients from GetEmailContainers come first, each paired with this person. Union then
        ' appends the custom-control recipients and drops any that compare equal under
        ' EmailRecipientWithContainer's default equality.
        Return GetEmailContainers().
            Select(Function(ec) New EmailRecipientWithContainer(Me, ec)).
            Union(Me.GetCustomControlEmailContainers())
    End Function

    Public Function CalculateAssignedCategorySuffixes(emailRecipient As EmailRecipientWithContainer) As EmailRecipientWithContainer.CategorySuffixType Implements IEmailRecipientContainer.CalculateAssignedCategorySuffixes
        ' Person never assigns a category suffix.
        Return EmailRecipientWithContainer.CategorySuffixType.None
    End Function

    Public ReadOnly Property PrimaryIdentifier As String
        Get
            Return FullName
        End Get
    End Property

    Public Overloads Overrides Function CalculateEmailRecipientRelationshipDescription(emailContainer As EmailRecipient) As String
        ' The list collects one prefix for each of the person's addresses that matches the
        ' recipient's email, compared case-sensitively.
        Dim list As New List(Of String)
        If String.Equals(PersonalEmail, emailContainer.Email) Then list.Add(PERSONAL_ADDRESS_PREFIX)
        If String.Equals(WorkEmail, emailContainer.Email) Then list.Add(WORK_ADDRESS_PREFIX)

        ' If the email equals both PersonalEmail and WorkEmail, the result is the personal prefix,
        ' "/", the work prefix and " Email". If it matches neither, the join is empty and the
        ' result is " Email" with a leading space.
        Return String.Join("/", list) & " Email"
    End Function

    Public Overrides Function CalculateEmailRecipientEmailSource(emailRecipient As EmailRecipient) As EmailRecipient.EmailSource
        ' although in some features we are required to explicitly identify the exact email sources, we only categorise 
        ' by the parent object who owns the email container. Thereby making addresses easier to read.
        Return EmailRecipient.EmailSource.Person
    End Function

    Public Overrides Function GetEmailContainers() As IEnumerable(Of EmailRecipient)
        ' Copying into a new list lets the personal address and the placeholder be added without
        ' changing the base result.
        Dim list As List(Of EmailRecipient) = MyBase.GetEmailContainers().ToList()

        ' The personal address is skipped when it equals WorkEmail, so the same address is not
        ' offered twice. For example, "a@x" as both addresses adds nothing here. `And` evaluates
        ' both operands even when the first is False.
        If PersonalEmail.IsValidEmailAddress(";"c) And Not String.Equals(PersonalEmail, WorkEmail) Then
            list.Add(New EmailRecipient(Me, PersonalEmail))
        End If

        ' The list is never null here, so this adds the "No Valid Email" placeholder only when
        ' neither the base list nor the personal address supplied a recipient. The returned
        ' sequence therefore always has at least one entry.
        If list.IsNullOrEmpty() Then list.Add(New EmailRecipient(Me, "No Valid Email"))

        Return list
    End Function

#End Region


    Public Shared Function CreateNewClientFromPerson(sourcePerson As Person) As Client ' Client has more properties
        ' The factory works on a fresh Client and leaves sourcePerson unchanged, apart from
        ' anything the relationship constructor below may do.
        Dim newClient As New Client

        newClient.OrganisationName = sourcePerson.FullName ' else the organisation name will be blank and cause problems
        ' The relationship records both the source person and the new client, and it is flagged as
        ' the primary contact before being added to the client's relationship list.
        newClient.PersonRelationships.Add(New PersonClientRelationship(sourcePerson, newClient) With {
                                          .IsPrimaryContact = True})

        ' copy over personal data
        Contact.Copy(sourcePerson, newClient)
        ' copy personal address to work address
        Address.Copy(sourcePerson.PersonalAddress, newClient.WorkAddress)
        ' copy personal contact details (e.g. email, phone numbers) to work contact details
        newClient.WorkPhone = sourcePerson.PersonalPhone
        ' These assignments run after Contact.Copy, so any work fields that Copy set are replaced
        ' by the person's personal values.
        newClient.WorkMobile = sourcePerson.PersonalMobile
        newClient.WorkFax = sourcePerson.PersonalFax
        newClient.WorkEmail = sourcePerson.PersonalEmail
        newClient.WorkPrimaryCommunicationMethod = sourcePerson.PersonalPrimaryCommunicationMethod
        newClient.WorkDirect = Nothing ' as a person will have multiple work direct extensions, you can't really copy over a work direct field that has value

        ' copy over the categories this new person belongs in
        newClient.ContactCategories.AddRange(sourcePerson.ContactCategories) ' the current contact categories will only be removed if the person is manually set to be reassigned

        ' copy over any client subscriptions
        newClient.ClientSubscriptions.AddRange(sourcePerson.PersonSubscriptions.Select(Function(s) New ClientSubscription(s)))

        ' return the result
        Return newClient
    End Function

End Class
