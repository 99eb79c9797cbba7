' Describes one reference in a document template as a persisted business entity keyed by a Guid.
' It links a text reference, limited to 50 characters by its attribute, to an optional reportable
' property and an optional service. A shared constructor builds one property descriptor per
' property. The setters pass those descriptors to the base class change notifications, and
' GetNewDataKey uses the key descriptor to build the entity's data key. Derived read-only
' properties are computed from the stored objects, so the setters of those objects also raise
' change notifications for them. Shared properties expose lazily built lists and groups of
' reportable properties, each filled by calling CreateReportableProperties while its backing field
' is still Nothing.
Imports System.Data.SqlClient
Imports FenvoRix.Foundation

Partial Public MustInherit Class DocumentTemplateReference
  Inherits OnSiteBusinessEntityBaseWithSavePattern
  Implements IPrimaryKey(Of Guid)

  ''' <summary>
  ''' The constructor is Protected and the class is MustInherit, so instances come only from derived
  ''' classes. The fields keep their declared initial values, such as an empty Reference.
  ''' </summary>
  Protected Sub New()
    'do nothing
  End Sub

  ''' <summary>
  ''' Runs once before any shared or instance member is used, so every descriptor field is set
  ''' before a setter passes it to OnPropertyChanged. Each lambda names the property the descriptor
  ''' stands for, and the ReadOnly shared fields can only be assigned here or at their declaration.
  ''' </summary>
  Shared Sub New()
    ReferenceIDDescriptor = BusinessEntityPropertyDescriptor.GetPropertyDescriptor(Of DocumentTemplateReference, Guid)(Function(x) x.PrimaryKey)
    ReferenceDescriptor = BusinessEntityPropertyDescriptor.GetPropertyDescriptor(Of DocumentTemplateReference, String)(Function(x) x.Reference)
    ReportablePropertyDescriptor = BusinessEntityPropertyDescriptor.GetPropertyDescriptor(Of DocumentTemplateReference, ReportablePropertyClass)(Function(x) x.ReportableProperty)
    ReportablePropertyCustomControlIDDescriptor = BusinessEntityPropertyDescriptor.GetPropertyDescriptor(Of DocumentTemplateReference, Guid?)(Function(x) x.ReportablePropertyCustomControlID)
    ReportablePropertyGroupNameDescriptor = BusinessEntityPropertyDescriptor.GetPropertyDescriptor(Of DocumentTemplateReference, String)(Function(x) x.ReportablePropertyGroupName)
    ReportablePropertyNameDescriptor = BusinessEntityPropertyDescriptor.GetPropertyDescriptor(Of DocumentTemplateReference, String)(Function(x) x.ReportablePropertyName)
    ReferenceServiceDescriptor = BusinessEntityPropertyDescriptor.GetPropertyDescriptor(Of DocumentTemplateReference, Service)(Function(x) x.ReferenceService)
    ReferenceServiceDescriptionDescriptor = BusinessEntityPropertyDescriptor.GetPropertyDescriptor(Of DocumentTemplateReference, String)(Function(x) x.ReferenceServiceDescription)
  End Sub

  ''' <summary>
  ''' Builds a single-element Guid key from PrimaryKey. Reading PrimaryKey here fixes the lazily
  ''' created Guid, so the key and later PrimaryKey reads agree.
  ''' </summary>
  Protected Overrides Function GetNewDataKey() As DataKey

    Dim DataKey As DataKey(Of Guid) = New DataKey(Of Guid)
    DataKey.Element1 = DataKey.GetNewElement(ReferenceIDDescriptor, PrimaryKey)

    Return DataKey

  End Function

#Region " Field Definitions "

  Public Shared ReadOnly ReferenceIDDescriptor As BusinessEntityPropertyDescriptor

  <BusinessEntityPropertyDescriptor(SqlDbType.UniqueIdentifier)>
  Public ReadOnly Property PrimaryKey() As Guid Implements IPrimaryKey(Of Guid).PrimaryKey
    <System.Diagnostics.DebuggerStepThrough()>
    Get
      ' The Guid is resolved once and cached in m_ReferenceID. If a data key has already been
      ' initialised, its first element is used; otherwise a new Guid is made. A fresh entity read
      ' twice therefore returns the same Guid both times rather than two different ones.
      If m_ReferenceID Is Nothing Then
        m_ReferenceID = If(IsDataKeyInitialised(), GetDataKey(Of Guid).Element1.Value, Guid.NewGuid())
      End If

      Return CType(m_ReferenceID, Guid)
    End Get
  End Property

  ''' <summary>
  ''' Nullable so that Nothing means the PrimaryKey getter has not yet resolved the key.
  ''' </summary>
  Private m_ReferenceID As Guid?

  Public Shared ReadOnly ReferenceDescriptor As BusinessEntityPropertyDescriptor
  <BusinessEntityPropertyDescriptor(SqlDbType.VarChar, MaxLength:=50)>
  Public Property Reference() As String
    <System.Diagnostics.DebuggerStepThrough()>
    Get
      Return m_Reference
    End Get
    Set(value As String)
      ' The shared String.Equals accepts Nothing on either side. Assigning Nothing to an empty
      ' Reference counts as a change, because Nothing and an empty string are not equal here,
      ' while assigning the current text raises no events. The value is validated only after it
      ' has been stored, against the descriptor whose attribute sets a maximum length of 50.
      If Not String.Equals(value, m_Reference) Then
        OnPropertyChanging()
        m_Reference = value
        ValidateStringProperty(ReferenceDescriptor, m_Reference)
        OnPropertyChanged(ReferenceDescriptor, PropertyChangeBehaviourEnum.Normal)
      End If
    End Set
  End Property
  Private m_Reference As String = String.Empty

  Public Shared ReadOnly ReportablePropertyDescriptor As BusinessEntityPropertyDescriptor
  <BusinessEntityPropertyDescriptor(SqlDbType.Int)>
  Public Property ReportableProperty() As ReportablePropertyClass
    <System.Diagnostics.DebuggerStepThrough()>
    Get
      Return m_ReportableProperty
    End Get
    Set(value As ReportablePropertyClass)
      ' Object.Equals handles Nothing on either side, so clearing an already empty value raises no
      ' events.
      If Not Equals(value, m_ReportableProperty) Then
        OnPropertyChanging()
        m_ReportableProperty = value
        OnPropertyChanged(ReportablePropertyDescriptor, PropertyChangeBehaviourEnum.Normal)
        ' Group name, property name and custom control ID are all computed from
        ' ReportableProperty, so they are announced as changed too. Without these calls, anything
        ' bound to them would keep stale values.
        OnPropertyChanged(ReportablePropertyGroupNameDescriptor, PropertyChangeBehaviourEnum.Normal)
        OnPropertyChanged(ReportablePropertyNameDescriptor, PropertyChangeBehaviourEnum.Normal)
        OnPropertyChanged(ReportablePropertyCustomControlIDDescriptor, PropertyChangeBehaviourEnum.Normal)
      End If
    End Set
  End Property
  Private m_ReportableProperty As ReportablePropertyClass

  Public Shared ReadOnly ReportablePropertyCustomControlIDDescriptor As BusinessEntityPropertyDescriptor
  ''' <summary>
  ''' This property is private and read-only; it exists so the descriptor can map the selected
  ''' property's custom control to the nullable CustomControlID column.
  ''' </summary>
  <BusinessEntityPropertyDescriptor(SqlDbType.UniqueIdentifier, DatabaseColumnName:="CustomControlID", IsNullable:=True)>
  Private ReadOnly Property ReportablePropertyCustomControlID() As Guid?
    Get
      ' The null-conditional ?. makes the test true both when no reportable property is set and
      ' when it has no custom control. In either case the result is a Guid? with no value;
      ' otherwise it is the control's ID.
      Return If(ReportableProperty?.CustomControl Is Nothing, New Guid?(), ReportableProperty.CustomControl.CustomControlID)
    End Get
  End Property

  Public Shared ReadOnly ReportablePropertyGroupNameDescriptor As BusinessEntityPropertyDescriptor
  <BusinessEntityPropertyDescriptor()>
  Public ReadOnly Property ReportablePropertyGroupName() As String
    Get
      ' Returns an empty string, not Nothing, when no reportable property is selected.
      Return If(ReportableProperty Is Nothing, String.Empty, ReportableProperty.Group.Name)
    End Get
  End Property

  Public Shared ReadOnly ReportablePropertyNameDescriptor As BusinessEntityPropertyDescriptor
  <BusinessEntityPropertyDescriptor()>
  Public ReadOnly Property ReportablePropertyName() As String
    Get
      Return If(ReportableProperty Is Nothing, String.Empty, ReportableProperty.Name)
    End Get
  End Property

  Public Shared ReadOnly ReferenceServiceDescriptor As BusinessEntityPropertyDescriptor
  ''' <summary>
  ''' The Service object is mapped through the nullable ServiceID column.
  ''' </summary>
  <BusinessEntityPropertyDescriptor(SqlDbType.UniqueIdentifier, DatabaseColumnName:="ServiceID", IsNullable:=True)>
  Public Property ReferenceService() As Service
    <System.Diagnostics.DebuggerStepThrough()>
    Get
      Return m_ReferenceService
    End Get
    Set(value As Service)
      If Not Equals(value, m_ReferenceService) Then
        OnPropertyChanging()
        m_ReferenceService = value
        ' ReferenceServiceDescription is derived from this service, so its change is raised along
        ' with the service's own.
        OnPropertyChanged(ReferenceServiceDescriptor, PropertyChangeBehaviourEnum.Normal)
        OnPropertyChanged(ReferenceServiceDescriptionDescriptor, PropertyChangeBehaviourEnum.Normal)
      End If
    End Set
  End Property
  Private m_ReferenceService As Service

  Public Shared ReadOnly ReferenceServiceDescriptionDescriptor As BusinessEntityPropertyDescriptor
  <BusinessEntityPropertyDescriptor()>
  Public ReadOnly Property ReferenceServiceDescription() As String
    Get
      ' Empty string when no service is set, matching the other derived text properties.
      Return If(ReferenceService Is Nothing, String.Empty, ReferenceService.Description)
    End Get
  End Property

#End Region

  ''' <summary>
  ''' Cache of all ReportablePropertyGroups
  ''' </summary>
  Public Shared ReadOnly Property AllReportablePropertyGroups As List(Of ReportablePropertyGroupClass)
    Get
      ' Unlike the other cached getters, this one also rebuilds when
      ' InvalidateAllReportablePropertyGroups is True. The flag is cleared only after
      ' CreateReportableProperties returns, so if that call throws, the flag stays set and the
      ' next read tries again.
      If s_AllReportablePropertyGroups Is Nothing Or InvalidateAllReportablePropertyGroups Then
        CreateReportableProperties()
        InvalidateAllReportablePropertyGroups = False
      End If
      Return s_AllReportablePropertyGroups
    End Get
  End Property
  Private Shared s_AllReportablePropertyGroups As List(Of ReportablePropertyGroupClass)
  ''' <summary>
  ''' Setting this to True forces the next read of AllReportablePropertyGroups to call
  ''' CreateReportableProperties. Within this class only that getter reads the flag, and it resets
  ''' the flag to False afterwards.
  ''' </summary>
  Public Shared Property InvalidateAllReportablePropertyGroups As Boolean
  ''' <summary>
  ''' Cache of all ReportableProperties
  ''' </summary>
  Public Shared ReadOnly Property AllReportableProperties As List(Of ReportablePropertyClass)
    Get
      ' Rebuilt only when the field is Nothing; the invalidation flag is not consulted here.
      If s_AllReportableProperties Is Nothing Then
        CreateReportableProperties()
      End If
      Return s_AllReportableProperties
    End Get
  End Property
  Private Shared s_AllReportableProperties As List(Of ReportablePropertyClass)

  ''' <summary>
  ''' Each group getter from here on follows the same pattern. When its own field is Nothing, it
  ''' calls CreateReportableProperties and then returns the field, whatever that call left in it. A
  ''' group that is already set is returned as it is, even while the invalidation flag is set.
  ''' </summary>
  Public Shared ReadOnly Property ActivityReportablePropertyGroup As ReportablePropertyGroupClass
    Get
      If s_ActivityReportablePropertyGroup Is Nothing Then
        CreateReportableProperties()
      End If
      Return s_ActivityReportablePropertyGroup
    End Get
  End Property
  Private Shared s_ActivityReportablePropertyGroup As ReportablePropertyGroupClass

  Public Shared ReadOnly Property CreateUserReportablePropertyGroup As ReportablePropertyGroupClass
    Get
      If s_CreateUserReportablePropertyGroup Is Nothing Then
        CreateReportableProperties()
      End If
      Return s_CreateUserReportablePropertyGroup
    End Get
  End Property
  Private Shared s_CreateUserReportablePropertyGroup As ReportablePropertyGroupClass

  Public Shared ReadOnly Property CreationDatePropertyGroup As ReportablePropertyGroupClass
    Get
      If s_CreationDatePropertyGroup Is Nothing Then
        CreateReportableProperties()
      End If
      Return s_CreationDatePropertyGroup
    End Get
  End Property
  Private Shared s_CreationDatePropertyGroup As ReportablePropertyGroupClass

  Public Shared ReadOnly Property ClientPrimaryContactAddressReportablePropertyGroup As ReportablePropertyGroupClass
    Get
      If s_ClientPrimaryContactAddressReportableGroup Is Nothing Then
        CreateReportableProperties()
      End If
      Return s_ClientPrimaryContactAddressReportableGroup
    End Get
  End Property
  Private Shared s_ClientPrimaryContactAddressReportableGroup As ReportablePropertyGroupClass

  Public Shared ReadOnly Property ClientSecondaryContactAddressReportablePropertyGroup As ReportablePropertyGroupClass
    Get
      If s_ClientSecondaryContactAddressReportableGroup Is Nothing Then
        CreateReportableProperties()
      End If
      Return s_ClientSecondaryContactAddressReportableGroup
    End Get
  End Property
  Private Shared s_ClientSecondaryContactAddressReportableGroup As ReportablePropertyGroupClass

  Public Shared ReadOnly Property ClientReportablePropertyGroup As ReportablePropertyGroupClass
    Get
      If s_ClientReportablePropertyGroup Is Nothing Then
        CreateReportableProperties()
      End If
      Return s_ClientReportablePropertyGroup
    End Get
  End Property
  Private Shared s_ClientReportablePropertyGroup As ReportablePropertyGroupClass

  Public Shared ReadOnly Property ClientWorkflowReportablePropertyGroup As ReportablePropertyGroupClass
    Get
      If s_ClientWorkflowReportablePropertyGroup Is Nothing Then
        CreateReportableProperties()
      End If
      Return s_ClientWorkflowReportablePropertyGroup
    End Get
  End Property
  Private Shared s_ClientWorkflowReportablePropertyGroup As ReportablePropertyGroupClass

  Public Shared ReadOnly Property MessageReportablePropertyGroup As ReportablePropertyGroupClass
    Get
      If s_MessageReportablePropertyGroup Is Nothing Then
        CreateReportableProperties()
      End If
      Return s_MessageReportablePropertyGroup
    End Get
  End Property
  Private Shared s_MessageReportablePropertyGroup As ReportablePropertyGroupClass

  Public Shared ReadOnly Property JobReportablePropertyGroup As ReportablePropertyGroupClass
    Get
      If s_JobReportablePropertyGroup Is Nothing Then
        CreateReportableProperties()
      End If
      Return s_JobReportablePropertyGroup
    End Get
  End Property
  Private Shared s_JobReportablePropertyGroup As ReportablePropertyGroupClass

  Public Shared ReadOnly Property PersonReportablePropertyGroup As ReportablePropertyGroupClass
    Get
      If s_PersonReportablePropertyGroup Is Nothing Then
        CreateReportableProperties()
      End If
      Return s_PersonReportablePropertyGroup
    End Get
  End Property
  Private Shared s_PersonReportablePropertyGroup As ReportablePropertyGroupClass

  Public Shared ReadOnly Property PersonWorkflowReportablePropertyGroup As ReportablePropertyGroupClass
    Get
      If s_PersonWorkflowReportablePropertyGroup Is Nothing Then
        CreateReportableProperties()
      End If
      Return s_PersonWorkflowReportablePropertyGroup
    End Get
  End Property
  Private Shared s_PersonWorkflowReportablePropertyGroup As ReportablePropertyGroupClass

  Public Shared ReadOnly Property JobVariationReportablePropertyGroup As ReportablePropertyGroupClass
    Get
      If s_JobVariationReportablePropertyGroup Is Nothing Then
        CreateReportableProperties()
      End If
      Return s_JobVariationReportablePropertyGroup
    End Get
  End Property
  Private Shared s_JobVariationReportablePropertyGroup As ReportablePropertyGroupClass

  Public Shared ReadOnly Property ServiceProviderReportablePropertyGroup As ReportablePropertyGroupClass
    Get
      If s_ServiceProviderReportablePropertyGroup Is Nothing Then
        CreateReportableProperties()
      End If
      Return s_ServiceProviderReportablePropertyGroup
    End Get
  End Property
  Private Shared s_ServiceProviderReportablePropertyGroup As ReportablePropertyGroupClass

  Public Shared ReadOnly Property DefectActivityReportablePropertyGroup As ReportablePropertyGroupClass
    Get
      If s_DefectActivityReportablePropertyGroup Is Nothing Then
        CreateReportableProperties()
      End If
      Return s_DefectActivityReportablePropertyGroup
    End Get
  End Property
  Private Shared s_DefectActivityReportablePropertyGroup As ReportablePropertyGroupClass

  ''' <summary>
  ''' As with the other groups, a field that is still Nothing triggers CreateReportableProperties on
  ''' every read until that call sets it. Repeated reads can therefore repeat the rebuild.
  ''' </summary>
  Public Shared ReadOnly Property InspectionReportablePropertyGroup As ReportablePropertyGroupClass
    Get
      If s_InspectionReportablePropertyGroup Is Nothing Then
        CreateReportableProperties()
      End If
      Return s_InspectionReportablePropertyGroup
    End Get
  End Property
  Private Shared s_InspectionReportablePropertyGroup As ReportablePropertyGroupClass

End Class
