' Defines the Service business entity: one row of the Service table with its flags and texts, plus
' references to a type, a job workflow status, a contact workflow status and an inspection
' template. It also owns a collection of questions and a late-loaded set of documents. Shared Load
' writes the filter IDs into a table variable and joins both the Service loader and the question
' loader to it. A dictionary of the Services read so far lets each question find its parent.
' Setters raise change events only on a real change and refresh dependent errors. Deletes cascade
' to questions and documents before the Service row itself.
Imports System.ComponentModel
Imports System.Data.SqlClient
Imports System.Runtime.CompilerServices
Imports System.Text
Imports System.Threading
Imports FenvoRix.Foundation

''' <summary>
''' Acts both as a saveable entity keyed by a Guid and as a root document container, so it supplies
''' the table name, key column, sequence name and folder details that the document helpers use to
''' place its files.
''' </summary>
Public Class Service
    Inherits OnSiteBusinessEntityBaseWithSavePattern
    Implements IPrimaryKey(Of Guid)
        Implements IRootDocumentContainer

#Region " Database Definitions "

    ''' <summary>
    ''' System code of the hidden Defect Service; the document permission assister below refuses
    ''' every document request for a Service whose SystemCode equals it.
    ''' </summary>
    Public Const DEFECT_SERVICE_SYSTEM_CODE As String = "Defect Service"

    ''' <summary>
    ''' Shared by DatabaseTableName, the load builder's DatabaseTable and the filter query in Load,
    ''' so changing it moves all three together.
    ''' </summary>
    Public Const SERVICE_DATABASE_TABLE As String = "Service"

#End Region

#Region " Properties "


#Region " Service's Service ID "

    Public Shared ReadOnly ServiceIDDescriptor As BusinessEntityPropertyDescriptor

    ''' <summary>
    ''' Nothing until PrimaryKey is first read; once filled it never changes for this instance.
    ''' EmptyService pre-fills it with Guid.Empty.
    ''' </summary>
    Private m_ServiceID As Guid?

    ''' <summary>
    ''' Because the value is cached after the first read, the ID a new Service reports before saving
    ''' is the same one that GetNewDataKey stores and GetSaveBuilder writes as the primary key
    ''' column.
    ''' </summary>
    <BusinessEntityPropertyDescriptor(SqlDbType.UniqueIdentifier)>
    Public ReadOnly Property PrimaryKey As Guid Implements IPrimaryKey(Of Guid).PrimaryKey
        <DebuggerStepThrough()>
        Get
            'If Service ID has not yet been determined
            If Me.m_ServiceID Is Nothing Then
                'Set Service ID to either existing Data Key Value (presumes Database Field is named as 'ServiceID)
                'or if just initialised then create a new Service ID (UUID)
                Me.m_ServiceID = If(Me.IsDataKeyInitialised(), Me.GetDataKey(Of Guid).Element1.Value, Guid.NewGuid())
            End If

            Return Me.m_ServiceID.Value
        End Get
    End Property

    ''' <summary>
    ''' Builds a new entity's key from PrimaryKey, so calling this or reading PrimaryKey first gives
    ''' the same Guid either way.
    ''' </summary>
    Protected Overrides Function GetNewDataKey() As DataKey
        Dim dataKey As New DataKey(Of Guid)
        dataKey.Element1 = DirectCast(dataKey, DataKey).GetNewElement(Of Guid)(Service.ServiceIDDescriptor, Me.PrimaryKey)
        Return dataKey
    End Function

#End Region

    ''' <summary>
    ''' The alias is the Description, so it follows every trimmed assignment to that property.
    ''' </summary>
    Public Overrides Function GetAlias() As String
        Return Me.Description
    End Function

#Region " Service's Active "

    Public Shared ReadOnly ActiveDescriptor As BusinessEntityPropertyDescriptor
    ''' <summary>
    ''' New Services start active; the ActiveStatus filter in Load compares against this stored bit.
    ''' </summary>
    Private m_Active As Boolean = True
    <BusinessEntityPropertyDescriptor(SqlDbType.Bit)>
    Public Property Active As Boolean
        <DebuggerStepThrough()>
        Get
            Return Me.m_Active
        End Get
        Set(value As Boolean)
            ' Only a real change raises events. OnPropertyChanging runs before the field is
            ' written and OnPropertyChanged runs after it, so listeners see the old value and then
            ' the new one. Assigning the current value does nothing; the other setters follow the
            ' same pattern.
            If Not Object.Equals(value, Me.m_Active) Then
                Me.OnPropertyChanging()

                Me.m_Active = value

                Me.OnPropertyChanged(Service.ActiveDescriptor)
            End If
        End Set
    End Property

#End Region

#Region " Service's Booking Activity "

    Public Shared BookingActivityDescriptor As BusinessEntityPropertyDescriptor
    Private m_BookingActivity As Boolean
    <BusinessEntityPropertyDescriptor(SqlDbType.Bit)>
    Public Property BookingActivity As Boolean
        Get
            Return Me.m_BookingActivity
        End Get
        Set(value As Boolean)
            If Not Object.Equals(value, Me.m_BookingActivity) Then
                Me.OnPropertyChanging()

                Me.m_BookingActivity = value

                Me.OnPropertyChanged(Service.BookingActivityDescriptor)
            End If
        End Set
    End Property

#End Region

#Region " Service's Client Friendly Name "

    Public Shared ReadOnly ClientFriendlyNameDescriptor As BusinessEntityPropertyDescriptor
    Private m_ClientFriendlyName As String
    ''' <summary>
    ''' Nullable, up to 250 characters per this descriptor, which is what ValidateStringProperty
    ''' receives in the setter.
    ''' </summary>
    <BusinessEntityPropertyDescriptor(SqlDbType.VarChar, MaxLength:=250, IsNullable:=True)>
    <PropertyPermissionToken(PermissionCodeEnum.ContactsAuthoriseClientPortalAccess)>
    Public Property ClientFriendlyName As String
        <DebuggerStepThrough()>
        Get
            Return Me.m_ClientFriendlyName
        End Get
        Set(value As String)
            'Trim leading and trailing spaces from text before assigning to Service's Client Friendly Name
            If Not String.IsNullOrEmpty(value) Then
                ' Trimming happens before the comparison, so assigning "Gas " while the field
                ' holds "Gas" is no change and raises no events. A blank-only value becomes an
                ' empty string, which differs from Nothing and so does count as a change.
                value = value.Trim()
            End If

            'If value has changed the raise events
            If Not String.Equals(value, Me.m_ClientFriendlyName) Then
                Me.OnPropertyChanging()

                'Assign value
                Me.m_ClientFriendlyName = value

                'Validate the Service's Client Friendly Name property
                Me.ValidateStringProperty(ClientFriendlyNameDescriptor, Me.m_ClientFriendlyName)

                ' Raised last, after ValidateStringProperty has set or cleared the error for the
                ' new text, so listeners read an up-to-date error state.
                Me.OnPropertyChanged(ClientFriendlyNameDescriptor)
            End If
        End Set
    End Property

#End Region

