' Holds one answer to an inspection question at an inspection location: the response, free-text
' detail and action, a sequence number, attached documents, and the set of the question's service
' types that are excluded from defect creation. Changing the response revalidates the detail and
' asks the parent inspection to refresh its denormalised answer fields. Validation checks three
' things: the detail is present when required, a photo is attached when required, and at least one
' service type remains when a defect would be created. The shared Load resolves question, location
' and service type references from dictionaries built up front, attaches bulk-loaded documents
' while the answers are still loading, then fills the exclusions from their link table. Saving
' writes the answer row, logs inserts to the offline sync log, and writes document and exclusion
' changes as dependencies, each exclusion change with its own sync log entry.
Imports FenvoRix.Foundation
Imports System.Data.SqlClient

Namespace Inspections
Public Class InspectionAnswer
  Inherits OnSiteBusinessEntityBaseWithSavePattern
  Implements Foundation.IPrimaryKey(Of Guid)
  Implements IDocumentContainer
  Implements OfflineSyncLog.IOfflineSynchronisable

#Region "Descriptors"

  Public Shared ReadOnly InspectionAnswerIDDescriptor As BusinessEntityPropertyDescriptor

#End Region

#Region "PrimaryKey"

  'Convention: Store GUIDs in a decoupled manner.

  Private m_InspectionAnswerID As Guid?

  ''' <summary>
  ''' Builds a single-element key from PrimaryKey, so on a new entity this is where the GUID may
  ''' first be generated and fixed.
  ''' </summary>
  Protected Overrides Function GetNewDataKey() As FenvoRix.Foundation.DataKey
    Dim newDataKey As New DataKey(Of Guid)
    newDataKey.Element1 = newDataKey.GetNewElement(InspectionAnswerIDDescriptor, Me.PrimaryKey)
    Return newDataKey
  End Function

  <BusinessEntityPropertyDescriptor(SqlDbType.UniqueIdentifier)>
  Public ReadOnly Property PrimaryKey As Guid Implements Foundation.IPrimaryKey(Of Guid).PrimaryKey
    Get
      ' Once a GUID is held it is returned as is, so the identity stays stable across every later
      ' call.
      If Not m_InspectionAnswerID Is Nothing Then
        Return CType(m_InspectionAnswerID, Guid)
      End If

      ' A loaded or already-keyed entity takes its ID from the data key; otherwise a fresh GUID is
      ' created on first read and kept, so a new answer gets its ID the first time anything asks
      ' for it.
      If Me.IsDataKeyInitialised Then
        m_InspectionAnswerID = Me.GetDataKey(Of Guid)().Element1.Value

      Else
        m_InspectionAnswerID = System.Guid.NewGuid
      End If
      Return m_InspectionAnswerID
    End Get
  End Property

