Imports FenvoRix.Foundation

Partial Public MustInherit Class Contact
    Inherits OnSiteBusinessEntityBaseWithSavePattern
    Implements FenvoRix.Foundation.IPrimaryKey(Of System.Guid)
    Implements IDocumentContainer
    Implements ICustomControlValueContainer
    Implements IEmailRecipient
    Implements IMessageContainer
    Implements IDocumentContainerView
    Implements OfflineSyncLog.IOfflineSynchronisable

    ''' <summary>
    ''' The constructor's default problem state uses this code number.
    ''' </summary>
    Public Const PROBLEM_STATE_ENTITY_OK_CODE_NUMBER As Integer = 0
    ''' <summary>
    ''' Code number of the "no referral source" code used by NoReferralSourceCode. Validation
    ''' treats that code as a missing value.
    ''' </summary>
    Public Const REFERRAL_SOURCE_NO_SOURCE_CODE_NUMBER As Integer = 0

    Public Sub New()
        ' GetProblemStateDomain is overridable and is called here from the base constructor.
        ' At that point the subclass constructor body and its field initialisers have not yet
        ' run, so an override must not depend on subclass instance state. The base version
        ' returns Nothing, so any class that persists ProblemState must override it or
        ' construction throws. The field is assigned directly, so ProblemStateLastUpdatedBy
        ' and ProblemStateLastUpdatedOn stay Nothing and no logged-in user is needed.
        If IsPropertyPersisted(ProblemStateDescriptor) Then
            ' The loaders call this same indexer with the stored code number, so this selects
            ' code number PROBLEM_STATE_ENTITY_OK_CODE_NUMBER (0).
            m_ProblemState = GetProblemStateDomain(Nothing, Nothing)(PROBLEM_STATE_ENTITY_OK_CODE_NUMBER)
        End If
    End Sub

    Protected MustOverride Function GetNewWorkflow() As ContactWorkflow

#Region "Properties"
    Private m_ContactID As System.Nullable(Of System.Guid)
    ''' <summary>
    ''' Unique identifier of the contact.  Acts as the primary key in the database.
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overridable ReadOnly Property PrimaryKey As System.Guid Implements IPrimaryKey(Of Guid).PrimaryKey
        <DebuggerStepThrough()>
        Get
            If m_ContactID Is Nothing Then
                ' The key is fixed on first read: taken from the data key if that is
                ' initialised, otherwise a new GUID. Reading PrimaryKey before the data key is
                ' initialised therefore keeps the generated GUID even if a data key is set
                ' later.
                m_ContactID = If(IsDataKeyInitialised, GetDataKey(Of Guid)().Element1.Value, Guid.NewGuid)
            End If
            Return m_ContactID.Value
        End Get
    End Property

    ''' <summary>
    ''' Permission Descriptor: Only those with Permission to view a Comment can read its value.  
    ''' Permission to update a Comment is required to set this property.
    ''' </summary>
    ''' <remarks></remarks>
    Public Shared ReadOnly CommentDescriptor As BusinessEntityPropertyDescriptor
    Private m_Comment As String
    ''' <summary>
    ''' This is the comments contained within the contact table. Allows a user to put comments in relation 
    ''' to a specific contact.
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    <FenvoRix.Foundation.BusinessEntityPropertyDescriptor(SqlDbType.NVarChar, IsNullable:=True, MaxLength:=1073741823, EditableOffline:=True)>
    <PropertyPermissionToken(PermissionCodeEnum.PersonClient_ViewComment, PermissionCodeEnum.PersonClient_UpdateComment)>
    Public Property Comment As String
        <DebuggerStepThrough()>
        Get
            Return m_Comment
        End Get
        Set(value As String)
            ' Trimming happens before the comparison, so "abc " replacing "abc" is not a
            ' change. Whitespace-only input becomes "" rather than Nothing. String.Equals("",
            ' Nothing) is False, so replacing Nothing with spaces does count as a change. The
            ' other string setters follow the same rule.
            If Not String.IsNullOrEmpty(value) Then
                value = value.Trim
            End If
            If Not String.Equals(value, m_Comment) Then
                OnPropertyChanging()
                m_Comment = value
                ' Validation runs after the assignment and before OnPropertyChanged, so
                ' listeners see the error state of the new value.
                ValidateStringProperty(CommentDescriptor, m_Comment)
                OnPropertyChanged(CommentDescriptor)
            End If
        End Set
    End Property

    ''' <summary>
    ''' Permission Descriptor: Only those with Permission to view a Salesperson can read its value.  
    ''' Permission to update a Salesperson is required to set this property.
    ''' </summary>
    ''' <remarks></remarks>
    Public Shared ReadOnly SalespersonDescriptor As BusinessEntityPropertyDescriptor
    Protected m_SalespersonID As System.Nullable(Of System.Guid)
    Protected m_Salesperson As Person
    ''' <summary>
    ''' This is the main salesperson for the contact. Only Permissions Authorised users that are not 
    ''' clients are available to be selected.
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks>Method to get the options is in self_Savable.vb</remarks>
    <FenvoRix.Foundation.BusinessEntityPropertyDescriptor(SqlDbType.UniqueIdentifier, IsNullable:=True, DatabaseColumnName:="SalespersonID", EditableOffline:=True)>
    <PropertyPermissionToken(PermissionCodeEnum.PersonClient_ViewSalesperson, PermissionCodeEnum.PersonClient_UpdateSalesperson)>
    Public Overridable Property Salesperson As Person
        Get
            ' On first read, the key loaded from the database is resolved against
            ' User.AllUsers. The key is cleared whether or not a user matched, so a key with
            ' no matching user reads as Nothing from then on.
            If m_SalespersonID.HasValue AndAlso m_Salesperson Is Nothing Then
                m_Salesperson = User.AllUsers.Where(Function(u) u.UserID = m_SalespersonID.GetValueOrDefault).FirstOrDefault()
                m_SalespersonID = Nothing
            End If
            Return m_Salesperson
        End Get
        Set(value As Person)
            ' Comparing objects alone misses a freshly loaded row, where m_SalespersonID holds
            ' the stored key and m_Salesperson is still Nothing. The extra terms count as a
            ' change either a Nothing while a key is pending, or a person whose PersonID
            ' differs from the pending key. AndAlso binds tighter than OrElse in this
            ' expression.
            If Not Object.Equals(value, m_Salesperson) OrElse (m_SalespersonID.HasValue AndAlso (value Is Nothing OrElse Not Object.Equals(m_SalespersonID, value.PersonID))) Then
                OnPropertyChanging()
                m_Salesperson = value
                ' While loading, the pending key is kept. Outside loading, the object just
                ' assigned becomes the only source.
                If Not IsLoading Then m_SalespersonID = Nothing
                ValidateSalespersonProperty()
                OnPropertyChanged(SalespersonDescriptor)
                ' SalespersonFullName is derived from Salesperson and is notified with it.
                OnPropertyChanged(SalespersonFullNameDescriptor)
            End If
        End Set
    End Property

    ''' <summary>
    ''' Permission Descriptor: Only those with Permission to view a ReferralSource can read its value.  
    ''' Permission to update a ReferralSource is required to set this property.
    ''' </summary>
    ''' <remarks></remarks>
    Public Shared ReadOnly ReferralSourceDescriptor As BusinessEntityPropertyDescriptor
    ''' <summary>
    ''' Every Contact construction reads the referral source domain through Options().
    ''' ValidateRefererralSourceProperty treats this default as missing by comparing references
    ''' with Is. The domain must therefore return the same Code instance for code number 0 each
    ''' time.
    ''' </summary>
    Private m_ReferralSource As Code = Options().NoReferralSourceCode
    ''' <summary>
    ''' This is a link to the referrals source domain in the database.
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    <FenvoRix.Foundation.BusinessEntityPropertyDescriptor(SqlDbType.Int, DatabaseColumnName:="ReferralSourceCodeNumber", IsForeignKey:=True, EditableOffline:=True)>
    <PropertyPermissionToken(PermissionCodeEnum.PersonClient_ViewReferralSource, PermissionCodeEnum.PersonClient_UpdateReferralSource)>
    Public Overridable Property ReferralSource As Code
        Get
            Return m_ReferralSource
        End Get
        Set(value As Code)
            ' 21 is compared with Domain.DomainNumber, and the error message ties it to the
            ' Referral Sources domain. The check runs before the equality test, so a Code from
            ' the wrong domain throws even if it equals the current one. Nothing passes the
            ' check, but ReferralSourceDescription and GetSaveBuilder read members of
            ' ReferralSource, so it must not be left Nothing.
            If value IsNot Nothing AndAlso value.Domain.DomainNumber <> 21 Then Throw New System.Exception("Code must belong to the Referral Sources Domain.")
            If Not Object.Equals(value, m_ReferralSource) Then
                OnPropertyChanging()
                m_ReferralSource = value
                ValidateRefererralSourceProperty()
                OnPropertyChanged(ReferralSourceDescriptor)
                ' ReferralSourceDescription is derived from ReferralSource and is notified
                ' with it.
                OnPropertyChanged(ReferralSourceDescriptionDescriptor)
            End If
        End Set
    End Property

    ''' <summary>
    ''' Permission Descriptor: Only those with Permission to view a WorkAddress can read its value.  
    ''' Permission to update a WorkAddress is required to set this property.
    ''' </summary>
    ''' <remarks></remarks>
    Public Shared ReadOnly WorkAddressDescriptor As BusinessEntityPropertyDescriptor
    Protected m_WorkAddress As Address
    ''' <summary>
    ''' Holds the key read from the row until the address itself is late-loaded.
    ''' m_PostalAddressID plays the same role for the postal address.
    ''' </summary>
    Protected m_WorkAddressID As System.Nullable(Of Guid)
    <FenvoRix.Foundation.BusinessEntityPropertyDescriptor(SqlDbType.UniqueIdentifier, DatabaseColumnName:="WorkAddressID", IsForeignKey:=True, EditableOffline:=True)>
    Public ReadOnly Property WorkAddress As Address
        Get
            EnsureWorkAddressIsLateLoaded()
            Return m_WorkAddress
        End Get
    End Property

    ''' <summary>
    ''' Permission Descriptor: Only those with Permission to view a WorkDirect can read its value.  
    ''' Permission to update a WorkDirect is required to set this property.
    ''' </summary>
    ''' <remarks></remarks>
    Public Shared ReadOnly WorkDirectDescriptor As BusinessEntityPropertyDescriptor
    Private m_WorkDirect As String
    ''' <summary>
    '''This is the main direct line contact number for the contact.
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    <FenvoRix.Foundation.BusinessEntityPropertyDescriptor(SqlDbType.NVarChar, MaxLength:=50, IsNullable:=True, EditableOffline:=True)>
    <PropertyPermissionToken(PermissionCodeEnum.PersonClient_ViewDirect, PermissionCodeEnum.PersonClient_UpdateDirect, PermissionCodeEnum.ServiceProvider_ViewWorkPrimaryCommunicationMethod)>
    Public Overridable Property WorkDirect As String
        <DebuggerStepThrough()>
        Get
            Return m_WorkDirect
        End Get
        Set(value As String)
            If Not String.IsNullOrEmpty(value) Then
                value = value.Trim
            End If
            If Not String.Equals(value, m_WorkDirect) Then
                OnPropertyChanging()
                m_WorkDirect = value
                ValidateStringProperty(WorkDirectDescriptor, m_WorkDirect)
                OnPropertyChanged(WorkDirectDescriptor)
            End If
        End Set
    End Property

    ''' <summary>
    ''' Permission Descriptor: Only those with Permission to view a WorkEmail can read its value.  
    ''' Permission to update a WorkEmail is required to set this property.
    ''' </summary>
    ''' <remarks></remarks>
    Public Shared ReadOnly WorkEmailDescriptor As BusinessEntityPropertyDescriptor
    Private m_WorkEmail As String
    ''' <summary>
    ''' This is an email address for the contact.
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    <FenvoRix.Foundation.BusinessEntityPropertyDescriptor(SqlDbType.NVarChar, MaxLength:=250, IsNullable:=True, EditableOffline:=True)>
    <PropertyPermissionToken(PermissionCodeEnum.PersonClient_ViewEmail, PermissionCodeEnum.PersonClient_UpdateEmail, PermissionCodeEnum.ServiceProvider_ViewWorkPrimaryCommunicationMethod)>
    Public Overridable Property WorkEmail As String
        <DebuggerStepThrough()>
        Get
            Return m_WorkEmail
        End Get
        Set(value As String)
            If Not String.IsNullOrEmpty(value) Then
                value = value.Trim
            End If
            If Not String.Equals(value, m_WorkEmail) Then
                OnPropertyChanging()
                m_WorkEmail = value
                ValidateEmailProperty(WorkEmailDescriptor, m_WorkEmail)
                OnPropertyChanged(WorkEmailDescriptor)
            End If
        End Set
    End Property

    ''' <summary>
    ''' Permission Descriptor: Only those with Permission to view a WorkFax can read its value.  
    ''' Permission to update a WorkFax is required to set this property.
    ''' </summary>
    ''' <remarks></remarks>
    Public Shared ReadOnly WorkFaxDescriptor As BusinessEntityPropertyDescriptor
    Private m_WorkFax As String
    ''' <summary>
    ''' This is the main fax contact number for the contact.
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    <FenvoRix.Foundation.BusinessEntityPropertyDescriptor(SqlDbType.NVarChar, MaxLength:=50, IsNullable:=True, EditableOffline:=True)>
    <PropertyPermissionToken(PermissionCodeEnum.PersonClient_ViewFax, PermissionCodeEnum.PersonClient_UpdateFax, PermissionCodeEnum.ServiceProvider_ViewWorkPrimaryCommunicationMethod)>
    Public Overridable Property WorkFax As String
        <DebuggerStepThrough()>
        Get
            Return m_WorkFax
        End Get
        Set(value As String)
            If Not String.IsNullOrEmpty(value) Then
                value = value.Trim
            End If
            If Not String.Equals(value, m_WorkFax) Then
                OnPropertyChanging()
                m_WorkFax = value
                ValidateStringProperty(WorkFaxDescriptor, m_WorkFax)
                OnPropertyChanged(WorkFaxDescriptor)
            End If
        End Set
    End Property

    ''' <summary>
    ''' Permission Descriptor: Only those with Permission to view a WorkMobile can read its value.  
    ''' Permission to update a WorkMobile is required to set this property.
    ''' </summary>
    ''' <remarks></remarks>
    Public Shared ReadOnly WorkMobileDescriptor As BusinessEntityPropertyDescriptor
    Private m_WorkMobile As String
    ''' <summary>
    ''' This is a mobile contact phone number. 
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    <FenvoRix.Foundation.BusinessEntityPropertyDescriptor(SqlDbType.NVarChar, MaxLength:=50, IsNullable:=True, EditableOffline:=True)>
    <PropertyPermissionToken(PermissionCodeEnum.PersonClient_ViewMobile, PermissionCodeEnum.PersonClient_UpdateMobile, PermissionCodeEnum.ServiceProvider_ViewWorkPrimaryCommunicationMethod)>
    Public Overridable Property WorkMobile As String
        <DebuggerStepThrough()>
        Get
            Return m_WorkMobile
        End Get
        Set(value As String)
            If Not String.IsNullOrEmpty(value) Then
                value = value.Trim
            End If
            If Not String.Equals(value, m_WorkMobile) Then
                OnPropertyChanging()
                m_WorkMobile = value
                ValidateStringProperty(WorkMobileDescriptor, m_WorkMobile)
                OnPropertyChanged(WorkMobileDescriptor)
            End If
        End Set
    End Property

    ''' <summary>
    ''' Permission Descriptor: Only those with Permission to view a WorkPhone can read its value.  
    ''' Permission to update a WorkPhone is required to set this property.
    ''' </summary>
    ''' <remarks></remarks>
    Public Shared ReadOnly WorkPhoneDescriptor As BusinessEntityPropertyDescriptor
    Private m_WorkPhone As String
    ''' <summary>
    ''' This is a work phone number for the contact.
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    <FenvoRix.Foundation.BusinessEntityPropertyDescriptor(SqlDbType.NVarChar, MaxLength:=50, IsNullable:=True, EditableOffline:=True)>
    <PropertyPermissionToken(PermissionCodeEnum.PersonClient_ViewPhone, PermissionCodeEnum.PersonClient_UpdatePhone, PermissionCodeEnum.ServiceProvider_ViewWorkPrimaryCommunicationMethod)>
    Public Overridable Property WorkPhone As String
        <DebuggerStepThrough()>
        Get
            Return m_WorkPhone
        End Get
        Set(value As String)
            If Not String.IsNullOrEmpty(value) Then
                value = value.Trim
            End If
            If Not String.Equals(value, m_WorkPhone) Then
                OnPropertyChanging()
                m_WorkPhone = value
                ValidateStringProperty(WorkPhoneDescriptor, m_WorkPhone)
                OnPropertyChanged(WorkPhoneDescriptor)
            End If
        End Set
    End Property

    ''' <summary>
    ''' Permission Descriptor: Only those with Permission to view a WorkPrimaryCommunicationMethod can read its value.  
    ''' Permission to update a WorkPrimaryCommunicationMethod is required to set this property.
    ''' </summary>
    ''' <remarks></remarks>
    Public Shared ReadOnly WorkPrimaryCommunicationMethodDescriptor As BusinessEntityPropertyDescriptor
    ''' <summary>
    ''' New contacts default to Phone, the enum's 0 member.
    ''' </summary>
    Private m_WorkPrimaryCommunicationMethod As Contact.PrimaryCommunicationMethodEnum
    ''' <summary>
    ''' Gets or Sets the preferred method to communicate with the contact.
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    <FenvoRix.Foundation.BusinessEntityPropertyDescriptor(SqlDbType.Int, EditableOffline:=True)>
    <PropertyPermissionToken(PermissionCodeEnum.PersonClient_ViewContactViaWork, PermissionCodeEnum.PersonClient_UpdateContactViaWork, PermissionCodeEnum.ServiceProvider_ViewWorkPrimaryCommunicationMethod)>
    Public Overridable Property WorkPrimaryCommunicationMethod As Contact.PrimaryCommunicationMethodEnum
        <DebuggerStepThrough()>
        Get
            Return m_WorkPrimaryCommunicationMethod
        End Get
        Set(value As Contact.PrimaryCommunicationMethodEnum)
            If Not Object.Equals(value, m_WorkPrimaryCommunicationMethod) Then
                OnPropertyChanging()
                m_WorkPrimaryCommunicationMethod = value
                ' WorkPrimaryCommunicationValue and WorkPrimaryCommunicationMethodGui are
                ' derived from this value, so they are notified as well.
                OnPropertyChanged(WorkPrimaryCommunicationMethodDescriptor)
                OnPropertyChanged(WorkPrimaryCommunicationValueDescriptor)
                OnPropertyChanged(WorkPrimaryCommunicationMethodGuiDescriptor)
            End If
        End Set
    End Property

    ''' <summary>
    ''' Permission Descriptor: Only those with Permission to view a PostalAddress can read its value.  
    ''' Permission to update a PostalAddress is required to set this property.
    ''' </summary>
    ''' <remarks></remarks>
    Public Shared ReadOnly PostalAddressDescriptor As BusinessEntityPropertyDescriptor
    Protected m_PostalAddress As Address
    Protected m_PostalAddressID As System.Nullable(Of Guid)
    <FenvoRix.Foundation.BusinessEntityPropertyDescriptor(SqlDbType.UniqueIdentifier, DatabaseColumnName:="PostalAddressID", IsForeignKey:=True, EditableOffline:=True)>
    Public ReadOnly Property PostalAddress As Address
        Get
            EnsurePostalAddressIsLateLoaded()
            Return m_PostalAddress
        End Get
    End Property

    ''' <summary>
    ''' Permission Descriptor: Only those with Permission to view a ProblemState can read its value.  
    ''' Permission to update a ProblemState is required to set this property.
    ''' </summary>
    ''' <remarks></remarks>
    Public Shared ReadOnly ProblemStateDescriptor As BusinessEntityPropertyDescriptor
    Protected m_ProblemState As Code
    ''' <summary>
    ''' Gets or Sets the problem state for this Contact.
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    <FenvoRix.Foundation.BusinessEntityPropertyDescriptor(SqlDbType.Int, DatabaseColumnName:="ProblemStateCodeNumber")>
    Public Overridable Property ProblemState As Code
        <DebuggerStepThrough>
        Get
            Return m_ProblemState
        End Get
        Set(value As Code)
            If value Is Nothing Then Throw New ArgumentNullException("Problem Code cannot be nothing.")
            ' The comparison is by reference, not Equals. Assigning a different instance of
            ' the same code therefore counts as a change and restamps the user and time.
            If value IsNot m_ProblemState Then
                OnPropertyChanging()
                m_ProblemState = value
                ' The name is cut to the descriptor's MaxLength, which is 50 on the attribute:
                ' a 60-character full name is stored as its first 50 characters. This needs a
                ' logged-in user. DateTime.Now is local time, unlike the UTC changed-on column
                ' used for workflows.
                m_ProblemStateLastUpdatedBy = Left(User.CurrentlyLoggedInUser.FullName, ProblemStateLastUpdatedByDescriptor.MaxLength)
                m_ProblemStateLastUpdatedOn = DateTime.Now
                OnPropertyChanged(ProblemStateDescriptor)
                OnPropertyChanged(ProblemStateLastUpdatedByDescriptor)
                OnPropertyChanged(ProblemStateLastUpdatedOnDescriptor)
            End If
        End Set
    End Property

    ''' <summary>
    ''' Permission Descriptor: Only those with Permission to view a ProblemStateDomainNumber can read its value.  
    ''' Permission to update a ProblemStateDomainNumber is required to set this property.
    ''' </summary>
    ''' <remarks></remarks>
    Public Shared ReadOnly ProblemStateDomainNumberDescriptor As BusinessEntityPropertyDescriptor
    <FenvoRix.Foundation.BusinessEntityPropertyDescriptor(SqlDbType.Int)>
    Public ReadOnly Property ProblemStateDomainNumber As Integer
        Get
            ' Throws if ProblemState is Nothing. The value is also written to the row beside
            ' the code number.
            Return ProblemState.Domain.DomainNumber
        End Get
    End Property
    ''' <summary>
    ''' Permission Descriptor: Only those with Permission to view a ProblemStateLastUpdatedBy can read its value.  
    ''' Permission to update a ProblemStateLastUpdatedBy is required to set this property.
    ''' </summary>
    ''' <remarks></remarks>
    Public Shared ReadOnly ProblemStateLastUpdatedByDescriptor As BusinessEntityPropertyDescriptor
    Protected m_ProblemStateLastUpdatedBy As String
    ''' <summary>
    ''' Gets the person who's update caused the problem state to be changed last.
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    <FenvoRix.Foundation.BusinessEntityPropertyDescriptor(SqlDbType.VarChar, MaxLength:=50, IsNullable:=True)>
    Public ReadOnly Property ProblemStateLastUpdatedBy As String
        <DebuggerStepThrough()>
        Get
            Return m_ProblemStateLastUpdatedBy
        End Get
    End Property

    ''' <summary>
    ''' Permission Descriptor: Only those with Permission to view a ProblemStateLastUpdatedOn can read its value.  
    ''' Permission to update a ProblemStateLastUpdatedOn is required to set this property.
    ''' </summary>
    ''' <remarks></remarks>
    Public Shared ReadOnly ProblemStateLastUpdatedOnDescriptor As BusinessEntityPropertyDescriptor
    Protected m_ProblemStateLastUpdatedOn As System.Nullable(Of DateTime)
    ''' <summary>
    ''' Gets the date and time when the problem state was last updated to the current value.
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    <FenvoRix.Foundation.BusinessEntityPropertyDescriptor(SqlDbType.DateTime, IsNullable:=True)>
    Public ReadOnly Property ProblemStateLastUpdatedOn As System.Nullable(Of System.DateTime)
        <DebuggerStepThrough()>
        Get
            Return m_ProblemStateLastUpdatedOn
        End Get
    End Property

    ''' <summary>
    ''' Permission Descriptor: Only those with Permission to view a WorkUrl can read its value.  
    ''' Permission to update a WorkUrl is required to set this property.
    ''' </summary>
    ''' <remarks></remarks>
    Public Shared ReadOnly WorkUrlDescriptor As BusinessEntityPropertyDescriptor
    Private m_WorkUrl As String
    ''' <summary>
    ''' Gets or sets the web address associated with the Contact.
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    <FenvoRix.Foundation.BusinessEntityPropertyDescriptor(SqlDbType.NVarChar, IsNullable:=True, MaxLength:=100, EditableOffline:=True)>
    <PropertyPermissionToken(PermissionCodeEnum.ServiceProvider_ViewWorkPrimaryCommunicationMethod, PermissionCodeEnum.PersonClient_ViewUrl, PermissionCodeEnum.PersonClient_UpdateUrl)>
    Public Property WorkUrl As String
        Get
            Return m_WorkUrl
        End Get
        Set(value As String)
            If Not String.IsNullOrEmpty(value) Then
                value = value.Trim
            End If
            If Not String.Equals(value, m_WorkUrl) Then
                OnPropertyChanging()
                m_WorkUrl = value
                ValidateStringProperty(WorkUrlDescriptor, m_WorkUrl)
                OnPropertyChanged(WorkUrlDescriptor)
            End If
        End Set
    End Property

    Public Shared ReadOnly WorkflowsDescriptor As BusinessEntityPropertyDescriptor
    Private m_Workflows As ContactWorkflowCollection
    <FenvoRix.Foundation.BusinessEntityPropertyDescriptor()>
    Public ReadOnly Property Workflows As FenvoRix.Foundation.BusinessEntityCollection(Of ContactWorkflow)
        Get
            If m_Workflows Is Nothing Then
                'Force the workflows to be instantiated as part of a call to this property.
                'We can revoke/remove this if we decide that the Workflows collection can be null.
                EnsureWorkflowsAreLateLoaded()
            End If
            Return m_Workflows
        End Get
    End Property

    ''' <summary>
    ''' Keeps workflow Sequence values numbered 1..n in Sequence order. MoveUp and MoveDown let
    ''' the base class move the item, swap the two Sequence values, then renumber the whole
    ''' collection.
    ''' </summary>
    Private Class ContactWorkflowCollection
        Inherits FenvoRix.Foundation.BusinessEntityCollection(Of ContactWorkflow)

        Public Overrides Function MoveUp(ByVal item As ContactWorkflow) As ContactWorkflow
            ' When the base returns Nothing, no swap and no renumbering take place.
            Dim otherWorkflow = MyBase.MoveUp(item)
            If otherWorkflow IsNot Nothing Then
                'Swap the sequence numbers of the two workflows.
                Dim sequence = item.Sequence
                item.Sequence = otherWorkflow.Sequence
                otherWorkflow.Sequence = sequence
                'Resequence the entire collection.
                Resequence()
            End If
            Return otherWorkflow
        End Function
        Public Overrides Function MoveDown(ByVal item As ContactWorkflow) As ContactWorkflow
            Dim otherWorkflow = MyBase.MoveDown(item)
            If otherWorkflow IsNot Nothing Then
                'Swap the sequence numbers of the two workflows.
                Dim sequence = item.Sequence
                item.Sequence = otherWorkflow.Sequence
                otherWorkflow.Sequence = sequence
                'Resequence the entire collection.
                Resequence()
            End If
            Return otherWorkflow
        End Function
        Public Sub Resequence()
            'Resequence all of the workflows in the collection.
            Dim counter = 1
            ' The sorted list is taken before any Sequence is rewritten. Example: sequences 2,
            ' 5, 9 become 1, 2, 3. OrderBy is stable, so equal sequences keep their collection
            ' order.
            For Each sequencedWorkflow In Me.OrderBy(Function(s) s.Sequence).ToList
                sequencedWorkflow.Sequence = counter
                counter += 1
            Next
        End Sub
        Protected Overrides Sub OnItemInserted(ByVal item As ContactWorkflow)
            MyBase.OnItemInserted(item)

            'Resequence the collection when an item is inserted into an unsaved collection.
            If item.PersistenceState = IPersistenceState.PersistenceStateEnum.Unsaved Then Resequence()
        End Sub
        Protected Overrides Sub OnItemRemoved(ByVal item As ContactWorkflow)
            ' Example: removing the item with Sequence 2 from 1, 2, 3 leaves 1, 3, which is
            ' renumbered to 1, 2.
            MyBase.OnItemRemoved(item)

            'The Resequence() method acts as a bubble sort.  
            'Accordingly, The collection only needs to be resequenced 
            ' when an item is removed (and the other items do not need to be resequenced).
            '   (note: This is not true when items are inserted!)
            Resequence()
        End Sub

    End Class

#Region "ContactCategories"
    ''' <summary>
    ''' Permission Descriptor: Only those with Permission to view a Categories can read its value.  
    ''' Permission to update a Categories is required to set this property.
    ''' </summary>
    ''' <remarks></remarks>
    Public Shared ContactCategoriesDescriptor As BusinessEntityPropertyDescriptor
    Protected m_ContactCategories As FenvoRix.Foundation.BusinessEntityReferenceCollection(Of ContactCategory)
    ''' <summary>
    ''' Returns a collection of ContactCategory objects that are linked with this particular contact.
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    <FenvoRix.Foundation.BusinessEntityPropertyDescriptor()>
    <PropertyPermissionToken(PermissionCodeEnum.PersonClient_ViewCategories, PermissionCodeEnum.PersonClient_UpdateCategories)>
    Public ReadOnly Property ContactCategories As FenvoRix.Foundation.BusinessEntityReferenceCollection(Of ContactCategory)
        Get
            EnsureContactCategoriesAreLateLoaded()
            Return m_ContactCategories
        End Get
    End Property

