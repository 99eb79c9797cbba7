' Models a defect raised against a job as a specialised job activity. It holds the defect's
' description, detail, action taken, service type, category and back-charge data, plus an optional
' link to another job activity and a late-loaded set of locations. Property setters trim text,
' validate at once, and raise change notifications both for the property and for the read-only
' properties derived from it. Load first makes sure the shared defect service is cached using the
' caller's connection, then builds a load builder that writes database values straight into
' backing fields. Saving adds the defect columns to the base save builder and writes location link
' rows from the location collection's insert and delete buckets.
Imports System.Data.SqlClient
Imports FenvoRix.Foundation

<ClassPermissionToken(PermissionCodeEnum.Jobs)>
<ClassPermissionToken(PermissionCodeEnum.Default)>
Public Class DefectActivity
  Inherits JobActivity
#Region " Constracters / Destructors "
  Public Const DEFECT_ACTION_MAX_LENGTH = 500
  Public Const DEFECT_DESCRIPTION_MAX_LENGTH = 500
  Public Const DEFECT_TITLE_MAX_LENGTH = 50

  ''' <summary>
  ''' All public constructors funnel into this one. The flag decides whether the shared defect
  ''' service is fetched; on first use that fetch loads it from the database, so the test-only
  ''' overload passes False to need no connection. Text fields start as empty strings, while
  ''' DefectType starts as Nothing, so ValidateDefectType reports a missing service type until one
  ''' is set.
  ''' </summary>
  Private Sub New(setDefectService As Boolean)
    MyBase.New()

    'Get a reference to the Defect Service
    If setDefectService Then
      ' Every instance built this way refers to the same cached service object held in
      ' s_DefectService.
      Me.m_Service = GetDefectService()
    End If

    'Set the default values
    Me.m_DefectAction = String.Empty
    Me.m_DefectDetail = String.Empty
    Me.m_DefectDescription = String.Empty
    Me.m_DefectType = Nothing

  End Sub

  ''' <summary>
  ''' The load builder's factory calls this constructor through New TDefectActivity, so each loaded
  ''' row gets the cached service. Load ensures the cache is filled on the caller's connection
  ''' beforehand, so no extra connection is opened here.
  ''' </summary>
  Public Sub New()
    Me.New(True)

  End Sub

  ''' <summary>
  ''' The default constructor still runs first and fetches the defect service, which the supplied
  ''' service then replaces.
  ''' </summary>
  Public Sub New(activityService As Service)
    Me.New()

    Me.Service = activityService

  End Sub

  ''' <summary>
  ''' The argument is never read; only its Object type tells this overload apart, and it skips
  ''' fetching the defect service.
  ''' </summary>
  Public Sub New(isBeingRanInAutomatedTests As Object) 'Used By Automated Test Cases Only
    Me.New(False)

  End Sub

#End Region