#End Region

  Public Shared ReadOnly InspectionLocationDescriptor As BusinessEntityPropertyDescriptor

  Private m_InspectionLocation As InspectionLocation
  ''' <summary>
  ''' Unlike the other setters, this one has no equality check, so assigning the same location still
  ''' raises the change notification.
  ''' </summary>
  <BusinessEntityPropertyDescriptor(SqlDbType.UniqueIdentifier, DatabaseColumnName:="InspectionLocationID", EditableOffline:=True, IsForeignKey:=True)>
  Public Property InspectionLocation() As InspectionLocation
    Get
      Return m_InspectionLocation
    End Get
    Set(value As InspectionLocation)
      m_InspectionLocation = value
      OnPropertyChanged(InspectionLocationDescriptor)
    End Set
  End Property

  Public Shared ReadOnly InspectionQuestionDescriptor As BusinessEntityPropertyDescriptor

  Private m_InspectionQuestion As InspectionQuestion
  <BusinessEntityPropertyDescriptor(SqlDbType.UniqueIdentifier, DatabaseColumnName:="InspectionQuestionID", EditableOffline:=True)>
  Public Property InspectionQuestion() As InspectionQuestion
    Get

      Return m_InspectionQuestion
    End Get
    Set(value As InspectionQuestion)
      m_InspectionQuestion = value
      OnPropertyChanged(InspectionQuestionDescriptor)
    End Set
  End Property

  Public Shared ReadOnly ResponseDescriptor As BusinessEntityPropertyDescriptor

  Private m_Response As InspectionQuestionResponseEnum
  <BusinessEntityPropertyDescriptor(SqlDbType.Int, EditableOffline:=True)>
  Public Property Response() As InspectionQuestionResponseEnum
    Get
      Return m_Response
    End Get
    Set(value As InspectionQuestionResponseEnum)
      ' Assigning the current value does nothing, which avoids redundant revalidation and
      ' inspection updates.
      If m_Response <> value Then
        m_Response = value
        OnPropertyChanged(ResponseDescriptor)
        ' While the entity is loading, only the field and its own notification change; the
        ' inspection update and detail revalidation are left out.
        If Not Me.IsLoading Then
          ' The null-conditional chain lets an answer that is not yet attached to a location or
          ' inspection skip the update instead of failing.
          InspectionLocation?.Inspection?.UpdateAnswerDenormalisedFields()
          ' Whether Detail is required depends on Response, so Detail is revalidated and its
          ' validated event raised even though Detail itself did not change. Example: with a
          ' RequiredOnNo question and empty detail, switching Yes to No puts an error on Detail.
          ValidateDetail()
          OnPropertyChanged(DetailDescriptor, PropertyChangeBehaviourEnum.FireFielfValidatedEvent)
        End If
      End If
    End Set
  End Property

  Public Shared ReadOnly DetailDescriptor As BusinessEntityPropertyDescriptor

  Private m_Detail As String
  <BusinessEntityPropertyDescriptor(SqlDbType.NVarChar, MaxLength:=1073741823, IsNullable:=True, EditableOffline:=True)>
  Public Property Detail() As String
    Get
      Return m_Detail
    End Get
    Set(value As String)
      ' String.Equals treats Nothing and an empty string as different, so going from Nothing to ""
      ' counts as a change and triggers validation.
      If Not String.Equals(value, m_Detail) Then
        m_Detail = value
        ' Validation runs before the notification, so listeners already see the updated error
        ' state when they are told.
        ValidateDetail()
        OnPropertyChanged(DetailDescriptor)
      End If
    End Set
  End Property

  Public Shared ReadOnly ActionDescriptor As BusinessEntityPropertyDescriptor

  Private m_Action As String
  <BusinessEntityPropertyDescriptor(SqlDbType.NVarChar, MaxLength:=1073741823, IsNullable:=True, EditableOffline:=True)>
  Public Property Action() As String
    Get
      Return m_Action
    End Get
    Set(value As String)
      If Not String.Equals(value, m_Action) Then
        m_Action = value
        OnPropertyChanged(ActionDescriptor)
      End If
    End Set
  End Property

  Public Shared ReadOnly SequenceDescriptor As BusinessEntityPropertyDescriptor

  Private m_Sequence As Integer
  <BusinessEntityPropertyDescriptor(SqlDbType.Int, EditableOffline:=True)>
  Public Property Sequence() As Integer
    Get
      Return m_Sequence
    End Get
    Set(value As Integer)
      ' Object.Equals boxes both integers and compares their values, so assigning the same number
      ' raises no notification.
      If Not Object.Equals(value, m_Sequence) Then
        m_Sequence = value
        OnPropertyChanged(SequenceDescriptor)
      End If
    End Set
  End Property

  Public Shared ReadOnly DefectCreationExcludedServiceTypesDescriptor As BusinessEntityPropertyDescriptor

  ''' <summary>
  ''' Change tracking in this collection supplies the insert and delete buckets that
  ''' SaveDependencies writes to the link table.
  ''' </summary>
  Private m_DefectCreationExludedServiceTypes As New InspectionQuestion.ServiceTypeReferenceCollection

  <BusinessEntityPropertyDescriptor>
  Public ReadOnly Property DefectCreationExcludedServiceTypes As BusinessEntityReferenceCollection(Of ServiceType)
    Get
      Return m_DefectCreationExludedServiceTypes
    End Get
  End Property

#Region "Table Names"

  Public Const INSPECTION_ANSWER_DATABASE_TABLE As String = "InspectionAnswer"
  Public Const INSPECTION_ANSWER_DEFECT_CREATION_EXCLUDED_SERVICE_TYPE_DATABASE_TABLE As String = "InspectionAnswerDefectCreationExcludedServiceTypes"

