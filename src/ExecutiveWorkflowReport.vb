' Models an executive report over workflows (jobs, contacts or job variations) and its rows in the
' ReportWorkflow table. It owns the report's columns, a main filter, an optional revenue report
' and a stored search filter that is loaded on first use. The three typed Get...ReportData
' functions share one pipeline: check the report kind, build or reuse a filter state restored from
' the stored search filter, turn it into load options, stamp those options through
' InitializeWorkflowLoadOptions, load, and then narrow the result by filter-state predicates and
' the main filter's items. Revenue reporting is tied to the Job kind: the type setter clears the
' flag for other kinds, and IsBusinessRuleCompliant refuses to set it. The main filter is saved in
' SaveAntecedences, while columns, stored filter and revenue report are saved in SaveDependencies.
Option Strict On
Option Explicit On

Imports System.Threading
Imports FenvoRix.Foundation

Public Class ExecutiveWorkflowReport
  Inherits ExecutiveReport
  Implements OfflineSyncLog.IOfflineSynchronisable

  ''' <summary>
  ''' Constructors
  ''' </summary>
  Public Sub New()
    MyBase.New()

  End Sub

  Public Sub New(workflowReportType As ExecutiveWorkflowReportType)
    ' Chains to the parameterless constructor so base initialisation runs first, then assigns the
    ' type through the property setter. New(Job) is a no-op assignment, because Job is 0 and so
    ' already the field's default.
    Me.New()
    Me.WorkflowReportType = workflowReportType
  End Sub

  ''' <summary>
  ''' Contains the columns
  ''' </summary>
  Public ReadOnly Property Columns As ExecutiveReportColumnCollection
    Get
      ' Lazy creation. CompareExchange stores the new collection only if the field is still
      ' Nothing, so two racing callers both return the same winning instance from the next line
      ' and the losing collection is discarded.
      If m_Columns Is Nothing Then
        Interlocked.CompareExchange(Me.m_Columns, New ExecutiveReportColumnCollection, Nothing)
      End If
      Return Me.m_Columns
    End Get
  End Property
  Private m_Columns As ExecutiveReportColumnCollection

  ''' <summary>
  ''' The workflow being dumped in this table
  ''' </summary>
  Public Enum ExecutiveWorkflowReportType
    Job = 0
    [Contact] = 1
    [Variation] = 2
  End Enum

  ''' <summary>
  ''' Is this a report on Jobs, Contacts, or what?
  ''' </summary>
  <BusinessEntityPropertyDescriptor(System.Data.SqlDbType.Int, DatabaseColumnName:="ReportWorkflowType")>
  Public Property WorkflowReportType As ExecutiveWorkflowReportType
    Get
      Return m_WorkflowReportType
    End Get
    Set(value As ExecutiveWorkflowReportType)
      If Not Object.Equals(value, Me.m_WorkflowReportType) Then
        Me.m_WorkflowReportType = value
        Me.IsRevenueReportEnabled = Me.IsRevenueReportEnabled And WorkflowReportType = ExecutiveWorkflowReportType.Job
        OnPropertyChanged(WorkflowReportTypeDescriptor)
      End If
    End Set
  End Property
  Private m_WorkflowReportType As ExecutiveWorkflowReportType
  Public Shared ReadOnly WorkflowReportTypeDescriptor As BusinessEntityPropertyDescriptor = GetPropertyDescriptor(Of ExecutiveWorkflowReport, ExecutiveWorkflowReportType)(Function(x) x.WorkflowReportType)

  ''' <summary>
  ''' The contains the information that represents a valid workflow selector
  ''' </summary>
  <BusinessEntityPropertyDescriptor(System.Data.SqlDbType.UniqueIdentifier, DatabaseColumnName:="MainFilterID")>
  Public Property MainFilter As ExecutiveReportFilter
    Get
      Return m_MainFilter
    End Get
    Set(value As ExecutiveReportFilter)
      ' This is a reference comparison, so assigning a different filter object with identical
      ' contents still counts as a change. Unlike the other setters, OnPropertyChanging is raised
      ' before the assignment.
      If value IsNot Me.m_MainFilter Then
        MyBase.OnPropertyChanging()
        Me.m_MainFilter = value
        OnPropertyChanged(MainFilterDescriptor)
      End If
    End Set
  End Property
  Private m_MainFilter As ExecutiveReportFilter
  Public Shared ReadOnly MainFilterDescriptor As BusinessEntityPropertyDescriptor = GetPropertyDescriptor(Of ExecutiveWorkflowReport, ExecutiveReportFilter)(Function(x) x.MainFilter)

  ''' <summary>
  ''' Is the revenue report enabled for this workflow report?
  ''' </summary>
  <BusinessEntityPropertyDescriptor(Data.SqlDbType.Bit)>
  Public Property IsRevenueReportEnabled As Boolean
    Get
      Return Me.m_IsRevenueReportEnabled
    End Get
    Set(value As Boolean)
      If Not Equals(Me.m_IsRevenueReportEnabled, value) Then
        Me.m_IsRevenueReportEnabled = value
        If Not Me.IsLoading Then
          If value Then
            Me.RevenueReport.AddRequiredRevenueColumns()
          Else
            Me.RevenueReport.RemoveAllRevenueReportColumns()
          End If
        End If
        ' RevenueReportDescription is derived from this flag, so its change notification must
        ' follow every flip.
        UpdateRevenueReportDescription()
        OnPropertyChanged(IsRevenueReportEnabledDescriptor)
      End If
    End Set
  End Property
  Private m_IsRevenueReportEnabled As Boolean
  Public Shared ReadOnly IsRevenueReportEnabledDescriptor As BusinessEntityPropertyDescriptor = GetPropertyDescriptor(Of ExecutiveWorkflowReport, Boolean)(Function(x) x.IsRevenueReportEnabled)

  ''' <summary>
  ''' A related revenue report
  ''' </summary>
  <BusinessEntityPropertyDescriptor()>
  Public ReadOnly Property RevenueReport As ExecutiveWorkflowRevenueReport
    Get
      If m_RevenueReport Is Nothing Then
        If Interlocked.CompareExchange(Me.m_RevenueReport, New ExecutiveWorkflowRevenueReport(Me), Nothing) Is Nothing Then
          If Me.PersistenceState <> IPersistenceState.PersistenceStateEnum.NewObject Then
            m_RevenueReport.BeginLoadEntity()
            If Not Me.IsLoading Then
              m_RevenueReport.EndLoadEntity()
            End If
          End If
        End If
      End If
      Return Me.m_RevenueReport
    End Get
  End Property
  Private m_RevenueReport As ExecutiveWorkflowRevenueReport
  Public Shared ReadOnly RevenueReportDescriptor As BusinessEntityPropertyDescriptor = GetPropertyDescriptor(Of ExecutiveWorkflowReport, ExecutiveWorkflowRevenueReport)(Function(x) x.RevenueReport)


  <BusinessEntityPropertyDescriptor()>
  Public ReadOnly Property StoredSearchFilter As StoredSearchFilter
    Get
      ' Reading this may query the database: no connection is passed, so
      ' EnsureStoredSearchFilterIsLateLoaded hands LateLoadHelper Connectivity.GetConnection as
      ' the connection source.
      EnsureStoredSearchFilterIsLateLoaded()
      Return Me.m_StoredSearchFilter
    End Get
  End Property
  ''' <summary>
  ''' Fixed identifier given to CreateNewSinglestoreSearch whenever this report has no stored filter
  ''' and a new one is created.
  ''' </summary>
  Public Shared ReadOnly StoredSearchFilterIdentifier As New System.Guid("8508CC3C-F83A-4869-9773-0DF1AFC45101")
  Private m_StoredSearchFilter As StoredSearchFilter
  Public Shared ReadOnly StoredSearchFilterDescriptor As BusinessEntityPropertyDescriptor = GetPropertyDescriptor(Of ExecutiveWorkflowReport, StoredSearchFilter)(Function(x) x.StoredSearchFilter)

  <BusinessEntityPropertyDescriptor()>
  Public ReadOnly Property RevenueReportDescription As String
    Get
      ' A disabled revenue report yields Nothing here; returning early also avoids creating the
      ' revenue report lazily just to read its description.
      If Not Me.IsRevenueReportEnabled Then
        Return Nothing
      End If

      Return Me.RevenueReport.Description
    End Get
  End Property
  Public Shared ReadOnly RevenueReportDescriptionDescriptor As BusinessEntityPropertyDescriptor = GetPropertyDescriptor(Of ExecutiveWorkflowReport, String)(Function(x) x.RevenueReportDescription)

  Public Overrides ReadOnly Property ReportType As ReportTypeEnum
    Get
      Select Case Me.WorkflowReportType
        Case ExecutiveWorkflowReportType.Job : Return ReportTypeEnum.JobReport
        Case ExecutiveWorkflowReportType.Contact : Return ReportTypeEnum.ContactReport
        Case ExecutiveWorkflowReportType.Variation : Return ReportTypeEnum.VariationReport
        Case Else : Throw New NotImplementedException(String.Format("{0} value ""{1}"" not implemented.", NameOf(ExecutiveWorkflowReportType), Me.WorkflowReportType.ToString))
      End Select

    End Get
  End Property

  ''' <summary>
  ''' Gets the date of then last update to the Filter of this Report
  ''' </summary>
  Public Shadows ReadOnly Property FilterLastUpdatedOn As Date?
    Get
      ' Shadows rather than Overrides, so callers holding an ExecutiveReport reference get the
      ' base member. Here the audit data comes from the main filter, or Nothing when there is no
      ' filter.
      If Me.MainFilter Is Nothing Then
        Return Nothing
      End If
      Return Me.MainFilter.LastUpdatedOn
    End Get
  End Property

  ''' <summary>
  ''' Gets the name the most recent User to update the Filter of this Report.
  ''' </summary>
  Public Shadows ReadOnly Property FilterLastUpdatedBy As String
    Get
      If Me.MainFilter Is Nothing Then
        Return Nothing
      End If
      Return Me.MainFilter.LastUpdatedBy
    End Get
  End Property

  ''' <summary>
  ''' Single table name shared by DatabaseTableName, OfflineSyncTableName and the public
  ''' GetLoadBuilder.
  ''' </summary>
  Public Const WORKFLOW_REPORT_DATABASE_TABLE As String = "ReportWorkflow"

  ''' <summary>
  ''' Used for synchronisation purposes
  ''' </summary>
  Public ReadOnly Property OfflineSyncTableName As String Implements OfflineSyncLog.IOfflineSynchronisable.OfflineSyncTableName
    Get
      Return WORKFLOW_REPORT_DATABASE_TABLE
    End Get
  End Property

  ''' <summary>
  ''' Used for synchronisation purposes
  ''' </summary>
  Public ReadOnly Property PrimaryKey As Guid Implements OfflineSyncLog.IOfflineSynchronisable.PrimaryKey
    Get
      ' The offline-sync key is the report's own ReportID, the same key the load builder uses to
      ' match column rows to reports.
      Return Me.ReportID
    End Get
  End Property


#Region "Report Data"
  ''' <summary>
  ''' Generates the report data.  The reportDataSource parameter is not used for workflow reports but is required in the signature
  ''' </summary>
  ''' <param name="reportDataSource">NOT IMPLEMENTED FOR WORKFLOW REPORTS.  Here just to match the signature form the base implementation</param>
  Public Overrides Function GetReportData(reportDataSource As IEnumerable) As ExecutiveReportGeneratedData
    ' Always throws; workflow reports produce data through GetJobReportData,
    ' GetJobVariationReportData or GetContactWorkflowReportData instead.
    Throw New NotImplementedException("ExecutiveWorkflowReport Report Form generates differently.")
  End Function

  ''' <summary>
  ''' Gets report data in the form of Job Variations
  ''' </summary>
  Public Function GetJobVariationReportData(sqlConn As SqlClient.SqlConnection, Optional sqlTrans As SqlClient.SqlTransaction = Nothing, Optional cancellationToken As CancellationTokenSource = Nothing, Optional alternateMainFilterItems As IEnumerable(Of ExecutiveReportFilterItem) = Nothing, Optional storedStateFilter As WorkflowExecutiveReportStandardFilterState = Nothing) As IEnumerable(Of JobVariation)
    If Me.ReportType <> ReportTypeEnum.VariationReport Then
      Throw New InvalidCastException("Cannot load Variation Report Data when the Report is not a Variation Report.")
    End If

    ' A caller may pass a filter state that is already built, skipping the late load and
    ' initialisation round-trips. Otherwise a state is restored from the stored filter, which is
    ' created with default values if this report has none.
    If storedStateFilter Is Nothing Then
      'Load the filter (or a default filter.)
      Me.EnsureStoredSearchFilterIsLateLoaded(sqlConn, sqlTrans)

      'Create Filter state to interpret the stored filter
      storedStateFilter = New WorkflowExecutiveReportStandardFilterState
      storedStateFilter.Initialize(sqlConn, sqlTrans)
      storedStateFilter.RestoreValues(Me.StoredSearchFilter)
    End If


    'Generate Load Options from the stored Filter, and then load
    Dim loadOptions As JobLoadOptions = storedStateFilter.GenerateJobVariationLoadOptions()
    ' Question answers are switched off. InitializeWorkflowLoadOptions is then applied to the
    ' nested variation options, not the job options, so no-lock and the main filter land on the
    ' variation part.
    loadOptions.IncludeQuestionAnswers = False
    Me.InitializeWorkflowLoadOptions(loadOptions.JobVariationLoadOptions)
    ' Deep load on the caller's connection and transaction; cancellation is passed through to the
    ' load.
    Dim jobs As JobCollection = Job.Load(loadOptions, Workflow.LoadTypeEnum.Deep, sqlConn, sqlTrans, cancellationToken)

    'Filter any remaining variations that don't meet the list of variation Ids (where populated)
    Dim variations As IEnumerable(Of JobVariation) = jobs?.SelectMany(Function(x) x.Variations).Where(Function(v) storedStateFilter.VariationMeetsFilter(v))

    'Filter by the Report Main Filter Items.  
    If cancellationToken IsNot Nothing AndAlso cancellationToken.IsCancellationRequested Then
      ' Cancellation is checked only after loading, and a cancelled call returns an empty sequence
      ' rather than throwing. The variations query above is deferred LINQ and has not run at this
      ' point.
      Return Enumerable.Empty(Of JobVariation)
    End If
    ' alternateMainFilterItems lets a caller filter by other items than the report's own.
    ' MainFilter must not be Nothing here.
    Return Me.MainFilter.FilterWorkflowsByFilterItems(variations, alternateMainFilterItems)

  End Function

  ''' <summary>
  ''' Gets report data in the form of Jobs
  ''' </summary>
  Public Function GetJobReportData(sqlConn As SqlClient.SqlConnection, Optional sqlTrans As SqlClient.SqlTransaction = Nothing, Optional cancellationToken As CancellationTokenSource = Nothing, Optional loadOptions As JobLoadOptions = Nothing, Optional alternateMainFilterItems As IEnumerable(Of ExecutiveReportFilterItem) = Nothing, Optional storedStateFilter As WorkflowExecutiveReportStandardFilterState = Nothing) As IEnumerable(Of Job)
    If Me.ReportType <> ReportTypeEnum.JobReport Then
      Throw New InvalidOperationException("Cannot load Job Report Data when not the Report is not a Job Report.")
    End If

    If storedStateFilter Is Nothing Then
      'Load the filter (or a default filter.)
      Me.EnsureStoredSearchFilterIsLateLoaded(sqlConn, sqlTrans)

      'Create Filter state to interpret the stored filter
      storedStateFilter = New WorkflowExecutiveReportStandardFilterState
      storedStateFilter.Initialize(sqlConn, sqlTrans)
      storedStateFilter.RestoreValues(Me.StoredSearchFilter)
    End If

    'Generate Load Options from the stored Filter, and then load
    Dim generatedLoadOptions As JobLoadOptions = storedStateFilter.GenerateJobLoadOptions()
    ' No-lock and the main filter are applied to the generated top-level job options; the order
    ' relative to IncludeQuestionAnswers does not matter, because the two touch different
    ' settings.
    Me.InitializeWorkflowLoadOptions(generatedLoadOptions)
    generatedLoadOptions.IncludeQuestionAnswers = False
    Dim jobs As JobCollection = Job.Load(generatedLoadOptions, Workflow.LoadTypeEnum.Deep, sqlConn, sqlTrans, cancellationToken)

    ' The null-conditional gives Nothing when Job.Load returned Nothing, which the next check
    ' turns into an empty result.
    Dim filteredJobs As IEnumerable(Of Job) = jobs?.Where(Function(j) storedStateFilter.JobMeetsFilter(j))

    If filteredJobs Is Nothing Then
      Return Enumerable.Empty(Of Job)
    End If

    'Filter by the Report Main Filter Items.  
    filteredJobs = MainFilter.FilterWorkflowsByFilterItems(filteredJobs, alternateMainFilterItems)

    ' Expand to include Master Sub Jobs if option is set.
    If storedStateFilter.IncludeMasterSubJobs Then
      ' Expands the matched jobs with their master and sub jobs. Filtered {A}, where A has master
      ' M and sub jobs S1 and S2, becomes {A, M, S1, S2}. The added jobs are not re-checked
      ' against JobMeetsFilter or the main filter items, and Union already drops duplicates before
      ' Distinct.
      Dim masterJobs As List(Of Job) = filteredJobs.Where(Function(j) j.MasterJob IsNot Nothing).Select(Function(j) j.MasterJob).ToList
      Dim subJobs As List(Of Job) = filteredJobs.SelectMany(Function(j) j.SubJobs).ToList
      filteredJobs = Enumerable.Union(Enumerable.Union(filteredJobs, masterJobs), subJobs).Distinct
    End If

    ' Checked after the expansion, so a cancelled call returns empty even though loading
    ' completed.
    If cancellationToken IsNot Nothing AndAlso cancellationToken.IsCancellationRequested Then
      Return Enumerable.Empty(Of Job)
    End If

    Return filteredJobs

  End Function

  ''' <summary>
  ''' Gets report data in the form of Contact Workflows
  ''' </summary>
  Public Function GetContactWorkflowReportData(sqlConn As SqlClient.SqlConnection, Optional sqlTrans As SqlClient.SqlTransaction = Nothing, Optional alternateMainFilterItems As IEnumerable(Of ExecutiveReportFilterItem) = Nothing, Optional storedStateFilter As WorkflowExecutiveReportStandardFilterState = Nothing) As IEnumerable(Of ContactWorkflow)
    If Me.ReportType <> ReportTypeEnum.ContactReport Then
      Throw New InvalidOperationException("Cannot load Contact Report Data when not the Report is not a Contact Report.")
    End If

    If storedStateFilter Is Nothing Then
      'Load the filter (or a default filter.)
      Me.EnsureStoredSearchFilterIsLateLoaded(sqlConn, sqlTrans)

      'Create Filter state to interpret the stored filter
      storedStateFilter = New WorkflowExecutiveReportStandardFilterState
      storedStateFilter.Initialize(sqlConn, sqlTrans)
      storedStateFilter.RestoreValues(Me.StoredSearchFilter)
    End If

    'Generate Load Options from the stored Filter, and then load
    Dim clientsPeopleLoadOptions As (clientLoadOptions As ClientLoadOptions, personLoadoptions As PersonLoadOptions) = storedStateFilter.GetContactLoadOptions
    ' Both the client and the person options get no-lock reads and the main filter, because
    ' workflows are loaded through each contact type.
    Me.InitializeWorkflowLoadOptions(clientsPeopleLoadOptions.clientLoadOptions.WorkflowLoadOptions)
    Me.InitializeWorkflowLoadOptions(clientsPeopleLoadOptions.personLoadoptions.WorkflowLoadOptions)
    ' People and clients are loaded separately, and no cancellation token is used on this path.
    Dim people As List(Of Person) = Person.Load(Of Person)(clientsPeopleLoadOptions.personLoadoptions, sqlConn, sqlTrans)
    Dim clients As List(Of Client) = Client.Load(clientsPeopleLoadOptions.clientLoadOptions, sqlConn, sqlTrans, Nothing)
    ' If either load returns Nothing, the whole result is empty, even when the other list has
    ' contacts.
    If (clients Is Nothing) Or (people Is Nothing) Then
      Return Enumerable.Empty(Of ContactWorkflow)
    End If
    ' OfType(Of Contact) lifts people to Contact so both lists share an element type; Union then
    ' drops repeated references. Each contact's workflows are flattened, kept if
    ' ContactWorkflowMeetsFilter passes, and then narrowed by the main filter items.
    Dim contacts As IEnumerable(Of Contact) = Enumerable.Union(people.OfType(Of Contact), clients)

    'Filter any remaining workflows during their load that don't meet the list of workflow Ids (where populated)
    Dim predicateWorkflow As IEnumerable(Of ContactWorkflow) = contacts.SelectMany(Function(x As Contact) x.Workflows).Where(Function(w) storedStateFilter.ContactWorkflowMeetsFilter(w))

    'Filter by the Report Main Filter Items.  
    Return Me.MainFilter.FilterWorkflowsByFilterItems(predicateWorkflow, alternateMainFilterItems)
  End Function