#End Region

    Private m_CustomControlValues As CustomControlValueCollection
    ''' <summary>
    ''' Permission Descriptor: Only those with Permission to view a CustomControlValues can read its value.  
    ''' Permission to update a CustomControlValues is required to set this property.
    ''' </summary>
    ''' <remarks></remarks>
    Public Shared ReadOnly CustomControlValuesDescriptor As BusinessEntityPropertyDescriptor
    ''' <summary>
    ''' This collection contains custom control values and ensures that
    ''' if a cotrol value is requested, it is instantiated only if it already exists, 
    ''' otherwise it is created and saved when the form is exited.
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public ReadOnly Property CustomControlValues As CustomControlValueCollection Implements ICustomControlValueContainer.CustomControlValues
        Get
            If m_CustomControlValues Is Nothing Then EnsureCustomControlValuesAreLateLoaded()
            Return m_CustomControlValues
        End Get
    End Property

    ''' <summary>
    ''' Any child class that has custom controls must override this property and not let the base 
    ''' class return nothing.  The return is a key for the database table for custom controls.
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public MustOverride ReadOnly Property CustomControlValueDatabaseTable As String Implements ICustomControlValueContainer.CustomControlValueDatabaseTable

    Public Function AreCustomControlValuesReadOnly() As Boolean Implements ICustomControlValueContainer.AreCustomControlValuesReadOnly
        Return False
    End Function


