' Answers one service question inside one activity, tracking Completed, NotApplicable and a Note,
' and saving to the question-answer table named by the parent activity. Each answer is keyed by
' its activity's and question's primary keys. GetLoadBuilder rebuilds answers from rows by looking
' both keys up in caller-supplied dictionaries, and GetSaveBuilder writes them back, guarding
' first inserts with existence checks and logging each save through OfflineSyncLog. Shared helpers
' search or purge every listed answer table for one service question.
Imports FenvoRix.Foundation
Imports System.Data.SqlClient
Imports System.Text

Public Class QuestionAnswer
  Inherits OnSiteBusinessEntityBaseWithSavePattern

  ''' <summary>
  ''' Every table that can hold answers. HasServiceQuestionBeenAnswered and
  ''' DeleteQuestionAnswerReferencesByServiceQuestion both walk this whole list, so an answer table
  ''' missing from it is neither searched nor purged.
  ''' </summary>
  Private Shared ReadOnly QUESTION_ANSWER_DATABASE_TABLES As String() = New String() {"JobActivityQuestionAnswer", "ClientActivityQuestionAnswer", "PersonActivityQuestionAnswer"}

#Region "Constructors"
  ''' <summary>
  ''' Leaves parent and question Nothing; the load builder's factory uses this and then fills both
  ''' from the row's column values.
  ''' </summary>
  Protected Sub New(isPersisted As Boolean)
    m_IsPersisted = isPersisted
  End Sub

  Public Sub New(ByVal activity As Activity, ByVal question As ServiceQuestion, isPersisted As Boolean)
    Me.New(isPersisted)

    ' Only the question is checked. A Nothing activity is accepted here, but then GetNewDataKey,
    ' DatabaseTableName and GetSaveBuilder fail when they read it.
    If question Is Nothing Then Throw New ArgumentNullException("question")

    m_Question = question
    m_ParentActivity = activity
  End Sub
#End Region

#Region "Business Properties and Methods"
  ''' <summary>
  ''' Composite key of (activity primary key, question primary key), in that order. The load builder
  ''' fills Element1 and Element2 from the same two descriptors, so loaded and new answers produce
  ''' matching keys.
  ''' </summary>
  Protected Overrides Function GetNewDataKey() As Foundation.DataKey
    Dim newDataKey As New Foundation.DataKey(Of Guid, Guid)
    newDataKey.Element1 = newDataKey.GetNewElement(ActivityDescriptor, ParentActivity.PrimaryKey)
    newDataKey.Element2 = newDataKey.GetNewElement(QuestionDescriptor, Question.PrimaryKey)

    Return newDataKey
  End Function

#Region " Fields "
  Private m_IsPersisted As Boolean
  Private m_ParentActivity As Activity
  Private m_Question As ServiceQuestion
#End Region

