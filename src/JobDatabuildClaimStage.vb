' Holds one claim stage of a Job as a saved entity: the stage name and code, its order, two linked
' service IDs, a claim date, a percentage and amounts from Databuild. Rows are read through the
' shared load builders, which write database values straight into the backing fields, and written
' through GetSaveBuilder, where StageID is the primary key and the job and stage name are written
' only on insert. The public setters raise OnPropertyChanged only when the value actually changes.
' The derived properties search the job's Activities by service ID, skip NotApplicable ones and
' take the lowest Sequence, to find the claim date and whether claiming is authorised. The tooltip
' methods explain those results, loading Service descriptions over a fresh connection.
Imports FenvoRix.Foundation

Public Class JobDatabuildClaimStage
  Inherits OnSiteBusinessEntityBaseWithSavePattern

#Region " Fields "

  ''' <summary>
  ''' Nothing until StageID is first read; from then on it holds the cached key.
  ''' </summary>
  Private m_StageID As Guid?
  Private m_Job As Job
  Private m_ClaimStage As String
  Private m_Code As String
  Private m_StageOrder As Single?
  Private m_ClaimStageServiceID As Guid
  Private m_AuthorisationServiceID As Guid?
  Private m_ClaimDateInDatabuild As Date?
  Private m_Percentage As Single?
  Private m_AmountExTax As Decimal?
  Private m_AmountIncTax As Decimal?

#End Region

#Region " Constructors "

  ''' <summary>
  ''' Used by Load's entity factory, which sets m_Job itself. Every other field keeps its default
  ''' until the load builder's column setters fill it.
  ''' </summary>
  Protected Sub New()
    MyBase.New()
  End Sub

  ''' <summary>
  ''' Requires a parent job. The stage name is trimmed, and an empty or Nothing name is stored as
  ''' Nothing. A name of only spaces is not empty before trimming, so "   " becomes "" rather than
  ''' Nothing, while "  Frame " becomes "Frame".
  ''' </summary>
  Public Sub New(ByVal parentJob As Job, ByVal claimStage As String)
    MyBase.New()

    If parentJob Is Nothing Then
      Throw New ArgumentNullException("parentJob", "Cannot instanciate a " & Me.GetType.Name & " without a parentJob.")
    End If

    Me.m_Job = parentJob
    Me.m_ClaimStage = If(String.IsNullOrEmpty(claimStage), Nothing, claimStage.Trim)

  End Sub

#End Region