#Region "Documents"

    Private m_Documents As DocumentCollection
    Public Shared ReadOnly DocumentsDescriptor As BusinessEntityPropertyDescriptor
    Public ReadOnly Property DocumentContainerDescription As String Implements IDocumentContainer.DocumentContainerDescription
        Get
            ' Example: a Client whose DisplayName is "Main Office" gives "Documents for Client
            ' [Main Office]". The base DisplayName is Nothing, so without an override the
            ' brackets are empty.
            Return $"Documents for {Me.GetType.Name} [{DocumentContainerId}]"
        End Get
    End Property

    Public ReadOnly Property DocumentContainerId As String Implements IDocumentContainer.DocumentContainerId
        Get
            Return DisplayName
        End Get
    End Property

    Public ReadOnly Property DocumentContainerPrimaryKeyName As String Implements IDocumentContainer.DocumentContainerPrimaryKeyName
        Get
            ' The contact's key column, as in its message reference table.
            Return MessageContainerPrimaryKeyName
        End Get
    End Property

    Public Overridable ReadOnly Property DocumentContainerPrefix As String Implements IDocumentContainer.DocumentContainerPrefix
        Get
            ' Subclasses acting as document containers must override this. The base throws for
            ' every contact type, as do DocumentReferenceTable and GetPermissionAssister.
            Throw New System.NotImplementedException($"Document Container Functionality has not been implemented for the {Me.GetType.Name} class.")
        End Get
    End Property

    Public MustOverride ReadOnly Property IdentifyingString As String Implements IEmailRecipient.IdentifyingString

    Public Overridable ReadOnly Property DocumentReferenceTable As String Implements IDocumentContainer.DocumentReferenceTable
        Get
            Throw New System.NotImplementedException($"Document Container Functionality has not been implemented for the {Me.GetType.Name} class.")
        End Get
    End Property

    Public ReadOnly Property Documents As DocumentCollection_Base Implements IDocumentContainer.Documents
        Get
            If m_Documents Is Nothing Then
                EnsureDocumentsAreLateLoaded()
            End If
            Return m_Documents
        End Get
    End Property
    Public Overridable Sub EnsureDocumentsAreLateLoaded(Optional ByVal sqlConn As SqlClient.SqlConnection = Nothing, Optional ByVal sqlTrans As SqlClient.SqlTransaction = Nothing) Implements IDocumentContainer.EnsureDocumentsAreLateLoaded
        LateLoadHelper.EnsureCollectionIsLateLoaded(Of Document, DocumentCollection, DocumentCollection)(Me,
            Function(conn, trans, token) Document.Load(Me, conn, trans),
            m_Documents, Function() New DocumentCollection(Me), DocumentsDescriptor, Connectivity.GetConnection, sqlConn, sqlTrans)
    End Sub

    Public MustOverride Function GetDocumentDirectory() As String Implements IDocumentContainer.GetDocumentDirectory, IMessageContainer.GetDocumentDirectory

    Public Overridable Function GetPermissionAssister() As IDocumentContainer.DocumentPermissionAssister Implements IDocumentContainer.GetPermissionAssister
        Throw New System.NotImplementedException("Document Container Functionality has not been implemented for the " & Me.GetType.Name & " class.")
    End Function

    Public Overridable Function GetDocumentContainerView() As DocumentContainerView Implements IDocumentContainerView.GetDocumentContainerView
        Dim childViews = New List(Of DocumentContainerView)
        ' Child nodes are added only for properties the user may access. Building them reads
        ' Workflows and Messages, which loads them from the database if needed.
        If IsPropertyAccessible(WorkflowsDescriptor) Then childViews.Add(DocumentContainerViewNodes.GetIdenfitierNode(Me, Workflows.Select(Function(w) w.GetDocumentContainerView_WithoutParent(Me)), {GetType(ContactWorkflow)}))
        If IsPropertyAccessible(MessagesDescriptor) Then childViews.Add(DocumentContainerViewNodes.GetIdenfitierNode(Me, Messages.Select(Function(m) m.GetSingleContainerView(Me)), {Me.GetType, GetType(Message)}))
        Return DocumentContainerViewNodes.GetDocumentContainerNode(Me, Me, childViews)
    End Function

#End Region

    Public Function IsDocumentsInstantiated() As Boolean Implements IDocumentContainer.IsDocumentsInstantiated
        Return m_Documents IsNot Nothing
    End Function


    Public Function CanToggleIsSynchronisedWithClientPortal() As Boolean Implements IDocumentContainer.CanToggleIsSynchronisedWithClientPortal
        Return False
    End Function

    Public MustOverride Function CalculateEmailRecipientEmailSource(ByVal emailContainer As EmailRecipient) As EmailRecipient.EmailSource Implements IEmailRecipient.CalculateEmailRecipientEmailSource

    Public Overridable Function CalculateEmailRecipientRelationshipDescription(ByVal emailContainer As EmailRecipient) As String Implements IEmailRecipient.CalculateEmailRecipientRelationshipDescription
        ' This is an exact, case-sensitive comparison with WorkEmail. The base returns Nothing
        ' when neither test applies, and overrides can add further relationships.
        If String.Equals(WorkEmail, emailContainer.Email) Then Return "Work Email"
        If Not emailContainer.Email.IsValidEmailAddress(";"c) Then
            Return "Invalid Email"
        End If
        Return Nothing
    End Function

    Public Overridable Function GetEmailContainers() As System.Collections.Generic.IEnumerable(Of EmailRecipient) Implements IEmailRecipient.GetEmailContainers
        Dim output = New List(Of EmailRecipient)
        ' The whole field becomes one recipient, even when it holds several addresses
        ' separated by semicolons.
        If WorkEmail.IsValidEmailAddress(";"c) Then output.Add(New EmailRecipient(Me, Me.WorkEmail))
        Return output
    End Function

    ''' <summary>
    ''' A collection of all of the messages the user can be sent
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private m_Messages As MessageCollection(Of Message) = Nothing
    Public Shared ReadOnly MessagesDescriptor As BusinessEntityPropertyDescriptor
    Public Shared ReadOnly MessageContainerShortDescriptionDescriptor As BusinessEntityPropertyDescriptor
    Public MustOverride ReadOnly Property MessageContainerShortDescription As String Implements IMessageContainer.MessageContainerShortDescription
    Public MustOverride ReadOnly Property MessageContainerPrimaryKeyName As String Implements IMessageContainer.MessageContainerPrimaryKeyName
    Public MustOverride ReadOnly Property MessageReferenceTable As String Implements IMessageContainer.MessageReferenceTable
    Public MustOverride ReadOnly Property IsMessageContainerActive As Boolean Implements IMessageContainer.IsMessageContainerActive

    Public ReadOnly Property Messages As MessageCollection(Of Message) Implements IMessageContainer.Messages
        Get
            EnsureMessagesAreLateLoaded()
            Return m_Messages
        End Get
    End Property
    Public ReadOnly Property MessageView As CsMessageView(Of Message) Implements IMessageContainer.MessageView
        Get
            Return Me.Messages.MessageView
        End Get
    End Property

    Public Sub AddUserToAlertMessageContainingUser(ByVal userToAdd As User, ByVal userToCompare As User, Optional ByVal activitiesToSearch As List(Of ContactActivity) = Nothing)
        ' Recipients are matched by reference with Is, so userToCompare must be the same User
        ' instance the messages hold. Reading Messages loads them if needed.
        Dim containers = Messages.Where(
                Function(m) _
                m.MessageRecipients.Any(Function(mr) mr.Recipient Is userToCompare))
        For Each container In containers
            container.AddMessageRecipient(userToAdd)
        Next
        If activitiesToSearch IsNot Nothing Then
            For Each activityToSearch In activitiesToSearch
                activityToSearch.AddUserToAlertMessageContainingUser(userToCompare, userToAdd)
            Next
        End If
    End Sub

    ''' <summary>
    ''' Referral source description. Derived field.
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared ReadOnly ReferralSourceDescriptionDescriptor As BusinessEntityPropertyDescriptor
    <FenvoRix.Foundation.BusinessEntityPropertyDescriptor()>
    Public ReadOnly Property ReferralSourceDescription As String
        Get
            Return ReferralSource.Field1
        End Get
    End Property

    ''' <summary>
    ''' Work Primary Communication Method. Derived field, for GUI
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared ReadOnly WorkPrimaryCommunicationMethodGuiDescriptor As BusinessEntityPropertyDescriptor
    <FenvoRix.Foundation.BusinessEntityPropertyDescriptor()>
    Public ReadOnly Property WorkPrimaryCommunicationMethodGui As String
        Get
            Return WorkPrimaryCommunicationMethod.ToString.ToSpaceSeperatedPascalCaseString
        End Get
    End Property


    ''' <summary>
    ''' Work Primary Communication Method. Derived field, for GUI
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared ReadOnly WorkPrimaryCommunicationValueDescriptor As BusinessEntityPropertyDescriptor
    <FenvoRix.Foundation.BusinessEntityPropertyDescriptor()>
    Public ReadOnly Property WorkPrimaryCommunicationValue As String
        <DebuggerStepThrough()>
        Get
            Select Case WorkPrimaryCommunicationMethod
                Case PrimaryCommunicationMethodEnum.Direct
                    Return WorkDirect
                Case PrimaryCommunicationMethodEnum.Mobile
                    Return WorkMobile
                Case PrimaryCommunicationMethodEnum.Phone
                    Return WorkPhone
                Case PrimaryCommunicationMethodEnum.Email
                    Return WorkEmail
                Case PrimaryCommunicationMethodEnum.Fax
                    Return WorkFax
                Case Else
                    ' This branch is reached for integers outside the enum, for example a
                    ' stored 7. The result is String.Empty, not Nothing.
                    Return String.Empty
            End Select
        End Get
    End Property
    ''' <summary>
    ''' Permission Descriptor: Only those with Permission to view a WorkAddressSingleLine can read its value.  
    ''' Permission to update a WorkAddressSingleLine is required to set this property.
    ''' </summary>
    ''' <remarks></remarks>
    Public Shared ReadOnly WorkAddressSingleLineDescriptor As BusinessEntityPropertyDescriptor
    ''' <summary>
    ''' Gets the work address as a single concatenated line.
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    <FenvoRix.Foundation.BusinessEntityPropertyDescriptor>
    Public ReadOnly Property WorkAddressSingleLine As String
        Get
            Return WorkAddress.SingleLineAddress
        End Get
    End Property

    ''' <summary>
    ''' Permission Descriptor: Only those with Permission to view a PostalAddressSingleLine can read its value.  
    ''' Permission to update a PostalAddressSingleLine is required to set this property.
    ''' </summary>
    ''' <remarks></remarks>
    Public Shared ReadOnly PostalAddressSingleLineDescriptor As BusinessEntityPropertyDescriptor
    ''' <summary>
    ''' Gets the postal address as a single concatenated line.
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    <FenvoRix.Foundation.BusinessEntityPropertyDescriptor>
    Public ReadOnly Property PostalAddressSingleLine As String
        Get
            Return PostalAddress.SingleLineAddress
        End Get
    End Property

    ''' <summary>
    ''' Permission Descriptor: Only those with Permission to view a SalespersonFullName can read its value.  
    ''' Permission to update a SalespersonFullName is required to set this property.
    ''' </summary>
    ''' <remarks></remarks>
    Public Shared ReadOnly SalespersonFullNameDescriptor As BusinessEntityPropertyDescriptor
    <FenvoRix.Foundation.BusinessEntityPropertyDescriptor>
    Public ReadOnly Property SalespersonFullName As String
        Get
            ' The first read of Salesperson also resolves a pending key.
            If Salesperson Is Nothing Then Return Nothing
            Return Salesperson.FullName
        End Get
    End Property

    ''' <summary>
    ''' Permission Descriptor: Only those with Permission to view a DisplayName can read its value.  
    ''' Permission to update a DisplayName is required to set this property.
    ''' </summary>
    ''' <remarks></remarks>
    Public Shared ReadOnly DisplayNameDescriptor As BusinessEntityPropertyDescriptor
    ''' <summary>
    ''' Gets the display name for this contact based on the current implementation.
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    <FenvoRix.Foundation.BusinessEntityPropertyDescriptor()>
    Public Overridable ReadOnly Property DisplayName As String
        Get
            Return Nothing
        End Get
    End Property
    Public ReadOnly Property ContactCategoriesCommaDelimited As String
        Get
            Return ContactCategories.ToCommaSeperatedString(Of ContactCategory)(Function(cc) cc.FullDescription)
        End Get
    End Property

    Public ReadOnly Property LastStatusChangedWorkflow As ContactWorkflow
        Get
            Dim latestWorkflow As ContactWorkflow = Nothing
            ' Reading Workflows loads them from the database if they are not yet loaded.
            If Workflows.Any Then
                ' Aggregate without a seed starts from the first workflow and throws on an
                ' empty sequence, hence the Any guard. Workflows without
                ' WorkflowStatusLastUpdatedOn never win. On equal times the later workflow in
                ' collection order wins, because Highest is kept only when it is strictly
                ' later. Example: A with no date, B at 10:00 and C at 10:00 gives C.
                latestWorkflow = Workflows.Aggregate(Function(Highest, Current)
                                                         If Current Is Nothing OrElse Not Current.WorkflowStatusLastUpdatedOn.HasValue Then
                                                             Return Highest
                                                         ElseIf Highest Is Nothing OrElse Not Highest.WorkflowStatusLastUpdatedOn.HasValue Then
                                                             Return Current
                                                         ElseIf DateTime.Compare(Highest.WorkflowStatusLastUpdatedOn.Value, Current.WorkflowStatusLastUpdatedOn.Value) > 0 Then
                                                             Return Highest
                                                         Else
                                                             Return Current
                                                         End If
                                                     End Function)
            End If
            ' This check is needed because the seed may be an undated workflow that nothing
            ' displaced, for example a single undated workflow.
            If latestWorkflow IsNot Nothing AndAlso latestWorkflow.WorkflowStatusLastUpdatedOn IsNot Nothing Then Return latestWorkflow
            Return Nothing
        End Get
    End Property
    ''' <summary>
    ''' Workflow state last status changed. Derived field
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared ReadOnly LastStatusChangedWorkflowWorkflowStatusDescriptor As BusinessEntityPropertyDescriptor
    Private m_CachedLastStatusChangedWorkflowWorkflowStatus As WorkflowStatus
    Private m_CachedLastStatusChangedWorkflowWorkflowStatusID As System.Nullable(Of Guid)
    <FenvoRix.Foundation.BusinessEntityPropertyDescriptor(SqlDbType.UniqueIdentifier, DatabaseColumnName:="LastStatusChangedWorkflowWorkflowStatusID", IsNullable:=True)>
    Public ReadOnly Property LastStatusChangedWorkflowWorkflowStatus As WorkflowStatus
        Get
            ' Until workflows are loaded, the status comes from the key cached on the contact
            ' row. Once they are loaded, it is always derived from the live workflows and the
            ' cached key is ignored.
            If m_Workflows Is Nothing Then
                If m_CachedLastStatusChangedWorkflowWorkflowStatusID IsNot Nothing Then
                    ' Loads the status list and takes the status whose key matches. First
                    ' throws if the stored key matches no status. This runs only while a key
                    ' is cached.
                    LateLoadHelper.EnsureObjectIsLateLoaded(Of WorkflowStatus)(Me, Function(sqlconn, sqltrans, token) ContactWorkflowStatus.Load(sqlconn, sqltrans).First(Function(ws) Object.Equals(ws.PrimaryKey, m_CachedLastStatusChangedWorkflowWorkflowStatusID.Value)),
                                                        m_CachedLastStatusChangedWorkflowWorkflowStatus, LastStatusChangedWorkflowWorkflowStatusDescriptor, Connectivity.GetConnection)
                End If
                ' Nothing when no status key was stored on the row.
                Return m_CachedLastStatusChangedWorkflowWorkflowStatus
            ElseIf LastStatusChangedWorkflow IsNot Nothing Then
                Return LastStatusChangedWorkflow.WorkflowStatus
            Else
                Return Nothing
            End If
        End Get
    End Property

    ''' <summary>
    ''' Workflow state last status changed. Derived field
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared ReadOnly LastStatusChangedStatusWorkflowNameDescriptor As BusinessEntityPropertyDescriptor
    Private m_CachedLastStatusChangedWorkflowName As String
    Public ReadOnly Property LastStatusChangedWorkflowWorkflowStatusName As String
        Get
            If LastStatusChangedWorkflowWorkflowStatus IsNot Nothing Then
                Return LastStatusChangedWorkflowWorkflowStatus.Name
            End If
            Return Nothing
        End Get
    End Property
    ''' <summary>
    ''' Workflow state last status changed. Derived field
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    <FenvoRix.Foundation.BusinessEntityPropertyDescriptor(SqlDbType.NVarChar, IsNullable:=True, MaxLength:=250)>
    Public ReadOnly Property LastStatusChangedWorkflowName As String
        Get
            ' Same pattern: the cached value until workflows load, the live value afterwards.
            ' LastStatusChangedWorkflowChangedBy and LastStatusChangedWorkflowChangedOn work
            ' the same way.
            If m_Workflows Is Nothing Then
                Return m_CachedLastStatusChangedWorkflowName
            ElseIf LastStatusChangedWorkflow IsNot Nothing Then
                Return LastStatusChangedWorkflow.Name
            Else
                Return Nothing
            End If
        End Get
    End Property

    ''' <summary>
    ''' Workflow state last status changed. Derived field
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared ReadOnly LastStatusChangedWorkflowChangedByDescriptor As BusinessEntityPropertyDescriptor
    Private m_CachedLastStatusChangedWorkflowChangedBy As String
    <FenvoRix.Foundation.BusinessEntityPropertyDescriptor(SqlDbType.NVarChar, IsNullable:=True, MaxLength:=50)>
    Public ReadOnly Property LastStatusChangedWorkflowChangedBy As String
        Get
            If m_Workflows Is Nothing Then
                Return m_CachedLastStatusChangedWorkflowChangedBy
            ElseIf LastStatusChangedWorkflow IsNot Nothing Then
                Return LastStatusChangedWorkflow.WorkflowStatusLastUpdatedBy
            Else
                Return Nothing
            End If
        End Get
    End Property

    ''' <summary>
    ''' Workflow state last status changed. Derived field
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared ReadOnly LastStatusChangedWorkflowChangedOnDescriptor As BusinessEntityPropertyDescriptor
    Private m_CachedLastStatusChangedWorkflowChangedOn As System.Nullable(Of DateTime)
    <FenvoRix.Foundation.BusinessEntityPropertyDescriptor(SqlDbType.DateTime, IsNullable:=True, DatabaseColumnName:="LastStatusChangedWorkflowChangedOnUTC")>
    Public ReadOnly Property LastStatusChangedWorkflowChangedOn As System.Nullable(Of DateTime)
        Get
            If m_Workflows Is Nothing Then
                Return m_CachedLastStatusChangedWorkflowChangedOn
            ElseIf LastStatusChangedWorkflow IsNot Nothing Then
                Return LastStatusChangedWorkflow.WorkflowStatusLastUpdatedOn
            Else
                Return Nothing
            End If
        End Get
    End Property
    Public Function GetLastStatusChangedWorkflowToolTip() As String
        Dim tab As String = "   "
        Dim sbToolTip As New Text.StringBuilder(128)
        sbToolTip.AppendLine("Last Updated Workflow: ")
        sbToolTip.Append(tab).AppendLine("<WorkflowName>")
        sbToolTip.Append(tab).AppendLine("<ChangedOn>")
        sbToolTip.Append(tab).AppendLine("By <ChangedBy>")

        ' The template tokens are filled in order. <ChangedOn> must be replaced before <Date>
        ' and <Time>, because its replacement introduces those tokens. With nothing recorded,
        ' the three lines read "Nothing", "Never" and "By Nobody". Date and time use the
        ' current culture's formats.
        sbToolTip.Replace("<WorkflowName>", If(String.IsNullOrEmpty(LastStatusChangedWorkflowName), "Nothing",
                                                    LastStatusChangedWorkflowName))
        If LastStatusChangedWorkflowChangedOn IsNot Nothing Then
            sbToolTip.Replace("<ChangedOn>", "On <Date> at <Time>")
            sbToolTip.Replace("<Date>", LastStatusChangedWorkflowChangedOn.Value.ToShortDateString)
            sbToolTip.Replace("<Time>", LastStatusChangedWorkflowChangedOn.Value.ToLongTimeString)
        Else
            sbToolTip.Replace("<ChangedOn>", "Never")
        End If

        sbToolTip.Replace("<ChangedBy>", If(String.IsNullOrEmpty(LastStatusChangedWorkflowChangedBy), "Nobody",
                                                    LastStatusChangedWorkflowChangedBy))

        Return sbToolTip.ToString
    End Function