#End Region

  ''' <summary>
  ''' These describe the two columns of the exclusion link table: the answer ID and the service type
  ''' ID.
  ''' </summary>
  Public Shared ReadOnly InspectionAnswerServiceTypeInspectionAnswerIDColumn As BusinessEntityPropertyDescriptor
  Public Shared ReadOnly InspectionAnswerServiceTypeServiceTypeIDColumn As BusinessEntityPropertyDescriptor

  ''' <summary>
  ''' Offline sync entries for the answer row use the same table name as DatabaseTableName.
  ''' </summary>
  ReadOnly Property OfflineSyncTableName As String Implements OfflineSyncLog.IOfflineSynchronisable.OfflineSyncTableName
    Get
      Return INSPECTION_ANSWER_DATABASE_TABLE
    End Get
  End Property

  Public Function ShouldCreateDefect() As Boolean

    ' The non-short-circuit And evaluates both sides, so InspectionQuestion must be set. Example:
    ' CreatesDefect True and Response No gives True; Response Yes gives False.
    Return Me.InspectionQuestion.CreatesDefect And Me.Response = InspectionQuestionResponseEnum.No

  End Function

  ''' <summary>
  ''' Walks from this answer's inspection to the last completed inspection of the same type, then to
  ''' its answers for the same question and location. Nothing at any step returns Nothing, but
  ''' InspectionLocation itself must be set.
  ''' </summary>
  Public Function GetAnswerFromPreviousInspection() As InspectionAnswer
    Dim Inspection = Me.InspectionLocation.Inspection
    If Inspection Is Nothing Then
      Return Nothing
    End If

    Dim previousInspection = Inspection.GetLastCompletedInspectionOfSameType()
    If previousInspection Is Nothing Then
      Return Nothing
    End If

    Dim inspectionAnswers = previousInspection.GetInspectionAnswers(Me.InspectionQuestion, Me.InspectionLocation.Location)
    If inspectionAnswers Is Nothing Then
      Return Nothing
    End If

    Return inspectionAnswers.FirstOrDefault
  End Function

  Public Function IsThisAndPreviousInspectionAnswerRespondedNo() As Boolean

    ' Checking this answer first means the previous inspection is looked up only when this
    ' response is No.
    If Not Me.Response = InspectionQuestionResponseEnum.No Then
      Return False
    End If

    Dim previousAnswer = GetAnswerFromPreviousInspection()
    If previousAnswer Is Nothing Then
      Return False
    End If

    Return previousAnswer.Response = InspectionQuestionResponseEnum.No
  End Function

  Public Function CreateDefectActivities(inspection As Inspection, user As User) As IEnumerable(Of DefectActivity)
    ' Uses the job's own activities as the candidates for auto-assigning each defect's service
    ' provider.
    Return CreateDefectActivities(inspection, user, inspection.Job.Activities)
  End Function

  Public Function CreateDefectActivities(inspection As Inspection, user As User, activitiesToImportServiceProvider As IEnumerable(Of Activity)) As IEnumerable(Of DefectActivity)
    Dim defects As New List(Of DefectActivity)

    ' One defect is built per question service type that is not excluded; Except also drops
    ' duplicates. Example: service types A, B and C with B excluded gives two defects, for A and
    ' C. ShouldCreateDefect is not checked here.
    For Each serviceType In InspectionQuestion.ServiceTypes.Except(Me.DefectCreationExcludedServiceTypes)
      ' The defects are only built and returned, not saved. Each takes its category from the
      ' inspection, its type from the service type, its description from the question name, and
      ' this answer's detail and action.
      Dim defect As New DefectActivity With {
             .Job = inspection.Job,
             .DefectCategory = inspection.DefectCategory,
             .DefectType = serviceType,
             .ForecastedStartDate = Date.Today,
             .DefectDescription = InspectionQuestion.Name,
             .DefectDetail = Me.Detail,
             .DefectAction = Me.Action,
             .User = user,
             .ServiceProvider = DefectActivity.GetAutoAssignServiceProvider(activitiesToImportServiceProvider, serviceType.PrimaryKey)
         }

      defect.DefectLocations.Add(Me.InspectionLocation.Location)

      ' Reading Documents late-loads them if needed. Every defect gets its own new message listing
      ' this answer's documents, so two defects both list the same photos.
      If Me.Documents.Any Then
        Dim defectMessage As New Message With {
          .Subject = "Defect Photos"
        }
        defectMessage.Documents.AddRange(Me.Documents)
        ' Setting ParentContainer ties the message to the defect it is added to.
        defectMessage.ParentContainer = defect
        defect.Messages.Add(defectMessage)
      End If

      defects.Add(defect)
    Next

    Return defects
  End Function

  Public Function IsDetailRequired() As Boolean
    ' NotApplicable and Unanswered never require detail, whatever the question's setting.
    If Me.Response.Equals(InspectionQuestionResponseEnum.NotApplicable) Or Me.Response.Equals(InspectionQuestionResponseEnum.Unanswered) Then
      Return False
    End If

    ' Example: a RequiredOnNo question requires detail for No but not for Yes. An enum value not
    ' listed falls through to False.
    Select Case Me.InspectionQuestion.RequiresDetail
      Case InspectionQuestionRequiresDetailEnum.NotRequired
        Return False
      Case InspectionQuestionRequiresDetailEnum.RequiredOnBoth
        Return True
      Case InspectionQuestionRequiresDetailEnum.RequiredOnNo
        Return Me.Response.Equals(InspectionQuestionResponseEnum.No)
      Case InspectionQuestionRequiresDetailEnum.RequiredOnYes
        Return Me.Response.Equals(InspectionQuestionResponseEnum.Yes)
    End Select

    Return False
  End Function

  Public Function IsPhotoRequired() As Boolean
    ' Mirrors IsDetailRequired, using the question's photo rule instead of its detail rule.
    If Me.Response.Equals(InspectionQuestionResponseEnum.NotApplicable) Or Me.Response.Equals(InspectionQuestionResponseEnum.Unanswered) Then
      Return False
    End If

    Select Case Me.InspectionQuestion.RequiresPhoto
      Case InspectionQuestionRequiresPhotoEnum.NotRequired
        Return False
      Case InspectionQuestionRequiresPhotoEnum.RequiredOnBoth
        Return True
      Case InspectionQuestionRequiresPhotoEnum.RequiredOnNo
        Return Me.Response.Equals(InspectionQuestionResponseEnum.No)
      Case InspectionQuestionRequiresPhotoEnum.RequiredOnYes
        Return Me.Response.Equals(InspectionQuestionResponseEnum.Yes)
    End Select

    Return False
  End Function

  Public Overrides Sub Validate()
    ' The base checks run first, then the three answer-specific checks; OnEntityChanged comes last
    ' so listeners see all the errors together.
    MyBase.Validate()
    Me.ValidateDetail()
    Me.ValidateDocuments()
    Me.ValidateDefectCreationExcludedServiceTypes()
    Me.OnEntityChanged()
  End Sub

  Private Sub ValidateDetail()
    ' When detail is required and blank, the specific message is set; otherwise the general string
    ' rules for the Detail descriptor apply.
    If IsDetailRequired() And Me.Detail.IsNullOrWhitespace Then
      Me.SetError(DetailDescriptor, "Detail cannot be empty")
    Else
      Me.ValidateStringProperty(DetailDescriptor, Me.Detail)
    End If
  End Sub

  Private Sub ValidateDocuments()
    ' The same SetError call runs in both cases, with Nothing when the requirement is met.
    Dim errorMessage As String = Nothing
    If IsPhotoRequired() And Me.Documents.IsNullOrEmpty Then
      errorMessage = "This answer requires an attachment."
    End If
    Me.SetError(DocumentsDescriptor, errorMessage)
  End Sub

  Private Sub ValidateDefectCreationExcludedServiceTypes()
    Dim errorMessage As String = Nothing
    ' Example: a question whose only service types are A and B, with both excluded, CreatesDefect
    ' set and Response No, gets this error. CreateDefectActivities would build no defects in that
    ' case.
    If ShouldCreateDefect() And Me.InspectionQuestion.ServiceTypes.Except(Me.DefectCreationExcludedServiceTypes).IsNullOrEmpty() Then
      errorMessage = "At least one Service Type must be selected"
    End If
    Me.SetError(DefectCreationExcludedServiceTypesDescriptor, errorMessage)
  End Sub

  Protected Overrides ReadOnly Property DatabaseTableName As String
    Get
      Return INSPECTION_ANSWER_DATABASE_TABLE
    End Get
  End Property