#Region " Properties "

  ''' <summary>
  ''' Derived from DefectDescription, e.g. "Cracked tile" gives "[Defect] Cracked tile", which is
  ''' why the DefectDescription setter also notifies DescriptionDescriptor.
  ''' </summary>
  Public Overrides ReadOnly Property Description As String
    <DebuggerStepThrough()>
    Get
      Return "[Defect] " & DefectDescription
    End Get
  End Property

  ''' <summary>
  ''' The setter strips the time before comparing, so values on the same calendar day count as
  ''' unchanged: setting 14:00 on a day already stored as that day's midnight does nothing.
  ''' </summary>
  Public Overrides Property ForecastedStartDate As Date
    <DebuggerStepThrough()>
    Get
      Return MyBase.ForecastedStartDate
    End Get
    Set(value As Date)

      'Remove the time...
      value = value.Date

      'Has the Forecasted Start Date changed?
      If Not Date.Equals(value, MyBase.ForecastedStartDate) Then

        'Flag that we are changing the start date
        OnPropertyChanging()

        'Set the date...
        SetForecastedStartDate(value.Date)

      End If

    End Set
  End Property

  Private m_DefectAction As String
  ''' <summary>
  ''' The action taken during a defect
  ''' </summary>
  <BusinessEntityPropertyDescriptor(SqlDbType.VarChar, IsNullable:=True, MaxLength:=1073741823, EditableOffline:=True)>
  <PropertyPermissionToken(PermissionCodeEnum.Defects)>
  Public Property DefectAction As String
    <DebuggerStepThrough()>
    Get
      Return m_DefectAction
    End Get
    Set(value As String)
      ' Trimming only non-empty values keeps Nothing as Nothing. VB string comparison treats
      ' Nothing and "" as equal, so switching between them raises no change.
      If Not String.IsNullOrEmpty(value) Then
        value = value.Trim
      End If
      If value <> m_DefectAction Then
        OnPropertyChanging()
        m_DefectAction = value ' Must be set before ValidateStringProperty() is called
        ValidateStringProperty(DefectActionDescriptor, DefectAction)
        OnPropertyChanged(DefectActionDescriptor)
      End If
    End Set
  End Property

  ''' <summary>
  ''' Shared descriptor resolved from the property lambda; this class uses it as the property's
  ''' identity for change notifications, validation errors and the save and load column mappings.
  ''' </summary>
  Public Shared ReadOnly DefectActionDescriptor As BusinessEntityPropertyDescriptor = BusinessEntityPropertyDescriptor.GetPropertyDescriptor(Of DefectActivity, String)(Function(x) x.DefectAction)

  Private m_DefectDescription As String
  ''' <summary>
  ''' A description of the defect
  ''' </summary>
  <BusinessEntityPropertyDescriptor(SqlDbType.VarChar, IsNullable:=True, MaxLength:=250, EditableOffline:=True, BusinessRequirement:=ValidationRequirementEnum.Mandatory)>
  <PropertyPermissionToken(PermissionCodeEnum.Defects)>
  Public Property DefectDescription As String
    <DebuggerStepThrough()>
    Get
      Return m_DefectDescription
    End Get
    Set(value As String)
      If Not String.IsNullOrEmpty(value) Then
        value = value.Trim
      End If
      If value <> m_DefectDescription Then
        OnPropertyChanging()
        m_DefectDescription = value ' Must be set before ValidateStringProperty() is called
        ValidateStringProperty(DefectDescriptionDescriptor, DefectDescription)
        OnPropertyChanged(DefectDescriptionDescriptor)
        ' Description is built from this value, so its listeners are told as well.
        OnPropertyChanged(DescriptionDescriptor)
      End If
    End Set
  End Property

  Public Shared ReadOnly DefectDescriptionDescriptor As BusinessEntityPropertyDescriptor = BusinessEntityPropertyDescriptor.GetPropertyDescriptor(Of DefectActivity, String)(Function(x) x.DefectDescription)

  Private m_DefectDetail As String

  ''' <summary>
  ''' Further detail about the defect
  ''' </summary>
  <BusinessEntityPropertyDescriptor(SqlDbType.VarChar, IsNullable:=True, MaxLength:=1073741823, EditableOffline:=True)>
  <PropertyPermissionToken(PermissionCodeEnum.Defects)>
  Public Property DefectDetail As String
    <DebuggerStepThrough()>
    Get
      Return m_DefectDetail
    End Get
    Set(value As String)
      If Not String.IsNullOrEmpty(value) Then
        value = value.Trim
      End If
      If value <> m_DefectDetail Then
        OnPropertyChanging()
        m_DefectDetail = value ' Must be set before ValidateStringProperty() is called
        ValidateStringProperty(DefectDetailDescriptor, DefectDetail)
        OnPropertyChanged(DefectDetailDescriptor)
      End If
    End Set
  End Property

  Public Shared ReadOnly DefectDetailDescriptor As BusinessEntityPropertyDescriptor = BusinessEntityPropertyDescriptor.GetPropertyDescriptor(Of DefectActivity, String)(Function(x) x.DefectDetail)

  <BusinessEntityPropertyDescriptor()>
  Public Overrides ReadOnly Property ServiceTypeDescription As String
    Get
      ' Falls back to the base description when no defect type is chosen; the DefectType setter
      ' raises this property's change so bound displays refresh.
      Return If(DefectType Is Nothing, MyBase.ServiceTypeDescription, DefectTypeDescription)
    End Get
  End Property

  Private m_DefectType As ServiceType
  ''' <summary>
  ''' The service type of the defect
  ''' </summary>
  <BusinessEntityPropertyDescriptor(SqlDbType.UniqueIdentifier, IsNullable:=True, EditableOffline:=True)>
  <PropertyPermissionToken(PermissionCodeEnum.Defects)>
  Public Property DefectType As ServiceType
    <DebuggerStepThrough()>
    Get
      Return m_DefectType
    End Get
    Set(value As ServiceType)
      ' Uses reference comparison, so a different ServiceType instance with the same key still
      ' counts as a change. Validation runs inside the setter so the error state follows each
      ' edit, and the description and service type description notifications follow because both
      ' derive from this value.
      If value IsNot m_DefectType Then
        OnPropertyChanging()
        m_DefectType = value
        ValidateDefectType()
        OnPropertyChanged(DefectTypeDescriptor)
        OnPropertyChanged(DefectTypeDescriptionDescriptor)
        OnPropertyChanged(ServiceTypeDescriptionDescriptor)
      End If
    End Set
  End Property

  Public Shared ReadOnly DefectTypeDescriptor As BusinessEntityPropertyDescriptor = BusinessEntityPropertyDescriptor.GetPropertyDescriptor(Of DefectActivity, ServiceType)(Function(x) x.DefectType)

  <BusinessEntityPropertyDescriptor()>
  Public ReadOnly Property DefectTypeDescription As String
    <DebuggerStepThrough()>
    Get
      ' Gives an empty string when no type is set, whereas DefectCategoryDescription gives Nothing
      ' in the same case.
      Return If(DefectType Is Nothing, String.Empty, DefectType.Description)
    End Get
  End Property

  Public Shared ReadOnly DefectTypeDescriptionDescriptor As BusinessEntityPropertyDescriptor = BusinessEntityPropertyDescriptor.GetPropertyDescriptor(Of DefectActivity, String)(Function(x) x.DefectTypeDescription)

  Private m_DefectCategory As DefectCategory
  <BusinessEntityPropertyDescriptor(SqlDbType.UniqueIdentifier, DatabaseColumnName:="DefectCategoryID", EditableOffline:=True, IsForeignKey:=True)>
  <PropertyPermissionToken(PermissionCodeEnum.Defects)>
  Public Property DefectCategory As DefectCategory
    <DebuggerStepThrough()>
    Get
      Return m_DefectCategory
    End Get
    Set(value As DefectCategory)
      ' Uses Object.Equals rather than the reference test DefectType uses, so the DefectCategory
      ' type's own Equals decides whether a change is raised.
      If Not Object.Equals(value, m_DefectCategory) Then
        Me.OnPropertyChanging()
        m_DefectCategory = value
        Me.ValidateDefectCategory()
        Me.OnPropertyChanged(DefectCategoryDescriptor)
        Me.OnPropertyChanged(DefectCategoryDescriptionDescriptor)
      End If
    End Set
  End Property
  Public Shared ReadOnly DefectCategoryDescriptor As BusinessEntityPropertyDescriptor = BusinessEntityPropertyDescriptor.GetPropertyDescriptor(Of DefectActivity, DefectCategory)(Function(x) x.DefectCategory)

  <BusinessEntityPropertyDescriptor()>
  Public ReadOnly Property DefectCategoryDescription As String
    Get
      If Me.DefectCategory IsNot Nothing Then
        Return Me.DefectCategory.Name
      End If
      Return Nothing
    End Get
  End Property

  Public Shared ReadOnly DefectCategoryDescriptionDescriptor As BusinessEntityPropertyDescriptor = BusinessEntityPropertyDescriptor.GetPropertyDescriptor(Of DefectActivity, String)(Function(x) x.DefectCategoryDescription)

  ''' <summary>
  ''' The setter is private; only LinkJobActivity changes it. It is saved as the linked activity's
  ''' key, or NULL when unlinked.
  ''' </summary>
  Private m_LinkedJobActivity As JobActivity

  <BusinessEntityPropertyDescriptor(SqlDbType.UniqueIdentifier, IsNullable:=True, EditableOffline:=True)>
  Public Property LinkedJobActivity As JobActivity
    Get
      Return m_LinkedJobActivity
    End Get
    Private Set(value As JobActivity)
      If value IsNot m_LinkedJobActivity Then
        m_LinkedJobActivity = value
        OnPropertyChanged(LinkedJobActivityDescriptor)
      End If
    End Set
  End Property
  Public Shared LinkedJobActivityDescriptor As BusinessEntityPropertyDescriptor = BusinessEntityPropertyDescriptor.GetPropertyDescriptor(Of DefectActivity, JobActivity)(Function(da) da.LinkedJobActivity)

  ''' <summary>
  ''' Receives the raw linked key from the load builder; loading stores only this key and does not
  ''' set LinkedJobActivity.
  ''' </summary>
  Public Property LinkedJobActivityIDOnLoad As Guid?

  ''' <summary>
  ''' Key that InitializeLinkedJobActivity looks up among the job's activities.
  ''' </summary>
  Private m_LinkedJobActivityID As Guid?

  Private m_IsBackCharged As Boolean
  <BusinessEntityPropertyDescriptor(SqlDbType.Bit, IsNullable:=True, EditableOffline:=True)>
  <PropertyPermissionToken(PermissionCodeEnum.Defects)>
  Public Property IsBackCharged As Boolean
    Get
      Return m_IsBackCharged
    End Get
    Set(value As Boolean)
      ' Object.Equals boxes both Booleans and compares them by value.
      If Not [Object].Equals(value, m_IsBackCharged) Then
        m_IsBackCharged = value
        OnPropertyChanged(IsBackChargedDescriptor)
      End If
    End Set
  End Property
  Public Shared ReadOnly IsBackChargedDescriptor As BusinessEntityPropertyDescriptor = BusinessEntityPropertyDescriptor.GetPropertyDescriptor(Of DefectActivity, Boolean)(Function(d) d.IsBackCharged)

  Private m_BackChargedServiceProvider As ServiceProvider
  <BusinessEntityPropertyDescriptor(SqlDbType.UniqueIdentifier, IsNullable:=True, EditableOffline:=True, DatabaseColumnName:="BackChargedServiceProviderID")>
  <PropertyPermissionToken(PermissionCodeEnum.Defects)>
  Public Property BackChargedServiceProvider As ServiceProvider
    Get
      Return m_BackChargedServiceProvider
    End Get
    Set(value As ServiceProvider)
      ' BackChargedServiceProviderPreferredName is derived from this value, so it is notified too.
      If Not [Object].Equals(value, m_BackChargedServiceProvider) Then
        m_BackChargedServiceProvider = value
        OnPropertyChanged(BackChargedServiceProviderDescriptor)
        OnPropertyChanged(BackChargedServiceProviderPreferredNameDescriptor)

      End If
    End Set
  End Property
  Public Shared ReadOnly BackChargedServiceProviderDescriptor As BusinessEntityPropertyDescriptor = BusinessEntityPropertyDescriptor.GetPropertyDescriptor(Of DefectActivity, ServiceProvider)(Function(d) d.BackChargedServiceProvider)

  Private m_BackChargedAmount As Decimal
  <BusinessEntityPropertyDescriptor(SqlDbType.Decimal, IsNullable:=True, EditableOffline:=True)> _
  <PropertyPermissionToken(PermissionCodeEnum.Defects)> _
  Public Property BackChargedAmount As Decimal
    Get
      Return Me.m_BackChargedAmount
    End Get
    Set(value As Decimal)
      If Not [Decimal].Equals(value, Me.m_BackChargedAmount) Then
        Me.m_BackChargedAmount = value
        Me.OnPropertyChanged(BackChargedAmountDescriptor)
      End If
    End Set
  End Property
  Public Shared ReadOnly BackChargedAmountDescriptor As BusinessEntityPropertyDescriptor = BusinessEntityPropertyDescriptor.GetPropertyDescriptor(Of DefectActivity, [Decimal])(Function(d) d.BackChargedAmount)

  Private m_DefectLocations As DefectActivityLocationReferenceCollection
  <BusinessEntityPropertyDescriptor(EditableOffline:=True)>
  <PropertyPermissionToken(PermissionCodeEnum.Defects)>
  Public ReadOnly Property DefectLocations As BusinessEntityReferenceCollection(Of Location)
    Get
      ' The first read may go to the database through EnsureDefectLocationIsLateLoaded with no
      ' caller connection, so the late-load helper obtains one from Connectivity.
      EnsureDefectLocationIsLateLoaded()
      Return m_DefectLocations
    End Get
  End Property
  Public Shared ReadOnly DefectLocationsDescriptor As BusinessEntityPropertyDescriptor = BusinessEntityPropertyDescriptor.GetPropertyDescriptor(Of DefectActivity, BusinessEntityReferenceCollection(Of Location))(Function(d) d.DefectLocations)

  <BusinessEntityPropertyDescriptor()>
  Public Overrides ReadOnly Property DatabuildOrders As IEnumerable(Of JobDatabuildOrder)
    Get
      ' Needs a containing job, because the orders are taken from the job.
      If Me.Job Is Nothing Then
        Throw New InvalidOperationException("Cannot access an Activity's Databuild Orders while the Activity has no containing Job.")
      End If
      ' Where is lazy, so DefectType is read when the result is enumerated, not when the property
      ' is read. With no DefectType, every item fails the test and the sequence is empty.
      Return Me.Job.DatabuildOrders.Where(Function(dbo) Me.DefectType IsNot Nothing AndAlso dbo.ServiceType.PrimaryKey = Me.DefectType.PrimaryKey)
    End Get
  End Property

  <BusinessEntityPropertyDescriptor()>
  Public Overrides ReadOnly Property Orders As IEnumerable(Of JobOrder)
    Get
      If Me.Job Is Nothing Then
        Throw New InvalidOperationException("Cannot access an Activity's Orders while the Activity has no containing Job.")
      End If
      ' Same rule as DatabuildOrders, but it matches the order's ServiceTypeID directly against
      ' the defect type's key.
      Return Me.Job.Orders.Where(Function(o) Me.DefectType IsNot Nothing AndAlso o.ServiceTypeID = Me.DefectType.PrimaryKey)
    End Get
  End Property


  <BusinessEntityPropertyDescriptor(FriendlyName:="Defect Location")>
  Public ReadOnly Property DefectLocationsCommaDelimited As String
Get
	Dim delimter As String = ", "

	' Reading this triggers the location late load. Names are joined in Sequence order: Kitchen
	' (2) and Hall (1) give "Hall, Kitchen", and no locations give "". The location collection's
	' OnListChanged raises this property's change.
	Return String.Join(delimter, Me.DefectLocations.OrderBy(Function(dl) dl.Sequence).Select(Function(dl) dl.Name))
End Get

  End Property

  Public Shared ReadOnly DefectLocationsCommaDelimitedDescriptor As BusinessEntityPropertyDescriptor = BusinessEntityPropertyDescriptor.GetPropertyDescriptor(Of DefectActivity, String)(Function(d) d.DefectLocationsCommaDelimited)
  <BusinessEntityPropertyDescriptor()>
  Public ReadOnly Property BackChargedServiceProviderPreferredName As String
    Get
      ' Returns an empty string rather than Nothing when no provider is set.
      If Me.BackChargedServiceProvider IsNot Nothing Then
        Return Me.BackChargedServiceProvider.OrganisationPreferredName
      Else
        Return String.Empty
      End If
    End Get

  End Property
  Public Shared ReadOnly BackChargedServiceProviderPreferredNameDescriptor As BusinessEntityPropertyDescriptor = BusinessEntityPropertyDescriptor.GetPropertyDescriptor(Of DefectActivity, String)(Function(d) d.BackChargedServiceProviderPreferredName)

#End Region

#Region " Methods "


  ''' <summary>
  ''' Tooltips show the stored text unchanged, including Nothing when it was never loaded.
  ''' </summary>
  Public Function GetDefectActionToolTip() As String
 Return DefectAction
  End Function

  Public Function GetDefectDetailToolTip() As String
 Return DefectDetail
  End Function

  ''' <summary>
  ''' Builds one line with the category name and, only when the gateway synchronisation option is
  ''' on, a second line with the category's sync status. AppendLine leaves a trailing newline after
  ''' the last line.
  ''' </summary>
  Public Function GetDefectCatagoryToolTip() As String
    If Me.DefectCategory Is Nothing Then
      Return Nothing
    Else
      Dim builder As New Text.StringBuilder
      builder.AppendLine(Me.DefectCategory.Name)

      If OnSiteBusinessEntityBase.Options.SynchronisedWithClientPortalGateway Then
        If Me.DefectCategory.IsSynchronisedWithClientPortal Then
          builder.AppendLine("Is Synchronised With Client Portal")
        Else
          builder.AppendLine("Is Not Synchronised With Client Portal")
        End If
      End If
      Return builder.ToString
    End If


  End Function

#End Region

  ''' <summary>
  ''' Answers False for defects; the forecasted start date changes through the ForecastedStartDate
  ''' setter, and the OnPropertyChanged override turns those changes into reforecast events.
  ''' </summary>
  Protected Overrides ReadOnly Property ShouldRecalculateForecastedStartDate As Boolean
    Get
      Return False
    End Get
  End Property

#Region " Late Loading "

  ''' <summary>
  ''' Process-wide cache of the defect service, shared by all instances. It stays Nothing until a
  ''' load succeeds, so a failed load is retried on the next call.
  ''' </summary>
  Private Shared s_DefectService As Service = Nothing
  ''' <summary>
  ''' Ensures that the defect service is constructed
  ''' </summary>
  ''' <param name="sqlConn">An active sql connection</param>
  ''' <param name="sqlTrans">An active transaction</param>
  Public Shared Sub EnsureDefectActivityServiceIsLoaded(Optional sqlConn As SqlConnection = Nothing, Optional sqlTrans As SqlClient.SqlTransaction = Nothing)

    'Only attempt to reload Defect service is it has not previously been loaded successfully...
    If s_DefectService Is Nothing Then

      ' Loads the services of the defect service type and keeps the one whose SystemCode is
      ' "Defect Service". First throws if none matches, and the cache is then left as Nothing.
      Dim loadOptions = New Service.ServiceLoadOptions With {.ServiceType = ServiceType.GetDefectServiceType}

      ' CompareExchange stores the loaded service only if the cache is still Nothing. If two
      ' threads pass the Nothing check together, both load but only the first result is kept. A
      ' caller's transaction is passed on so the load runs inside it.
      If sqlConn IsNot Nothing Then
        'Use the existing sql connection
  Threading.Interlocked.CompareExchange(s_DefectService, Service.Load(loadOptions, sqlConn, sqlTrans).First(Function(s) s.SystemCode = "Defect Service"), Nothing)
      Else
        'Activity by Activity
        Using sqlCon = OnSiteBusinessEntityBase.Connectivity.GetSqlConnection
          ' Without a caller connection, a connection is opened here and the Using block disposes
          ' it once the load finishes.
          sqlCon.Open()
          Threading.Interlocked.CompareExchange(s_DefectService, Service.Load(loadOptions, sqlCon).First(Function(s) s.SystemCode = "Defect Service"), Nothing)
        End Using
      End If

    End If

  End Sub