#End Region

#Region "Copy"
  ''' <summary>
  ''' Builds an unsaved deep copy. The report and its filter are renamed "Copy of &lt;name&gt;
  ''' [&lt;now, g format&gt;]", and the filter name is shortened with LeftWithElispis to the filter
  ''' name's MaxLength. The copy gets a new main filter holding copies of the source's items.
  ''' </summary>
  Public Overrides Function Copy() As ExecutiveReport
    Dim returnValue As New ExecutiveWorkflowReport

    With returnValue
      .Name = String.Format("Copy of {0} [{1:g}]", Me.Name, Date.Now)
      .ReportCategory = Me.ReportCategory
      .Description = Me.Description
      .MainFilter = New ExecutiveReportFilter With {
        .Name = String.Format("Copy of {0} [{1:g}]", Me.MainFilter.Name, Date.Now).LeftWithElispis(ExecutiveReportFilter.NameDescriptor.MaxLength)
      }
      .WorkflowReportType = Me.WorkflowReportType
      ExecutiveReportFilter.CopyFilterItems(Me.MainFilter, .MainFilter)
      ExecutiveReportColumn.CopyColumns(Me.Columns, returnValue)
      .IsRevenueReportEnabled = Me.IsRevenueReportEnabled
      ExecutiveWorkflowRevenueReport.CopyRevenueDetailsFrom(Me.RevenueReport, .RevenueReport)
      ' Writes the clone straight into the copy's field so the copy never late-loads its own
      ' filter. Reading Me.StoredSearchFilter may load the source's filter from the database.
      .m_StoredSearchFilter = Me.StoredSearchFilter.Clone(returnValue, Nothing)
      ' Renumbers the column sequence after CopyColumns has added the copied columns.
      .Columns.Resequence()
    End With

    Return returnValue
  End Function

  ''' <summary>
  ''' Only changes to WorkflowReportType and MainFilter update the last-updated audit fields;
  ''' toggling the revenue flag, for example, does not. The set is built once, on the first call,
  ''' and kept in a Static local.
  ''' </summary>
  Private Shared Function IsPropertyDescriptorTrackedForAuditing(propertyDescriptor As BusinessEntityPropertyDescriptor) As Boolean
    Static valueLookup As HashSet(Of BusinessEntityPropertyDescriptor)

    If valueLookup Is Nothing Then
      valueLookup = New HashSet(Of BusinessEntityPropertyDescriptor) From {
        ExecutiveWorkflowReport.WorkflowReportTypeDescriptor,
        ExecutiveWorkflowReport.MainFilterDescriptor
        }
    End If

    Return valueLookup.Contains(propertyDescriptor)
  End Function