#Region "Cached Load Function"

  ''' <summary>
  ''' All locations, service types and questions are loaded in full, regardless of the filter. Every
  ''' answer's question and location ID must be present in these dictionaries, or the load builder's
  ''' lookups throw KeyNotFoundException.
  ''' </summary>
  Public Shared Function Load(loadOptions As InspectionAnswerLoadOptions, sqlConn As SqlConnection, Optional sqlTrans As SqlTransaction = Nothing) As List(Of InspectionAnswer)
    'Load in dependencies.
    Dim cachedLocations = Location.Load(New LocationLoadOptions, sqlConn, sqlTrans)
    Dim cachedLocationsDic = cachedLocations.ToDictionary(Function(l) l.LocationID)

    Dim cachedServiceTypesDic = ServiceType.Load(sqlConn, sqlTrans, Nothing).ToDictionary(Function(st) st.PrimaryKey)

    ' The caller must supply the inspection locations; they are not loaded here.
    If loadOptions.CachedInspectionLocations Is Nothing Then
      Throw New Exception("Cached Inspection Locations must contain the items to be loaded.")
    End If

    Dim cachedInspectionLocationsDic = loadOptions.CachedInspectionLocations.ToDictionary(Function(x) x.PrimaryKey)
    Dim InspectionQuestions = InspectionQuestion.Load(New InspectionQuestionLoadOptions() With {.IncludeDocuments = loadOptions.IncludeDocuments}, sqlConn, sqlTrans)
    Dim InspectionQuestionDictionary = InspectionQuestions.ToDictionary(Function(iq) iq.PrimaryKey)

    ' The filter table lives for both queries below, since both join against it, and is disposed
    ' when the Using ends, including on the early Return.
    Using filterTable = loadOptions.CreateAndPopulateFilterTable(sqlConn, sqlTrans)
      'Load InspectionAnswer data and populate cache.
      Dim loadBuilder = InspectionAnswer.GetLoadBuilder(cachedInspectionLocationsDic, InspectionQuestionDictionary)
      Dim str As New System.Text.StringBuilder(64)
      ' Without a filter table the join text stays empty, so the Replace calls change nothing and
      ' every row of the table is loaded.
      If loadOptions.WasFilterTableCreated Then
        str.AppendLine("INNER JOIN <FilterTable> ft ON t.<InspectionAnswerIDColumn> = ft.<InspectionAnswerIDColumn>")
      End If
      str.Replace("<FilterTable>", loadOptions.FilterTableName)
      str.Replace("<InspectionAnswerIDColumn>", InspectionAnswerIDDescriptor.DatabaseColumnName)

      loadBuilder.DatabaseTableJoinQuery = str.ToString()

      ' Loading is left open so that documents can be attached through AddFromDataBase before
      ' EndLoadEntities closes it below.
      loadBuilder.EndLoadData = False
      Dim InspectionAnswers = loadBuilder.Load(sqlConn, sqlTrans)

      If loadOptions.IncludeDocuments Then
        Dim cachedInspectionAnswersDic = InspectionAnswers.ToDictionary(Function(x) x.PrimaryKey)
        ' Reading Documents on each answer ensures m_Documents exists; without it the
        ' AddFromDataBase call below would hit Nothing.
        InspectionAnswers.ForEach(Function(x) x.Documents)
        ' Documents are bulk-loaded, joined either to the filter table or to the whole answer
        ' table. The results are pairs of answer ID and document, and pairs for answers outside
        ' this batch are dropped.
        Document.BulkLoad("InspectionAnswerDocument", InspectionAnswerIDDescriptor.DatabaseColumnName, If(loadOptions.WasFilterTableCreated, filterTable.FilterTableName, loadBuilder.DatabaseTable), InspectionAnswerIDDescriptor.DatabaseColumnName, sqlConn, sqlTrans).
                Where(Function(x) cachedInspectionAnswersDic.ContainsKey(x.Item1)).
                ForEach(Sub(x) cachedInspectionAnswersDic(x.Item1).m_Documents.AddFromDataBase(x.Item2))
      End If

      InspectionAnswers.EndLoadEntities
      ' This dictionary is built unconditionally, because the earlier one exists only when
      ' documents are included.
      Dim cachedInspectionAnswerDic = InspectionAnswers.ToDictionary(Function(x) x.PrimaryKey)

      loadBuilder = Nothing

      'Load defect creation excluded ServiceTypes
      Dim excludedServiceTypeLoader As New NewOnSiteSqlLoadBuilder(Of ServiceType)
      ' The ServiceType objects come from cachedServiceTypesDic rather than being built here, so
      ' this loader does not begin or end a load on them.
      excludedServiceTypeLoader.BeginLoadEntity = False
      excludedServiceTypeLoader.EndLoadEntity = False
      excludedServiceTypeLoader.SqlTable = INSPECTION_ANSWER_DEFECT_CREATION_EXCLUDED_SERVICE_TYPE_DATABASE_TABLE
      If loadOptions.WasFilterTableCreated Then
        Dim SQLStr As New System.Text.StringBuilder(64)
        SQLStr.AppendLine("INNER JOIN <FilterTable> ft ON t.<InspectionAnswerReferenceID> = ft.<InspectionAnswerIDColumn>")
        SQLStr.Replace("<FilterTable>", loadOptions.FilterTableName)
        SQLStr.Replace("<InspectionAnswerReferenceID>", InspectionAnswerServiceTypeInspectionAnswerIDColumn.DatabaseColumnName)
        SQLStr.Replace("<InspectionAnswerIDColumn>", InspectionAnswerIDDescriptor.DatabaseColumnName)
        excludedServiceTypeLoader.SqlTableJoinQuery = SQLStr.ToString()
      End If

      ' Each link row's service type ID is mapped to the cached ServiceType; an ID missing from
      ' the cache throws KeyNotFoundException.
      excludedServiceTypeLoader.SetBusinessEntityConstructorFunction(Of Guid)(InspectionAnswerServiceTypeServiceTypeIDColumn, Function(x) cachedServiceTypesDic(x))
      ' The answer ID column routes each service type into that answer's exclusions. TryGetValue
      ' skips rows for answers outside this batch, which matters when no filter table is joined.
      excludedServiceTypeLoader.AddColumn(Of ServiceType, Guid)(InspectionAnswerServiceTypeInspectionAnswerIDColumn, Sub(x, valueFromDatabase)
                                                                                                                      Dim affectedInspectionAnswer As InspectionAnswer = Nothing
                                                                                                                      If cachedInspectionAnswerDic.TryGetValue(valueFromDatabase, affectedInspectionAnswer) Then
                                                                                                                        affectedInspectionAnswer.DefectCreationExcludedServiceTypes.AddFromDataBase(x)
                                                                                                                      End If
                                                                                                                    End Sub)
      excludedServiceTypeLoader.Load(sqlConn, sqlTrans)
      excludedServiceTypeLoader = Nothing

      Return InspectionAnswers
    End Using
  End Function

#End Region

#Region "Load Builder"

  ''' <summary>
  ''' Most mappings write the backing fields directly, bypassing the setters, so no notifications or
  ''' Response side effects fire during load. Action is the one exception and goes through its
  ''' setter. The question and location lookups throw when an ID is missing.
  ''' </summary>
  Public Shared Function GetLoadBuilder(inspectionLocationDic As IDictionary(Of Guid, InspectionLocation), InspectionQuestionDictionary As IDictionary(Of Guid, InspectionQuestion)) As Foundation.SqlLoadBuilderWithContext(Of InspectionAnswer)
    Dim loadBuilder = InspectionAnswer.GetLoadBuilder3G(Of InspectionAnswer)()

    loadBuilder.DatabaseTable = INSPECTION_ANSWER_DATABASE_TABLE

    ' The entity factory fills the data key from the ID column, so PrimaryKey resolves to the
    ' stored ID rather than a new one.
    Dim entityFactory = loadBuilder.GetAndSetEntityFactory(Of Guid)(Function() New InspectionAnswer, True)
    entityFactory.AddDataKeyElement(InspectionAnswerIDDescriptor, Sub(dataKey, valueFromDatabase) dataKey.Element1 = valueFromDatabase)

    loadBuilder.AddColumn(Of Guid, InspectionAnswer)(InspectionAnswerIDDescriptor, Sub(i, ValueFromDatabase) i.m_InspectionAnswerID = ValueFromDatabase)
    loadBuilder.AddColumn(Of Guid, InspectionAnswer)(InspectionQuestionDescriptor, Sub(i, ValueFromDatabase) i.m_InspectionQuestion = InspectionQuestionDictionary(ValueFromDatabase))
    ' The integer is cast to the enum without a range check.
    loadBuilder.AddColumn(Of Integer, InspectionAnswer)(ResponseDescriptor, Sub(i, ValueFromDatabase) i.m_Response = CType(ValueFromDatabase, InspectionQuestionResponseEnum))
    loadBuilder.AddColumn(Of String, InspectionAnswer)(DetailDescriptor, Sub(i, ValueFromDatabase) i.m_Detail = ValueFromDatabase)
    loadBuilder.AddColumn(Of Integer, InspectionAnswer)(SequenceDescriptor, Sub(i, ValueFromDatabase) i.m_Sequence = ValueFromDatabase)
    loadBuilder.AddColumn(Of String, InspectionAnswer)(ActionDescriptor, Sub(i, valueFromDatabase) i.Action = valueFromDatabase)
    loadBuilder.AddColumn(Of Guid, InspectionAnswer)(InspectionLocationDescriptor, Sub(i, valueFromDatabase) i.m_InspectionLocation = inspectionLocationDic(valueFromDatabase))

    Return loadBuilder.GetSelf
  End Function

