' Holds one question that belongs to a service: its text, its display order, an optional linked
' document template, an optional parent question, and the regions it applies to, which are kept in
' a separate reference table. Loading through GetLoadBuilder fills the plain columns and keeps
' only the IDs of the template and the parent. The template and the regions are fetched on first
' access, and the parent is found in the owning service's Questions list. Saving writes the parent
' first (SaveAntecedences), then this row (GetSaveBuilder), then the region reference deletes and
' inserts (SaveDependencies). Deleting removes answers, region links and child questions before
' the question's own row.
Imports FenvoRix.Foundation

Public Class ServiceQuestion
    Inherits OnSiteBusinessEntityBaseWithSavePattern
    Implements IPrimaryKey(Of Guid)

    Public Shared ReadOnly QuestionIDDescriptor As BusinessEntityPropertyDescriptor
    ''' <summary>
    ''' Stays Nothing until PrimaryKey is first read; from then on it holds the key that is used for
    ''' every data key, save and reference row.
    ''' </summary>
    Private m_QuestionID As Guid?

    Public Shared ReadOnly QuestionDescriptor As BusinessEntityPropertyDescriptor
    ''' <summary>
    ''' Starts as an empty string rather than Nothing, so a new question reads "" until it is
    ''' assigned.
    ''' </summary>
    Private m_Question As String = String.Empty

    Public Shared ReadOnly SequenceDescriptor As BusinessEntityPropertyDescriptor
    ''' <summary>
    ''' New questions start at 1; loaded questions are overwritten from the Sequence column.
    ''' </summary>
    Private m_Sequence As Integer = 1

    Public Shared ReadOnly ServiceDescriptor As BusinessEntityPropertyDescriptor
    ''' <summary>
    ''' Has no public setter; inside this class it is assigned only by GetNewServiceQuestion, Clone
    ''' and the ServiceID column of GetLoadBuilder. ParentQuestion, GetChildQuestions and
    ''' GetSaveBuilder all dereference it.
    ''' </summary>
    Private m_Service As Service

    Public Shared ReadOnly LinkedDocumentTemplateDescriptor As BusinessEntityPropertyDescriptor
    ''' <summary>
    ''' The object and the ID work as a pair: the ID is a pending value from loading or Clone, and
    ''' once the late load has run the ID is cleared and the object field is the only source.
    ''' </summary>
    Private m_LinkedDocumentTemplate As DocumentTemplate
    Private m_LinkedDocumentTemplateID As Guid?

    ''' <summary>
    ''' Remains Nothing until EnsureRegionsAreLateLoaded runs, which is why the save and cancel
    ''' methods check it before touching region references.
    ''' </summary>
    Private m_QuestionRegions As BusinessEntityReferenceCollection(Of Region)
    Public Shared ReadOnly QuestionRegionsDescriptor As BusinessEntityPropertyDescriptor

    Private m_ParentQuestion As ServiceQuestion
    ''' <summary>
    ''' A pending parent key from loading, resolved lazily against the owning service's questions
    ''' and then cleared.
    ''' </summary>
    Private m_ParentQuestionID As Guid?
    Public Shared ReadOnly ParentQuestionDescriptor As BusinessEntityPropertyDescriptor


    Public Shared ReadOnly LinkedDocumentTemplateDisplayStringDescriptor As BusinessEntityPropertyDescriptor
    Public Shared ReadOnly AssignedRegionsDisplayStringDescriptor As BusinessEntityPropertyDescriptor

    Public Const SERVICE_QUESTION_DATABASE_TABLE As String = "ServiceQuestion"
    Public Const SERVICE_QUESTION_REGION_DATABASE_TABLE As String = "ServiceQuestionRegion"
    ''' <summary>
    ''' Column descriptors of the ServiceQuestionRegion reference table, used by the region filter
    ''' load builder to match the question and to map each row to a Region.
    ''' </summary>
    Public Shared ReadOnly RegionReferenceQuestionIDDescriptor As BusinessEntityPropertyDescriptor

    Public Shared ReadOnly RegionReferenceRegionIDDescriptor As BusinessEntityPropertyDescriptor

    ' Required for DB Load
    Private Sub New()

    End Sub