#Region " Service's Contact Workflow Status "

    Public Shared ReadOnly ContactWorkflowStatusDescriptor As BusinessEntityPropertyDescriptor
    ''' <summary>
    ''' Stored as ContactWorkflowStatusID. The getter hides the status while IsContactService is
    ''' False, but the field keeps it, so turning the flag back on shows the earlier status again
    ''' without reassignment.
    ''' </summary>
    <BusinessEntityPropertyDescriptor(SqlDbType.UniqueIdentifier, DatabaseColumnName:="ContactWorkflowStatusID", IsNullable:=True)>
    Public Property ContactWorkflowStatus As ContactWorkflowStatus
        <DebuggerStepThrough()>
        Get
            If Not Me.IsContactService Then
                Return Nothing
            End If

            Return Me.m_ContactWorkflowStatus
        End Get
        Set(value As ContactWorkflowStatus)
            ' Compares against the field, not the getter, so a status assigned while
            ' IsContactService is False is still stored and still raises events.
            If Not Object.Equals(value, Me.m_ContactWorkflowStatus) Then
                Me.OnPropertyChanging()

                Me.m_ContactWorkflowStatus = value

                ' Recomputes the required-status error, which is keyed to
                ' ContactWorkflowStatusName rather than to this property.
                Me.ValidateContactWorkflowStatus()

                Me.OnPropertyChanged(ContactWorkflowStatusDescriptor)
                ' The name property is derived from this one, so its change event is raised as
                ' well for bound displays.
                Me.OnPropertyChanged(ContactWorkflowStatusNameDescriptor)
            End If
        End Set
    End Property

    Private WithEvents m_ContactWorkflowStatus As ContactWorkflowStatus

#End Region

#Region " Service's Cost Code "

    Public Shared ReadOnly CostCodeDescriptor As BusinessEntityPropertyDescriptor
    Private m_CostCode As String
    ''' <summary>
    ''' Nullable, up to 20 characters. The setter trims and validates against this descriptor, and
    ''' Validate repeats the check.
    ''' </summary>
    <BusinessEntityPropertyDescriptor(SqlDbType.VarChar, MaxLength:=20, IsNullable:=True)>
    Public Property CostCode As String
        <DebuggerStepThrough()>
        Get
            Return Me.m_CostCode
        End Get
        Set(value As String)
            'Trim leading and trailing spaces from text before assigning to Service's Cost Code
            If Not String.IsNullOrEmpty(value) Then
                value = value.Trim()
            End If

            'If value has changed the raise events
            If Not String.Equals(value, Me.m_CostCode) Then
                Me.OnPropertyChanging()

                'Assign value
                Me.m_CostCode = value

                'Validate the Service's Cost Code property
                Me.ValidateStringProperty(CostCodeDescriptor, Me.m_CostCode)

                Me.OnPropertyChanged(CostCodeDescriptor)
            End If
        End Set
    End Property

#End Region


#Region " Service's Description "

    Public Shared ReadOnly DescriptionDescriptor As BusinessEntityPropertyDescriptor
    Private m_Description As String
    ''' <summary>
    ''' Required NVarChar of up to 250 characters, not marked nullable like the other texts. It also
    ''' serves as the alias, the document container ID and the sort key.
    ''' </summary>
    <BusinessEntityPropertyDescriptor(SqlDbType.NVarChar, MaxLength:=250)>
    Public Property Description As String
        <DebuggerStepThrough()>
        Get
            Return Me.m_Description
        End Get
        Set(value As String)
            'Trim leading and trailing spaces from text before assigning to Service's Description
            If Not String.IsNullOrEmpty(value) Then
                value = value.Trim()
            End If

            'If value has changed the raise events
            If Not String.Equals(value, Me.m_Description) Then
                Me.OnPropertyChanging()

                'Assign value
                Me.m_Description = value

                'Validate the Service's Description property
                Me.ValidateStringProperty(DescriptionDescriptor, Me.m_Description)

                Me.OnPropertyChanged(DescriptionDescriptor)
            End If
        End Set
    End Property

#End Region

#Region " Service's Detailed Description "

    Public Shared ReadOnly DetailedDescriptionDescriptor As BusinessEntityPropertyDescriptor
    Private m_DetailedDescription As String
    ''' <summary>
    ''' Nullable NVarChar of up to 1000 characters, trimmed and validated in the setter like the
    ''' other text properties.
    ''' </summary>
    <BusinessEntityPropertyDescriptor(SqlDbType.NVarChar, MaxLength:=1000, IsNullable:=True)>
    <PropertyPermissionToken(PermissionCodeEnum.ContactsAuthoriseClientPortalAccess)>
    Public Property DetailedDescription As String
        <DebuggerStepThrough()>
        Get
            Return Me.m_DetailedDescription
        End Get
        Set(value As String)
            'Trim leading and trailing spaces from text before assigning to Service's Detailed Description
            If Not String.IsNullOrEmpty(value) Then
                value = value.Trim()
            End If

            'If value has changed the raise events
            If Not String.Equals(value, Me.m_DetailedDescription) Then
                Me.OnPropertyChanging()

                'Assign value
                Me.m_DetailedDescription = value

                'Validate the Service's Detailed Description property
                Me.ValidateStringProperty(DetailedDescriptionDescriptor, Me.m_DetailedDescription)

                Me.OnPropertyChanged(DetailedDescriptionDescriptor)
            End If
        End Set
    End Property

#End Region


#Region " Exclude From Baseline "

    Public Shared ReadOnly ExcludeFromBaselineDescriptor As BusinessEntityPropertyDescriptor

    Private m_ExcludeFromBaseline As Boolean

    <BusinessEntityPropertyDescriptor(SqlDbType.Bit)>
    Public Property ExcludeFromBaseline As Boolean
        Get
            Return Me.m_ExcludeFromBaseline
        End Get
        Set(value As Boolean)
            If Not Object.Equals(value, Me.m_ExcludeFromBaseline) Then
                Me.OnPropertyChanging

                Me.m_ExcludeFromBaseline = value

                Me.OnPropertyChanged(ExcludeFromBaselineDescriptor)
            End If
        End Set
    End Property

#End Region

#Region " Free Text Override "

    Public Shared ReadOnly FreeTextOverrideDescriptor As BusinessEntityPropertyDescriptor
    Private m_FreeTextOverride As Boolean
    <BusinessEntityPropertyDescriptor(SqlDbType.Bit)>
    Public Property FreeTextOverride As Boolean
        <DebuggerStepThrough()>
        Get
            Return Me.m_FreeTextOverride
        End Get
        Set(value As Boolean)
            If Not Object.Equals(value, Me.m_FreeTextOverride) Then
                Me.OnPropertyChanging()

                Me.m_FreeTextOverride = value

                Me.OnPropertyChanged(FreeTextOverrideDescriptor)
            End If
        End Set
    End Property

#End Region

#Region " Is Contact Service "

    Public Shared ReadOnly IsContactServiceDescriptor As BusinessEntityPropertyDescriptor
    ''' <summary>
    ''' Defaults to False, so a new Service needs no contact status until this flag is set.
    ''' </summary>
    Private m_IsContactService As Boolean
    <BusinessEntityPropertyDescriptor(SqlDbType.Bit)>
    Public Property IsContactService() As Boolean
        <DebuggerStepThrough()>
        Get
            Return Me.m_IsContactService
        End Get
        Set(value As Boolean)
            If Not Object.Equals(value, Me.m_IsContactService) Then
                Me.OnPropertyChanging()

                Me.m_IsContactService = value

                ' Runs before the events so the contact error is already right when listeners
                ' react. Turning the flag on with no status sets "Service must have a Contact
                ' Workflow Status."; turning it off clears that error.
                Me.ValidateContactWorkflowStatus()

                Me.OnPropertyChanged(IsContactServiceDescriptor)
                ' The contact status getter depends on this flag, so its change events are raised
                ' here too. The contact status error is recalculated above, as well as by the
                ' ContactWorkflowStatus setter and by Validate.
                Me.OnPropertyChanged(Service.ContactWorkflowStatusDescriptor)
                Me.OnPropertyChanged(Service.ContactWorkflowStatusNameDescriptor)
            End If
        End Set
    End Property

#End Region


#Region " Is Job Service "

    Public Shared ReadOnly IsJobServiceDescriptor As BusinessEntityPropertyDescriptor
    ''' <summary>
    ''' Defaults to True, so a freshly created Service has a job workflow status error from its
    ''' first validation until WorkflowStatus is assigned.
    ''' </summary>
    Private m_IsJobService As Boolean = True
    <BusinessEntityPropertyDescriptor(SqlDbType.Bit)>
    Public Property IsJobService() As Boolean
        <DebuggerStepThrough()>
        Get
            Return Me.m_IsJobService
        End Get
        Set(value As Boolean)
            If Not Object.Equals(value, Me.m_IsJobService) Then
                Me.OnPropertyChanging()

                Me.m_IsJobService = value

                ' Keeps the job status error in step with the flag; with IsJobService False the
                ' error is cleared whatever status is stored.
                Me.ValidateJobWorkflowStatus()

                Me.OnPropertyChanged(IsJobServiceDescriptor)
                ' WorkflowStatus and its name read differently once this flag changes, so their
                ' change events are raised here even though neither was assigned.
                Me.OnPropertyChanged(Service.WorkflowStatusDescriptor)
                Me.OnPropertyChanged(Service.WorkflowStatusNameDescriptor)
            End If
        End Set
    End Property

#End Region

#Region " Is Job Variation Service "

    Public Shared ReadOnly IsJobVariationServiceDescriptor As BusinessEntityPropertyDescriptor
    ''' <summary>
    ''' Defaults to True. Unlike the job and contact flags it gates no status property; it only
    ''' feeds the JobVariation filter in Load.
    ''' </summary>
    Private m_IsJobVariationService As Boolean = True
    <BusinessEntityPropertyDescriptor(SqlDbType.Bit)>
    Public Property IsJobVariationService() As Boolean
        <DebuggerStepThrough()>
        Get
            Return Me.m_IsJobVariationService
        End Get
        Set(value As Boolean)
            If Not Object.Equals(value, Me.m_IsJobVariationService) Then
                Me.OnPropertyChanging()

                Me.m_IsJobVariationService = value

                Me.OnPropertyChanged(IsJobVariationServiceDescriptor)
            End If
        End Set
    End Property

#End Region


#Region " Service's Service Provider Required "

    Public Shared ReadOnly ServiceProviderRequiredDescriptor As BusinessEntityPropertyDescriptor
    Private m_ServiceProviderRequired As Boolean
    <BusinessEntityPropertyDescriptor(SqlDbType.Bit)>
    Public Property ServiceProviderRequired As Boolean
        Get
            Return Me.m_ServiceProviderRequired
        End Get
        Set(value As Boolean)
            If Not Object.Equals(value, Me.m_ServiceProviderRequired) Then
                Me.OnPropertyChanging()

                Me.m_ServiceProviderRequired = value

                Me.OnPropertyChanged(Service.ServiceProviderRequiredDescriptor)
            End If
        End Set
    End Property

#End Region

#Region " Service's Start Date Required "

    Public Shared ReadOnly StartDateRequiredDescriptor As BusinessEntityPropertyDescriptor
    Private m_StartDateRequired As Boolean
    <BusinessEntityPropertyDescriptor(SqlDbType.Bit)>
    Public Property StartDateRequired As Boolean
        Get
            Return Me.m_StartDateRequired
        End Get
        Set(value As Boolean)
            If Not Object.Equals(value, Me.m_StartDateRequired) Then
                Me.OnPropertyChanging()

                Me.m_StartDateRequired = value

                Me.OnPropertyChanged(Service.StartDateRequiredDescriptor)
            End If
        End Set
    End Property

#End Region

#Region " Service's System Code "

    Public Shared ReadOnly SystemCodeDescriptor As BusinessEntityPropertyDescriptor
    Private m_SystemCode As String
    ''' <summary>
    ''' Read-only with no setter; only the load builder fills it, by writing the field. A non-empty
    ''' value makes IsSystemType True, which locks the Service in IsBusinessRuleCompliant.
    ''' </summary>
    <BusinessEntityPropertyDescriptor(SqlDbType.VarChar)>
    Public ReadOnly Property SystemCode As String
        Get
            Return Me.m_SystemCode
        End Get
    End Property