#End Region

  ''' <summary>
  ''' Initialises the Load Options, setting it to read on uncomitted data
  ''' </summary>
  ''' <param name="workflowLoadOptions"></param>
  Private Sub InitializeWorkflowLoadOptions(workflowLoadOptions As WorkflowLoadOptions)
    ' Marks workflow loads as no-lock reads and hands them the main filter. All three data
    ' functions route their options through here.
    workflowLoadOptions.WithNoLock = True
    workflowLoadOptions.ExecutiveReportFilter = Me.MainFilter
  End Sub

  Protected Overrides Sub OnPropertyChanged(propertyDescriptor As BusinessEntityPropertyDescriptor, Optional behaviour As BusinessEntityBase.PropertyChangeBehaviourEnum = BusinessEntityBase.PropertyChangeBehaviourEnum.None)
    MyBase.OnPropertyChanged(propertyDescriptor, behaviour)

    ' Stamps the current user only for a tracked property, outside AddEntity, outside loading, and
    ' on non-system reports. VB And evaluates every operand, so the lookup runs even when a later
    ' condition is False.
    If IsPropertyDescriptorTrackedForAuditing(propertyDescriptor) And Not behaviour = PropertyChangeBehaviourEnum.AddEntity And Not Me.IsLoading And Not Me.IsSystemReport Then
      UpdateLastUpdatedOnAuditing(User.CurrentlyLoggedInUser)
    End If
  End Sub

  Public Overrides ReadOnly Property HasErrors As Boolean
    Get
      If MyBase.HasErrors Then Return True
      ' MainFilter and Columns are always checked, so MainFilter must not be Nothing. The revenue
      ' report is checked only if already created, so checking for errors never forces its
      ' creation or load.
      If Me.MainFilter.HasErrors Then Return True
      If Me.Columns.HasErrors Then Return True
      If Me.m_RevenueReport IsNot Nothing AndAlso Me.m_RevenueReport.HasErrors Then Return True

      Return False
    End Get
  End Property

  Protected Overrides ReadOnly Property DatabaseTableName As String
    Get
      Return WORKFLOW_REPORT_DATABASE_TABLE
    End Get
  End Property