#Region "Properties"

    ''' <summary>
    ''' Builds a single-element Guid key from PrimaryKey, so reading it here generates the
    ''' question's Guid if none was set yet.
    ''' </summary>
    Protected Overrides Function GetNewDataKey() As DataKey
        Dim dataKey As New DataKey(Of Guid)()
        dataKey.Element1 = dataKey.GetNewElement(QuestionIDDescriptor, PrimaryKey)
        Return dataKey
    End Function

    ''' <summary>
    ''' A loaded entity takes its key from the initialised data key; a new one gets Guid.NewGuid().
    ''' The result is cached, so a new question that first reads G keeps returning G in every later
    ''' data key and save.
    ''' </summary>
    <BusinessEntityPropertyDescriptor(SqlDbType.UniqueIdentifier)>
    Public ReadOnly Property PrimaryKey As Guid Implements IPrimaryKey(Of Guid).PrimaryKey
        <DebuggerStepThrough>
        Get
            If Not m_QuestionID.HasValue Then
                m_QuestionID = If(IsDataKeyInitialised(), GetDataKey(Of Guid)().Element1.Value, Guid.NewGuid())
            End If

            Return m_QuestionID.Value
        End Get
    End Property


    <BusinessEntityPropertyDescriptor(SqlDbType.NVarChar, MaxLength:=200)>
    Public Property Question As String
        <DebuggerStepThrough>
        Get
            Return m_Question
        End Get
        Set(value As String)

            ' Non-empty input is trimmed; Nothing and "" pass through untouched, so assigning
            ' Nothing stores Nothing even though the field started as "". For example "  Age? "
            ' becomes "Age?".
            If Not String.IsNullOrEmpty(value)
                value = value.Trim()
            End If

            ' The comparison happens after trimming, so setting "Age? " on a question already
            ' holding "Age?" returns without raising any change events.
            If String.Equals(value, m_Question) Then
                Return
            End If

            OnPropertyChanging()
            m_Question = value
            ' The value is already stored when ValidateStringProperty checks it against the
            ' descriptor (NVarChar, max length 200); the changed notification follows the
            ' validation.
            ValidateStringProperty(QuestionDescriptor, m_Question)
            OnPropertyChanged(QuestionDescriptor)
        End Set
    End Property


    <BusinessEntityPropertyDescriptor(SqlDbType.Int)>
    Public Property Sequence As Integer
        <DebuggerStepThrough>
        Get
            Return m_Sequence
        End Get
        Set(value As Integer)
            ' An equal value returns early, so no changing or changed events are raised.
            If Object.Equals(value, m_Sequence) Then
                Return
            End If

            OnPropertyChanging()
            m_Sequence = value
            OnPropertyChanged(SequenceDescriptor)
        End Set
    End Property

    ''' <summary>
    ''' Read-only here; the ServiceID column is written from Service.PrimaryKey in GetSaveBuilder
    ''' and read back through the service dictionary in GetLoadBuilder.
    ''' </summary>
    <BusinessEntityPropertyDescriptor(SqlDbType.UniqueIdentifier, DatabaseColumnName:="ServiceID")>
    Public ReadOnly Property Service As Service
        Get
            Return m_Service
        End Get
    End Property


    <BusinessEntityPropertyDescriptor(SqlDbType.UniqueIdentifier, DatabaseColumnName:="LinkedDocumentTemplateID", IsNullable:=True)>
    Public Property LinkedDocumentTemplate As DocumentTemplate
        Get
            ' Late loading happens before the read, so a question loaded with only a template ID
            ' returns the template rather than Nothing.
            EnsureLinkedTemplateIsLateLoaded()
            Return m_LinkedDocumentTemplate
        End Get
        Set(value As DocumentTemplate)
            ' Late loading before the comparison makes the setter compare against the stored
            ' template, not against Nothing while only an ID is pending.
            EnsureLinkedTemplateIsLateLoaded()

            If Not IDataKeySupport.Equivalent(m_LinkedDocumentTemplate, value) Then
                m_LinkedDocumentTemplate = value
                OnPropertyChanged(LinkedDocumentTemplateDescriptor)
                ' The display string is derived from the template, so its change is raised as
                ' well.
                OnPropertyChanged(LinkedDocumentTemplateDisplayStringDescriptor)
            End If
        End Set
    End Property

    ''' <summary>
    ''' Does nothing once the pending ID is Nothing. Otherwise it gives LateLoadHelper a loader that
    ''' calls DocumentTemplate.Load with that ID, together with the field, the descriptor,
    ''' Connectivity.GetConnection and any caller connection and transaction, and then clears the ID
    ''' so later calls are no-ops.
    ''' </summary>
    Private Sub EnsureLinkedTemplateIsLateLoaded(Optional sqlConn As SqlClient.SqlConnection = Nothing _
                                                 , Optional sqlTrans As SqlClient.SqlTransaction = Nothing)
        If m_LinkedDocumentTemplateID.HasValue Then
            LateLoadHelper.EnsureObjectIsLateLoaded(Me _
                                                    , Function(ByVal sqlCon As SqlClient.SqlConnection _
                                                               , ByVal sqlTran As SqlClient.SqlTransaction _
                                                               , ByVal token As System.Threading.CancellationToken)

                                                          Return DocumentTemplate.Load(m_LinkedDocumentTemplateID.Value _
                                                                                       , sqlCon _
                                                                                       )
                                                      End Function _
                                                    , m_LinkedDocumentTemplate _
                                                    , LinkedDocumentTemplateDescriptor _
                                                    , Connectivity.GetConnection _
                                                    , sqlConn _
                                                    , sqlTrans _
                                                    )

            'Set m_LinkedTemplateID to Nothing so that we don't attempt to lateload again in future
            m_LinkedDocumentTemplateID = Nothing

        End If
    End Sub
    <BusinessEntityPropertyDescriptor()>
    Public ReadOnly Property QuestionRegions As BusinessEntityReferenceCollection(Of Region)
        Get
            ' Every read goes through the late-load check, so the first access may query the
            ' database.
            EnsureRegionsAreLateLoaded()
            Return m_QuestionRegions
        End Get
    End Property

    <BusinessEntityPropertyDescriptor(SqlDbType.UniqueIdentifier, DatabaseColumnName:="ParentQuestionID", IsNullable:=True)>
    Public Property ParentQuestion As ServiceQuestion
        Get
            ' Runs only while nothing is cached; with neither a cached parent nor a pending ID the
            ' getter returns Nothing.
            If (m_ParentQuestion Is Nothing) Then
                If Not m_ParentQuestionID.HasValue Then Return Nothing

                ' Matches on PrimaryKey among the owning service's questions, so m_Service must be
                ' set. The ID is cleared even when nothing matches, so a missing parent is not
                ' searched for again and reads as Nothing from then on.
                m_ParentQuestion = Me.Service.Questions.Where(Function(q) q.PrimaryKey = m_ParentQuestionID.Value).FirstOrDefault
                m_ParentQuestionID = Nothing
            End If
            Return m_ParentQuestion
        End Get
        Set(value As ServiceQuestion)
            ' Reading ParentQuestion rather than the field resolves any pending ID first, so an
            ' assignment that equals the stored parent raises no event.
            If IDataKeySupport.Equivalent(ParentQuestion, value) Then
                Return
            End If
            m_ParentQuestion = value
            OnPropertyChanged(ParentQuestionDescriptor)
        End Set
    End Property

    ''' <summary>
    ''' Return LinkDocumentTemplate.Description as string 
    ''' </summary>
    ''' <returns></returns>
    <BusinessEntityPropertyDescriptor()>
    Public ReadOnly Property LinkedDocumentTemplateDisplayString As String
        Get
            ' Returns Nothing when no template is linked; the second read does not reload, because
            ' the first read cleared the pending ID.
            If LinkedDocumentTemplate IsNot Nothing Then
                Return LinkedDocumentTemplate.Description
            End If

            Return Nothing
        End Get
    End Property

    ''' <summary>
    ''' Return the descriptions of the assigned regions as a delimited string
    ''' </summary>
    ''' <returns></returns>
    <BusinessEntityPropertyDescriptor()>
    Public ReadOnly Property AssignedRegionsDisplayString As String
        Get
            ' Regions described "North" and "East" give "North, East"; no regions give an empty
            ' string. Reading QuestionRegions may trigger the region late load.
            Const DISPLAY_STRING_DELIMITER = ", "
            Return String.Join(DISPLAY_STRING_DELIMITER, Me.QuestionRegions.Select(Function(r) r.Description))
        End Get
    End Property
#End Region


#Region "Static Methods"

    ''' <summary>
    ''' Sets only the owning service; the new question is not added to service.Questions here.
    ''' </summary>
    Public Shared Function GetNewServiceQuestion(service As Service) As ServiceQuestion
        Dim serviceQuestion As New ServiceQuestion()
        serviceQuestion.m_Service = service

        Return serviceQuestion
    End Function

    ''' <summary>
    ''' Natural Association - Service of ServiceQuestion is a component of Service
    ''' </summary>
    ''' <param name="serviceQuestion"></param>
    ''' <param name="destinationService"></param>
    ''' <returns></returns>
    Public Shared Function Clone(serviceQuestion As ServiceQuestion, destinationService As Service, Optional parentQuestion As ServiceQuestion = Nothing) As ServiceQuestion
        ' The clone gets no primary key of its own from the source, so it receives a new Guid on
        ' first PrimaryKey read. It is not added to destinationService.Questions here.
        Dim clonedServiceQuestion As New ServiceQuestion

        ' A template that was never loaded is copied as its pending ID, so the clone loads it on
        ' its own first access instead of forcing a load on the source.
        If serviceQuestion.m_LinkedDocumentTemplate Is Nothing Then
            clonedServiceQuestion.m_LinkedDocumentTemplateID = serviceQuestion.m_LinkedDocumentTemplateID
        Else
            clonedServiceQuestion.m_LinkedDocumentTemplate = serviceQuestion.m_LinkedDocumentTemplate
        End If

        ' ParentQuestion reads Service when set only if a parent ID is pending, which a new clone
        ' never has, so it can be assigned before m_Service.
        clonedServiceQuestion.ParentQuestion = parentQuestion

        ' Goes through the public setters, so the copied text is trimmed and validated as if it
        ' were typed in.
        clonedServiceQuestion.Sequence = serviceQuestion.Sequence

        clonedServiceQuestion.Question = serviceQuestion.Question
        ' Reading QuestionRegions on the source loads its regions if needed; adding them to the
        ' clone's collection lets SaveDependencies write them later as new reference rows.
        clonedServiceQuestion.QuestionRegions.AddRange(serviceQuestion.QuestionRegions)

        clonedServiceQuestion.m_Service = destinationService

        Return clonedServiceQuestion
    End Function