#Region " Properties "
  ''' <summary>
  ''' The flag given at construction: whether this answer is written to the database.
  ''' </summary>
  Protected ReadOnly Property IsPersisted As Boolean
    Get
      Return m_IsPersisted
    End Get
  End Property

  <BusinessEntityPropertyDescriptor(SqlDbType.UniqueIdentifier, DatabaseColumnName:="ActivityID")>
  Public ReadOnly Property ParentActivity As Activity
    Get
      Return m_ParentActivity
    End Get
  End Property

  <BusinessEntityPropertyDescriptor(SqlDbType.UniqueIdentifier, DatabaseColumnName:="QuestionID")>
  Public ReadOnly Property Question As ServiceQuestion
    Get
      Return m_Question
    End Get
  End Property

  Public Shared ReadOnly ActivityDescriptor As BusinessEntityPropertyDescriptor = BusinessEntityPropertyDescriptor.GetPropertyDescriptor(Of QuestionAnswer, Activity)(Function(qa) qa.ParentActivity)
  Public Shared ReadOnly QuestionDescriptor As BusinessEntityPropertyDescriptor = BusinessEntityPropertyDescriptor.GetPropertyDescriptor(Of QuestionAnswer, ServiceQuestion)(Function(qa) qa.Question)

  Public Shared ReadOnly CompletedDescriptor As BusinessEntityPropertyDescriptor = BusinessEntityPropertyDescriptor.GetPropertyDescriptor(Of QuestionAnswer, Boolean)(Function(qa) qa.Completed)
  <BusinessEntityPropertyDescriptor(SqlDbType.Bit)>
  Public Overridable Property Completed As Boolean
    Get
      Return m_Completed
    End Get
    Set(ByVal value As Boolean)
      ' Ignored while NotApplicable is true, so the setters never let both flags be true. With
      ' NotApplicable = True, assigning Completed = True leaves Completed False until
      ' NotApplicable is cleared.
      If value = m_Completed Then Return
      If NotApplicable Then Return

      OnPropertyChanging()
      m_Completed = value
      OnPropertyChanged(CompletedDescriptor)
      UpdateAuditProperties()
    End Set
  End Property
  Private m_Completed As Boolean

  Public Shared ReadOnly NotApplicableDescriptor As BusinessEntityPropertyDescriptor = BusinessEntityPropertyDescriptor.GetPropertyDescriptor(Of QuestionAnswer, Boolean)(Function(qa) qa.NotApplicable)
  <BusinessEntityPropertyDescriptor(SqlDbType.Bit)>
  Public Overridable Property NotApplicable As Boolean
    Get
      Return m_NotApplicable
    End Get
    Set(ByVal value As Boolean)
      If value = m_NotApplicable Then Return
      ' Mirror of the Completed guard: NotApplicable cannot change while Completed is true.
      If Completed Then Return

      OnPropertyChanging()
      m_NotApplicable = value
      OnPropertyChanged(NotApplicableDescriptor)
      UpdateAuditProperties()
    End Set
  End Property
  Private m_NotApplicable As Boolean

  Public Shared ReadOnly NoteDescriptor As BusinessEntityPropertyDescriptor = BusinessEntityPropertyDescriptor.GetPropertyDescriptor(Of QuestionAnswer, String)(Function(qa) qa.Note)
  <BusinessEntityPropertyDescriptor(SqlDbType.NVarChar, MaxLength:=250, IsNullable:=True, EditableOffline:=True)>
  Public Property Note As String
    Get
      Return m_Note
    End Get
    Set(ByVal value As String)
      ' Non-empty input is trimmed before the equality check, so assigning "  abc " when the note
      ' is already "abc" raises no change. Nothing and empty strings are kept as given.
      If Not String.IsNullOrEmpty(value) Then value = value.Trim()
      If String.Equals(value, m_Note) Then Exit Property

      OnPropertyChanging()
      m_Note = value
      ' Unlike Completed and NotApplicable, a note edit runs ValidateStringProperty but does not
      ' stamp the audit fields.
      ValidateStringProperty(NoteDescriptor, m_Note)
      OnPropertyChanged(NoteDescriptor)
    End Set
  End Property
  Private m_Note As String

  Public ReadOnly Property LinkedDocumentTemplateDescription As String
    Get
      ' Question is dereferenced without a Nothing check here, unlike QuestionQuestion and
      ' QuestionSequence, which fall back to an empty string and 0.
      If Question.LinkedDocumentTemplate IsNot Nothing Then
        Return Question.LinkedDocumentTemplate.Description
      Else
        Return Nothing
      End If
    End Get
  End Property

  Public Shared ReadOnly QuestionQuestionDescriptor As BusinessEntityPropertyDescriptor = BusinessEntityPropertyDescriptor.GetPropertyDescriptor(Of QuestionAnswer, String)(Function(qa) qa.QuestionQuestion)
  <BusinessEntityPropertyDescriptor(FriendlyName:="Question")>
  Public ReadOnly Property QuestionQuestion As String
    Get
      If (m_Question Is Nothing) Then Return String.Empty

      Return m_Question.Question
    End Get
  End Property

  Public Shared ReadOnly QuestionSequenceDescriptor As BusinessEntityPropertyDescriptor = BusinessEntityPropertyDescriptor.GetPropertyDescriptor(Of QuestionAnswer, Integer)(Function(qa) qa.QuestionSequence)
  <BusinessEntityPropertyDescriptor()>
  Public ReadOnly Property QuestionSequence As Integer
    Get
      If (m_Question Is Nothing) Then Return 0

      Return m_Question.Sequence
    End Get
  End Property

#End Region

#Region " Methods "

  Public Function GetAuditingToolTip() As String
    Dim sb As New StringBuilder(64)
    ' Placeholders are appended first and then replaced, giving two lines: the update time, then
    ' the user name.
    sb.Append("Last Updated On: <LastUpdatedOn>").AppendLine()
    sb.Append("Last Updated By: <LastUpdatedBy>")

    sb.Replace("<LastUpdatedBy>", LastUpdatedBy)
    sb.Replace("<LastUpdatedOn>", LastUpdatedOn.ToString)

    Return sb.ToString
  End Function

  ''' <summary>
  ''' Whether the answered question applies in the given region.
  ''' </summary>
  Public Function BelongsToRegion(region As Region) As Boolean
    Return Me.Question.IsQuestionRelevantToRegion(region)
  End Function

  Public Overridable Function IsAnswered() As Boolean
    ' Or evaluates both sides; the answer counts as answered when either flag is set.
    Return Me.Completed Or Me.NotApplicable
  End Function

  Friend Sub UpdateQuestion(ByVal replacementQuestion As ServiceQuestion)
    ' Swaps the question without OnPropertyChanging or an audit stamp, and announces only
    ' QuestionQuestion as changed.
    Me.m_Question = replacementQuestion
    OnPropertyChanged(QuestionQuestionDescriptor)
  End Sub

  Public Function GetParentQuestionAnswer() As QuestionAnswer
    ' Compares by reference (Is) against this question's ParentQuestion among the parent
    ' activity's relevant answers, and returns the first match or Nothing.
    Return Me.ParentActivity.GetRelevantQuestions.Where(Function(q) q.Question Is Me.Question.ParentQuestion).FirstOrDefault
  End Function

  Public Function GetChildQuestionAnswers() As IEnumerable(Of QuestionAnswer)
    ' Deferred query: it is re-evaluated against GetRelevantQuestions on each enumeration, and
    ' children are found by reference equality of ParentQuestion.
    Return Me.ParentActivity.GetRelevantQuestions.Where(Function(q) q.Question.ParentQuestion Is Me.Question)
  End Function