#End Region

#Region " Service's Estimated Time "

    Public Shared ReadOnly EstimatedTimeDescriptor As BusinessEntityPropertyDescriptor
    Private m_EstimatedTime As Decimal?
    ''' <summary>
    ''' Nullable decimal whose descriptor declares precision 10, scale 2 and a range of 0 to 1000.
    ''' Both the setter and Validate pass that descriptor to ValidateDecimalProperty.
    ''' </summary>
    <BusinessEntityPropertyDescriptor(SqlDbType.Decimal, IsNullable:=True, Precision:=10, Scale:=2, MinDecimalValue:=0, MaxDecimalValue:=1000)>
    Public Property EstimatedTime As Decimal?
        Get
            Return Me.m_EstimatedTime
        End Get
        Set(value As Decimal?)
            ' Nothing compared with Nothing counts as equal here, so clearing an already empty
            ' time raises no events.
            If Not Object.Equals(Me.m_EstimatedTime, value) Then
                Me.OnPropertyChanging()

                Me.m_EstimatedTime = value

                Me.ValidateDecimalProperty(Service.EstimatedTimeDescriptor, Me.EstimatedTime)

                Me.OnPropertyChanged(EstimatedTimeDescriptor)
            End If
        End Set
    End Property

#End Region

#Region " Service's Service Type "

    Public Shared ReadOnly TypeDescriptor As BusinessEntityPropertyDescriptor
    ''' <summary>
    ''' Stored as ServiceTypeID and not nullable in its descriptor. GetSaveBuilder reads
    ''' Type.PrimaryKey directly, so a Service must have a type before it is saved.
    ''' </summary>
    <BusinessEntityPropertyDescriptor(SqlDbType.UniqueIdentifier, DatabaseColumnName:="ServiceTypeID", FriendlyName:="Service Type")>
    Public Property Type As ServiceType
        <DebuggerStepThrough()>
        Get
            Return Me.m_ServiceType
        End Get
        Set(value As ServiceType)
            'If the ServiceType is being assigned to Nothing then throw an exception as a Service can only have a Type
            If Me.m_ServiceType IsNot Nothing And value Is Nothing Then
                ' Reached only when a type already held would be cleared. A Service whose type is
                ' still Nothing can be assigned Nothing again without error, and the loader
                ' bypasses this setter by writing m_ServiceType.
                Throw New ArgumentNullException("Cannot set a Service's ServiceType to Nothing.")
            End If

            If Not Object.Equals(value, Me.m_ServiceType) Then
                Me.OnPropertyChanging()

                Me.m_ServiceType = value

                Me.OnPropertyChanged(TypeDescriptor)
                ' TypeDescription reads through Type, so its change event follows.
                Me.OnPropertyChanged(TypeDescriptionDescriptor)
            End If
        End Set
    End Property

    Private WithEvents m_ServiceType As ServiceType

#End Region

#Region " Service's Workflow Status "

    Public Shared ReadOnly WorkflowStatusDescriptor As BusinessEntityPropertyDescriptor
    ''' <summary>
    ''' Stored as WorkflowStatusID. As with the contact status, the getter returns Nothing while
    ''' IsJobService is False but the field keeps the status; GetSaveBuilder saves through the
    ''' getter and so writes NULL in that case.
    ''' </summary>
    <BusinessEntityPropertyDescriptor(SqlDbType.UniqueIdentifier, DatabaseColumnName:="WorkflowStatusID", IsNullable:=True)>
    Public Property WorkflowStatus As JobWorkflowStatus
        <DebuggerStepThrough()>
        Get
            If Not Me.IsJobService Then
                Return Nothing
            End If

            Return Me.m_WorkflowStatus
        End Get
        Set(value As JobWorkflowStatus)
            If Not Object.Equals(value, Me.m_WorkflowStatus) Then
                Me.OnPropertyChanging()

                Me.m_WorkflowStatus = value

                Me.ValidateJobWorkflowStatus()

                Me.OnPropertyChanged(Service.WorkflowStatusDescriptor)
                Me.OnPropertyChanged(Service.WorkflowStatusNameDescriptor)
            End If
        End Set
    End Property

    Private WithEvents m_WorkflowStatus As JobWorkflowStatus

#End Region

#Region " Inspection Template "

    Public Shared ReadOnly InspectionTemplateDescriptor As BusinessEntityPropertyDescriptor
    Private WithEvents m_InspectionTemplate As Inspections.InspectionTemplate

    ''' <summary>
    ''' Optional reference saved as InspectionTemplateID. Unlike the workflow statuses, no flag
    ''' hides it and no validation requires it.
    ''' </summary>
    <BusinessEntityPropertyDescriptor(SqlDbType.UniqueIdentifier,
                                        DatabaseColumnName:="InspectionTemplateID",
                                        IsNullable:=True)>
    Public Property InspectionTemplate As Inspections.InspectionTemplate
        Get
            Return Me.m_InspectionTemplate
        End Get
        Set(value As Inspections.InspectionTemplate)
            If Not Object.Equals(value, Me.m_InspectionTemplate) Then
                Me.OnPropertyChanging()

                Me.m_InspectionTemplate = value

                Me.OnPropertyChanged(Service.InspectionTemplateDescriptor)
                ' InspectionTemplateName reads through this property, so both change events are
                ' raised together.
                Me.OnPropertyChanged(Service.InspectionTemplateNameDescriptor)
            End If
        End Set
    End Property

#End Region

#Region " CarbonCopyable "

    ''' <summary>Defines the property descriptor for the CarbonCopyable property</summary>
    Public Shared ReadOnly CarbonCopyableDescriptor As BusinessEntityPropertyDescriptor

    ''' <summary>Defines the backing field for the CarbonCopyable property</summary>
    Private m_CarbonCopyable As Boolean

    ''' <summary>Indicates if Service can be copied during a carbon copy request</summary>
    <BusinessEntityPropertyDescriptor(SqlDbType.Bit, DatabaseColumnName:="CarbonCopyable", IsNullable:=False)>
    Public Property CarbonCopyable As Boolean
        Get
            Return Me.m_CarbonCopyable
        End Get
        Set(value As Boolean)
            If Not Object.Equals(value, Me.m_CarbonCopyable) Then
                Me.OnPropertyChanging()
                Me.m_CarbonCopyable = value
                Me.OnPropertyChanged(Service.CarbonCopyableDescriptor)
            End If
        End Set
    End Property

#End Region

#Region " Questions "

    ''' <summary>
    ''' Collection of Questions for Service
    ''' </summary>
    Public Shared ReadOnly QuestionsDescriptor As BusinessEntityPropertyDescriptor

    ''' <summary>
    ''' Read-only reference to a collection created with the entity. Its ListChanged events drive
    ''' the Questions error through m_Questions_ListChanged, and HasErrors and Validate both consult
    ''' it.
    ''' </summary>
    <BusinessEntityPropertyDescriptor(FriendlyName:="Service Questions")>
    Public ReadOnly Property Questions As ServiceQuestionCollection
        <DebuggerStepThrough()>
        Get
            Return Me.m_Questions
        End Get
    End Property

    ''' <summary>
    ''' Created eagerly, unlike m_Documents, so Questions is never Nothing and the save, cancel and
    ''' end hooks call it without a null check.
    ''' </summary>
    Private WithEvents m_Questions As New ServiceQuestionCollection

#End Region

    Public Shared ReadOnly ContactWorkflowStatusNameDescriptor As BusinessEntityPropertyDescriptor

    ''' <summary>
    ''' Reads through the ContactWorkflowStatus getter, so it returns an empty string both when no
    ''' status is stored and when IsContactService is False. The required-status error is attached
    ''' to this descriptor.
    ''' </summary>
    <BusinessEntityPropertyDescriptor>
    Public ReadOnly Property ContactWorkflowStatusName() As String
        <DebuggerStepThrough()>
        Get
            If Me.ContactWorkflowStatus IsNot Nothing Then
                Return Me.ContactWorkflowStatus.Name
            End If

            Return String.Empty
        End Get
    End Property

    Public Shared ReadOnly TypeDescriptionDescriptor As BusinessEntityPropertyDescriptor

    ''' <summary>
    ''' Empty string while Type is Nothing, otherwise the type's Description.
    ''' </summary>
    <BusinessEntityPropertyDescriptor>
    Public ReadOnly Property TypeDescription As String
        <DebuggerStepThrough()>
        Get
            If Me.Type IsNot Nothing Then
                Return Me.Type.Description
            End If

            Return String.Empty
        End Get
    End Property

    Public Shared ReadOnly WorkflowStatusNameDescriptor As BusinessEntityPropertyDescriptor

    ''' <summary>
    ''' Empty when IsJobService is False or no status is stored; the job status error is kept on
    ''' this descriptor.
    ''' </summary>
    <BusinessEntityPropertyDescriptor>
    Public ReadOnly Property WorkflowStatusName() As String
        <DebuggerStepThrough()>
        Get
            If Me.WorkflowStatus IsNot Nothing Then
                Return Me.WorkflowStatus.Name
            End If

            Return String.Empty
        End Get
    End Property

    Public Shared ReadOnly InspectionTemplateNameDescriptor As BusinessEntityPropertyDescriptor

    <BusinessEntityPropertyDescriptor>
    Public ReadOnly Property InspectionTemplateName() As String
        <DebuggerStepThrough()>
        Get
            If Me.InspectionTemplate IsNot Nothing Then
                Return Me.InspectionTemplate.Name
            End If

            Return String.Empty
        End Get
    End Property