#End Region

#Region "Service-contextual methods"
    ''' <summary>
    ''' Scans the owning service's questions for those whose ParentQuestion is this exact instance
    ''' (reference identity). Reading each question's ParentQuestion resolves its pending parent ID.
    ''' The query is lazy and is re-evaluated each time it is enumerated.
    ''' </summary>
    Public Function GetChildQuestions() As IEnumerable(Of ServiceQuestion)
        Return Service.Questions.Where(Function(q) q.ParentQuestion Is Me)
    End Function
    Public Function HasChildQuestions() As Boolean
        ' Any stops at the first child found.
        Return GetChildQuestions().Any()
    End Function


#End Region

#Region "Save Methods"
    Protected Overrides Sub CancelSaveEntityInternal()
        ' Returns without doing anything when no save is in progress.
        If IsSaving = False Then Return

        MyBase.CancelSaveEntityInternal()

        ' Regions that were never loaded had nothing queued, so only a loaded collection has its
        ' inserts and deletes cancelled.
        If (m_QuestionRegions IsNot Nothing) Then
            m_QuestionRegions.CancelSaveEntities()
            m_QuestionRegions.CancelSaveDeletedEntities()
        End If
    End Sub
    Protected Overrides Sub EndSaveEntityInternal()
        If IsSaving = False Then Return

        MyBase.EndSaveEntityInternal()

        ' Mirrors the cancel path: the region collection's pending inserts and deletes are
        ' finalised only when the collection was loaded.
        If (m_QuestionRegions IsNot Nothing) Then
            m_QuestionRegions.EndSaveEntities()
            m_QuestionRegions.EndSaveDeletedEntities()
        End If
    End Sub

    Protected Overrides ReadOnly Property DatabaseTableName As String
        Get
            Return SERVICE_QUESTION_DATABASE_TABLE
        End Get
    End Property

#End Region

#Region "DB Load"
    ''' <summary>
    ''' Delete Question-Parent Region reference
    ''' </summary>
    ''' <param name="serviceQuestion">Service Question to delete references for</param>
    ''' <param name="sqlConn">SQL Connection</param>
    ''' <param name="sqlTrans">SQL Transaction</param>
    ''' <returns>number of rows affected in database</returns>
    Public Shared Function DeleteQuestionRegionReferencesByServiceQuestion(ByVal serviceQuestion As ServiceQuestion _
                                                                           , ByVal sqlConn As SqlClient.SqlConnection _
                                                                           , ByVal sqlTrans As SqlClient.SqlTransaction) As Integer


        Dim rowsDeleted As Integer = 0

        ' Uses QuestionIDDescriptor's column name both as the column and as the parameter name.
        ' This removes every region link of the question in one statement on the caller's
        ' connection and transaction, and returns the number of deleted rows.
        Dim sqlCmdText = String.Format("DELETE FROM {0} WHERE {1} = @{1}", SERVICE_QUESTION_REGION_DATABASE_TABLE, QuestionIDDescriptor.DatabaseColumnName)
        Using sqlCmd As New SqlClient.SqlCommand(sqlCmdText _
                                                 , sqlConn _
                                                 , sqlTrans
                                                 )
            sqlCmd.Parameters.AddDescriptor(ServiceQuestion.QuestionIDDescriptor).Value = serviceQuestion.PrimaryKey
            rowsDeleted += sqlCmd.ExecuteNonQuery()
        End Using

        Return rowsDeleted
    End Function

    ''' <summary>
    ''' serviceDict must contain every ServiceID found in the loaded rows; a missing key makes the
    ''' dictionary indexer throw KeyNotFoundException during the load.
    ''' </summary>
    Public Shared Function GetLoadBuilder(ByVal serviceDict As IDictionary(Of Guid, Service)) As SqlLoadBuilderWithContext(Of ServiceQuestion)
        Dim sqlLoadBuilder As SqlLoadBuilderWithContext(Of ServiceQuestion) = GetLoadBuilder3G(Of ServiceQuestion)()
        sqlLoadBuilder.DatabaseTable = SERVICE_QUESTION_DATABASE_TABLE

        ' The factory uses the private constructor, and the QuestionID column becomes Element1 of
        ' the data key, which PrimaryKey reads later.
        sqlLoadBuilder.GetAndSetEntityFactory(Function() New ServiceQuestion()) _
                                             .AddDataKeyElement(QuestionIDDescriptor _
                                                                , Sub(dataKey, valueFromDatabase)
                                                                      dataKey.Element1 = valueFromDatabase
                                                                  End Sub)

        ' The loaded text goes through the public setter, so trimming and validation also apply to
        ' stored values.
        sqlLoadBuilder.AddColumn(Of String)(QuestionDescriptor _
                                            , Sub(sq, valueFromDatabase) _
                                                  sq.Question = valueFromDatabase)

        sqlLoadBuilder.AddColumn(Of Integer)(SequenceDescriptor _
                                            , Sub(sq, valueFromDatabase) _
                                                  sq.Sequence = valueFromDatabase)

        ' Only the template ID is kept; the template itself is loaded on first access to
        ' LinkedDocumentTemplate.
        sqlLoadBuilder.AddColumn(Of Guid?)(LinkedDocumentTemplateDescriptor _
                                                , Sub(sq, valueFromDatabase) _
                                                      sq.m_LinkedDocumentTemplateID = valueFromDatabase)

        sqlLoadBuilder.AddColumn(Of Guid)(ServiceQuestion.ServiceDescriptor _
                                          , Sub(sq, valueFromDatabase)
                                                ' Each loaded question is registered in its
                                                ' service's Questions. ParentQuestion and
                                                ' GetChildQuestions search that list.
                                                sq.m_Service = serviceDict(valueFromDatabase)
                                                sq.m_Service.Questions.AddFromDataBase(sq)
                                            End Sub)

        ' Keeping only the parent ID lets a child row be read before its parent row; the link is
        ' resolved later against the service's questions.
        sqlLoadBuilder.AddColumn(Of Guid?)(ServiceQuestion.ParentQuestionDescriptor _
                                          , Sub(sq, valueFromDatabase) _
                                                sq.m_ParentQuestionID = valueFromDatabase)

        Return sqlLoadBuilder.Self()
    End Function

    ''' <summary>
    ''' Builds the SQL used to save this Service Question
    ''' </summary>
    Protected Overrides Function GetSaveBuilder() As SqlBuilder
        ' Column values are taken from the properties at build time, except the template, whose
        ' value comes from a deferred function.
        Dim sqlBuilder As SqlBuilder = MyBase.GetSaveBuilder()
        sqlBuilder.AddColumn(QuestionIDDescriptor, PrimaryKey).IsPrimaryKeyColumn = True
        sqlBuilder.AddColumn(QuestionDescriptor, Question)
        sqlBuilder.AddColumn(SequenceDescriptor, Sequence)
        ' Service must be set; with no service this line throws a NullReferenceException.
        sqlBuilder.AddColumn(ServiceDescriptor, Service.PrimaryKey)
        ' Reading LinkedDocumentTemplate performs the late load first. With no template and no ID
        ' the value is Guid.Empty, and SaveGuidEmptyAsNull stores that as NULL.
        sqlBuilder.AddColumn(Of Guid)(LinkedDocumentTemplateDescriptor, Function() If(LinkedDocumentTemplate Is Nothing, m_LinkedDocumentTemplateID.GetValueOrDefault(Guid.Empty), LinkedDocumentTemplate.PrimaryKey)).SaveGuidEmptyAsNull = True
        ' Reading ParentQuestion resolves a pending parent ID; a question without a parent writes
        ' NULL.
        sqlBuilder.AddColumn(ServiceQuestion.ParentQuestionDescriptor, If(ParentQuestion Is Nothing, (Guid.Empty), ParentQuestion.PrimaryKey)).SaveGuidEmptyAsNull = True
        Return sqlBuilder.Self()
    End Function

    ''' <summary>
    ''' Deletes dependencies for this Service Question 
    ''' </summary>
    ''' <param name="sqlConn"></param>
    ''' <param name="sqlTrans"></param>
    ''' <returns></returns>
    Protected Overrides Function SaveDeleted(ByVal sqlConn As SqlClient.SqlConnection, Optional ByVal sqlTrans As SqlClient.SqlTransaction = Nothing) As Integer
        ' Answers and region links go first, then child questions still in the service list and
        ' those already in the service's delete bucket, and the question's own row goes last, so
        ' rows that refer to it are removed before it. Each child's SaveDeleted does the same, so
        ' grandchildren are covered. The result is the sum of affected rows.
        Return 0 + QuestionAnswer.DeleteQuestionAnswerReferencesByServiceQuestion(Me, sqlConn, sqlTrans) _
               + DeleteQuestionRegionReferencesByServiceQuestion(Me, sqlConn, sqlTrans) _
               + Me.GetChildQuestions().Sum(Function(x) x.SaveDeleted(sqlConn, sqlTrans)) _
               + Me.Service.Questions.DeleteBucket.Where(Function(x) x.ParentQuestion Is Me).Sum(Function(x) x.SaveDeleted(sqlConn, sqlTrans)) _
               + MyBase.SaveDeleted(sqlConn, sqlTrans)
    End Function


    ''' <summary>
    ''' Checks if this question has been answered or if any child questions have been answered
    ''' </summary>
    ''' <returns>True if question has been answered; False otherwise</returns>
    Public Function HasBeenAnswered() As Boolean
        ' Opens its own connection outside any transaction, and the Using block disposes it after
        ' the check.
        Using sqlConn = Connectivity.GetSqlConnection()
            sqlConn.Open()

            'Check if this Service Question or any child questions have been answered
            Return QuestionAnswer.HasServiceQuestionBeenAnswered(Me, sqlConn, Nothing)

        End Using
    End Function

    ''' <summary>
    ''' Determines whether or not a question falls within the parameter region.
    ''' If any of the ancestor classes fall within the parameter region, it too is considered relevant
    ''' </summary>
    ''' <param name="regionToCheck">The region to evaluate against</param>
    ''' <returns>Whether a question falls within its parent's Regional scope</returns>
    Public Function IsQuestionRelevantToRegion(ByVal regionToCheck As Region) As Boolean
        'If there are no regions listed on a question, it applies to all
        If QuestionRegions.IsNullOrEmpty() Then Return True

        'If the region or question is All Region, allow it
        If regionToCheck.IsAnyRegion Or regionToCheck.IsAllRegions Then Return True

        'Get all possible regions to check against; the given and all of their parent regions
        Dim regionHierarchy = Region.GetParentRegionsAndSelf(regionToCheck)

        'Check if any of the traversed regions is in the list of regions that the question is bound to
        If Me.QuestionRegions.Select(Function(qr) qr.PrimaryKey).Intersect(regionHierarchy.Select(Function(r) r.PrimaryKey)).Any Then Return True

        'If the question IS a parent question, check if any children are attributed to the current region
        If Me.ParentQuestion Is Nothing AndAlso Me.GetChildQuestions().Any(Function(cq) cq.IsQuestionRelevantToRegion(regionToCheck)) Then Return True

        'Otherwise, do not display the question
        Return False
    End Function


    ''' <summary>
    ''' Public so callers can preload the regions on their own connection and transaction. The
    ''' loader reads all regions into a dictionary keyed by PrimaryKey and then maps this question's
    ''' reference rows onto those instances; with references R1 and R3 and regions R1 to R5 the
    ''' result is [R1, R3].
    ''' </summary>
    Public Sub EnsureRegionsAreLateLoaded(Optional sqlConn As SqlClient.SqlConnection = Nothing _
                                      , Optional sqlTrans As SqlClient.SqlTransaction = Nothing)
        LateLoadHelper.EnsureCollectionIsLateLoaded(Me _
                                                , Function(ByVal sqlCon As SqlClient.SqlConnection _
                                                           , ByVal sqlTran As SqlClient.SqlTransaction _
                                                           , ByVal token As System.Threading.CancellationToken)

                                                      ' Loads every region on each late load. A reference
                                                      ' row whose RegionID is missing from this dictionary
                                                      ' makes the constructor function in the filter
                                                      ' builder throw.
                                                      Dim regionDictionary = Region.Load(sqlCon _
                                                                                         , sqlTran) _
                                                                                         .ToDictionary(Function(x) x.PrimaryKey)

                                                      Return FilterRegionsByServiceQuestion(regionDictionary _
                                                                                              , sqlCon _
                                                                                              , sqlTran)

                                                  End Function _
                                               , m_QuestionRegions _
                                               , QuestionRegionsDescriptor _
                                               , Connectivity.GetConnection _
                                               , sqlConn _
                                               , sqlTrans _
                                               )

    End Sub
    ''' <summary>
    ''' Used to return a list of Regions that are in the IDtoRegionDictionary that also show up in the ServiceQuestionRegion table
    ''' </summary>
    ''' <param name="regionDictionary">A dictionary of RegionIDs mapped to their respective Region</param>
    ''' <param name="sqlConn">An external connection to use for database interactions</param>
    ''' <param name="sqlTrans">An external transaction to use for database interactions</param>
    ''' <returns>A list of regions that are in the IDtoRegionDictionary and also show up in the ServiceQuestionRegion table</returns>
    Private Function FilterRegionsByServiceQuestion(regionDictionary As IDictionary(Of Guid, Region), ByVal sqlConn As SqlClient.SqlConnection, Optional ByVal sqlTrans As SqlClient.SqlTransaction = Nothing) As List(Of Region)
        ' Hands over the caller's connection and transaction unchanged, so the lookup runs in the
        ' same transaction as any surrounding save.
        Return GetServiceQuestionRegionsFilterLoadBuilder(regionDictionary).Load(sqlConn, sqlTrans)
    End Function

    ''' <summary>
    ''' Gets a load builder to load a list of Regions that are in the IDtoRegionDictionary that also show up in the ServiceQuestionRegion table
    ''' </summary>
    ''' <param name="regionDictionary"></param>
    ''' <returns></returns>
    Private Function GetServiceQuestionRegionsFilterLoadBuilder(regionDictionary As IDictionary(Of Guid, Region)) As NewSqlLoadBuilder(Of Region)
        ' Reads the reference table, but each result is a Region taken from the dictionary, not a
        ' new entity.
        Dim sqlLoadBuilder As New NewOnSiteSqlLoadBuilder(Of Region)
        sqlLoadBuilder.BeginLoadEntity = False
        sqlLoadBuilder.EndLoadEntity = False
        sqlLoadBuilder.SqlTable = SERVICE_QUESTION_REGION_DATABASE_TABLE
        ' Restricts the rows to those whose QuestionID equals this question's key.
        sqlLoadBuilder.WhereBuilder.Where(RegionReferenceQuestionIDDescriptor, Op.Equals, PrimaryKey)
        ' Each RegionID is mapped to the Region instance already in the dictionary, so the
        ' collection shares those objects.
        sqlLoadBuilder.SetBusinessEntityConstructorFunction(RegionReferenceRegionIDDescriptor, Function(regionID) regionDictionary(regionID))

        Return sqlLoadBuilder.Self
    End Function

    ''' <summary>
    ''' The parent is saved before this row, so the ParentQuestionID written by GetSaveBuilder
    ''' refers to a row that already exists. The count is the base result plus the parent's.
    ''' </summary>
    Protected Overrides Function SaveAntecedences(ByVal sqlConn As SqlClient.SqlConnection, Optional ByVal sqlTrans As SqlClient.SqlTransaction = Nothing) As Integer
        Dim returnInt As Integer = 0

        returnInt = MyBase.SaveAntecedences(sqlConn, sqlTrans)

        If Me.ParentQuestion IsNot Nothing Then
            returnInt += Me.ParentQuestion.SaveEntity(sqlConn, sqlTrans)
        End If

        Return returnInt
    End Function

    ''' <summary>
    ''' Regions that were never loaded are left alone. Deletes run before inserts, and the returned
    ''' count adds both to the base result.
    ''' </summary>
    Protected Overrides Function SaveDependencies(ByVal sqlConn As SqlClient.SqlConnection, Optional ByVal sqlTrans As SqlClient.SqlTransaction = Nothing) As Integer
        Dim returnInt As Integer = 0

        returnInt = MyBase.SaveDependencies(sqlConn, sqlTrans)

        If m_QuestionRegions IsNot Nothing Then
            If m_QuestionRegions.HasDeletedEntities Then
                returnInt += m_QuestionRegions.DeleteBucket.Sum(Function(regionRefrence) SaveDeletedRegionRefrence(regionRefrence, sqlConn, sqlTrans))
            End If

            If m_QuestionRegions.HasPendingInsertedEntities Then
                returnInt += m_QuestionRegions.InsertBucket.Sum(Function(regionRefrence) SaveCreatedRegionRefrence(regionRefrence, sqlConn, sqlTrans))
            End If
        End If

        Return returnInt
    End Function

    ''' <summary>
    ''' The region and this question are saved first, so both rows exist before the link row with
    ''' their two keys is inserted. The result adds all three counts.
    ''' </summary>
    Private Function SaveCreatedRegionRefrence(region As Region, ByVal sqlConn As SqlClient.SqlConnection, ByVal sqlTrans As SqlClient.SqlTransaction) As Integer

        Dim rowsAffected As Integer = 0

        rowsAffected += region.SaveEntity(sqlConn, sqlTrans) + SaveEntity(sqlConn, sqlTrans)

        With New OnSiteSaveCreatedReferenceSqlBuilder()
            .AddColumn(QuestionIDDescriptor, PrimaryKey)
            .AddColumn(Region.RegionIDDescriptor, region.PrimaryKey)
            rowsAffected += .UpdateDatabase(SERVICE_QUESTION_REGION_DATABASE_TABLE, sqlConn, sqlTrans)
        End With

        Return rowsAffected
    End Function

    ''' <summary>
    ''' Removes only the link row matching both this question's key and the region's key. The column
    ''' names are fixed as QuestionID and RegionID, and the values are bound as parameters.
    ''' </summary>
    Private Function SaveDeletedRegionRefrence(region As Region, ByVal sqlConn As SqlClient.SqlConnection, ByVal sqlTrans As SqlClient.SqlTransaction) As Integer

        Dim rowsAffected As Integer = 0

        Using deleteRegionRefrenceCommand = New SqlClient.SqlCommand With {.Connection = sqlConn, .Transaction = sqlTrans}
            Dim deleteSQL As New System.Text.StringBuilder
            ' The placeholders in angle brackets are replaced below with the table name and the
            ' two column names before the command text is set.
            deleteSQL.Append("DELETE FROM <TableName> WHERE <ServiceQuestionIDColumn> = @ServiceQuestionID AND <RegionIDColumn> = @RegionID")
            deleteSQL.Replace("<TableName>", SERVICE_QUESTION_REGION_DATABASE_TABLE)
            deleteSQL.Replace("<ServiceQuestionIDColumn>", "QuestionID")
            deleteRegionRefrenceCommand.Parameters.Add("@ServiceQuestionID", SqlDbType.UniqueIdentifier).Value = Me.PrimaryKey
            deleteSQL.Replace("<RegionIDColumn>", "RegionID")
            deleteRegionRefrenceCommand.Parameters.Add("@RegionID", SqlDbType.UniqueIdentifier).Value = region.PrimaryKey
            deleteRegionRefrenceCommand.CommandText = deleteSQL.ToString
            rowsAffected += deleteRegionRefrenceCommand.ExecuteNonQuery()
        End Using

        Return rowsAffected
    End Function
#End Region

    ''' <summary>
    ''' Validate Question
    ''' </summary>
    Public Overrides Sub Validate()
        ' Re-checks the stored question text, so values that were loaded or never reassigned are
        ' validated as well.
        MyBase.Validate()
        Me.ValidateStringProperty(QuestionDescriptor, Me.m_Question)
    End Sub

End Class
