' Links one person to one service provider and records which contact roles the person holds there.
' For people who are work-release contacts, it also holds region and service-type lists, which are
' kept in two reference tables and loaded on first use. The shared Load overloads first build
' lookups of people and providers, then read relationship rows whose ID columns are resolved
' against those lookups. Saving runs through the base entity pipeline: region reference rows are
' written with the antecedents, service-type rows with the dependencies, and every reference
' insert or delete is also logged to OfflineSyncLog. Property setters raise change notifications,
' and three of them also clear the same flag on the provider's other relationships.
' IsBusinessRuleCompliant and ValidateWhsRegion keep the chosen regions and service types within
' the provider's own.
Option Strict On
Imports FenvoRix.Foundation
Imports System.Data.SqlClient
Imports System.Threading


<ClassPermissionToken(PermissionCodeEnum.Person_ServiceProviderRelationship)> _
Public Class PersonServiceProviderRelationship
  Inherits PersonRelationship

#Region "Constants"
  Public Const PERSON_SERVICE_PROVIDER_RELATIONSHIP_DATABASE_TABLE As String = "PersonServiceProviderRelationship"
  ''' <summary>
  ''' Reference table with one row per (ServiceProviderID, PersonID, RegionID).
  ''' GetServiceProviderRegionsFilterLoadBuilder reads it, and SaveCreatedRegionRefrence and
  ''' SaveDeletedRegionRefrence write it.
  ''' </summary>
  Public Const PERSON_SERVICE_PROVIDER_RELATIONSHIP_WORK_RELEASE_REGION_TABLE As String = "PersonServiceProviderRelationshipWorkReleaseRegion"
  ''' <summary>
  ''' Reference table with one row per (ServiceProviderID, PersonID, ServiceTypeID).
  ''' LoadWorkReleaseServiceTypes reads it, and the two service-type reference save methods write
  ''' it.
  ''' </summary>
  Public Const PERSON_SERVICE_PROVIDER_RELATIONSHIP_WORK_RELEASE_SERVICE_TYPE_TABLE As String = "PersonServiceProviderRelationshipWorkReleaseServiceType"

#End Region

#Region "Base Class Properties"
  ''' <summary>
  ''' Each descriptor is built from a property lambda. The same instances are passed to
  ''' OnPropertyChanged, to the load and save column builders and to the permission-name checks, so
  ''' a property name must be changed in all those places together.
  ''' </summary>
  Public Shared ReadOnly ServiceProviderDescriptor As BusinessEntityPropertyDescriptor = BusinessEntityPropertyDescriptor.GetPropertyDescriptor(Of PersonServiceProviderRelationship, ServiceProvider)(Function(r) r.ServiceProvider)
  Public Shared ReadOnly WorkReleaseServiceTypesDescriptionCommaDelmitedDescriptor As BusinessEntityPropertyDescriptor = BusinessEntityPropertyDescriptor.GetPropertyDescriptor(Of PersonServiceProviderRelationship, String)(Function(r) r.WorkReleaseServiceTypesDescriptionCommaDelmited)
  Public Shared ReadOnly IsPrimaryContactDescriptor As BusinessEntityPropertyDescriptor = BusinessEntityPropertyDescriptor.GetPropertyDescriptor(Of PersonServiceProviderRelationship, Boolean)(Function(r) r.IsPrimaryContact)
  Public Shared ReadOnly IsWhsContactDescriptor As BusinessEntityPropertyDescriptor = BusinessEntityPropertyDescriptor.GetPropertyDescriptor(Of PersonServiceProviderRelationship, Boolean)(Function(r) r.IsWhsContact)
  Public Shared ReadOnly IsDefectWorkReleaseContactDescriptor As BusinessEntityPropertyDescriptor = BusinessEntityPropertyDescriptor.GetPropertyDescriptor(Of PersonServiceProviderRelationship, Boolean)(Function(r) r.IsDefectWorkReleaseContact)
  Public Shared ReadOnly IsWorkReleaseContactDescriptor As BusinessEntityPropertyDescriptor = BusinessEntityPropertyDescriptor.GetPropertyDescriptor(Of PersonServiceProviderRelationship, Boolean)(Function(r) r.IsWorkReleaseContact)
  Public Shared ReadOnly IsDatabuildOrdersContactDescriptor As BusinessEntityPropertyDescriptor = BusinessEntityPropertyDescriptor.GetPropertyDescriptor(Of PersonServiceProviderRelationship, Boolean)(Function(r) r.IsDatabuildOrdersContact)
  Public Shared ReadOnly IsDatabuildAccountsContactDescriptor As BusinessEntityPropertyDescriptor = BusinessEntityPropertyDescriptor.GetPropertyDescriptor(Of PersonServiceProviderRelationship, Boolean)(Function(r) r.IsDatabuildAccountsContact)
  Public Shared ReadOnly WorkReleaseRegionsDescriptor As BusinessEntityPropertyDescriptor = BusinessEntityPropertyDescriptor.GetPropertyDescriptor(Of PersonServiceProviderRelationship, BusinessEntityReferenceCollection(Of Region))(Function(r) r.WorkReleaseRegions)
  Public Shared ReadOnly WorkReleaseServiceTypesDescriptor As BusinessEntityPropertyDescriptor = BusinessEntityPropertyDescriptor.GetPropertyDescriptor(Of PersonServiceProviderRelationship, BusinessEntityReferenceCollection(Of ServiceType))(Function(r) r.WorkReleaseServiceTypes)

  ''' <summary>
  ''' These six describe columns of the two reference tables rather than properties of this class.
  ''' They carry only a SQL type and a column name, which is enough to build where clauses, insert
  ''' columns and delete parameters against those tables.
  ''' </summary>
  Public Shared ReadOnly RegionReferencePersonIDDescriptor As New BusinessEntityPropertyDescriptor(SqlDbType.UniqueIdentifier) With {.DatabaseColumnName = "PersonID"}
  Public Shared ReadOnly RegionReferenceServiceProviderIDDescriptor As New BusinessEntityPropertyDescriptor(SqlDbType.UniqueIdentifier) With {.DatabaseColumnName = "ServiceProviderID"}
  Public Shared ReadOnly RegionReferenceRegionIDDescriptor As New BusinessEntityPropertyDescriptor(SqlDbType.UniqueIdentifier) With {.DatabaseColumnName = "RegionID"}
  Public Shared ReadOnly ServiceTypeReferencePersonIDDescriptor As New BusinessEntityPropertyDescriptor(SqlDbType.UniqueIdentifier) With {.DatabaseColumnName = "PersonID"}
  Public Shared ReadOnly ServiceTypeReferenceServiceProviderIDDescriptor As New BusinessEntityPropertyDescriptor(SqlDbType.UniqueIdentifier) With {.DatabaseColumnName = "ServiceProviderID"}
  Public Shared ReadOnly ServiceTypeReferenceServiceTypeIDDescriptor As New BusinessEntityPropertyDescriptor(SqlDbType.UniqueIdentifier) With {.DatabaseColumnName = "ServiceTypeID"}

#End Region

#Region "Contructors"
  ''' <summary>
  ''' Creates a new link. The person goes to the base class and the provider is stored here; both
  ''' must be non-null, because GetNewDataKey reads both primary keys.
  ''' </summary>
  Public Sub New(ByVal person As Person, ByVal serviceProvider As ServiceProvider)
    MyBase.New(person)

    m_ServiceProvider = serviceProvider
  End Sub

  ''' <summary>
  ''' Used by the entity factory in GetLoadBuilder. Every field is filled afterwards by the load
  ''' builder's column setters.
  ''' </summary>
  Protected Sub New()
    ' for database load
    '
  End Sub
#End Region