#End Region

#Region " Load "

    ''' <summary>
    ''' Uses default options: all active states, no ID, type or workflow filter, and attachment
    ''' indicators on.
    ''' </summary>
    Public Shared Function Load(sqlConn As SqlConnection,
                                Optional sqlTrans As SqlTransaction = Nothing) As List(Of Service)
        Return Service.Load(New ServiceLoadOptions, sqlConn, sqlTrans)
    End Function

    ''' <summary>
    ''' Builds the query in two stages. A pre-load batch fills a table variable with the IDs that
    ''' pass the chosen filters. The Service loader and the question loader then each inner join to
    ''' it, so both read the same set of Services.
    ''' </summary>
    Public Shared Function Load(loadOptions As ServiceLoadOptions,
                                sqlConn As SqlConnection,
                                Optional sqlTrans As SqlTransaction = Nothing) As List(Of Service)

        ' Keyed by ServiceID and filled as each Service row is read; the question loader receives
        ' it so each question can be attached to its parent Service.
        Dim tempServiceList As New Concurrent.ConcurrentDictionary(Of Guid, Service)
        Dim sqlLoadBuilder = Service.GetLoadBuilder(Of Service)(sqlConn, sqlTrans)
        Dim sbSqlFilteredServices As New StringBuilder(256)
        With sbSqlFilteredServices
            ' The table variable's only column reuses the ServiceID column name, which the later
            ' join clauses rely on.
            .AppendFormat("DECLARE @FilteredServices TABLE ({0} uniqueidentifier NOT NULL)", ServiceIDDescriptor.DatabaseColumnName).AppendLine()
            .AppendFormat("INSERT @FilteredServices").AppendLine()
            .AppendFormat("SELECT {0}", ServiceIDDescriptor.DatabaseColumnName).AppendLine()
            .AppendFormat("FROM   {0}", SERVICE_DATABASE_TABLE).AppendLine()
            ' (1 = 1) lets every optional filter below begin with AND, whatever combination is
            ' chosen; with no options set, the table receives every Service ID.
            .AppendFormat("WHERE  (1 = 1) ").AppendLine()

            'If a specific Service ID (UUID) was provided then set where clause to specific Service
            If loadOptions.ServiceID.HasValue Then
                .AppendFormat("         AND {0} = @{0}", Service.ServiceIDDescriptor.DatabaseColumnName).AppendLine()
                ' Parameter names are "@" plus the column name, matching the placeholder that
                ' AppendFormat writes from the same name.
                sqlLoadBuilder.PreLoadQueryBuilder.AddParameter("@" & Service.ServiceIDDescriptor.DatabaseColumnName, loadOptions.ServiceID.Value)
            End If

            If loadOptions.ServiceType IsNot Nothing Then
                .AppendFormat("         AND {0} = @{0}", Service.TypeDescriptor.DatabaseColumnName).AppendLine()
                sqlLoadBuilder.PreLoadQueryBuilder.AddParameter("@" & Service.TypeDescriptor.DatabaseColumnName, loadOptions.ServiceType.PrimaryKey)
            End If

            'If requested to load a service based on its active status then apply the active state filter
            If loadOptions.ActiveStatus <> ActiveStateEnum.All Then
                .AppendFormat("         AND {0} = @{0}", Service.ActiveDescriptor.DatabaseColumnName).AppendLine()
                ' Active gives a True parameter, and any status other than All and Active gives
                ' False, selecting rows whose Active bit is 0.
                sqlLoadBuilder.PreLoadQueryBuilder.AddParameter("@" & Service.ActiveDescriptor.DatabaseColumnName, loadOptions.ActiveStatus = ActiveStateEnum.Active)
            End If

            'If requested to perform load for a specific workflow type
            If loadOptions.WorkflowType = Workflow.WorkflowTypeEnum.Job Then
                ' WorkflowType is nullable; when it is unset none of these comparisons is True and
                ' no flag filter is added. Each type filters on its own bit, so a Service flagged
                ' for both job and contact appears under either choice.
                .AppendFormat("         AND {0} = 1", Service.IsJobServiceDescriptor.DatabaseColumnName).AppendLine()
            ElseIf loadOptions.WorkflowType = Workflow.WorkflowTypeEnum.JobVariation Then
                .AppendFormat("         AND {0} = 1", Service.IsJobVariationServiceDescriptor.DatabaseColumnName).AppendLine()
            ElseIf loadOptions.WorkflowType = Workflow.WorkflowTypeEnum.Contact Then
                .AppendFormat("         AND {0} = 1", Service.IsContactServiceDescriptor.DatabaseColumnName).AppendLine()
            End If
        End With

        ' The filter batch is added as a pre-load query so that @FilteredServices is declared and
        ' filled before the join below refers to it.
        sqlLoadBuilder.PreLoadQueryBuilder.AddQuery(sbSqlFilteredServices.ToString)
        ' Restricts the main select to the filtered IDs by joining the table variable on ServiceID
        ' against the load builder's table alias.
        sqlLoadBuilder.DatabaseTableJoinQuery = String.Format("INNER JOIN @FilteredServices fs ON fs.{0} = {1}.{0}", Service.ServiceIDDescriptor.DatabaseColumnName, sqlLoadBuilder.DatabaseTableAlias)

        'Add a Load Builder component for the Service.ServiceID field
        sqlLoadBuilder.AddColumn(Of Guid, Service)(Service.ServiceIDDescriptor, Sub(s, valueFromDatabase) tempServiceList.TryAdd(valueFromDatabase, s))

        'Add ServiceQuestion load docking point
        With sqlLoadBuilder.AddLoadBuilder(ServiceQuestion.GetLoadBuilder(tempServiceList))

            ' Questions are joined on their own Service column rather than on their key, so only
            ' questions that belong to the filtered Services are read.
            .DatabaseTableJoinQuery = String.Format(
                "INNER JOIN @FilteredServices fs ON fs.{0} = {1}.{2}",
                Service.ServiceIDDescriptor.DatabaseColumnName,
                .DatabaseTableAlias,
                ServiceQuestion.ServiceDescriptor.DatabaseColumnName)
        End With

        ' Runs the assembled builder, nested question loader included, on the given connection and
        ' transaction and returns the Services it built.
        Dim serviceList As List(Of Service) = sqlLoadBuilder.Load(sqlConn, sqlTrans)

        'If requested then load the Service's Attachments indicator
        If loadOptions.LoadAttachmentsIndicator Then
            ' Computes the documents flag for all loaded Services in one call and writes
            ' m_HasDocuments directly, so a later HasDocuments read skips its own query. With this
            ' option False the flag stays unset and is loaded on first read.
            IDocumentContainerExtensions.CalculateIfContainersHasDocuments(serviceList, sqlConn, sqlTrans).ToList().
                ForEach(Sub(x) x.Item1.m_HasDocuments = x.Item2)
        End If

        Return serviceList

    End Function

#End Region

#Region " Save "


    ''' <summary>
    ''' Cascades a delete: questions are emptied and saved, then documents are loaded, emptied and
    ''' saved, and only then does the base delete the Service's own row. The returned count sums all
    ''' three steps.
    ''' </summary>
    Protected Overrides Function SaveDeleted(sqlConn As SqlConnection,
                                             Optional sqlTrans As SqlTransaction = Nothing) As Integer
        Dim recordsAffected = 0

        'Cascade Delete to related child objects

#Region " Service Questions "

        ' Emptying the collection first makes the following Save persist the questions' removal
        ' before the parent row goes.
        Me.Questions.RemoveAll()
        recordsAffected += OnSiteBusinessEntityBaseWithSavePattern.Save(Of ServiceQuestion)(Me.Questions, sqlConn, sqlTrans)

#End Region

#Region " Documents "

        ' Loading here with the caller's connection and transaction means the Documents getter on
        ' the next line finds them already loaded, rather than loading them through its own
        ' connection.
        EnsureDocumentsAreLateLoaded(sqlConn, sqlTrans)
        Me.Documents.RemoveAll()
        recordsAffected += Document.Save(Me, sqlConn, sqlTrans)

