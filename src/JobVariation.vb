' Models a priced change to a job as a production workflow entity. It keeps a cost ex GST, a
' markup, a GST amount, an approval state, a reason, a reference, a link to its parent job, a set
' of affected job activities and a document collection that defers to the job's documents.
' Property setters round money, recalculate GST, validate and raise change notifications, and
' after the entity has been saved they also stamp LastUpdatedBy/LastUpdatedOn. Saving is built in
' GetSaveBuilder. A real variation number is allocated inside the save transaction and only
' committed to the field in EndSaveEntityInternal. GetLoadBuilder maps columns back to fields.
' Nested options, dynamic codes and stoppage helpers read configuration codes from the variation
' option domains.
Imports System.Data.SqlClient
Imports System.IO
Imports FenvoRix.Foundation
Imports System.Linq.Expressions

''' <summary>
''' IsPermissionRelevant below drops the AddEntity token when offline and the EditEntity token when
''' online, so only one of these two class tokens is weighed in each connectivity mode.
''' </summary>
<ClassPermissionToken(PermissionCodeEnum.AddEntity)>
<ClassPermissionToken(PermissionCodeEnum.EditEntity)>
<ClassPermissionToken(PermissionCodeEnum.GenerateStoppageAcceptanceFromVariationApproval)>
Public Class JobVariation

  Inherits ProductionWorkflow(Of JobVariationActivity)

  Implements OfflineSyncLog.IOfflineSynchronisable

  ''' <summary>
  ''' These bounds are passed as MinDecimalValue/MaxDecimalValue on the CostExGst and Gst Money
  ''' descriptors, so ValidateDecimalProperty checks those two values against them.
  ''' </summary>
  Private Const MAX_MONEY As Double = 922337203685477.0
  Private Const MIN_MONEY As Double = -922337203685477.0

#Region "Constructors/Creators"
  ''' <summary>
  ''' A JobVariation must always be associated with its Job, so therefore, always construct a new JobVariation via Job.AddEntity(...)
  ''' </summary>
  Public Sub New()
    ' The collection is built only on first access to AffectedActivities. The True argument makes
    ' the Lazy initialisation thread-safe, so concurrent first readers still share one collection.
    m_AffectedActivities = New Lazy(Of BusinessEntityReferenceCollection(Of JobActivity))(Function() New BusinessEntityReferenceCollection(Of JobActivity)(), True)
    ' The default reason is resolved once and cached in a shared field, so every later instance
    ' reuses it without querying the domain again.
    If s_DefaultReason Is Nothing Then
      Dim codeList = DomainCollection.Instance()(DomainEnum.VariationReasons).GetActiveCodes()
      ' The preferred default is the first active reason code flagged with Boolean1; a Nothing
      ' flag counts as False.
      s_DefaultReason = codeList.FirstOrDefault(Function(c) c.Boolean1.GetValueOrDefault())
      If s_DefaultReason Is Nothing Then
        ' With no flagged code, the code with the lowest Integer1 is used, and Nothing values sort
        ' before numbers. First throws InvalidOperationException if the reason domain has no
        ' active codes at all.
        s_DefaultReason = codeList.OrderBy(Function(c) c.Integer1).First()
      End If
    End If
    ' Every instance built through this constructor starts with a non-null reason, which the
    ' Reason setter relies on when it compares against m_Reason.CodeNumber.
    m_Reason = s_DefaultReason

    Me.Activities.Name = "Variation Activities Collection"
  End Sub


  ''' <summary>
  ''' When constructing a new variation, ensure it has a Parent job and is assigned a unique variationNumber.
  ''' A variation must always be associated with its Job, so therefore, always construct a new JobVariation via Job.AddEntity(...)
  ''' </summary>
  Public Sub New(parentJob As Job, createdBy As String, variationNumber As Int32)

    'Call the parameterless constructor first which will initialise MarkUpPercentage.
    Me.New()

    ' These fields are assigned directly rather than through properties, so no change notification
    ' or LastUpdated stamping happens during construction.
    Me.m_CreatedBy = createdBy
    Me.m_LastUpdatedBy = createdBy
    Me.m_VariationNumber = variationNumber
    ' Begin/CancelLoadEntity bracket the parent assignment and the calendar naming so the calendar
    ' treats them as load-time changes. The cancel form is used because nothing was actually
    ' loaded.
    Me.WorkflowCalendar.BeginLoadEntity()
    Me.SetParentJob(parentJob)

    'Now label the internal calendar
    Me.WorkflowCalendar.Name = "Internal Calendar for JobVariation '" & Me.GetAlias() & "'"
    Me.WorkflowCalendar.CancelLoadEntity()

    ' A Nothing parentJob gets this far without error, because SetParentJob uses ?. and GetAlias
    ' reads no job data. The exception then stops the object from being returned.
    If parentJob Is Nothing Then
      Throw New ArgumentNullException("parentJob", "The Variation constructor must have a valid parent Job.")
    End If
  End Sub

  ''' <summary>
  ''' Used by the LoadBuilder to create objects during loading. Should only be accessed via Load statements
  ''' or by programmed developers.
  ''' </summary>
  Friend Sub New(variationId As Guid, parentJob As Job, variationNumber As Int32, createdBy As String)

    Me.New(parentJob, createdBy, variationNumber)
    ' Chaining first gives the full new-entity setup; the workflow ID is then overwritten so the
    ' instance carries its database key rather than a freshly generated one.
    MyBase.m_WorkflowID = variationId

  End Sub

  ''' <summary>
  ''' This constructor is for Support/Developer Level use only! Do NOT call it from application code as you do not get
  ''' an Exception if you try to construct a JobVariation not associated with its Job!
  ''' </summary>
  Public Sub New(permissionGroup As CsPermissionGroup)
    ' Only the affected-activity collection is prepared here. Reason and parent job stay Nothing,
    ' while MarkUpPercentage still gets its default from the field initializer.
    m_AffectedActivities = New Lazy(Of BusinessEntityReferenceCollection(Of JobActivity))(Function() New BusinessEntityReferenceCollection(Of JobActivity)(), True)
  End Sub

  ''' <summary>
  ''' Table names are shared with the SQL text built in this class and with the offline sync log.
  ''' </summary>
  Public Const JOB_VARIATION_DATABASE_TABLE As String = "JobVariation"
  Public Const JOB_VARIATION_AFFECTED_ACTIVITY_DATABASE_TABLE As String = "JobVariationAffectedActivity"

  ''' <summary>
  ''' These three descriptors have no backing property. The two domain descriptors are written only
  ''' on insert, and AffectedActivityIDDescriptor names the activity column in the link table.
  ''' </summary>
  Private Shared ReadOnly AffectedActivityIDDescriptor As BusinessEntityPropertyDescriptor
  Public Shared ReadOnly ApprovalDomainDescriptor As BusinessEntityPropertyDescriptor
  Public Shared ReadOnly ReasonDomainDescriptor As BusinessEntityPropertyDescriptor

#End Region