#Region "Datakey"
  ''' <summary>
  ''' Builds the composite key as Element1 = person key and Element2 = provider key. GetLoadBuilder
  ''' registers its key elements in the same order, so a newly created link and a loaded one for the
  ''' same pair produce equal keys.
  ''' </summary>
  Protected Overrides Function GetNewDataKey() As DataKey
    Dim newDataKey As New DataKey(Of Guid, Guid)

    newDataKey.Element1 = newDataKey.GetNewElement(Of Guid)(PersonRelationship.PersonDescriptor, Me.Person.PrimaryKey)
    newDataKey.Element2 = newDataKey.GetNewElement(Of Guid)(ServiceProviderDescriptor, Me.ServiceProvider.PrimaryKey)

    Return newDataKey
  End Function
#End Region

#Region "Properties"
  <BusinessEntityPropertyDescriptor(SqlDbType.UniqueIdentifier, DatabaseColumnName:="ServiceProviderID")>
  Public ReadOnly Property ServiceProvider As ServiceProvider
    Get
      Return m_ServiceProvider
    End Get
  End Property

  ''' <summary>
  ''' Delegates to the provider, so this throws when the provider has not been set.
  ''' </summary>
  Public Overrides ReadOnly Property RelationshipAlias As String
    Get
      Return ServiceProvider.GetAlias()
    End Get
  End Property

  Public Overrides ReadOnly Property RelationshipType As String
    Get
      Return "Service Provider"
    End Get
  End Property


  ''' <summary>
  ''' WorkReleaseRegions returns Nothing when neither work-release flag is set, so both that case
  ''' and an empty list give the no-region description. Otherwise the descriptions are joined in
  ''' collection order; for example, regions North and South give "North, South".
  ''' </summary>
  Public ReadOnly Property WorkReleaseRegionsDescriptionCommaSeparated As String
    Get
      If WorkReleaseRegions.IsNullOrEmpty Then
        Return Region.NoRegion.Description
      Else
        Return String.Join(", ", WorkReleaseRegions.Select(Function(r) r.Description))
      End If
    End Get
  End Property

  <BusinessEntityPropertyDescriptor>
  Public ReadOnly Property WorkReleaseServiceTypesDescriptionCommaDelmited As String
    Get
      ' Returns Nothing when the person is not a work-release contact of either kind. An empty
      ' list is shown as the "any" service type, matching IsRelevantWorkReleasePerson, where an
      ' empty list restricts nothing.
      If IsWorkReleaseContact = False And IsDefectWorkReleaseContact = False Then
        Return Nothing
      Else
        If WorkReleaseServiceTypes.IsNullOrEmpty Then
          Return ServiceType.GetAnyServiceType.Description
        Else
          Return WorkReleaseServiceTypes.ToCommaSeperatedStringAscending(Function(x) x.Description)
        End If
      End If
    End Get
  End Property
#End Region

#Region "Get Email Addresses"
  ''' <summary>
  ''' Tells the base email logic that these recipients come from a provider contact.
  ''' </summary>
  Protected Overrides Function GetEmailSourceType() As EmailRecipient.EmailSource
    Return EmailRecipient.EmailSource.ServiceProviderContact
  End Function

  ''' <summary>
  ''' The provider acts as the container that the recipients are grouped under.
  ''' </summary>
  Protected Overrides Function GetRelatedObjectAsContainer() As IEmailRecipientContainer
    Return Me.ServiceProvider
  End Function

  ''' <summary>
  ''' Always yields exactly one recipient, built from the person's work email. The address is not
  ''' validated here.
  ''' </summary>
  Protected Overrides Function GetEmailRecipientsFromPerson() As IEnumerable(Of EmailRecipient)
    Return {New EmailRecipient(Me.Person, Me.Person.WorkEmail)}
  End Function


  ''' <summary>
  ''' Starts from the base suffixes and ORs in one flag per role. For example, a primary contact who
  ''' is also a work-release contact gets base Or Primary Or WR. The defect and Databuild flags add
  ''' no suffix.
  ''' </summary>
  Protected Overrides Function GetAssignedCategorySuffixes(ByVal emailRecipient As EmailRecipient) As EmailRecipientWithContainer.CategorySuffixType
    Dim assignedCategorySuffixes As EmailRecipientWithContainer.CategorySuffixType

    assignedCategorySuffixes = MyBase.GetAssignedCategorySuffixes(emailRecipient)
    If Me.IsPrimaryContact Then assignedCategorySuffixes = assignedCategorySuffixes Or EmailRecipientWithContainer.CategorySuffixType.Primary
    If Me.IsWhsContact Then assignedCategorySuffixes = assignedCategorySuffixes Or EmailRecipientWithContainer.CategorySuffixType.WHS
    If Me.IsWorkReleaseContact Then assignedCategorySuffixes = assignedCategorySuffixes Or EmailRecipientWithContainer.CategorySuffixType.WR

    Return assignedCategorySuffixes
  End Function
#End Region

