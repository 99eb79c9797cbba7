' Models a single inspection of a job as a persisted business entity: it builds its locations and
' answers from a template, loads and saves its own row, and loads or saves its defect and location
' child lists. The public constructor creates a new inspection. The shared Load method and the
' factory in GetLoadBuilder rebuild existing inspections from the database, resolving foreign keys
' through dictionaries of preloaded users, defect categories and jobs. Child lists and the
' signature are read from the database only when first needed. Counts, saves, cancels and
' validation touch only the lists that have been loaded. Permission checks combine the business
' rules here with the nested permission retriever.
Imports System.Data.SqlClient
Imports System.Text
Imports System.Threading
Imports FenvoRix.Foundation
Imports FenvoRix.OnSiteBusinessEntities.Inspections.Extentions

Namespace Inspections
Partial Public Class Inspection
    Inherits OnSiteBusinessEntityBaseWithSavePattern
    Implements Foundation.IPrimaryKey(Of Guid), OfflineSyncLog.IOfflineSynchronisable

    ''' <summary>
    ''' Repository used to look up the previous completed inspection; the private constructor
    ''' receives it, so both new and database-loaded inspections have it.
    ''' </summary>
    Private m_PreviousInspectionGetter As IInspectionRepository
    ''' <summary>
    ''' Kept apart from the cache below so that a lookup returning Nothing is also remembered and
    ''' the repository is not queried again.
    ''' </summary>
    Private m_PreviousInspectionHasBeenLoaded As Boolean
    Private CachedLastCompletedInspectionOfSameType As Inspection