#Region "Properties"

  Public Shared ReadOnly VariationIdDescriptor As BusinessEntityPropertyDescriptor

  ''' <summary>
  ''' The override only attaches a column mapping to the inherited key, so VariationIdDescriptor and
  ''' the save/load SQL address the VariationID column.
  ''' </summary>
  <BusinessEntityPropertyDescriptor(SqlDbType.UniqueIdentifier, DatabaseColumnName:="VariationID")>
  Public Overrides ReadOnly Property PrimaryKey As Guid
    Get
      Return MyBase.PrimaryKey
    End Get
  End Property

  ''' <summary>
  ''' Returns the same value as PrimaryKey. This exists simply for semantic purposes for readability of code outside of this class.
  ''' </summary>
  Public ReadOnly Property VariationId As Guid
    <DebuggerStepThrough>
    Get
      Return Me.PrimaryKey
    End Get
  End Property

  Public Shared ReadOnly ApprovalStateDescriptor As BusinessEntityPropertyDescriptor

  ''' <summary>
  ''' This corresponds to the VariationApprovals Code in VariationApproval Domain
  ''' </summary>
  <BusinessEntityPropertyDescriptor(SqlDbType.Int, DatabaseColumnName:="VariationApprovalCode", EditableOffline:=True)>
  <PropertyPermissionToken(PermissionCodeEnum.EditVariationApproval)>
  Public Property ApprovalState As Code
    <DebuggerStepThrough>
    Get
      Return m_ApprovalState
    End Get
    Set(value As Code)
      ' A null value and a code from any other domain are rejected before any state changes.
      If value Is Nothing Then Throw New NullReferenceException("Variation.ApprovalState cannot be Nothing.")
      If value.Domain.DomainNumber <> DomainEnum.VariationApprovals Then Throw New InvalidOperationException("Only Codes from the VariationApproval Domain can be asigned to the Variation.ApprovalState property.")
      ' Codes are compared by CodeNumber, so assigning another instance of the same code raises no
      ' notification and leaves the audit stamps untouched. The m_ApprovalState Is Nothing test
      ' covers entities whose state was never set.
      If m_ApprovalState Is Nothing OrElse value.CodeNumber <> m_ApprovalState.CodeNumber Then

        OnPropertyChanging()
        m_ApprovalState = value
        OnPropertyChanged(ApprovalStateDescriptor)
        OnPropertyChanged(ApprovalStateTextDescriptor)

        ' The user name is cut to the descriptor's MaxLength (50) so it fits the column; a
        ' 60-character name keeps its first 50 characters.
        m_ApprovalStateLastUpdatedBy = Left$(User.CurrentlyLoggedInUser.FullName, ApprovalStateLastUpdatedByDescriptor.MaxLength)
        OnPropertyChanged(ApprovalStateLastUpdatedByDescriptor)

        ' Stored in local time; GetSaveBuilder converts it to UTC, and SetVariationApproval
        ' converts loaded UTC values back to local.
        m_ApprovalStateLastUpdatedOn = Date.Now
        OnPropertyChanged(ApprovalStateLastUpdatedOnDescriptor)
      End If
    End Set
  End Property
  Private m_ApprovalState As Code

  Public Shared ReadOnly ApprovalStateLastUpdatedByDescriptor As BusinessEntityPropertyDescriptor

  <BusinessEntityPropertyDescriptor(SqlDbType.NVarChar, MaxLength:=50, DatabaseColumnName:="VariationApprovalLastUpdatedBy", EditableOffline:=True, IsNullable:=True)>
  Public ReadOnly Property ApprovalStateLastUpdatedBy As String
    Get
      Return m_ApprovalStateLastUpdatedBy
    End Get
  End Property
  Private m_ApprovalStateLastUpdatedBy As String

  Public Shared ReadOnly ApprovalStateLastUpdatedOnDescriptor As BusinessEntityPropertyDescriptor

  <BusinessEntityPropertyDescriptor(SqlDbType.DateTime, DatabaseColumnName:="VariationApprovalLastUpdatedOnUTC", EditableOffline:=True, IsNullable:=True)>
  Public ReadOnly Property ApprovalStateLastUpdatedOn As Date?
    Get
      Return m_ApprovalStateLastUpdatedOn
    End Get
  End Property
  Private m_ApprovalStateLastUpdatedOn As Date?

  Public Shared ReadOnly CreatedByDescriptor As BusinessEntityPropertyDescriptor

  ''' <summary>
  ''' The full name of the User that originally Created this JobVariation.
  ''' </summary>
  <BusinessEntityPropertyDescriptor(SqlDbType.VarChar, MaxLength:=50, IsNullable:=True)>
  Public ReadOnly Property CreatedBy As String
    <DebuggerStepThrough>
    Get
      Return m_CreatedBy
    End Get
  End Property

  Private m_CreatedBy As String

  Public Shared ReadOnly CostExGstDescriptor As BusinessEntityPropertyDescriptor

  <BusinessEntityPropertyDescriptor(SqlDbType.Money, MinDecimalValue:=MIN_MONEY, MaxDecimalValue:=MAX_MONEY, Scale:=3, EditableOffline:=True)>
  <PropertyPermissionToken(PermissionCodeEnum.AddEntity)>
  <PropertyPermissionToken(PermissionCodeEnum.EditEntity)>
  Public Property CostExGst As Decimal
    Get
      Return m_CostExGst
    End Get
    Set(value As Decimal)
      If value <> m_CostExGst Then
        OnPropertyChanging()
        ' The value is rounded to the descriptor Scale (3 places), so 10.12345 is stored as
        ' 10.123.
        m_CostExGst = Decimal.Round(value, CostExGstDescriptor.Scale)
        ' GST is recalculated only after the new cost is stored, because MarkedUpCostExGst reads
        ' CostExGst. The Gst setter then raises the FinalCostIncGst notification.
        Me.Gst = Me.MarkedUpCostExGst * GstRate
        ValidateDecimalProperty(CostExGstDescriptor, Me.CostExGst)
        OnPropertyChanged(CostExGstDescriptor)
        OnPropertyChanged(MarkedUpCostExGstDescriptor)
      End If
    End Set
  End Property
  Private m_CostExGst As Decimal

  Public Shared ReadOnly DescriptionDescriptor As BusinessEntityPropertyDescriptor

  <BusinessEntityPropertyDescriptor(SqlDbType.NVarChar, MaxLength:=1073741823, IsNullable:=True, EditableOffline:=True)>
  <PropertyPermissionToken(PermissionCodeEnum.AddEntity)>
  <PropertyPermissionToken(PermissionCodeEnum.EditEntity)>
  Public Property Description As String
    Get
      ' The description is read lazily. A new entity just marks it initialised, while a saved one
      ' opens its own connection and reads the single column through LateLoadDescription.
      If Not m_IsDescriptionInitialized Then
        If PersistenceState = IPersistenceState.PersistenceStateEnum.NotYetSaved Then
          'It has yet to be saved to the database, so we can just initialize it.
          m_IsDescriptionInitialized = True

        Else
          Using sqlConn As SqlConnection = OnSiteBusinessEntityBase.Connectivity.GetSqlConnection()
            sqlConn.Open()
            LateLoadDescription(sqlConn)
          End Using
        End If

      End If
      Return m_Description
    End Get
    Set(value As String)
      ' On a saved entity the getter must run before the setter; otherwise the real stored value
      ' is unknown and the change is refused with InvalidOperationException.
      If Not m_IsDescriptionInitialized And PersistenceState <> IPersistenceState.PersistenceStateEnum.NotYetSaved Then
        Throw New InvalidOperationException("JobVariation.Description cannot be accessed because it has not been loaded yet.")
      End If

      ' Only non-empty strings are trimmed. VB's string <> treats Nothing and "" as equal, so
      ' switching between them raises no change.
      If Not String.IsNullOrEmpty(value) Then
        value = value.Trim()
      End If

      If value <> m_Description Then
        OnPropertyChanging()
        m_Description = value
        ValidateStringProperty(DescriptionDescriptor, m_Description)
        OnPropertyChanged(DescriptionDescriptor)
      End If
    End Set
  End Property
  Private m_Description As String
  Private m_IsDescriptionInitialized As Boolean

  Public Shared ReadOnly GstDescriptor As BusinessEntityPropertyDescriptor

  <BusinessEntityPropertyDescriptor(SqlDbType.Money, MinDecimalValue:=MIN_MONEY, MaxDecimalValue:=MAX_MONEY, Scale:=3, EditableOffline:=True)>
  <PropertyPermissionToken(PermissionCodeEnum.AddEntity)>
  <PropertyPermissionToken(PermissionCodeEnum.EditEntity)>
  Public Property Gst As Decimal
    Get
      Return m_Gst
    End Get
    Set(value As Decimal)
      If value <> m_Gst Then
        OnPropertyChanging()
        ' Rounded to 3 places like CostExGst; FinalCostIncGst is notified because it is derived
        ' from Gst.
        m_Gst = Decimal.Round(value, GstDescriptor.Scale)
        ValidateDecimalProperty(GstDescriptor, Me.m_Gst)
        OnPropertyChanged(GstDescriptor)
        OnPropertyChanged(FinalCostIncGstDescriptor)
      End If
    End Set
  End Property
  Private m_Gst As Decimal

  Public Shared ReadOnly MarkUpPercentageDescriptor As BusinessEntityPropertyDescriptor

  <BusinessEntityPropertyDescriptor(SqlDbType.Decimal, Scale:=5, Precision:=18, EditableOffline:=True)>
  <PropertyPermissionToken(PermissionCodeEnum.AddEntity)>
  <PropertyPermissionToken(PermissionCodeEnum.EditEntity)>
  Public Property MarkUpPercentage As Decimal
    Get
      Return m_MarkUpPercentage
    End Get
    Set(value As Decimal)

      If m_MarkUpPercentage <> value Then
        OnPropertyChanging()
        ' The markup is a fraction, not a whole percentage. 0.25 means 25 %, so with CostExGst 100
        ' the marked-up cost is 125.000. It is rounded to 5 places before GST is recalculated from
        ' it.
        m_MarkUpPercentage = Decimal.Round(value, MarkUpPercentageDescriptor.Scale)
        Me.Gst = Me.MarkedUpCostExGst * GstRate
        ValidateDecimalProperty(MarkUpPercentageDescriptor, m_MarkUpPercentage)
        OnPropertyChanged(MarkUpPercentageDescriptor)
        OnPropertyChanged(MarkedUpCostExGstDescriptor)
      End If

    End Set
  End Property
  ''' <summary>
  ''' This field initializer runs inside every constructor, including the support-only one, and
  ''' reads the option code each time an instance is created.
  ''' </summary>
  Private m_MarkUpPercentage As Decimal = Options().DefaultMarkUpPercentageValue

  Public Shared ReadOnly SummaryDescriptor As BusinessEntityPropertyDescriptor

  <BusinessEntityPropertyDescriptor(SqlDbType.VarChar, MaxLength:=500, EditableOffline:=True)>
  <PropertyPermissionToken(PermissionCodeEnum.AddEntity)>
  <PropertyPermissionToken(PermissionCodeEnum.EditEntity)>
  Public Property Summary As String
    <DebuggerStepThrough>
    Get
      Return m_Summary
    End Get
    Set(value As String)
      If Not String.IsNullOrEmpty(value) Then value = value.Trim()
      If value <> m_Summary Then
        OnPropertyChanging()
        m_Summary = value
        ValidateStringProperty(SummaryDescriptor, m_Summary)
        OnPropertyChanged(SummaryDescriptor)
        ' Label returns Summary, so its listeners are told as well.
        OnPropertyChanged(LabelDescriptor)
      End If
    End Set
  End Property
  Private m_Summary As String

  Public Shared ReadOnly ParentJobDescriptor As BusinessEntityPropertyDescriptor

  ''' <summary>
  ''' Will always be able to access Parent Job until this JobVariation has been deleted
  ''' </summary>
  <BusinessEntityPropertyDescriptor(SqlDbType.UniqueIdentifier, DatabaseColumnName:="JobId")>
  Public ReadOnly Property ParentJob As Job
    <DebuggerStepThrough>
    Get
      Return m_ParentJob
    End Get
  End Property
  Private m_ParentJob As Job

  Public Shared ReadOnly ReasonDescriptor As BusinessEntityPropertyDescriptor

  <BusinessEntityPropertyDescriptor(SqlDbType.Int, DatabaseColumnName:="VariationReasonCode", EditableOffline:=True)>
  <PropertyPermissionToken(PermissionCodeEnum.AddEntity)>
  <PropertyPermissionToken(PermissionCodeEnum.EditEntity)>
  Public Property Reason As Code
    <DebuggerStepThrough>
    Get
      Return m_Reason
    End Get
    Set(value As Code)
      If value Is Nothing Then Throw New NullReferenceException("Variation.Reason cannot be Nothing.")
      If value.Domain.DomainNumber <> DomainEnum.VariationReasons Then Throw New InvalidOperationException("Only Codes from the VariationReason Domain can be asigned to the Variation.Reason property.")
      ' Reason is compared by CodeNumber, so a new instance of the same code is ignored. This
      ' relies on m_Reason already being set, which the parameterless constructor guarantees.
      If value.CodeNumber <> m_Reason.CodeNumber Then
        OnPropertyChanging()
        m_Reason = value
        OnPropertyChanged(ReasonDescriptor)
        OnPropertyChanged(ReasonTextDescriptor)
      End If
    End Set
  End Property
  Private m_Reason As Code
  ''' <summary>
  ''' Shared by all instances, filled on first construction and never refreshed afterwards.
  ''' </summary>
  Private Shared s_DefaultReason As Code

  Public Shared ReadOnly ReferenceDescriptor As BusinessEntityPropertyDescriptor

  <BusinessEntityPropertyDescriptor(SqlDbType.VarChar, MaxLength:=50, IsNullable:=True, EditableOffline:=True)>
  <PropertyPermissionToken(PermissionCodeEnum.AddEntity)>
  <PropertyPermissionToken(PermissionCodeEnum.EditEntity)>
  <PropertyPermissionToken(PermissionCodeEnum.GenerateVariationReference)>
  Public Property Reference As String
    <DebuggerStepThrough>
    Get
      Return m_Reference
    End Get
    Set(value As String)
      If Not String.IsNullOrEmpty(value) Then value = value.Trim()
      If value <> m_Reference Then
        OnPropertyChanging()
        m_Reference = value
        ValidateStringProperty(ReferenceDescriptor, m_Reference)
        OnPropertyChanged(ReferenceDescriptor)
        ' Alias embeds Reference (see GetAlias), so a reference change also changes the alias.
        OnPropertyChanged(AliasDescriptor)
      End If
    End Set
  End Property
  Private m_Reference As String

  Public Shared ReadOnly VariationNumberDescriptor As BusinessEntityPropertyDescriptor

  <BusinessEntityPropertyDescriptor(SqlDbType.Int)>
  <PropertyPermissionToken(PermissionCodeEnum.AddEntity)>
  <PropertyPermissionToken(PermissionCodeEnum.EditEntity)>
  Public ReadOnly Property VariationNumber As Integer
    <DebuggerStepThrough>
    Get
      Return m_VariationNumber
    End Get
  End Property
  ''' <summary>
  ''' A negative temporary number is used until save; EndSaveEntityInternal replaces it with the
  ''' number allocated in the database.
  ''' </summary>
  Private m_VariationNumber As Integer

  Public Shared ReadOnly HasBeenInvoicedDescriptor As BusinessEntityPropertyDescriptor

  <BusinessEntityPropertyDescriptor(SqlDbType.Bit, EditableOffline:=True)>
  <PropertyPermissionToken(PermissionCodeEnum.AddEntity)>
  <PropertyPermissionToken(PermissionCodeEnum.EditEntity)>
  Public Property HasBeenInvoiced As Boolean
    Get
      Return m_HasBeenInvoiced
    End Get
    Set(value As Boolean)
      If value <> m_HasBeenInvoiced Then
        OnPropertyChanging()
        m_HasBeenInvoiced = value
        OnPropertyChanged(HasBeenInvoicedDescriptor)
      End If
    End Set
  End Property
  Private m_HasBeenInvoiced As Boolean

  Public Shared ReadOnly InvoiceNumberDescriptor As BusinessEntityPropertyDescriptor

  <BusinessEntityPropertyDescriptor(SqlDbType.NVarChar, IsNullable:=True, MaxLength:=50, EditableOffline:=True)>
  <PropertyPermissionToken(PermissionCodeEnum.AddEntity)>
  <PropertyPermissionToken(PermissionCodeEnum.EditEntity)>
  Public Property InvoiceNumber As String
    Get
      Return m_InvoiceNumber
    End Get
    Set(value As String)
      If Not String.IsNullOrEmpty(value) Then value = value.Trim()
      If value <> m_InvoiceNumber Then
        OnPropertyChanging()
        m_InvoiceNumber = value
        ValidateStringProperty(InvoiceNumberDescriptor, m_InvoiceNumber)
        OnPropertyChanged(InvoiceNumberDescriptor)
      End If
    End Set
  End Property
  Private m_InvoiceNumber As String

  Public Shared ReadOnly AffectedActivitiesDescriptor As BusinessEntityPropertyDescriptor

  <BusinessEntityPropertyDescriptor()>
  <PropertyPermissionToken(PermissionCodeEnum.SelectVariationAffectedActivities)>
  Public ReadOnly Property AffectedActivities As BusinessEntityReferenceCollection(Of JobActivity)
    <DebuggerStepThrough>
    Get
      Return m_AffectedActivities.Value
    End Get
  End Property
  Private m_AffectedActivities As Lazy(Of BusinessEntityReferenceCollection(Of JobActivity))

#End Region

#Region "Interface Properties"

  Public Shared ReadOnly ApprovalStateTextDescriptor As BusinessEntityPropertyDescriptor
  Public Shared ReadOnly LabelDescriptor As BusinessEntityPropertyDescriptor
  Public Shared ReadOnly MarkedUpCostExGstDescriptor As BusinessEntityPropertyDescriptor
  Public Shared ReadOnly FinalCostIncGstDescriptor As BusinessEntityPropertyDescriptor
  Public Shared ReadOnly IsSynchronisedWithClientPortalDescriptor As BusinessEntityPropertyDescriptor
  Public Shared ReadOnly ReasonTextDescriptor As BusinessEntityPropertyDescriptor
  Public Shared ReadOnly AliasDescriptor As BusinessEntityPropertyDescriptor

  ''' <summary>
  ''' If the ApprovalState Code has been given Boolean1 = True
  ''' Means that None of the workflow activities can be modified.
  ''' </summary>
  Public Overrides ReadOnly Property ActiveWorkflow As Boolean
    Get
      ' A Nothing Boolean1 on the approval code counts as inactive, so the workflow is active only
      ' when the flag is explicitly True.
      Return Me.ApprovalState.Boolean1.GetValueOrDefault()
    End Get
  End Property

  <BusinessEntityPropertyDescriptor()>
  Public ReadOnly Property ApprovalStateText As String
    Get
      If Me.ApprovalState Is Nothing Then Return String.Empty
      Return Me.ApprovalState.Name
    End Get
  End Property

  <BusinessEntityPropertyDescriptor()>
  Public Overrides ReadOnly Property Label As String
    Get
      Return Me.Summary
    End Get
  End Property

  <BusinessEntityPropertyDescriptor(Scale:=3, EditableOffline:=True)>
  <PropertyPermissionToken(PermissionCodeEnum.AddEntity)>
  <PropertyPermissionToken(PermissionCodeEnum.EditEntity)>
  Public Property MarkedUpCostExGst As Decimal
    Get
      ' The check keeps CostExGst * (1 + markup) within Decimal range. If the quotient MaxValue /
      ' (1 + |markup|) is smaller than |cost|, an error is recorded and 0 is returned instead of
      ' overflowing.
      If Me.MarkUpPercentage <> 0 AndAlso Decimal.MaxValue / (Decimal.One + Math.Abs(Me.MarkUpPercentage)) < Math.Abs(Me.CostExGst) Then
        SetError(MarkedUpCostExGstDescriptor, MarkedUpCostExGstDescriptor.FriendlyName & " is being calculated to too high a value. 0 is being returned instead.")
        Return 0D
      Else
        ' On a successful calculation any earlier overflow error is cleared. With cost 200 and
        ' markup 0.1 the result is 220.000.
        If HasError(MarkedUpCostExGstDescriptor) Then SetError(MarkedUpCostExGstDescriptor, Nothing)
        Return Decimal.Round((Me.CostExGst * (Decimal.One + Me.MarkUpPercentage)), MarkedUpCostExGstDescriptor.Scale)
      End If
    End Get
    Set(value As Decimal)
      ' With no cost, the cost is derived from the marked-up value: markup 0.25 and value 125 give
      ' cost 100. A markup of -1 would divide by zero, so 0 is used instead.
      If Me.CostExGst = 0 Then
        Dim MarkupCalculation As Decimal = Decimal.One + Me.MarkUpPercentage
        Me.CostExGst = If(MarkupCalculation = 0, 0, value / (Decimal.One + Me.MarkUpPercentage))
      Else
        ' With a cost, the markup is derived instead: cost 100 and value 150 give markup 0.5.
        ' Either branch recalculates Gst through the chosen setter.
        Me.MarkUpPercentage = (value / Me.CostExGst) - Decimal.One
      End If
    End Set
  End Property

  <BusinessEntityPropertyDescriptor(Scale:=3, EditableOffline:=True)>
  <PropertyPermissionToken(PermissionCodeEnum.AddEntity)>
  <PropertyPermissionToken(PermissionCodeEnum.EditEntity)>
  Public Property FinalCostIncGst As Decimal
    Get
      ' MarkedUpCostExGst plus Gst may exceed the Decimal range. In that case an error is recorded
      ' and 0 is returned, and a later good calculation clears the error.
      If TwoDecimalAddWillOverflow(Me.Gst, Me.MarkedUpCostExGst) Then
        SetError(FinalCostIncGstDescriptor, FinalCostIncGstDescriptor.FriendlyName & " cannot be above " & Decimal.MaxValue.ToString("N") & " or below " & Decimal.MinValue.ToString("N"))
        Return 0D
      Else
        If HasError(FinalCostIncGstDescriptor) Then SetError(FinalCostIncGstDescriptor, Nothing)
        Return Me.MarkedUpCostExGst + Me.Gst
      End If
    End Get
    Set(value As Decimal)
      ' The total is split back into its parts. With a GstRate of 0.1, a value of 110 gives Gst
      ' 110 - 110/1.1 = 10 and a marked-up cost of 100. The MarkedUpCostExGst setter then resets
      ' Gst to 100 * 0.1 = 10 through its own setter.
      Me.Gst = value - Decimal.Divide(value, (Decimal.One + GstRate))
      Me.MarkedUpCostExGst = value - Me.Gst
    End Set
  End Property

  <BusinessEntityPropertyDescriptor()>
  Public Property IsSynchronisedWithClientPortal As Boolean
    Get
      Return SynchronisedByGateway.Contains(GatewayApplicationEnum.ClientPortal)
    End Get
    Set(value As Boolean)
      ' Portal sync is stored as the ClientPortal member of SynchronisedByGateway. The change is
      ' signalled through OnEntityChanged rather than a property notification.
      If value <> Me.IsSynchronisedWithClientPortal Then
        If value Then
          Me.SynchronisedByGateway.Add(GatewayApplicationEnum.ClientPortal)
        Else
          Me.SynchronisedByGateway.Remove(GatewayApplicationEnum.ClientPortal)
        End If
        OnEntityChanged()
      End If
    End Set
  End Property

  <BusinessEntityPropertyDescriptor()>
  Public ReadOnly Property ReasonText As String
    Get
      If Me.Reason Is Nothing Then Return String.Empty
      Return Me.Reason.Name
    End Get
  End Property

#Region "Development"

  ''' <summary>
  ''' These are the type lists exposed for the Development region: objects accepted as single
  ''' inputs, and JobVariationActivity as the one type that may be supplied more than once.
  ''' </summary>
  Public Shared Function GetValidFunctionInputTypes() As IEnumerable(Of Type)
    Return {GetType(Job), GetType(JobVariation), GetType(Client), GetType(NonWorkDayWorkflowCalendar), GetType(IEnumerable(Of JobVariationActivity)), GetType(Service)}
  End Function

  Public Shared Function GetValidMultipleUseFunctionInputTypes() As IEnumerable(Of Type)
    Return {GetType(JobVariationActivity)}
  End Function


#End Region


  ''' <summary>
  ''' Use the Special Print Exec Summary Report code "Any Approval" and create it here.
  ''' </summary>
  Public Shared ReadOnly Property AnyApproval As Code
    Get
      ' The static WeakReference lets the code be collected when unused. A later call may
      ' therefore return a different instance, so callers should compare these codes by value
      ' rather than by reference.
      Static obj As WeakReference
      If obj Is Nothing Then obj = New WeakReference(Nothing)
      Dim code As Code = DirectCast(obj.Target, Code)
      If code Is Nothing Then
        ' Each special report code lives in its own domain numbered Integer.MaxValue and carries
        ' code numbers 0 to 3, so it never matches a real approval code.
        code = New Code(New Domain(Integer.MaxValue, "Developer", "Developer", True), 0)
        code.Name = "Any Approval"
        obj.Target = code
      End If
      Return code
    End Get
  End Property

  ''' <summary>
  ''' Use the Special Print Exec Summary Report code "AllActiveApprovals" and create it here for the Stoppage Activity Report.
  ''' This has the Code.Boolean1 = True
  ''' This code takes precendence of the AllAcceptedApprovals Code (only one of the two should ever be applied - not both!)
  ''' </summary>
  Public Shared ReadOnly Property AllActiveApprovals As Code
    Get
      Static obj As WeakReference
      If obj Is Nothing Then obj = New WeakReference(Nothing)
      Dim code As Code = DirectCast(obj.Target, Code)
      If code Is Nothing Then
        code = New Code(New Domain(Integer.MaxValue, "Developer", "Developer", True), 1)
        code.Name = "All Active Approvals"
        code.Boolean1 = True
        obj.Target = code
      End If
      Return code
    End Get
  End Property

  ''' <summary>
  ''' Use the Special Print Exec Summary Report code "AllInactiveApprovals" and create it here for the Stoppage Activity Report.
  ''' </summary>
  Public Shared ReadOnly Property AllInactiveApprovals As Code
    Get
      Static obj As WeakReference
      If obj Is Nothing Then obj = New WeakReference(Nothing)
      Dim code As Code = DirectCast(obj.Target, Code)
      If code Is Nothing Then
        code = New Code(New Domain(Integer.MaxValue, "Developer", "Developer", True), 2)
        code.Name = "All Inactive Approvals"
        code.Boolean1 = False
        obj.Target = code
      End If
      Return code
    End Get
  End Property

  ''' <summary>
  ''' Use the Special Print Exec Summary Report code "AllAccepetedVariations" and create it here for the Stoppage Activity Report.
  ''' This has the Code.Integer2 = 1
  ''' This code takes precendence of the AllActiveVariations Code (only one of the two should ever be applied - not both!)
  ''' </summary>
  Public Shared ReadOnly Property AllAcceptedApprovals As Code
    Get
      Static obj As WeakReference
      If obj Is Nothing Then obj = New WeakReference(Nothing)
      Dim code As Code = DirectCast(obj.Target, Code)
      If code Is Nothing Then
        code = New Code(New Domain(Integer.MaxValue, "Developer", "Developer", True), 3)
        code.Name = "All Accepted Approvals"
        code.Integer2 = 1
        obj.Target = code
      End If
      Return code
    End Get
  End Property

  ''' <summary>
  ''' A string that identifies the entity uniquely to the user (when a unique ID is needed uniquely by the system).
  ''' </summary>
  Public Overrides Function GetAlias() As String
    ' The number is formatted with group separators, for example number 1234 with reference "V01"
    ' gives "[1,234:V01]". An unsaved variation with no reference gives "[-1:]".
    Return String.Format("[{0:N0}:{1}]", Me.VariationNumber, Me.Reference)
  End Function

  <BusinessEntityPropertyDescriptor()>
  Public ReadOnly Property [Alias] As String
    Get
      Return Me.GetAlias()
    End Get
  End Property

  Public ReadOnly Property OfflineSyncTableName As String Implements OfflineSyncLog.IOfflineSynchronisable.OfflineSyncTableName
    Get
      ' The offline sync log records changes under the same table name that is used for saving.
      Return JOB_VARIATION_DATABASE_TABLE
    End Get
  End Property