#Region "Properties"
  <BusinessEntityPropertyDescriptor(SqlDbType.Bit, EditableOffline:=True)>
  Public Property IsPrimaryContact() As Boolean
    <DebuggerStepThrough()>
    Get
      Return m_IsPrimaryContact
    End Get
    Set(value As Boolean)
      ' The equality guard means that setting the value it already has raises no events. It also
      ' stops the clearing loop from recursing: the loop only assigns False, and False never
      ' re-enters the clearing branch.
      If value.Equals(m_IsPrimaryContact) = False Then
        ' Setting True first clears the flag on every relationship the provider lists, so at most
        ' this one keeps the primary role. The field is written only after OnPropertyChanging, so
        ' listeners see the old value first.
        If value Then Me.ServiceProvider.PersonRelationships.ForEachWithIndex(Sub(r, index) r.IsPrimaryContact = False)
        OnPropertyChanging()
        m_IsPrimaryContact = value
        OnPropertyChanged(IsPrimaryContactDescriptor)
      End If
    End Set
  End Property

  <BusinessEntityPropertyDescriptor(SqlDbType.Bit, EditableOffline:=True)>
  Public Property IsWhsContact() As Boolean
    <DebuggerStepThrough()>
    Get
      Return m_IsWhsContact
    End Get
    Set(value As Boolean)
      ' This flag is stored, saved and used only as an email suffix; unlike the primary flag,
      ' several relationships can hold it.
      If value.Equals(m_IsWhsContact) = False Then
        OnPropertyChanging()
        m_IsWhsContact = value
        OnPropertyChanged(IsWhsContactDescriptor)
      End If
    End Set
  End Property

  <BusinessEntityPropertyDescriptor(SqlDbType.Bit, EditableOffline:=True)>
  Public Property IsDefectWorkReleaseContact() As Boolean
    <DebuggerStepThrough()>
    Get
      Return m_IsDefectWorkReleaseContact
    End Get
    Set(value As Boolean)
      ' Same guard-then-notify pattern as the other flags.
      If value.Equals(m_IsDefectWorkReleaseContact) = False Then
        OnPropertyChanging()
        m_IsDefectWorkReleaseContact = value
        OnPropertyChanged(IsDefectWorkReleaseContactDescriptor)
        ' The service-type description and the region list both depend on this flag, so their
        ' listeners are told too. This is skipped while loading.
        If Not IsLoading Then
          OnPropertyChanged(WorkReleaseServiceTypesDescriptionCommaDelmitedDescriptor)
          OnPropertyChanged(WorkReleaseRegionsDescriptor)
        End If
      End If
    End Set
  End Property

  <BusinessEntityPropertyDescriptor(SqlDbType.Bit, EditableOffline:=True)>
  Public Property IsWorkReleaseContact() As Boolean
    <DebuggerStepThrough()>
    Get
      Return m_IsWorkReleaseContact
    End Get
    Set(value As Boolean)
      If value.Equals(m_IsWorkReleaseContact) = False Then
        OnPropertyChanging()
        m_IsWorkReleaseContact = value
        OnPropertyChanged(IsWorkReleaseContactDescriptor)
        ' Only the service-type description is re-notified here.
        If Not IsLoading Then OnPropertyChanged(WorkReleaseServiceTypesDescriptionCommaDelmitedDescriptor)
      End If
    End Set
  End Property

  <BusinessEntityPropertyDescriptor(SqlDbType.Bit, EditableOffline:=True)>
  Public Property IsDatabuildOrdersContact() As Boolean
    <DebuggerStepThrough()>
    Get
      Return m_IsDatabuildOrdersContact
    End Get
    Set(value As Boolean)
      If value.Equals(m_IsDatabuildOrdersContact) = False Then
        ' Same single-holder rule as IsPrimaryContact, applied across the provider's
        ' relationships.
        If value Then Me.ServiceProvider.PersonRelationships.ForEachWithIndex(Sub(r, index) r.IsDatabuildOrdersContact = False)
        OnPropertyChanging()
        m_IsDatabuildOrdersContact = value
        OnPropertyChanged(IsDatabuildOrdersContactDescriptor)
      End If
    End Set
  End Property

  <BusinessEntityPropertyDescriptor(SqlDbType.Bit, EditableOffline:=True)>
  Public Property IsDatabuildAccountsContact() As Boolean
    <DebuggerStepThrough()>
    Get
      Return m_IsDatabuildAccountsContact
    End Get
    Set(value As Boolean)
      If value.Equals(m_IsDatabuildAccountsContact) = False Then
        ' Same single-holder rule, for the accounts role.
        If value Then Me.ServiceProvider.PersonRelationships.ForEachWithIndex(Sub(r, index) r.IsDatabuildAccountsContact = False)
        OnPropertyChanging()
        m_IsDatabuildAccountsContact = value
        OnPropertyChanged(IsDatabuildAccountsContactDescriptor)
      End If
    End Set
  End Property

  <BusinessEntityPropertyDescriptor()>
  Public ReadOnly Property WorkReleaseRegions As BusinessEntityReferenceCollection(Of Region)
    Get
      ' Callers must expect Nothing for anyone who is not a work-release contact. Otherwise the
      ' first read may query the database through the default connection before the field is
      ' returned.
      If IsWorkReleaseContact = False And IsDefectWorkReleaseContact = False Then
        Return Nothing
      Else
        EnsureRegionsAreLateLoaded()
        Return m_WorkReleaseRegions
      End If
    End Get
  End Property

  <BusinessEntityPropertyDescriptor()>
  Public ReadOnly Property WorkReleaseServiceTypes As BusinessEntityReferenceCollection(Of ServiceType)
    Get
      If IsWorkReleaseContact = False And IsDefectWorkReleaseContact = False Then
        Return Nothing
      Else
        EnsureServiceTypesAreLateLoaded()
        Return m_WorkReleaseServiceTypes
      End If
    End Get
  End Property

  Public Function IsCarbonCopiedOnWorkReleaseDefect(Optional forRegion As Region = Nothing, Optional forServiceType As ServiceType = Nothing) As Boolean
    ' Only defect work-release contacts can be copied; the region and service-type filter then
    ' decides.
    If Not IsDefectWorkReleaseContact Then Return False
    Return IsRelevantWorkReleasePerson(forRegion, forServiceType)
  End Function

  Public Function IsCarbonCopiedOnWorkRelease(Optional forRegion As Region = Nothing, Optional forServiceType As ServiceType = Nothing) As Boolean
    ' Same as the defect variant, but gated on the ordinary work-release flag.
    If Not IsWorkReleaseContact Then Return False
    Return IsRelevantWorkReleasePerson(forRegion, forServiceType)
  End Function


  Protected Overrides Function GetDefaultDescription() As String
    ' The text comes from the shared options object: Field1 of the default relationship code for
    ' the service-provider type.
    Return Options().GetDefaultRelationshipDescription()
  End Function

  ''' <summary>
  ''' Returns True unless the person has an invalid work email or fails a region or service-type
  ''' filter. The email may hold several addresses separated by ';'.
  ''' </summary>
  Private Function IsRelevantWorkReleasePerson(Optional forRegion As Region = Nothing, Optional forServiceType As ServiceType = Nothing) As Boolean
    ' Is relevant work release person if does not contradict conditions
    ' by having a Service Type / Region criteria and not having that Service Type / Region
    If Not Me.Person.WorkEmail.IsValidEmailAddress(";"c) Then Return False

    ' Rejects only when all of these hold: a specific non-system region is requested, the person
    ' has regions, and none of those regions is a system region or an ancestor of (or equal to)
    ' the requested one. For example, with person regions {A}, a requested region B under A
    ' passes, but a region C outside A fails. Because And does not short-circuit, the region list
    ' is read, and so late-loaded, even when no region is requested.
    If forRegion IsNot Nothing AndAlso Not forRegion.IsSystemRegion And WorkReleaseRegions.Any AndAlso WorkReleaseRegions.Any(Function(r) r.IsSystemRegion Or forRegion.IsOrInheritsFrom(r)) = False Then
      'Searching for a specific region specific and that person does not have the relevant region.
      Return False
    End If

    ' Rejects only when a real service type is requested (not Nothing, not the "no" type and not
    ' the "any" type), the person has types, and none of them is that type or one of the two
    ' sentinels. The comparisons use Is, so only the same object instances match.
    If forServiceType IsNot Nothing And forServiceType IsNot ServiceType.GetNoServiceType() And forServiceType IsNot ServiceType.GetAnyServiceType() And WorkReleaseServiceTypes.Any AndAlso WorkReleaseServiceTypes.Any(Function(x) x Is forServiceType Or x Is ServiceType.GetAnyServiceType() Or x Is ServiceType.GetNoServiceType()) = False Then
      Return False
    End If

    Return True
  End Function
#End Region

#Region "Save, Cancel, End methods"
  ''' <summary>
  ''' Undoes a pending save on this entity, its provider and any loaded reference collections.
  ''' Collections that were never loaded stay Nothing and are skipped.
  ''' </summary>
  Protected Overrides Sub CancelSaveEntityInternal()
    ' only action if we are saving, to avoid unnecessary trips down the graph
    If IsSaving Then
      MyBase.CancelSaveEntityInternal()

      ' Call methods for all owned entities
      '
      ServiceProvider.CancelSaveEntity()
      If m_WorkReleaseRegions IsNot Nothing Then
        m_WorkReleaseRegions.CancelSaveEntities()
        m_WorkReleaseRegions.CancelSaveDeletedEntities()
      End If
      If m_WorkReleaseServiceTypes IsNot Nothing Then
        m_WorkReleaseServiceTypes.CancelSaveEntities()
      End If
    End If
  End Sub

  ''' <summary>
  ''' Commits save state on this entity, the provider and both loaded collections, including their
  ''' delete buckets.
  ''' </summary>
  Protected Overrides Sub EndSaveEntityInternal()
    ' only action if we are saving, to avoid unnecessary trips down the graph
    If IsSaving Then
      MyBase.EndSaveEntityInternal()

      ' Call methods for all owned entities
      '
      ServiceProvider.EndSaveEntity()
      If m_WorkReleaseRegions IsNot Nothing Then
        m_WorkReleaseRegions.EndSaveEntities()
        m_WorkReleaseRegions.EndSaveDeletedEntities()
      End If
      If m_WorkReleaseServiceTypes IsNot Nothing Then
        m_WorkReleaseServiceTypes.EndSaveEntities()
        m_WorkReleaseServiceTypes.EndSaveDeletedEntities()
      End If
    End If
  End Sub

  ''' <summary>
  ''' Cascades only during a load or reload. After the provider finishes loading, the region warning
  ''' is recomputed, which may trigger a late load of the regions.
  ''' </summary>
  Protected Overrides Sub EndLoadEntityInternal()
    ' only action if we are loading, to avoid unnecessary trips down the graph
    If IsLoading = False And IsReloading = False Then Return
    MyBase.EndLoadEntityInternal()

    ' Call methods for all owned entities
    '
    ServiceProvider.EndLoadEntity()

    ' Call any Post Load action
    '
    ValidateWhsRegion()
  End Sub
#End Region