#Region " Properties "

  ''' <summary>
  ''' Builds the single-element key from StageID, which creates and caches a new Guid if no key was
  ''' initialised yet.
  ''' </summary>
  Protected Overrides Function GetNewDataKey() As Foundation.DataKey
    Dim dataKey As New Foundation.DataKey(Of Guid)

    dataKey.Element1 = dataKey.GetNewElement(StageIDDescriptor, StageID)

    Return dataKey
  End Function

  Public Shared ReadOnly StageIDDescriptor As Foundation.BusinessEntityPropertyDescriptor = Foundation.BusinessEntityPropertyDescriptor.GetPropertyDescriptor(Of JobDatabuildClaimStage, Guid)(Function(jdcs As JobDatabuildClaimStage) jdcs.StageID)
  <BusinessEntityPropertyDescriptor(SqlDbType.UniqueIdentifier)>
  Public ReadOnly Property StageID As Guid
    <DebuggerStepThrough()>
    Get
      ' Resolved once and cached. A loaded entity takes the ID from its data key and a new one
      ' gets a fresh Guid. Later reads return the same value, so the key and the saved primary key
      ' agree.
      If Not Me.m_StageID.HasValue Then
        Me.m_StageID = If(Me.IsDataKeyInitialised, Me.GetDataKey(Of Guid).Element1.Value, Guid.NewGuid)
      End If
      Return Me.m_StageID.Value
    End Get
  End Property

  ''' <summary>
  ''' Uses "Unknown" for both job fields when Job is Nothing, so the alias can still be built.
  ''' </summary>
  Public Overrides Function GetAlias() As String
    Return $"Claim Stage ""{Me.ClaimStage}"" in Job ""{If(Me.Job IsNot Nothing, Me.Job.ContractNo, "Unknown")}"" aka ""{If(Me.Job IsNot Nothing, Me.Job.DatabuildCode, "Unknown")}"" (Databuild Code)"
  End Function

  Public Shared ReadOnly JobDescriptor As Foundation.BusinessEntityPropertyDescriptor = Foundation.BusinessEntityPropertyDescriptor.GetPropertyDescriptor(Of JobDatabuildClaimStage, Job)(Function(jdcs As JobDatabuildClaimStage) jdcs.Job)
  ''' <summary>
  ''' Mapped to the JobID column. Load filters on this column name and GetSaveBuilder writes
  ''' Job.JobID into it.
  ''' </summary>
  <BusinessEntityPropertyDescriptor(SqlDbType.UniqueIdentifier, DatabaseColumnName:="JobID")>
  Public ReadOnly Property Job As Job
    <DebuggerStepThrough()>
    Get
      Return Me.m_Job
    End Get
  End Property

  Public Shared ReadOnly ClaimStageDescriptor As Foundation.BusinessEntityPropertyDescriptor = Foundation.BusinessEntityPropertyDescriptor.GetPropertyDescriptor(Of JobDatabuildClaimStage, String)(Function(jdcs As JobDatabuildClaimStage) jdcs.ClaimStage)
  <BusinessEntityPropertyDescriptor(SqlDbType.NVarChar, MaxLength:=50)>
  Public ReadOnly Property ClaimStage As String
    <DebuggerStepThrough()>
    Get
      Return Me.m_ClaimStage
    End Get
  End Property

  Public Shared ReadOnly CodeDescriptor As Foundation.BusinessEntityPropertyDescriptor = Foundation.BusinessEntityPropertyDescriptor.GetPropertyDescriptor(Of JobDatabuildClaimStage, String)(Function(jdcs As JobDatabuildClaimStage) jdcs.Code)
  <BusinessEntityPropertyDescriptor(SqlDbType.NVarChar, MaxLength:=16, IsNullable:=True)>
  Public Property Code As String
    <DebuggerStepThrough()>
    Get
      Return Me.m_Code
    End Get
    Set(ByVal value As String)
      ' String.Equals treats two Nothing values as equal, so setting Nothing over Nothing raises
      ' no change notification.
      If Not String.Equals(value, Me.m_Code) Then
        Me.m_Code = value
        Me.OnPropertyChanged(CodeDescriptor)
      End If
    End Set
  End Property

  Public Shared ReadOnly StageOrderDescriptor As Foundation.BusinessEntityPropertyDescriptor = Foundation.BusinessEntityPropertyDescriptor.GetPropertyDescriptor(Of JobDatabuildClaimStage, Single?)(Function(jdcs As JobDatabuildClaimStage) jdcs.StageOrder)
  <BusinessEntityPropertyDescriptor(SqlDbType.Real, IsNullable:=True)>
  Public Property StageOrder As Single?
    <DebuggerStepThrough()>
    Get
      Return Me.m_StageOrder
    End Get
    Set(ByVal value As Single?)
      ' Nullable.Equals is true when both are Nothing or both hold equal values, so only a real
      ' change raises OnPropertyChanged. The same test guards every nullable setter below.
      If Not Nullable.Equals(value, Me.m_StageOrder) Then
        Me.m_StageOrder = value
        Me.OnPropertyChanged(StageOrderDescriptor)
      End If
    End Set
  End Property

  Public Shared ReadOnly ClaimStageServiceIDDescriptor As Foundation.BusinessEntityPropertyDescriptor = Foundation.BusinessEntityPropertyDescriptor.GetPropertyDescriptor(Of JobDatabuildClaimStage, Guid)(Function(jdcs As JobDatabuildClaimStage) jdcs.ClaimStageServiceID)
  <BusinessEntityPropertyDescriptor(SqlDbType.UniqueIdentifier, FriendlyName:="Claim Stage Service ID")>
  Public Property ClaimStageServiceID As Guid
    <DebuggerStepThrough()>
    Get
      Return Me.m_ClaimStageServiceID
    End Get
    Set(ByVal value As Guid)
      ' ClaimStageServiceID is not nullable, so a new instance holds the default Guid until it is
      ' set; Validate reports that default as an error.
      If Not Equals(value, Me.m_ClaimStageServiceID) Then
        Me.m_ClaimStageServiceID = value
        Me.OnPropertyChanged(ClaimStageServiceIDDescriptor)
      End If
    End Set
  End Property

  Public Shared ReadOnly AuthorisationServiceIDDescriptor As Foundation.BusinessEntityPropertyDescriptor = Foundation.BusinessEntityPropertyDescriptor.GetPropertyDescriptor(Of JobDatabuildClaimStage, Guid?)(Function(jdcs As JobDatabuildClaimStage) jdcs.AuthorisationServiceID)
  <BusinessEntityPropertyDescriptor(SqlDbType.UniqueIdentifier, IsNullable:=True)>
  Public Property AuthorisationServiceID As Guid?
    <DebuggerStepThrough()>
    Get
      Return Me.m_AuthorisationServiceID
    End Get
    Set(ByVal value As Guid?)
      If Not Nullable.Equals(value, Me.m_AuthorisationServiceID) Then
        Me.m_AuthorisationServiceID = value
        Me.OnPropertyChanged(AuthorisationServiceIDDescriptor)
      End If
    End Set
  End Property

  Public Shared ReadOnly ClaimDateInDatabuildDescriptor As Foundation.BusinessEntityPropertyDescriptor = Foundation.BusinessEntityPropertyDescriptor.GetPropertyDescriptor(Of JobDatabuildClaimStage, Date?)(Function(jdcs As JobDatabuildClaimStage) jdcs.ClaimDateInDatabuild)
  <BusinessEntityPropertyDescriptor(SqlDbType.DateTime, IsNullable:=True)>
  Public Property ClaimDateInDatabuild As Date?
    <DebuggerStepThrough()>
    Get
      Return Me.m_ClaimDateInDatabuild
    End Get
    Set(ByVal value As Date?)
      If Not Nullable.Equals(value, Me.m_ClaimDateInDatabuild) Then
        Me.m_ClaimDateInDatabuild = value
        Me.OnPropertyChanged(ClaimDateInDatabuildDescriptor)
      End If
    End Set
  End Property

  Public Shared ReadOnly PercentageDescriptor As Foundation.BusinessEntityPropertyDescriptor = Foundation.BusinessEntityPropertyDescriptor.GetPropertyDescriptor(Of JobDatabuildClaimStage, Single?)(Function(jdcs As JobDatabuildClaimStage) jdcs.Percentage)
  <BusinessEntityPropertyDescriptor(SqlDbType.Real, IsNullable:=True)>
  Public Property Percentage As Single?
    <DebuggerStepThrough()>
    Get
      Return Me.m_Percentage
    End Get
    Set(ByVal value As Single?)
      If Not Nullable.Equals(value, Me.m_Percentage) Then
        Me.m_Percentage = value
        Me.OnPropertyChanged(PercentageDescriptor)
      End If
    End Set
  End Property

  Public Shared ReadOnly AmountExTaxDescriptor As Foundation.BusinessEntityPropertyDescriptor = Foundation.BusinessEntityPropertyDescriptor.GetPropertyDescriptor(Of JobDatabuildClaimStage, Decimal?)(Function(jdcs As JobDatabuildClaimStage) jdcs.AmountExTax)
  <BusinessEntityPropertyDescriptor(SqlDbType.Money, IsNullable:=True)>
  Public Property AmountExTax As Decimal?
    <DebuggerStepThrough()>
    Get
      Return Me.m_AmountExTax
    End Get
    Set(ByVal value As Decimal?)
      If Not Nullable.Equals(value, Me.m_AmountExTax) Then
        Me.m_AmountExTax = value
        Me.OnPropertyChanged(AmountExTaxDescriptor)
      End If
    End Set
  End Property

  Public Shared ReadOnly AmountIncTaxDescriptor As Foundation.BusinessEntityPropertyDescriptor = Foundation.BusinessEntityPropertyDescriptor.GetPropertyDescriptor(Of JobDatabuildClaimStage, Decimal?)(Function(jdcs As JobDatabuildClaimStage) jdcs.AmountIncTax)
  <BusinessEntityPropertyDescriptor(SqlDbType.Money, IsNullable:=True)>
  Public Property AmountIncTax As Decimal?
    <DebuggerStepThrough()>
    Get
      Return Me.m_AmountIncTax
    End Get
    Set(ByVal value As Decimal?)
      If Not Nullable.Equals(value, Me.m_AmountIncTax) Then
        Me.m_AmountIncTax = value
        Me.OnPropertyChanged(AmountIncTaxDescriptor)
      End If
    End Set
  End Property

#End Region

#Region " Methods "

#Region " Public specific Methods "

  ''' <summary>
  ''' Overridable so a derived class can supply a different activity set. The base version matches
  ''' on each activity's Service primary key.
  ''' </summary>
  Protected Overridable ReadOnly Property ClaimDateActivitySource As IEnumerable(Of Activity)
    Get
      Return Me.Job.Activities.Where(Function(_Act) _Act.Service.PrimaryKey = Me.ClaimStageServiceID)
    End Get
  End Property

  Public ReadOnly Property ClaimDate As Date?
    Get
      ' Takes the first non NA activity by ascending Sequence. For example, Sequence 3 (NA), 5 and
      ' 7 picks the one at 5. When nothing matches, the result is Nothing.
      Dim i As Activity = Me.ClaimDateActivitySource.Where(Function(_Act) Not _Act.NotApplicable).OrderBy(Function(_Act) _Act.Sequence).FirstOrDefault
      Return If(i IsNot Nothing, i.PreferredCompletionDate, CType(Nothing, Date?))
    End Get
  End Property

  Protected Overridable ReadOnly Property OkToClaimActivitySource As IEnumerable(Of Activity)
    Get
      ' Reads AuthorisationServiceID.Value, which throws InvalidOperationException when there is
      ' no value, so callers must check HasValue first, as OkToClaim does.
      Return Me.Job.Activities.Where(Function(_Act) _Act.Service.PrimaryKey = Me.AuthorisationServiceID.Value)
    End Get
  End Property

  Public ReadOnly Property OkToClaim As Boolean
    Get
      ' The result is False when there is no authorisation service or no matching non NA activity.
      ' Otherwise it is the IsComplete of the first activity by Sequence, whatever later
      ' activities hold.
      If Me.AuthorisationServiceID.HasValue Then
        Dim i As Activity = Me.OkToClaimActivitySource.Where(Function(_Act) Not _Act.NotApplicable).OrderBy(Function(_Act) _Act.Sequence).FirstOrDefault
        If i IsNot Nothing Then
          Return i.IsComplete
        End If
      End If
      Return False
    End Get
  End Property

  Public ReadOnly Property PercentageDiv100 As Single?
    Get
      ' Turns a stored percentage into a fraction, e.g. 12.5 becomes 0.125; Nothing stays Nothing.
      Return If(Me.Percentage.HasValue, Me.Percentage.Value / 100, CType(Nothing, Single?))
    End Get
  End Property

  ''' <summary>
  ''' We're excluding any Activity with the NotApplicable flag set.
  ''' </summary>
  Public ReadOnly Property PreferredClaimDate As Date?
    Get
      ' If(a, b) returns the activity-based ClaimDate when it has a value and otherwise
      ' ClaimDateInDatabuild, which may itself be Nothing.
      Return If(Me.ClaimDate, Me.ClaimDateInDatabuild)
    End Get
  End Property

  Function GetOkToClaimToolTip() As String

    ' Cached per instance and reloaded whenever AuthorisationServiceID has a value that the cached
    ' service does not match; each load opens its own connection.
    Static s_OkToClaimService As Service = Nothing

    If Me.AuthorisationServiceID.HasValue AndAlso (s_OkToClaimService Is Nothing OrElse Not Equals(s_OkToClaimService.PrimaryKey, Me.AuthorisationServiceID.Value)) Then
      s_OkToClaimService = LoadService(Me.AuthorisationServiceID.Value)
    End If

    If Me.AuthorisationServiceID.HasValue Then
      If Me.OkToClaim Then
        ' The null-conditional covers the case where LoadService found no Service for the ID; the
        ' description then appears blank in the text.
        Return $"True because the first Activity with the ""{s_OkToClaimService?.Description}"" Service is complete.{vbNewLine}{vbNewLine}Non NA Activities only."
      Else
        Return $"False because no Activities with the ""{s_OkToClaimService?.Description}"" Service are complete.{vbNewLine}{vbNewLine}Non NA Activities only."
      End If
    Else
      Return "False because no Authorisation Service is linked with this Claim Stage."
    End If

  End Function

  Function GetPreferredClaimDateToolTip() As String
    ' The Static initializer runs once per instance, on the first call, with the
    ' ClaimStageServiceID current at that moment. Later calls reuse that Service whatever the ID
    ' is by then.
    Static s_ClaimService As Service = LoadService(Me.ClaimStageServiceID)
    ' Branches on ClaimDate rather than PreferredClaimDate, because the text explains which source
    ' PreferredClaimDate took its value from.
    If Me.ClaimDate.HasValue Then
      Return $"The ""Preferred Completion Date"" of the first Activity with the ""{s_ClaimService?.Description}"" Service.{vbNewLine}{vbNewLine}Non NA Activities only."
    Else
      Return $"There are no Activities with the ""{s_ClaimService?.Description}"" Service so using the value from Databuild instead.{vbNewLine}{vbNewLine}Non NA Activities only."
    End If
  End Function