#End Region

        Return recordsAffected + MyBase.SaveDeleted(sqlConn, sqlTrans)
    End Function

    ''' <summary>
    ''' Saves the base's dependencies first and adds each step's affected-row count to the total it
    ''' returns.
    ''' </summary>
    Protected Overrides Function SaveDependencies(sqlConn As SqlConnection, Optional sqlTrans As SqlTransaction = Nothing) As Integer

        Dim recordsAffected As Integer = MyBase.SaveDependencies(sqlConn, sqlTrans)

        'Save all child Service Questions
        recordsAffected += OnSiteBusinessEntityBaseWithSavePattern.Save(Me.Questions, sqlConn, sqlTrans)

        'If the Documents collection has been instantiated then save them as well.
        If Me.m_Documents IsNot Nothing Then
            recordsAffected += Document.Save(Me, sqlConn, sqlTrans)
        End If

        Return recordsAffected

    End Function


    ''' <summary>
    ''' Checks if a service is being used anywhere
    ''' </summary>
    ''' <param name="sqlConn"></param>
    ''' <param name="sqlTrans"></param>
    ''' <returns></returns>
    ''' <remarks>Should be checking and added to the list 
    '''  -WorkflowTemplateActivity
    '''  -JobActivity
    '''  -ClientActivity
    '''  -PersonActivity
    '''  -ReportWorkflowColumnService
    '''  ReportFilterItem
    '''  -DocumentTemplateExcelCell
    '''  -DocumentTemplateOutlookBookmark
    '''  -DocumentTemplateWordBookmark
    '''  -JobDatabuildClaimStage
    '''  -WhiteboardMilestoneSetItem
    '''  HiaContractsOnlineMapping</remarks>
    Public Function IsUsed(sqlConn As SqlConnection,
                           Optional sqlTrans As SqlTransaction = Nothing) As Boolean

        ' Checks stop at the first table that holds this Service's ID, so their order only changes
        ' how many queries run. False means none of the listed columns refer to it.
        If Me.DependencyInTable(sqlConn, sqlTrans, "WorkflowTemplateActivity", Activity.ServiceDescriptor.DatabaseColumnName) Then Return True

        If Me.DependencyInTable(sqlConn, sqlTrans, "JobActivity", Activity.ServiceDescriptor.DatabaseColumnName) Then Return True
        If Me.DependencyInTable(sqlConn, sqlTrans, "PersonActivity", Activity.ServiceDescriptor.DatabaseColumnName) Then Return True
        If Me.DependencyInTable(sqlConn, sqlTrans, "ClientActivity", Activity.ServiceDescriptor.DatabaseColumnName) Then Return True

        If Me.DependencyInTable(sqlConn, sqlTrans, "ReportWorkflowColumnService", ExecutiveReportColumnCustom.ServicesDescriptor.DatabaseColumnName) Then Return True
        If Me.DependencyInTable(sqlConn, sqlTrans, "CustomControlService", CustomControl.ServiceReferenceCollectionDescriptor.DatabaseColumnName) Then Return True
        If Me.DependencyInTable(sqlConn, sqlTrans, "ReportFilterItem", ExecutiveReportFilterItem.ServiceDescriptor.DatabaseColumnName) Then Return True
        If Me.DependencyInTable(sqlConn, sqlTrans, "DocumentTemplateExcelCell", DocumentTemplateReference.ReferenceServiceDescriptor.DatabaseColumnName) Then Return True
        If Me.DependencyInTable(sqlConn, sqlTrans, "DocumentTemplateOutlookBookmark", DocumentTemplateReference.ReferenceServiceDescriptor.DatabaseColumnName) Then Return True
        If Me.DependencyInTable(sqlConn, sqlTrans, "DocumentTemplateWordBookmark", DocumentTemplateReference.ReferenceServiceDescriptor.DatabaseColumnName) Then Return True
        ' JobDatabuildClaimStage is checked twice because it refers to a Service through two
        ' separate columns.
        If Me.DependencyInTable(sqlConn, sqlTrans, "JobDatabuildClaimStage", JobDatabuildClaimStage.ClaimStageServiceIDDescriptor.DatabaseColumnName) Then Return True
        If Me.DependencyInTable(sqlConn, sqlTrans, "JobDatabuildClaimStage", JobDatabuildClaimStage.AuthorisationServiceIDDescriptor.DatabaseColumnName) Then Return True
        If Me.DependencyInTable(sqlConn, sqlTrans, "WhiteboardMilestoneSetItem", WhiteboardMilestoneSetItem.ServiceDescriptor.DatabaseColumnName) Then Return True

        If Me.DependencyInTable(sqlConn, sqlTrans, "HiaContractsOnlineMapping", DocumentTemplateReference.ReferenceServiceDescriptor.DatabaseColumnName) Then Return True

        Return False

    End Function

    ''' <summary>
    ''' Looks up this Service's PrimaryKey in the given table and column through the shared base
    ''' helper.
    ''' </summary>
    Private Function DependencyInTable(sqlConn As SqlConnection,
                                       sqlTrans As SqlTransaction,
                                       tableName As String,
                                       fieldName As String) As Boolean

        Return OnSiteBusinessEntityBase.DoesValueOccurInTable(tableName, fieldName, Me.PrimaryKey, sqlConn, sqlTrans)

    End Function


#End Region

#Region " Copy Questions "

    ''' <summary>
    ''' Appends clones of the source's questions to this Service. Top-level questions are taken in
    ''' Sequence order; each is cloned with this Service as owner and no parent, followed by clones
    ''' of its GetChildQuestions results parented to that new clone. Resequence then renumbers the
    ''' combined list.
    ''' </summary>
    Public Sub CopyQuestionsFromService(sourceService As Service)
        ' Returns the cloned parent followed by its cloned children, so children stay right after
        ' their parent. A source with parent A (children A1, A2) and parent B yields A, A1, A2, B.
        Dim getInclusiveListOfChildQuestions = Function(question As ServiceQuestion) As IEnumerable(Of ServiceQuestion)
                                                   Dim clonedQuestion As ServiceQuestion = ServiceQuestion.Clone(question, Me, Nothing)
                                                   Return New ServiceQuestion() {clonedQuestion}.Union(question.GetChildQuestions().Select(Function(q) ServiceQuestion.Clone(q, Me, clonedQuestion)))
                                               End Function

        ' Only questions without a ParentQuestion start a group; child questions are reached
        ' through their parent, so none is copied a second time as a top-level item.
        Me.Questions.AddRange(sourceService.Questions.OrderBy(Function(q) q.Sequence).
                                Where(Function(q) q.ParentQuestion Is Nothing).
                                SelectMany(Function(q) getInclusiveListOfChildQuestions(q)).ToList())
        Me.Questions.Resequence()
    End Sub

#End Region

#Region " Questions Matching Region "

    ''' <summary>
    ''' The filter is deferred: questions are tested against the region only when the result is
    ''' enumerated, so later changes to the collection show up in it.
    ''' </summary>
    Public Function GetQuestionsByRegion(regionToCheck As Region) As IEnumerable(Of ServiceQuestion)
        Return Me.m_Questions.Where(Function(q) q.IsQuestionRelevantToRegion(regionToCheck))
    End Function

#End Region


    ''' <summary>
    ''' True whenever SystemCode holds any text; such Services are refused edits and are reported
    ''' read-only in IsBusinessRuleCompliant.
    ''' </summary>
    Public Function IsSystemType() As Boolean
        Return Not String.IsNullOrEmpty(Me.SystemCode)
    End Function

    ''' <summary>
    ''' Ends loading on the child questions before the base ends it for the Service itself.
    ''' </summary>
    Protected Overrides Sub EndLoadEntityInternal()
        Me.Questions.EndLoadEntities()

        MyBase.EndLoadEntityInternal()
    End Sub

    ''' <summary>
    ''' Cancel and end of save are passed to the questions and to the documents. Documents are
    ''' included only when instantiated, matching SaveDependencies, which saves them only then.
    ''' </summary>
    Protected Overrides Sub CancelSaveEntityInternal()
        Me.Questions.CancelSaveEntities()
        MyBase.CancelSaveEntityInternal()

        If Me.m_Documents IsNot Nothing Then
            Me.m_Documents.CancelSaveEntities()
        End If
    End Sub

    Protected Overrides Sub EndSaveEntityInternal()
        Me.Questions.EndSaveEntities()
        MyBase.EndSaveEntityInternal()

        If Me.m_Documents IsNot Nothing Then
            Me.m_Documents.EndSaveEntities()
        End If
    End Sub

    Protected Overrides ReadOnly Property DatabaseTableName As String
        Get
            Return Service.SERVICE_DATABASE_TABLE
        End Get
    End Property

    ''' <summary>
    ''' Creates the column map for TService and pre-loads each lookup table it needs, so row
    ''' callbacks can turn stored Guids into shared objects by dictionary lookup. A lookup is loaded
    ''' only when TService uses that property, and a caller may pass serviceTypeDict to reuse types
    ''' already in memory.
    ''' </summary>
    Public Shared Function GetLoadBuilder(Of TService As {New, Service})(sqlConn As SqlConnection,
                                                                              Optional sqlTrans As SqlTransaction = Nothing,
                                                                              Optional serviceTypeDict As Dictionary(Of Guid, ServiceType) = Nothing) As SqlLoadBuilderWithContext(Of TService)

        ' A passed-in serviceTypeDict is used as given; all ServiceTypes are read only when none
        ' is passed and the Type property is in use.
        If serviceTypeDict Is Nothing And BusinessEntityBase.IsPropertyUsedInClass(GetType(TService), Service.TypeDescriptor) Then
            serviceTypeDict = ServiceType.Load(sqlConn, sqlTrans).
                    ToDictionary(Function(st) st.PrimaryKey)
        End If

        ' Each lookup is keyed by PrimaryKey so the callbacks below can index it with the Guid
        ' read from the row; a Guid with no entry makes the Dictionary indexer throw
        ' KeyNotFoundException.
        Dim dictJobWorkflowStatuses As Dictionary(Of Guid, JobWorkflowStatus)
        If BusinessEntityBase.IsPropertyUsedInClass(GetType(TService), Service.WorkflowStatusDescriptor) Then
            dictJobWorkflowStatuses = JobWorkflowStatus.Load(sqlConn, sqlTrans).
                ToDictionary(Function(jws) jws.PrimaryKey)
        End If

        Dim dictContactWorkflowStatus As Dictionary(Of Guid, ContactWorkflowStatus)
        If BusinessEntityBase.IsPropertyUsedInClass(GetType(TService), Service.ContactWorkflowStatusDescriptor) Then
            dictContactWorkflowStatus = ContactWorkflowStatus.Load(sqlConn, sqlTrans).
                ToDictionary(Function(cws) cws.PrimaryKey)
        End If

        Dim dictInspectionTemplates As Dictionary(Of Guid, Inspections.InspectionTemplate)
        If BusinessEntityBase.IsPropertyUsedInClass(GetType(TService), Service.InspectionTemplateDescriptor) Then
            dictInspectionTemplates = Inspections.InspectionTemplate.Load(New Inspections.InspectionTemplateLoadOptions(), sqlConn, sqlTrans).
                ToDictionary(Function(it) it.PrimaryKey)
        End If

        'Setup the LoadCriteria for this service.
        With OnSiteBusinessEntityBaseWithSavePattern.GetLoadBuilder3G(Of TService)()
            .DatabaseTable = SERVICE_DATABASE_TABLE

            ' Each row produces a new TService through Activator, and the ServiceID column fills
            ' Element1 of its data key, which PrimaryKey later reads.
            .GetAndSetEntityFactory(Of Guid)(Function() Activator.CreateInstance(Of TService), False).
                 AddDataKeyElement(Service.ServiceIDDescriptor, Sub(dataKey, valueFromDatabase) dataKey.Element1 = valueFromDatabase)

            ' Most columns go through the public setters, so loaded text is trimmed and validated
            ' just as on an edit.
            .AddColumn(Of Boolean, TService)(Service.ActiveDescriptor, Sub(s, valueFromDatabase) s.Active = valueFromDatabase)
            .AddColumn(Of Boolean, TService)(Service.BookingActivityDescriptor, Sub(s, valueFromDatabase) s.BookingActivity = valueFromDatabase)
            .AddColumn(Of Boolean, TService)(Service.CarbonCopyableDescriptor, Sub(s, valueFromDatabase) s.CarbonCopyable = valueFromDatabase)
            .AddColumn(Of String, TService)(Service.ClientFriendlyNameDescriptor, Sub(s, valueFromDatabase) s.ClientFriendlyName = valueFromDatabase)

            ' NULL leaves the status unset; otherwise the Guid is replaced by the shared
            ' ContactWorkflowStatus object from the pre-loaded dictionary.
            .AddColumn(Of Guid?, TService)(Service.ContactWorkflowStatusDescriptor,
                                Sub(s, valueFromDatabase)
                                    If valueFromDatabase.HasValue Then
                                        s.ContactWorkflowStatus = dictContactWorkflowStatus(valueFromDatabase.Value)
                                    End If
                                End Sub)

            .AddColumn(Of String, TService)(Service.CostCodeDescriptor, Sub(s, valueFromDatabase) s.CostCode = valueFromDatabase)
            .AddColumn(Of String, TService)(Service.DescriptionDescriptor, Sub(s, valueFromDatabase) s.Description = valueFromDatabase)
            .AddColumn(Of String, TService)(Service.DetailedDescriptionDescriptor, Sub(s, valueFromDatabase) s.DetailedDescription = valueFromDatabase)
            .AddColumn(Of Boolean, TService)(Service.ExcludeFromBaselineDescriptor, Sub(s, valueFromDatabase) s.ExcludeFromBaseline = valueFromDatabase)
            .AddColumn(Of Boolean, TService)(Service.FreeTextOverrideDescriptor, Sub(s, valueFromDatabase) s.FreeTextOverride = valueFromDatabase)
            .AddColumn(Of Boolean, TService)(Service.IsContactServiceDescriptor, Sub(s, valueFromDatabase) s.IsContactService = valueFromDatabase)
            .AddColumn(Of Boolean, TService)(Service.IsJobServiceDescriptor, Sub(s, valueFromDatabase) s.IsJobService = valueFromDatabase)
            .AddColumn(Of Boolean, TService)(Service.IsJobVariationServiceDescriptor, Sub(s, valueFromDatabase) s.IsJobVariationService = valueFromDatabase)
            .AddColumn(Of Boolean, TService)(Service.ServiceProviderRequiredDescriptor, Sub(s, valueFromDatabase) s.ServiceProviderRequired = valueFromDatabase)
            .AddColumn(Of Boolean, TService)(Service.StartDateRequiredDescriptor, Sub(s, valueFromDatabase) s.StartDateRequired = valueFromDatabase)
            ' SystemCode has no setter, so the field is written directly.
            .AddColumn(Of String, TService)(Service.SystemCodeDescriptor, Sub(s, valueFromDatabase) s.m_SystemCode = valueFromDatabase)

            ' Written to the field, bypassing the setter's null check and events. The column is
            ' not nullable, so each row has a Guid to look up.
            .AddColumn(Of Guid, TService)(Service.TypeDescriptor, Sub(s, valueFromDatabase) s.m_ServiceType = serviceTypeDict(valueFromDatabase))

            .AddColumn(Of Guid?, TService)(Service.WorkflowStatusDescriptor,
                                Sub(s, valueFromDatabase)
                                    If valueFromDatabase.HasValue Then
                                        s.WorkflowStatus = dictJobWorkflowStatuses(valueFromDatabase.Value)
                                    End If
                                End Sub)

            ' Set only when the column is not NULL; otherwise the DocumentDirectoryNumber getter
            ' calculates the number on first use.
            .AddColumn(Of Integer?, TService)(
                Service.DocumentDirectoryNumberDescriptor,
                Sub(s, valueFromDatabase)
                    If valueFromDatabase.HasValue Then
                        s.m_DocumentDirectoryNumber.Value = valueFromDatabase.Value
                    End If
                End Sub)

            ' Written to the field, so the setter's range validation does not run on load;
            ' Validate rechecks it.
            .AddColumn(Of Decimal?, TService)(EstimatedTimeDescriptor, Sub(s, valueFromDatabase) s.m_EstimatedTime = valueFromDatabase)

            .AddColumn(Of Guid?, TService)(Service.InspectionTemplateDescriptor,
                        Sub(s, valueFromDatabase)
                            If valueFromDatabase.HasValue Then
                                s.InspectionTemplate = dictInspectionTemplates(valueFromDatabase.Value)
                            End If
                        End Sub)

            Return .GetSelf()
        End With

    End Function

    ''' <summary>
    ''' Starts from the base builder and adds one column per stored property, with ServiceID flagged
    ''' as the primary key. Values are read through the getters, so statuses hidden by the job and
    ''' contact flags are saved as NULL.
    ''' </summary>
    Protected Overrides Function GetSaveBuilder() As SqlBuilder
        Dim sqlBuilder As SqlBuilder = MyBase.GetSaveBuilder()

        'Add the principal key for the Service class - Service ID
        sqlBuilder.AddColumn(Service.ServiceIDDescriptor, Me.PrimaryKey).IsPrimaryKeyColumn = True

        sqlBuilder.AddColumn(Service.ActiveDescriptor, Me.Active)
        sqlBuilder.AddColumn(Service.BookingActivityDescriptor, Me.BookingActivity)
        sqlBuilder.AddColumn(Service.CarbonCopyableDescriptor, Me.CarbonCopyable)
        sqlBuilder.AddColumn(Service.ClientFriendlyNameDescriptor, Me.ClientFriendlyName)
        ' A missing status becomes Guid.Empty, and SaveGuidEmptyAsNull turns that into NULL. A
        ' Service with IsContactService False and a stored contact status therefore writes NULL,
        ' because the getter hides the status.
        sqlBuilder.AddColumn(Service.ContactWorkflowStatusDescriptor, If(Me.ContactWorkflowStatus Is Nothing, Guid.Empty, Me.ContactWorkflowStatus.PrimaryKey)).SaveGuidEmptyAsNull = True
        sqlBuilder.AddColumn(Service.CostCodeDescriptor, Me.CostCode)
        sqlBuilder.AddColumn(Service.DescriptionDescriptor, Me.Description)
        sqlBuilder.AddColumn(Service.DetailedDescriptionDescriptor, Me.DetailedDescription)
        sqlBuilder.AddColumn(Service.ExcludeFromBaselineDescriptor, Me.ExcludeFromBaseline)
        sqlBuilder.AddColumn(Service.FreeTextOverrideDescriptor, Me.FreeTextOverride)
        sqlBuilder.AddColumn(Service.IsContactServiceDescriptor, Me.IsContactService)
        sqlBuilder.AddColumn(Service.IsJobServiceDescriptor, Me.IsJobService)
        sqlBuilder.AddColumn(Service.IsJobVariationServiceDescriptor, Me.IsJobVariationService)
        sqlBuilder.AddColumn(Service.ServiceProviderRequiredDescriptor, Me.ServiceProviderRequired)
        sqlBuilder.AddColumn(Service.StartDateRequiredDescriptor, Me.StartDateRequired)
        ' Read without a null check, so Type must be set by now; IsBusinessRuleCompliant refuses a
        ' Service with no Type under the null-value check.
        sqlBuilder.AddColumn(Service.TypeDescriptor, Me.Type.PrimaryKey)
        sqlBuilder.AddColumn(Service.WorkflowStatusDescriptor, If(Me.WorkflowStatus Is Nothing, Guid.Empty, Me.WorkflowStatus.PrimaryKey)).SaveGuidEmptyAsNull = True

        sqlBuilder.AddColumn(Service.EstimatedTimeDescriptor, Me.EstimatedTime)
        ' Same Guid.Empty-to-NULL handling as the workflow statuses, with no flag gating it.
        sqlBuilder.AddColumn(Service.InspectionTemplateDescriptor, If(Me.InspectionTemplate Is Nothing, Guid.Empty, Me.InspectionTemplate.PrimaryKey)).SaveGuidEmptyAsNull = True

        Return sqlBuilder.GetSelf()
    End Function

#Region " Validation "

    ''' <summary>
    ''' Reads a shared option and depends on no Service instance.
    ''' </summary>
    Public Shared Function IsClientPortalGatewayEnabled() As Boolean
        Return OnSiteBusinessEntityBase.Options.SynchronisedWithClientPortalGateway
    End Function

    ''' <summary>
    ''' Answers a permission query for the property named in permissionAssister; False means
    ''' refused. The base rules are applied first, and any refusal there stands.
    ''' </summary>
    Protected Overrides Function IsBusinessRuleCompliant(permissionAssister As PermissionAssister) As Boolean
        If MyBase.IsBusinessRuleCompliant(permissionAssister) = False Then
            Return False
        End If

        'Check if we are trying to set the Job Workflow Status or Contact Workflow Status where it does not apply
        If permissionAssister.PermissionRequest.HasFlag(PermissionRequestEnum.CheckIfAttemptToSetDisabledPropertyValue) Then
            'System type Services cannot have any of their values set
            If Me.IsSystemType Then
                Return False

            ElseIf permissionAssister.Name = Me.ContactWorkflowStatusDescriptor.Name And Not Me.IsContactService Then
                ' This and the next three branches disable a status property and its name while
                ' their flag is off. Setting WorkflowStatusName with IsJobService False is
                ' refused; with the flag on, the request falls through to the later checks.
                Return False

            ElseIf permissionAssister.Name = Me.ContactWorkflowStatusNameDescriptor.Name And Not Me.IsContactService Then
                Return False

            ElseIf permissionAssister.Name = Me.WorkflowStatusDescriptor.Name And Not Me.IsJobService Then
                Return False

            ElseIf permissionAssister.Name = Me.WorkflowStatusNameDescriptor.Name And Not Me.IsJobService Then
                Return False
            End If
        End If

        ' When the request checks for null values, a Service without a Type is refused, whichever
        ' property is named.
        If permissionAssister.PermissionRequest.HasFlag(PermissionRequestEnum.CheckIfPropertyValueIsNull) AndAlso Me.Type Is Nothing Then

            Return False

        End If

        ' System Services also report as read-only, so a read-only query for any of their
        ' properties returns False.
        If permissionAssister.PermissionRequest.HasFlag(PermissionRequestEnum.CheckIfPropertyIsReadonly) AndAlso Me.IsSystemType Then

            Return False

        End If

        Return True
    End Function

    ''' <summary>
    ''' Errors in any question make the Service report errors too, even when its own error entries
    ''' are clear.
    ''' </summary>
    Public Overrides ReadOnly Property HasErrors As Boolean
        Get
            If MyBase.HasErrors Then
                Return True
            End If
            If Me.m_Questions.HasErrors Then Return True
            Return False
        End Get
    End Property

    ''' <summary>
    '''      Validates this instance.
    ''' </summary>
    Public Overrides Sub Validate()
        ' Rechecks the stored values that the setters validate, then validates the questions and
        ' records a summary error on the Questions descriptor. With FriendlyName "Service
        ' Questions" the message reads "Service Questions contains an error.", and it is cleared
        ' once none remain.
        MyBase.Validate()

        Me.ValidateStringProperty(Service.CostCodeDescriptor, Me.m_CostCode)
        Me.ValidateStringProperty(Service.DescriptionDescriptor, Me.m_Description)

        Me.ValidateDecimalProperty(Service.EstimatedTimeDescriptor, Me.EstimatedTime)

        Me.Questions.Validate()
        Me.SetError(Service.QuestionsDescriptor, If(Me.Questions.HasErrors, QuestionsDescriptor.FriendlyName & " contains an error.", Nothing))

        ' The status checks run last; each sets or clears its error on the matching name
        ' descriptor.
        Me.ValidateJobWorkflowStatus()
        Me.ValidateContactWorkflowStatus()


    End Sub

    ''' <summary>
    ''' Setting the error to Nothing clears it, so calling this after any relevant change leaves the
    ''' right state. Only a job Service with no status carries the error.
    ''' </summary>
    Private Sub ValidateJobWorkflowStatus()
        Me.SetError(Service.WorkflowStatusNameDescriptor, If(Me.IsJobService And Me.WorkflowStatus Is Nothing, "Service must have a Job Workflow Status.", Nothing))
    End Sub

    ''' <summary>
    ''' Contact counterpart of the job check, keyed to the contact status name. It is called from
    ''' the ContactWorkflowStatus and IsContactService setters as well as from Validate.
    ''' </summary>
    Private Sub ValidateContactWorkflowStatus()
        Me.SetError(Service.ContactWorkflowStatusNameDescriptor, If(Me.IsContactService And Me.ContactWorkflowStatus Is Nothing, "Service must have a Contact Workflow Status.", Nothing))
    End Sub

#End Region

#Region " Comparers "

    ''' <summary>
    ''' The comparer is built once in a Static local and returned on every call. Two Services are
    ''' equal when their PrimaryKeys match, so comparing an unsaved Service fixes its generated
    ''' Guid.
    ''' </summary>
    Public Shared Function GetComparerByServiceID() As CustomisableEqualityComparer(Of Service)
        Static s_EqualityComparerByServiceID As CustomisableEqualityComparer(Of Service) = New CustomisableEqualityComparer(Of Service) With {
            .ValueEqualsFunction = Function(x, y) x.PrimaryKey = y.PrimaryKey,
            .GetHashCodeFunction = Function(obj) obj.PrimaryKey.GetHashCode()}

        Return s_EqualityComparerByServiceID
    End Function