#Region "Save"

  Protected Overrides Function GetSaveBuilder() As SqlBuilder
    Dim saveBuilder As SqlBuilder = MyBase.GetSaveBuilder

    ' Writes the main filter's ID, which requires a main filter, and the enum as its Int value.
    ' The main filter itself is saved earlier, in SaveAntecedences.
    saveBuilder.AddColumn(MainFilterDescriptor, Me.MainFilter.ReportFilterID)
    saveBuilder.AddColumn(WorkflowReportTypeDescriptor, Me.WorkflowReportType)
    saveBuilder.AddColumn(IsRevenueReportEnabledDescriptor, Me.IsRevenueReportEnabled)

    Return saveBuilder.GetSelf
  End Function

  Protected Overrides Function SaveDeleted(sqlConn As SqlClient.SqlConnection, Optional transaction As SqlClient.SqlTransaction = Nothing) As Integer
    Dim recordsEffected As Integer = 0

    ' Columns are marked removed and then saved, so their rows are deleted before the base deletes
    ' the report row last. Reading RevenueReport creates the revenue report, and loads it for a
    ' persisted report, even if it was never touched.
    Me.Columns.RemoveAll()
    recordsEffected += Me.Save(Me.Columns, sqlConn, transaction)
    recordsEffected += Me.SaveDeleted(Me.RevenueReport, sqlConn, transaction)

    ' Late-loads the stored filter first, so a filter that exists only in the database is still
    ' deleted with the report.
    Me.EnsureStoredSearchFilterIsLateLoaded(sqlConn, transaction)
    recordsEffected += Me.SaveDeleted(Me.m_StoredSearchFilter, sqlConn, transaction)
    recordsEffected += MyBase.SaveDeleted(sqlConn, transaction)
    Return recordsEffected
  End Function

  Protected Overrides Function SaveDependencies(sqlConn As SqlClient.SqlConnection, Optional sqlTrans As SqlClient.SqlTransaction = Nothing) As Integer
    Dim recordsEffected As Integer

    recordsEffected = 0

    ' Columns are always saved, while the stored filter and the revenue report are saved only if
    ' they were created or loaded during this object's life.
    recordsEffected += Me.Save(Me.Columns, sqlConn, sqlTrans)

    If Me.m_StoredSearchFilter IsNot Nothing Then
      recordsEffected += Me.m_StoredSearchFilter.SaveEntity(sqlConn, sqlTrans)
    End If

    If Me.m_RevenueReport IsNot Nothing Then
      recordsEffected += Me.RevenueReport.SaveEntity(sqlConn, sqlTrans)
    End If

    recordsEffected += MyBase.SaveDependencies(sqlConn, sqlTrans)
    Return recordsEffected
  End Function

  Protected Overrides Function SaveAntecedences(sqlConn As SqlClient.SqlConnection, Optional transaction As SqlClient.SqlTransaction = Nothing) As Integer
    Dim recordsEffected As Integer

    recordsEffected = 0
    ' The main filter is saved here, since the report row stores its ReportFilterID. This call
    ' takes only the transaction, not the connection.
    recordsEffected += Me.m_MainFilter.Save(transaction)
    recordsEffected += MyBase.SaveAntecedences(sqlConn, transaction)

    Return recordsEffected
  End Function

  Protected Overrides Sub CancelSaveEntityInternal()
    ' Cancel unwinds the children before the base, whereas EndSaveEntityInternal below finishes
    ' the base first and then the children.
    Me.Columns.CancelSaveEntities()
    Me.MainFilter.CancelSaveEntity()
    If Me.m_RevenueReport IsNot Nothing Then
      Me.m_RevenueReport.CancelSaveEntity()
    End If
    If Me.m_StoredSearchFilter IsNot Nothing Then
      Me.m_StoredSearchFilter.CancelSaveEntity()
    End If
    MyBase.CancelSaveEntityInternal()
  End Sub

  Protected Overrides Sub EndSaveEntityInternal()
    MyBase.EndSaveEntityInternal()
    Me.Columns.EndSaveEntities()
    Me.MainFilter.EndSaveEntity()

    If Me.m_StoredSearchFilter IsNot Nothing Then
      Me.m_StoredSearchFilter.EndSaveEntity()
    End If
    If Me.m_RevenueReport IsNot Nothing Then
      Me.RevenueReport.EndSaveEntity()
    End If
  End Sub

  Protected Overrides Sub EndLoadEntityInternal()
    MyBase.EndLoadEntityInternal()
    Me.Columns.EndLoadEntities()
    Me.MainFilter.EndLoadEntity()
    If Me.m_StoredSearchFilter IsNot Nothing Then
      Me.m_StoredSearchFilter.EndLoadEntity()
    End If

    If Me.m_RevenueReport IsNot Nothing Then
      Me.m_RevenueReport.EndLoadEntity()
    End If
  End Sub