#End Region

#End Region

#Region " Save "

  ''' <summary>
  ''' Shared by DatabaseTableName for saves and by the load builder, so both target the same table.
  ''' </summary>
  Public Const JOB_DATABUILD_CLAIM_STAGE_DATABASE_TABLE As String = "JobDatabuildClaimStage"

  Protected Overrides ReadOnly Property DatabaseTableName As String
    Get
      Return JOB_DATABUILD_CLAIM_STAGE_DATABASE_TABLE
    End Get
  End Property

  ''' <summary>
  ''' Column setters write straight into the backing fields and bypass the public setters, so
  ''' loading raises no OnPropertyChanged. Job is not mapped here; the caller's entity factory or
  ''' the jobDict overload supplies it.
  ''' </summary>
  Protected Shared Shadows Function GetLoadBuilder(Of TClaimStage As JobDatabuildClaimStage)(ByVal getEntityFunction As Func(Of TClaimStage)) As Foundation.SqlLoadBuilderWithContext(Of TClaimStage)

    Dim builder As Foundation.SqlLoadBuilderWithContext(Of TClaimStage) = OnSiteBusinessEntityBaseWithSavePattern.GetLoadBuilder3G(Of TClaimStage)

    builder.DatabaseTable = JobDatabuildClaimStage.JOB_DATABUILD_CLAIM_STAGE_DATABASE_TABLE
    ' Registers the caller's factory for each row and fills the entity's data key from the StageID
    ' column. StageID later reads that key instead of making a new Guid.
    With builder.GetAndSetEntityFactory(Of Guid)(getEntityFunction, True)
      .UseDataContext = False
      .AddDataKeyElement(JobDatabuildClaimStage.StageIDDescriptor, Sub(dataKey As Foundation.DataKey(Of Guid), valueFromDatabase As Foundation.DataKeyElement(Of Guid)) dataKey.Element1 = valueFromDatabase)
    End With
    builder.AddColumn(JobDatabuildClaimStage.ClaimStageDescriptor, Sub(x As TClaimStage, ValueFromDatabase As String) x.m_ClaimStage = ValueFromDatabase)
    builder.AddColumn(JobDatabuildClaimStage.CodeDescriptor, Sub(x As TClaimStage, ValueFromDatabase As String) x.m_Code = ValueFromDatabase)
    builder.AddColumn(JobDatabuildClaimStage.StageOrderDescriptor, Sub(x As TClaimStage, ValueFromDatabase As Single?) x.m_StageOrder = ValueFromDatabase)
    builder.AddColumn(JobDatabuildClaimStage.ClaimStageServiceIDDescriptor, Sub(x As TClaimStage, ValueFromDatabase As Guid) x.m_ClaimStageServiceID = ValueFromDatabase)
    builder.AddColumn(JobDatabuildClaimStage.AuthorisationServiceIDDescriptor, Sub(x As TClaimStage, ValueFromDatabase As Guid?) x.m_AuthorisationServiceID = ValueFromDatabase)
    builder.AddColumn(JobDatabuildClaimStage.ClaimDateInDatabuildDescriptor, Sub(x As TClaimStage, ValueFromDatabase As Date?) x.m_ClaimDateInDatabuild = ValueFromDatabase)
    builder.AddColumn(JobDatabuildClaimStage.PercentageDescriptor, Sub(x As TClaimStage, ValueFromDatabase As Single?) x.m_Percentage = ValueFromDatabase)
    builder.AddColumn(JobDatabuildClaimStage.AmountExTaxDescriptor, Sub(x As TClaimStage, ValueFromDatabase As Decimal?) x.m_AmountExTax = ValueFromDatabase)
    builder.AddColumn(JobDatabuildClaimStage.AmountIncTaxDescriptor, Sub(x As TClaimStage, ValueFromDatabase As Decimal?) x.m_AmountIncTax = ValueFromDatabase)
    Return builder.GetSelf

  End Function

  ''' <summary>
  ''' Adds the Job column and resolves each row's JobID through jobDict. A JobID missing from the
  ''' dictionary makes the indexer throw KeyNotFoundException, so the dictionary must hold every job
  ''' the rows refer to.
  ''' </summary>
  Protected Shared Shadows Function GetLoadBuilder(Of TClaimStage As JobDatabuildClaimStage)(ByVal jobDict As IDictionary(Of Guid, Job), ByVal getEntityFunction As Func(Of TClaimStage)) As Foundation.SqlLoadBuilderWithContext(Of TClaimStage)

    Dim builder As Foundation.SqlLoadBuilderWithContext(Of TClaimStage) = JobDatabuildClaimStage.GetLoadBuilder(Of TClaimStage)(getEntityFunction)
    builder.AddColumn(JobDatabuildClaimStage.JobDescriptor, Sub(x As TClaimStage, ValueFromDatabase As Guid) x.m_Job = jobDict(ValueFromDatabase))
    Return builder.GetSelf

  End Function

  Protected Overrides Function GetSaveBuilder() As SqlBuilder
    Dim builder As SqlBuilder = MyBase.GetSaveBuilder()

    ' StageID marks the row's key. Because its getter caches the Guid, this value matches the one
    ' in GetNewDataKey.
    builder.AddColumn(JobDatabuildClaimStage.StageIDDescriptor, Me.StageID).IsPrimaryKeyColumn = True
    ' Job and ClaimStage are written only on insert, so after the first save this entity cannot
    ' change them. Every other column is written on every save.
    If Me.PersistenceState = Foundation.IPersistenceState.PersistenceStateEnum.isNew Then
      builder.AddColumn(JobDatabuildClaimStage.JobDescriptor, Me.Job.JobID)
      builder.AddColumn(JobDatabuildClaimStage.ClaimStageDescriptor, Me.ClaimStage)
    End If
    builder.AddColumn(JobDatabuildClaimStage.CodeDescriptor, Me.Code)
    builder.AddColumn(JobDatabuildClaimStage.StageOrderDescriptor, Me.StageOrder)
    builder.AddColumn(JobDatabuildClaimStage.ClaimStageServiceIDDescriptor, Me.ClaimStageServiceID)
    builder.AddColumn(JobDatabuildClaimStage.AuthorisationServiceIDDescriptor, Me.AuthorisationServiceID)
    builder.AddColumn(JobDatabuildClaimStage.ClaimDateInDatabuildDescriptor, Me.ClaimDateInDatabuild)
    builder.AddColumn(JobDatabuildClaimStage.PercentageDescriptor, Me.Percentage)
    builder.AddColumn(JobDatabuildClaimStage.AmountExTaxDescriptor, Me.AmountExTax)
    builder.AddColumn(JobDatabuildClaimStage.AmountIncTaxDescriptor, Me.AmountIncTax)

    Return builder.GetSelf
  End Function

#End Region

#Region " Load "

#Region " Shared get methods must be Overridden "

  Public Overloads Shared Function Load(ByVal filterJob As Job, ByVal sqlConn As SqlClient.SqlConnection, Optional ByVal sqlTrans As SqlClient.SqlTransaction = Nothing) As List(Of JobDatabuildClaimStage)

    ' The factory gives every loaded row the same filterJob, so no job lookup is needed. filterJob
    ' must not be Nothing, because its JobID is read for the filter.
    Dim builder As Foundation.SqlLoadBuilderWithContext(Of JobDatabuildClaimStage) = JobDatabuildClaimStage.GetLoadBuilder(Of JobDatabuildClaimStage)(Function() New JobDatabuildClaimStage With {.m_Job = filterJob})
    ' The condition joins the table alias to the JobID column name taken from JobDescriptor's
    ' attribute.
    builder.WhereBuilder.Where(builder.DatabaseTableAlias & "." & JobDatabuildClaimStage.JobDescriptor.DatabaseColumnName, [Foundation].Op.Equals, filterJob.JobID)
    Return builder.Load(sqlConn, sqlTrans)

  End Function
#End Region

#End Region

  ''' <summary>
  ''' Opens and disposes its own connection on each call, outside any caller transaction. It returns
  ''' Nothing when no Service has that ID.
  ''' </summary>
  Private Shared Function LoadService(ByVal serviceID As Guid) As Service

    Using connection As SqlClient.SqlConnection = Connectivity.GetSqlConnection()
      connection.Open()
      Return Service.Load(New Service.ServiceLoadOptions() With {.ServiceID = serviceID}, connection, Nothing).FirstOrDefault
    End Using

  End Function
Public Overrides Sub Validate()
    MyBase.Validate()

    ' ClaimStage is checked through its raw field against its descriptor.
    Me.ValidateStringProperty(JobDatabuildClaimStage.ClaimStageDescriptor, Me.m_ClaimStage)

    ' A ClaimStageServiceID left at the default Guid is reported as an error. ClaimDate and its
    ' tooltip would otherwise search for activities with that ID.
    If Equals(Me.ClaimStageServiceID, Guid.Empty) Then
      Me.SetError(JobDatabuildClaimStage.ClaimStageServiceIDDescriptor, "not valid. Check the mapping between Databuild Claim Stages and OnSite Services.")
    End If

  End Sub

End Class