#End Region

#Region "Save Functions"

  Protected Overrides Function GetSaveBuilder() As SqlBuilder
    Dim saveBuilder As SqlBuilder = MyBase.GetSaveBuilder()
    ' The column marked as primary key comes from PrimaryKey. InspectionQuestion and
    ' InspectionLocation must both be set, or reading their PrimaryKey fails.
    saveBuilder.AddColumn(InspectionAnswerIDDescriptor, Me.PrimaryKey).IsPrimaryKeyColumn = True
    saveBuilder.AddColumn(InspectionQuestionDescriptor, Me.InspectionQuestion.PrimaryKey)
    saveBuilder.AddColumn(ResponseDescriptor, Me.Response)
    saveBuilder.AddColumn(DetailDescriptor, Me.Detail)
    saveBuilder.AddColumn(SequenceDescriptor, Me.Sequence)
    saveBuilder.AddColumn(ActionDescriptor, Me.Action)
    saveBuilder.AddColumn(InspectionLocationDescriptor, Me.InspectionLocation.PrimaryKey)

    ' Only a pending insert gets a sync log entry from here. It is added as a pre-save function so
    ' it runs on the same connection and transaction before the row is written.
    If MyBase.PersistenceState = PersistenceStateEnum.InsertPending Then
      saveBuilder.AddPreSaveFunction(Function(sqlConn As SqlConnection, sqlTrans As SqlTransaction) As Integer
                                       Return OfflineSyncLog.Insert(Me, OfflineSyncLog.ActionEnum.Insert, sqlConn, sqlTrans)
                                     End Function)
    End If

    Return saveBuilder.GetSelf
  End Function

  ''' <summary>
  ''' The returned count adds up rows from the base, documents, and each exclusion change, including
  ''' the sync log rows written alongside them.
  ''' </summary>
  Protected Overrides Function SaveDependencies(sqlConn As SqlConnection, Optional sqlTrans As SqlTransaction = Nothing) As Integer
    Dim count = 0
    count = MyBase.SaveDependencies(sqlConn, sqlTrans)

    ' Documents are saved only if their collection was ever created, so saving never forces them
    ' to load.
    If Not Me.m_Documents Is Nothing Then
      count += Document.Save(Me, sqlConn, sqlTrans)
    End If

    count += Me.DefectCreationExcludedServiceTypes.InsertBucket.Sum(Function(x) SaveCreatedServiceTypeReference(x, sqlConn, sqlTrans))

    count += Me.DefectCreationExcludedServiceTypes.DeleteBucket.Sum(Function(x) SaveDeletedServiceTypeReference(x, sqlConn, sqlTrans))

    Return count
  End Function

  ''' <summary>
  ''' Each newly added exclusion writes a link row plus an offline sync Insert entry keyed by answer
  ''' ID and service type ID.
  ''' </summary>
  Private Function SaveCreatedServiceTypeReference(serviceType As ServiceType, sqlConn As SqlConnection, Optional sqlTrans As SqlTransaction = Nothing) As Integer
    Dim result = 0

    result += DataHelperModule.SaveCreatedReference(INSPECTION_ANSWER_DEFECT_CREATION_EXCLUDED_SERVICE_TYPE_DATABASE_TABLE, InspectionAnswerServiceTypeInspectionAnswerIDColumn.DatabaseColumnName, Me.PrimaryKey,
                                                      InspectionAnswerServiceTypeServiceTypeIDColumn.DatabaseColumnName, serviceType.PrimaryKey, sqlConn, sqlTrans)
    result += OfflineSyncLog.InsertInspectionAnswerServiceTypeDefectExclusion(Me.PrimaryKey, serviceType.PrimaryKey, OfflineSyncLog.ActionEnum.Insert, sqlConn, sqlTrans)

    Return result

  End Function

  ''' <summary>
  ''' Mirror of the insert case: removes the link row and logs a Delete entry for the same pair.
  ''' </summary>
  Private Function SaveDeletedServiceTypeReference(serviceType As ServiceType, sqlConn As SqlConnection, Optional sqlTrans As SqlTransaction = Nothing) As Integer
    Dim result = 0
    result += DataHelperModule.SaveDeletedReference(INSPECTION_ANSWER_DEFECT_CREATION_EXCLUDED_SERVICE_TYPE_DATABASE_TABLE, InspectionAnswerServiceTypeInspectionAnswerIDColumn.DatabaseColumnName, Me.PrimaryKey,
                                                     InspectionAnswerServiceTypeServiceTypeIDColumn.DatabaseColumnName, serviceType.PrimaryKey, sqlConn, sqlTrans)
    result += OfflineSyncLog.InsertInspectionAnswerServiceTypeDefectExclusion(Me.PrimaryKey, serviceType.PrimaryKey, OfflineSyncLog.ActionEnum.Delete, sqlConn, sqlTrans)

    Return result
  End Function

  ''' <summary>
  ''' The child collections are handled before the base entity; documents are skipped if they were
  ''' never instantiated.
  ''' </summary>
  Protected Overrides Sub CancelSaveEntityInternal()
    If Not Me.m_Documents Is Nothing Then
      Me.Documents.CancelSaveEntities()
    End If
    Me.DefectCreationExcludedServiceTypes.CancelSaveEntities()
    MyBase.CancelSaveEntityInternal()
  End Sub

  Protected Overrides Sub BeginSaveEntityInternal()
    ' After the base step, Action and Detail are trimmed in their fields directly, so no
    ' notification or validation fires. Example: "  leak  " is saved as "leak".
    MyBase.BeginSaveEntityInternal()

    If m_Action IsNot Nothing Then
      m_Action = m_Action.Trim
    End If

    If m_Detail IsNot Nothing Then
      m_Detail = m_Detail.Trim
    End If

  End Sub

  Protected Overrides Sub EndSaveEntityInternal()
    ' As with cancel, documents are ended only when instantiated, and the exclusions always are.
    If Not Me.m_Documents Is Nothing Then
      Me.Documents.EndSaveEntities()
    End If
    Me.DefectCreationExcludedServiceTypes.EndSaveEntities()
    MyBase.EndSaveEntityInternal()
  End Sub

  Protected Overrides Sub EndLoadEntityInternal()
    If Not Me.m_Documents Is Nothing Then
      Me.Documents.EndLoadEntities()
    End If
    Me.DefectCreationExcludedServiceTypes.EndLoadEntities()
    MyBase.EndLoadEntityInternal()
  End Sub

  ''' <summary>
  ''' Documents are loaded through the caller's connection and transaction even if never read, then
  ''' all removed and saved, so their references go before the answer row itself is deleted by the
  ''' base.
  ''' </summary>
  Protected Overrides Function SaveDeleted(sqlConn As SqlConnection, Optional sqlTrans As SqlTransaction = Nothing) As Integer
    Dim success As Integer = 0
    Me.EnsureDocumentsAreLateLoaded(sqlConn, sqlTrans)
    Me.Documents.RemoveAll()
    success += Document.Save(Me, sqlConn, sqlTrans)
    Return success + MyBase.SaveDeleted(sqlConn, sqlTrans)
  End Function