#End Region

#Region "Email Recipient Functions"
  Public Overrides Function GenerateEmailRecipientsWithContainer() As IEnumerable(Of EmailRecipientWithContainer)
    ' Recipients are gathered from the base workflow, the job's client and every person
    ' relationship on the job, in that order.
    Dim emailRecipients = MyBase.GenerateEmailRecipientsWithContainer.ToList()

    Dim clientRecipients = Me.ParentJob.Client.GenerateEmailRecipientsWithContainer()
    emailRecipients.AddRange(clientRecipients)

    Dim recipients = Me.ParentJob.PersonRelationships.SelectMany(Function(pr) pr.GetEmailRecipientObjects())
    emailRecipients.AddRange(recipients)

    ' Distinct keeps the first entry for each data key, so base recipients win over client ones,
    ' and client ones win over job-relationship duplicates.
    Return emailRecipients.Distinct(IDataKeySupport.GetComparerByDataKey())
  End Function

  Public Overrides Function CalculateEmailRecipientRelationshipDescription(emailRecipient As EmailRecipientWithContainer) As String
    Dim relationshipDescription = MyBase.CalculateEmailRecipientRelationshipDescription(emailRecipient)
    ' If the base gives no description (Nothing), the parent job's description is used instead.
    Return If(relationshipDescription, Me.ParentJob.CalculateEmailRecipientRelationshipDescription(emailRecipient))
  End Function

  Public Overrides Function CalculateEmailRecipientRelationshipType(emailRecipientContainer As EmailRecipientWithContainer) As EmailRecipient.EmailSource
    Dim emailSource = MyBase.CalculateEmailRecipientRelationshipType(emailRecipientContainer)
    ' Only the NoContactType result falls back to the client; any other source from the base is
    ' kept.
    If emailSource = EmailRecipient.EmailSource.NoContactType Then
      emailSource = Me.ParentJob.Client.CalculateEmailRecipientRelationshipType(emailRecipientContainer)
    End If
    Return emailSource
  End Function

  Public Overrides Function CalculateAssignedCategorySuffixes(emailRecipient As EmailRecipientWithContainer) As EmailRecipientWithContainer.CategorySuffixType

    ' The suffix flags are combined with a bitwise Or, so the result holds every category either
    ' side assigns.
    Return MyBase.CalculateAssignedCategorySuffixes(emailRecipient) Or
      Me.ParentJob.Client.CalculateAssignedCategorySuffixes(emailRecipient)

  End Function
