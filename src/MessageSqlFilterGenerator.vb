' Builds a parameterized T-SQL batch that fills a table variable with the IDs of messages matching
' the criteria set on the public properties. Each property that is set adds one common table
' expression that selects from the previous one, so the filters narrow the rows in a fixed order,
' whatever order the properties were assigned in. The private Generate…Cte methods share three
' things: a list of CTE texts, a list of SqlParameter objects, and a ByRef name of the latest CTE.
' The internal method threads these through the generators and then appends the final INSERT.
' Callers receive the SQL text and its parameters together and must run them as one command.
Imports System.Data.SqlClient
Imports System.Text
Imports FenvoRix.Foundation

Public Class MessageSqlFilterGenerator
  '
  ' Private Shared Readonly
  '
  Private Const PREVIOUS_TABLE_ALIAS As String = "pt"
  ''' <summary>
  ''' Name of the table variable the batch declares and fills. A table variable exists only within
  ''' its batch, so any query reading these IDs has to be appended to the returned text and run in
  ''' the same command.
  ''' </summary>
  Public Const MESSAGE_FILTER_TABLE_NAME As String = "@MessageFilterTable"
  '
  ' Private
  '
  Private _MessageParentContainer As ParentMessageContainer
  ''' <summary>
  ''' Nothing, or a state whose Active flag is False, adds no date filter.
  ''' </summary>
  Private _EnteredDate As DateRangePickerState
  Private _Subject As String
  Private _MessageText_ContainsPhrase As String
  Private _MessageText_Keywords As String
  ''' <summary>
  ''' For both nullable flags, Nothing means the criterion is ignored, and True and False select
  ''' opposite filters.
  ''' </summary>
  Private _IsAnAlertReply As Boolean?
  Private _HasAnAlertReply As Boolean?
  Private _MessageType As Message.MessageTypeEnum?
  Private _FromUsers As List(Of User)
  '
  ' Constructor
  '
  Public Sub New()
    ' Both user lists start empty rather than Nothing because the from-user and recipient
    ' generators call Any() on them with no null check. Assigning Nothing to either later makes
    ' generation throw.
    FromUsers = New List(Of User)
    Recipients = New List(Of User)
  End Sub
  '
  ' Public Methods
  '
  Public Function GenerateFilterTableSqlStatement(ByVal initialFilterTable As String, ByVal filterTableColumn As String, dataIntersectTable As String) As Tuple(Of String, List(Of SqlParameter))
    ' Limits the starting rows to messages linked through dataIntersectTable to rows of
    ' initialFilterTable, then applies the property filters on top. The table and column names are
    ' pasted into the SQL as text, not parameters, so they must be valid identifiers supplied by
    ' code. Example: with dataIntersectTable "X", initialFilterTable "Y" and column "C", the first
    ' CTE reads [Message] AS m, joined to X AS dt on the message ID and to Y AS ft on C, and every
    ' later filter selects from cte_InitialFilter.
    Dim initialFilterCteStringBuilder As New StringBuilder(256)
    initialFilterCteStringBuilder.AppendLine("<InitialFilterCte> AS")
    initialFilterCteStringBuilder.AppendLine("(")
    initialFilterCteStringBuilder.AppendLine("    SELECT <m>.*")
    initialFilterCteStringBuilder.AppendLine("    FROM <MessageDatabaseTable> AS <m>")
    initialFilterCteStringBuilder.AppendLine("         INNER JOIN <DataIntersectTable> <dt> ON <dt>.<MessageID> = <m>.<MessageID>")
    initialFilterCteStringBuilder.AppendLine("         INNER JOIN <initialFilterTable> <ft> ON <ft>.<filterColumn> = <dt>.<filterColumn>")
    initialFilterCteStringBuilder.AppendLine(")")

    ' Placeholders are swapped after the template is complete. Each Replace touches every
    ' occurrence in the builder, so <MessageID> and <filterColumn> are filled in both join
    ' conditions at once.
    initialFilterCteStringBuilder.Replace("<InitialFilterCte>", "cte_InitialFilter")
    initialFilterCteStringBuilder.Replace("<m>", "m")
    initialFilterCteStringBuilder.Replace("<MessageDatabaseTable>", "[Message]")
    initialFilterCteStringBuilder.Replace("<DataIntersectTable>", dataIntersectTable)
    initialFilterCteStringBuilder.Replace("<dt>", "dt")
    initialFilterCteStringBuilder.Replace("<MessageID>", Message.MessageIDDescriptor.DatabaseColumnName)
    initialFilterCteStringBuilder.Replace("<initialFilterTable>", initialFilterTable)
    initialFilterCteStringBuilder.Replace("<ft>", "ft")
    initialFilterCteStringBuilder.Replace("<filterColumn>", filterTableColumn)

    Return GenerateFilterTableSqlStatement_Internal("cte_InitialFilter", initialFilterCteStringBuilder.ToString())
  End Function

  ''' <summary>
  ''' Starts directly from the [Message] table with no initial CTE, so when no property is set the
  ''' batch inserts every message ID.
  ''' </summary>
  Public Function GenerateFilterTableSqlStatement() As Tuple(Of String, List(Of SqlParameter))
    Return GenerateFilterTableSqlStatement_Internal("[Message]", Nothing)
  End Function
  Private Function GenerateFilterTableSqlStatement_Internal(ByVal initialFilterTable As String, ByVal initialFilterTableSqlStatement As String) As Tuple(Of String, List(Of SqlParameter))
    Dim sqlToExecuteStringBuilder As New StringBuilder(256)
    Dim latestFilterTable As String = initialFilterTable
    Dim sqlParameters As New List(Of SqlParameter)
    Dim sqlCteFilters As New List(Of String)

    ' The semicolon ends the DECLARE so the WITH that follows starts a new statement, as T-SQL
    ' requires when a CTE is not the first statement in a batch.
    sqlToExecuteStringBuilder.AppendLine("DECLARE <MessageFilterTable> TABLE (<MessageID> uniqueIdentifier NOT NULL);")

    ' Only the first public overload passes a statement here. It becomes the first CTE, so all
    ' later filters read from it.
    If Not String.IsNullOrEmpty(initialFilterTableSqlStatement) Then
      sqlCteFilters.Add(initialFilterTableSqlStatement)
    End If

    ' Each call gets latestFilterTable by value as its source, and by reference gets the same
    ' variable to overwrite with its own CTE name when it adds a filter. A skipped filter
    ' therefore leaves the chain pointing at the previous source. The order affects results, not
    ' just speed: the has-reply filter looks for replies only among rows that survived the filters
    ' before it.
    GenerateMessageParentContainerCte(latestFilterTable, sqlCteFilters, sqlParameters, latestFilterTable)
    GenerateMessageTypeCte(latestFilterTable, sqlCteFilters, sqlParameters, latestFilterTable)
    GenerateEnteredDateCte(latestFilterTable, sqlCteFilters, sqlParameters, latestFilterTable)
    GenerateSubjectCte(latestFilterTable, sqlCteFilters, sqlParameters, latestFilterTable)
    GenerateMessageText_ContainsPhraseCte(latestFilterTable, sqlCteFilters, sqlParameters, latestFilterTable)
    GenerateMessageText_KeywordsCte(latestFilterTable, sqlCteFilters, sqlParameters, latestFilterTable)
    GenerateIsAnAlertReplyCte(latestFilterTable, sqlCteFilters, sqlParameters, latestFilterTable)
    GenerateHasAnAlertReplyCte(latestFilterTable, sqlCteFilters, sqlParameters, latestFilterTable)
    GenerateFromUserCte(latestFilterTable, sqlCteFilters, sqlParameters, latestFilterTable)
    GenerateRecipientsCte(latestFilterTable, sqlCteFilters, sqlParameters, latestFilterTable)

    ' The first CTE is prefixed with WITH and the rest with a comma, giving one WITH clause. When
    ' the list is empty no WITH is written, and the INSERT reads initialFilterTable directly.
    If sqlCteFilters.Any() Then
      sqlCteFilters.ForEachWithIndex(Function(cf, i) sqlToExecuteStringBuilder.AppendLine(If(i > 0, ", ", "WITH ") & cf))
    End If

    ' The INSERT follows the WITH clause directly, so the CTEs are in scope for this one
    ' statement.
    sqlToExecuteStringBuilder.AppendLine("INSERT <MessageFilterTable>")
    sqlToExecuteStringBuilder.AppendLine("SELECT <MessageID>")
    sqlToExecuteStringBuilder.AppendLine("FROM <LatestCteFilterTable>")

    ' These Replace calls run over the whole builder, filling the DECLARE line and the INSERT
    ' lines in one pass.
    sqlToExecuteStringBuilder.Replace("<MessageFilterTable>", MESSAGE_FILTER_TABLE_NAME)
    sqlToExecuteStringBuilder.Replace("<MessageID>", Message.MessageIDDescriptor.DatabaseColumnName)
    sqlToExecuteStringBuilder.Replace("<LatestCteFilterTable>", latestFilterTable)

    Return New Tuple(Of String, List(Of SqlParameter))(sqlToExecuteStringBuilder.ToString(), sqlParameters)
  End Function
  '
  ' Public Properties
  '
  Public Enum ParentMessageContainer As Integer
    All = 0
    ContactMessage = 1
    ContactActivityMessage = 2
    PersonMessage = 3
    PersonActivityMessage = 4
    ClientMessage = 5
    ClientActivityMessage = 6
    Job = 7
    JobActivity = 8
    ServiceProvider = 9
  End Enum
  ''' <summary>
  ''' The constructor does not set the backing field, so this starts at All (0), which adds no
  ''' parent-container filter. The other values pick the link table a message must appear in.
  ''' </summary>
  Public Property MessageParentContainer As ParentMessageContainer
    Get
      Return Me._MessageParentContainer
    End Get
    Set(value As ParentMessageContainer)
      Me._MessageParentContainer = value
    End Set
  End Property
  ''' <summary>
  ''' Keeps only messages that have a row in the link table chosen by MessageParentContainer, by
  ''' inner-joining the previous source on the message ID. Adds no parameters.
  ''' </summary>
  Private Sub GenerateMessageParentContainerCte(ByVal tableToFilter As String, ByVal sqlCteFilters As List(Of String), ByVal sqlParameters As List(Of SqlParameter), Optional ByRef tableNameForNextCteFilter As String = Nothing)
    If MessageParentContainer = ParentMessageContainer.All Then Exit Sub

    Dim messageParentContainerCteStringBuilder As New StringBuilder(256)
    messageParentContainerCteStringBuilder.AppendLine("<MessageParentContainerCte> AS")
    messageParentContainerCteStringBuilder.AppendLine("(")
    messageParentContainerCteStringBuilder.AppendLine("    SELECT <pt>.*")
    messageParentContainerCteStringBuilder.AppendLine("    FROM <TableToFitler> AS <pt>")
    messageParentContainerCteStringBuilder.AppendLine("         INNER JOIN <ParentMessageContainerTable> <pmc> ON <pt>.<MessageID> = <pmc>.<MessageID>")
    messageParentContainerCteStringBuilder.AppendLine(")")

    messageParentContainerCteStringBuilder.Replace("<MessageParentContainerCte>", "cte_MessageParentContainer")
    messageParentContainerCteStringBuilder.Replace("<pt>", PREVIOUS_TABLE_ALIAS)
    messageParentContainerCteStringBuilder.Replace("<TableToFitler>", tableToFilter)
    messageParentContainerCteStringBuilder.Replace("<MessageID>", Message.MessageIDDescriptor.DatabaseColumnName)
    messageParentContainerCteStringBuilder.Replace("<pmc>", "pmc")
    ' Each listed container value maps to its link table's name. The Job values map to tables
    ' whose names end in Message.
    Select Case MessageParentContainer
      Case ParentMessageContainer.PersonMessage
        messageParentContainerCteStringBuilder.Replace("<ParentMessageContainerTable>", "PersonMessage")
      Case ParentMessageContainer.PersonActivityMessage
        messageParentContainerCteStringBuilder.Replace("<ParentMessageContainerTable>", "PersonActivityMessage")
      Case ParentMessageContainer.ClientMessage
        messageParentContainerCteStringBuilder.Replace("<ParentMessageContainerTable>", "ClientMessage")
      Case ParentMessageContainer.ClientActivityMessage
        messageParentContainerCteStringBuilder.Replace("<ParentMessageContainerTable>", "ClientActivityMessage")
      Case ParentMessageContainer.Job
        messageParentContainerCteStringBuilder.Replace("<ParentMessageContainerTable>", "JobMessage")
      Case ParentMessageContainer.JobActivity
        messageParentContainerCteStringBuilder.Replace("<ParentMessageContainerTable>", "JobActivityMessage")
      Case ParentMessageContainer.ServiceProvider
        messageParentContainerCteStringBuilder.Replace("<ParentMessageContainerTable>", "ServiceProviderMessage")
    End Select

    ' Setting the ByRef name is what makes the next filter read from this CTE instead of the
    ' earlier source.
    tableNameForNextCteFilter = "cte_MessageParentContainer"
    sqlCteFilters.Add(messageParentContainerCteStringBuilder.ToString())
  End Sub
  Public Property EnteredDate As DateRangePickerState
    Get
      Return Me._EnteredDate
    End Get
    Set(value As DateRangePickerState)
      Me._EnteredDate = value
    End Set
  End Property
  ''' <summary>
  ''' Hands the condition to EnteredDate.GetSqlDateQuery, which returns both a SQL fragment and its
  ''' parameters. The fragment becomes the WHERE clause, and the parameters join the shared list so
  ''' they travel with the batch.
  ''' </summary>
  Private Sub GenerateEnteredDateCte(ByVal tableToFilter As String, ByVal sqlCteFilters As List(Of String), ByVal sqlParameters As List(Of SqlParameter), Optional ByRef tableNameForNextCteFilter As String = Nothing)
    If EnteredDate IsNot Nothing AndAlso EnteredDate.Active Then
      Dim enteredDateCriteriaStringBuilder As New StringBuilder(256)
      enteredDateCriteriaStringBuilder.AppendLine("<EnteredDateCte> AS")
      enteredDateCriteriaStringBuilder.AppendLine("(")
      enteredDateCriteriaStringBuilder.AppendLine("    SELECT <pt>.*")
      enteredDateCriteriaStringBuilder.AppendLine("    FROM <TableToFitler> AS <pt>")
      enteredDateCriteriaStringBuilder.AppendLine("    WHERE <GeneratedQuery>")
      enteredDateCriteriaStringBuilder.AppendLine(")")

      enteredDateCriteriaStringBuilder.Replace("<EnteredDateCte>", "cte_EnteredDate")
      enteredDateCriteriaStringBuilder.Replace("<pt>", PREVIOUS_TABLE_ALIAS)
      enteredDateCriteriaStringBuilder.Replace("<TableToFitler>", tableToFilter)

      ' The column is qualified with the literal "pt.", matching the alias the template gives the
      ' source table.
      Dim sqlFilterAndParameters As SqlStringWithParameters = EnteredDate.GetSqlDateQuery("pt." & Message.EnteredDateDescriptor.DatabaseColumnName)
      enteredDateCriteriaStringBuilder.Replace("<GeneratedQuery>", sqlFilterAndParameters.SqlString)
      sqlParameters.AddRange(sqlFilterAndParameters.SqlParameters)

      tableNameForNextCteFilter = "cte_EnteredDate"
      sqlCteFilters.Add(enteredDateCriteriaStringBuilder.ToString())
    End If
  End Sub
  Public Property Subject As String
    Get
      Return Me._Subject
    End Get
    Set(value As String)
      Me._Subject = value
    End Set
  End Property
  ''' <summary>
  ''' Keeps messages whose subject contains the Subject text anywhere. Example: Subject "invoice"
  ''' creates a parameter with value "%invoice%", so "re: invoice 12" and "old invoices" both match,
  ''' and text without that substring does not.
  ''' </summary>
  Private Sub GenerateSubjectCte(ByVal tableToFilter As String, ByVal sqlCteFilters As List(Of String), ByVal sqlParameters As List(Of SqlParameter), Optional ByRef tableNameForNextCteFilter As String = Nothing)
    If Not String.IsNullOrEmpty(Subject) Then
      Dim subjectCriteriaStringBuilder As New StringBuilder(256)
      subjectCriteriaStringBuilder.AppendLine("<SubjectCte> AS")
      subjectCriteriaStringBuilder.AppendLine("(")
      subjectCriteriaStringBuilder.AppendLine("    SELECT <pt>.*")
      subjectCriteriaStringBuilder.AppendLine("    FROM <TableToFitler> AS <pt>")
      subjectCriteriaStringBuilder.AppendLine("    WHERE <pt>.<Subject> LIKE <ParameterName>")
      subjectCriteriaStringBuilder.AppendLine(")")

      subjectCriteriaStringBuilder.Replace("<SubjectCte>", "cte_Subject")
      subjectCriteriaStringBuilder.Replace("<pt>", PREVIOUS_TABLE_ALIAS)
      subjectCriteriaStringBuilder.Replace("<TableToFitler>", tableToFilter)
      subjectCriteriaStringBuilder.Replace("<Subject>", Message.SubjectDescriptor.DatabaseColumnName)
      ' The value goes through a parameter, so only the generated parameter name is written into
      ' the SQL, never the user's text.
      Dim subjectSqlParameter As SqlParameter = CreateNewSqlParameter("%" + Subject + "%")
      subjectCriteriaStringBuilder.Replace("<ParameterName>", subjectSqlParameter.ParameterName)
      sqlParameters.Add(subjectSqlParameter)

      tableNameForNextCteFilter = "cte_Subject"
      sqlCteFilters.Add(subjectCriteriaStringBuilder.ToString())
    End If
  End Sub
  Public Property MessageText_ContainsPhrase As String
    Get
      Return Me._MessageText_ContainsPhrase
    End Get
    Set(value As String)
      Me._MessageText_ContainsPhrase = value
    End Set
  End Property
  ''' <summary>
  ''' Applies the same containment test as the subject filter to the message text column, using the
  ''' whole phrase as one pattern. The words must appear together and in this order.
  ''' </summary>
  Private Sub GenerateMessageText_ContainsPhraseCte(ByVal tableToFilter As String, ByVal sqlCteFilters As List(Of String), ByVal sqlParameters As List(Of SqlParameter), Optional ByRef tableNameForNextCteFilter As String = Nothing)
    If Not String.IsNullOrEmpty(MessageText_ContainsPhrase) Then
      Dim messageTextContainsPhraseCriteriaStringBuilder As New StringBuilder(256)
      messageTextContainsPhraseCriteriaStringBuilder.AppendLine("<MessageText_EntirePhraseCte> AS")
      messageTextContainsPhraseCriteriaStringBuilder.AppendLine("(")
      messageTextContainsPhraseCriteriaStringBuilder.AppendLine("    SELECT <pt>.*")
      messageTextContainsPhraseCriteriaStringBuilder.AppendLine("    FROM <TableToFitler> AS <pt>")
      messageTextContainsPhraseCriteriaStringBuilder.AppendLine("    WHERE <pt>.<MessageText> LIKE <ParameterName>")
      messageTextContainsPhraseCriteriaStringBuilder.AppendLine(")")

      messageTextContainsPhraseCriteriaStringBuilder.Replace("<MessageText_EntirePhraseCte>", "cte_MessageText_EntirePhrase")
      messageTextContainsPhraseCriteriaStringBuilder.Replace("<pt>", PREVIOUS_TABLE_ALIAS)
      messageTextContainsPhraseCriteriaStringBuilder.Replace("<TableToFitler>", tableToFilter)
      messageTextContainsPhraseCriteriaStringBuilder.Replace("<MessageText>", Message.MessageTextDescriptor.DatabaseColumnName)
      Dim messageTextContainsPhraseSqlParameter As SqlParameter = CreateNewSqlParameter("%" + MessageText_ContainsPhrase + "%")
      messageTextContainsPhraseCriteriaStringBuilder.Replace("<ParameterName>", messageTextContainsPhraseSqlParameter.ParameterName)
      sqlParameters.Add(messageTextContainsPhraseSqlParameter)

      tableNameForNextCteFilter = "cte_MessageText_EntirePhrase"
      sqlCteFilters.Add(messageTextContainsPhraseCriteriaStringBuilder.ToString())
    End If
  End Sub
  Public Property MessageText_Keywords As String
    Get
      Return Me._MessageText_Keywords
    End Get
    Set(value As String)
      Me._MessageText_Keywords = value
    End Set
  End Property
  ''' <summary>
  ''' Splits the keywords on whitespace and requires each piece to occur somewhere in the message
  ''' text. Each piece gets its own LIKE parameter, joined with AND. Example: "late invoice" yields
  ''' "%late%" and "%invoice%", so text containing "invoice was late" matches, though the phrase
  ''' filter would not.
  ''' </summary>
  Private Sub GenerateMessageText_KeywordsCte(ByVal tableToFilter As String, ByVal sqlCteFilters As List(Of String), ByVal sqlParameters As List(Of SqlParameter), Optional ByRef tableNameForNextCteFilter As String = Nothing)
    If Not String.IsNullOrEmpty(MessageText_Keywords) Then
      Dim messageTextKeywordsCriteriaStringBuilder As New StringBuilder(256)
      messageTextKeywordsCriteriaStringBuilder.AppendLine("<MessageText_KeywordsCte> AS")
      messageTextKeywordsCriteriaStringBuilder.AppendLine("(")
      messageTextKeywordsCriteriaStringBuilder.AppendLine("    SELECT <pt>.*")
      messageTextKeywordsCriteriaStringBuilder.AppendLine("    FROM <TableToFitler> AS <pt>")
      messageTextKeywordsCriteriaStringBuilder.AppendLine("    WHERE <KeyWordWhereStatement>")
      messageTextKeywordsCriteriaStringBuilder.AppendLine(")")

      Dim messageTextKeywordsSqlWhereBuilder As New StringBuilder(256)
      ' Split() with no arguments splits on whitespace characters. Adjacent separators produce
      ' empty entries, whose pattern "%%" matches any non-null text.
      MessageText_Keywords.Split().ForEachWithIndex(Sub(s, i)
                                                      If i > 0 Then messageTextKeywordsSqlWhereBuilder.AppendLine(" AND ")
                                                      messageTextKeywordsSqlWhereBuilder.Append("<pt>.<MessageText> LIKE <ParameterName> ")
                                                      Dim messageTextKeywordsSqlParameter As SqlParameter = CreateNewSqlParameter("%" & s & "%")
                                                      ' Each iteration appends one new <ParameterName>
                                                      ' token and replaces it at once, so earlier
                                                      ' conditions, which already hold their own names,
                                                      ' are unaffected.
                                                      messageTextKeywordsSqlWhereBuilder.Replace("<ParameterName>", messageTextKeywordsSqlParameter.ParameterName)
                                                      sqlParameters.Add(messageTextKeywordsSqlParameter)
                                                    End Sub)

      ' The keyword clause still contains <pt> and <MessageText> tokens, so it must be inserted
      ' before those tokens are replaced in the outer template.
      messageTextKeywordsCriteriaStringBuilder.Replace("<KeyWordWhereStatement>", messageTextKeywordsSqlWhereBuilder.ToString())
      messageTextKeywordsCriteriaStringBuilder.Replace("<MessageText>", Message.MessageTextDescriptor.DatabaseColumnName)
      messageTextKeywordsCriteriaStringBuilder.Replace("<MessageText_KeywordsCte>", "cte_MessageText_Keywords")
      messageTextKeywordsCriteriaStringBuilder.Replace("<TableToFitler>", tableToFilter)
      messageTextKeywordsCriteriaStringBuilder.Replace("<pt>", PREVIOUS_TABLE_ALIAS)
      tableNameForNextCteFilter = "cte_MessageText_Keywords"
      sqlCteFilters.Add(messageTextKeywordsCriteriaStringBuilder.ToString())
    End If
  End Sub
  Public Property IsAnAlertReply As Boolean?
    Get
      Return Me._IsAnAlertReply
    End Get
    Set(value As Boolean?)
      Me._IsAnAlertReply = value
    End Set
  End Property
  ''' <summary>
  ''' A message counts as an alert reply when its parent message column is set. True keeps rows
  ''' where it IS NOT NULL; False keeps rows where it IS NULL. The condition is fixed text, so no
  ''' parameters are added.
  ''' </summary>
  Private Sub GenerateIsAnAlertReplyCte(ByVal tableToFilter As String, ByVal sqlCteFilters As List(Of String), ByVal sqlParameters As List(Of SqlParameter), Optional ByRef tableNameForNextCteFilter As String = Nothing)
    If IsAnAlertReply.HasValue Then
      Dim isAnAlertReplySqlStringBuilder As New StringBuilder(256)
      isAnAlertReplySqlStringBuilder.AppendLine("<IsAnAlertReplyCte> AS")
      isAnAlertReplySqlStringBuilder.AppendLine("(")
      isAnAlertReplySqlStringBuilder.AppendLine("    SELECT <pt>.*")
      isAnAlertReplySqlStringBuilder.AppendLine("    FROM <TableToFitler> AS <pt>")
      isAnAlertReplySqlStringBuilder.AppendLine("    WHERE <pt>.<ParentMessage> " + If(IsAnAlertReply.Value, "IS NOT", "IS") + " NULL")
      isAnAlertReplySqlStringBuilder.AppendLine(")")

      isAnAlertReplySqlStringBuilder.Replace("<IsAnAlertReplyCte>", "cte_IsAlertReply")
      isAnAlertReplySqlStringBuilder.Replace("<pt>", PREVIOUS_TABLE_ALIAS)
      isAnAlertReplySqlStringBuilder.Replace("<TableToFitler>", tableToFilter)
      isAnAlertReplySqlStringBuilder.Replace("<ParentMessage>", Message.ParentMessageDescriptor.DatabaseColumnName)
      tableNameForNextCteFilter = "cte_IsAlertReply"
      sqlCteFilters.Add(isAnAlertReplySqlStringBuilder.ToString())
    End If
  End Sub
  Public Property HasAnAlertReply As Boolean?
    Get
      Return Me._HasAnAlertReply
    End Get
    Set(value As Boolean?)
      Me._HasAnAlertReply = value
    End Set
  End Property
  ''' <summary>
  ''' True keeps messages whose ID appears as the parent of some row in the same source; False keeps
  ''' those whose ID does not. The subquery reads tableToFilter, not the full message table, so a
  ''' reply removed by an earlier filter no longer counts.
  ''' </summary>
  Private Sub GenerateHasAnAlertReplyCte(ByVal tableToFilter As String, ByVal sqlCteFilters As List(Of String), ByVal sqlParameters As List(Of SqlParameter), Optional ByRef tableNameForNextCteFilter As String = Nothing)
    If HasAnAlertReply.HasValue Then
      Dim hasAnAlertReplySqlStringBuilder As New StringBuilder(256)
      hasAnAlertReplySqlStringBuilder.AppendLine("<HasAnAlertReplyCte> AS")
      hasAnAlertReplySqlStringBuilder.AppendLine("(")
      hasAnAlertReplySqlStringBuilder.AppendLine("    SELECT <pt>.*")
      hasAnAlertReplySqlStringBuilder.AppendLine("    FROM <TableToFitler> AS <pt>")
      ' The inner reference uses <pt>2, which becomes pt2 once <pt> is replaced. This gives the
      ' subquery its own alias over the same source.
      hasAnAlertReplySqlStringBuilder.AppendLine("    WHERE <pt>.<MessageID> " + If(HasAnAlertReply.Value, "IN", "NOT IN") + " (SELECT <pt>2.<ParentMessageID>")
      hasAnAlertReplySqlStringBuilder.AppendLine("                               FROM <TableToFitler> <pt>2")
      ' Excluding NULL parent IDs matters for the NOT IN case, because a single NULL in the list
      ' makes NOT IN return no rows.
      hasAnAlertReplySqlStringBuilder.AppendLine("                               WHERE <pt>2.<ParentMessageID> IS NOT NULL)")
      hasAnAlertReplySqlStringBuilder.AppendLine(")")

      hasAnAlertReplySqlStringBuilder.Replace("<HasAnAlertReplyCte>", "cte_HasAnAlertReply")
      hasAnAlertReplySqlStringBuilder.Replace("<pt>", PREVIOUS_TABLE_ALIAS)
      hasAnAlertReplySqlStringBuilder.Replace("<TableToFitler>", tableToFilter)
      hasAnAlertReplySqlStringBuilder.Replace("<ParentMessageID>", Message.ParentMessageDescriptor.DatabaseColumnName)
      hasAnAlertReplySqlStringBuilder.Replace("<MessageID>", Message.MessageIDDescriptor.DatabaseColumnName)
      tableNameForNextCteFilter = "cte_HasAnAlertReply"
      sqlCteFilters.Add(hasAnAlertReplySqlStringBuilder.ToString())
    End If
  End Sub
  Public Property MessageType As Message.MessageTypeEnum?
    Get
      Return Me._MessageType
    End Get
    Set(value As Message.MessageTypeEnum?)
      Me._MessageType = value
    End Set
  End Property
  ''' <summary>
  ''' Compares the message type column with one parameter, except for WorkRelease. That value stands
  ''' for four stored types, WorkReleaseGenerated, WorkReleaseEmailed, WorkReleaseEmailedAndSMS and
  ''' WorkReleaseSMS, combined with OR, each with its own parameter.
  ''' </summary>
  Private Sub GenerateMessageTypeCte(ByVal tableToFilter As String, ByVal sqlCteFilters As List(Of String), ByVal sqlParameters As List(Of SqlParameter), Optional ByRef tableNameForNextCteFilter As String = Nothing)
    If MessageType.HasValue Then
      Dim messageTypeSqlStringBuilder As New StringBuilder(256)
      messageTypeSqlStringBuilder.AppendLine("<HasMessageTypeCte> AS")
      messageTypeSqlStringBuilder.AppendLine("(")
      messageTypeSqlStringBuilder.AppendLine("    SELECT <pt>.*")
      messageTypeSqlStringBuilder.AppendLine("    FROM <TableToFitler> AS <pt>")
      ' The four OR conditions make up the whole WHERE clause, so they need no parentheses.
      If Me.MessageType.Value = Message.MessageTypeEnum.WorkRelease Then
        messageTypeSqlStringBuilder.AppendLine("    WHERE <MessageType> = <Parameter1> OR <MessageType> = <Parameter2> OR <MessageType> = <Parameter3> OR <MessageType> = <Parameter4>")
        Dim messageTypeSqlParameter As SqlParameter = CreateNewSqlParameter(Message.MessageTypeEnum.WorkReleaseGenerated)
        messageTypeSqlStringBuilder.Replace("<Parameter1>", messageTypeSqlParameter.ParameterName)
        sqlParameters.Add(messageTypeSqlParameter)

        Dim messageTypeSqlParameter2 As SqlParameter = CreateNewSqlParameter(Message.MessageTypeEnum.WorkReleaseEmailed)
        messageTypeSqlStringBuilder.Replace("<Parameter2>", messageTypeSqlParameter2.ParameterName)
        sqlParameters.Add(messageTypeSqlParameter2)

        Dim messageTypeSqlParameter3 As SqlParameter = CreateNewSqlParameter(Message.MessageTypeEnum.WorkReleaseEmailedAndSMS)
        messageTypeSqlStringBuilder.Replace("<Parameter3>", messageTypeSqlParameter3.ParameterName)
        sqlParameters.Add(messageTypeSqlParameter3)

        Dim messageTypeSqlParameter4 As SqlParameter = CreateNewSqlParameter(Message.MessageTypeEnum.WorkReleaseSMS)
        messageTypeSqlStringBuilder.Replace("<Parameter4>", messageTypeSqlParameter4.ParameterName)
        sqlParameters.Add(messageTypeSqlParameter4)
      Else
        messageTypeSqlStringBuilder.AppendLine("    WHERE <MessageType> = <Parameter>")
        Dim messageTypeSqlParameter As SqlParameter = CreateNewSqlParameter(Me.MessageType.Value)
        messageTypeSqlStringBuilder.Replace("<Parameter>", messageTypeSqlParameter.ParameterName)
        sqlParameters.Add(messageTypeSqlParameter)
      End If

      messageTypeSqlStringBuilder.AppendLine(")")

      messageTypeSqlStringBuilder.Replace("<HasMessageTypeCte>", "cte_MessageType")
      messageTypeSqlStringBuilder.Replace("<pt>", PREVIOUS_TABLE_ALIAS)
      messageTypeSqlStringBuilder.Replace("<TableToFitler>", tableToFilter)
      messageTypeSqlStringBuilder.Replace("<MessageType>", Message.MessageTypeDescriptor.DatabaseColumnName)
      tableNameForNextCteFilter = "cte_MessageType"
      sqlCteFilters.Add(messageTypeSqlStringBuilder.ToString())
    End If
  End Sub
  Public Property FromUsers As List(Of User)
    Get
      Return Me._FromUsers
    End Get
    Set(value As List(Of User))
      Me._FromUsers = value
    End Set
  End Property
  Private Sub GenerateFromUserCte(ByVal tableToFilter As String, ByVal sqlCteFilters As List(Of String), ByVal sqlParameters As List(Of SqlParameter), Optional ByRef tableNameForNextCteFilter As String = Nothing)
    If FromUsers.Any() Then
      Dim fromUserSqlStringBuilder As New StringBuilder(256)
      fromUserSqlStringBuilder.AppendLine("<FromUserCte> AS")
      fromUserSqlStringBuilder.AppendLine("(")
      fromUserSqlStringBuilder.AppendLine("    SELECT <pt>.*")
      fromUserSqlStringBuilder.AppendLine("    FROM <TableToFitler> AS <pt>")
      fromUserSqlStringBuilder.AppendLine("    WHERE <pt>.<UserID> IN (<Parameters>)")
      fromUserSqlStringBuilder.AppendLine(")")

      ' The Select is turned into a list once because each evaluation calls CreateNewSqlParameter
      ' and makes new random names. Enumerating it twice would write names into the SQL that
      ' differ from the parameters added to the shared list.
      Dim fromUserSqlParameters As List(Of SqlParameter) = New List(Of SqlParameter)(FromUsers.Select(Function(u) CreateNewSqlParameter(u.UserID)))
      fromUserSqlStringBuilder.Replace("<Parameters>", String.Join(", ", fromUserSqlParameters.Select(Function(p) p.ParameterName)))

      fromUserSqlStringBuilder.Replace("<FromUserCte>", "cte_FromUser")
      fromUserSqlStringBuilder.Replace("<pt>", PREVIOUS_TABLE_ALIAS)
      fromUserSqlStringBuilder.Replace("<TableToFitler>", tableToFilter)
      fromUserSqlStringBuilder.Replace("<UserID>", Message.FromUserDescriptor.DatabaseColumnName)
      sqlParameters.AddRange(fromUserSqlParameters)

      tableNameForNextCteFilter = "cte_FromUser"
      sqlCteFilters.Add(fromUserSqlStringBuilder.ToString())
    End If
  End Sub
  ''' <summary>
  ''' Auto-implemented, and set to an empty list by the constructor.
  ''' </summary>
  Public Property Recipients As List(Of User)
  ''' <summary>
  ''' Keeps messages that have a MessageAlertRecipient row for any of the given user IDs, or whose
  ''' notify-everyone flag is 1. Messages sent to everyone pass whichever recipients are chosen.
  ''' </summary>
  Private Sub GenerateRecipientsCte(ByVal tableToFilter As String, ByVal sqlCteFilters As List(Of String), ByVal sqlParameters As List(Of SqlParameter), Optional ByRef tableNameForNextCteFilter As String = Nothing)
    If Recipients.Any() Then
      Dim recipientsSqlStringBuilder As New StringBuilder(256)
      recipientsSqlStringBuilder.AppendLine("<RecipientsCte> AS")
      recipientsSqlStringBuilder.AppendLine("(")
      recipientsSqlStringBuilder.AppendLine("    SELECT <pt>.*")
      recipientsSqlStringBuilder.AppendLine("    FROM <TableToFitler> AS <pt>")
      recipientsSqlStringBuilder.AppendLine("    WHERE <pt>.<MessageID> IN (SELECT DISTINCT <MessageID>")
      recipientsSqlStringBuilder.AppendLine("                               FROM <RecipientTable>")
      recipientsSqlStringBuilder.AppendLine("                               WHERE <RecipientID> IN (<Parameters>)) OR")
      recipientsSqlStringBuilder.AppendLine("          <pt>.<NotifyEveryone> = 1")
      recipientsSqlStringBuilder.AppendLine(")")

      recipientsSqlStringBuilder.Replace("<RecipientsCte>", "cte_Recipients")
      recipientsSqlStringBuilder.Replace("<pt>", PREVIOUS_TABLE_ALIAS)
      recipientsSqlStringBuilder.Replace("<TableToFitler>", tableToFilter)
      recipientsSqlStringBuilder.Replace("<MessageID>", Message.MessageIDDescriptor.DatabaseColumnName)
      recipientsSqlStringBuilder.Replace("<RecipientTable>", "MessageAlertRecipient")
      recipientsSqlStringBuilder.Replace("<RecipientID>", MessageRecipient.MessageRecipientDescriptor.DatabaseColumnName)
      recipientsSqlStringBuilder.Replace("<NotifyEveryone>", Message.NotifyEveryoneDescriptor.DatabaseColumnName)

      Dim recipientsSqlParameters As New List(Of SqlParameter)
      ' Parameters are gathered into a list first for the same reason as the from-user filter: the
      ' names written into the SQL must belong to the objects added to the shared list.
      For Each u As User In Recipients
        Dim recipientsSqlParameter As SqlParameter = CreateNewSqlParameter(u.UserID)
        recipientsSqlParameters.Add(recipientsSqlParameter)
      Next
      recipientsSqlStringBuilder.Replace("<Parameters>", String.Join(", ", recipientsSqlParameters.Select(Function(p) p.ParameterName)))
      sqlParameters.AddRange(recipientsSqlParameters)

      tableNameForNextCteFilter = "cte_Recipients"
      sqlCteFilters.Add(recipientsSqlStringBuilder.ToString())
    End If
  End Sub
  '
  ' Private Helpers
  '
  Private Function CreateNewSqlParameter(ByVal parameterValue As Object) As SqlParameter
    ' Names each parameter "@" plus a GUID with its hyphens removed, 32 hex digits. Parameters
    ' from different filters, and repeated keywords, get distinct names without a counter being
    ' passed between generators.
    Return New SqlParameter("@" & Guid.NewGuid().ToString().Replace("-", String.Empty), parameterValue)
  End Function
End Class