#End Region

#Region "Shared Methods"
    ''' <summary>
    ''' Each property is copied only when both contacts can access it, and And evaluates both
    ''' checks. Addresses are copied field by field into the destination's own Address, not
    ''' shared. Setting ProblemState restamps the destination with the current user and time
    ''' unless it already holds the same instance. Workflows, categories, messages, documents
    ''' and custom values are not copied.
    ''' </summary>
    Public Shared Sub Copy(sourceContact As Contact, destinationContact As Contact)
        With sourceContact
            If destinationContact.IsPropertyAccessible(WorkAddressDescriptor) And sourceContact.IsPropertyAccessible(WorkAddressDescriptor) Then Address.Copy(.WorkAddress, destinationContact.WorkAddress)
            If destinationContact.IsPropertyAccessible(ReferralSourceDescriptor) And sourceContact.IsPropertyAccessible(ReferralSourceDescriptor) Then _
                    destinationContact.ReferralSource = sourceContact.ReferralSource
            If destinationContact.IsPropertyAccessible(ProblemStateDescriptor) And sourceContact.IsPropertyAccessible(ProblemStateDescriptor) Then _
                    destinationContact.ProblemState = sourceContact.ProblemState
            If destinationContact.IsPropertyAccessible(PostalAddressDescriptor) And sourceContact.IsPropertyAccessible(PostalAddressDescriptor) Then Address.Copy(.PostalAddress, destinationContact.PostalAddress)
            If destinationContact.IsPropertyAccessible(CommentDescriptor) And sourceContact.IsPropertyAccessible(CommentDescriptor) Then destinationContact.Comment = .Comment
            If destinationContact.IsPropertyAccessible(SalespersonDescriptor) And sourceContact.IsPropertyAccessible(SalespersonDescriptor) Then _
                destinationContact.Salesperson = .Salesperson
            If destinationContact.IsPropertyAccessible(ReferralSourceDescriptor) And sourceContact.IsPropertyAccessible(ReferralSourceDescriptor) Then _
                    destinationContact.ReferralSource = .ReferralSource
            If destinationContact.IsPropertyAccessible(WorkDirectDescriptor) And sourceContact.IsPropertyAccessible(WorkDirectDescriptor) Then destinationContact.WorkDirect = .WorkDirect
            If destinationContact.IsPropertyAccessible(WorkEmailDescriptor) And sourceContact.IsPropertyAccessible(WorkEmailDescriptor) Then destinationContact.WorkEmail = .WorkEmail
            If destinationContact.IsPropertyAccessible(WorkFaxDescriptor) And sourceContact.IsPropertyAccessible(WorkFaxDescriptor) Then destinationContact.WorkFax = .WorkFax
            If destinationContact.IsPropertyAccessible(WorkMobileDescriptor) And sourceContact.IsPropertyAccessible(WorkMobileDescriptor) Then destinationContact.WorkMobile = .WorkMobile
            If destinationContact.IsPropertyAccessible(WorkPhoneDescriptor) And sourceContact.IsPropertyAccessible(WorkPhoneDescriptor) Then destinationContact.WorkPhone = .WorkPhone
            If destinationContact.IsPropertyAccessible(WorkPrimaryCommunicationMethodDescriptor) And sourceContact.IsPropertyAccessible(WorkPrimaryCommunicationMethodDescriptor) Then _
                destinationContact.WorkPrimaryCommunicationMethod = .WorkPrimaryCommunicationMethod
            If destinationContact.IsPropertyAccessible(WorkUrlDescriptor) And sourceContact.IsPropertyAccessible(WorkUrlDescriptor) Then _
                destinationContact.WorkUrl = .WorkUrl
        End With
    End Sub

#End Region

    ''' <summary>
    ''' This writes the field directly, with no change notification. A caller can use it to
    ''' restore the stamp that the ProblemState setter overwrote.
    ''' RevertProblemStateLastUpdatedOn below does the same for the time.
    ''' </summary>
    Public Sub RevertProblemStateLastUpdatedBy(lastUpdatedBy As String)
        m_ProblemStateLastUpdatedBy = lastUpdatedBy
    End Sub

    Public Sub RevertProblemStateLastUpdatedOn(lastUpdatedOn As System.Nullable(Of Date))
        m_ProblemStateLastUpdatedOn = lastUpdatedOn
    End Sub

    Public Overridable Function DoesContactInformationContain(ByVal thisString As String) As Boolean
        ' An empty or Nothing search string matches every contact.
        If String.IsNullOrEmpty(thisString) Then Return True
        Return WorkEmail.Contains(thisString, StringComparison.CurrentCultureIgnoreCase) OrElse WorkFax.ContainsPhoneNumber(thisString) OrElse WorkMobile.ContainsPhoneNumber(thisString) OrElse
            WorkPhone.ContainsPhoneNumber(thisString) OrElse WorkDirect.Contains(thisString, StringComparison.CurrentCultureIgnoreCase)
    End Function

    Public Function AreWorkflowsInitialized() As Boolean
        Return m_Workflows IsNot Nothing
    End Function

    Public Function AreCategoriesInitialised() As Boolean
        Return (m_ContactCategories IsNot Nothing)
    End Function