#End Region

#Region "Document Functions"

  ''' <summary>
  ''' This should be the first property in this IDocumentContainer that is checked
  ''' before calling any other functions. It should specify if any of the following functions
  ''' can be used for this particular instance of a IDocumentContainer.
  ''' </summary>
  Public Overrides ReadOnly Property WorkflowContainer As IDocumentContainer
    Get
      ' Document operations are routed through the parent job as the containing workflow.
      Return Me.ParentJob
    End Get
  End Property

  ''' <summary>
  ''' This collection keeps variation documents in step with the FilePathCalculatableContainer's
  ''' Documents, so that each document ID maps to a single shared Document instance.
  ''' </summary>
  Private Class VariationDocumentCollection

    Inherits DocumentCollection

    Public Sub New(parentJob As Job)
      MyBase.New(parentJob)
    End Sub

    Public Property LoadingFromDatabase As Boolean

    Protected Overrides Sub InsertItem(index As Integer, item As Document)

      Dim existingDocument As Document = Nothing
      ' If the container already holds this document ID, its instance is inserted in place of the
      ' incoming one, so both collections reference the same object.
      If Me.FilePathCalculatableContainer.Documents.GuidIndex.TryGetValue(item.DocumentID, existingDocument) Then
        item = existingDocument

      ElseIf Not Me.LoadingFromDatabase Then
        ' A document that is genuinely new is added to the container as well, except while
        ' loading, when the container's own load supplies it.
        Me.FilePathCalculatableContainer.Documents.Add(item)

      End If

      MyBase.InsertItem(index, item)

    End Sub

    Protected Overrides Sub OnItemRemoved(item As Document)
      Dim existingDocument As Document = Nothing
      ' Removing a document here also removes the matching instance from the container, looked up
      ' by ID.
      If Me.FilePathCalculatableContainer.Documents.GuidIndex.TryGetValue(item.DocumentID, existingDocument) Then
        Me.FilePathCalculatableContainer.Documents.Remove(existingDocument)
      End If

      MyBase.OnItemRemoved(item)

    End Sub

  End Class

  ''' <summary>
  ''' This needs to be the DocumentContainerDescriptor that is stored in the Description column of the Document table
  ''' which is used to describe the purpose of a document such as 'Documents for Job 129-01 10 of the Building XYZ'
  ''' </summary>
  <BusinessEntityPropertyDescriptor()>
  Public Overrides ReadOnly Property DocumentContainerDescription As String
    Get
      ' For example, variation 3 in contract "129-01" gives "Documents for Variation #3 in Job
      ' [129-01]".
      Return "Documents for Variation #" & Me.VariationNumber.ToString() & " in Job [" & Me.ParentJob.ContractNo & "]"
    End Get
  End Property

  ''' <summary>
  ''' Unique ID stored in the database that is independent of this object.
  ''' This is a combination of the JobNo and VariationNumber since that is guaranteed but is not really used for anything
  ''' other than an identifier in loading/saving errors.
  ''' </summary>
  <BusinessEntityPropertyDescriptor()>
  Public Overrides ReadOnly Property DocumentContainerId As String
    Get
      ' For example, contract "129-01" and variation 3 give "129-01~3". An unsaved variation gives
      ' a negative suffix such as "129-01~-1".
      Return Me.ParentJob.ContractNo & "~" & Me.VariationNumber.ToString()
    End Get
  End Property

  ''' <summary>
  ''' This returns the value of the Primary Key Column in the Entity's database table.
  ''' </summary>
  Public Overrides ReadOnly Property DocumentContainerPrimaryKeyName As String
    Get
      Return JobVariation.VariationIdDescriptor.DatabaseColumnName
    End Get
  End Property

  ''' <summary>
  ''' Returns the prefix used when deriving the ID of a document - e.g. job ID's the prefix is JB.
  ''' </summary>
  Public Overrides ReadOnly Property DocumentContainerPrefix As String
    Get
      Return "JV"
    End Get
  End Property

  ''' <summary>
  ''' Returns the name of the Table that links Documents with their Container
  ''' </summary>
  Public Overrides ReadOnly Property DocumentReferenceTable As String
    Get
      Return "JobVariationDocument"
    End Get
  End Property

  ''' <summary>
  ''' Returns the directory/folder that is dedicated to storing document for this Document Container.
  ''' </summary>
  Public Overrides Function GetDocumentDirectory() As String
    ' Variation documents share the parent job's directory rather than having their own folder.
    Return Me.ParentJob.GetDocumentDirectory()
  End Function

  ''' <summary>
  ''' Indicates if the IsSynchronisedWithClientPortal property can be toggled or if it is a permanent flag.
  ''' </summary>
  Public Overrides Function CanToggleIsSynchronisedWithClientPortal() As Boolean
    Return True
  End Function

  Public Overrides Function GetPermissionAssister() As IDocumentContainer.DocumentPermissionAssister
    Return Me.ParentJob.GetPermissionAssister()
  End Function

  Protected Overrides Sub EnsureDocumentsAreLateLoaded_PrepatoryWork(sqlConn As SqlConnection, sqlTrans As SqlTransaction)
    MyBase.EnsureDocumentsAreLateLoaded_PrepatoryWork(sqlConn, sqlTrans)
    ' The job's documents are loaded on the same connection and transaction, so the variation
    ' collection can resolve document IDs against them.
    Me.ParentJob.EnsureDocumentsAreLateLoaded(sqlConn, sqlTrans)
  End Sub

#End Region

#Region "Back End"

  'In Back End Section as long as it works in offline and online mode

  Private Class NonWorkDayJobVariationCalendar

    Inherits NonWorkDayWorkflowCalendar

    Public Overrides Function GetNewEvent() As NonWorkDayEvent

      ' The calendar creates only events that are never persisted, so non-work days stay in memory
      ' for variations.
      Return New NonWorkDayJobVariationEvent()

    End Function

  End Class

  Private Class NonWorkDayJobVariationEvent

    Inherits NonWorkDayEvent

    Protected Overrides Function ShouldPersistEntityToDatabase() As Boolean

      Return False

    End Function

  End Class

  Friend Sub SetVariationApproval(approvalState As Code, approvalStateLastUpdatedBy As String, approvalStateLastUpdatedOnUTC As Date?)
    ' These fields are assigned directly, bypassing validation, notifications and stamping. The
    ' time arrives in UTC and is stored in local time to match the ApprovalState setter.
    Me.m_ApprovalState = approvalState
    Me.m_ApprovalStateLastUpdatedBy = approvalStateLastUpdatedBy
    If approvalStateLastUpdatedOnUTC.HasValue Then
      Me.m_ApprovalStateLastUpdatedOn = approvalStateLastUpdatedOnUTC.Value.ToLocalTime()
    End If
  End Sub

  ''' <summary>
  ''' The base notification runs first. After that, for saved, non-loading, cascading changes, the
  ''' variation is stamped with the current user and time.
  ''' </summary>
  Protected Overrides Sub OnPropertyChanged(propertyDescriptor As BusinessEntityPropertyDescriptor, Optional behaviour As PropertyChangeBehaviourEnum = PropertyChangeBehaviourEnum.SaveEntity)

    MyBase.OnPropertyChanged(propertyDescriptor, behaviour)

    'This only works if you are connected - otherwise it assumes you are online!
    If Me.PersistenceState <> IPersistenceState.PersistenceStateEnum.NotYetSaved And _
        Not IsLoading And _
        behaviour <> PropertyChangeBehaviourEnum.DoNotCascade And _
        propertyDescriptor IsNot BusinessEntityPropertyDescriptor.GetPropertyDescriptor(Of Boolean)(Function() Me.HasDocuments) And _
        propertyDescriptor IsNot BusinessEntityPropertyDescriptor.GetPropertyDescriptor(Of String)(Function() Me.LastUpdatedBy) And _
        propertyDescriptor IsNot BusinessEntityPropertyDescriptor.GetPropertyDescriptor(Of DateTime)(Function() Me.LastUpdatedOn) Then

      Me.LastUpdatedBy = User.CurrentlyLoggedInUser.FullName
      Me.LastUpdatedOn = DateTime.Now

    End If
  End Sub
#Region "Workflow Related Functions"

  Protected Overrides Function GetNewWorkflowActivity() As JobVariationActivity
    Dim activity As New JobVariationActivity
    ' The workflow back-reference is set at creation, so the new activity belongs to this
    ' variation before it is added.
    activity.Workflow = Me
    Return activity
  End Function


  ''' <summary>
  ''' This override is empty, so nothing is checked here for variation activities.
  ''' </summary>
  Protected Overrides Sub ValidateMasterSubBulkChangeableActivities()

  End Sub

  Protected Overrides Function GetNewNonWorkDayCalendar() As NonWorkDayWorkflowCalendar

    'JobVariationActivities calculate StartDate and EndDate based on the Estimate, so we Never Need to Recalculate
    'When UpdatingWorkingDayCalendar or recalculating the Difference between StartDate and EndDate
    Return New NonWorkDayJobVariationCalendar

  End Function

  ''' <summary>
  ''' Returning False stops the base workflow from recalculating a status for variations.
  ''' </summary>
  Protected Overrides Function CanRecalculateWorkflowStatus() As Boolean
    'Job Variations do not recalcuate statuses, all their state related information is calculate inside their
    ' CalculateEndDate function, adding additional entries for when the workflow has been variation
    Return False
  End Function

#End Region

#Region "Stoppage Request Code"

  Private Function GenerateStoppageNote() As String
    ' Gives "number:reference summary", then the reason name and the formatted final cost on
    ' separate lines. The cost uses the current culture's currency format.
    Return String.Format("{0}:{1} {2}" & Environment.NewLine & "{3}" & Environment.NewLine & "Final Cost: {4}", Me.VariationNumber.ToString(), Me.Reference, Me.Summary, Me.Reason.Name, Me.FinalCostIncGst.ToString("C"))
  End Function

  Public Shared Function GenerateStoppageRequest(variations As IEnumerable(Of JobVariation), requestingUser As User, sqlConn As System.Data.SqlClient.SqlConnection, Optional sqlTrans As SqlClient.SqlTransaction = Nothing) As JobStoppageRequestGroup
    ' The stoppage type and reason come from the options. The reason is Nothing when no default
    ' reason ID is configured or no service matches it.
    Return GenerateStoppageRequest(variations, Options.DefaultStoppageType, Options.GetDefaultStoppageReason(sqlConn, sqlTrans), requestingUser)
  End Function

  Public Shared Function GenerateStoppageRequest(variations As IEnumerable(Of JobVariation), stoppageType As JobActivity.StoppageTypeEnum, stoppageReason As Service, requestingUser As User) As JobStoppageRequestGroup

    ' Each parent job appears once in the group even when several variations share it.
    Dim jobStoppageRequestGroup = OnSiteBusinessEntities.JobStoppageRequestGroup.CreateNewJobStoppageRequestGroup(variations.Select(Function(x) x.ParentJob).Distinct(), stoppageReason, requestingUser)
    ' The requested stoppage is a single day, today.
    jobStoppageRequestGroup.StartDate = DateTime.Today
    jobStoppageRequestGroup.EndDate = DateTime.Today
    jobStoppageRequestGroup.RequestedStoppageType = stoppageType
    ' Each variation contributes one note block, and blocks are separated by a blank line.
    jobStoppageRequestGroup.Note = String.Join(Environment.NewLine & Environment.NewLine, variations.Select(Function(x) x.GenerateStoppageNote))

    Return jobStoppageRequestGroup

  End Function

#End Region

#Region "Dynamic Version Of Codes"

  Public Shared Function GetAllActiveApprovalsCode() As Code

    ' The static code is built once in the real approval domain with a negative number, so it
    ' cannot collide with saved codes. Its Name is reassigned on every call.
    Static activeApprovalsCode As New Code(DomainCollection.Instance()(DomainEnum.VariationApprovals), -1)
    ' Name does not need to be declared in constants as it Never gets saved to the datbase
    activeApprovalsCode.Name = "All Active Approvals"
    Return activeApprovalsCode

  End Function

  Public Shared Function GetAllInactiveApprovalsCode() As Code

    Static allInactiveApprovalsCode As New Code(DomainCollection.Instance()(DomainEnum.VariationApprovals), -2)
    ' Name does not need to be declared in constants as it Never gets saved to the datbase
    allInactiveApprovalsCode.Name = "All Inactive Approvals"
    allInactiveApprovalsCode.Boolean1 = False

    Return allInactiveApprovalsCode

  End Function

  Public Shared Function GetAllAcceptedApprovalsCode() As Code

    Static allAcceptedApprovalsCode As New Code(DomainCollection.Instance()(DomainEnum.VariationApprovals), -3)
    ' Name does not need to be declared in constants as it Never gets saved to the database
    allAcceptedApprovalsCode.Name = "All Accepted Approvals"
    allAcceptedApprovalsCode.Integer2 = 1

    Return allAcceptedApprovalsCode

  End Function

  ''' <summary>
  ''' We do NOT want to allow clients to toggle whether or not a Job Variation should have the status Accepted or inactive!
  ''' </summary>
  Public Class DynamicVariationApprovalCode

    Inherits DynamicEntity(Of Code)

    Public Sub New(code As Code)
      Me.Entity1 = code
    End Sub

    Public ReadOnly Property DisplayName As String
      Get
        ' Accepted codes (Integer2 = 1) and codes with Boolean1 False get a suffix, for example
        ' "Approved - (Accepted)". A code whose Boolean1 is Nothing yields Nothing for Not and
        ' shows just its name.
        If Me.Entity1.Integer2 = 1 OrElse Not Me.Entity1.Boolean1 Then
          Return Me.Entity1.Name + " - (" + If(Me.Entity1.Integer2 = 1, "Accepted", "Inactive Approval") + ")"
        Else
          Return Me.Entity1.Name
        End If
      End Get
    End Property

    Public Shared Function GetComparerByDomainNumberAndCodeNumber() As CustomisableEqualityComparer(Of DynamicEntity(Of Code))

      ' The comparer is built once and reused. It compares the wrapped codes by domain number and
      ' code number, not by reference.
      Static compare As New CustomisableEqualityComparer(Of DynamicEntity(Of Code)) With {
        .ValueEqualsFunction = Function(x, y) Code.GetComparerByDomainNumberAndCodeNumber().Equals(x.Entity1, y.Entity1),
        .GetHashCodeFunction = Function(obj) Code.GetComparerByDomainNumberAndCodeNumber().GetHashCode(obj.Entity1)
      }

      Return compare

    End Function

  End Class