#End Region

#Region " FID-1816, FID-1804 "
  Public Overrides Sub RemoveAllActivityLinks()
 ' Base links are cleared first, then this defect's own link.
 MyBase.RemoveAllActivityLinks()
 LinkJobActivity(Nothing) '' Will call this.LinkedJobActivity.RemoveDefectActivityLink() which will set this.LinkedJobActivity to Nothing
  End Sub

  ''' <summary>
  ''' Provide a way to hookup from a Defect Activity to Any Job Activity.
  ''' </summary>
  Public Sub LinkJobActivity(jobActivityToLink As JobActivity)
 ' The old link is kept so it can be told about an unlink. Only a change to Nothing calls the old
 ' activity's RemoveDefectActivityLink; linking to another activity just replaces the reference.
 Dim oldJobActivity = Me.LinkedJobActivity
 Me.LinkedJobActivity = jobActivityToLink
 If jobActivityToLink Is Nothing AndAlso oldJobActivity IsNot Nothing Then
   oldJobActivity.RemoveDefectActivityLink(Me)
 End If
  End Sub

  ''' <summary>
  ''' Chooses, among activities whose service type key matches serviceTypeId and that have a
  ''' provider, the one with the lowest Sequence. For example, sequence 3 with provider A and
  ''' sequence 1 with provider B gives B; no match gives Nothing. Each activity needs a Service with
  ''' a Type, or the filter throws.
  ''' </summary>
  Public Shared Function GetAutoAssignServiceProvider(activities As IEnumerable(Of Activity), serviceTypeId As Guid) As ServiceProvider

Dim activityWithSP =
	(From a In activities
	 Where a.Service.Type.PrimaryKey.Equals(serviceTypeId)
	 Where a.ServiceProvider IsNot Nothing
	 Order By a.Sequence
	).FirstOrDefault

Return If(activityWithSP Is Nothing, Nothing, activityWithSP.ServiceProvider)

End Function

  Private Shared Function GetDefectService() As Service
    ' Fills the cache on first use with a connection of its own, then returns whatever is cached.
    EnsureDefectActivityServiceIsLoaded()
    Return s_DefectService
  End Function

  Private Sub InitializeLinkedJobActivity()

    ' Resolves the link only when no object is set and a key is held. It needs Job, and if no
    ' activity of the job has that key the link stays Nothing.
    If m_LinkedJobActivity Is Nothing AndAlso Me.m_LinkedJobActivityID.HasValue Then

      m_LinkedJobActivity = Me.Job.Activities.FirstOrDefault(Function(da) Object.Equals(da.PrimaryKey, m_LinkedJobActivityID.Value))

    End If

  End Sub


#End Region

#Region " Base Class Overrides "

  ''' <summary>
  ''' Gets a JobActivityEnum to represent the type of Activity.
  ''' </summary>
  ''' <returns>The Job Activity Type</returns>
  Protected Overrides Function GetJobActivityType() As JobActivityTypeEnum
    Return JobActivityTypeEnum.DefectActivity
  End Function

  Protected Overrides Sub OnPropertyChanged(propertyDescriptor As BusinessEntityPropertyDescriptor, Optional behaviour As PropertyChangeBehaviourEnum = PropertyChangeBehaviourEnum.None)
    ' The base notification runs first. A forecast date change then raises the reforecast-needed
    ' event followed by the reforecast-triggered event.
    MyBase.OnPropertyChanged(propertyDescriptor, behaviour)

    If propertyDescriptor Is ForecastedStartDateDescriptor Then

      Me.OnReforecastNeeded(EventArgs.Empty)

      Me.OnReforecastTriggered(propertyDescriptor)

    End If

  End Sub

  Protected Overrides Function IsCarbonCopyable() As Boolean
    Return False
  End Function

  Protected Overrides Sub CancelSaveEntityInternal()
    MyBase.CancelSaveEntityInternal()
    ' The location collection is only touched if it was ever loaded; while it is Nothing, no
    ' location changes can be pending.
    If m_DefectLocations IsNot Nothing Then m_DefectLocations.CancelSaveEntities()
  End Sub

  Protected Overrides Sub EndSaveEntityInternal()
    MyBase.EndSaveEntityInternal()
    If m_DefectLocations IsNot Nothing Then
      ' Pending inserts and deletes of location links are both finalised after a successful save.
      m_DefectLocations.EndSaveEntities()
      m_DefectLocations.EndSaveDeletedEntities()
    End If
  End Sub

  Protected Overrides Sub EndLoadEntityInternal()
    MyBase.EndLoadEntityInternal()
    If m_DefectLocations IsNot Nothing Then
      ' Only a location collection already loaded by the time the entity finishes loading is
      ' finalised.
      m_DefectLocations.EndLoadEntities()
    End If
  End Sub

  Protected Overrides Function GetSaveBuilder() As SqlBuilder
    Dim builder As SqlBuilder = MyBase.GetSaveBuilder()
    ' Guid.Empty together with SaveGuidEmptyAsNull writes NULL for a missing reference. This is
    ' used for the linked activity, the defect type and the back-charged provider.
    builder.AddColumn(DefectActivity.LinkedJobActivityDescriptor, If(Me.LinkedJobActivity Is Nothing, Guid.Empty, Me.LinkedJobActivity.PrimaryKey)).SaveGuidEmptyAsNull = True
    builder.AddColumn(DefectDescriptionDescriptor, Me.DefectDescription)
    builder.AddColumn(DefectDetailDescriptor, Me.DefectDetail)
    builder.AddColumn(DefectActionDescriptor, Me.DefectAction)
    ' Unlike the other references, the category has no empty fallback, so a category is required
    ' here; ValidateDefectCategory reports when it is missing.
    builder.AddColumn(DefectCategoryDescriptor, Me.DefectCategory.PrimaryKey)
    builder.AddColumn(DefectTypeDescriptor, If(Me.DefectType Is Nothing, Guid.Empty, Me.DefectType.PrimaryKey)).SaveGuidEmptyAsNull = True
    builder.AddColumn(IsBackChargedDescriptor, IsBackCharged)
    builder.AddColumn(BackChargedAmountDescriptor, BackChargedAmount)
    ' The provider is saved by its ServiceProviderID rather than PrimaryKey.
    builder.AddColumn(BackChargedServiceProviderDescriptor, If(BackChargedServiceProvider Is Nothing, Guid.Empty, BackChargedServiceProvider.ServiceProviderID)).SaveGuidEmptyAsNull = True
    Return builder.GetSelf()
  End Function

  Public Overloads Shared Function GetLoadBuilder(Of TDefectActivity As {New, DefectActivity})(serviceDict As IDictionary(Of Guid, Service), defectCategories As IDictionary(Of Guid, DefectCategory), serviceTypeDict As IDictionary(Of Guid, ServiceType), serviceProviderDict As IDictionary(Of Guid, ServiceProvider), userDict As IDictionary(Of Guid, User)) As SqlLoadBuilderWithContext(Of TDefectActivity)

    ' Starts from the base job activity builder, then adds defect columns whose setters write
    ' backing fields directly. Setters are bypassed, so loaded values are not trimmed or validated
    ' and raise no change notifications.
    Dim sqlLoadBuilder = JobActivity.GetLoadBuilder(Of TDefectActivity)(serviceDict, serviceProviderDict, userDict)

    'Defect Activity...
    With sqlLoadBuilder
      ' Rows are turned into new instances through the parameterless constructor and keyed by
      ' activity ID.
      .GetAndSetEntityFactory(Of Guid)(Function() New TDefectActivity).AddDataKeyElement(Activity.ActivityIDDescriptor, Sub(dk, valueFromDatabase) dk.Element1 = valueFromDatabase)
      .AddColumn(Of String)(DefectActionDescriptor, Sub(da, valueFromDatabase) da.m_DefectAction = valueFromDatabase)
      .AddColumn(Of String)(DefectDescriptionDescriptor, Sub(da, valueFromDatabase) da.m_DefectDescription = valueFromDatabase)
      .AddColumn(Of String)(DefectDetailDescriptor, Sub(da, valueFromDatabase) da.m_DefectDetail = valueFromDatabase)
      .AddColumn(Of Guid)(DefectTypeDescriptor, Sub(da, valueFromDatabase)
                                                  Dim dt As ServiceType = Nothing
                                                  ' A type key missing from serviceTypeDict is ignored
                                                  ' silently, leaving DefectType as Nothing.
                                                  If serviceTypeDict.TryGetValue(valueFromDatabase, dt) Then da.m_DefectType = dt
                                                End Sub)
      .AddColumn(Of Boolean)(IsBackChargedDescriptor, Sub(da, valueFromDatabase) da.m_IsBackCharged = valueFromDatabase)
      ' A provider key that is present must exist in serviceProviderDict, or the dictionary
      ' indexer throws KeyNotFoundException.
      .AddColumn(Of Guid?)(BackChargedServiceProviderDescriptor, Sub(da, valueFromDatabase) da.m_BackChargedServiceProvider = If(valueFromDatabase.HasValue, serviceProviderDict(valueFromDatabase.Value), Nothing))
      .AddColumn(Of [Decimal])(BackChargedAmountDescriptor, Sub(da, valueFromDatabase) da.m_BackChargedAmount = valueFromDatabase)
      .AddColumn(Of Guid)(DefectCategoryDescriptor, Sub(da, valueFromDatabase)
                                                      ' Guid.Empty leaves the category as Nothing; any
                                                      ' other key must exist in defectCategories, or the
                                                      ' indexer throws.
                                                      If Not Object.Equals(valueFromDatabase, Guid.Empty) Then
                                                        da.m_DefectCategory = defectCategories(valueFromDatabase)
                                                      End If
                                                    End Sub)
      ' Only the key is kept here; the linked activity object is not looked up during loading.
      .AddColumn(Of Guid?)(LinkedJobActivityDescriptor, Sub(da, valueFromDatabase) da.LinkedJobActivityIDOnLoad = valueFromDatabase)
    End With

    Return sqlLoadBuilder.GetSelf()

  End Function

  Protected Overrides Function SaveDeleted(sqlConn As SqlClient.SqlConnection, Optional sqlTrans As SqlClient.SqlTransaction = Nothing) As Integer
    Dim rowsAffected As Integer = 0

    ' Uses the caller's connection to load the full set of location links, so every link row can
    ' be deleted.
    EnsureDefectLocationIsLateLoaded(sqlConn, sqlTrans)

    ' Removing every location places the links in the delete bucket that the next line sums over.
    ' Link rows are deleted before the base deletes the activity itself.
    Me.DefectLocations.RemoveAll()

    rowsAffected += Me.DefectLocations.DeleteBucket.Sum(Function(dl) Me.SaveDeletedLocationReference(dl, sqlConn, sqlTrans))

    rowsAffected += MyBase.SaveDeleted(sqlConn, sqlTrans)

    Return rowsAffected

  End Function

  ''' <summary>
  ''' Base dependencies are saved first. The location links are written only if the collection was
  ''' ever loaded, since an unloaded collection holds no pending inserts or deletes.
  ''' </summary>
  Protected Overrides Function SaveDependencies(sqlConn As SqlClient.SqlConnection, Optional sqlTrans As SqlClient.SqlTransaction = Nothing) As Integer

    'initialise rows affected
    Dim rowsAffected = MyBase.SaveDependencies(sqlConn, sqlTrans)

    'Only proceed if the defect location collections has been created
    If m_DefectLocations IsNot Nothing Then

      'Insert...
      rowsAffected += Me.DefectLocations.InsertBucket.Sum(Function(dl) Me.SaveCreatedLocationReferenace(dl, sqlConn, sqlTrans))

      'Delete...
      rowsAffected += Me.DefectLocations.DeleteBucket.Sum(Function(dl) Me.SaveDeletedLocationReference(dl, sqlConn, sqlTrans))

    End If

    Return rowsAffected
  End Function

  Public Overloads Shared Function Load(loadOptions As DefectActivityLoadOptions, sqlConn As SqlClient.SqlConnection, Optional sqlTrans As SqlClient.SqlTransaction = Nothing, Optional callEndLoadData As Boolean = True) As IEnumerable(Of DefectActivity)

    ' Filling the service cache on the caller's connection and transaction means the constructors
    ' run by the builder find it ready.
    EnsureDefectActivityServiceIsLoaded(sqlConn, sqlTrans)

    ' The Using block disposes the filter table after loading finishes.
    Using loadOptions.CreateAndPopulateFilterTable(sqlConn, sqlTrans)

      Dim loadBuilder = GetLoadBuilder(Of DefectActivity)(loadOptions.ServiceDict, loadOptions.DefectCategories, loadOptions.ServiceTypeDict, loadOptions.ServiceProviderDict, loadOptions.UserDict)
      ' Passing False leaves the builder's end-load step uncalled, for callers that run it
      ' themselves.
      loadBuilder.EndLoadData = callEndLoadData

      If loadOptions.WasFilterTableCreated Then

        'Checking if a filter table was created...
        Dim sql As New System.Text.StringBuilder(128)
        ' Placeholders are replaced one by one. For example, a filter table named #F, alias a and
        ' column ActivityID give "INNER JOIN #F ft ON a.ActivityID = ft.ActivityID".
        sql.Append("INNER JOIN <FilterTable> ft ON <Alias>.<ActivityID> = ft.<ActivityID>")
        sql.Replace("<FilterTable>", loadOptions.FilterTableName)
        sql.Replace("<Alias>", loadBuilder.DatabaseTableAlias)
        sql.Replace("<ActivityID>", Activity.ActivityIDDescriptor.DatabaseColumnName)

        'Set the join table...
        loadBuilder.DatabaseTableJoinQuery = sql.ToString()

      End If

      'Only defect activities that belong to tasks
      loadBuilder.WhereBuilder.
        Where(JobActivity.JobActivityTypeDescriptor, Op.Equals, JobActivity.JobActivityTypeEnum.DefectActivity)

      'Ensure that the containing task is constructed
      loadBuilder.AddColumn(Of Guid)(JobDescriptor, Sub(da, valueFromDatabase) da.Workflow = loadOptions.JobDict(valueFromDatabase))

      ' Rows are limited to the defect activity type and, when a filter table exists, to its IDs.
      ' Each row's Workflow comes from JobDict by job key, so every referenced job must be in that
      ' dictionary.
      Return loadBuilder.Load(sqlConn, sqlTrans)

    End Using

  End Function

  Public Sub EnsureDefectLocationIsLateLoaded(Optional sqlConn As SqlClient.SqlConnection = Nothing, Optional sqlTrans As SqlClient.SqlTransaction = Nothing)

    ' Hands LateLoadHelper a loader for this activity alone, the backing field, a factory for a
    ' collection owned by this activity, and either the caller's connection or one from
    ' Connectivity.
    LateLoadHelper.EnsureCollectionIsLateLoaded(Of Location, DefectActivityLocationReferenceCollection, DefectActivityLocationReferenceCollection)(Me, Function(sqlcon, sqlTran, token)
                                                                                                                                                            ' LoadDefectReferences yields pairs of an activity
                                                                                                                                                            ' and its locations. With no pair for this activity,
                                                                                                                                                            ' an empty sequence is returned so the collection
                                                                                                                                                            ' still gets created.
                                                                                                                                                            Dim defectReference = Location.LoadDefectReferences({Me}, sqlcon, sqlTran).FirstOrDefault
                                                                                                                                                            If defectReference IsNot Nothing Then
                                                                                                                                                              Return defectReference.Item2
                                                                                                                                                            End If
                                                                                                                                                            Return Enumerable.Empty(Of Location)()
                                                                                                                                                          End Function, m_DefectLocations, Function() New DefectActivityLocationReferenceCollection(Me), DefectLocationsDescriptor, OnSiteBusinessEntityBase.Connectivity.GetConnection, sqlConn, sqlTrans)

  End Sub

  Public Shared Sub EnsureRangeOfDefectLocationsAreLateLoaded(defectActivities As IEnumerable(Of DefectActivity), Optional sqlConn As SqlClient.SqlConnection = Nothing, Optional sqlTrans As SqlClient.SqlTransaction = Nothing)

    ' Loads locations for many activities in one call instead of one query each. A null or empty
    ' input does nothing.
    If Not defectActivities.IsNullOrEmpty Then
      If sqlConn Is Nothing Then
        Using sqlCon = OnSiteBusinessEntityBase.Connectivity.GetSqlConnection
          sqlCon.Open()
          For Each dpPoint In Location.LoadDefectReferences(defectActivities, sqlCon)
            ' Each returned activity gets a fresh collection, replacing any existing one along
            ' with its unsaved changes. Activities with no returned pair keep their previous
            ' collection state.
            dpPoint.Item1.m_DefectLocations = New DefectActivityLocationReferenceCollection(dpPoint.Item1)
            dpPoint.Item1.m_DefectLocations.AddRangeFromDatabase(dpPoint.Item2)
          Next
        End Using
      Else
        For Each dpPoint In Location.LoadDefectReferences(defectActivities, sqlConn, sqlTrans)
          dpPoint.Item1.m_DefectLocations = New DefectActivityLocationReferenceCollection(dpPoint.Item1)
          dpPoint.Item1.m_DefectLocations.AddRangeFromDatabase(dpPoint.Item2)
        Next
      End If
    End If

  End Sub

  ''' <summary>
  ''' Table and column names for the rows that link defect activities to locations; the location
  ''' save helpers receive them.
  ''' </summary>
  Public Const DEFECT_ACTIVITY_LOCATION_DATABASE_TABLE As String = "DefectActivityLocation"
  Public Shared ReadOnly DefectActivityLocationLocationIDColumn As New BusinessEntityPropertyDescriptor("LocationID", SqlDbType.UniqueIdentifier)
  Public Shared ReadOnly DefectActivityLocationActivityIDColumn As New BusinessEntityPropertyDescriptor("ActivityID", SqlDbType.UniqueIdentifier)

  Private Class DefectActivityLocationReferenceCollection
    Inherits Location.LocationReferenceCollection

    ''' <summary>
    ''' A weak reference means the collection does not by itself keep its owner alive.
    ''' </summary>
    Private m_WeakDefectActivityReference As WeakReference

    Public Sub New(ownerActivity As DefectActivity)
      m_WeakDefectActivityReference = New WeakReference(ownerActivity)
    End Sub

    Protected Overrides Sub OnListChanged(e As System.ComponentModel.ListChangedEventArgs)
      MyBase.OnListChanged(e)
      ' If the owner has been collected, the change is not forwarded. Otherwise any list change
      ' refreshes the owner's comma-delimited location text.
      Dim ownerActivity As DefectActivity = DirectCast(m_WeakDefectActivityReference.Target, DefectActivity)
      If ownerActivity IsNot Nothing Then
        ownerActivity.OnPropertyChanged(DefectActivity.DefectLocationsCommaDelimitedDescriptor)
      End If
    End Sub
  End Class

  Private Function SaveDeletedLocationReference(defectLocation As Location, sqlConn As SqlConnection, Optional sqlTrans As SqlTransaction = Nothing) As Integer
    ' Deletes one link row keyed by this activity's key and the location, passing on whether
    ' locations may be edited offline.
    Return Location.SaveDeletedReference(defectLocation, PrimaryKey, DEFECT_ACTIVITY_LOCATION_DATABASE_TABLE, DefectActivityLocationActivityIDColumn.DatabaseColumnName, DefectActivityLocationLocationIDColumn.DatabaseColumnName, DefectLocationsDescriptor.EditableOffline, sqlConn, sqlTrans)
  End Function
  Private Function SaveCreatedLocationReferenace(defectLocation As Location, sqlConn As SqlConnection, Optional sqlTrans As SqlTransaction = Nothing) As Integer
    ' Inserts one link row the same way as the delete above.
    Return Location.SaveCreatedReferenace(defectLocation, PrimaryKey, DEFECT_ACTIVITY_LOCATION_DATABASE_TABLE, DefectActivityLocationActivityIDColumn.DatabaseColumnName, DefectActivityLocationLocationIDColumn.DatabaseColumnName, DefectLocationsDescriptor.EditableOffline, sqlConn, sqlTrans)
  End Function

    Public Overrides Sub Validate()

    ' The base checks run first. The defect checks then repeat the setter validations so errors
    ' appear even for values that came from loading, which bypasses the setters.
    MyBase.Validate()

    ValidateIntegerProperty(DurationDescriptor, Duration) '' Call this validation function in order to make the Duration property red, if it is the one with error!

    ValidateStringProperty(DefectDescriptionDescriptor, DefectDescription)

    ValidateStringProperty(DefectDetailDescriptor, DefectDetail)

    ValidateStringProperty(DefectActionDescriptor, DefectAction)

    ValidateDefectType()

    ValidateDefectCategory()

  End Sub

  Private Sub ValidateDefectCategory()

    '' Start off assuming no Error Message...
    Dim errorMessage As String = Nothing

    If Me.DefectCategory Is Nothing Then
      errorMessage = "No Defect Category Selected."
    End If

    '' Record what the Error Message ought to be...
    SetError(DefectCategoryDescriptor, errorMessage)

  End Sub

  Private Sub ValidateDefectType()
    '' Start off assuming no Error Message...
    Dim errorMessage As String = Nothing

    '' Now try to prove this is an Error Case...

    '' Validate: Job must have a ServiceType...
    If Me.DefectType Is ServiceType.GetNoServiceType Or Me.DefectType Is Nothing Then
      errorMessage = "No Service Type selected."
    End If

    '' Record what the Error Message ought to be...
    SetError(DefectTypeDescriptor, errorMessage)
  End Sub