#Region "Supporting Methods"

    Protected Overridable Function GetNewPostalAddress() As Address
        ' The address is editable offline only when both the descriptor and the contact class
        ' allow it.
        Return New Address(PostalAddressDescriptor.EditableOffline And Me.IsClassEditableOffline)
    End Function

    Protected Overridable Function GetNewWorkAddress() As Address
        Return New Address(WorkAddressDescriptor.EditableOffline And Me.IsClassEditableOffline)
    End Function

    Protected Sub InstantiateWorkflowCollection(ByVal containedWorkflows As IEnumerable(Of ContactWorkflow))
        ' Only the first call takes effect. Later calls, including the empty ones from
        ' BulkEnsureWorkflowsAreLateLoaded, are ignored.
        If m_Workflows Is Nothing Then
            m_Workflows = New ContactWorkflowCollection
            m_Workflows.AddRangeFromDatabase(containedWorkflows)
        End If
    End Sub

    Private Sub InitialiseContactCategories(ByVal categories As IEnumerable(Of ContactCategory))
        ' Only the first initialisation takes effect. EndSaveEntities comes after AddRange so
        ' that it covers the loaded categories.
        If m_ContactCategories Is Nothing Then
            m_ContactCategories = New FenvoRix.Foundation.BusinessEntityReferenceCollection(Of ContactCategory)
            If categories.IsNullOrEmpty = False Then m_ContactCategories.AddRange(categories)
            m_ContactCategories.EndSaveEntities()
        End If
    End Sub

    ''' <summary>
    ''' Gets the table that the contact data is stored in in the database. Contact data needs to be stored in a table
    ''' somewhere in the database. The table name is returned so it can be read from or written to.
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Protected Overrides ReadOnly Property DatabaseTableName As String Implements OfflineSyncLog.IOfflineSynchronisable.OfflineSyncTableName
        Get
            Return MyBase.DatabaseTableName
        End Get
    End Property

    ''' <summary>
    ''' Gets the SqlBuilder that contains all of the logic required to select contacts from the database
    ''' </summary>
    ''' <param name="sqlConn">SqlConnection to use.</param>
    ''' <param name="sqlTrans">Transaction.</param>
    ''' <returns>SqlBuilder the will select a contact.</returns>
    ''' <remarks>Method to get the options is in self_Savable.vb</remarks>
    Protected Shared Function GetLoadBuilder(Of TEntity As Contact)(ByVal sqlConn As SqlClient.SqlConnection, Optional ByVal sqlTrans As SqlClient.SqlTransaction = Nothing) As NewOnSiteSqlLoadBuilder(Of TEntity)
        ' GetLoadBuilder, GetLoadBuilder3G and GetSaveBuilder list the same columns. A column
        ' added to or removed from one must be changed in the other two. Otherwise a value
        ' loads in one path but not the other, or does not round-trip through a save.
        Dim loadBuilder = OnSiteBusinessEntityBaseWithSavePattern.GetLoadBuilder(Of TEntity)()


        'Get the columns from this class.
        loadBuilder.AddColumn(Of TEntity, String)(CommentDescriptor, Sub(c, ValueFromDatabase) c.Comment = ValueFromDatabase)
        ' Address and salesperson columns store only the key. The object is resolved on the
        ' first read of WorkAddress, PostalAddress or Salesperson.
        loadBuilder.AddColumn(Of TEntity, System.Nullable(Of Guid))(PostalAddressDescriptor, Sub(c, valueFromDatabase) CType(c, Contact).m_PostalAddressID = valueFromDatabase)
        ' The value is assigned to the field, not through the setter, so loading does not
        ' restamp ProblemStateLastUpdatedBy and ProblemStateLastUpdatedOn with the current
        ' user and time. The lambda captures the sqlConn and sqlTrans passed to
        ' GetLoadBuilder, so the domain lookup uses that connection whenever the builder later
        ' runs.
        loadBuilder.AddColumn(Of TEntity, Integer)(ProblemStateDescriptor,
                                                  Sub(c, ValueFromDatabase) CType(c, Contact).m_ProblemState = CType(c, Contact).GetProblemStateDomain(sqlConn, sqlTrans)(ValueFromDatabase))
        loadBuilder.AddColumn(Of TEntity, String)(ProblemStateLastUpdatedByDescriptor, Sub(c, ValueFromDatabase) CType(c, Contact).m_ProblemStateLastUpdatedBy = ValueFromDatabase)
        loadBuilder.AddColumn(Of TEntity, System.Nullable(Of Date))(ProblemStateLastUpdatedOnDescriptor, Sub(c, ValueFromDatabase) CType(c, Contact).m_ProblemStateLastUpdatedOn = ValueFromDatabase)
        ' ReferralSource goes through its setter, so the domain check there also applies to
        ' loaded rows. The stored code number indexes the domain: 0 gives
        ' NoReferralSourceCode.
        loadBuilder.AddColumn(Of TEntity, Integer)(ReferralSourceDescriptor, Sub(c, ValueFromDatabase) c.ReferralSource = Contact.Options().ReferralSourceDomain(ValueFromDatabase))
        loadBuilder.AddColumn(Of TEntity, System.Nullable(Of Guid))(SalespersonDescriptor, Sub(c, ValueFromDatabase) CType(c, Contact).m_SalespersonID = ValueFromDatabase)
        ' String columns go through the public setters, so stored values are trimmed and
        ' validated again on load. A value stored with surrounding spaces comes back trimmed.
        loadBuilder.AddColumn(Of TEntity, String)(WorkDirectDescriptor, Sub(c, ValueFromDatabase) CType(c, Contact).WorkDirect = ValueFromDatabase)
        loadBuilder.AddColumn(Of TEntity, String)(WorkEmailDescriptor, Sub(c, ValueFromDatabase) CType(c, Contact).WorkEmail = ValueFromDatabase)
        loadBuilder.AddColumn(Of TEntity, String)(WorkFaxDescriptor, Sub(c, ValueFromDatabase) CType(c, Contact).WorkFax = ValueFromDatabase)
        loadBuilder.AddColumn(Of TEntity, String)(WorkMobileDescriptor, Sub(c, ValueFromDatabase) CType(c, Contact).WorkMobile = ValueFromDatabase)
        loadBuilder.AddColumn(Of TEntity, String)(WorkPhoneDescriptor, Sub(c, ValueFromDatabase) CType(c, Contact).WorkPhone = ValueFromDatabase)
        loadBuilder.AddColumn(Of TEntity, PrimaryCommunicationMethodEnum)(WorkPrimaryCommunicationMethodDescriptor, Sub(c, ValueFromDatabase) CType(c, Contact).WorkPrimaryCommunicationMethod = ValueFromDatabase)
        loadBuilder.AddColumn(Of TEntity, System.Nullable(Of Guid))(WorkAddressDescriptor, Sub(c, valueFromDatabase) CType(c, Contact).m_WorkAddressID = valueFromDatabase)
        loadBuilder.AddColumn(Of TEntity, String)(WorkUrlDescriptor, Sub(c, valueFromDatabase) CType(c, Contact).WorkUrl = valueFromDatabase)
        ' The workflow name column is bound through
        ' LastStatusChangedStatusWorkflowNameDescriptor. m_CachedLastStatusChangedWorkflowName
        ' and the LastStatusChangedWorkflowName property are its in-memory side.
        loadBuilder.AddColumn(Of TEntity, String)(LastStatusChangedStatusWorkflowNameDescriptor, Sub(c, valueFromDatabase) CType(c, Contact).m_CachedLastStatusChangedWorkflowName = valueFromDatabase)
        loadBuilder.AddColumn(Of TEntity, String)(LastStatusChangedWorkflowChangedByDescriptor, Sub(c, valueFromDatabase) CType(c, Contact).m_CachedLastStatusChangedWorkflowChangedBy = valueFromDatabase)
        loadBuilder.AddUtcDateColumn(Of TEntity)(LastStatusChangedWorkflowChangedOnDescriptor, Sub(c, valueFromDatabase) CType(c, Contact).m_CachedLastStatusChangedWorkflowChangedOn = valueFromDatabase)
        loadBuilder.AddColumn(Of TEntity, System.Nullable(Of Guid))(LastStatusChangedWorkflowWorkflowStatusDescriptor, Sub(c, valueFromDatabase) CType(c, Contact).m_CachedLastStatusChangedWorkflowWorkflowStatusID = valueFromDatabase)
        Return loadBuilder.GetSelf
    End Function

    Protected Shared Function GetLoadBuilder3G(Of TEntity As Contact)(ByVal sqlConn As SqlClient.SqlConnection, Optional ByVal sqlTrans As SqlClient.SqlTransaction = Nothing) As FenvoRix.Foundation.SqlLoadBuilderWithContext(Of TEntity)
        ' Mirrors GetLoadBuilder for SqlLoadBuilderWithContext, with the type arguments
        ' written in the other order.
        Dim loadBuilder = OnSiteBusinessEntityBaseWithSavePattern.GetLoadBuilder3G(Of TEntity)()


        'Get the columns from this class.
        loadBuilder.AddColumn(Of String, TEntity)(CommentDescriptor, Sub(c, ValueFromDatabase) c.Comment = ValueFromDatabase)
        loadBuilder.AddColumn(Of System.Nullable(Of Guid), TEntity)(PostalAddressDescriptor, Sub(c, valueFromDatabase) CType(c, Contact).m_PostalAddressID = valueFromDatabase)
        loadBuilder.AddColumn(Of Integer, TEntity)(ProblemStateDescriptor,
                                                  Sub(c, ValueFromDatabase) CType(c, Contact).m_ProblemState = CType(c, Contact).GetProblemStateDomain(sqlConn, sqlTrans)(ValueFromDatabase))
        loadBuilder.AddColumn(Of String, TEntity)(ProblemStateLastUpdatedByDescriptor, Sub(c, ValueFromDatabase) CType(c, Contact).m_ProblemStateLastUpdatedBy = ValueFromDatabase)
        loadBuilder.AddColumn(Of System.Nullable(Of Date), TEntity)(ProblemStateLastUpdatedOnDescriptor, Sub(c, ValueFromDatabase) CType(c, Contact).m_ProblemStateLastUpdatedOn = ValueFromDatabase)
        loadBuilder.AddColumn(Of Integer, TEntity)(ReferralSourceDescriptor, Sub(c, ValueFromDatabase) c.ReferralSource = Contact.Options().ReferralSourceDomain(ValueFromDatabase))
        loadBuilder.AddColumn(Of System.Nullable(Of Guid), TEntity)(SalespersonDescriptor, Sub(c, ValueFromDatabase) CType(c, Contact).m_SalespersonID = ValueFromDatabase)
        loadBuilder.AddColumn(Of String, TEntity)(WorkDirectDescriptor, Sub(c, ValueFromDatabase) CType(c, Contact).WorkDirect = ValueFromDatabase)
        loadBuilder.AddColumn(Of String, TEntity)(WorkEmailDescriptor, Sub(c, ValueFromDatabase) CType(c, Contact).WorkEmail = ValueFromDatabase)
        loadBuilder.AddColumn(Of String, TEntity)(WorkFaxDescriptor, Sub(c, ValueFromDatabase) CType(c, Contact).WorkFax = ValueFromDatabase)
        loadBuilder.AddColumn(Of String, TEntity)(WorkMobileDescriptor, Sub(c, ValueFromDatabase) CType(c, Contact).WorkMobile = ValueFromDatabase)
        loadBuilder.AddColumn(Of String, TEntity)(WorkPhoneDescriptor, Sub(c, ValueFromDatabase) CType(c, Contact).WorkPhone = ValueFromDatabase)
        loadBuilder.AddColumn(Of PrimaryCommunicationMethodEnum, TEntity)(WorkPrimaryCommunicationMethodDescriptor, Sub(c, ValueFromDatabase) CType(c, Contact).WorkPrimaryCommunicationMethod = ValueFromDatabase)
        loadBuilder.AddColumn(Of System.Nullable(Of Guid), TEntity)(WorkAddressDescriptor, Sub(c, valueFromDatabase) CType(c, Contact).m_WorkAddressID = valueFromDatabase)
        loadBuilder.AddColumn(Of String, TEntity)(WorkUrlDescriptor, Sub(c, valueFromDatabase) CType(c, Contact).WorkUrl = valueFromDatabase)
        loadBuilder.AddColumn(Of String, TEntity)(LastStatusChangedStatusWorkflowNameDescriptor, Sub(c, valueFromDatabase) CType(c, Contact).m_CachedLastStatusChangedWorkflowName = valueFromDatabase)
        loadBuilder.AddColumn(Of String, TEntity)(LastStatusChangedWorkflowChangedByDescriptor, Sub(c, valueFromDatabase) CType(c, Contact).m_CachedLastStatusChangedWorkflowChangedBy = valueFromDatabase)
        loadBuilder.AddUtcDateColumn(LastStatusChangedWorkflowChangedOnDescriptor, Sub(c As TEntity, valueFromDatabase As System.Nullable(Of DateTime)) CType(c, Contact).m_CachedLastStatusChangedWorkflowChangedOn = valueFromDatabase)
        loadBuilder.AddColumn(Of System.Nullable(Of Guid), TEntity)(LastStatusChangedWorkflowWorkflowStatusDescriptor, Sub(c, valueFromDatabase) CType(c, Contact).m_CachedLastStatusChangedWorkflowWorkflowStatusID = valueFromDatabase)
        Return loadBuilder.GetSelf
    End Function

    ''' <summary>
    ''' Gets the sql builder used to save this contact.
    ''' </summary>
    ''' <returns>SqlBuilder that will save this contact.</returns>
    ''' <remarks></remarks>
    Protected Overrides Function GetSaveBuilder() As SqlBuilder
        Dim SqlBuilder = MyBase.GetSaveBuilder
        ' The Function() forms defer the read until the builder evaluates the column, so the
        ' key is taken from the address as it stands at that time. The plain value forms below
        ' capture their value when GetSaveBuilder runs.
        SqlBuilder.AddColumn(PostalAddressDescriptor, Function() PostalAddress.PrimaryKey)
        SqlBuilder.AddColumn(WorkAddressDescriptor, Function() WorkAddress.PrimaryKey)
        SqlBuilder.AddColumn(CommentDescriptor, Comment)
        ' In VB, If(test, Nothing, guidValue) yields Guid.Empty rather than a null when the
        ' other branch is a plain Guid. SaveGuidEmptyAsNull turns that into a database NULL
        ' for a contact with no salesperson. Reading Salesperson here also resolves any
        ' pending m_SalespersonID.
        SqlBuilder.AddColumn(SalespersonDescriptor, If(Salesperson Is Nothing, Nothing, Salesperson.PersonID)).SaveGuidEmptyAsNull = True
        SqlBuilder.AddColumn(Of Integer)(ProblemStateDescriptor, Function() ProblemState.CodeNumber)
        ' The domain number is stored next to the code number because subclasses choose the
        ' ProblemState domain through GetProblemStateDomain. The code number alone does not
        ' say which domain it came from.
        SqlBuilder.AddColumn(Of Integer)(ProblemStateDomainNumberDescriptor, Function() ProblemStateDomainNumber)
        SqlBuilder.AddColumn(ProblemStateLastUpdatedByDescriptor, ProblemStateLastUpdatedBy)
        SqlBuilder.AddColumn(ProblemStateLastUpdatedOnDescriptor, ProblemStateLastUpdatedOn)
        SqlBuilder.AddColumn(Of Integer)(ReferralSourceDescriptor, Function() ReferralSource.CodeNumber)
        SqlBuilder.AddColumn(WorkDirectDescriptor, WorkDirect)
        SqlBuilder.AddColumn(WorkEmailDescriptor, WorkEmail)
        SqlBuilder.AddColumn(WorkFaxDescriptor, WorkFax)
        SqlBuilder.AddColumn(WorkMobileDescriptor, WorkMobile)
        SqlBuilder.AddColumn(WorkPhoneDescriptor, WorkPhone)
        SqlBuilder.AddColumn(WorkPrimaryCommunicationMethodDescriptor, WorkPrimaryCommunicationMethod)
        SqlBuilder.AddColumn(WorkUrlDescriptor, WorkUrl)
        SqlBuilder.AddColumn(LastStatusChangedStatusWorkflowNameDescriptor, LastStatusChangedWorkflowName)
        SqlBuilder.AddColumn(LastStatusChangedWorkflowChangedByDescriptor, LastStatusChangedWorkflowChangedBy)
        SqlBuilder.AddColumn(LastStatusChangedWorkflowWorkflowStatusDescriptor, If(LastStatusChangedWorkflowWorkflowStatus Is Nothing, Nothing, LastStatusChangedWorkflowWorkflowStatus.PrimaryKey)).SaveGuidEmptyAsNull = True
        ' This is taken from the cached field, not from LastStatusChangedWorkflowChangedOn. It
        ' therefore reflects the loaded workflows only after SaveAntecedences has refreshed
        ' the cache. The name and changed-by columns above read the live properties instead.
        SqlBuilder.AddUtcDateColumn(LastStatusChangedWorkflowChangedOnDescriptor, m_CachedLastStatusChangedWorkflowChangedOn)
        'Handle the event when we save a unsaved record. In this scenario, we want to log the event for offline synchronisation.
        If PersistenceState = IPersistenceState.PersistenceStateEnum.Unsaved And Me.IsClassEditableOffline Then
            ' The insert of a new contact is logged for offline sync only for classes editable
            ' offline. It runs as a pre-save step of the same save.
            SqlBuilder.AddPreSaveFunction(Function(sqlConn As SqlClient.SqlConnection, sqlTrans As SqlClient.SqlTransaction) OfflineSyncLog.Insert(Me, OfflineSyncLog.ActionEnum.Insert, sqlConn, sqlTrans))
        End If
        Return SqlBuilder.GetSelf
    End Function

#Region "Late Loadables"

    'Some address data needs to be late loaded from the database.  Once it is initialised, however, the work is delegated to the class that contains it.
    ''' <summary>
    ''' Used to ensure the data required by the addresses has been late loaded. Once it is initialised, however, the work is delegated to the class that contains it.
    ''' </summary>
    ''' <param name="sqlConn"></param>
    ''' <param name="sqlTrans"></param>
    ''' <remarks></remarks>
    Public Sub EnsureWorkAddressIsLateLoaded(Optional ByVal sqlConn As SqlClient.SqlConnection = Nothing, Optional ByVal sqlTrans As SqlClient.SqlTransaction = Nothing)
        ' GetNewWorkAddress is passed as the factory, so overriding it changes the Address
        ' created for this contact.
        EnsureAddressIsLateLoaded(Me, m_WorkAddress, m_WorkAddressID, AddressOf GetNewWorkAddress, WorkAddressDescriptor, sqlConn, sqlTrans)
    End Sub

    Public Sub EnsurePostalAddressIsLateLoaded(Optional ByVal sqlConn As SqlClient.SqlConnection = Nothing, Optional ByVal sqlTrans As SqlClient.SqlTransaction = Nothing)
        EnsureAddressIsLateLoaded(Me, m_PostalAddress, m_PostalAddressID, AddressOf GetNewPostalAddress, PostalAddressDescriptor, sqlConn, sqlTrans)
    End Sub
    ''' <summary>
    ''' Ensures that the contact’s many-to-many contact categories are populated after construction. 
    ''' Puts the standard Contact Categories structure in memory regardless of which entity type it is for
    ''' </summary>
    ''' <param name="sqlConn">SqlConnection to use.</param>
    ''' <param name="sqlTrans">Transaction.</param>
    ''' <remarks></remarks>
    Public Overridable Sub EnsureContactCategoriesAreLateLoaded(Optional ByVal sqlConn As SqlClient.SqlConnection = Nothing, Optional ByVal sqlTrans As SqlClient.SqlTransaction = Nothing)
        ' Every subclass that exposes categories must override this. ContactCategories,
        ' ContactCategoriesCommaDelimited and the category permission check all go through it.
        Throw New System.NotImplementedException($"Contact Categories are not correctly implemented for class {Me.GetType.Name}")
    End Sub

    Public Sub EnsureCustomControlValuesAreLateLoaded(Optional ByVal sqlConn As SqlClient.SqlConnection = Nothing, Optional ByVal sqlTrans As SqlClient.SqlTransaction = Nothing)
        LateLoadHelper.EnsureCollectionIsLateLoaded(Of CustomControlValue, CustomControlValueCollection)(Me,
            Function(conn, trans, token) CustomControlValue.Load(Me, conn, trans),
            m_CustomControlValues, CustomControlValuesDescriptor, Connectivity.GetConnection, sqlConn, sqlTrans)
    End Sub

    Protected Function LoadContactCategoryReferences(ByVal identifingColumnNameDescriptor As BusinessEntityPropertyDescriptor, ByVal categoryTableName As String, ByVal sqlConn As SqlClient.SqlConnection,
                                                  ByVal sqlTrans As SqlClient.SqlTransaction) As System.Collections.Generic.IEnumerable(Of ContactCategory)
        Dim OutputCategories = New List(Of ContactCategory)
        Dim categorySqlBuilder = New NewOnSiteSqlLoadBuilder(Of ContactCategory)

        ' Categories are looked up in a dictionary of all categories, so each link row maps to
        ' a shared ContactCategory instance rather than a new one. ToDictionary throws if two
        ' categories share a key. A link row whose category is not in the dictionary gets
        ' Nothing from the constructor function.
        Dim dictContactCategories = ContactCategory.Load(sqlConn, sqlTrans).ToDictionary(Function(cc) cc.PrimaryKey)

        categorySqlBuilder.SqlTable = categoryTableName
        categorySqlBuilder.SetBusinessEntityConstructorFunction(ContactCategory.ContactCategoryIDDescriptor,
                        Function(valueFromDatabase As Guid)
                            Dim cc As ContactCategory = Nothing
                            If dictContactCategories.TryGetValue(valueFromDatabase, cc) Then
                                OutputCategories.Add(cc)
                            End If
                            Return cc
                        End Function)
        ' Restricts the link rows to this contact's PrimaryKey.
        categorySqlBuilder.WhereBuilder.Where(identifingColumnNameDescriptor, Op.Equals, PrimaryKey)
        Return categorySqlBuilder.Load(sqlConn, sqlTrans)
    End Function

    Public Shared Sub BulkLoadContactCategoryReferences(categories As IEnumerable(Of ContactCategory), contactsToInitialise As IEnumerable(Of Contact))

        Dim sqlStringBuilder As New System.Text.StringBuilder(64)
        ' Reads every link row of both tables with no filter, keyed by contact ID. Union also
        ' removes duplicate pairs. Client and person IDs share one dictionary, which relies on
        ' their keys not colliding.
        sqlStringBuilder.AppendLine("Select ccc.ClientID, ccc.ContactCategoryID")
        sqlStringBuilder.AppendLine("From ClientContactCategory ccc")
        sqlStringBuilder.AppendLine("Union")
        sqlStringBuilder.AppendLine("Select pcc.PersonID, pcc.ContactCategoryID")
        sqlStringBuilder.AppendLine("From PersonContactCategory pcc")

        Dim dictContactCategories = categories.ToDictionary(Function(x) x.PrimaryKey)

        Dim dict = New Dictionary(Of Guid, List(Of ContactCategory))
        ' Uses its own connection with no transaction, so it does not take part in any
        ' caller's transaction.
        Using conn = Connectivity.GetSqlConnection
            conn.Open()
            Using sqlcmd = New SqlClient.SqlCommand
                sqlcmd.CommandText = sqlStringBuilder.ToString
                sqlcmd.Connection = conn
                Using sqlreader = sqlcmd.ExecuteReader
                    If sqlreader.HasRows Then
                        While sqlreader.Read
                            Dim contactId = sqlreader.GetGuid(0)
                            ' The indexer throws KeyNotFoundException if a link row names a
                            ' category missing from categories. The caller must therefore pass
                            ' every category any link refers to.
                            Dim cc As ContactCategory = dictContactCategories(sqlreader.GetGuid(1))
                            dict.GetOrAdd(contactId, Function(x) New List(Of ContactCategory)).Add(cc)
                        End While
                    End If
                End Using
            End Using
        End Using
        For Each contactToInitialise In contactsToInitialise
            Dim y As List(Of ContactCategory) = Nothing
            ' Contacts with no link rows are passed Nothing. InitialiseContactCategories does
            ' nothing for a contact whose categories are already set, so this never replaces
            ' them.
            dict.TryGetValue(contactToInitialise.PrimaryKey, y)
            contactToInitialise.InitialiseContactCategories(y)
        Next
    End Sub

    ''' <summary>
    ''' Ensures that the lazy-loaded messages are initialised after construction. This initialisation should be performed 
    ''' right before any message data is required.
    ''' </summary>
    ''' <param name="sqlConn">SqlConnection to use.</param>
    ''' <param name="sqlTrans">Transaction.</param>
    ''' <remarks></remarks>
    Public Overridable Function EnsureMessagesAreLateLoaded(Optional ByVal sqlConn As SqlClient.SqlConnection = Nothing, Optional ByVal sqlTrans As SqlClient.SqlTransaction = Nothing) As Boolean
        Return LateLoadHelper.EnsureCollectionIsLateLoaded(Of Message, MessageCollection(Of Message))(Me,
            Function(conn, trans, token) Message.Load(Me, conn, trans),
            m_Messages, MessagesDescriptor, Connectivity.GetConnection, sqlConn, sqlTrans)
    End Function

    ''' <summary>
    ''' 'Ensures that the lazy-loaded workflow status information are initialised after construction. This initialisation should be performed 
    ''' right before any workflow status data is required.
    ''' </summary>
    ''' <param name="sqlConn">SqlConnection to use.</param>
    ''' <param name="sqlTrans">Transaction.</param>
    ''' <remarks></remarks>
    Public Function EnsureWorkflowsAreLateLoaded(Optional ByVal sqlConn As SqlClient.SqlConnection = Nothing, Optional ByVal sqlTrans As SqlClient.SqlTransaction = Nothing, Optional ByVal loadActivities As Boolean = True) As Boolean
        If LateLoadHelper.EnsureCollectionIsLateLoaded(Of ContactWorkflow, ContactWorkflowCollection)(Me,
            Function(conn, trans, token) GetLateLoadedWorkflows(loadActivities, conn, trans),
            m_Workflows, WorkflowsDescriptor, Connectivity.GetConnection, sqlConn, sqlTrans) Then
            ' The handler is attached only when this call did the loading, so each collection
            ' gets it once.
            AddHandler m_Workflows.ListChanged, AddressOf m_Workflows_ListChangedHandler
            Return True
        End If
        Return False
    End Function