#Region " Constructors "
    ''' <summary>
    ''' Creates one InspectionLocation for each location on the job and fills it with an answer for
    ''' each template question that applies to that location, each set to the template's default
    ''' response.
    ''' </summary>
    Public Sub New(job As Job, inspectionTemplate As InspectionTemplate, owningUser As User, previousInspectionGetter As IInspectionRepository)
        Me.New(previousInspectionGetter)

        m_Job = job
        m_Name = inspectionTemplate.Name
        m_DefectCategory = inspectionTemplate.DefectCategory
        m_User = owningUser

        For Each Location In job.Locations
            Dim InspectionLocation = New InspectionLocation(Me, Location)

            ' Sequence restarts at 0 for each location and counts only the questions kept, so
            ' answers are numbered 0..n-1 in template order. For example, template sequences 5, 10
            ' and 20 with question 10 filtered out give answer sequences 0 and 1.
            Dim Sequence As Integer = 0
            For Each InspectionTemplateQuestion In inspectionTemplate.InspectionTemplateQuestions.OrderBy(Function(itq) itq.Sequence).Where(Function(itq) itq.ShouldCreateAnswerForLocation(Location))
                Dim NewAnswer As New InspectionAnswer With {
                    .InspectionQuestion = InspectionTemplateQuestion.InspectionQuestion,
                    .InspectionLocation = InspectionLocation,
                    .Response = inspectionTemplate.DefaultAnswerResponse,
                    .Sequence = Sequence
                }
                InspectionLocation.InspectionAnswers.Add(NewAnswer)
                Sequence += 1
            Next

            'Only add the InspectionLocation if it has answers.
            If InspectionLocation.InspectionAnswers.Any Then
                InspectionLocations.Add(InspectionLocation)
            End If
        Next
    End Sub

    ''' <summary>
    ''' Shared by the public constructor and the load factory in GetLoadBuilder, so every instance
    ''' gets the repository used by GetLastCompletedInspectionOfSameType.
    ''' </summary>
    Private Sub New(previousInspectionGetter As IInspectionRepository)
        m_PreviousInspectionGetter = previousInspectionGetter
    End Sub
#End Region

#Region "IPrimaryKey Implementation"
    ''' <summary>
    ''' Builds a single-element Guid key from PrimaryKey, so a new inspection's data key uses the
    ''' same Guid that is written to the ID column.
    ''' </summary>
    Protected Overrides Function GetNewDataKey() As DataKey
        Dim DataKey As New DataKey(Of Guid)
        DataKey.Element1 = DataKey.GetNewElement(Of Guid)(InspectionIDDescriptor, PrimaryKey)
        Return DataKey
    End Function
#End Region

#Region "BusinessEntityProperties"

    Public Shared ReadOnly InspectionIDDescriptor As BusinessEntityPropertyDescriptor
    Private m_InspectionID As Guid?

    <BusinessEntityPropertyDescriptor(SqlDbType.UniqueIdentifier)>
    Public ReadOnly Property PrimaryKey As Guid Implements Foundation.IPrimaryKey(Of System.Guid).PrimaryKey
        Get
            ' The first read fixes the ID: it comes from the data key when one is set, otherwise a
            ' new Guid. It is cached so every later read returns the same value.
            If m_InspectionID Is Nothing Then
                m_InspectionID = If(IsDataKeyInitialised, GetDataKey(Of Guid).Element1.Value, System.Guid.NewGuid)
            End If
            Return m_InspectionID.Value
        End Get
    End Property

    Public Shared ReadOnly JobDescriptor As BusinessEntityPropertyDescriptor
    Private m_Job As Job

    <BusinessEntityPropertyDescriptor(SqlDbType.UniqueIdentifier, DatabaseColumnName:="JobID", EditableOffline:=True)>
    Public ReadOnly Property Job As Job
        Get
            Return m_Job
        End Get
    End Property

    Public Shared ReadOnly NameDescriptor As BusinessEntityPropertyDescriptor
    Private m_Name As String

    <BusinessEntityPropertyDescriptor(SqlDbType.NVarChar, MaxLength:=250, EditableOffline:=True)>
    Public ReadOnly Property Name As String
        Get
            Return m_Name
        End Get
    End Property

    Public Shared ReadOnly DefectCategoryDescriptor As BusinessEntityPropertyDescriptor
    Private m_DefectCategory As DefectCategory

    <BusinessEntityPropertyDescriptor(SqlDbType.UniqueIdentifier, DatabaseColumnName:="DefectCategoryID", EditableOffline:=True)>
    Public ReadOnly Property DefectCategory As DefectCategory
        Get
            Return m_DefectCategory
        End Get
    End Property

    Public Shared ReadOnly UserDescriptor As BusinessEntityPropertyDescriptor
    Private m_User As User

    <BusinessEntityPropertyDescriptor(SqlDbType.UniqueIdentifier, DatabaseColumnName:="UserID", EditableOffline:=True)>
    Public ReadOnly Property User As User
        Get
            Return m_User
        End Get
    End Property

    Public Shared ReadOnly CompletedByUserDescriptor As BusinessEntityPropertyDescriptor
    Private m_CompletedByUser As User

    <BusinessEntityPropertyDescriptor(SqlDbType.UniqueIdentifier, IsNullable:=True, DatabaseColumnName:="CompletedByUserID", EditableOffline:=True)>
    Public Property CompletedByUser As User
        Get
            Return m_CompletedByUser
        End Get
        Set(value As User)
            ' Both descriptors are raised because CompletedByUserFullName is derived from this
            ' user.
            If Not Object.Equals(value, m_CompletedByUser) Then
                m_CompletedByUser = value
                OnPropertyChanged(CompletedByUserDescriptor)
                OnPropertyChanged(CompletedByUserFullNameDescriptor)
            End If
        End Set
    End Property

    Public Shared ReadOnly CompletedOnDescriptor As BusinessEntityPropertyDescriptor
    Private m_CompletedOn As Date?

    <BusinessEntityPropertyDescriptor(SqlDbType.DateTime, IsNullable:=True, DatabaseColumnName:="CompletedOnUTC", EditableOffline:=True)>
    Public Property CompletedOn As Date?
        Get
            Return m_CompletedOn
        End Get
        Private Set(value As Date?)
            If Not Object.Equals(value, m_CompletedOn) Then
                m_CompletedOn = value
                OnPropertyChanged(CompletedOnDescriptor)
            End If
        End Set
    End Property

    Public Shared ReadOnly CompleteDescriptor As BusinessEntityPropertyDescriptor
    Private m_Complete As Boolean

    <BusinessEntityPropertyDescriptor(SqlDbType.Bit, EditableOffline:=True)>
    Public Property Complete As Boolean
        Get
            Return m_Complete
        End Get
        Private Set(value As Boolean)
            If Not Object.Equals(value, m_Complete) Then
                m_Complete = value
                OnPropertyChanged(CompleteDescriptor)
            End If
        End Set
    End Property

    Public Shared ReadOnly InspectionDefectsDescriptor As BusinessEntityPropertyDescriptor
    Private m_InspectionDefects As PersistedSequencedList(Of InspectionDefect)

    <BusinessEntityPropertyDescriptor(SqlDbType.Bit, EditableOffline:=True)>
    Public ReadOnly Property InspectionDefects As PersistedSequencedList(Of InspectionDefect)
        Get
            EnsureInspectionDefectsAreLateLoaded()
            Return m_InspectionDefects
        End Get
    End Property

    Public Shared ReadOnly InspectionLocationsDescriptor As BusinessEntityPropertyDescriptor
    Private m_InspectionLocations As PersistedList(Of InspectionLocation)

    <BusinessEntityPropertyDescriptor()>
    Public ReadOnly Property InspectionLocations As PersistedList(Of InspectionLocation)
        Get
            EnsureInspectionLocationsAreLateLoaded()
            Return m_InspectionLocations
        End Get
    End Property

    ''' <summary>
    ''' Applies the same rule as Validate: locations marked not applicable are ignored. Or, unlike
    ''' OrElse, evaluates every operand, so both child lists are read, and so late-loaded, even when
    ''' the base already reports an error.
    ''' </summary>
    Public Overrides ReadOnly Property HasErrors As Boolean
        Get
            Return MyBase.HasErrors Or InspectionLocations.Where(Function(x) Not x.NotApplicable).Any(Function(x) x.HasErrors) Or InspectionDefects.HasErrors
        End Get
    End Property

    Public Shared ReadOnly RespondedAnswerCountDenormalisedDescriptor As BusinessEntityPropertyDescriptor
    Private m_RespondedAnswerCountDenormalised As Integer

    <BusinessEntityPropertyDescriptor(SqlDbType.Int, EditableOffline:=True)>
    Public ReadOnly Property RespondedAnswerCountDenormalised As Integer
        Get
            ' When the locations are in memory, the count is computed live from the applicable
            ' answers. Otherwise the value stored by the load builder is returned, so a list view
            ' can show counts without loading every answer.
            If m_InspectionLocations IsNot Nothing Then
                Return GetApplicableInspectionAnswers().AsEnumerable.Count(Function(x) x.Response <> InspectionQuestionResponseEnum.Unanswered)
            Else
                Return m_RespondedAnswerCountDenormalised
            End If
        End Get
    End Property

    Public Shared ReadOnly AnswerCountDenormalisedDescriptor As BusinessEntityPropertyDescriptor
    Private m_AnswerCountDenormalised As Integer

    <BusinessEntityPropertyDescriptor(SqlDbType.Int, EditableOffline:=True)>
    Public ReadOnly Property AnswerCountDenormalised As Integer
        Get
            ' Same live-or-stored rule as RespondedAnswerCountDenormalised; only answers in
            ' applicable locations count.
            If m_InspectionLocations IsNot Nothing Then
                Return GetApplicableInspectionAnswers().Count
            Else
                Return m_AnswerCountDenormalised
            End If
        End Get
    End Property

    Public Shared ReadOnly SignOffNameDescriptor As BusinessEntityPropertyDescriptor
    Private m_SignOffName As String

    <BusinessEntityPropertyDescriptor(SqlDbType.NVarChar, MaxLength:=50, IsNullable:=True, DatabaseColumnName:="CompletedSignOffName")>
    Public Property SignOffName As String
        Get
            Return m_SignOffName
        End Get
        Set(value As String)
            If Not String.Equals(value, m_SignOffName) Then
                m_SignOffName = value
                OnPropertyChanged(SignOffNameDescriptor)
            End If
        End Set
    End Property

    Public Shared ReadOnly SignOffSignatureDescriptor As BusinessEntityPropertyDescriptor
    Private m_SignOffSignatureSvg As String
    Private m_SignOffSignatureHasBeenLoaded As Boolean

    <BusinessEntityPropertyDescriptor(SqlDbType.VarChar, MaxLength:=Integer.MaxValue, IsNullable:=True, DatabaseColumnName:="CompletedSignOffSignature")>
    Public Property SignOffSignatureSvg As String
        Get
            EnsureInspectionSignatureIsLateLoaded()
            Return m_SignOffSignatureSvg
        End Get
        Set(value As String)
            ' The loaded flag is set even when the value is unchanged. That lets the late loader,
            ' or CompleteInspection passing Nothing, mark the signature as known and stop any
            ' further database read.
            If Not String.Equals(value, m_SignOffSignatureSvg) Then
                m_SignOffSignatureSvg = value
                OnPropertyChanged(SignOffSignatureDescriptor)
            End If
            m_SignOffSignatureHasBeenLoaded = True
        End Set
    End Property

    Public ReadOnly Property UserFullName As String
        Get
            Return User?.FullName
        End Get
    End Property

    Public Shared ReadOnly CompletedByUserFullNameDescriptor As BusinessEntityPropertyDescriptor

    <BusinessEntityPropertyDescriptor>
    Public ReadOnly Property CompletedByUserFullName As String
        Get
            Return CompletedByUser?.FullName
        End Get
    End Property

    Public ReadOnly Property DefectCategoryName As String
        Get
            Return DefectCategory?.Name
        End Get
    End Property

    Public Shared ReadOnly InspectionAnswerResponsePercentageDescriptor As BusinessEntityPropertyDescriptor

    <BusinessEntityPropertyDescriptor>
    Public ReadOnly Property InspectionAnswerResponsePercentage As Double
        Get
            'Avoid the possible divide by 0 error
            Return If(AnswerCountDenormalised = 0, 0, RespondedAnswerCountDenormalised / AnswerCountDenormalised)
        End Get
    End Property