#End Region

#End Region

#Region "Options"

  Public Shared Function Options() As JobVariationOptions
    ' One options instance is shared. Its properties read the configuration codes on each access
    ' rather than caching them.
    Static instance As New JobVariationOptions()
    Return instance
  End Function

  Public Class JobVariationOptions
    Inherits Workflow.WorkflowOptions

    Protected Friend Sub New()

    End Sub

#Region "Stoppage Reason Options"

    Private ReadOnly Property VariationStoppageCode As Code
      Get
        ' The stoppage settings live on one configuration code: Boolean1 enables automatic
        ' generation, Guid1 holds the reason service ID and Integer1 holds the stoppage type.
        Return OnSiteBusinessEntityBase.OnSiteBusinessEntityBaseOptions.GetCode(DomainEnum.JobVariationOptions, JobVariationOptionsCodeNumbersEnum.VariationAcceptanceStoppage)
      End Get
    End Property

    Public ReadOnly Property IsAutomaticStoppageAcceptanceGenerationEnabled As Boolean
      Get
        Return VariationStoppageCode.Boolean1.GetValueOrDefault()
      End Get
    End Property

    Public ReadOnly Property DefaultStoppageReasonID As Guid?
      Get
        Return VariationStoppageCode.Guid1
      End Get
    End Property

    Public ReadOnly Property DefaultStoppageType As JobActivity.StoppageTypeEnum
      Get
        ' With no configured type, ClaimableStoppageIncEot is used.
        If VariationStoppageCode.Integer1.HasValue Then
          Return CType(VariationStoppageCode.Integer1.Value, JobActivity.StoppageTypeEnum)
        Else
          Return JobActivity.StoppageTypeEnum.ClaimableStoppageIncEot
        End If
      End Get
    End Property

    Public Function GetDefaultStoppageReason(sqlconn As SqlConnection, Optional sqlTrans As SqlClient.SqlTransaction = Nothing) As Service
      ' Without a configured ID no query is run. Otherwise the first service loaded for that ID is
      ' returned, or Nothing.
      If Not Me.DefaultStoppageReasonID.HasValue Then Return Nothing
      Return Service.Load(New Service.ServiceLoadOptions With {.ServiceID = Me.DefaultStoppageReasonID.Value}, sqlconn, sqlTrans).FirstOrDefault()
    End Function

    Public ReadOnly Property DefaultMarkUpPercentageValue As Decimal
      Get
        Return OnSiteBusinessEntityBase.OnSiteBusinessEntityBaseOptions.GetCode(DomainEnum.JobVariationOptions, JobVariationOptionsCodeNumbersEnum.DefaultMarkUpPercentage).Decimal1.GetValueOrDefault()
      End Get
    End Property

    Public ReadOnly Property DefaultApprovalCode As Code
      Get
        Dim approvals = OnSiteBusinessEntityBase.OnSiteBusinessEntityBaseOptions.GetDomain(DomainEnum.VariationApprovals).GetActiveCodes()
        ' The preferred default is the first active approval flagged with Boolean2. Otherwise the
        ' one with the lowest Integer1 is used, and Nothing if the domain has no active codes.
        Return If(approvals.FirstOrDefault(Function(va) va.Boolean2.GetValueOrDefault()), approvals.OrderBy(Function(ac) ac.Integer1).FirstOrDefault)
      End Get
    End Property

    Public ReadOnly Property VariationActivityDescriptionDisplay As VariationActivityDescriptionDisplay
      Get
        Return CType(OnSiteBusinessEntityBase.OnSiteBusinessEntityBaseOptions.GetCode(DomainEnum.JobVariationOptions, JobVariationOptionsCodeNumbersEnum.VariationActivityDescriptionDisplay).Integer1.GetValueOrDefault(), VariationActivityDescriptionDisplay)
      End Get
    End Property