#End Region

    ''' <summary>
    ''' A single shared placeholder whose ID is preset to Guid.Empty, so PrimaryKey returns
    ''' Guid.Empty instead of generating a Guid. Its description is set through the field, skipping
    ''' trimming and validation.
    ''' </summary>
    Public Shared ReadOnly Property EmptyService As Service
        Get
            Static s_EmptyService As Service = New Service() With {.m_Description = "- - - No Service - - -",
                                                                   .m_ServiceID = Guid.Empty}
            Return s_EmptyService
        End Get
    End Property

    ''' <summary>
    ''' Reacts only when the error state flips. A set summary error is cleared once no question has
    ''' errors, and a clear one is set once a question has an error; list changes that leave the
    ''' state unchanged raise nothing.
    ''' </summary>
    Private Sub m_Questions_ListChanged(sender As Object, e As ListChangedEventArgs) Handles m_Questions.ListChanged
        If (Me.HasError(QuestionsDescriptor) And Not Questions.HasErrors) Or (Not Me.HasError(Service.QuestionsDescriptor) And Questions.HasErrors) Then
            Me.SetError(QuestionsDescriptor, If(Questions.HasErrors, QuestionsDescriptor.FriendlyName & " contains an error.", Nothing))
            Me.OnPropertyChanged(QuestionsDescriptor)
        End If
    End Sub

    ''' <summary>
    ''' Caches the sorter by Description, ascending, behind a WeakReference, so it can be collected
    ''' when unused and rebuilt on the next call.
    ''' </summary>
    Public Shared Function GetDescriptionSortingSupporter() As SortingSupporter(Of Service)
        Static s_SortDescription As WeakReference

        If s_SortDescription Is Nothing Then
            ' CompareExchange installs the WeakReference only if the slot is still Nothing, so
            ' concurrent first callers end up sharing one instance.
            Interlocked.CompareExchange(s_SortDescription, New WeakReference(Nothing), Nothing)
        End If

        Dim sortingSupporter As SortingSupporter(Of Service) = CType(s_SortDescription.Target, SortingSupporter(Of Service))

        If sortingSupporter Is Nothing Then
            sortingSupporter = Foundation.SortingSupporter(Of Service).Create(Service.DescriptionDescriptor.Name, ListSortDirection.Ascending)

            ' StoreUnlessCached decides what the weak reference holds, and its result, not
            ' necessarily the sorter just created, is what this call returns.
            sortingSupporter = StoreUnlessCached(s_SortDescription, sortingSupporter)
        End If
        Return sortingSupporter
    End Function