#End Region
#End Region

#Region "overridable functions"
    ''' <summary>
    ''' Method to get the options is in self_Savable.vb
    ''' </summary>
    ''' <param name="sqlConn"></param>
    ''' <param name="sqlTrans"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Protected Overridable Function GetProblemStateDomain(Optional ByVal sqlConn As SqlClient.SqlConnection = Nothing, Optional ByVal sqlTrans As SqlClient.SqlTransaction = Nothing) As Domain
        Return Nothing
    End Function

    Protected Overridable Function GetLateLoadedWorkflows(ByVal loadActivities As Boolean, ByVal sqlConn As SqlClient.SqlConnection, Optional ByVal sqlTrans As SqlClient.SqlTransaction = Nothing) As IEnumerable(Of ContactWorkflow)
        Return Enumerable.Empty(Of ContactWorkflow)()
    End Function
#End Region

#Region "Functions"
    ''' <summary>
    ''' Return an integer.  
    ''' </summary>
    ''' <param name="contactCategoryToRemove">contactCategoryToRemove as ContactCategory</param>
    ''' <param name="categoryTableName">categoryTableName as String</param>
    ''' <param name="identifyingColumnNameDescriptor">identifyingColumnNameDescriptor as String</param>
    ''' <param name="sqlConn">sqlConn as SqlClient.SqlConnection</param>
    ''' <param name="sqlTrans">sqlTrans as SqlClient.SqlTransaction</param>
    ''' <returns>saveCount as integer</returns>
    ''' <remarks></remarks>
    Protected Function SaveDeletedContactContactCategoryReference(ByVal contactCategoryToRemove As ContactCategory, ByVal categoryTableName As String, ByVal identifyingColumnNameDescriptor As BusinessEntityPropertyDescriptor,
                                                                  ByVal sqlConn As SqlClient.SqlConnection, ByVal sqlTrans As SqlClient.SqlTransaction) As Integer
        Dim SaveCount = 0
        ' The sync-log entry is written first, on the same connection and transaction, so it
        ' commits or rolls back together with the delete. The result is the log count plus the
        ' number of rows deleted.
        SaveCount += OfflineSyncLog.InsertContactCategoryReference(categoryTableName, contactCategoryToRemove, Me, OfflineSyncLog.ActionEnum.Delete, sqlConn, sqlTrans)
        Dim strSql As New System.Text.StringBuilder(128)
        ' Table and column names are formatted into the SQL text. Only the two keys are
        ' parameters, each named "@" plus its column name, so both names must come from code.
        strSql.AppendFormat("DELETE FROM {0}", categoryTableName).AppendLine()
        strSql.AppendFormat("WHERE {0} = @{0} AND {1} = @{1}", identifyingColumnNameDescriptor.DatabaseColumnName,
                            ContactCategory.ContactCategoryIDDescriptor.DatabaseColumnName)
        Using cmdDeleteRole As New SqlClient.SqlCommand(strSql.ToString, sqlConn, sqlTrans)
            cmdDeleteRole.Parameters.Add("@" & identifyingColumnNameDescriptor.DatabaseColumnName, SqlDbType.UniqueIdentifier).Value = Me.PrimaryKey
            cmdDeleteRole.Parameters.Add("@" & ContactCategory.ContactCategoryIDDescriptor.DatabaseColumnName, SqlDbType.UniqueIdentifier).Value = contactCategoryToRemove.PrimaryKey
            SaveCount += cmdDeleteRole.ExecuteNonQuery()
        End Using
        Return SaveCount
    End Function
    Protected Function SaveCreatedContactContactCategoryReference(ByVal contactCategoryToSave As ContactCategory, ByVal categoryTableName As String, ByVal identifyingColumnNameDescriptor As BusinessEntityPropertyDescriptor,
                                                                  ByVal sqlCon As SqlClient.SqlConnection, Optional ByVal sqlTrans As SqlClient.SqlTransaction = Nothing) As Integer
        Dim SaveCount = 0
        ' As for deletion, the sync-log insert shares the caller's connection and transaction
        ' and is counted in the result.
        SaveCount += OfflineSyncLog.InsertContactCategoryReference(categoryTableName, contactCategoryToSave, Me, OfflineSyncLog.ActionEnum.Insert, sqlCon, sqlTrans)
        With New OnSiteSaveCreatedReferenceSqlBuilder
            'Join the contact and the Contact Category.
            .AddColumn(ContactCategory.ContactCategoryIDDescriptor, contactCategoryToSave.PrimaryKey)
            .AddColumn(identifyingColumnNameDescriptor, PrimaryKey)
            SaveCount += .UpdateDatabase(categoryTableName, sqlCon, sqlTrans)
        End With
        Return SaveCount
    End Function

    ''' <summary>
    ''' 'Ensures that the lazy-loaded workflow status information are initialised after construction. This initialisation should be performed 
    ''' right before any workflow status data is required.
    ''' </summary>
    ''' <param name="contactsToLoad">a collection of contacts to add workflows to.</param>
    ''' <param name="loadFunction">a function that points to a contact workflow load function.</param>
    ''' <param name="sqlConn">SqlConnection to use.</param>
    ''' <param name="sqlTrans">Transaction.</param>
    ''' <remarks></remarks>
    Protected Shared Function BulkEnsureWorkflowsAreLateLoaded(Of TContact As Contact, TContactLoadOptions As {New, ContactLoadOptions.ContactWorkflowLoadOptions})(contactsToLoad As IEnumerable(Of TContact),
                                                                                                                                                                 loadFunction As Func(Of TContactLoadOptions, SqlClient.SqlConnection, SqlClient.SqlTransaction, IEnumerable(Of ContactWorkflow)), loadActivities As Boolean, Optional ByVal sqlConn As SqlClient.SqlConnection = Nothing, Optional ByVal sqlTrans As SqlClient.SqlTransaction = Nothing) As Boolean


        ' Contacts that already have workflows are skipped. The function returns False when
        ' none needed loading.
        Dim contacts = contactsToLoad.Where(Function(c) Not c.AreWorkflowsInitialized).ToList
        If contacts.Any Then
            Dim loadedWorkflows As IEnumerable(Of ContactWorkflow)
            Dim loadOptions = New TContactLoadOptions
            loadOptions.Contacts.AddRange(contacts)
            loadOptions.LoadActivities = loadActivities
            ' When no connection is supplied, a new one is opened here and disposed once
            ' loadFunction returns.
            If sqlConn Is Nothing Then
                Using sqlconnection = Connectivity.GetSqlConnection()
                    sqlconnection.Open()
                    loadedWorkflows = loadFunction.Invoke(loadOptions, sqlconnection, Nothing)
                End Using
            Else
                loadedWorkflows = loadFunction(loadOptions, sqlConn, sqlTrans)
            End If

            ' Workflows are matched to contacts through OwningContact. loadFunction must
            ' therefore set OwningContact to the same instances passed in
            ' loadOptions.Contacts. A workflow pointing at another instance fills that
            ' instance instead, and the contact here ends up empty. When no connection was
            ' supplied, the connection has already been disposed by this point, so
            ' loadFunction must return a materialised sequence rather than one that queries
            ' when enumerated.
            Dim workflowContacts = loadedWorkflows.GroupBy(Function(w) w.OwningContact).Select(Function(wc) Tuple.Create(wc.Key, wc)).ToList
            ' Collections created through this path get no ListChanged handler. Only
            ' EnsureWorkflowsAreLateLoaded attaches m_Workflows_ListChangedHandler, so changes
            ' to workflows on bulk-loaded contacts raise no last-status notifications.
            workflowContacts.ForEach(Sub(wc) wc.Item1.InstantiateWorkflowCollection(wc.Item2))
            ' This must stay after the grouped call above. InstantiateWorkflowCollection
            ' ignores a contact whose collection already exists, so this line only gives empty
            ' collections to contacts that received no workflows. If the two lines were
            ' swapped, every contact would get an empty collection first and its loaded
            ' workflows would be dropped.
            contacts.ForEach(Sub(uc) uc.InstantiateWorkflowCollection(Enumerable.Empty(Of ContactWorkflow)()))
            Return True
        End If
        Return False
    End Function

    ''' <summary>
    ''' Saves the antecedent items of the contact.  In this case, the postal and work addresses are saved.
    ''' </summary>
    ''' <param name="sqlConn">The SQL connection used for saving.</param>
    ''' <returns>Number of rows amended or NO-OP.</returns>
    ''' <remarks></remarks>
    Protected Overrides Function SaveAntecedences(ByVal sqlConn As System.Data.SqlClient.SqlConnection, Optional ByVal sqlTrans As SqlClient.SqlTransaction = Nothing) As Integer
        Dim SaveCount = MyBase.SaveAntecedences(sqlConn, sqlTrans)
        ' Addresses are saved before the contact row, which holds WorkAddressID and
        ' PostalAddressID as foreign keys. For a new contact the condition holds even if
        ' neither address was read. Reading PostalAddress or WorkAddress here runs the late
        ' loader, so both addresses are saved for every new contact.
        If m_PostalAddress IsNot Nothing Or PersistenceState = IPersistenceState.PersistenceStateEnum.Unsaved Then SaveCount += Me.PostalAddress.SaveEntity(sqlConn, sqlTrans)
        If m_WorkAddress IsNot Nothing Or PersistenceState = IPersistenceState.PersistenceStateEnum.Unsaved Then SaveCount += Me.WorkAddress.SaveEntity(sqlConn, sqlTrans)

        ' This refreshes the cached last-status values from the live workflows before the row
        ' is written, so a later load that skips workflows still reports them. It runs only
        ' when m_Workflows holds workflows. Otherwise the cached values read from the database
        ' are written back unchanged.
        If Not m_Workflows.IsNullOrEmpty Then
            Dim latestWorkflow As ContactWorkflow = LastStatusChangedWorkflow
            ' LastStatusChangedWorkflow is Nothing when no workflow has
            ' WorkflowStatusLastUpdatedOn set. The cache then keeps its previous values rather
            ' than being cleared.
            If latestWorkflow IsNot Nothing Then
                m_CachedLastStatusChangedWorkflowChangedBy = latestWorkflow.WorkflowStatusLastUpdatedBy
                m_CachedLastStatusChangedWorkflowChangedOn = latestWorkflow.WorkflowStatusLastUpdatedOn
                m_CachedLastStatusChangedWorkflowName = latestWorkflow.Name
            End If
        End If
        Return SaveCount
    End Function

    ''' <summary>
    ''' Deals with the deleted dependencies contained in this contact.
    ''' </summary>
    ''' <param name="sqlConn">Sql connection to use for the save.</param>
    ''' <returns>Number of the change records saved.</returns>
    ''' <remarks></remarks>
    Protected Overrides Function SaveDeleted(ByVal sqlConn As System.Data.SqlClient.SqlConnection, Optional ByVal sqlTrans As SqlClient.SqlTransaction = Nothing) As Integer
        ' Each owned collection is forced to load with the caller's connection and transaction
        ' before RemoveAll. This way rows that were never read into memory are deleted too.
        Dim SaveCount = 0
        If m_CustomControlValues Is Nothing Then EnsureCustomControlValuesAreLateLoaded(sqlConn, sqlTrans)
        CustomControlValues.RemoveAll()
        SaveCount += OnSiteBusinessEntityBaseWithSavePattern.Save(Of CustomControlValue)(CustomControlValues, sqlConn, sqlTrans)

        If m_Messages Is Nothing Then EnsureMessagesAreLateLoaded(sqlConn, sqlTrans)
        Messages.RemoveAll()
        SaveCount += OnSiteBusinessEntityBaseWithSavePattern.Save(Of Message)(Messages, sqlConn, sqlTrans)

        ' loadActivities defaults to True here, so deleting a contact also loads the
        ' activities of its workflows.
        If m_Workflows Is Nothing Then EnsureWorkflowsAreLateLoaded(sqlConn, sqlTrans)
        Workflows.RemoveAll()
        SaveCount += OnSiteBusinessEntityBaseWithSavePattern.SaveDeleted(Of ContactWorkflow)(Workflows, sqlConn, sqlTrans)

        ' Documents.RemoveAll marks every document. In the sum below, operands are evaluated
        ' left to right, so Document.Save runs before MyBase.SaveDeleted.
        If Not IsDocumentsInstantiated() Then EnsureDocumentsAreLateLoaded(sqlConn, sqlTrans)
        Documents.RemoveAll()
        'we need to save all documents that check out here in case a person is added to a contact,
        'again, this occurs when using the modal window
        SaveCount += Document.Save(Me, sqlConn, sqlTrans) +
                   MyBase.SaveDeleted(sqlConn, sqlTrans) 'MyBase.SaveDeleted will delete all deleted Documents that have not been checked out

        ' Addresses are deleted last, after the base call, because the contact row points at
        ' them through WorkAddressID and PostalAddressID.
        EnsurePostalAddressIsLateLoaded(sqlConn, sqlTrans)
        SaveCount += OnSiteBusinessEntityBaseWithSavePattern.SaveDeleted(Me.PostalAddress, sqlConn, sqlTrans)

        EnsureWorkAddressIsLateLoaded(sqlConn, sqlTrans)
        SaveCount += OnSiteBusinessEntityBaseWithSavePattern.SaveDeleted(Me.WorkAddress, sqlConn, sqlTrans)

        Return SaveCount
    End Function

    ''' <summary>
    ''' Saves the created or modified dependencies contained in this object.
    ''' </summary>
    ''' <param name="sqlConn">Sql connection to use for the save.</param>
    ''' <returns>Number of the change records saved.</returns>
    ''' <remarks></remarks>
    Protected Overrides Function SaveDependencies(ByVal sqlConn As System.Data.SqlClient.SqlConnection, Optional ByVal sqlTrans As SqlClient.SqlTransaction = Nothing) As Integer
        Dim SaveCount = MyBase.SaveDependencies(sqlConn, sqlTrans)
        ' Only children already in memory are saved. A collection that was never loaded holds
        ' no changes, and testing the m_ fields avoids triggering a late load from the
        ' database.
        If m_CustomControlValues IsNot Nothing Then SaveCount += OnSiteBusinessEntityBaseWithSavePattern.Save(Of CustomControlValue)(m_CustomControlValues, sqlConn, sqlTrans)
        If m_Documents IsNot Nothing Then SaveCount += Document.Save(Me, sqlConn, sqlTrans)
        If m_Messages IsNot Nothing Then SaveCount += OnSiteBusinessEntityBaseWithSavePattern.Save(Of Message)(m_Messages, sqlConn, sqlTrans)
        If m_Workflows IsNot Nothing Then SaveCount += OnSiteBusinessEntityBaseWithSavePattern.Save(Of ContactWorkflow)(Workflows, sqlConn, sqlTrans)
        Return SaveCount
    End Function