#Region "Load"
  Protected Overrides ReadOnly Property DatabaseTableName As String
    Get
      Return PERSON_SERVICE_PROVIDER_RELATIONSHIP_DATABASE_TABLE
    End Get
  End Property

  ''' <summary>
  ''' Returns a builder whose column setters resolve each row's PersonID and ServiceProviderID
  ''' through the given lookups. A row whose ID is missing from a lookup throws
  ''' KeyNotFoundException, so callers must pre-load every person and provider the query can return.
  ''' </summary>
  Public Shared Function GetLoadBuilder(Of TServiceProvider As ServiceProvider)(ByVal personLookup As IDictionary(Of Guid, Person), ByVal serviceProviderlookup As IDictionary(Of Guid, TServiceProvider),
                                                                               Optional ByVal regionLookup As IDictionary(Of Guid, Region) = Nothing) As SqlLoadBuilderWithContext(Of PersonServiceProviderRelationship)
    Dim loadBuilder As SqlLoadBuilderWithContext(Of PersonServiceProviderRelationship)

    loadBuilder = PersonRelationship.GetLoadBuilder(Of PersonServiceProviderRelationship)()
    loadBuilder.DatabaseTable = PERSON_SERVICE_PROVIDER_RELATIONSHIP_DATABASE_TABLE

    ' The data-key elements are registered as person then provider, matching GetNewDataKey.
    With loadBuilder.GetAndSetEntityFactory(Of Guid, Guid)(Function() New PersonServiceProviderRelationship, False)
      .AddDataKeyElement(Of Guid)(PersonRelationship.PersonDescriptor, Sub(dataKey, valueFromDatabase) dataKey.Element1 = valueFromDatabase)
      .AddDataKeyElement(Of Guid)(ServiceProviderDescriptor, Sub(dataKey, valueFromDatabase) dataKey.Element2 = valueFromDatabase)
    End With
    ' The key columns are read again under an alias so that the object references can be resolved
    ' from them.
    loadBuilder.AddColumn(Of Guid, PersonServiceProviderRelationship)(PersonRelationship.PersonDescriptor, Sub(r, valueFromDatabase) r.m_Person = personLookup(valueFromDatabase)).ColumnAlias = "PersonIDAlias"
    loadBuilder.AddColumn(Of Guid, PersonServiceProviderRelationship)(ServiceProviderDescriptor, Sub(r, valueFromDatabase) r.m_ServiceProvider = serviceProviderlookup(valueFromDatabase)).ColumnAlias = "ServiceProviderIDAlias"

    ' The flag columns write the fields directly instead of the setters, so loading never clears
    ' other relationships' flags or raises change events.
    loadBuilder.AddColumn(Of Boolean, PersonServiceProviderRelationship)(IsPrimaryContactDescriptor, Sub(r As PersonServiceProviderRelationship, valueFromDatabase As Boolean) r.m_IsPrimaryContact = valueFromDatabase)
    loadBuilder.AddColumn(Of Boolean, PersonServiceProviderRelationship)(IsWhsContactDescriptor, Sub(r As PersonServiceProviderRelationship, valueFromDatabase As Boolean) r.m_IsWhsContact = valueFromDatabase)
    loadBuilder.AddColumn(Of Boolean, PersonServiceProviderRelationship)(IsWorkReleaseContactDescriptor, Sub(r As PersonServiceProviderRelationship, valueFromDatabase As Boolean) r.m_IsWorkReleaseContact = valueFromDatabase)
    loadBuilder.AddColumn(Of Boolean, PersonServiceProviderRelationship)(IsDatabuildAccountsContactDescriptor, Sub(r As PersonServiceProviderRelationship, valueFromDatabase As Boolean) r.m_IsDatabuildAccountsContact = valueFromDatabase)
    loadBuilder.AddColumn(Of Boolean, PersonServiceProviderRelationship)(IsDatabuildOrdersContactDescriptor, Sub(r As PersonServiceProviderRelationship, valueFromDatabase As Boolean) r.m_IsDatabuildOrdersContact = valueFromDatabase)
    loadBuilder.AddColumn(Of Boolean, PersonServiceProviderRelationship)(IsDefectWorkReleaseContactDescriptor, Sub(r As PersonServiceProviderRelationship, valueFromDatabase As Boolean) r.m_IsDefectWorkReleaseContact = valueFromDatabase)


    Return loadBuilder.GetSelf()
  End Function

#End Region

#Region "Save"
  Protected Overrides Function GetSaveBuilder() As SqlBuilder
    Dim sqlBuilder As SqlBuilder
    Dim serviceProviderColumn As SqlBuilderColumn

    ' The base builder supplies the inherited columns. The provider ID is then added as a second
    ' primary-key column, so updates match on the person and provider pair.
    sqlBuilder = MyBase.GetSaveBuilder()

    serviceProviderColumn = sqlBuilder.AddColumn(ServiceProviderDescriptor, Me.ServiceProvider.PrimaryKey)
    serviceProviderColumn.IsPrimaryKeyColumn = True

    sqlBuilder.AddColumn(IsPrimaryContactDescriptor, Me.IsPrimaryContact)
    sqlBuilder.AddColumn(IsWhsContactDescriptor, Me.IsWhsContact)
    sqlBuilder.AddColumn(IsWorkReleaseContactDescriptor, Me.IsWorkReleaseContact)
    sqlBuilder.AddColumn(IsDatabuildAccountsContactDescriptor, Me.IsDatabuildAccountsContact)
    sqlBuilder.AddColumn(IsDatabuildOrdersContactDescriptor, Me.IsDatabuildOrdersContact)
    sqlBuilder.AddColumn(IsDefectWorkReleaseContactDescriptor, Me.IsDefectWorkReleaseContact)

    Return sqlBuilder.GetSelf()
  End Function

#End Region

#Region "Bespoke Load"

  ''' <summary>
  ''' Fills m_WorkReleaseServiceTypes through LateLoadHelper by loading all service types and then
  ''' keeping the rows linked to this pair. The optional connection and transaction let save code,
  ''' such as SaveDeleted, load inside its own transaction.
  ''' </summary>
  Public Sub EnsureServiceTypesAreLateLoaded(Optional ByVal sqlConn As SqlConnection = Nothing, Optional ByVal sqlTrans As SqlTransaction = Nothing)
    LateLoadHelper.EnsureCollectionIsLateLoaded(Of ServiceType, BusinessEntityReferenceCollection(Of ServiceType))(Me,
      Function(sqlCon As SqlConnection, sqlTran As SqlTransaction, token As CancellationToken) LoadWorkReleaseServiceTypes(ServiceType.Load(sqlCon, sqlTran, Nothing), sqlCon, sqlTran),
      m_WorkReleaseServiceTypes, WorkReleaseServiceTypesDescriptor, OnSiteBusinessEntityBase.Connectivity.GetConnection, sqlConn, sqlTrans)
  End Sub

  ''' <summary>
  ''' Same late-load pattern for regions: all regions are loaded, keyed by primary key, and then
  ''' filtered through the region reference table.
  ''' </summary>
  Public Sub EnsureRegionsAreLateLoaded(Optional ByVal sqlConn As SqlConnection = Nothing, Optional ByVal sqlTrans As SqlTransaction = Nothing)
    LateLoadHelper.EnsureCollectionIsLateLoaded(Of Region, BusinessEntityReferenceCollection(Of Region))(Me,
      Function(sqlCon As SqlConnection, sqlTran As SqlTransaction, token As CancellationToken) FilterRegionsByServiceProvider(Region.Load(sqlCon, sqlTran).ToDictionary(Function(x) x.PrimaryKey), sqlCon, sqlTran),
      m_WorkReleaseRegions, WorkReleaseRegionsDescriptor, OnSiteBusinessEntityBase.Connectivity.GetConnection, sqlConn, sqlTrans)
  End Sub


  Private Function FilterRegionsByServiceProvider(ByVal regionDictionary As IDictionary(Of Guid, Region), ByVal sqlConn As SqlConnection, Optional ByVal sqlTrans As SqlTransaction = Nothing) As List(Of Region)
    Return GetServiceProviderRegionsFilterLoadBuilder(regionDictionary).Load(sqlConn, sqlTrans)
  End Function

  ''' <summary>
  ''' Selects reference rows for this provider and person and maps each RegionID to the instance
  ''' already in the dictionary. Because the rows resolve to shared instances, the builder's
  ''' Begin/End load calls are turned off.
  ''' </summary>
  Private Function GetServiceProviderRegionsFilterLoadBuilder(ByVal regionDictionary As IDictionary(Of Guid, Region)) As NewSqlLoadBuilder(Of Region)
    Dim loadBuilder As NewOnSiteSqlLoadBuilder(Of Region)

    loadBuilder = New NewOnSiteSqlLoadBuilder(Of Region)() With {.BeginLoadEntity = False, .EndLoadEntity = False, .SqlTable = PERSON_SERVICE_PROVIDER_RELATIONSHIP_WORK_RELEASE_REGION_TABLE}
    loadBuilder.WhereBuilder.Where(RegionReferenceServiceProviderIDDescriptor, Op.Equals, Me.ServiceProvider.ServiceProviderID)
    loadBuilder.WhereBuilder.AndWhere(RegionReferencePersonIDDescriptor, Op.Equals, Me.Person.PersonID)
    loadBuilder.SetBusinessEntityConstructorFunction(Of Guid)(RegionReferenceRegionIDDescriptor, Function(regionID) regionDictionary(regionID))

    Return loadBuilder.GetSelf()
  End Function


  ''' <summary>
  ''' Uses two queries. The first loads only the providers this person is linked to, by joining the
  ''' relationship table and filtering on PersonID. The second loads this person's relationship rows
  ''' and resolves them against those providers. For example, a person linked to two providers
  ''' yields two providers and two relationships.
  ''' </summary>
  Public Shared Function Load(person As Person, sqlConn As SqlClient.SqlConnection, Optional sqlTrans As SqlTransaction = Nothing) As List(Of PersonServiceProviderRelationship)
    Dim loadedServiceProviders As List(Of ServiceProvider)
    Dim personServiceProviderRelationshipLoadBuilder As SqlLoadBuilderWithContext(Of PersonServiceProviderRelationship)
    Dim serviceProviderLoadBuilder As NewOnSiteSqlLoadBuilder(Of ServiceProvider)
    Dim serviceProviderLookup As New Dictionary(Of Guid, ServiceProvider)
    serviceProviderLoadBuilder = ServiceProvider.GetLoadBuilder(Of ServiceProvider)(sqlConn, sqlTrans)
    serviceProviderLoadBuilder.SqlTableJoinQuery = $"INNER JOIN {PERSON_SERVICE_PROVIDER_RELATIONSHIP_DATABASE_TABLE} r ON r.{ServiceProviderDescriptor.DatabaseColumnName} = {serviceProviderLoadBuilder.SqlTableAlias}.{ServiceProvider.ServiceProviderIDDescriptor.DatabaseColumnName}"
    serviceProviderLoadBuilder.WhereBuilder.Where(PersonRelationship.PersonDescriptor.DatabaseColumnName, Op.Equals, person.PersonID)
    loadedServiceProviders = serviceProviderLoadBuilder.Load(sqlConn, sqlTrans)
    serviceProviderLookup = loadedServiceProviders.ToDictionary(Function(sp) sp.ServiceProviderID)
    serviceProviderLoadBuilder = Nothing
    personServiceProviderRelationshipLoadBuilder = PersonServiceProviderRelationship.GetLoadBuilder(Of ServiceProvider)({person}.ToDictionary(Function(p) p.PersonID), serviceProviderLookup)
    personServiceProviderRelationshipLoadBuilder.WhereBuilder.Where(PersonRelationship.PersonDescriptor, Op.Equals, person.PersonID)

    Return personServiceProviderRelationshipLoadBuilder.Load(sqlConn, sqlTrans)
  End Function

  ''' <summary>
  ''' Loads every provider once, without messages or statutory requirements, so that any
  ''' relationship row can be resolved. The people are then queried in batches of 1000.
  ''' </summary>
  Public Shared Function Load(ByVal peopleToLoadFor As IEnumerable(Of Person), ByVal sqlConn As SqlConnection, Optional ByVal sqlTrans As SqlTransaction = Nothing) As List(Of PersonServiceProviderRelationship)
    Dim serviceProviderLookup As Dictionary(Of Guid, ServiceProvider)
    Dim loadedRelationships As New List(Of PersonServiceProviderRelationship)

    serviceProviderLookup = ServiceProvider.Load(New ServiceProvider.ServiceProviderDatabaseFilter() With {.LoadMessages = False, .LoadStatutoryRequirements = False}, sqlConn, sqlTrans, Nothing).ToDictionary(Function(x) x.ServiceProviderID)

    ' load in batches of 1000 people
    For Each peopleBatch As List(Of Person) In peopleToLoadFor.Select(Function(x, i) Tuple.Create(x, i)).GroupBy(Function(x) x.Item2 \ 1000).Select(Function(x) x.Select(Function(z) z.Item1).ToList()).ToList()
      Dim personServiceProviderRelationshipLoadBuilder As SqlLoadBuilderWithContext(Of PersonServiceProviderRelationship)
      Dim personParameters As IEnumerable(Of SqlParameter)
      Dim parameterNames As String

      ' The person lookup is built from the whole input on each pass, so a duplicate PersonID in
      ' the input makes ToDictionary throw.
      personServiceProviderRelationshipLoadBuilder = GetLoadBuilder(Of ServiceProvider)(peopleToLoadFor.ToDictionary(Function(p) p.PersonID), serviceProviderLookup)
      ' The batch index i \ 1000 groups people 0–999, 1000–1999 and so on; 2500 people give three
      ' queries of 1000, 1000 and 500. Each person becomes a parameter named with the column name
      ' and its position, which keeps each command under SQL Server's 2100-parameter limit.
      personParameters = peopleBatch.Select(Function(p, i) New SqlParameter($"@{Person.PersonIDDescriptor.DatabaseColumnName}{i.ToString}", p.PersonID))
      personServiceProviderRelationshipLoadBuilder.WhereBuilder.AddParameters(personParameters)
      ' personParameters is a deferred Select, so enumerating it again builds new parameter
      ' objects. Only their names are used here, and those match the added parameters because each
      ' name is built from its index.
      parameterNames = String.Join(",", personParameters.Select(Function(x) x.ParameterName))
      personServiceProviderRelationshipLoadBuilder.WhereBuilder.Where($"{Person.PersonIDDescriptor.DatabaseColumnName} IN ({parameterNames})")
      loadedRelationships.AddRange(personServiceProviderRelationshipLoadBuilder.Load(sqlConn, sqlTrans))
      personServiceProviderRelationshipLoadBuilder = Nothing
    Next

    Return loadedRelationships
  End Function

#End Region

#Region "Bespoke Load - ServiceProvider Derived"
  ''' <summary>
  ''' Loads every person tied to the provider, then only that provider's relationship rows. Each
  ''' row's PersonID must be among the loaded people or the lookup throws.
  ''' </summary>
  Public Shared Function Load(ByVal serviceProvider As ServiceProvider, ByVal sqlConn As SqlConnection, Optional ByVal sqlTrans As SqlTransaction = Nothing, Optional loadedRegions As IEnumerable(Of Region) = Nothing) As List(Of PersonServiceProviderRelationship)
    Dim peopleLoadedForServiceProvider As List(Of Person)
    Dim personServiceProviderRelationshipLoadBuilder As SqlLoadBuilderWithContext(Of PersonServiceProviderRelationship)
    Dim regionLookup As Dictionary(Of Guid, Region)
    Dim personLookup As Dictionary(Of Guid, Person)

    peopleLoadedForServiceProvider = Person.Load(Of Person)(sqlConn, sqlTrans, New PersonOldLoadOptions() With {.ServiceProviderID = serviceProvider.ServiceProviderID})
    personLookup = peopleLoadedForServiceProvider.ToDictionary(Function(p) p.PersonID)
    regionLookup = If(loadedRegions Is Nothing, Nothing, loadedRegions.ToDictionary(Function(r) r.PrimaryKey))
    personServiceProviderRelationshipLoadBuilder = GetLoadBuilder(Of ServiceProvider)(
      personLookup,
      {serviceProvider}.ToDictionary(Function(sp) sp.ServiceProviderID),
      regionLookup)
    personServiceProviderRelationshipLoadBuilder.WhereBuilder.Where(ServiceProviderDescriptor, Op.Equals, serviceProvider.ServiceProviderID)


    Return personServiceProviderRelationshipLoadBuilder.Load(sqlConn, sqlTrans)
  End Function

  ''' <summary>
  ''' Resolves each ServiceTypeID in the reference table to an instance from the given collection,
  ''' filtered to this provider and person. Every referenced ID must be present, or the dictionary
  ''' indexer throws.
  ''' </summary>
  Private Function LoadWorkReleaseServiceTypes(ByVal serviceTypes As IEnumerable(Of ServiceType), ByVal sqlConn As SqlConnection, Optional ByVal sqlTrans As SqlTransaction = Nothing) As List(Of ServiceType)
    Dim serviceTypeDictionary As Dictionary(Of Guid, ServiceType)
    Dim builder As NewOnSiteSqlLoadBuilder(Of ServiceType) = New NewOnSiteSqlLoadBuilder(Of ServiceType)
    serviceTypeDictionary = serviceTypes.ToDictionary(Function(x) x.PrimaryKey)

    builder.BeginLoadEntity = False
    builder.EndLoadEntity = False
    builder.SqlTable = PERSON_SERVICE_PROVIDER_RELATIONSHIP_WORK_RELEASE_SERVICE_TYPE_TABLE

    builder.WhereBuilder.Where(ServiceTypeReferenceServiceProviderIDDescriptor, Op.Equals, Me.ServiceProvider.ServiceProviderID).
               And(ServiceTypeReferencePersonIDDescriptor, Op.Equals, Me.Person.PersonID)

    builder.SetBusinessEntityConstructorFunction(Of Guid)(ServiceTypeReferenceServiceTypeIDDescriptor, Function(serviceTypeID) serviceTypeDictionary(serviceTypeID))

    Return builder.Load(sqlConn, sqlTrans)
  End Function