#End Region

    Public ReadOnly Property OfflineSyncTableName As String Implements OfflineSyncLog.IOfflineSynchronisable.OfflineSyncTableName
        Get
            Return INSPECTION_DATABASE_TABLE
        End Get
    End Property

    Public Sub UpdateAnswerDenormalisedFields()
        'Only sync the denormalised fields once we lazyload the answer fields, otherwise we will sync down incorrect values
        If m_InspectionLocations IsNot Nothing Then
            ' The stored field is compared with the live count. If they match, the change is
            ' raised silently; if they differ, it is raised with default behaviour so the new
            ' count is picked up.
            OnPropertyChanged(RespondedAnswerCountDenormalisedDescriptor, If(m_RespondedAnswerCountDenormalised = RespondedAnswerCountDenormalised, BusinessEntityBase.PropertyChangeBehaviourEnum.Silent, BusinessEntityBase.PropertyChangeBehaviourEnum.DefaultBehaviour))
            OnPropertyChanged(AnswerCountDenormalisedDescriptor, If(m_AnswerCountDenormalised = AnswerCountDenormalised, BusinessEntityBase.PropertyChangeBehaviourEnum.Silent, BusinessEntityBase.PropertyChangeBehaviourEnum.DefaultBehaviour))
            ' Raised unconditionally because the percentage is derived from both counts.
            OnPropertyChanged(InspectionAnswerResponsePercentageDescriptor)
        End If
    End Sub

    Public Sub CompleteInspection(user As User)
        ' Passes Nothing for the signature and signee. Assigning Nothing through
        ' SignOffSignatureSvg still marks the signature as loaded, so no database read follows.
        CompleteInspection(user, Nothing, Nothing)
    End Sub

    ''' <summary>
    ''' Sets every completion field in one call. CompletedOn and Complete have private setters, so
    ''' this is the only public way to mark an inspection complete.
    ''' </summary>
    Public Sub CompleteInspection(user As User, base64EncodedSignatureString As String, signeeName As String)
        CompletedByUser = user
        CompletedOn = Date.Now
        Complete = True
        SignOffSignatureSvg = base64EncodedSignatureString
        SignOffName = signeeName
    End Sub

    Public Function GetInspectionAnswers(Optional question As InspectionQuestion = Nothing, Optional location As Location = Nothing) As IEnumerable(Of InspectionAnswer)
        ' Filters are chained onto a deferred query, so the answers are enumerated only when the
        ' caller iterates. Locations and questions are matched by their IDs, not by object
        ' reference.
        Dim Answers = GetApplicableInspectionAnswers()

        If location IsNot Nothing Then
            Answers = Answers.Where(Function(a) Equals(a.InspectionLocation.Location.LocationID, location.LocationID))
        End If
        If question IsNot Nothing Then
            Answers = Answers.Where(Function(a) Equals(a.InspectionQuestion.PrimaryKey, question.PrimaryKey))
        End If

        Return Answers
    End Function

    ''' <summary>
    ''' The first call asks the repository for the latest completed inspection with the same name
    ''' and job before this one's CompletedOn, and caches the result, including Nothing. Later
    ''' changes to CompletedOn do not refresh the cache.
    ''' </summary>
    Public Function GetLastCompletedInspectionOfSameType() As Inspection
        If Not m_PreviousInspectionHasBeenLoaded Then
            CachedLastCompletedInspectionOfSameType = m_PreviousInspectionGetter.GetLastCompletedBeforeDateInspectionByNameAndJob(Name, Job.JobID, CompletedOn)
            m_PreviousInspectionHasBeenLoaded = True
        End If
        Return CachedLastCompletedInspectionOfSameType
    End Function

    Public Function GetAnswersThatWillCreateDefects() As IEnumerable(Of InspectionAnswer)
        Return GetApplicableInspectionAnswers().Where(Function(ia As InspectionAnswer) ia.ShouldCreateDefect())
    End Function

    ''' <summary>
    ''' Activities from answers that should create defects come first, then one activity for each
    ''' InspectionDefect. The list is built at once, so the deferred answer query runs during this
    ''' call.
    ''' </summary>
    Public Function GetCreatedDefectActivities(user As User, activitiesToImportServiceProvider As IEnumerable(Of Activity)) As IEnumerable(Of DefectActivity)
        Dim DefectActivities As New List(Of DefectActivity)

        DefectActivities.AddRange(GetAnswersThatWillCreateDefects().SelectMany(Function(ia) ia.CreateDefectActivities(Me, user, activitiesToImportServiceProvider)))

        DefectActivities.AddRange(InspectionDefects.Select(Function(ia) ia.CreateDefectActivity(user)))

        Return DefectActivities
    End Function

    Public Function IsSignatureRequired() As Boolean
        Return True
    End Function

    Public Function GetApplicableInspectionAnswers() As IEnumerable(Of InspectionAnswer)
        ' Locations marked not applicable are skipped entirely, so their answers are left out of
        ' counts, defect creation, queries and validation.
        Return InspectionLocations.Where(Function(x) Not x.NotApplicable).SelectMany(Function(x) x.InspectionAnswers)
    End Function

    ''' <summary>
    ''' Validates this entity, then the defect list, then only the applicable locations; this
    ''' matches the scope checked by HasErrors.
    ''' </summary>
    Public Overrides Sub Validate()
        MyBase.Validate()
        InspectionDefects.Validate()
        InspectionLocations.Where(Function(x) Not x.NotApplicable).ForEach(Sub(x) x.Validate())
    End Sub

    Protected Overrides Sub CancelSaveEntityInternal()
        ' Children are cancelled only while a save is in progress, and only for lists already
        ' loaded. A list that was never loaded had nothing saved.
        If IsSaving Then
            MyBase.CancelSaveEntityInternal()
            m_InspectionDefects?.CancelSaveEntities()
            m_InspectionLocations?.CancelSaveEntities()
        End If
    End Sub

    Protected Overrides Sub EndSaveEntityInternal()
        ' Mirrors CancelSaveEntityInternal: saving state is finished on the entity and then on any
        ' loaded child list.
        If IsSaving Then
            MyBase.EndSaveEntityInternal()
            m_InspectionDefects?.EndSaveEntities()
            m_InspectionLocations?.EndSaveEntities()
        End If
    End Sub

    ''' <summary>
    ''' Not gated on IsSaving; each loaded child list is also told that loading has finished.
    ''' </summary>
    Protected Overrides Sub EndLoadEntityInternal()
        MyBase.EndLoadEntityInternal()
        m_InspectionDefects?.EndLoadEntities()
        m_InspectionLocations?.EndLoadEntities()
    End Sub

#Region "Static Methods"
    Public Const INSPECTION_DATABASE_TABLE As String = "Inspection"

    Protected Overrides ReadOnly Property DatabaseTableName As String
        Get
            Return INSPECTION_DATABASE_TABLE
        End Get
    End Property

    ''' <summary>
    ''' Cant use Shared Sub for this as it contains a reference to a Shared ReadOnly Method in BusinessEntitesBase which cant be referenced before initialisation.
    ''' </summary>
    Public Shared Function GetLoadBuilder(userDictionary As IDictionary(Of Guid, User), defectCategory As IDictionary(Of Guid, DefectCategory), jobDictionary As IDictionary(Of Guid, Job), inspectionRepository As IInspectionRepository) As SqlLoadBuilderWithContext(Of Inspection)
        ' Each column mapping writes straight to the backing field, so loading raises no
        ' property-change notifications. The signature column is not mapped here; it is read later
        ' by EnsureInspectionSignatureIsLateLoaded.
        Dim LoadBuilder = GetLoadBuilder3G(Of Inspection)()
        LoadBuilder.DatabaseTable = INSPECTION_DATABASE_TABLE
        ' The factory passes the repository to each loaded inspection, and the ID column is also
        ' registered as the single element of the data key.
        LoadBuilder.GetAndSetEntityFactory(Of Guid)(Function() New Inspection(inspectionRepository), True).AddDataKeyElement(Of Guid)(InspectionIDDescriptor, Sub(dataKey, valueFromDatabase) dataKey.Element1 = valueFromDatabase)
        LoadBuilder.AddColumn(InspectionIDDescriptor, Sub(i As Inspection, ValueFromDatabase As Guid) i.m_InspectionID = ValueFromDatabase)
        ' Foreign keys are resolved by dictionary lookup. An ID missing from the supplied
        ' dictionary makes the indexer throw KeyNotFoundException, so the caches must cover every
        ' row loaded.
        LoadBuilder.AddColumn(JobDescriptor, Sub(i As Inspection, ValueFromDatabase As Guid) i.m_Job = jobDictionary(ValueFromDatabase))
        LoadBuilder.AddColumn(NameDescriptor, Sub(i As Inspection, ValueFromDatabase As String) i.m_Name = ValueFromDatabase)
        LoadBuilder.AddColumn(DefectCategoryDescriptor, Sub(i As Inspection, ValueFromDatabase As Guid) i.m_DefectCategory = defectCategory(ValueFromDatabase))
        LoadBuilder.AddColumn(UserDescriptor, Sub(i As Inspection, ValueFromDatabase As Guid) i.m_User = userDictionary(ValueFromDatabase))
        ' A NULL CompletedByUserID leaves the user as Nothing instead of looking it up.
        LoadBuilder.AddColumn(CompletedByUserDescriptor, Sub(i As Inspection, ValueFromDatabase As Guid?) If ValueFromDatabase IsNot Nothing Then i.m_CompletedByUser = userDictionary(ValueFromDatabase.Value))
        LoadBuilder.AddUtcDateColumn(CompletedOnDescriptor, Sub(i, ValueFromDatabase) i.m_CompletedOn = ValueFromDatabase)
        LoadBuilder.AddColumn(CompleteDescriptor, Sub(i As Inspection, ValueFromDatabase As Boolean) i.m_Complete = ValueFromDatabase)
        LoadBuilder.AddColumn(RespondedAnswerCountDenormalisedDescriptor, Sub(i As Inspection, ValueFromDatabase As Integer) i.m_RespondedAnswerCountDenormalised = ValueFromDatabase)
        LoadBuilder.AddColumn(AnswerCountDenormalisedDescriptor, Sub(i As Inspection, ValueFromDatabase As Integer) i.m_AnswerCountDenormalised = ValueFromDatabase)
        LoadBuilder.AddColumn(SignOffNameDescriptor, Sub(i As Inspection, ValueFromDatabase As String) i.m_SignOffName = ValueFromDatabase)

        Return LoadBuilder.GetSelf
    End Function