#End Region

#Region "Implements Interface IValidatableEx"
    Protected Overrides Function GetDataValidationSubCollections() As IEnumerable(Of Tuple(Of BusinessEntityPropertyDescriptor, IEnumerable(Of BusinessEntityBase)))
        Dim subCollections = MyBase.GetDataValidationSubCollections().ToList
        If m_Messages IsNot Nothing Then subCollections.Add(New Tuple(Of BusinessEntityPropertyDescriptor, IEnumerable(Of BusinessEntityBase))(MessagesDescriptor, m_Messages))
        Return subCollections
    End Function

    Public Overrides ReadOnly Property HasErrors As Boolean
        Get
            ' Each child is checked only if its backing field is set, so HasErrors never
            ' triggers a late load. Errors in children that were never loaded are not
            ' reported.
            If m_CustomControlValues IsNot Nothing AndAlso CustomControlValues.HasErrors Then Return True
            If m_PostalAddress IsNot Nothing AndAlso PostalAddress.HasErrors Then Return True
            If m_WorkAddress IsNot Nothing AndAlso WorkAddress.HasErrors Then Return True
            If m_Workflows IsNot Nothing AndAlso Workflows.HasErrors Then Return True
            Return MyBase.HasErrors
        End Get
    End Property

    Public Overrides Sub Validate()
        MyBase.Validate()
        ValidateEmailProperty(WorkEmailDescriptor, m_WorkEmail)
        ValidateStringProperty(CommentDescriptor, m_Comment)
        ValidateStringProperty(WorkDirectDescriptor, m_WorkDirect)
        ValidateStringProperty(WorkFaxDescriptor, m_WorkFax)
        ValidateStringProperty(WorkMobileDescriptor, m_WorkMobile)
        ValidateStringProperty(WorkPhoneDescriptor, m_WorkPhone)
        ValidateStringProperty(WorkUrlDescriptor, m_WorkUrl)
        ValidateSalespersonProperty()
        ValidateRefererralSourceProperty()

        ' The same guard is used here: only loaded children are validated, so Validate never
        ' reads from the database.
        If m_Workflows IsNot Nothing Then Me.Workflows.Validate()
        If m_CustomControlValues IsNot Nothing Then CustomControlValues.Validate()
        If m_Messages IsNot Nothing Then Me.Messages.Validate()

        If m_PostalAddress IsNot Nothing Then
            Me.PostalAddress.Validate()
            ValidateAddressProperty(PostalAddressDescriptor, PostalAddress)
        End If
        If m_WorkAddress IsNot Nothing Then
            Me.WorkAddress.Validate()
            ValidateAddressProperty(WorkAddressDescriptor, WorkAddress)
        End If
        If m_Workflows IsNot Nothing Then Me.Workflows.Validate()

    End Sub

    ''' <summary>
    ''' Both the setters and Validate go through this overload, so the gateway exemption applies
    ''' to both. Outside it, the field may hold several addresses separated by semicolons.
    ''' </summary>
    Protected Overloads Sub ValidateEmailProperty(ByVal propertyDescriptor As BusinessEntityPropertyDescriptor, ByVal stringToValidate As String)
        If Me.SynchronisedByGateway.Contains(GatewayApplicationEnum.Web) Then
            'When Synchronised by Gateway, the data is imported with an invalid email address. 
            'The issue with the invalid data is flagged by the save process of the gateway application.
            ValidateStringProperty(propertyDescriptor, stringToValidate)
        Else
            MyBase.ValidateMultipleEmailProperty(propertyDescriptor, stringToValidate, ";"c, Nothing)
        End If
    End Sub

    Private Sub ValidateSalespersonProperty()
        ' Errors and warnings on Salesperson are copied to SalespersonFullName. Me(name) is
        ' the error text of the named property.
        ValidateNullableProperty(SalespersonDescriptor, Salesperson Is Nothing)
        SetError(SalespersonFullNameDescriptor, Me(SalespersonDescriptor.Name))
        SetWarning(SalespersonFullNameDescriptor, GetWarning(SalespersonDescriptor.Name))
    End Sub

    Private Sub ValidateRefererralSourceProperty()
        ' Compared by reference, so only the domain's own NoReferralSourceCode instance counts
        ' as missing.
        ValidateNullableProperty(ReferralSourceDescriptor, ReferralSource Is Options.NoReferralSourceCode)
    End Sub
#End Region 'Implements Interface IValidatableEx