#Region " Document Management Helper Objects "

    ''' <summary>
    ''' Narrows the generic document permissions for one Service; GetPermissionAssister creates a
    ''' new instance on each call.
    ''' </summary>
    Private Class ServiceDocumentPermissionAssister
        Inherits IDocumentContainer.DocumentPermissionAssister

        Private m_ReferencedService As Service

        Public Sub New(referencedService As Service)
            Me.m_ReferencedService = referencedService
        End Sub

        Public Overrides Function IsBusinessRuleCompliant(permissionAssister As PermissionAssister) As Boolean

            If Not MyBase.IsBusinessRuleCompliant(permissionAssister) Then
                Return False
            End If

            If String.Equals(permissionAssister.Name, IDocumentContainer.DocumentPermissionAssister.s_DocumentTemplate_GenerateDocumentDescriptor.Name) Then
                'The generate document functionality is only possible for a DocumentTemplate's.  Hence => Not possible for the DocumentTemplate's container.
                Return False
            End If

            'Defect Service is a hidden database entity for administrative use only.
            If String.Equals(Me.m_ReferencedService.SystemCode, DEFECT_SERVICE_SYSTEM_CODE) Then Return False

            ' Reached only when the base allows the request, the request is not document
            ' generation, and the Service is not the Defect Service.
            Return True

        End Function

    End Class

    ''' <summary>
    ''' Filters for Load. Each filter starts unset or at All, so a new instance loads every Service
    ''' together with its attachment indicator.
    ''' </summary>
    Public Class ServiceLoadOptions

        ''' <summary>
        ''' If set then the Service loading process will load a specific Service only.
        ''' </summary>
        Public Property ServiceID As Guid?
        Public Property ServiceType As ServiceType

        Public Property ActiveStatus As ActiveStateEnum = ActiveStateEnum.All


        ''' <summary>
        ''' Determines what (if any) LoadAttachmentIndicators are populated.  Since it can be VERY slow, in some scenarios, it can be selectively triggered (True) or ignored (False)
        ''' </summary>
        ''' <remarks>Default = True</remarks>
        Public Property LoadAttachmentsIndicator As Boolean = True

        ''' <summary>
        ''' Nullable; Nothing, or any type other than Job, JobVariation or Contact, adds no workflow
        ''' filter in Load.
        ''' </summary>
        Public Property WorkflowType As Workflow.WorkflowTypeEnum?

    End Class

#End Region

#Region " Document Centric Things "

    Public Shared ReadOnly HasDocumentsDescriptor As BusinessEntityPropertyDescriptor
    ''' <summary>
    ''' Nothing until computed, either by Load when attachment indicators are requested or by
    ''' EnsureHasDocumentsFlagIsLateLoaded. It is not consulted once the documents collection
    ''' exists.
    ''' </summary>
    Private m_HasDocuments As Boolean?

    Public Shared ReadOnly DocumentsDescriptor As BusinessEntityPropertyDescriptor
    ''' <summary>
    ''' Nothing until first requested; whether it exists decides if the save, cancel and end hooks
    ''' touch documents at all.
    ''' </summary>
    Private m_Documents As ServiceDocumentCollection

    Public Shared ReadOnly DocumentDirectoryNumberDescriptor As BusinessEntityPropertyDescriptor
    ''' <summary>
    ''' Tracks through IsSet whether a number is known; filled from the loaded column or computed by
    ''' the getter on first read.
    ''' </summary>
    Private m_DocumentDirectoryNumber As New WriteOnce(Of Integer)

    ''' <summary>
    ''' Passed with the directory number to Document.CalculateDocumentContainerDirectory to form
    ''' this Service's document folder.
    ''' </summary>
    Public Const DOCUMENT_CONTAINER_PREFIX As String = "Ser"

    ''' <summary>
    ''' Uses the loaded collection when it exists, so added or removed documents show at once.
    ''' Otherwise it falls back to the cached flag, querying the database once if the flag is still
    ''' unset.
    ''' </summary>
    <BusinessEntityPropertyDescriptor>
    Public ReadOnly Property HasDocuments As Boolean
        Get
            If Me.IsDocumentsInstantiated() Then
                Return Me.Documents.Any()
            Else
                Me.EnsureHasDocumentsFlagIsLateLoaded()
                Return Me.m_HasDocuments.Value
            End If
        End Get
    End Property

    ''' <summary>
    ''' Loads the documents on first access, then returns the collection the late-load helper
    ''' filled.
    ''' </summary>
    Public ReadOnly Property Documents As DocumentCollection_Base Implements IDocumentContainer.Documents
        Get
            Me.EnsureDocumentsAreLateLoaded()
            Return Me.m_Documents
        End Get
    End Property

    Public ReadOnly Property DocumentContainerDescription As String Implements IDocumentContainer.DocumentContainerDescription
        Get
            Return "Documents for Service [" & Me.Description & "]"
        End Get
    End Property

    Public ReadOnly Property DocumentContainerId As String Implements IDocumentContainer.DocumentContainerId
        Get
            ' The Description doubles as the container ID, so the ID changes whenever Description
            ' is edited.
            Return Me.Description
        End Get
    End Property

    Public ReadOnly Property DocumentContainerPrimaryKeyName As String Implements IDocumentContainer.DocumentContainerPrimaryKeyName
        Get
            Return Service.ServiceIDDescriptor.DatabaseColumnName
        End Get
    End Property

    Public ReadOnly Property DocumentContainerPrefix As String Implements IDocumentContainer.DocumentContainerPrefix
        Get
            Return DOCUMENT_CONTAINER_PREFIX
        End Get
    End Property

    Public ReadOnly Property DocumentReferenceTable As String Implements IDocumentContainer.DocumentReferenceTable
        Get
            Return "ServiceDocument"
        End Get
    End Property

    ''' <summary>
    ''' When no number was loaded, a new connection is opened just for the calculation and closed at
    ''' once; the result is then kept for every later read.
    ''' </summary>
    <BusinessEntityPropertyDescriptor(SqlDbType.Int, IsNullable:=True, EditableOffline:=True)>
    Private ReadOnly Property DocumentDirectoryNumber As Integer Implements IRootDocumentContainer.DocumentDirectoryNumber
        Get
            If Not Me.m_DocumentDirectoryNumber.IsSet Then
                Using sqlConn As SqlConnection = OnSiteBusinessEntityBase.Connectivity.GetSqlConnection()
                    sqlConn.Open()
                    Me.m_DocumentDirectoryNumber.Value = IRootDocumentContainerExtensions.CalculateDocumentDirectoryNumber(Me, False, sqlConn)
                End Using
            End If

            Return Me.m_DocumentDirectoryNumber.Value
        End Get
    End Property

    Public Function IsDocumentsInstantiated() As Boolean Implements IDocumentContainer.IsDocumentsInstantiated
        Return Me.m_Documents IsNot Nothing
    End Function

    Public Function GetPermissionAssister() As IDocumentContainer.DocumentPermissionAssister Implements IDocumentContainer.GetPermissionAssister
        Return New ServiceDocumentPermissionAssister(Me)
    End Function

    Public Sub EnsureDocumentsAreLateLoaded(Optional sqlConn As SqlConnection = Nothing,
                                            Optional sqlTrans As SqlTransaction = Nothing) Implements IDocumentContainer.EnsureDocumentsAreLateLoaded
        LateLoadHelper.EnsureCollectionIsLateLoaded(Of Document, ServiceDocumentCollection, ServiceDocumentCollection)(
            Me,
            Function(conn, tran, token) Document.Load(Me, conn, tran),
            Me.m_Documents,
            Function() New ServiceDocumentCollection(Me),
            Service.DocumentsDescriptor,
            OnSiteBusinessEntityBase.Connectivity.GetConnection(),
            sqlConn,
            sqlTrans)
    End Sub

    Private Function GetDocumentDirectoryNumberDatabaseColumnName() As String Implements IRootDocumentContainer.GetDocumentDirectoryNumberDatabaseColumnName
        Return Service.DocumentDirectoryNumberDescriptor.DatabaseColumnName
    End Function

    Private Function GetDatabaseTableName() As String Implements IRootDocumentContainer.GetDatabaseTableName
        Return Me.DatabaseTableName
    End Function

    Private Function GetPrimaryKeyDatabaseTableName() As String Implements IRootDocumentContainer.GetPrimaryKeyDatabaseTableName
        Return Service.ServiceIDDescriptor.DatabaseColumnName
    End Function

    ''' <summary>
    ''' Sequence name handed to the root container helpers when they allocate a directory number for
    ''' a Service.
    ''' </summary>
    Private Function GetDocumentDirectoryNumberDatabaseSequence() As String Implements IRootDocumentContainer.GetDocumentDirectoryNumberDatabaseSequence
        Return "ServiceDocumentDirectoryNumber"
    End Function

    Private Function GetDocumentDirectory() As String Implements IDocumentContainer.GetDocumentDirectory
        ' Combines the shared document root with the folder derived from prefix "Ser" and
        ' DocumentDirectoryNumber, so reading this may trigger that number's one-time calculation.
        Return IO.Path.Combine(Document.Options().DocumentDirectoryMultipleRoot, Document.CalculateDocumentContainerDirectory(Me.DocumentContainerPrefix, Me.DocumentDirectoryNumber))
    End Function

    Private Function CanToggleIsSynchronisedWithClientPortal() As Boolean Implements IDocumentContainer.CanToggleIsSynchronisedWithClientPortal
        ' Client portal synchronisation can never be toggled for Service documents.
        Return False
    End Function

    Private Function GetPrimaryKeyValue() As Guid Implements IRootDocumentContainer.GetPrimaryKeyValue
        Return Me.PrimaryKey
    End Function

    Private Sub EnsureHasDocumentsFlagIsLateLoaded(Optional sqlConn As SqlConnection = Nothing,
                                                   Optional sqlTrans As SqlTransaction = Nothing)
        ' Without a connection it opens one and calls itself with it, so the calculation runs in
        ' the Else branch once. With a connection given, it uses that connection and the
        ' transaction.
        If Not Me.m_HasDocuments.HasValue Then
            If sqlConn Is Nothing Then
                Using newSqlConn As SqlConnection = OnSiteBusinessEntityBase.Connectivity.GetSqlConnection()
                    newSqlConn.Open()
                    Me.EnsureHasDocumentsFlagIsLateLoaded(newSqlConn)
                End Using
            Else
                Me.m_HasDocuments = IDocumentContainerExtensions.CalculateContainerHasDocuments(Me, sqlConn, sqlTrans)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Document collection bound to its Service that turns list changes into HasDocuments change
    ''' notifications on the parent.
    ''' </summary>
    Private Class ServiceDocumentCollection
        Inherits DocumentCollection_WeakReference

        Public Sub New(service As Service)
            MyBase.New(service)
        End Sub

        Protected Overrides Sub OnListChanged(e As ListChangedEventArgs)
            MyBase.OnListChanged(e)

            'Provides for HasDocuments property
            Dim thisParent = TryCast(Me.FilePathCalculatableContainer, Service)
            ' TryCast yields Nothing when the container is not a Service, and then nothing is
            ' raised. Notifications are also held back while the parent is loading, so filling the
            ' collection raises none.
            If thisParent IsNot Nothing AndAlso thisParent.IsLoading = False Then
                thisParent.OnPropertyChanged(Service.HasDocumentsDescriptor)
            End If
        End Sub
    End Class

#End Region

End Class