#End Region

#Region "Variation Reference Code"


    Public ReadOnly Property VariationReferenceGenerationEnabled As Boolean
      Get
        ' Integer1 drives reference generation: 0 or unset disables it, any other value enables
        ' it, and 2 additionally enforces it. For example, 1 means auto-generation with manual
        ' edits still allowed.
        Return Me.VariationReferenceGenerationCode.Integer1.GetValueOrDefault() <> 0
      End Get
    End Property

    Public ReadOnly Property VariationReferenceGenerationEnforced As Boolean
      Get
        Return Me.VariationReferenceGenerationCode.Integer1.GetValueOrDefault() = 2
      End Get
    End Property

    Public ReadOnly Property VariationReferencePadding As Integer
      Get
        ' Integer2 is the zero-pad width and Field1/Field2 are the prefix and suffix used by
        ' GenerateNextVariationReference.
        Return Me.VariationReferenceGenerationCode.Integer2.GetValueOrDefault()
      End Get
    End Property

    Public ReadOnly Property VariationReferencePrefix As String
      Get
        Return Me.VariationReferenceGenerationCode.Field1
      End Get
    End Property

    Public ReadOnly Property VariationReferenceSuffix As String
      Get
        Return Me.VariationReferenceGenerationCode.Field2
      End Get
    End Property

    Private ReadOnly Property VariationReferenceGenerationCode As Code
      Get
        Return OnSiteBusinessEntityBase.OnSiteBusinessEntityBaseOptions.GetCode(DomainEnum.JobVariationOptions, JobVariationOptionsCodeNumbersEnum.VariationReferenceGeneration)
      End Get
    End Property

#End Region

  End Class

#End Region

#Region "Save/Load Methods"

#Region "Save Methods"