#End Region

#Region "Save Antecedences"
  Protected Overrides Function SaveAntecedences(ByVal sqlConn As SqlConnection, Optional ByVal sqlTrans As SqlTransaction = Nothing) As Integer
    Dim rowsAffected As Integer

    ' The base row is saved first, then the provider. Region reference deletes run before inserts,
    ' and each item's row count is added to the total.
    rowsAffected = MyBase.SaveAntecedences(sqlConn, sqlTrans)

    rowsAffected += Me.ServiceProvider.SaveEntity(sqlConn, sqlTrans)
    ' Region references are written only when the list was loaded; an unloaded list has no pending
    ' changes.
    If m_WorkReleaseRegions IsNot Nothing Then
      If m_WorkReleaseRegions.HasDeletedEntities Then
        rowsAffected += m_WorkReleaseRegions.DeleteBucket.Sum(Function(a) SaveDeletedRegionRefrence(a, sqlConn, sqlTrans))
      End If
      If m_WorkReleaseRegions.HasPendingInsertedEntities Then
        rowsAffected += m_WorkReleaseRegions.InsertBucket.Sum(Function(a) SaveCreatedRegionRefrence(a, sqlConn, sqlTrans))
      End If
    End If


    Return rowsAffected
  End Function

#End Region

#Region "Save Dependences"
  Protected Overrides Function SaveDependencies(ByVal sqlConn As SqlConnection, Optional ByVal sqlTrans As SqlTransaction = Nothing) As Integer
    Dim rowsAffected As Integer

    ' Service-type reference rows are written here, after the base dependencies, whereas region
    ' rows are written with the antecedents.
    rowsAffected = MyBase.SaveDependencies(sqlConn, sqlTrans)

    If m_WorkReleaseServiceTypes IsNot Nothing Then
      If m_WorkReleaseServiceTypes.HasDeletedEntities Then
        rowsAffected += m_WorkReleaseServiceTypes.DeleteBucket.Sum(Function(a) SaveDeletedServiceTypeReference(a, sqlConn, sqlTrans))
      End If
      If m_WorkReleaseServiceTypes.HasPendingInsertedEntities Then
        rowsAffected += m_WorkReleaseServiceTypes.InsertBucket.Sum(Function(x) SaveCreatedServiceTypeReference(x, sqlConn, sqlTrans))
      End If
    End If

    Return rowsAffected

  End Function