#Region " Auditing "

  Private Sub UpdateAuditProperties()
    ' Skipped while loading or reloading, so values read from the database do not overwrite the
    ' stored audit user and time.
    If Me.IsLoading Or Me.IsReloading Then Return
    Me.LastUpdatedOn = DateTime.Now
    Me.LastUpdatedBy = User.CurrentlyLoggedInUser.FullName
  End Sub

#End Region

#End Region

#End Region

#Region "Data Access"

#Region " Shared "

#End Region

#Region " Save "

  Protected Overrides ReadOnly Property DatabaseTableName As String
    Get
      Return ParentActivity.GetQuestionAnswerDatabaseTableName
    End Get
  End Property

  Protected Overrides Function ShouldPersistEntityToDatabase() As Boolean
    Return m_IsPersisted
  End Function

  Public Shared Function HasServiceQuestionBeenAnswered(serviceQuestion As ServiceQuestion, Optional sqlConn As SqlConnection = Nothing, Optional sqlTrans As SqlTransaction = Nothing) As Boolean
    ' Matches rows whose question column equals the question's key and whose Completed column is
    ' True, so answers marked only NotApplicable do not count as answered.
    Dim columnNamesAndValues As New List(Of (columnName As String, value As Object)) From
    {
      New ValueTuple(Of String, Object)(QuestionDescriptor.DatabaseColumnName, serviceQuestion.PrimaryKey),
      New ValueTuple(Of String, Object)(CompletedDescriptor.DatabaseColumnName, True)
    }

    ' Without a caller connection, a new connection is opened, used without a transaction and
    ' disposed. A supplied connection is used as given with the supplied transaction. In both
    ' branches Any stops at the first table with a match.
    If sqlConn Is Nothing Then
      Using innerSqlConn = Connectivity.GetSqlConnection()
        innerSqlConn.Open()
        Return QUESTION_ANSWER_DATABASE_TABLES.Any(Function(qat) OnSiteBusinessEntityBase.DoesValueOccurInTable(qat, columnNamesAndValues, innerSqlConn, Nothing, "dbo"))
      End Using
    Else
      Return QUESTION_ANSWER_DATABASE_TABLES.Any(Function(qat) OnSiteBusinessEntityBase.DoesValueOccurInTable(qat, columnNamesAndValues, sqlConn, sqlTrans, "dbo"))
    End If
  End Function

  ''' <summary>
  ''' Runs one DELETE per answer table inside the caller's transaction and returns the summed row
  ''' counts; for example, 2 job-activity rows plus 1 client-activity row gives 3.
  ''' </summary>
  Public Shared Function DeleteQuestionAnswerReferencesByServiceQuestion(serviceQuestion As ServiceQuestion, sqlConn As SqlConnection, sqlTrans As SqlTransaction) As Integer
    Dim count As Integer = 0

    For Each qat In QUESTION_ANSWER_DATABASE_TABLES
      ' Table names come from the fixed list and the column name from the descriptor, and only the
      ' key is bound. The parameter comes from ServiceQuestion's QuestionID descriptor, so its
      ' name has to match the @ placeholder built from this class's question column.
      Dim sql = $"DELETE FROM {qat} WHERE {QuestionDescriptor.DatabaseColumnName} = @{QuestionDescriptor.DatabaseColumnName}"
      Using sqlcmd = New SqlCommand(sql, sqlConn, sqlTrans)
        sqlcmd.Parameters.AddDescriptor(OnSiteBusinessEntities.ServiceQuestion.QuestionIDDescriptor).Value = serviceQuestion.PrimaryKey
        count += sqlcmd.ExecuteNonQuery()
      End Using
    Next

    Return count
  End Function

  Public Shared Function GetLoadBuilder(Of TActivity As Activity) (activityDict As IDictionary(Of Guid, TActivity), serviceQuestionDict As IDictionary(Of Guid, ServiceQuestion)) As Foundation.SqlLoadBuilderWithContext(Of QuestionAnswer)
    ' Loads plain QuestionAnswer instances; the protected overload takes any factory for a
    ' QuestionAnswer subtype.
    Return GetLoadBuilder(Of TActivity, QuestionAnswer)(activityDict, serviceQuestionDict, Function() New QuestionAnswer(True))
  End Function

  Protected Shared Function GetLoadBuilder(Of TActivity As Activity, TQuestionAnswer As QuestionAnswer) (activityDict As IDictionary(Of Guid, TActivity), serviceQuestionDict As IDictionary(Of Guid, ServiceQuestion),
                                                                                                     newEntityFunc As Func(Of TQuestionAnswer)) As Foundation.SqlLoadBuilderWithContext(Of TQuestionAnswer)
    Dim sqlBuilder As Foundation.SqlLoadBuilderWithContext(Of TQuestionAnswer) = Nothing

    sqlBuilder = GetLoadBuilder3G(Of TQuestionAnswer)()

    With sqlBuilder.GetAndSetEntityFactory(Of Guid, Guid)(newEntityFunc, False)
      .AddDataKeyElement(ActivityDescriptor, Sub(dataKey As DataKey(Of Guid, Guid), element1 As DataKeyElement(Of Guid)) dataKey.Element1 = element1)
      .AddDataKeyElement(QuestionDescriptor, Sub(dataKey As DataKey(Of Guid, Guid), element2 As DataKeyElement(Of Guid)) dataKey.Element2 = element2)
    End With
    ' Both dictionaries must contain every Guid read, because the indexer throws on a missing key
    ' rather than leaving the reference Nothing.
    sqlBuilder.AddColumn(ActivityDescriptor, Sub(qa As QuestionAnswer, valueFromDatabase As Guid) qa.m_ParentActivity = activityDict(valueFromDatabase))
    sqlBuilder.AddColumn(QuestionDescriptor, Sub(qa As QuestionAnswer, valueFromDatabase As Guid) qa.m_Question = serviceQuestionDict(valueFromDatabase))
    ' Completed is applied before NotApplicable. A row with both bits set therefore ends with only
    ' Completed true, because the NotApplicable setter ignores changes while Completed is true.
    sqlBuilder.AddColumn(CompletedDescriptor, Sub(qa As QuestionAnswer, valueFromDatabase As Boolean) qa.Completed = valueFromDatabase)
    sqlBuilder.AddColumn(NotApplicableDescriptor, Sub(qa As QuestionAnswer, valueFromDatabase As Boolean) qa.NotApplicable = valueFromDatabase)
    sqlBuilder.AddColumn(NoteDescriptor, Sub(qa As QuestionAnswer, valueFromDatabase As String) qa.Note = valueFromDatabase)

    Return sqlBuilder.GetSelf()
  End Function

  Protected Overrides Function GetSaveBuilder() As SqlBuilder
    Dim saveBuilder As SqlBuilder = MyBase.GetSaveBuilder
    ' A save that would insert becomes an update when a row with the same key already exists.
    saveBuilder.ChangeInsertToUpdateIfPrimaryKeyExists()

    Dim offlineSyncLogAction As OfflineSyncLog.ActionEnum = OfflineSyncLog.ActionEnum.Insert
    ' Only new answers get the guard and an Insert log action; any other state logs Update.
    If Me.PersistenceState = Foundation.IPersistenceState.PersistenceStateEnum.IsNew Then
      Dim preCondition As New StringBuilder(256)
      ' The insert runs only if no answer row yet exists for this activity and question, and both
      ' the question row and the activity row exist.
      preCondition.Append("NOT EXISTS (SELECT 'QA' FROM <QuestionAnswerTable>  WHERE <Activity>   = @<Activity>  AND <Question> = @<Question>) AND ")
      preCondition.Append("    EXISTS (SELECT 'Q'  FROM <ServiceQuestionTable> WHERE <QuestionID> = @<Question>) AND ")
      preCondition.Append("    EXISTS (SELECT 'A'  FROM <ActivityTable>        WHERE <ActivityID> = @<Activity>)")

      ' Each placeholder ends with '>', so replacing <Activity> or <Question> first cannot alter
      ' <ActivityTable>, <ActivityID> or <QuestionID>.
      preCondition.Replace("<QuestionAnswerTable>", DatabaseTableName).
      Replace("<Activity>", ActivityDescriptor.DatabaseColumnName).
      Replace("<Question>", QuestionDescriptor.DatabaseColumnName).
      Replace("<ServiceQuestionTable>", "ServiceQuestion").
      Replace("<QuestionID>", ServiceQuestion.QuestionIDDescriptor.DatabaseColumnName).
      Replace("<ActivityTable>", BusinessEntityBase.GetDatabaseTableName(ParentActivity)).
      Replace("<ActivityID>", Activity.ActivityIDDescriptor.DatabaseColumnName)

      ' The precondition is set only when the builder is a SaveCreatedSqlBuilder; otherwise the
      ' save proceeds without it.
      Dim saveCreatedBuilder As SaveCreatedSqlBuilder = TryCast(saveBuilder.GetSelf(), SaveCreatedSqlBuilder)
      If saveCreatedBuilder IsNot Nothing Then
        saveCreatedBuilder.PreCondition = preCondition.ToString
      End If
    Else
      offlineSyncLogAction = OfflineSyncLog.ActionEnum.Update
    End If

    ' Attach Parameters.
    saveBuilder.AddColumn(ActivityDescriptor, ParentActivity.PrimaryKey).IsPrimaryKeyColumn = True ' While inserting, set the primary key.
    saveBuilder.AddColumn(QuestionDescriptor, Question.PrimaryKey).IsPrimaryKeyColumn = True ' While inserting, set the primary key.
    saveBuilder.AddColumn(CompletedDescriptor, Completed)
    saveBuilder.AddColumn(NotApplicableDescriptor, NotApplicable)
    saveBuilder.AddColumn(NoteDescriptor, Note)

    ' The lambda captures the log action chosen above and records the answer on the same
    ' connection and transaction after the save.
    saveBuilder.AddPostSaveFunction(Function(sqlConn, sqlTrans) OfflineSyncLog.InsertQuestionAnswer(DatabaseTableName, ParentActivity, Me, offlineSyncLogAction, sqlConn, sqlTrans))

    Return saveBuilder.GetSelf()
  End Function

  Protected Overrides Function IsBusinessRuleCompliant(permissionAssister As PermissionAssister) As Boolean
    If Not MyBase.IsBusinessRuleCompliant(permissionAssister) Then Return False
    ' Full permission on Note is refused once the answer is completed or not applicable, so the
    ' note can be fully edited only while the answer is unanswered.
    If permissionAssister.PermissionRequest = PermissionRequestEnum.Full _
       AndAlso String.Equals(permissionAssister.Name, NoteDescriptor.Name) _
       AndAlso Me.IsAnswered() Then Return False

    Return True
  End Function

#End Region

#End Region

#Region "Validation"

  Public Overrides Sub Validate()
    MyBase.Validate()

    ValidateStringProperty(NoteDescriptor, m_Note)
  End Sub

#End Region

  ''' <summary>
  ''' Marks LastUpdatedBy and LastUpdatedOn as used by this class, since UpdateAuditProperties fills
  ''' them; every other descriptor is decided by the base class.
  ''' </summary>
  Protected Overloads Shared Function IsPropertyUsedInClass(propertyDescriptor As BusinessEntityPropertyDescriptor, intent As IsPropertyUsedIntentEnum) As Boolean
    If propertyDescriptor Is LastUpdatedByDescriptor Then Return True
    If propertyDescriptor Is LastUpdatedOnDescriptor Then Return True

    Return OnSiteBusinessEntityBaseWithSavePattern.IsPropertyUsedInClass(propertyDescriptor, intent)
  End Function

End Class