#Region "End Save Methods"

  ''' <summary>
  ''' Called after an attempt has been made to save this Entity regardless of success or failure.
  ''' The Variation Number is Properly Updated in End Save because it can be reserialised after failing to Save
  ''' </summary>
  ''' <remarks></remarks>
  Protected Overrides Sub EndSaveEntityInternal()
    ' Link changes to affected activities are finished first. A number allocated during this save
    ' replaces the temporary one and is then cleared, so a repeated save allocates again.
    Me.AffectedActivities.EndSaveEntities()
    If Me.m_AdjustedNewVariationNumber.HasValue Then
      Me.m_VariationNumber = Me.m_AdjustedNewVariationNumber.Value
      Me.m_AdjustedNewVariationNumber = Nothing
    End If
    MyBase.EndSaveEntityInternal()
  End Sub

  Protected Overrides Sub EndLoadEntityInternal()
    MyBase.EndLoadEntityInternal()
  End Sub

  Protected Overrides ReadOnly Property DatabaseTableName As String
    Get
      Return JOB_VARIATION_DATABASE_TABLE
    End Get
  End Property

#End Region

#Region "Save Builders"

  Private m_AdjustedNewVariationNumber As System.Nullable(Of Int32)

  Protected Overrides Function GetSaveBuilder() As SqlBuilder

    Dim builder As SqlBuilder = MyBase.GetSaveBuilder()
    ' The primary key column is added on every save, so updates can target the row.
    builder.AddColumn(VariationIdDescriptor, Me.VariationId).IsPrimaryKeyColumn = True

    ' The job link, creator and both domain numbers are written only when the row is inserted.
    If Me.PersistenceState = IPersistenceState.PersistenceStateEnum.NotYetSaved Then

      builder.AddColumn(Me.ParentJobDescriptor, Me.ParentJob.JobID)
      builder.AddColumn(Me.CreatedByDescriptor, Me.CreatedBy)
      builder.AddColumn(Me.ApprovalDomainDescriptor, DomainEnum.VariationApprovals)
      builder.AddColumn(Me.ReasonDomainDescriptor, DomainEnum.VariationReasons)

      ' The number is allocated inside the save transaction just before the insert, so two
      ' concurrent saves for the same job are less likely to pick the same number. Offline, the
      ' existing number is written unchanged.
      builder.AddPreSaveFunction(
        Function(sqlConn As SqlConnection, sqlTrans As SqlTransaction) As Integer


          'Allocate VariationNumber values as late as possible to avoid Concurrency Issues
          If OnSiteBusinessEntityBase.Connectivity.IsOnline Then
            Me.m_AdjustedNewVariationNumber = JobVariation.GetNextVariationNumberFromDatabase(Me.ParentJob, sqlConn, sqlTrans)
          End If
          builder.AddColumn(VariationNumberDescriptor, If(Me.m_AdjustedNewVariationNumber, Me.VariationNumber))
          Return 0
        End Function)

      ' After an insert, an Insert entry is written to the offline sync log in the same
      ' transaction.
      builder.AddPostSaveFunction(
        Function(sqlConn As SqlConnection, sqlTrans As SqlTransaction) As Integer
          Dim rowsAffect As Int32 = 0
          rowsAffect += OfflineSyncLog.Insert(Me, OfflineSyncLog.ActionEnum.Insert, sqlConn, sqlTrans)
          Return rowsAffect
        End Function)

    End If

    builder.AddColumn(CostExGstDescriptor, Me.CostExGst)

    'If Description is initialized or if it's a new Variation (in which case it's an empty string) then create the column
    'so that we can nullify the Description in the database if it has a value but is being updated to be null
    If Me.PersistenceState = IPersistenceState.PersistenceStateEnum.NotYetSaved Or m_IsDescriptionInitialized Then
      builder.AddColumn(DescriptionDescriptor, Me.Description)
    End If

    builder.AddColumn(Me.GstDescriptor, Me.Gst)
    builder.AddColumn(ReferenceDescriptor, Me.Reference)
    builder.AddColumn(SummaryDescriptor, Me.Summary)
    builder.AddColumn(ApprovalStateDescriptor, Me.ApprovalState.CodeNumber)
    builder.AddColumn(ApprovalStateLastUpdatedByDescriptor, Me.ApprovalStateLastUpdatedBy)
    ' A missing time is written as Date.MinValue, and SaveDateTimeMinValueAsNull turns that into a
    ' null column.
    builder.AddColumn(ApprovalStateLastUpdatedOnDescriptor, If(Me.ApprovalStateLastUpdatedOn.HasValue, Me.ApprovalStateLastUpdatedOn.Value.ToUniversalTime(), Date.MinValue)).SaveDateTimeMinValueAsNull = True
    builder.AddColumn(ReasonDescriptor, Me.Reason.CodeNumber)
    builder.AddColumn(HasBeenInvoicedDescriptor, Me.HasBeenInvoiced)
    builder.AddColumn(InvoiceNumberDescriptor, Me.InvoiceNumber)
    builder.AddColumn(MarkUpPercentageDescriptor, Me.MarkUpPercentage)

    Return builder.GetSelf()

  End Function

  Private Shared Function GetNextVariationNumberFromDatabase(parentJob As Job, sqlConn As SqlConnection, sqlTrans As SqlTransaction) As Integer
    ' The query returns one more than the job's highest stored number, or 1 for a job with none.
    ' For example, stored numbers 1, 2 and 4 give 5.
    Dim sql As String = String.Format("SELECT COALESCE(MAX({0}) + 1, 1) FROM {1} WHERE {2} = @{2}", JobVariation.VariationNumberDescriptor.DatabaseColumnName, JOB_VARIATION_DATABASE_TABLE, JobVariation.ParentJobDescriptor.DatabaseColumnName)
    Using sqlComm As New SqlCommand(sql, sqlConn, sqlTrans)
      sqlComm.CommandTimeout = Connectivity.QueryTimeout
      sqlComm.Parameters.AddDescriptor(JobVariation.ParentJobDescriptor).Value = parentJob.JobID
      Return CInt(sqlComm.ExecuteScalar())
    End Using
  End Function

#End Region

#Region "Late Loading Code"

  Protected Sub LateLoadDescription(sqlConn As SqlConnection)

    Dim s As New Stopwatch()
    s.Start()
    ' The query reads only the description of this variation's row by its VariationID.
    Dim sql As String = String.Format("SELECT {0} FROM {1} WHERE {2} = @{2}", JobVariation.DescriptionDescriptor.DatabaseColumnName, JOB_VARIATION_DATABASE_TABLE, JobVariation.VariationIdDescriptor.DatabaseColumnName)

    Using sqlComm As New SqlCommand(sql, sqlConn)

      sqlComm.Parameters.AddDescriptor(JobVariation.VariationIdDescriptor).Value = Me.VariationId

      Using reader As SqlDataReader = sqlComm.ExecuteReader()

        ' If the row is missing, the flag stays False and the next Description read queries again.
        If reader.HasRows Then

          Const DESCRIPTION_ORDINAL As Integer = 0

          reader.Read()
          ' A null column leaves m_Description unchanged, but it still counts as loaded.
          If Not reader.IsDBNull(DESCRIPTION_ORDINAL) Then
            m_Description = reader.GetString(DESCRIPTION_ORDINAL)
          End If
          m_IsDescriptionInitialized = True
        End If

      End Using

    End Using

    s.Stop()

  End Sub

#End Region

#Region "Load Builders"

  Public Shared Function GetLoadBuilder(Of TJobVariation As {JobVariation, New})() As SqlLoadBuilderWithContext(Of TJobVariation)
    ' Domains are looked up once per builder, and the column delegates map stored code numbers
    ' through them.
    Dim approvalDomain As Domain = DomainCollection.Instance()(DomainEnum.VariationApprovals)
    Dim reasonDomain As Domain = DomainCollection.Instance()(DomainEnum.VariationReasons)
    Dim builder = ProductionWorkflow(Of JobVariationActivity).GetLoadBuilder(Of TJobVariation)()

    builder.DatabaseTable = JOB_VARIATION_DATABASE_TABLE

    builder.GetAndSetEntityFactory(Of Guid)(Function() Activator.CreateInstance(Of TJobVariation)(), False).AddDataKeyElement(Of Guid)(JobVariation.VariationIdDescriptor, Sub(dataKey, valueFromDatabase) dataKey.Element1 = valueFromDatabase)

    ' Approval state, cost, creator, ID, number and markup are written straight to fields,
    ' bypassing setter validation, GST recalculation and stamping. Gst, Reason, Reference and
    ' Summary pass through their setters, so rounding, trimming and validation apply to them.
    builder.AddColumn(Of Int32)(JobVariation.ApprovalStateDescriptor, Sub(jv As JobVariation, ValueFromDatabase As Int32) jv.m_ApprovalState = approvalDomain(ValueFromDatabase))
    builder.AddColumn(Of Decimal)(JobVariation.CostExGstDescriptor, Sub(jv As JobVariation, ValueFromDatabase As Decimal) jv.m_CostExGst = ValueFromDatabase)
    builder.AddColumn(Of String)(JobVariation.CreatedByDescriptor, Sub(jv As JobVariation, ValueFromDatabase As String) jv.m_CreatedBy = ValueFromDatabase)
    builder.AddColumn(Of DateTime)(JobVariation.CreatedOnDescriptor, Sub(jv As JobVariation, ValueFromDatabase As DateTime) jv.CreatedOn = ValueFromDatabase)
    builder.AddColumn(Of Decimal)(GstDescriptor, Sub(jv As JobVariation, ValueFromDatabase As Decimal) jv.Gst = ValueFromDatabase)
    builder.AddColumn(Of Int32)(ReasonDescriptor, Sub(jv As JobVariation, ValueFromDatabase As Int32) jv.Reason = reasonDomain(ValueFromDatabase))
    builder.AddColumn(Of String)(ReferenceDescriptor, Sub(jv As JobVariation, ValueFromDatabase As String) jv.Reference = ValueFromDatabase)
    builder.AddColumn(Of String)(SummaryDescriptor, Sub(jv As JobVariation, ValueFromDatabase As String) jv.Summary = ValueFromDatabase)
    builder.AddColumn(Of Guid)(VariationIdDescriptor, Sub(jv As JobVariation, ValueFromDatabase As Guid) jv.m_WorkflowID = ValueFromDatabase)
    builder.AddColumn(Of Int32)(VariationNumberDescriptor, Sub(jv As JobVariation, ValueFromDatabase As Int32) jv.m_VariationNumber = ValueFromDatabase)
    builder.AddColumn(Of Decimal)(MarkUpPercentageDescriptor, Sub(jv As JobVariation, valueFromDatabase As Decimal) jv.m_MarkUpPercentage = valueFromDatabase)

    Return builder.GetSelf()

  End Function

#End Region

#End Region

#Region "Delete Methods"

  Protected Overrides Function SaveDeleted(sqlConn As SqlClient.SqlConnection, Optional sqlTrans As SqlClient.SqlTransaction = Nothing) As Integer
    ' All link rows to affected activities are deleted, then all documents, and only then the
    ' variation row through the base SaveDeleted. Documents are ensured loaded so that RemoveAll
    ' covers every one of them.
    Me.EnsureDocumentsAreLateLoaded(sqlConn, sqlTrans)
    Dim rows As Integer = 0

    'We only want to remove all the references, not the referenced entity (in this case the Activity)
    Me.AffectedActivities.RemoveAll()
    ' RemoveAll only unlinks; the activities themselves are kept, and each queued link row is
    ' deleted and logged for sync.
    rows += Me.AffectedActivities.DeleteBucket.Sum(Function(a) Me.SaveDeletedAffectedActivityReference(a, sqlConn, sqlTrans))
    Me.EnsureDocumentsAreLateLoaded(sqlConn, sqlTrans)
    Me.Documents.RemoveAll()

    Return rows + Document.Save(Me, sqlTrans) + MyBase.SaveDeleted(sqlConn, sqlTrans)

  End Function

#End Region

#Region "Save Dependencies"

  Protected Overrides Function SaveDependencies(sqlConn As SqlClient.SqlConnection, Optional sqlTrans As SqlClient.SqlTransaction = Nothing) As Integer
    Dim rowsAffect As Integer = MyBase.SaveDependencies(sqlConn, sqlTrans)

    ' Pending link inserts and deletes are saved after the base dependencies, and the row counts
    ' are summed.
    If Me.m_AffectedActivities IsNot Nothing Then
      If Me.AffectedActivities.HasPendingInsertedEntities() Then
        rowsAffect += Me.AffectedActivities.InsertBucket.Sum(Function(a) Me.SaveCreatedAffectedActivityReference(a, sqlConn, sqlTrans))
      End If

      If Me.AffectedActivities.HasDeletedEntities() Then
        rowsAffect += Me.AffectedActivities.DeleteBucket.Sum(Function(a) Me.SaveDeletedAffectedActivityReference(a, sqlConn, sqlTrans))
      End If
    End If

    Return rowsAffect
  End Function
#End Region

#Region "Many to Many Relationships Save Methods"

#Region "Affected Activities Many to Many Relationship"

  Private Function SaveCreatedAffectedActivityReference(affectedActivity As JobActivity, sqlConn As SqlConnection, sqlTrans As SqlTransaction) As Integer

    Dim rowsAffect As Integer = 0
    ' The activity and the variation are saved first, so both rows exist before the link row that
    ' references them is inserted.
    rowsAffect += affectedActivity.SaveEntity(sqlConn, sqlTrans) + Me.SaveEntity(sqlConn, sqlTrans)

    Dim builder As New OnSiteSaveCreatedReferenceSqlBuilder()
    ' Each link row stores the job ID, the variation ID and the activity ID.
    builder.AddColumn(ParentJobDescriptor, Me.ParentJob.JobID)
    builder.AddColumn(VariationIdDescriptor, Me.VariationId)
    builder.AddColumn(JobVariation.AffectedActivityIDDescriptor, affectedActivity.PrimaryKey)

    rowsAffect += builder.UpdateDatabase(JOB_VARIATION_AFFECTED_ACTIVITY_DATABASE_TABLE, sqlConn, sqlTrans)
    builder = Nothing

    'Add the sync of Variation Affected Activity 
    rowsAffect += OfflineSyncLog.InsertJobVariationAffectedActivityReference(Me, affectedActivity, OfflineSyncLog.ActionEnum.Insert, sqlConn, sqlTrans)

    Return rowsAffect

  End Function

  Private Function SaveDeletedAffectedActivityReference(affectedActivity As JobActivity, sqlConn As SqlConnection, sqlTrans As SqlTransaction) As Integer
    Dim rowsAffect As Integer = 0

    Using sqlComm As New SqlClient.SqlCommand() With {.Connection = sqlConn, .Transaction = sqlTrans}

      ' Only the link for this variation/activity pair is deleted; the activity row itself is
      ' kept.
      sqlComm.CommandText = String.Format("DELETE FROM {0} WHERE {1} = @{1} AND {2} = @{2}", JOB_VARIATION_AFFECTED_ACTIVITY_DATABASE_TABLE, VariationIdDescriptor.DatabaseColumnName, JobVariation.AffectedActivityIDDescriptor.DatabaseColumnName)
      sqlComm.Parameters.AddDescriptor(VariationIdDescriptor).Value = Me.VariationId
      sqlComm.Parameters.AddDescriptor(JobVariation.AffectedActivityIDDescriptor).Value = affectedActivity.PrimaryKey

      rowsAffect += sqlComm.ExecuteNonQuery()

    End Using

    'Add the sync of Variation Affected Activity 
    rowsAffect += OfflineSyncLog.InsertJobVariationAffectedActivityReference(Me, affectedActivity, OfflineSyncLog.ActionEnum.Delete, sqlConn, sqlTrans)

    Return rowsAffect

  End Function

#End Region

#End Region

  Public Shared Function GenerateNextVariationReference(forJob As Job) As String
    ' For example, prefix "V", padding 3, next value 7 and no suffix give "V007". PadLeft never
    ' truncates, so 1234 with padding 3 stays "1234".
    Return Options.VariationReferencePrefix & forJob.NextAutoVariationReference.ToString().PadLeft(Options.VariationReferencePadding, "0"c) & Options.VariationReferenceSuffix
  End Function

  Protected Overrides Sub CancelSaveEntityInternal()
    ' A failed or cancelled save discards the allocated number, so the next attempt queries the
    ' database again.
    If Me.m_AdjustedNewVariationNumber.HasValue Then
      Me.m_AdjustedNewVariationNumber = Nothing
    End If
    MyBase.CancelSaveEntityInternal()
  End Sub

  ''' <summary>
  ''' Returns the appropriate Negative VariationNumber that should be used with a newly created Variation that has 
  ''' not yet been saved in the database.
  ''' </summary>
  ''' <param name="variations">This should be a list of the variations for a different Job - not the Job you are going to add a new Variation to.</param>
  ''' <returns>0 or a negative int.</returns>
  ''' <remarks></remarks>
  Public Shared Function GetNewTemporaryVariationNumber(variations As IList(Of JobVariation)) As Integer
    ' The result is always -1 or lower. Numbers {3, -2} give -3, numbers {3, 5} give -1, and an
    ' empty list gives -1.
    If variations.Any Then
      Dim lowestJobVariationNumber = variations.Min(Function(v) v.VariationNumber)
      If lowestJobVariationNumber > 0 Then lowestJobVariationNumber = 0
      Return lowestJobVariationNumber - 1
    Else
      Return -1
    End If
  End Function

  Public Sub SetParentJob(parentJob As Job)
    Me.m_ParentJob = parentJob
    ' The variation's global calendar follows the job's calendar, or becomes Nothing when there is
    ' no job.
    Me.GlobalCalendar = Me.ParentJob?.WorkflowCalendar
  End Sub

  <MethodPermissionToken(PermissionCodeEnum.AddEntity)>
  <MethodPermissionToken(PermissionCodeEnum.EditEntity)>
  Public Overrides Function AppendWorkflowTemplate(workflowToAppend As WorkflowTemplate, Optional insertBeforeActivity As JobVariationActivity = Nothing, Optional stitchWorkflowOption As Workflow.CopyActivityStitchingEnum = Workflow.CopyActivityStitchingEnum.None, Optional ByRef wereContractDetailsUnableToBeAssigned As Boolean = False, Optional ByRef stichWorkflowOptionFailed As Boolean = False) As Generic.Dictionary(Of Guid, JobVariationActivity)
    ' A literal False is passed for the last ByRef argument, so the caller's
    ' stichWorkflowOptionFailed value is never changed by the base call.
    Return MyBase.AppendWorkflowTemplate(workflowToAppend, insertBeforeActivity, stitchWorkflowOption, wereContractDetailsUnableToBeAssigned, False)
  End Function

  Public Overrides Function GetWorkflowType() As Workflow.WorkflowTypeEnum

    Return WorkflowTypeEnum.JobVariation

  End Function

  Public Overrides Function GetExecutiveReportColumnObjects() As IEnumerable(Of Object)
    ' Executive report rows for a variation also carry its parent job and the job's client.
    Dim columns = MyBase.GetExecutiveReportColumnObjects.ToList()
    columns.Add(Me.ParentJob)
    columns.Add(Me.ParentJob.Client)
    Return columns
  End Function