#End Region

#Region "Validation"

  Public Overrides Sub Validate()
    MyBase.Validate()
    Me.MainFilter.Validate()
    Me.Columns.Validate()

    ' Runs after the columns, so a failure in the revenue report becomes an error on this report's
    ' RevenueReport property.
    ValidateRevenueReport()
  End Sub

  Private Sub ValidateRevenueReport()
    If Me.m_RevenueReport IsNot Nothing Then
      Me.RevenueReport.Validate()
      ' Sets the error, or clears it with Nothing when the revenue report is clean. Nothing is
      ' done if the revenue report was never created.
      MyBase.SetError(RevenueReportDescriptor, If(Me.RevenueReport.HasErrors, "Revenue Report has Errors", Nothing))
    End If
  End Sub

  Protected Overrides Function IsBusinessRuleCompliant(permissionAssister As PermissionAssister) As Boolean
    If Not MyBase.IsBusinessRuleCompliant(permissionAssister) Then
      Return False 'Base Rules Failed
    End If

    If permissionAssister.PermissionRequest = PermissionRequestEnum.SetData _
    AndAlso String.Equals(permissionAssister.Name, IsRevenueReportEnabledDescriptor.Name) _
    AndAlso WorkflowReportType <> ExecutiveWorkflowReportType.Job Then
      Return False
    End If

    If permissionAssister.PermissionRequest = PermissionRequestEnum.GetReference _
    AndAlso String.Equals(permissionAssister.Name, RevenueReportDescriptor.Name) _
    AndAlso WorkflowReportType <> ExecutiveWorkflowReportType.Job Then
      Return False

    End If

    Return True
  End Function

