' Represents a service provider organisation as a change-tracked business entity with
' permission-guarded properties. Each scalar setter follows one sequence: normalise the value,
' skip it if unchanged, call OnPropertyChanging, store it, validate it where a rule applies, then
' raise OnPropertyChanged with that property's shared descriptor. Code-typed properties are
' checked against a fixed domain number before they are stored. Collections are loaded through
' Ensure methods when first read. Derived read-only values are recomputed on every read, so
' setters also raise notifications for the values that depend on them.
Option Strict On
Imports FenvoRix.Foundation

<ClassPermissionToken(PermissionCodeEnum.OnSiteViewServiceProvider)>
<ClassPermissionToken(PermissionCodeEnum.OnSiteDeleteServiceProvider)>
Partial Public Class ServiceProvider
    Inherits Organisation
    Implements IEmailRecipientContainer, IRootDocumentContainer

    Public Const DEFAULT_SERVICE_PROVIDER_SYNC_TO_DATABUILD_CODE_NUMBER As Integer = 5

    Public Shared ReadOnly ServiceProviderIDDescriptor As BusinessEntityPropertyDescriptor
    ''' <summary>
    ''' Convenience wrapper for base class member variable.
    ''' </summary>
    <BusinessEntityPropertyDescriptorAttribute(SqlDbType.UniqueIdentifier, DatabaseColumnName:="ServiceProviderID")>
    Public Overrides ReadOnly Property PrimaryKey As Guid
        Get
            ' Returns the inherited key unchanged; the override exists so the attribute above can
            ' map the key to the ServiceProviderID column as a uniqueidentifier.
            Return MyBase.PrimaryKey
        End Get
    End Property
    Public ReadOnly Property ServiceProviderID As Guid
        <DebuggerStepThrough()>
        Get
            Return Me.PrimaryKey ' Yes, this should be the primary key of this class.
        End Get
    End Property

    ''' <summary>
    ''' NOTE: This is, in fact, your unique identifier field... and it can sometimes be null
    ''' </summary>
    Public Shared ReadOnly EntityCodeDescriptor As BusinessEntityPropertyDescriptor
    Private m_EntityCode As String
    <BusinessEntityPropertyDescriptorAttribute(SqlDbType.VarChar, MaxLength:=8, isNullable:=True)>
    <PropertyPermissionToken(PermissionCodeEnum.OnSiteEditServiceProvider)>
    Public Property EntityCode As String
        <DebuggerStepThrough()>
        Get
            Return Me.m_EntityCode
        End Get
        Set(value As String)
            ' Trimming happens before the comparison, so " AB12 " and "AB12" count as the same
            ' value and raise no change. A whitespace-only input trims to an empty string, which
            ' is stored as empty rather than Nothing.
            If Not String.IsNullOrEmpty(value) Then
                value = value.Trim()
            End If
            ' String.Equals is ordinal and accepts Nothing on either side, so setting Nothing over
            ' Nothing is a no-op. Setting "" over Nothing, however, counts as a change.
            If Not String.Equals(value, Me.m_EntityCode) Then
                ' OnPropertyChanging must run before the field is overwritten, and validation must
                ' run after it, because the validator is passed the newly stored value.
                MyBase.OnPropertyChanging()
                Me.m_EntityCode = value
                MyBase.ValidateStringProperty(EntityCodeDescriptor, Me.m_EntityCode)
                Me.OnPropertyChanged(EntityCodeDescriptor)
            End If
        End Set
    End Property


    Public Shared ReadOnly LicenseNumberDescriptor As BusinessEntityPropertyDescriptor
    Private m_LicenseNumber1 As String
    <BusinessEntityPropertyDescriptorAttribute(SqlDbType.VarChar, MaxLength:=50, isNullable:=True)>
    <PropertyPermissionToken(PermissionCodeEnum.OnSiteEditServiceProvider)>
    Public Property LicenseNumber As String
        <DebuggerStepThrough()>
        Get
            Return Me.m_LicenseNumber1
        End Get
        Set(value As String)
            If Not String.IsNullOrEmpty(value) Then
                value = value.Trim()
            End If
            ' Follows the same trim, compare, store, validate and notify steps as EntityCode,
            ' against the 50-character limit declared above.
            If Not String.Equals(value, Me.m_LicenseNumber1) Then
                MyBase.OnPropertyChanging()
                Me.m_LicenseNumber1 = value
                MyBase.ValidateStringProperty(LicenseNumberDescriptor, Me.m_LicenseNumber1)
                Me.OnPropertyChanged(LicenseNumberDescriptor)
            End If
        End Set
    End Property

    Public Shared ReadOnly LicenseNumber2Descriptor As BusinessEntityPropertyDescriptor
    Private m_LicenseNumber2 As String
    <BusinessEntityPropertyDescriptorAttribute(SqlDbType.VarChar, MaxLength:=50, isNullable:=True)>
    <PropertyPermissionToken(PermissionCodeEnum.OnSiteEditServiceProvider)>
    Public Property LicenseNumber2 As String
        Get
            Return Me.m_LicenseNumber2
        End Get
        Set(value As String)
            If Not String.IsNullOrEmpty(value) Then
                value = value.Trim()
            End If
            If Not String.Equals(value, Me.m_LicenseNumber2) Then
                MyBase.OnPropertyChanging()
                Me.m_LicenseNumber2 = value
                MyBase.ValidateStringProperty(LicenseNumber2Descriptor, Me.m_LicenseNumber2)
                Me.OnPropertyChanged(LicenseNumber2Descriptor)
            End If
        End Set
    End Property

    ''' <summary>
    ''' We socketed this one so that it is easier to group results between servicel provider and
    ''' early works proponent.
    ''' </summary>
    <BusinessEntityPropertyDescriptorAttribute(SqlDbType.Int, isNullable:=True)>
    Public ReadOnly Property EntityTypeDomainNumber As Integer?
        Get
            ' Both Nothing and the Options.NoEntityTypeCode sentinel are reported as having no
            ' domain number. The sentinel is compared by reference, so only that exact instance is
            ' treated as "no entity type".
            If Me.EntityType Is Nothing OrElse Me.EntityType Is Options.NoEntityTypeCode Then
                Return Nothing
            Else
                Return Me.EntityType.Domain.DomainNumber
            End If
        End Get
    End Property

    Public Shared ReadOnly EntityTypeDomainNumberDescriptor As BusinessEntityPropertyDescriptor
    Public Shared ReadOnly EntityTypeDescriptor As BusinessEntityPropertyDescriptor
    ''' <summary>
    ''' Starts as the sentinel code rather than Nothing, so a new provider reports no domain number
    ''' but still holds a Code instance.
    ''' </summary>
    Private m_EntityType As Code = Options.NoEntityTypeCode
    ''' <summary>
    ''' Used to store in main database and determine if multiple files be 
    ''' used.
    ''' </summary>
    <BusinessEntityPropertyDescriptorAttribute(SqlDbType.Int, DatabaseColumnName:="EntityTypeCodeNumber", isNullable:=True)>
    <PropertyPermissionToken(PermissionCodeEnum.OnSiteEditServiceProvider)>
    Public Property EntityType As Code
        <DebuggerStepThrough()>
        Get
            Return Me.m_EntityType
        End Get
        Set(value As Code)
            If value IsNot Nothing Then
                ' Nothing skips the domain check and may be stored. Any non-null code outside
                ' domain 12 throws before any state changes.
                If value.Domain.DomainNumber <> 12 Then
                    Throw New Exception("Code must belong to the Entity Types Domain.")
                End If
            End If
            ' Codes are compared by reference, so two distinct Code objects with the same content
            ' still count as a change.
            If value IsNot Me.m_EntityType Then
                MyBase.OnPropertyChanging()
                Me.m_EntityType = value
                Me.ValidateEntityTypeProperty()
                Me.OnPropertyChanged(EntityTypeDescriptor)
                ' EntityTypeDomainNumber is derived from EntityType on every read, so it is
                ' re-announced here so that bindings refresh it too.
                Me.OnPropertyChanged(EntityTypeDomainNumberDescriptor)
            End If
        End Set
    End Property

    ''' <summary>
    ''' Code that stores the Organisation Type - drives toleration and admin fee for WorkPerformed component of the invoice.
    ''' </summary>
    <PropertyPermissionToken(PermissionCodeEnum.OnSiteEditServiceProvider)>
    Public Overrides Property OrganisationType As Code
        <DebuggerStepThrough()>
        Get
            Return MyBase.OrganisationType
        End Get
        Set(value As Code)
            ' Unlike EntityType, Nothing is rejected here. Both checks run before the base setter
            ' is reached, so an invalid code leaves the current value untouched.
            If value Is Nothing Then Throw New ArgumentNullException("Organisation Type Code cannot be nothing.")
            If value.Domain.DomainNumber <> 12 Then Throw New ArgumentException("Code must belong to the Service Provider Organisation Type Domain.")

            MyBase.OrganisationType = value
        End Set
    End Property

    <PropertyPermissionToken(PermissionCodeEnum.OnSiteChangeServiceProviderProblemCode)>
    Public Overrides Property ProblemState As Code
        <DebuggerStepThrough()>
        Get
            Return MyBase.ProblemState
        End Get
        Set(value As Code)
            If value Is Nothing Then Throw New ArgumentNullException("Problem Code cannot be nothing.")
            If value.Domain.DomainNumber <> 14 Then Throw New ArgumentException("Code must belong to the Problem States Domain.")

            ' Notifications are raised only when a different Code instance is assigned. The two
            ' compliance notifications let anything bound to ComplianceState and its display
            ' string re-read them after the problem state changes.
            If value IsNot MyBase.ProblemState Then
                MyBase.ProblemState = value

                Me.OnPropertyChanged(ComplianceStateDescriptor)
                Me.OnPropertyChanged(ComplianceStateDisplayStringDescriptor)
            End If
        End Set
    End Property

    <PropertyPermissionToken(PermissionCodeEnum.OnSiteEditServiceProvider)>
    Public Overrides Property OrganisationName As String
        <DebuggerStepThrough()>
        Get
            Return MyBase.OrganisationName
        End Get
        Set(value As String)
            ' Passes straight through to the base; the override exists to attach the edit
            ' permission token to the name.
            MyBase.OrganisationName = value
        End Set
    End Property

    Public Shared ReadOnly OverrideRequirementsDescriptor As BusinessEntityPropertyDescriptor
    Private m_OverrideRequirements As Boolean
    <BusinessEntityPropertyDescriptorAttribute(SqlDbType.Bit)>
    <PropertyPermissionToken(PermissionCodeEnum.OnSiteChangeServiceProviderProblemCode)>
    Public Property OverrideRequirements As Boolean
        <DebuggerStepThrough()>
        Get
            Return Me.m_OverrideRequirements
        End Get
        Set(value As Boolean)
            ' Any real change also stamps who made it and when. Those audit fields are written
            ' directly because their properties are read-only.
            If Not Object.Equals(value, Me.m_OverrideRequirements) Then
                MyBase.OnPropertyChanging()
                Me.m_OverrideRequirements = value
                ' The user's full name is cut to the descriptor's MaxLength, which the attribute
                ' sets to 50. For example, a 60-character name is stored as its first 50
                ' characters.
                Me.m_OverrideRequirementsLastUpdatedBy = Left(User.CurrentlyLoggedInUser.FullName, OverrideRequirementsLastUpdatedByDescriptor.MaxLength)
                Me.m_OverrideRequirementsLastUpdatedTime = Date.Now
                Me.OnPropertyChanged(OverrideRequirementsDescriptor)
                Me.OnPropertyChanged(OverrideRequirementsLastUpdatedByDescriptor)
                Me.OnPropertyChanged(OverrideRequirementsLastUpdatedTimeDescriptor)
                ' Changing the override also raises the compliance notifications, so
                ' ComplianceState and its display string are re-read along with the audit fields.
                Me.OnPropertyChanged(ComplianceStateDescriptor)
                Me.OnPropertyChanged(ComplianceStateDisplayStringDescriptor)
            End If
        End Set
    End Property

    Public Shared ReadOnly OverrideRequirementsLastUpdatedByDescriptor As BusinessEntityPropertyDescriptor
    Private m_OverrideRequirementsLastUpdatedBy As String
    <BusinessEntityPropertyDescriptorAttribute(SqlDbType.VarChar, isNullable:=True, MaxLength:=50)>
    Public ReadOnly Property OverrideRequirementsLastUpdatedBy As String
        <DebuggerStepThrough()>
        Get
            Return Me.m_OverrideRequirementsLastUpdatedBy
        End Get
    End Property

    Public Shared ReadOnly OverrideRequirementsLastUpdatedTimeDescriptor As BusinessEntityPropertyDescriptor
    ''' <summary>
    ''' Defaults to the construction time, so a provider that has never had its override changed
    ''' still reports a timestamp.
    ''' </summary>
    Private m_OverrideRequirementsLastUpdatedTime As Date = Date.Now
    <BusinessEntityPropertyDescriptorAttribute(SqlDbType.DateTime)>
    Public ReadOnly Property OverrideRequirementsLastUpdatedTime As Date
        <DebuggerStepThrough()>
        Get
            Return Me.m_OverrideRequirementsLastUpdatedTime
        End Get
    End Property

    Public Shared ReadOnly OverrideRequirementsUntilDateDescriptor As BusinessEntityPropertyDescriptor
    Private m_OverrideRequirementsUntilDate As Date?
    <BusinessEntityPropertyDescriptorAttribute(SqlDbType.DateTime, isNullable:=True)>
    Public Property OverrideRequirementsUntilDate As Date?
        <DebuggerStepThrough()>
        Get
            Return Me.m_OverrideRequirementsUntilDate
        End Get
        Set(value As Date?)
            ' The time of day is dropped before the comparison. Setting 14:30 and then 09:00 on
            ' the same day is therefore no change, and it leaves the audit fields as they were.
            If value.HasValue Then
                value = value.Value.Date
            End If
            ' Object.Equals compares the boxed nullable dates by value. Nothing against Nothing is
            ' equal, and Nothing against any date is a change.
            If Not Object.Equals(value, Me.m_OverrideRequirementsUntilDate) Then
                MyBase.OnPropertyChanging()
                Me.m_OverrideRequirementsUntilDate = value
                ' Stamps the same audit pair as OverrideRequirements. Unlike that setter, it
                ' raises no compliance notifications.
                Me.m_OverrideRequirementsLastUpdatedBy = Left(User.CurrentlyLoggedInUser.FullName, OverrideRequirementsLastUpdatedByDescriptor.MaxLength)
                Me.m_OverrideRequirementsLastUpdatedTime = Date.Now
                Me.OnPropertyChanged(OverrideRequirementsUntilDateDescriptor)
                Me.OnPropertyChanged(OverrideRequirementsLastUpdatedByDescriptor)
                Me.OnPropertyChanged(OverrideRequirementsLastUpdatedTimeDescriptor)
            End If
        End Set
    End Property

    Public Shared ReadOnly HasLabourCapacityDescriptor As BusinessEntityPropertyDescriptor
    Private m_HasLabourCapacity As Boolean = True
    <BusinessEntityPropertyDescriptorAttribute(SqlDbType.Bit)>
    Public Property HasLabourCapacity As Boolean
        <DebuggerStepThrough()>
        Get
            Return Me.m_HasLabourCapacity
        End Get
        Set(value As Boolean)
            If Not Object.Equals(value, Me.m_HasLabourCapacity) Then
                MyBase.OnPropertyChanging()
                Me.m_HasLabourCapacity = value
                Me.OnPropertyChanged(HasLabourCapacityDescriptor)
            End If
        End Set
    End Property

    Public Shared ReadOnly LabourCapacityDescriptor As BusinessEntityPropertyDescriptor
    ''' <summary>
    ''' Starts at 1, which is the MinInteger allowed by the descriptor attribute.
    ''' </summary>
    Private m_LabourCapacity As Integer = 1
    <BusinessEntityPropertyDescriptorAttribute(SqlDbType.Int, MinInteger:=1)>
    Public Property LabourCapacity As Integer
        <DebuggerStepThrough()>
        Get
            Return Me.m_LabourCapacity
        End Get
        Set(value As Integer)
            If Not Object.Equals(value, Me.m_LabourCapacity) Then
                MyBase.OnPropertyChanging()
                Me.m_LabourCapacity = value
                ' The value is stored before it is validated, so a value below 1 is kept in the
                ' field and only the validator reacts to it.
                MyBase.ValidateIntegerProperty(LabourCapacityDescriptor, Me.LabourCapacity)
                Me.OnPropertyChanged(LabourCapacityDescriptor)
            End If
        End Set
    End Property

    Public Shared ReadOnly ActiveDescriptor As BusinessEntityPropertyDescriptor
    ''' <summary>
    ''' New providers start active. Changing this flag requires its own activation-status permission
    ''' rather than the general edit permission.
    ''' </summary>
    Private m_Active As Boolean = True
    <BusinessEntityPropertyDescriptorAttribute(SqlDbType.Bit)>
    <PropertyPermissionToken(PermissionCodeEnum.OnSiteChangeServiceProviderActivationStatus)>
    Public Property Active As Boolean
        <DebuggerStepThrough()>
        Get
            Return Me.m_Active
        End Get
        Set(value As Boolean)
            If Not Object.Equals(value, Me.m_Active) Then
                MyBase.OnPropertyChanging()
                Me.m_Active = value
                Me.OnPropertyChanged(ActiveDescriptor)
            End If
        End Set
    End Property

    Public Shared ReadOnly SyncToDatabuildDescriptor As BusinessEntityPropertyDescriptor
    ''' <summary>
    ''' The constructor sets this from the default option code's Boolean1, combined with whether the
    ''' Onsite gateway is enabled. For example, an option of True with Onsite not enabled gives
    ''' False.
    ''' </summary>
    Private m_SyncToDatabuild As Boolean
    <BusinessEntityPropertyDescriptorAttribute(SqlDbType.Bit)>
    Public Property SyncToDatabuild As Boolean
        Get
            Return Me.m_SyncToDatabuild
        End Get
        Set(value As Boolean)
            If Not Object.Equals(value, Me.m_SyncToDatabuild) Then
                MyBase.OnPropertyChanging()
                Me.m_SyncToDatabuild = value
                Me.OnPropertyChanged(SyncToDatabuildDescriptor)
            End If
        End Set
    End Property

    Public Shared ReadOnly IsPlaceholderDescriptor As BusinessEntityPropertyDescriptor
    Private m_IsPlaceholder As Boolean
    <BusinessEntityPropertyDescriptorAttribute(SqlDbType.Bit)>
    Public Property IsPlaceholder As Boolean
        <DebuggerStepThrough()>
        Get
            Return Me.m_IsPlaceholder
        End Get
        Set(value As Boolean)
            If Not Object.Equals(value, Me.m_IsPlaceholder) Then
                MyBase.OnPropertyChanging()
                Me.m_IsPlaceholder = value
                Me.OnPropertyChanged(IsPlaceholderDescriptor)
            End If
        End Set
    End Property

    Public Shared ReadOnly WorkReleaseNotificationPreferenceDescriptor As BusinessEntityPropertyDescriptor
    Private m_WorkReleaseNotificationPreference As JobActivity.WorkReleaseNotificationOptionEnum?
    <BusinessEntityPropertyDescriptorAttribute(SqlDbType.Int, isNullable:=True)>
    Public Property WorkReleaseNotificationPreference As JobActivity.WorkReleaseNotificationOptionEnum?
        Get
            Return Me.m_WorkReleaseNotificationPreference
        End Get
        Set(value As JobActivity.WorkReleaseNotificationOptionEnum?)
            If Not Object.Equals(value, Me.m_WorkReleaseNotificationPreference) Then
                MyBase.OnPropertyChanging()
                Me.m_WorkReleaseNotificationPreference = value
                Me.OnPropertyChanged(WorkReleaseNotificationPreferenceDescriptor)
            End If
        End Set
    End Property

    Public Shared ReadOnly StatutoryRequirementsDescriptor As BusinessEntityPropertyDescriptor
    <BusinessEntityPropertyDescriptorAttribute()>
    <PropertyPermissionToken(PermissionCodeEnum.OnSiteChangeServiceProviderProblemCode)>
    Public ReadOnly Property StatutoryRequirements As BusinessEntityCollection(Of StatutoryRequirement)
        <DebuggerStepThrough()>
        Get
            ' The loader is called on every read, and the field is returned after it. Any check
            ' for already-loaded data sits inside EnsureStatutoryRequirementsIsLateLoaded.
            Me.EnsureStatutoryRequirementsIsLateLoaded(Nothing, Nothing)
            Return Me.m_StatutoryRequirements
        End Get
    End Property
    ''' <summary>
    ''' Declared WithEvents, so methods of this class can handle the collection's events through
    ''' Handles clauses.
    ''' </summary>
    Private WithEvents m_StatutoryRequirements As BusinessEntityCollection(Of StatutoryRequirement)

    Public Shared ReadOnly PersonRelationshipsDescriptor As BusinessEntityPropertyDescriptor
    Private m_PersonRelationships As BusinessEntityCollection(Of PersonServiceProviderRelationship)
    <BusinessEntityPropertyDescriptorAttribute()>
    <PropertyPermissionToken(PermissionCodeEnum.OnSiteEditPerson)>
    <PropertyPermissionToken(PermissionCodeEnum.OnSiteChangeServiceProviderPeople)>
    Public ReadOnly Property PersonRelationships As BusinessEntityCollection(Of PersonServiceProviderRelationship)
        Get
            ' Unlike the other collections, the loader is called only while the field is Nothing,
            ' so once loaded the collection is returned as is.
            If Me.m_PersonRelationships Is Nothing Then Me.EnsurePersonRelationshipsAreLateLoaded(Nothing, Nothing, Nothing)

            Return Me.m_PersonRelationships
        End Get
    End Property

    Public Shared ReadOnly ServiceTypesDescriptor As BusinessEntityPropertyDescriptor
    ''' <summary>
    ''' Held as the derived ServiceTypeReferenceCollection, but exposed as its base type
    ''' BusinessEntityReferenceCollection(Of ServiceType).
    ''' </summary>
    Private m_ServiceTypes As ServiceTypeReferenceCollection
    <BusinessEntityPropertyDescriptorAttribute()>
    <PropertyPermissionToken(PermissionCodeEnum.OnSiteEditServiceProvider)>
    Public ReadOnly Property ServiceTypes() As BusinessEntityReferenceCollection(Of ServiceType)
        <DebuggerStepThrough()>
        Get
            Me.EnsureServiceTypesIsLateLoaded(Nothing, Nothing)
            Return Me.m_ServiceTypes
        End Get
    End Property


    Public Shared ReadOnly RegionsDescriptor As BusinessEntityPropertyDescriptor
    Private m_Regions As BusinessEntityReferenceCollection(Of Region)
    <BusinessEntityPropertyDescriptor()>
    Public ReadOnly Property Regions() As BusinessEntityReferenceCollection(Of Region)
        Get
            Me.EnsureRegionsAreLateLoaded(Nothing, Nothing)
            Return Me.m_Regions
        End Get
    End Property

    ''' <summary>
    ''' Do NOT use this property in BI or batch processes. This requires potentially many joins.
    ''' </summary>
    Public ReadOnly Property EntityTypeDescription As String
        Get
            ' Returns Nothing only when EntityType is Nothing. When it holds the NoEntityTypeCode
            ' sentinel, the sentinel's Field1 is returned, unlike EntityTypeDomainNumber, which
            ' returns Nothing in that case.
            Return If(Me.EntityType Is Nothing, Nothing, Me.EntityType.Field1)
        End Get
    End Property

    <BusinessEntityPropertyDescriptor()>
    Public ReadOnly Property PrimaryContactWorkEmail As String
        Get
            ' Each primary-contact property calls GetPrimaryContact separately, so reading all
            ' four performs four lookups. Each returns Nothing when there is no primary contact.
            Dim pc = Me.GetPrimaryContact()
            If pc Is Nothing Then Return Nothing
            Return pc.WorkEmail
        End Get
    End Property

    Public ReadOnly Property PrimaryContactFullName As String
        Get
            Dim pc = Me.GetPrimaryContact()
            If pc Is Nothing Then Return Nothing
            Return pc.FullName
        End Get
    End Property

    Public ReadOnly Property PrimaryContactMobile As String
        Get
            Dim pc = Me.GetPrimaryContact()
            If pc Is Nothing Then Return Nothing
            Return pc.WorkMobile
        End Get
    End Property

    Public ReadOnly Property PrimaryContactWorkDirect As String
        Get
            Dim pc = Me.GetPrimaryContact()
            If pc Is Nothing Then Return Nothing
            Return pc.WorkDirect
        End Get
    End Property

    Public ReadOnly Property AllWhsContactsEmails As String
        Get
            Dim whscontacts = Me.GetWhsContacts()

            ' The first early return covers providers with no WHS contacts at all.
            If Not whscontacts.Any Then Return String.Empty

            ' Only addresses that pass IsValidEmailAddress with ';' as the separator are kept. The
            ' query is deferred, so it is evaluated both by the Any check and again by Aggregate.
            Dim validEmails = whscontacts.Select(Function(sp) sp.WorkEmail). _
                                Where(Function(e) e.IsValidEmailAddress(";"c))

            ' This guard is needed because Aggregate without a seed throws on an empty sequence,
            ' which is what remains when every contact's address is invalid.
            If Not validEmails.Any Then Return String.Empty

            Return validEmails.Aggregate(Function(agg, inc) agg & "; " & inc)
        End Get
    End Property
    Public Shared ReadOnly ComplianceStateDisplayStringDescriptor As BusinessEntityPropertyDescriptor

    <BusinessEntityPropertyDescriptor()>
    Public ReadOnly Property ComplianceStateDisplayString As String
        Get
            Dim cs = Me.ComplianceState
            ' CompliantLeadUp gets fixed text with a dash. Every other state is shown as its enum
            ' name passed through ToSpaceSeperatedPascalCaseString.
            Select Case cs
                Case ComplianceStateEnum.CompliantLeadUp
                    Return "Compliant - Lead Up"
                Case Else
                    Return cs.ToString.ToSpaceSeperatedPascalCaseString
            End Select
        End Get
    End Property
    ''' <summary>
    ''' A Boolean is kept beside the nullable date, because Nothing is also a possible value of that
    ''' date.
    ''' </summary>
    Private m_LastTimeUsedInActivityInitialised As Boolean
    Private m_LastTimeUsedInActivity As Date?
    Public ReadOnly Property LastTimeUsedInActivity As Date?
        Get
            ' The getter always defers to the Ensure method and then returns whatever the field
            ' holds.
            Me.EnsureLastTimeUsedInActivityIsLateLoaded()
            Return Me.m_LastTimeUsedInActivity
        End Get
    End Property

    Public Shared ReadOnly ComplianceStateDescriptor As BusinessEntityPropertyDescriptor
    Public Shared ReadOnly ServiceTypesCommaDelimitedDescriptor As BusinessEntityPropertyDescriptor

    Public Const DOCUMENT_CONTAINER_PREFIX As String = "SP"
    Public Shared ReadOnly DocumentDirectoryNumberDescriptor As BusinessEntityPropertyDescriptor
    ''' <summary>
    ''' Created in the constructor, so this field is never Nothing on a constructed instance.
    ''' </summary>
    Private m_DocumentDirectoryNumber As WriteOnce(Of Integer)

    Public Const SERVICE_PROVIDER_CUSTOM_CONTROL_VALUE_DATABASE_TABLE As String = "ServiceProviderCustomControlValue"
    Public Const SERVICE_PROVIDER_DATABASE_TABLE As String = "ServiceProvider"
    Public Const SERVICE_PROVIDER_SERVICE_TYPE_DATABASE_TABLE As String = "ServiceProviderServiceType"
    Public Const SERVICE_PROVIDER_REGION_DATABASE_TABLE As String = "ServiceProviderRegion"

    Public Shared ReadOnly ServiceTypeIDDescriptor As BusinessEntityPropertyDescriptor

    Public Shared ReadOnly RegionIDDescriptor As BusinessEntityPropertyDescriptor

    Public Sub New()
        MyBase.New()
        ' Set to Nothing explicitly, so that the first read of PersonRelationships triggers its
        ' load.
        Me.m_PersonRelationships = Nothing
        Me.m_DocumentDirectoryNumber = New WriteOnce(Of Integer)

        ' Why is this here?...
        Static abnTermInitialised As Boolean
        ' Because New is not Shared, VB keeps a separate copy of this Static flag for each
        ' instance. The check therefore passes on every construction, and the ABN friendly name is
        ' reassigned from the vocabulary each time.
        If Not abnTermInitialised Then
            ABNDescriptor.FriendlyName = VocabularyCustomisation.Abn.Term
            abnTermInitialised = True
        End If
        ' Doing this here becuase when we do it later in insert/update, we've lost the object...
        ' but this is not a validation...
        Me.m_SyncToDatabuild = Options.DefaultServiceProviderSyncToDatabuildCode.Boolean1.GetValueOrDefault _
        And Options.EnabledGateways.Contains(GatewayApplicationEnum.Onsite)

        ' Stamps the problem-state timestamp with the construction time, so a new provider has a
        ' value before any problem state is assigned.
        Me.m_ProblemStateLastUpdatedOn = Date.Now
    End Sub

End Class