#End Region

  Protected Overrides Function IsBusinessRuleCompliant(permissionAssister As PermissionAssister) As Boolean
    If Not MyBase.IsBusinessRuleCompliant(permissionAssister) Then
      Return False
    End If

    ' Updates are refused once the inspection is complete, or when the inspection belongs to a
    ' user other than the one logged in; other request types rely only on the base rules.
    If permissionAssister.PermissionRequest = PermissionRequestEnum.Update Then
      If Me.InspectionLocation.Inspection.Complete Then
        Return False
      End If
      If Not Me.InspectionLocation.Inspection.User.UserID = User.CurrentlyLoggedInUser.UserID Then
        Return False
      End If
    End If

    Return True
  End Function

#Region "Document"

  ''' <summary>
  ''' Adds no rules beyond its base class.
  ''' </summary>
  Private Class InspectionAnswerDocumentPermissionAssister
    Inherits IDocumentContainer.DocumentPermissionAssister

    Public Overrides Function IsBusinessRuleCompliant(permissionAssister As Foundation.PermissionAssister) As Boolean
      If Not MyBase.IsBusinessRuleCompliant(permissionAssister) Then
        Return False
      End If

      Return True
    End Function
  End Class

  ''' <summary>
  ''' Stays Nothing until late-loaded or touched, which lets save, cancel and end-load skip
  ''' documents that were never read.
  ''' </summary>
  Private m_Documents As DocumentCollection
  Public Shared ReadOnly DocumentsDescriptor As BusinessEntityPropertyDescriptor

  <BusinessEntityPropertyDescriptor>
  Public ReadOnly Property Documents As DocumentCollection_Base Implements IDocumentContainer.Documents
    Get
      If m_Documents Is Nothing Then
        ' The late load runs without a caller connection, so the helper is given the default
        ' connection from Connectivity.
        Me.EnsureDocumentsAreLateLoaded()
      End If
      Return m_Documents
    End Get
  End Property

  Public ReadOnly Property DocumentContainerDescription As String Implements IDocumentContainer.DocumentContainerDescription
    Get
      ' Example result: "Documents for InspectionAnswer [" followed by the inspection name and
      ' "]". GetType.Name reports the runtime type.
      Return $"Documents for {Me.GetType.Name} [{Me.DocumentContainerId}]"
    End Get
  End Property

  Public ReadOnly Property DocumentContainerId As String Implements IDocumentContainer.DocumentContainerId
    Get
      ' The ID is the inspection's name, not this answer's key, so every answer in one inspection
      ' shares it.
      Return Me.InspectionLocation.Inspection.Name
    End Get
  End Property

  Public ReadOnly Property DocumentContainerPrimaryKeyName As String Implements IDocumentContainer.DocumentContainerPrimaryKeyName
    Get
      Return InspectionAnswer.InspectionAnswerIDDescriptor.DatabaseColumnName
    End Get
  End Property

  Public ReadOnly Property DocumentContainerPrefix As String Implements IDocumentContainer.DocumentContainerPrefix
    Get
      ' The documents live in the job's directory, so the job's prefix applies.
      Return Me.InspectionLocation.Inspection.Job.DocumentContainerPrefix
    End Get
  End Property

  Public ReadOnly Property DocumentReferenceTable As String Implements IDocumentContainer.DocumentReferenceTable
    Get
      ' This must match the table name passed to Document.BulkLoad in Load, since both read the
      ' same references.
      Return ("InspectionAnswerDocument")
    End Get
  End Property

  Public Function GetDocumentDirectory() As String Implements IDocumentContainer.GetDocumentDirectory
    ' Documents are stored in the job's directory, consistent with the job prefix used above.
    Return Me.InspectionLocation.Inspection.Job.GetDocumentDirectory()
  End Function

  Public Function IsDocumentsInstantiated() As Boolean Implements IDocumentContainer.IsDocumentsInstantiated
    Return (Me.m_Documents IsNot Nothing)
  End Function

  Public Function CanToggleIsSynchronisedWithClientPortal() As Boolean Implements IDocumentContainer.CanToggleIsSynchronisedWithClientPortal
    ' Answers never allow this toggle.
    Return False
  End Function

  Public Function GetPermissionAssister() As IDocumentContainer.DocumentPermissionAssister Implements IDocumentContainer.GetPermissionAssister
    Return New InspectionAnswerDocumentPermissionAssister
  End Function

  Public Sub EnsureDocumentsAreLateLoaded(Optional sqlConn As SqlConnection = Nothing, Optional sqlTrans As SqlTransaction = Nothing) Implements IDocumentContainer.EnsureDocumentsAreLateLoaded
    ' The helper receives a loader callback, the backing field, a factory for an empty collection,
    ' the descriptor and a default connection. An explicit sqlConn and sqlTrans let SaveDeleted
    ' load inside its own transaction.
    LateLoadHelper.EnsureCollectionIsLateLoaded(Of Document, DocumentCollection, DocumentCollection)(Me, Function(conn, trans, token) Document.Load(Me, conn, trans, Nothing), m_Documents, Function() New DocumentCollection(Me), DocumentsDescriptor, Connectivity.GetConnection(), sqlConn, sqlTrans)
  End Sub

#End Region

End Class
End Namespace