#End Region

#Region "Load"

  Protected Shared Function GetLoadBuilder(Of TExecutiveWorkflowReport As {ExecutiveWorkflowReport, New})(tableName As String, functionDictionary As IDictionary(Of Object, [Function]), serviceDictionary As IDictionary(Of Guid, Service), filterDictionary As IDictionary(Of Guid, ExecutiveReportFilter), reportCategoryDictionary As IDictionary(Of Guid, ReportCategory)) As NewOnSiteSqlLoadBuilder(Of TExecutiveWorkflowReport)
    Dim loadBuilder As NewOnSiteSqlLoadBuilder(Of TExecutiveWorkflowReport)

    Dim executiveReportDictionary As New Concurrent.ConcurrentDictionary(Of Guid, ExecutiveWorkflowReport)

    loadBuilder = ExecutiveReport.GetLoadBuilder(Of TExecutiveWorkflowReport)(reportCategoryDictionary)
    loadBuilder _
    .AddLoadBuilder(Of SqlLoadBuilderWithContext(Of ExecutiveReportColumn))(ExecutiveReportColumn.GetLoadBuilder(executiveReportDictionary, functionDictionary, serviceDictionary)) _
    .AddColumn(Of Guid, ExecutiveReportColumn)(ReportIDDescriptor, Sub(c, ValueFromDatabase) executiveReportDictionary(ValueFromDatabase).Columns.AddFromDataBase(c))
    loadBuilder.SqlTable = tableName
    loadBuilder.BusinessEntityConstructorFunction = Function() New TExecutiveWorkflowReport
    loadBuilder.AddColumn(Of TExecutiveWorkflowReport, Guid)(ReportIDDescriptor, Sub(r, ValueFromDatabase) executiveReportDictionary.TryAdd(ValueFromDatabase, r))
    ' filterDictionary must already hold every MainFilterID that is read; a missing key makes the
    ' indexer throw.
    loadBuilder.AddColumn(Of TExecutiveWorkflowReport, Guid)(MainFilterDescriptor, Sub(jr, ValueFromDatabase) jr.MainFilter = filterDictionary(ValueFromDatabase))
    loadBuilder.AddColumn(Of TExecutiveWorkflowReport, Integer)(WorkflowReportTypeDescriptor, Sub(jr, valueFromDatabase) jr.WorkflowReportType = CType(valueFromDatabase, ExecutiveWorkflowReportType))
    ' Sets the field directly, bypassing the setter, so loading neither adds or removes revenue
    ' columns nor raises a change notification.
    loadBuilder.AddColumn(Of TExecutiveWorkflowReport, Boolean)(IsRevenueReportEnabledDescriptor, Sub(jr, valueFromDatabase) jr.m_IsRevenueReportEnabled = valueFromDatabase)

    Return loadBuilder.GetSelf
  End Function

  ''' <summary>
  ''' Public entry for the base table; the protected generic overload lets a subclass load from a
  ''' table name of its own.
  ''' </summary>
  Public Shared Function GetLoadBuilder(functionDictionary As IDictionary(Of Object, [Function]), serviceDictionary As IDictionary(Of Guid, Service), filterDictionary As IDictionary(Of Guid, ExecutiveReportFilter), reportCategoryDictionary As IDictionary(Of Guid, ReportCategory)) As NewOnSiteSqlLoadBuilder(Of ExecutiveWorkflowReport)
    Return GetLoadBuilder(Of ExecutiveWorkflowReport)(WORKFLOW_REPORT_DATABASE_TABLE, functionDictionary, serviceDictionary, filterDictionary, reportCategoryDictionary)
  End Function

  ''' <summary>
  ''' loadFilter takes the first stored filter owned by this ReportID. If none exists, it creates
  ''' one with the fixed identifier and fills it with the default filter-state values through
  ''' UpdateValues. LateLoadHelper receives the field, the descriptor, a connection factory, the
  ''' caller's connection and transaction, and a second factory that creates a new filter without
  ''' filling default values.
  ''' </summary>
  Public Sub EnsureStoredSearchFilterIsLateLoaded(Optional sqlConn As SqlClient.SqlConnection = Nothing, Optional sqlTrans As SqlClient.SqlTransaction = Nothing)
    Dim loadFilter As SqlConnectionQuery(Of SqlClient.SqlConnection, SqlClient.SqlTransaction, StoredSearchFilter) =
      Function(sqlcon As SqlClient.SqlConnection, sqlTran As SqlClient.SqlTransaction) As StoredSearchFilter
        Dim filterLoadOptions As New StoredSearchFilterLoadOptions With {.FilterOwner = Me.ReportID}
        Dim filter As StoredSearchFilter = StoredSearchFilter.Load({Me}, StoredSearchFilter.FilterOwnerTypeEnum.ExecutiveReport, filterLoadOptions, sqlcon, sqlTran).FirstOrDefault
        If filter Is Nothing Then
          filter = StoredSearchFilter.CreateNewSinglestoreSearch(StoredSearchFilterIdentifier, Me, StoredSearchFilter.FilterOwnerTypeEnum.ExecutiveReport)
          Dim filterState As New WorkflowExecutiveReportStandardFilterState
          filterState.Initialize(sqlcon, sqlTran)
          filterState.UpdateValues(filter)
        End If
        Return filter
      End Function

    LateLoadHelper.EnsureObjectIsLateLoaded(Me,
                                            Function(sqlcon As SqlClient.SqlConnection, sqlTran As SqlClient.SqlTransaction, token As CancellationToken) loadFilter(sqlcon, sqlTran),
                                            Me.m_StoredSearchFilter,
                                            ExecutiveWorkflowReport.StoredSearchFilterDescriptor,
                                            Connectivity.GetConnection,
                                            sqlConn,
                                            sqlTrans,
                                            Nothing,
                                            Function() StoredSearchFilter.CreateNewSinglestoreSearch(StoredSearchFilterIdentifier, Me, StoredSearchFilter.FilterOwnerTypeEnum.ExecutiveReport))

  End Sub

#End Region
  ''' <summary>
  ''' Only the RevenueReport domain is supported; any other domain throws. The name is the revenue
  ''' enum member's name passed through ToSpaceSeperatedPascalCaseString.
  ''' </summary>
  Public Function GetSystemColumnName(column As ExecutiveReportColumnSystem) As String
    Select Case column.SystemColumnDomain
      Case ExecutiveReportColumnSystem.SystemColumnDomainEnum.RevenueReport
        Return CType(column.SystemColumnCode, ExecutiveWorkflowRevenueReport.RevenueColumnCodeEnum).ToString.ToSpaceSeperatedPascalCaseString
      Case Else
        Throw New NotImplementedException("System Column Domain """ + column.SystemColumnDomain.ToString + """ is not implemented.")
    End Select
  End Function

  ''' <summary>
  ''' Delegates to the revenue report using the column's date-range state. Reading RevenueReport may
  ''' create and load it on first use.
  ''' </summary>
  Public Function GetSystemColumnValue(workflow As Workflow, column As ExecutiveReportColumnSystem) As Object
    Select Case column.SystemColumnDomain
      Case ExecutiveReportColumnSystem.SystemColumnDomainEnum.RevenueReport
        Return Me.RevenueReport.GetValue(workflow, CType(column.SystemColumnCode, ExecutiveWorkflowRevenueReport.RevenueColumnCodeEnum), column.DateRangePickerState)
      Case Else
        Throw New NotImplementedException("System Column Domain """ + column.SystemColumnDomain.ToString + """ is not implemented.")
    End Select
  End Function

  ''' <summary>
  ''' Same domain dispatch as the name and value functions, here returning the .NET type of the
  ''' revenue column's value.
  ''' </summary>
  Public Function GetSystemColumnReturnType(column As ExecutiveReportColumnSystem) As Type
    Select Case column.SystemColumnDomain
      Case ExecutiveReportColumnSystem.SystemColumnDomainEnum.RevenueReport
        Return Me.RevenueReport.GetReturnType(CType(column.SystemColumnCode, ExecutiveWorkflowRevenueReport.RevenueColumnCodeEnum))
      Case Else
        Throw New NotImplementedException("System Column Domain """ + column.SystemColumnDomain.ToString + """ is not implemented.")
    End Select
  End Function

  ''' <summary>
  ''' Same dispatch, returning the number format the revenue report gives that column code.
  ''' </summary>
  Public Function GetSystemColumnNumberOutputFormat(column As ExecutiveReportColumnSystem) As IFunctionOutputFormat.NumberOutputFormatEnum
    Select Case column.SystemColumnDomain
      Case ExecutiveReportColumnSystem.SystemColumnDomainEnum.RevenueReport
        Return Me.RevenueReport.GetNumberOutputFormat(CType(column.SystemColumnCode, ExecutiveWorkflowRevenueReport.RevenueColumnCodeEnum))
      Case Else
        Throw New NotImplementedException("System Column Domain """ + column.SystemColumnDomain.ToString + """ is not implemented.")
    End Select
  End Function

  ''' <summary>
  ''' Raises only the description's change notification; the flag setter calls this after each
  ''' change of IsRevenueReportEnabled.
  ''' </summary>
  Public Sub UpdateRevenueReportDescription()
    OnPropertyChanged(ExecutiveWorkflowReport.RevenueReportDescriptionDescriptor)
  End Sub


End Class