#Region "Save Pattern"
    Public Overrides ReadOnly Property ShouldSaveEntity As Boolean
        Get
            Return MyBase.ShouldSaveEntity Or
                (m_Documents IsNot Nothing AndAlso m_Documents.ShouldSaveEntities) Or
                (m_Messages IsNot Nothing AndAlso m_Messages.ShouldSaveEntities) Or
                (m_WorkAddress IsNot Nothing AndAlso m_WorkAddress.ShouldSaveEntity) Or
                (m_PostalAddress IsNot Nothing AndAlso m_PostalAddress.ShouldSaveEntity) Or
                (m_Workflows IsNot Nothing AndAlso m_Workflows.ShouldSaveEntities)
        End Get
    End Property

    Protected Overrides Sub CancelSaveEntityInternal()
        ' Acts only during a save: the base class first, then each child that is already in
        ' memory. EndSaveEntityInternal follows the same order.
        If Me.IsSaving Then
            MyBase.CancelSaveEntityInternal()
            If m_CustomControlValues IsNot Nothing Then CustomControlValues.CancelSaveEntities()
            If m_Documents IsNot Nothing Then Documents.CancelSaveEntities()
            If m_Messages IsNot Nothing Then Me.Messages.CancelSaveEntities()
            If m_PostalAddress IsNot Nothing Then PostalAddress.CancelSaveEntity()
            If m_WorkAddress IsNot Nothing Then WorkAddress.CancelSaveEntity()
            If m_Workflows IsNot Nothing Then Me.Workflows.CancelSaveEntities()
        End If
    End Sub

    Protected Overrides Sub EndSaveEntityInternal()
        If Me.IsSaving Then
            MyBase.EndSaveEntityInternal()
            If m_CustomControlValues IsNot Nothing Then CustomControlValues.EndSaveEntities()
            If m_Documents IsNot Nothing Then Documents.EndSaveEntities()
            If m_Messages IsNot Nothing Then Me.Messages.EndSaveEntities()
            If m_PostalAddress IsNot Nothing Then PostalAddress.EndSaveEntity()
            If m_WorkAddress IsNot Nothing Then WorkAddress.EndSaveEntity()
            If m_Workflows IsNot Nothing Then Me.Workflows.EndSaveEntities()
        End If
    End Sub
    Protected Overrides Sub EndLoadEntityInternal()
        ' Equivalent to IsLoading Or IsReloading, so it runs when either flag is set.
        If Not (IsLoading = False And IsReloading = False) Then
            MyBase.EndLoadEntityInternal()
            If m_CustomControlValues IsNot Nothing Then CustomControlValues.EndLoadEntities()
            If m_Messages IsNot Nothing Then Me.Messages.EndLoadEntities()
            If m_PostalAddress IsNot Nothing Then PostalAddress.EndLoadEntity()
            If m_WorkAddress IsNot Nothing Then WorkAddress.EndLoadEntity()
            If m_Workflows IsNot Nothing Then Me.Workflows.EndLoadEntities()
        End If
    End Sub
#End Region 'Save Pattern

    Protected Shared Function IsPropertyUsedInClass(ByVal propertyDescriptor As BusinessEntityPropertyDescriptor, ByVal intent As BusinessEntityBase.IsPropertyUsedIntentEnum) As Boolean
        ' Every descriptor listed is reported as not used, whatever the intent. All others,
        ' including WorkUrl and the collections, are passed to the base class.
        If propertyDescriptor Is CommentDescriptor _
         OrElse propertyDescriptor Is PostalAddressDescriptor _
         OrElse propertyDescriptor Is ProblemStateDescriptor _
         OrElse propertyDescriptor Is ProblemStateDomainNumberDescriptor _
         OrElse propertyDescriptor Is ProblemStateLastUpdatedByDescriptor _
         OrElse propertyDescriptor Is ProblemStateLastUpdatedOnDescriptor _
         OrElse propertyDescriptor Is ReferralSourceDescriptor _
         OrElse propertyDescriptor Is SalespersonDescriptor _
         OrElse propertyDescriptor Is BusinessEntityBase.SynchronisedByGatewayDescriptor _
         OrElse propertyDescriptor Is WorkAddressDescriptor _
         OrElse propertyDescriptor Is WorkDirectDescriptor _
         OrElse propertyDescriptor Is WorkEmailDescriptor _
         OrElse propertyDescriptor Is WorkFaxDescriptor _
         OrElse propertyDescriptor Is WorkMobileDescriptor _
         OrElse propertyDescriptor Is WorkPhoneDescriptor _
         OrElse propertyDescriptor Is WorkPrimaryCommunicationMethodDescriptor Then
            Return False
        End If

        Return OnSiteBusinessEntityBaseWithSavePattern.IsPropertyUsedInClass(propertyDescriptor, intent)
    End Function

#Region "Permissions"
#Region "Shared Methods"

    Public Shared Function AreSalespersonPermissionsRelevent(ByVal permissionAssistor As FenvoRix.Foundation.PermissionAssister,
                                                             ByVal otherSalespersonPermission As PermissionCodeEnum,
                                                             ByVal noSalespersonPermission As PermissionCodeEnum,
                                                             Optional ByVal ownSalespersonPermission As Nullable(Of PermissionCodeEnum) = Nothing) As Boolean
        Dim propertyAssister = TryCast(permissionAssistor, FenvoRix.Foundation.PropertyPermissionAssister)
        ' Requests that are not property requests, or whose value is not a Contact, are always
        ' relevant.
        If propertyAssister Is Nothing Then Return True
        Dim owningContact = TryCast(propertyAssister.Value, Contact)
        If owningContact Is Nothing Then Return True
        Return AreSalespersonPermissionsRelevent(owningContact, permissionAssistor, otherSalespersonPermission, noSalespersonPermission, ownSalespersonPermission)
    End Function

    Public Shared Function AreSalespersonPermissionsRelevent(ByVal contact As Contact,
                                                             ByVal permissionAssistor As FenvoRix.Foundation.PermissionAssister,
                                                             ByVal otherSalespersonPermission As PermissionCodeEnum,
                                                             ByVal noSalespersonPermission As PermissionCodeEnum,
                                                             Optional ByVal ownSalespersonPermission As Nullable(Of PermissionCodeEnum) = Nothing) As Boolean
        ' And evaluates both sides. contact.Salesperson is therefore read, and a pending
        ' salesperson key resolved, even when the permission does not match.
        If permissionAssistor.PermissionIs(otherSalespersonPermission) And (contact.Salesperson Is User.CurrentlyLoggedInUser Or contact.Salesperson Is Nothing) Then
            'This permission is only relevant if someone else is the salesperson.
            Return False
        End If
        If permissionAssistor.PermissionIs(noSalespersonPermission) And contact.Salesperson IsNot Nothing Then
            'This permission is only relevant if there is no salesperson.
            Return False
        End If
        ' ownSalespersonPermission.Value is read only after the IsNot Nothing test. The
        ' expression groups left to right as (A AndAlso B) And C, so B is skipped when A is
        ' False.
        If ownSalespersonPermission IsNot Nothing AndAlso permissionAssistor.PermissionIs(ownSalespersonPermission.Value) And (contact.Salesperson IsNot User.CurrentlyLoggedInUser Or contact.Salesperson Is Nothing) Then
            'This permission is only relevant if the current user is the salesperson.
            Return False
        End If
        Return True
    End Function
#End Region

    ''' <summary>
    ''' Determines whether the permission should actually be visible to the user in the permission assister window.
    ''' </summary>
    ''' <param name="permissionAssister">The assistor for permissions that the user requests.  
    ''' This may be either the request that the user makes, or a particular permission that a business object requires.</param>
    ''' <returns>True, if the permission should be made visible.</returns>
    ''' <remarks></remarks>
    Protected Overrides Function IsPermissionRelevant(ByVal permissionAssister As FenvoRix.Foundation.PermissionAssister) As Boolean
        If Not MyBase.IsPermissionRelevant(permissionAssister) Then Return False

        ' This is an exact type test. PersonClient permissions are relevant only for Person or
        ' Client themselves, not for subclasses. The two toggle permissions are the exception
        ' and stay relevant for every contact type.
        If permissionAssister.DoesPermissionInheritFrom(PermissionCodeEnum.PersonClient) AndAlso Not (Type.Equals(Me.GetType, GetType(Person)) OrElse Type.Equals(Me.GetType, GetType(Client))) Then
            If Not (permissionAssister.PermissionIs(PermissionCodeEnum.PersonClient_CanToggleContactViaWorkForWork) Or
                permissionAssister.PermissionIs(PermissionCodeEnum.PersonClient_CanToggleContactViaWorkForPersonal)) Then
                Return False
            End If
        End If
        ' The same exact-type rule applies to ServiceProvider permissions.
        If permissionAssister.DoesPermissionInheritFrom(PermissionCodeEnum.ServiceProvider) AndAlso Not Type.Equals(Me.GetType, GetType(ServiceProvider)) Then Return False
        Return True
    End Function

    ''' <summary>
    ''' Tests whether the permission request is business rule compliant with this contact. 
    ''' </summary>
    ''' <param name="permissionAssister">Indicates the permission that is being requested.</param>
    ''' <returns>True, if the request is business rule compliant</returns>
    ''' <remarks></remarks>
    Protected Overrides Function IsBusinessRuleCompliant(permissionAssister As FenvoRix.Foundation.PermissionAssister) As Boolean
        If Not MyBase.IsBusinessRuleCompliant(permissionAssister) Then Return False

        'Test here for the EditableOffline property of the property descriptor.
        If (permissionAssister.PermissionRequest.HasFlag(PermissionRequestEnum.ChangeProperty) Or permissionAssister.PermissionRequest.HasFlag(PermissionRequestEnum.InteractWithProperty)) Then
            Dim propertyDescriptor = BusinessEntityPropertyDescriptor.GetPropertyDescriptorFromTypeAndPropertyName(Me.GetType, permissionAssister.Name)
            ' While offline, a class whose IsClassEditableOffline is False refuses changes to
            ' properties flagged EditableOffline. Example: Comment is flagged, so with the
            ' base IsClassEditableOffline a change to Comment is refused while offline.
            If propertyDescriptor IsNot Nothing AndAlso (propertyDescriptor.EditableOffline And Connectivity.IsOffline And Not Me.IsClassEditableOffline) Then Return False
        End If

        'The ContactCategories are a special case.
        ' - If the Contact Category is tested to be set, then a Contact Category must be a leaf Contact Category and be active,
        'in order for the Business Rule Compliance to be relevant.
        If permissionAssister.PermissionRequest.HasFlag(PermissionRequestEnum.Set_) Then
            ' DirectCast throws if a Set_ request does not come through a
            ' PropertyPermissionAssister.
            Dim propertyAssister = DirectCast(permissionAssister, FenvoRix.Foundation.PropertyPermissionAssister)
            ' GetValueOrDefault returns Nothing for an unknown property name, which never
            ' matches.
            If BusinessEntityPropertyDescriptor.GetPropertyDescriptors(Me.GetType).GetValueOrDefault(permissionAssister.Name) Is ContactCategoriesDescriptor Then
                Dim categoryToSet = DirectCast(propertyAssister.Value, ContactCategory)
                If propertyAssister.IsValueSet Then
                    ' A category can be set only if it is a leaf, is active and is not already
                    ' linked by key. Reading ContactCategories late-loads them, and the base
                    ' loader throws.
                    If Not (categoryToSet.IsLeaf AndAlso categoryToSet.IsActive) Then Return False
                    If ContactCategories.Any(Function(cc) Object.Equals(cc.PrimaryKey, categoryToSet.PrimaryKey)) Then Return False
                End If
            End If
        End If

        Return True
    End Function
#End Region

    Protected Overridable Function IsClassEditableOffline() As Boolean
        Return False
    End Function

#Region "Options"
    Public Class ContactOptions
        Inherits OnSiteBusinessEntityBaseOptions

        Protected Friend Sub New()
        End Sub

        Public ReadOnly Property NoReferralSourceCode As Code
            Get
                ' Not cached: every access goes back through GetDomain.
                Return ReferralSourceDomain(Contact.REFERRAL_SOURCE_NO_SOURCE_CODE_NUMBER)
            End Get
        End Property

        Public Function FindReferralSourceWithField1(ByVal stringToFind As String) As Code
            ' The comparison is case-insensitive in the current culture. The first match wins
            ' if several codes share Field1, and the result is Nothing when none matches.
            Return ReferralSourceDomain.FirstOrDefault(Function(cs) String.Equals(cs.Field1, stringToFind, StringComparison.CurrentCultureIgnoreCase))
        End Function

        Public ReadOnly Property ReferralSourceDomain As Domain
            Get
                Return OnSiteBusinessEntityBaseOptions.GetDomain(DomainEnum.ReferralSources)
            End Get
        End Property
    End Class
    Public Shared Function Options() As ContactOptions
        ' A Static local in a Shared function is created once per process. VB guards its
        ' initialisation, so concurrent first calls share one instance.
        Static Instance As New ContactOptions
        Return Instance
    End Function

#End Region

    Private Sub m_Workflows_ListChangedHandler(ByVal sender As Object, ByVal e As System.ComponentModel.ListChangedEventArgs)
        ' Changes during loading are ignored. Adding or removing a workflow, or changing a
        ' WorkflowStatus, can change which workflow is the latest, so all four last-status
        ' properties are notified. A name change affects only the workflow name.
        If Not IsLoading Then
            If e.ListChangedType = System.ComponentModel.ListChangedType.ItemAdded Or
                e.ListChangedType = System.ComponentModel.ListChangedType.ItemDeleted Or
                (e.PropertyDescriptor IsNot Nothing AndAlso String.Equals(e.PropertyDescriptor.Name, Workflow.WorkflowStatusDescriptor.Name)) Then
                OnPropertyChanged(LastStatusChangedStatusWorkflowNameDescriptor, BusinessEntityBase.PropertyChangeBehaviourEnum.NotifyOnly)
                OnPropertyChanged(LastStatusChangedWorkflowChangedByDescriptor, BusinessEntityBase.PropertyChangeBehaviourEnum.NotifyOnly)
                OnPropertyChanged(LastStatusChangedWorkflowChangedOnDescriptor, BusinessEntityBase.PropertyChangeBehaviourEnum.NotifyOnly)
                OnPropertyChanged(LastStatusChangedWorkflowWorkflowStatusDescriptor, BusinessEntityBase.PropertyChangeBehaviourEnum.NotifyOnly)
            ElseIf e.PropertyDescriptor IsNot Nothing AndAlso String.Equals(e.PropertyDescriptor.Name, ContactWorkflow.NameDescriptor.Name) Then
                OnPropertyChanged(LastStatusChangedStatusWorkflowNameDescriptor, BusinessEntityBase.PropertyChangeBehaviourEnum.NotifyOnly)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Values are stored by number in an Int column. Renumbering members changes the meaning of
    ''' saved rows. A stored integer outside these members makes WorkPrimaryCommunicationValue
    ''' return String.Empty.
    ''' </summary>
    Public Enum PrimaryCommunicationMethodEnum As Integer
        Phone = 0
        Mobile = 1
        Direct = 2
        Email = 3
        Fax = 4
    End Enum

End Class