#End Region

#Region "Save Deleted"

  Protected Overrides Function SaveDeleted(ByVal sqlConn As SqlClient.SqlConnection, Optional ByVal sqlTrans As SqlClient.SqlTransaction = Nothing) As Integer
    Dim rowsAffected As Integer

    rowsAffected = 0

    ' Both lists are loaded inside the caller's transaction and emptied, so every existing
    ' reference moves to a delete bucket. The reference rows are then removed before the base
    ' deletes the relationship row they point at.
    Me.EnsureServiceTypesAreLateLoaded(sqlConn, sqlTrans)
    Me.m_WorkReleaseServiceTypes.RemoveAll()

    If m_WorkReleaseServiceTypes IsNot Nothing AndAlso m_WorkReleaseServiceTypes.HasDeletedEntities Then rowsAffected += m_WorkReleaseServiceTypes.DeleteBucket.Sum(Function(a) SaveDeletedServiceTypeReference(a, sqlConn, sqlTrans))

    Me.EnsureRegionsAreLateLoaded(sqlConn, sqlTrans)
    Me.m_WorkReleaseRegions.RemoveAll()

    If m_WorkReleaseRegions IsNot Nothing AndAlso m_WorkReleaseRegions.HasDeletedEntities Then rowsAffected += m_WorkReleaseRegions.DeleteBucket.Sum(Function(a) SaveDeletedRegionRefrence(a, sqlConn, sqlTrans))

    rowsAffected += MyBase.SaveDeleted(sqlConn, sqlTrans)

    Return rowsAffected
  End Function

  ''' <summary>
  ''' Saves the service type itself, then inserts the reference row with all three IDs as key
  ''' columns, then logs the insert for offline sync. The result is the sum of all three row counts.
  ''' </summary>
  Private Function SaveCreatedServiceTypeReference(ByVal serviceType As ServiceType, ByVal sqlConn As SqlConnection, ByVal sqlTrans As SqlTransaction) As Integer
    Dim rowsAffected As Integer

    rowsAffected = serviceType.SaveEntity(sqlConn, sqlTrans)
    Dim sqlBuilder As OnSiteSaveCreatedReferenceSqlBuilder
    sqlBuilder = New OnSiteSaveCreatedReferenceSqlBuilder
    sqlBuilder.AddColumn(ServiceTypeReferenceServiceProviderIDDescriptor, Me.ServiceProvider.ServiceProviderID).IsPrimaryKeyColumn = True
    sqlBuilder.AddColumn(ServiceTypeReferenceServiceTypeIDDescriptor, serviceType.PrimaryKey).IsPrimaryKeyColumn = True
    sqlBuilder.AddColumn(ServiceTypeReferencePersonIDDescriptor, Me.Person.PersonID).IsPrimaryKeyColumn = True

    rowsAffected += sqlBuilder.UpdateDatabase(PERSON_SERVICE_PROVIDER_RELATIONSHIP_WORK_RELEASE_SERVICE_TYPE_TABLE, sqlConn, sqlTrans)
    sqlBuilder = Nothing
    rowsAffected += OfflineSyncLog.InsertPersonServiceProviderRelationshipServiceTypeReference(Me, serviceType, OfflineSyncLog.ActionEnum.Insert, sqlConn, sqlTrans)
    Return rowsAffected
  End Function

  ''' <summary>
  ''' Deletes exactly one reference row by its three IDs and logs the delete for offline sync. All
  ''' values are passed as SQL parameters; only the table name, the schema and the column names are
  ''' placed into the text.
  ''' </summary>
  Private Function SaveDeletedServiceTypeReference(ByVal serviceType As ServiceType, ByVal sqlConn As SqlConnection, ByVal sqlTrans As SqlTransaction) As Integer
    Dim rowsAffected As Integer

    rowsAffected = 0
    Using sqlCommand = New SqlCommand With {.Connection = sqlConn, .Transaction = sqlTrans}
      Dim sqlParameterServiceType As SqlClient.SqlParameter
      Dim sqlParameterPerson As SqlClient.SqlParameter
      Dim sqlParameterServiceProvider As SqlClient.SqlParameter

      sqlParameterServiceType = CreateNewSqlParameter(ServiceTypeReferenceServiceTypeIDDescriptor, serviceType.PrimaryKey)
      sqlParameterPerson = CreateNewSqlParameter(ServiceTypeReferencePersonIDDescriptor, Me.Person.PersonID)
      sqlParameterServiceProvider = CreateNewSqlParameter(ServiceTypeReferenceServiceProviderIDDescriptor, Me.ServiceProvider.ServiceProviderID)

      sqlCommand.Parameters.AddRange({sqlParameterServiceProvider, sqlParameterServiceType, sqlParameterPerson})

      Dim sqlText As New Text.StringBuilder
      sqlText.AppendLine($"DELETE FROM {OnSiteBusinessEntityBase.Connectivity.GetConnection.Schema}.<TableName>")
      sqlText.AppendLine($"WHERE <ServiceProviderIDColumn> = {sqlParameterServiceProvider.ParameterName} AND 
                                               <ServiceTypeIDColumn>= {sqlParameterServiceType.ParameterName} AND 
                                               <PersonIDColumn> = {sqlParameterPerson.ParameterName}")

      ' The placeholders are swapped for descriptor column names after the text is built, so
      ' renaming a column only needs a descriptor change.
      sqlText.Replace("<TableName>", PERSON_SERVICE_PROVIDER_RELATIONSHIP_WORK_RELEASE_SERVICE_TYPE_TABLE)
      sqlText.Replace("<ServiceProviderIDColumn>", ServiceTypeReferenceServiceProviderIDDescriptor.DatabaseColumnName)
      sqlText.Replace("<ServiceTypeIDColumn>", ServiceTypeReferenceServiceTypeIDDescriptor.DatabaseColumnName)
      sqlText.Replace("<PersonIDColumn>", ServiceTypeReferencePersonIDDescriptor.DatabaseColumnName)
      sqlCommand.CommandText = sqlText.ToString

      rowsAffected += sqlCommand.ExecuteNonQuery
    End Using
    rowsAffected += OfflineSyncLog.InsertPersonServiceProviderRelationshipServiceTypeReference(Me, serviceType, OfflineSyncLog.ActionEnum.Delete, sqlConn, sqlTrans)
    Return rowsAffected
  End Function

  ''' <summary>
  ''' Saves the region and this relationship before inserting the link row, then logs the insert.
  ''' The column names come from the entity classes' own ID descriptors rather than the
  ''' RegionReference descriptors.
  ''' </summary>
  Private Function SaveCreatedRegionRefrence(ByVal region As Region, ByVal sqlConn As SqlConnection, ByVal sqlTrans As SqlTransaction) As Integer
    Dim rowsAffected As Integer
    rowsAffected = region.SaveEntity(sqlConn, sqlTrans) + Me.SaveEntity(sqlConn, sqlTrans)

    Dim sqlBuilder As OnSiteSaveCreatedReferenceSqlBuilder
    sqlBuilder = New OnSiteSaveCreatedReferenceSqlBuilder
    sqlBuilder.AddColumn(ServiceProvider.ServiceProviderIDDescriptor, Me.ServiceProvider.ServiceProviderID)
    sqlBuilder.AddColumn(Region.RegionIDDescriptor, region.PrimaryKey)
    sqlBuilder.AddColumn(Person.PersonIDDescriptor, Me.Person.PersonID)
    rowsAffected += sqlBuilder.UpdateDatabase(PERSON_SERVICE_PROVIDER_RELATIONSHIP_WORK_RELEASE_REGION_TABLE, sqlConn, sqlTrans)
    sqlBuilder = Nothing
    rowsAffected += OfflineSyncLog.InsertPersonServiceProviderRelationshipRegionReference(PERSON_SERVICE_PROVIDER_RELATIONSHIP_WORK_RELEASE_REGION_TABLE,
                                                                                       Nothing, Me.Person, Me.ServiceProvider, region, OfflineSyncLog.ActionEnum.Insert, sqlConn, sqlTrans)
    Return rowsAffected
  End Function


  ''' <summary>
  ''' Like the service-type delete, but the column names are literal strings and no schema prefix is
  ''' added.
  ''' </summary>
  Private Function SaveDeletedRegionRefrence(ByVal region As Region, ByVal sqlConn As SqlConnection, ByVal sqlTrans As SqlTransaction) As Integer
    Dim rowsAffected As Integer

    rowsAffected = 0
    Using sqlCommand = New SqlCommand With {.Connection = sqlConn, .Transaction = sqlTrans}
      Dim sqlText As Text.StringBuilder
      Dim sqlParameterServiceProvider As SqlClient.SqlParameter
      Dim sqlParameterRegion As SqlClient.SqlParameter
      Dim sqlParameterPerson As SqlClient.SqlParameter

      sqlParameterServiceProvider = CreateNewSqlParameter(RegionReferenceServiceProviderIDDescriptor, Me.ServiceProvider.ServiceProviderID)
      sqlParameterRegion = CreateNewSqlParameter(RegionReferenceRegionIDDescriptor, region.PrimaryKey)
      sqlParameterPerson = CreateNewSqlParameter(RegionReferencePersonIDDescriptor, Me.Person.PersonID)

      sqlCommand.Parameters.AddRange({sqlParameterServiceProvider, sqlParameterRegion, sqlParameterPerson})

      sqlText = New Text.StringBuilder
      sqlText.Append("DELETE FROM <TableName> WHERE <ServiceProviderIDColumn> = <ServiceProviderIDValue> AND <RegionIDColumn> = <RegionIDColumnValue> AND <PersonIDColumn> = <PersonIDColumnValue>")

      sqlText.Replace("<TableName>", PERSON_SERVICE_PROVIDER_RELATIONSHIP_WORK_RELEASE_REGION_TABLE)
      sqlText.Replace("<ServiceProviderIDColumn>", "ServiceProviderID")
      sqlText.Replace("<ServiceProviderIDValue>", sqlParameterServiceProvider.ParameterName)
      sqlText.Replace("<RegionIDColumn>", "RegionID")
      sqlText.Replace("<RegionIDColumnValue>", sqlParameterRegion.ParameterName)
      sqlText.Replace("<PersonIDColumn>", "PersonID")
      sqlText.Replace("<PersonIDColumnValue>", sqlParameterPerson.ParameterName)

      sqlCommand.CommandText = sqlText.ToString

      rowsAffected += sqlCommand.ExecuteNonQuery
    End Using
    rowsAffected += OfflineSyncLog.InsertPersonServiceProviderRelationshipRegionReference(PERSON_SERVICE_PROVIDER_RELATIONSHIP_WORK_RELEASE_REGION_TABLE,
                                                                                         Nothing, Me.Person, Me.ServiceProvider, region, OfflineSyncLog.ActionEnum.Delete, sqlConn, sqlTrans)

    Return rowsAffected
  End Function