#End Region

    ''' <summary>
    ''' Reading SignOffSignatureSvg here may run its late-load query first, so the existing
    ''' signature is written back rather than lost. Job, DefectCategory and User must be set,
    ''' because their IDs are read without null checks.
    ''' </summary>
    Protected Overrides Function GetSaveBuilder() As SqlBuilder
        Dim sqlBuilder = MyBase.GetSaveBuilder()
        sqlBuilder.AddColumn(InspectionIDDescriptor, PrimaryKey).IsPrimaryKeyColumn = True
        sqlBuilder.AddColumn(JobDescriptor, Job.JobID)
        sqlBuilder.AddColumn(NameDescriptor, Name)
        sqlBuilder.AddColumn(DefectCategoryDescriptor, DefectCategory.PrimaryKey)
        sqlBuilder.AddColumn(UserDescriptor, User.UserID)
        sqlBuilder.AddColumn(CompletedByUserDescriptor, CompletedByUser?.UserID)
        sqlBuilder.AddUtcDateColumn(CompletedOnDescriptor, CompletedOn)
        sqlBuilder.AddColumn(CompleteDescriptor, Complete)
        sqlBuilder.AddColumn(RespondedAnswerCountDenormalisedDescriptor, RespondedAnswerCountDenormalised)
        sqlBuilder.AddColumn(AnswerCountDenormalisedDescriptor, AnswerCountDenormalised)
        sqlBuilder.AddColumn(SignOffNameDescriptor, SignOffName)
        sqlBuilder.AddColumn(SignOffSignatureDescriptor, SignOffSignatureSvg)

        ' Only a newly added inspection gets an insert entry in the offline sync log, written on
        ' the same connection and transaction before the row is saved.
        If (Me.PersistenceState = IPersistenceState.PersistenceStateEnum.Added) Then
            sqlBuilder.AddPreSaveFunction(Function(sqlConn As SqlConnection, sqlTrans As SqlTransaction) OfflineSyncLog.Insert(Me, OfflineSyncLog.ActionEnum.Insert, sqlConn, sqlTrans))
        End If

        Return sqlBuilder.GetSelf
    End Function

    Public Overloads Shared Function Load(loadOptions As InspectionLoadOptions, inspectionRepository As IInspectionRepository, sqlConn As SqlClient.SqlConnection, Optional sqlTrans As SqlClient.SqlTransaction = Nothing) As List(Of Inspection)
        ' Missing caches are loaded and stored back on the caller's options object, so reusing the
        ' same options skips these queries next time.
        If loadOptions.CachedUsers Is Nothing Then
            loadOptions.CachedUsers = User.AllUsers
        End If
        ' ToDictionary throws on duplicate keys, so each cache must hold distinct IDs.
        Dim UserDictionary = loadOptions.CachedUsers.ToDictionary(Function(u) u.UserID)

        If loadOptions.CachedDefectCategories Is Nothing Then
            loadOptions.CachedDefectCategories = DefectCategory.Load(sqlConn, sqlTrans, False)
        End If
        Dim DefectCategoryDictionary = loadOptions.CachedDefectCategories.ToDictionary(Function(dc) dc.PrimaryKey)

        If loadOptions.CachedJobs Is Nothing Then
            ' Only jobs that have inspections are loaded, narrowed to the requested job IDs when
            ' there are any.
            Dim JobLoadOptions As New JobLoadOptions With {
                .OnlyLoadJobsWithInspections = True
            }

            If Not loadOptions.JobIDs.IsNullOrEmpty Then
                JobLoadOptions.JobIDs.AddRange(loadOptions.JobIDs)
            End If

            loadOptions.CachedJobs = Job.Load(JobLoadOptions, OnSiteBusinessEntities.Workflow.LoadTypeEnum.Shallow, sqlConn, sqlTrans)
        End If
        Dim JobDictionary = loadOptions.CachedJobs.ToDictionary(Function(j) j.JobID)

        ' The filter table lives only for this Using block, so the query must run inside it.
        Using loadOptions.CreateAndPopulateFilterTable(sqlConn, sqlTrans)
            Dim LoadBuilder = GetLoadBuilder(UserDictionary, DefectCategoryDictionary, JobDictionary, inspectionRepository)
            Dim InnerJoinTextBuilder As New StringBuilder(64)
            ' Without a filter table the builder stays empty, the replacements change nothing and
            ' no join is added, so every inspection row is loaded.
            If loadOptions.WasFilterTableCreated Then
                InnerJoinTextBuilder.AppendLine("INNER JOIN <FilterTable> ft ON t.<InspectionIDColumn> = ft.<InspectionIDColumn>")
            End If
            InnerJoinTextBuilder.Replace("<FilterTable>", loadOptions.FilterTableName)
            InnerJoinTextBuilder.Replace("<InspectionIDColumn>", InspectionIDDescriptor.DatabaseColumnName)
            LoadBuilder.DatabaseTableJoinQuery = InnerJoinTextBuilder.ToString()

            Return LoadBuilder.Load(sqlConn, sqlTrans)
        End Using
    End Function

#Region "Lazy Loading"

    Public Sub EnsureInspectionDefectsAreLateLoaded(Optional sqlConn As SqlConnection = Nothing, Optional sqlTrans As SqlTransaction = Nothing, Optional allServiceTypes As IEnumerable(Of ServiceType) = Nothing, Optional includeDocuments As Boolean = False, Optional includeLocations As Boolean = False)
        ' Loads defects for this inspection only through LateLoadHelper. Service types are read
        ' from the database unless the caller supplies them, and documents and locations are
        ' included only on request.
        LateLoadHelper.EnsurePersistedListIsLateLoaded(Me, Function(sqlCon As SqlConnection, sqlTran As SqlTransaction, token As CancellationToken) InspectionDefect.Load(New InspectionDefectLoadOptions With {.InspectionToLoadFor = Me, .IncludeDocuments = includeDocuments, .IncludeLocations = includeLocations}, {Me}, If(allServiceTypes, ServiceType.Load(sqlCon, sqlTran)), sqlCon, sqlTran), m_InspectionDefects, InspectionDefectsDescriptor, Connectivity.GetConnection(), sqlConn, sqlTrans)
    End Sub

    Public Sub EnsureInspectionLocationsAreLateLoaded(Optional sqlConn As SqlConnection = Nothing, Optional sqlTrans As SqlTransaction = Nothing, Optional includeDocuments As Boolean = False, Optional includeInspectionAnswers As Boolean = False)
        ' Loads locations for this inspection only. This inspection is placed in the
        ' cached-inspection list so the loaded locations can refer back to it, and answers and
        ' documents are included only on request.
        LateLoadHelper.EnsurePersistedListIsLateLoaded(Me, Function(sqlCon As SqlConnection, sqlTran As SqlTransaction, token As CancellationToken)
                                                               Dim LocationLoadOptions As New InspectionLocationLoadOptions
                                                               LocationLoadOptions.CachedInspections.Add(Me)
                                                               LocationLoadOptions.ForInspections.Add(Me)
                                                               LocationLoadOptions.IncludeDocuments = includeDocuments
                                                               LocationLoadOptions.IncludeInspectionAnswers = includeInspectionAnswers
                                                               Return InspectionLocation.Load(LocationLoadOptions, sqlCon, sqlTran)
                                                           End Function, m_InspectionLocations, InspectionLocationsDescriptor, Connectivity.GetConnection(), sqlConn, sqlTrans)
    End Sub

    Public Sub EnsureInspectionSignatureIsLateLoaded(Optional sqlConn As SqlConnection = Nothing, Optional sqlTrans As SqlTransaction = Nothing)
        ' Reads only the signature column, by ID, through a parameterised query. Without a
        ' connection, a new one is opened and disposed here; otherwise the caller's connection and
        ' transaction are used.
        If Not m_SignOffSignatureHasBeenLoaded Then
            Using SqlCmd = New SqlClient.SqlCommand()
                SqlCmd.CommandText = $"SELECT [{SignOffSignatureDescriptor.DatabaseColumnName}] FROM [{INSPECTION_DATABASE_TABLE}] WHERE [{InspectionIDDescriptor.DatabaseColumnName}] = @ID"
                SqlCmd.Parameters.AddWithValue("@ID", PrimaryKey)
                If sqlConn Is Nothing Then
                    Using newSqlConn = Connectivity.GetSqlConnection
                        newSqlConn.Open()
                        SqlCmd.Connection = newSqlConn
                        ' TryCast yields Nothing for a DBNull value or a missing row. Assigning
                        ' through the property sets the loaded flag, so the query runs once.
                        SignOffSignatureSvg = TryCast(SqlCmd.ExecuteScalar, String)
                    End Using
                Else
                    SqlCmd.Connection = sqlConn
                    SqlCmd.Transaction = sqlTrans
                    SignOffSignatureSvg = TryCast(SqlCmd.ExecuteScalar, String)
                End If
            End Using
        End If
    End Sub

#End Region

    ''' <summary>
    ''' Only child lists already in memory are saved. A list never loaded has no changes and is left
    ''' alone.
    ''' </summary>
    Protected Overrides Function SaveDependencies(sqlConn As SqlConnection, Optional sqlTrans As SqlTransaction = Nothing) As Integer
        Dim RecordsAffected = MyBase.SaveDependencies(sqlConn, sqlTrans)
        If m_InspectionDefects IsNot Nothing Then
            RecordsAffected += Save(Of InspectionDefect)(m_InspectionDefects, sqlConn, sqlTrans)
        End If
        If m_InspectionLocations IsNot Nothing Then
            RecordsAffected += Save(Of InspectionLocation)(m_InspectionLocations, sqlConn, sqlTrans)
        End If
        Return RecordsAffected
    End Function

    Protected Overrides Function SaveDeleted(sqlConn As SqlConnection, Optional sqlTrans As SqlTransaction = Nothing) As Integer
        Dim RecordsAffected = 0

        'Want to make sure we have fully loaded the objects dependent upon this one. If it is already loaded, 
        'then EnsureIsLateLoaded just carries on.
        EnsureInspectionDefectsAreLateLoaded(sqlConn, sqlTrans)
        InspectionDefects.Clear()
        RecordsAffected += Save(Of InspectionDefect)(InspectionDefects, sqlConn, sqlTrans)

        ' Documents and answers are loaded as well, so the cleared locations have them in memory
        ' when they are saved.
        EnsureInspectionLocationsAreLateLoaded(sqlConn, sqlTrans, True, True)
        InspectionLocations.Clear()
        RecordsAffected += Save(Of InspectionLocation)(InspectionLocations, sqlConn, sqlTrans)

        Return RecordsAffected + MyBase.SaveDeleted(sqlConn, sqlTrans)
    End Function

    ''' <summary>
    ''' CreatedBy and CreatedOn are always reported as used; every other descriptor is decided by
    ''' the base class.
    ''' </summary>
    Protected Shared Overloads Function IsPropertyUsedInClass(ByVal propertyDescriptor As BusinessEntityPropertyDescriptor, ByVal intent As IsPropertyUsedIntentEnum) As Boolean
        If propertyDescriptor Is CreatedByDescriptor Then
            Return True
        ElseIf propertyDescriptor Is CreatedOnDescriptor Then
            Return True
        Else
            Return OnSiteBusinessEntityBaseWithSavePattern.IsPropertyUsedInClass(propertyDescriptor, intent)
        End If
    End Function

#Region "Permissions"
    ''' <summary>
    ''' The base rules are checked first, and any refusal there stands. The checks below can only
    ''' deny further, never grant.
    ''' </summary>
    Protected Overrides Function IsBusinessRuleCompliant(permissionAssister As Foundation.PermissionAssister) As Boolean
        If Not MyBase.IsBusinessRuleCompliant(permissionAssister) Then Return False

        If permissionAssister.PermissionRequest = PermissionRequestEnum.IsAvailableOffline AndAlso Connectivity.IsOffline Then
            'We can never edit an Inspection offline
            Return False
        ElseIf permissionAssister.PermissionRequest = Foundation.PermissionRequestEnum.CanEdit AndAlso String.Equals(permissionAssister.Name, CompleteDescriptor.Name) AndAlso Complete Then
            'If Editing on Complete property and the Inspection is complete then we are not allowed to change it.
            Return False
        ElseIf permissionAssister.PermissionRequest = PermissionRequestEnum.CanRemove Then
            ' Removing defects is refused once the inspection is complete, and is allowed only to
            ' the user who owns the inspection.
            If String.Equals(permissionAssister.Name, InspectionDefectsDescriptor.Name) Then
                If Complete Then Return False 'If the Inspection is Complete, then we cant remove InspectionDefects
                If Not Object.Equals(Me.User.UserID, User.CurrentlyLoggedInUser.UserID) Then Return False
            End If
            If String.Equals(permissionAssister.Name, InspectionDefectsDescriptor.Name) AndAlso Complete Then Return False
        End If

        Return True
    End Function

    Protected Overrides Function GetNewPermissionRetriever() As PermissionRetriever
        Return New InspectionPermissionRetriever()
    End Function
#End Region

#Region "Permissions"
    ''' <summary>
    ''' Supplies permission codes for create, edit and delete. Each method takes the base code first
    ''' and falls back to an inspection-specific code.
    ''' </summary>
    Private Class InspectionPermissionRetriever
        Inherits PermissionRetriever(Of Inspection)

        Protected Overrides Function GetCreatePermissionId(businessEntity As Inspection, permissionAssister As PermissionAssister) As String
            Dim PermissionCode = MyBase.GetCreatePermissionId(businessEntity, permissionAssister)

            ' When the base gives no code, creating requires CanCreateInspection.
            Return If(PermissionCode, PermissionCodeEnum.CanCreateInspection.ToString)
        End Function

        Protected Overrides Function GetEditPermissionId(ByVal businessEntity As Inspection, ByVal permissionAssister As PermissionAssister) As String
            Dim PermissionCode = MyBase.GetEditPermissionId(businessEntity, permissionAssister)
            If PermissionCode IsNot Nothing Then Return PermissionCode

            ' Changing Complete on an inspection owned by another user requires
            ' CanCompleteAnyInspection. The owner, and every other property, get no extra code
            ' from here.
            If String.Equals(permissionAssister.Name, CompleteDescriptor.Name) AndAlso Not Object.Equals(businessEntity.User.UserID, User.CurrentlyLoggedInUser.UserID) Then Return PermissionCodeEnum.CanCompleteAnyInspection.ToString()

            Return Nothing
        End Function

        Protected Overrides Function GetDeletePermissionId(businessEntity As Inspection, permissionAssister As PermissionAssister) As String
            Dim PermissionCode = MyBase.GetDeletePermissionId(businessEntity, permissionAssister)
            If PermissionCode IsNot Nothing Then Return PermissionCode

            ' When the base gives no code, deleting always requires CanDeleteInspection.
            Return PermissionCodeEnum.CanDeleteInspection.ToString
        End Function
    End Class

#End Region
End Class
End Namespace