#End Region

  ''' <summary>
  ''' Two rules apply online and offline. BackChargedAmount is refused for form layout, and
  ''' BackChargedServiceProvider is refused for update, unless IsBackCharged is set. Offline, a
  ''' request carrying Read is allowed first. For form layout, an incomplete activity may edit any
  ''' field except Sequence. For example, CompletionDate on an incomplete activity reaches the Else
  ''' branch and is allowed. Requests not decided here go to the base.
  ''' </summary>
  Protected Overrides Function IsBusinessRuleCompliant(permissionAssister As PermissionAssister) As Boolean

    'BEGIN MOBILE LAYOUT OVERRIDES
    If permissionAssister.PermissionRequest.HasFlag(PermissionRequestEnum.IsFormLayoutAttribute) AndAlso
       (String.Equals(permissionAssister.Name, BackChargedAmountDescriptor.Name) And Not IsBackCharged) Then
      Return False
    End If
    If permissionAssister.PermissionRequest.HasFlag(PermissionRequestEnum.Update) AndAlso
       (String.Equals(permissionAssister.Name, BackChargedServiceProviderDescriptor.Name) And Not IsBackCharged) Then
      Return False
    End If


    If OnSiteBusinessEntityBase.Connectivity.IsOffline Then

      'Read is always allowed...
      If permissionAssister.PermissionRequest.HasFlag(PermissionRequestEnum.Read) Then Return True

      'Editing.../CD Start
      If permissionAssister.PermissionRequest.HasFlag(PermissionRequestEnum.IsFormLayoutAttribute) Then

        If permissionAssister.Name = CompletionDateDescriptor.Name And IsComplete Then
          ' A completed activity's completion date may be edited offline only while the value is
          ' still empty. The cast needs a PropertyPermissionAssister, or it throws.
          Return CType(permissionAssister, PropertyPermissionAssister).Value Is Nothing

        ElseIf permissionAssister.Name = SequenceDescriptor.Name Then
          Return False

        Else

          ' The Sequence test here is already ruled out by the branch above, so the result depends
          ' only on IsComplete.
          Return If(Not IsComplete And Not String.Equals(permissionAssister.Name, SequenceDescriptor.Name),
                    True,
                    False)

        End If

      End If

    End If

    Return MyBase.IsBusinessRuleCompliant(permissionAssister)

  End Function

End Class