#End Region

#Region "Public Methods"


  <MethodPermissionToken(PermissionCodeEnum.SetJobVariationApproval)>
  Public Shared Function ChangeApprovalStateRange(approvalState As Code, variations As List(Of JobVariation)) As IEnumerable(Of JobVariation)


    If variations Is Nothing Then Throw New ArgumentNullException("variations", "The list of variations cannot be null.")
    If approvalState Is Nothing Then Throw New ArgumentNullException("approvalState", "The approvalState cannot be null.")

    ' Any code not found among the approval domain's active codes is rejected.
    If Not DomainCollection.Instance()(DomainEnum.VariationApprovals).GetActiveCodes.Contains(approvalState) Then Throw New ArgumentException("The code provided does not belong to Variation Approvals Domain.", "approvalState")

    'By now we know we have something to change, so get the list of those who need changing
    Dim JobVariationsToChange = variations.Where(Function(v) Not v.ApprovalState Is approvalState).ToList()

    'Change the approval states that need changing
    JobVariationsToChange.ForEach(Sub(v) v.ApprovalState = approvalState)

    Return JobVariationsToChange

  End Function

#End Region

#Region "Validation functions"

  Public Overrides Sub Validate()

    ' The description is validated only once it has been loaded, so validation never triggers a
    ' database read.
    If Me.m_IsDescriptionInitialized Then ValidateStringProperty(Me.DescriptionDescriptor, Me.Description)

    ValidateStringProperty(ReferenceDescriptor, Me.Reference)
    ValidateStringProperty(Me.SummaryDescriptor, Me.Summary)
    ValidateDecimalProperty(GstDescriptor, Me.Gst)
    ValidateDecimalProperty(CostExGstDescriptor, Me.CostExGst)
    ValidateDecimalProperty(MarkUpPercentageDescriptor, Me.m_MarkUpPercentage)

    Me.ValidateCostIncGst()

  End Sub

  Private Sub ValidateCostIncGst()
    ' The overflow test runs only when no error is already recorded, so an overflow error set by
    ' the MarkedUpCostExGst getter is not cleared here.
    If Not HasError(Me.MarkedUpCostExGstDescriptor) Then
      If TwoDecimalAddWillOverflow(Me.CostExGst, Me.Gst) Then
        SetError(Me.MarkedUpCostExGstDescriptor, Me.MarkedUpCostExGstDescriptor.FriendlyName & " cannot be above " & Decimal.MaxValue.ToString("N") & " or below " & Decimal.MinValue.ToString("N"))
      Else
        SetError(Me.MarkedUpCostExGstDescriptor, Nothing)
      End If
    End If

    ' The derived marked-up cost is then checked against its own descriptor rules.
    ValidateDecimalProperty(MarkedUpCostExGstDescriptor, Me.MarkedUpCostExGst)
  End Sub

#End Region

#Region "Load and Save Methods"

  Protected Shared Shadows Function IsPropertyUsedInClass(propertyDescriptor As BusinessEntityPropertyDescriptor, intent As IsPropertyUsedIntentEnum) As Boolean
    ' The creation and update stamps and gateway sync are marked as used. The workflow status
    ' stamps and the address are not. StartDate is used only for display, and every other
    ' descriptor falls back to the workflow rules.
    If propertyDescriptor Is CreatedByDescriptor Then
      Return True
    ElseIf propertyDescriptor Is OnSiteBusinessEntityBaseWithSavePattern.CreatedOnDescriptor Then
      Return True
    ElseIf propertyDescriptor Is OnSiteBusinessEntityBaseWithSavePattern.LastUpdatedByDescriptor Then
      Return True
    ElseIf propertyDescriptor Is OnSiteBusinessEntityBaseWithSavePattern.LastUpdatedOnDescriptor Then
      Return True
    ElseIf propertyDescriptor Is Workflow.WorkflowStatusLastUpdatedByDescriptor Then
      Return False
    ElseIf propertyDescriptor Is Workflow.WorkflowStatusLastUpdatedOnDescriptor Then
      Return False
    ElseIf intent = IsPropertyUsedIntentEnum.Display AndAlso propertyDescriptor Is Workflow.StartDateDescriptor Then
      Return True
    ElseIf propertyDescriptor Is ProductionWorkflow(Of JobVariationActivity).AddressDescriptor Then
      Return False
    ElseIf propertyDescriptor Is BusinessEntityBase.SynchronisedByGatewayDescriptor Then
      Return True
    Else
      Return Workflow.IsPropertyUsedInClass(propertyDescriptor, intent)
    End If
  End Function

  Protected Overrides Function IsPermissionRelevant(permissionAssister As PermissionAssister) As Boolean
    If Not MyBase.IsPermissionRelevant(permissionAssister) Then Return False
    ' Offline, the AddEntity token is ignored; online, the EditEntity token is ignored. Each mode
    ' therefore checks only one of the two tokens.
    If OnSiteBusinessEntityBase.Connectivity.IsOffline() And permissionAssister.PermissionIs(PermissionCodeEnum.AddEntity) Then Return False
    If OnSiteBusinessEntityBase.Connectivity.IsOnline() And permissionAssister.PermissionIs(PermissionCodeEnum.EditEntity) Then Return False
    'Hide Reference property when making PermissionRequestEnum.IsPropertyChangeable checks for a new variation entity
    'So it enforces that it can't be modified or cleared once it's generated at the Job Variation dialogue level
    If permissionAssister.PermissionRequest.HasFlag(PermissionRequestEnum.IsPropertyChangeable) AndAlso ((Not String.Equals(permissionAssister.Name, ReferenceDescriptor.Name) Or Me.PersistenceState = IPersistenceState.PersistenceStateEnum.NotYetSaved) _
       And permissionAssister.PermissionIs(PermissionCodeEnum.GenerateVariationReference)) _
       Then
      Return False
    End If

    Return True
  End Function

  Protected Overrides Function IsBusinessRuleCompliant(permissionAssister As PermissionAssister) As Boolean

    If Not MyBase.IsBusinessRuleCompliant(permissionAssister) Then Return False

    'Only allow user to change Description of Variation if it is not syncd with CGM
    If permissionAssister.PermissionRequest.HasFlag(PermissionRequestEnum.IsPropertyChangeable) AndAlso
        (String.Equals(permissionAssister.Name, DescriptionDescriptor.Name) And
        Me.ParentJob.SynchronisedByGateway.HasFlag(GatewayApplicationEnum.ConstructMobileGateway)) Then
      Return False
    End If

    ' Only allow user to change the Variation Reference if it is set to 'optional', and NOT auto generated.
    If permissionAssister.PermissionRequest.HasFlag(PermissionRequestEnum.IsPropertyChangeable) AndAlso
        String.Equals(permissionAssister.Name, ReferenceDescriptor.Name) AndAlso
        Me.Options.VariationReferenceGenerationEnforced Then
      Return False
    End If

    ' Only allow auto generation if it is set to 'Auto' or 'Auto and Optional'
    If permissionAssister.PermissionRequest.HasFlag(PermissionRequestEnum.IsMethodCallable) AndAlso
        String.Equals(permissionAssister.Name, "GenerateNextVariationReference") Then

      'Generation is disabled, so function can never be called!
      If Not Me.Options.VariationReferenceGenerationEnabled Then
        Return False

        'Generation is enabled but we can't call the function when the Variation has just been loaded.
      ElseIf Me.PersistenceState <> IPersistenceState.PersistenceStateEnum.NotYetSaved Then
        Return False

        'Generation is enabled but we shouldn't call it when we already have a reference and generation is enforced.
      ElseIf Not String.IsNullOrEmpty(Me.Reference) And Me.Options.VariationReferenceGenerationEnforced Then
        Return False

      End If

    End If

    ' No variation can be saved while offline, whatever the other rules allow.
    If permissionAssister.PermissionRequest.HasFlag(PermissionRequestEnum.IsEntitySavable) AndAlso
       OnSiteBusinessEntityBase.Connectivity.IsOffline Then Return False

    Return True

  End Function

#End Region

End Class