#End Region

#Region "IsPropertyUsedInClass"
  ''' <summary>
  ''' Shadows the base shared check: the gateway-sync descriptor counts as used for every intent,
  ''' and every other descriptor is decided by PersonRelationship.
  ''' </summary>
  Protected Shared Shadows Function IsPropertyUsedInClass(ByVal propertyDescriptor As BusinessEntityPropertyDescriptor, ByVal intent As BusinessEntityBase.IsPropertyUsedIntentEnum) As Boolean
    If propertyDescriptor Is SynchronisedByGatewayDescriptor Then Return True

    Return PersonRelationship.IsPropertyUsedInClass(propertyDescriptor, intent)
  End Function
#End Region

#Region "Options"

  ''' <summary>
  ''' A single options instance is shared by all relationships of this type. VB initialises the
  ''' Static local once.
  ''' </summary>
  Public Shared Function Options() As PersonServiceProviderRelationshipOptions
    Static option_ As PersonServiceProviderRelationshipOptions = New PersonServiceProviderRelationshipOptions
    Return option_
  End Function

  Public Class PersonServiceProviderRelationshipOptions
    Inherits PersonRelationshipOptions

    ''' <summary>
    ''' Protected Friend, so outside this assembly only the Options accessor hands out instances.
    ''' </summary>
    Protected Friend Sub New()
      MyBase.New
    End Sub

    Public Function GetDefaultRelationshipDescription() As String
      Return GetDefaultRelationshipCode(PersonRelationshipOptions.PersonRelationshipTypesEnum.ServiceProvider).Field1
    End Function
  End Class
#End Region

  ''' <summary>
  ''' Runs the base rules first. For set requests it assumes the assister is a
  ''' PropertyPermissionAssister. It refuses gateway-locked properties and restricts the region and
  ''' service-type lists to work-release contacts and to values the provider supports.
  ''' </summary>
  Protected Overrides Function IsBusinessRuleCompliant(permissionAssister As PermissionAssister) As Boolean
    Dim propertyAssister As PropertyPermissionAssister

    If MyBase.IsBusinessRuleCompliant(permissionAssister) = False Then Return False

    If permissionAssister.PermissionRequest.HasFlag(PermissionRequestEnum._Set) Then
      propertyAssister = DirectCast(permissionAssister, PropertyPermissionAssister)
      ' On entities synchronised by either gateway, the names in that gateway's list cannot be
      ' set.
      If Me.SynchronisedByGateway.Contains(GatewayApplicationEnum._BusinessCraft) AndAlso GetGatewayBusinessCraftUnSettableProperties().Contains(permissionAssister.Name) Then Return False
      If Me.SynchronisedByGateway.Contains(GatewayApplicationEnum._AchieveZoho) AndAlso GetGatewayAchieveZohoUnSettableProperties().Contains(permissionAssister.Name) Then Return False

      If String.Equals(permissionAssister.Name, WorkReleaseRegionsDescriptor.Name) Then
        If Not (Me.IsWorkReleaseContact Or Me.IsDefectWorkReleaseContact) Then Return False
        If propertyAssister.IsValueSet Then
          Dim region As Region
          ' DirectCast throws if a value of another type arrives, while Nothing is allowed
          ' through.
          region = DirectCast(propertyAssister.Value, Region)
          If region IsNot Nothing Then
            ' A region value that is not a system region is refused unless that value is, or
            ' inherits from, some provider region.
            If Not region.IsSystemRegion AndAlso Not Me.ServiceProvider.Regions.Any(Function(r) region.IsOrInheritsFrom(r)) Then Return False
          End If
        End If
      End If

      If String.Equals(permissionAssister.Name, WorkReleaseServiceTypesDescriptor.Name) Then
        If Not (Me.IsWorkReleaseContact Or Me.IsDefectWorkReleaseContact) Then Return False
        If propertyAssister.IsValueSet Then
          Dim serviceType As ServiceType
          ' Unlike regions, a missing or wrong-typed value is refused here. Provider membership is
          ' checked by data key, not by instance.
          serviceType = TryCast(propertyAssister.Value, ServiceType)
          If serviceType Is Nothing Then Return False
          If Not (serviceType.IsSystemType OrElse Me.ServiceProvider.ServiceTypes.Contains(serviceType, IDataKeySupport.GetComparerByDataKey())) Then Return False
        End If
      End If

    End If

    ' For unset requests only the first gateway's list is applied; the second list affects set
    ' requests only.
    If permissionAssister.PermissionRequest.HasFlag(PermissionRequestEnum.Unset) AndAlso Me.SynchronisedByGateway.Contains(GatewayApplicationEnum._BusinessCraft) AndAlso GetGatewayBusinessCraftUnSettableProperties().Contains(permissionAssister.Name) Then Return False

    Return True
  End Function

  ''' <summary>
  ''' The set is built on the first call and cached in the shared field. It holds the names of the
  ''' two description properties and the same-return-relationship property.
  ''' </summary>
  Private Shared Function GetGatewayBusinessCraftUnSettableProperties() As HashSet(Of String)
    If m_GatewayBusinessCraftUnSettablePropertyNameHashset Is Nothing Then
      Dim newSet = New HashSet(Of String)
      Dim addAction As Action(Of BusinessEntityPropertyDescriptor) = Sub(propertyDescriptor As BusinessEntityPropertyDescriptor) newSet.Add(propertyDescriptor.Name)

      addAction(PersonRelationship.DescriptionDescriptor)
      addAction(PersonRelationship.Description2Descriptor)
      addAction(PersonRelationship.SameReturnRelationshipDescriptor)
      m_GatewayBusinessCraftUnSettablePropertyNameHashset = newSet

    End If

    Return m_GatewayBusinessCraftUnSettablePropertyNameHashset
  End Function

  Private Shared Function GetGatewayAchieveZohoUnSettableProperties() As HashSet(Of String)

    ' The Static local gives one shared set holding only the Description property name.
    Static gatewayAchieveZohoUnSettablePropertyNameHashset As New HashSet(Of String) From {PersonRelationship.DescriptionDescriptor.Name}

    Return gatewayAchieveZohoUnSettablePropertyNameHashset
  End Function


  ''' <summary>
  ''' Adds the region-scope warning after the base validation.
  ''' </summary>
  Public Overrides Sub Validate()
    MyBase.Validate()

    ValidateWhsRegion()
  End Sub

  Private Sub ValidateWhsRegion()
    ' Returns early when there is no provider, or when the provider's regions are not
    ' instantiated, so validation never forces a load of them.
    If m_ServiceProvider Is Nothing Then Return

    If Not m_ServiceProvider.AreRegionsInstantiated Then Return

    Dim warning As String

    warning = Nothing

    ' A warning is raised if any region is non-null, not a system region and not within a provider
    ' region. For example, with provider regions {A}, contact regions {B}, where B is outside A,
    ' give the warning.
    If Me.WorkReleaseRegions IsNot Nothing AndAlso Not Me.WorkReleaseRegions.All(Function(r) r Is Nothing OrElse r.IsSystemRegion OrElse Me.ServiceProvider.Regions.Any(Function(x) r.IsOrInheritsFrom(x))) Then
      warning = "Contact's Region is outside the scope of the Service Provider's Regions"
    End If

    ' Passing Nothing clears a warning left by an earlier check.
    Me.SetWarning(WorkReleaseRegionsDescriptor, warning)

  End Sub

#Region "Variables"
  Private m_ServiceProvider As ServiceProvider
  Private m_IsPrimaryContact As Boolean
  Private m_IsWhsContact As Boolean
  Private m_IsDefectWorkReleaseContact As Boolean
  Private m_IsWorkReleaseContact As Boolean
  Private m_IsDatabuildOrdersContact As Boolean
  Private m_IsDatabuildAccountsContact As Boolean
  ''' <summary>
  ''' Stays Nothing until the first late load; the save, cancel and end methods skip it while it is
  ''' Nothing.
  ''' </summary>
  Private m_WorkReleaseRegions As BusinessEntityReferenceCollection(Of Region)
  Private m_WorkReleaseServiceTypes As BusinessEntityReferenceCollection(Of ServiceType)

  ''' <summary>
  ''' Cache for GetGatewayBusinessCraftUnSettableProperties, built on first use.
  ''' </summary>
  Private Shared m_GatewayBusinessCraftUnSettablePropertyNameHashset As HashSet(Of String)
#End Region

End Class
