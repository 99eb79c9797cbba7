' Fills activities that already exist from the database and writes them back: GetLoadBuilder maps
' the shared activity columns, and GetReferenceLoadBuilder then attaches work-chain links,
' predecessor start links, question answers and a per-user message indicator to those same objects
' through a lookup keyed by activity ID. Messages and the linked appointment item are late-loaded
' on demand. Deleting follows a fixed order that removes dependents first and the linked
' appointment last. Save, load and cancel end calls cascade to the child collections, but only to
' those already materialised. Property changes that affect scheduling raise reforecast events, and
' a new Sequence is pushed to neighbouring activities.
Imports FenvoRix.Foundation
Imports System.Collections.Concurrent
Imports System.Text
Imports FenvoRix.OnSiteBusinessEntities.User

Partial Public MustInherit Class Activity
    Inherits OnSiteBusinessEntityBaseWithSavePattern

#Region " GENERAL METHODS "
    ''' <summary>
    ''' Builds a root builder over the activity table, joined to the filter table under the alias
    ''' cw, and hangs child builders off it for start links, answers and, when a user is logged in,
    ''' the message indicator. Every child resolves rows to activities already in the lookup rather
    ''' than creating new ones. Each start link read is also added to predecessorOutput, so the
    ''' caller gets the loaded links back once the load has run.
    ''' </summary>
    Public Shared Function GetReferenceLoadBuilder(Of TActivity As Activity)(activities As IEnumerable(Of TActivity), activityFilterTableName As String, activityFilterTableIdentifierColumn As String, activityDatabaseTable As String, activityActivityIdDatabaseColumnName As String, activityFilterIdentifierDatabaseColumnName As String, questionAnswerDatabaseTableName As String, questionAnswerActivityDatabaseColumnName As String, predecessorDatabaseTable As String, predecessorWorkflowColumnDescriptor As BusinessEntityPropertyDescriptor, predecessorFilterIdentifierDatabaseColumn As String, activityMessageDatabaseTableName As String, predecessorOutput As ConcurrentBag(Of ActivityStartLink)) As NewOnSiteSqlLoadBuilder(Of TActivity)

        ' ToDictionary throws an ArgumentException if two activities share a PrimaryKey, so the
        ' input must hold each activity once.
        Dim activityLookupDictionary As Dictionary(Of Guid, TActivity) = activities.ToDictionary(Function(a) a.PrimaryKey)
        ' The root builder comes from GetWorkChainLoadBuilder, so it reads only activity rows that
        ' have a previous work-chain activity and writes that link onto the existing objects.
        Dim activityLoadBuilder = GetWorkChainLoadBuilder(activityLookupDictionary)
        With activityLoadBuilder
            .SqlTable = activityDatabaseTable
            ' The join is written as a template and its placeholders are swapped one at a time.
            ' For a filter table T and columns F and K it becomes " INNER JOIN T cw on <alias>.F =
            ' cw.K", with the alias taken from the builder.
            .SqlTableJoinQuery = " INNER JOIN <FilterTableName> cw on <DatabaseTableAlias>.<ActivityFilterIdentifier> = cw.<ActivityFilterTableIdentifier>"
            .SqlTableJoinQuery = .SqlTableJoinQuery.Replace("<FilterTableName>", activityFilterTableName)
            ' The alias is read from the builder itself, so the join matches whatever alias the
            ' builder uses for the activity table.
            .SqlTableJoinQuery = .SqlTableJoinQuery.Replace("<DatabaseTableAlias>", .SqlTableAlias)
            .SqlTableJoinQuery = .SqlTableJoinQuery.Replace("<ActivityFilterIdentifier>", activityFilterIdentifierDatabaseColumnName)
            .SqlTableJoinQuery = .SqlTableJoinQuery.Replace("<ActivityFilterTableIdentifier>", activityFilterTableIdentifierColumn)
        End With

        'Predecessors
        Dim predecessorServiceQuestionLookupDictionary = activities.Select(Function(a) a.Service).Distinct.SelectMany(Function(s) s.Questions).ToDictionary(Function(q) q.PrimaryKey)

        ' Start links are loaded with the workflow column and the same lookup. The answer lookup
        ' built just above throws if two distinct services list a question with the same key.
        With activityLoadBuilder.AddLoadBuilder(ActivityStartLink.GetLoadBuilder(predecessorDatabaseTable, predecessorWorkflowColumnDescriptor, activityLookupDictionary))
            ' Indexing the lookup throws KeyNotFoundException when a link names a predecessor
            ' outside the loaded activities, so the filter table must cover both ends of every
            ' link it returns.
            .AddColumn(ActivityStartLink.PredecessorDescriptor, Sub(link As ActivityStartLink, value As Guid)
                                                                    link.SetPredecessor(activityLookupDictionary(value))
                                                                    predecessorOutput.Add(link)
                                                                End Sub)
            ' This join keys on the link row's own predecessor filter column, so only links whose
            ' predecessor belongs to the filtered set are read.
            .SqlTableJoinQuery = " INNER JOIN <FilterTableName> cw on <DatabaseTableAlias>.<PredecessorFilterIdentifier> = cw.<ActivityFilterTableIdentifier>"
            .SqlTableJoinQuery = .SqlTableJoinQuery.Replace("<FilterTableName>", activityFilterTableName)
            .SqlTableJoinQuery = .SqlTableJoinQuery.Replace("<DatabaseTableAlias>", .SqlTableAlias)
            .SqlTableJoinQuery = .SqlTableJoinQuery.Replace("<PredecessorFilterIdentifier>", predecessorFilterIdentifierDatabaseColumn)
            .SqlTableJoinQuery = .SqlTableJoinQuery.Replace("<ActivityFilterTableIdentifier>", activityFilterTableIdentifierColumn)
        End With

        'Question Answers
        With activityLoadBuilder.AddLoadBuilder(QuestionAnswer.GetLoadBuilder(activityLookupDictionary, predecessorServiceQuestionLookupDictionary))
            ' Answer rows hold only their activity's key, so they must pass through the activity
            ' table (alias ca) to reach the filter table.
            .DatabaseTable = questionAnswerDatabaseTableName
            Dim joinStatement = New StringBuilder(256)
            joinStatement.AppendLine("INNER JOIN <ActivityTable> ca ON <DatabaseTableAlias>.<QuestionAnswerAcitivty> = ca.<ActivityActivityID>")
            joinStatement.AppendLine("INNER JOIN <ActivityFilterTable> cw ON ca.<ActivityFilterIdentifier> = cw.<ActivityFilterTableIdentifier>")
            joinStatement.Replace("<ActivityTable>", activityDatabaseTable)
            joinStatement.Replace("<DatabaseTableAlias>", .DatabaseTableAlias)
            joinStatement.Replace("<QuestionAnswerAcitivty>", questionAnswerActivityDatabaseColumnName)
            joinStatement.Replace("<ActivityActivityID>", activityActivityIdDatabaseColumnName)
            joinStatement.Replace("<ActivityFilterTable>", activityFilterTableName)
            joinStatement.Replace("<ActivityFilterIdentifier>", activityFilterIdentifierDatabaseColumnName)
            joinStatement.Replace("<ActivityFilterTableIdentifier>", activityFilterTableIdentifierColumn)
            .DatabaseTableJoinQuery = joinStatement.ToString
            ' Each answer is handed to its activity's collection through AddFromDataBase. An
            ' answer whose activity key is not in the lookup throws KeyNotFoundException.
            .AddColumn(QuestionAnswer.ActivityDescriptor, Sub(qa As QuestionAnswer, value As Guid) activityLookupDictionary(value).QuestionAnswers.AddFromDataBase(qa))
        End With

        ' The indicator is worked out for the current user, so with no user this builder is
        ' skipped and the activities' indicator field keeps whatever value it already had.
        If CurrentlyLoggedInUser IsNot Nothing Then
            activityLoadBuilder.AddLoadBuilder(Of TActivity)(GetMessageIndicatorLoadBuilder(activityLookupDictionary,
                                                       activityDatabaseTable,
                                                       activityMessageDatabaseTableName,
                                                       activityFilterIdentifierDatabaseColumnName,
                                                       activityFilterTableName,
                                                       activityFilterTableIdentifierColumn))
        End If

        ' GetSelf hands back the root builder with all children attached. The caller runs it after
        ' the activities themselves have been created.
        Return activityLoadBuilder.GetSelf

    End Function

    ''' <summary>
    ''' Adds no new entities. Every row is matched to an activity already in the lookup, and its
    ''' WorkChainPreviousActivityID links it to the previous activity of its work chain. A previous
    ''' activity that is not among the loaded ones leaves the link empty. The caller sets the table
    ''' and the filter join.
    ''' </summary>
    Private Shared Function GetWorkChainLoadBuilder(Of TActivity As Activity)(activityLookupDictionary As Dictionary(Of Guid, TActivity)) As NewOnSiteSqlLoadBuilder(Of TActivity)
        ' Creates no entities. Every row must map to a key in the lookup, or the constructor
        ' function throws KeyNotFoundException.
        Dim lb As New NewOnSiteSqlLoadBuilder(Of TActivity)
        With lb
            .SetBusinessEntityConstructorFunction(ActivityIDDescriptor, Function(activityID) activityLookupDictionary(activityID))
            ' The activities are already loading, and their caller ends the load.
            .BeginLoadEntity = False
            ' Both flags are off so that reading these extra rows does not start or end a load on
            ' activities that are already mid-load.
            .EndLoadEntity = False
            ' The column is nullable, but the where clause below drops null rows, so
            ' GetValueOrDefault never has to stand in Guid.Empty for a real row.
            .AddColumn(Of TActivity, Guid?)(WorkChainPreviousActivityDescriptor, Sub(a, previousActivityID) a.WorkChainPreviousActivity = IDictionary_Of.GetValueOrDefault(activityLookupDictionary, previousActivityID.GetValueOrDefault))
            ' Activities whose previous-activity column is null return no row at all, so their
            ' WorkChainPreviousActivity is not touched by this load.
            .WhereBuilder.Where(WorkChainPreviousActivityDescriptor, NullOp.IsNotNull)
        End With
        Return lb
    End Function

    ''' <summary>
    ''' Adds no new entities. For every activity of the filter table already in the lookup it reads
    ''' the message indicator that GetMessageIndicatorSqlColumn works out for the current user. The
    ''' indicator is a computed column, so it is selected through a CROSS APPLY aliased mi.
    ''' </summary>
    Private Shared Function GetMessageIndicatorLoadBuilder(Of TActivity As Activity)(activityLookupDictionary As Dictionary(Of Guid, TActivity), activityDatabaseTable As String, activityMessageDatabaseTableName As String, activityFilterIdentifierDatabaseColumnName As String, activityFilterTableName As String, activityFilterTableIdentifierColumn As String) As NewOnSiteSqlLoadBuilder(Of TActivity)
        ' Reuses the activity table and the lookup, like the work-chain builder, so it only adds
        ' the indicator to activities that already exist.
        Dim lb As New NewOnSiteSqlLoadBuilder(Of TActivity)
        With lb
            .SqlTable = activityDatabaseTable
            .SetBusinessEntityConstructorFunction(ActivityIDDescriptor, Function(activityID) activityLookupDictionary(activityID))
            .BeginLoadEntity = False
            .EndLoadEntity = False
            ' A StringBuilder is used here because the indicator subquery adds several hundred
            ' characters to the join text.
            Dim joinStatement = New StringBuilder(1024)
            joinStatement.AppendLine(" INNER JOIN <FilterTableName> cw on <DatabaseTableAlias>.<ActivityFilterIdentifier> = cw.<ActivityFilterTableIdentifier>")
            joinStatement.AppendLine(" CROSS APPLY (SELECT <MessageIndicatorColumn>) mi")
            joinStatement.Replace("<FilterTableName>", activityFilterTableName)
            joinStatement.Replace("<ActivityFilterIdentifier>", activityFilterIdentifierDatabaseColumnName)
            joinStatement.Replace("<ActivityFilterTableIdentifier>", activityFilterTableIdentifierColumn)
            ' The subquery is built with the literal token "<DatabaseTableAlias>" as its alias.
            ' This must run before the next line, which swaps every copy of that token, including
            ' the ones just inserted, for the real alias.
            joinStatement.Replace("<MessageIndicatorColumn>", GetMessageIndicatorSqlColumn(activityMessageDatabaseTableName, "<DatabaseTableAlias>"))
            joinStatement.Replace("<DatabaseTableAlias>", .SqlTableAlias)
            .SqlTableJoinQuery = joinStatement.ToString
            ' The indicator column is read from the CROSS APPLY alias mi, not from the activity
            ' table. Its integer is cast straight to MessageIndicatorEnum and written to the
            ' backing field.
            .AddColumn(Of TActivity, Integer)(MessageIndicatorDescriptor, Sub(a, indicator) a.m_MessageIndicator = CType(indicator, MessageIndicatorEnum)).TableAlias = "mi"
        End With
        Return lb
    End Function

    ''' <summary>
    ''' The columns every activity table holds, mapped as the job load reads them. The subclass
    ''' sets the table, the entity factory and its own columns. The service must be in serviceDict;
    ''' a provider or user key that is not in its lookup leaves that reference Nothing. The work
    ''' chain, links, answers and message indicator come from GetReferenceLoadBuilder.
    ''' </summary>
    Public Shared Function GetLoadBuilder(Of TActivity As Activity)(serviceDict As IDictionary(Of Guid, Service), serviceProviderDict As IDictionary(Of Guid, ServiceProvider), userDict As IDictionary(Of Guid, User)) As SqlLoadBuilderWithContext(Of TActivity)
        ' The base builder supplies the columns shared by every entity with the save pattern, and
        ' the lines below add the activity columns on top.
        Dim loadBuilder As SqlLoadBuilderWithContext(Of TActivity) = OnSiteBusinessEntityBaseWithSavePattern.GetLoadBuilder3G(Of TActivity)()
        ' Indexing serviceDict throws KeyNotFoundException for an unknown service, unlike the
        ' provider and user lookups below, which fall back to Nothing.
        loadBuilder.AddColumn(Of Guid, TActivity)(ServiceDescriptor, Sub(a, valueFromDatabase) a.Service = serviceDict(valueFromDatabase))
        loadBuilder.AddColumn(Of Guid?, TActivity)(ServiceProviderDescriptor, Sub(a, valueFromDatabase) a.ServiceProvider = If(valueFromDatabase.HasValue, IDictionary_Of.GetValueOrDefault(serviceProviderDict, valueFromDatabase.Value), Nothing))
        loadBuilder.AddColumn(Of Guid?, TActivity)(UserDescriptor, Sub(a, valueFromDatabase) a.User = If(valueFromDatabase.HasValue, IDictionary_Of.GetValueOrDefault(userDict, valueFromDatabase.Value), Nothing))
        loadBuilder.AddColumn(Of Integer, TActivity)(SequenceDescriptor, Sub(a, valueFromDatabase) a.Sequence = valueFromDatabase)
        loadBuilder.AddColumn(Of Integer, TActivity)(OffsetDescriptor, Sub(a, valueFromDatabase) a.Offset = valueFromDatabase)
        loadBuilder.AddColumn(Of Integer, TActivity)(DurationDescriptor, Sub(a, valueFromDatabase) a.Duration = valueFromDatabase)
        loadBuilder.AddColumn(Of Integer, TActivity)(BaselineOffsetDescriptor, Sub(a, valueFromDatabase) a.BaselineOffset = valueFromDatabase)
        loadBuilder.AddColumn(Of Integer, TActivity)(BaselineDurationDescriptor, Sub(a, valueFromDatabase) a.BaselineDuration = valueFromDatabase)
        loadBuilder.AddColumn(Of Boolean, TActivity)(MilestoneDescriptor, Sub(a, valueFromDatabase) a.Milestone = valueFromDatabase)
        loadBuilder.AddColumn(Of String, TActivity)(ServiceDescriptionFreeTextOverrideDescriptor, Sub(a, valueFromDatabase) a.ServiceDescriptionFreeTextOverride = valueFromDatabase)
        loadBuilder.AddColumn(Of Boolean, TActivity)(ReforecastBaselinesDescriptor, Sub(a, valueFromDatabase) a.ReforecastBaselines = valueFromDatabase)
        loadBuilder.AddColumn(Of Boolean, TActivity)(NotApplicableDescriptor, Sub(a, valueFromDatabase) a.NotApplicable = valueFromDatabase)
        loadBuilder.AddColumn(Of Boolean, TActivity)(MasterSubBulkChangeableDescriptor, Sub(a, valueFromDatabase) a.MasterSubBulkChangeable = valueFromDatabase)
        loadBuilder.AddColumn(Of Date?, TActivity)(BookedStartDateDescriptor, Sub(a, valueFromDatabase) a.BookedStartDate = valueFromDatabase)
        ' Both forecasted dates go through their Set methods instead of property setters, and they
        ' are read as non-nullable Date.
        loadBuilder.AddColumn(Of Date, TActivity)(ForecastedStartDateDescriptor, Sub(a, valueFromDatabase) a.SetForecastedStartDate(valueFromDatabase))
        loadBuilder.AddColumn(Of Date?, TActivity)(StartDateDescriptor, Sub(a, valueFromDatabase) a.StartDate = valueFromDatabase)
        loadBuilder.AddColumn(Of Date?, TActivity)(BookedCompletionDateDescriptor, Sub(a, valueFromDatabase) a.BookedCompletionDate = valueFromDatabase)
        loadBuilder.AddColumn(Of Date, TActivity)(ForecastedCompletionDateDescriptor, Sub(a, valueFromDatabase) a.SetForecastedCompletionDate(valueFromDatabase))
        loadBuilder.AddColumn(Of Date?, TActivity)(CompletionDateDescriptor, Sub(a, valueFromDatabase) a.CompletionDate = valueFromDatabase)
        ' A null LateCompletion from the database becomes an empty string, so the property is
        ' never Nothing after a load.
        loadBuilder.AddColumn(Of String, TActivity)(LateCompletionDescriptor, Sub(a, valueFromDatabase) a.LateCompletion = If(valueFromDatabase, String.Empty))
        loadBuilder.AddColumn(Of Boolean, TActivity)(IsContractTriggerDescriptor, Sub(a, valueFromDatabase) a.IsContractTrigger = valueFromDatabase)
        loadBuilder.AddColumn(Of Boolean, TActivity)(IsContractComparisonDescriptor, Sub(a, valueFromDatabase) a.IsContractComparison = valueFromDatabase)
        loadBuilder.AddColumn(Of Integer?, TActivity)(ClientPortalContractWeightDescriptor, Sub(a, valueFromDatabase) a.ClientPortalContractWeight = valueFromDatabase)
        loadBuilder.AddColumn(Of Boolean?, TActivity)(ClientPortalProgressActivityDescriptor, Sub(a, valueFromDatabase) a.ClientPortalProgressActivity = valueFromDatabase)
        loadBuilder.AddColumn(Of Boolean, TActivity)(AutoCarbonCopyUponCompletionDescriptor, Sub(a, valueFromDatabase) a.AutoCarbonCopyUponCompletion = valueFromDatabase)
        loadBuilder.AddColumn(Of Boolean, TActivity)(ShouldWorkChainPropagateBookedStartDateDescriptor, Sub(a, valueFromDatabase) a.ShouldWorkChainPropagateBookedStartDate = valueFromDatabase)
        loadBuilder.AddColumn(Of Boolean, TActivity)(ShouldWorkChainPropagateCompletionNADescriptor, Sub(a, valueFromDatabase) a.ShouldWorkChainPropagateCompletionNA = valueFromDatabase)
        Return loadBuilder.GetSelf
    End Function

    ''' <summary>
    ''' Subclasses may override this. The base version reads Workflow.PrimaryKey, so it needs
    ''' Workflow to be set.
    ''' </summary>
    Public Overridable Function GetParentWorkflowID() As Guid
        Return Workflow.PrimaryKey
    End Function
#End Region

#Region " MESSAGES "
    ''' <summary>
    ''' Subclasses that keep question answers override this. The base version always throws.
    ''' </summary>
    Public Overridable Function GetQuestionAnswerDatabaseTableName() As String
        Throw New NotImplementedException(Me.GetType.Name & " does not support saving Question Answers.")
    End Function

    ''' <summary>
    ''' SaveDeleted calls this on every delete, so any subclass that is ever deleted must override
    ''' it.
    ''' </summary>
    Public Overridable Function GetPredecessorDatabaseTableName() As String
        Throw New NotImplementedException(Me.GetType.Name & " does not support saving Predecessors.")
    End Function

    ''' <summary>
    ''' Paired with GetPredecessorDatabaseTableName. The base version always throws.
    ''' </summary>
    Public Overridable Function GetPredecessorWorkflowColumnDescriptor() As BusinessEntityPropertyDescriptor
        Throw New NotImplementedException(Me.GetType.Name & " does not support saving Predecessors.")
    End Function
    ''' <summary>
    ''' This procedure makes sure that the messages are late loaded for this activity.
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub EnsureMessagesAreLateLoaded(Optional sqlConn As SqlClient.SqlConnection = Nothing, Optional sqlTrans As SqlClient.SqlTransaction = Nothing)
        ' The helper is called only while the backing field is still Nothing, so the filter and
        ' the ListChanged handler below are attached only on that first load path.
        If m_Messages Is Nothing Then
            If LateLoadHelper.EnsureCollectionIsLateLoaded(Of Message, MessageCollection(Of Message), MessageCollection(Of Message))(Me,
                                                                                                                           Function(conn, trans, cancellationToken) Message.Load(Me, conn, trans),
                                                                                                                           m_Messages,
                                                                                                                           Function() New MessageCollection(Of Message),
                                                                                                                           MessagesDescriptor,
                                                                                                                           OnSiteBusinessEntityBase.Connectivity.GetConnection,
                                                                                                                           sqlConn,
                                                                                                                           sqlTrans) Then
                ' When replies are hidden, the filter keeps only top-level messages, meaning those
                ' whose ParentMessage is Nothing.
                If Not Message.Options.ShowActivityReplies Then m_Messages.FilterCollection.Add(Function(m) m.ParentMessage Is Nothing)
                AddHandler m_Messages.ListChanged, AddressOf m_Messages_ListChanged
            End If
        End If
    End Sub

    Public Sub EnsureLinkedAppointmentItemReferenceIsLateLoaded(Optional sqlConn As SqlClient.SqlConnection = Nothing, Optional sqlTrans As SqlClient.SqlTransaction = Nothing)
        ' With no LinkedAppointmentItemReferenceID, nothing is loaded and no handler is attached.
        If LinkedAppointmentItemReferenceID.HasValue AndAlso LateLoadHelper.EnsureObjectIsLateLoaded(Me,
                                                                                       Function(sqlCon, sqlTran, token) AppointmentItemReference.LoadAppointmentItemByID(LinkedAppointmentItemReferenceID.Value, sqlCon, sqlTran),
                                                                                       m_LinkedAppointmentItemReference,
                                                                                       LinkedAppointmentItemReferenceDescriptor,
                                                                                       OnSiteBusinessEntityBase.Connectivity.GetConnection,
                                                                                       sqlConn,
                                                                                       sqlTrans) Then
            ' On a completed activity the booked start date is left alone. Otherwise it is copied
            ' from the appointment's StartDate.
            If Not IsComplete Then
                SafeInvoke(Sub()
                               BookedStartDate = LinkedAppointmentItemReference.StartDate
                           End Sub,
                           False)
            End If

            ' From here on, changes to the appointment reach
            ' m_LinkedAppointmentItemReference_PropertyChanged.
            AddHandler m_LinkedAppointmentItemReference.PropertyChanged, AddressOf m_LinkedAppointmentItemReference_PropertyChanged
        End If
    End Sub

    ''' <summary>
    ''' Returns one CASE expression whose WHENs are tested in order. No message links gives 0. No
    ''' message that notifies everyone or has a listed type, with the user not an alert recipient,
    ''' gives 1. No notify-everyone message with the user not a recipient gives 4. No message of a
    ''' listed type gives 2. Anything else gives 8. For example, a single notify-everyone message of
    ''' an unlisted type fails the second and third tests and yields 2.
    ''' </summary>
    Public Shared Function GetMessageIndicatorSqlColumn(activityMessageIntersectTable As String, tableAlias As String) As String
        Dim sql = New StringBuilder(256)
        sql.AppendLine("(SELECT CASE WHEN NOT EXISTS(SELECT NULL FROM <ActivityMessageTable> amt WHERE amt.<ActivityID> = <TableAlias>.<ActivityID>) THEN <NoMessages>")
        sql.AppendLine("             WHEN NOT EXISTS(SELECT NULL FROM <ActivityMessageTable> amt INNER JOIN <MessageTable> m on amt.<MessageID> = m.<MessageID> WHERE amt.<ActivityID> = <TableAlias>.<ActivityID> AND (m.<NotifyEveryone> = 1 OR m.<MessageType> in <WorkReleaseEnumValues>)) AND")
        sql.AppendLine(" 	              NOT EXISTS(SELECT NULL FROM <ActivityMessageTable> amt INNER JOIN <MessageAlertRecipientTable> mar on amt.<MessageID> = mar.<MessageID> WHERE amt.<ActivityID> = <TableAlias>.<ActivityID> AND mar.<RecipientID> = <Recipient>) THEN <HasMessages>")
        sql.AppendLine("             WHEN NOT EXISTS(SELECT NULL FROM <ActivityMessageTable> amt INNER JOIN <MessageTable> m on amt.<MessageID> = m.<MessageID> WHERE amt.<ActivityID> = <TableAlias>.<ActivityID> AND m.<NotifyEveryone> = 1) AND")
        sql.AppendLine(" 	              NOT EXISTS(SELECT NULL FROM <ActivityMessageTable> amt INNER JOIN <MessageAlertRecipientTable> mar on amt.<MessageID> = mar.<MessageID> WHERE amt.<ActivityID> = <TableAlias>.<ActivityID> AND mar.<RecipientID> = <Recipient>) THEN <HasWorkReleaseMessages>")
        sql.AppendLine("             WHEN NOT EXISTS(SELECT NULL FROM <ActivityMessageTable> amt INNER JOIN <MessageTable> m on amt.<MessageID> = m.<MessageID> WHERE amt.<ActivityID> = <TableAlias>.<ActivityID> AND m.<MessageType> in <WorkReleaseEnumValues>) THEN <IsRecipient>")
        sql.Append("             ELSE <HasWorkReleaseMessagesAndIsRecipient> END) AS <MessageIndicator>")
        sql.Replace("<ActivityID>", ActivityIDDescriptor.DatabaseColumnName)
        sql.Replace("<MessageIndicator>", MessageIndicatorDescriptor.DatabaseColumnName)
        sql.Replace("<MessageTable>", "[Message]")
        sql.Replace("<MessageID>", Message.MessageIDDescriptor.DatabaseColumnName)
        sql.Replace("<NotifyEveryone>", Message.NotifyEveryoneDescriptor.DatabaseColumnName)
        sql.Replace("<MessageType>", Message.MessageTypeDescriptor.DatabaseColumnName)
        sql.Replace("<MessageIndicator>", MessageIndicatorDescriptor.DatabaseColumnName)
        ' The VB tuple is passed to String.Join as a single object, so its ToString supplies the
        ' text "(4, 5, 8, 9, 12)", parentheses included, which the IN clause needs.
        sql.Replace("<WorkReleaseEnumValues>", String.Join(",", (4, 5, 8, 9, 12)))
        sql.Replace("<MessageAlertRecipientTable>", "MessageAlertRecipient")
        sql.Replace("<RecipientID>", MessageRecipient.MessageRecipientDescriptor.DatabaseColumnName)
        ' With no user, a freshly generated Guid stands in as the recipient, so the recipient
        ' tests never match and only the message checks decide the result.
        sql.Replace("<Recipient>", If(CurrentlyLoggedInUser Is Nothing, DataHelperModule.GetSqlValueAsString(Guid.NewGuid),
                                                                          DataHelperModule.GetSqlValueAsString(CurrentlyLoggedInUser.UserID)))
        ' These five results are powers of two or zero and are read back as MessageIndicatorEnum
        ' by the load builder.
        sql.Replace("<NoMessages>", 0.ToString)
        sql.Replace("<HasMessages>", 1.ToString)
        sql.Replace("<IsRecipient>", 2.ToString)
        sql.Replace("<HasWorkReleaseMessages>", 4.ToString)
        sql.Replace("<HasWorkReleaseMessagesAndIsRecipient>", 8.ToString)
        ' The table and alias are replaced last, so a caller can pass a placeholder such as
        ' "<DatabaseTableAlias>" as tableAlias and replace it afterwards.
        sql.Replace("<ActivityMessageTable>", activityMessageIntersectTable)
        sql.Replace("<TableAlias>", tableAlias)
        Return sql.ToString
    End Function
#End Region

#Region " SAVE PATTERN "

    ''' <summary>
    ''' The activity's key and the columns that GetLoadBuilder reads. Service must be set.
    ''' </summary>
    Protected Overrides Function GetSaveBuilder() As SqlBuilder
        ' The base builder's columns come first, then the activity key is marked as the primary
        ' key column.
        Dim builder As SqlBuilder = MyBase.GetSaveBuilder()
        builder.AddColumn(ActivityIDDescriptor, PrimaryKey).IsPrimaryKeyColumn = True
        ' Service.PrimaryKey is dereferenced without a check, so saving an activity with no
        ' Service throws a NullReferenceException.
        builder.AddColumn(ServiceDescriptor, Service.PrimaryKey)
        ' The null-conditional operator writes a null provider or user key when none is set.
        builder.AddColumn(ServiceProviderDescriptor, ServiceProvider?.ServiceProviderID)
        builder.AddColumn(UserDescriptor, User?.UserID)
        builder.AddColumn(SequenceDescriptor, Sequence)
        builder.AddColumn(OffsetDescriptor, Offset)
        builder.AddColumn(DurationDescriptor, Duration)
        builder.AddColumn(BaselineOffsetDescriptor, BaselineOffset)
        builder.AddColumn(BaselineDurationDescriptor, BaselineDuration)
        builder.AddColumn(MilestoneDescriptor, Milestone)
        builder.AddColumn(ServiceDescriptionFreeTextOverrideDescriptor, ServiceDescriptionFreeTextOverride)
        builder.AddColumn(ReforecastBaselinesDescriptor, ReforecastBaselines)
        builder.AddColumn(NotApplicableDescriptor, NotApplicable)
        builder.AddColumn(MasterSubBulkChangeableDescriptor, MasterSubBulkChangeable)
        builder.AddColumn(BookedStartDateDescriptor, BookedStartDate)
        builder.AddColumn(ForecastedStartDateDescriptor, ForecastedStartDate)
        builder.AddColumn(StartDateDescriptor, StartDate)
        builder.AddColumn(BookedCompletionDateDescriptor, BookedCompletionDate)
        builder.AddColumn(ForecastedCompletionDateDescriptor, ForecastedCompletionDate)
        builder.AddColumn(CompletionDateDescriptor, CompletionDate)
        builder.AddColumn(LateCompletionDescriptor, LateCompletion)
        builder.AddColumn(IsContractTriggerDescriptor, IsContractTrigger)
        builder.AddColumn(IsContractComparisonDescriptor, IsContractComparison)
        builder.AddColumn(ClientPortalContractWeightDescriptor, ClientPortalContractWeight)
        builder.AddColumn(ClientPortalProgressActivityDescriptor, ClientPortalProgressActivity)
        builder.AddColumn(AutoCarbonCopyUponCompletionDescriptor, AutoCarbonCopyUponCompletion)
        builder.AddColumn(ShouldWorkChainPropagateBookedStartDateDescriptor, ShouldWorkChainPropagateBookedStartDate)
        builder.AddColumn(ShouldWorkChainPropagateCompletionNADescriptor, ShouldWorkChainPropagateCompletionNA)
        Return builder.GetSelf
    End Function

    ''' <summary>
    ''' Deletes dependents before the activity row, and the linked appointment after it. The
    ''' function name doubles as the running total of affected rows.
    ''' </summary>
    Protected Overrides Function SaveDeleted(sqlConn As SqlClient.SqlConnection, ByVal Optional sqlTrans As SqlClient.SqlTransaction = Nothing) As Integer
        SaveDeleted = 0
        'Predecessors
        If m_Predecessors IsNot Nothing Then
            ' Loaded predecessor links are marked removed and then saved, which deletes their
            ' rows.
            RemoveAllPredecessors()
            SaveDeleted += Save(Predecessors, sqlConn, sqlTrans)
        End If
        ' This DELETE removes every stored link in which this activity is the predecessor,
        ' including links whose other end was never loaded.
        Dim predecessorIDParameter = CreateNewSqlParameter(ActivityStartLink.PredecessorDescriptor, PrimaryKey, Nothing)
        Dim sql As New StringBuilder("DELETE FROM <Table> WHERE <PredecessorID> = <Predecessor>")
        sql.Replace("<Table>", GetPredecessorDatabaseTableName)
        sql.Replace("<PredecessorID>", ActivityStartLink.PredecessorDescriptor.DatabaseColumnName)
        sql.Replace("<Predecessor>", predecessorIDParameter.ParameterName)
        Using sqlCmd = New SqlClient.SqlCommand(sql.ToString, sqlConn, sqlTrans)
            sqlCmd.Parameters.Add(predecessorIDParameter)
            SaveDeleted += sqlCmd.ExecuteNonQuery
        End Using
        'Successors
        RemoveAllSuccessors()
        'Messages
        If IsPropertyUsed(MessagesDescriptor, IsPropertyUsedIntentEnum.Save) Then
            ' Messages are late-loaded on the same connection and transaction so they can be
            ' removed and saved inside this delete.
            EnsureMessagesAreLateLoaded(sqlConn, sqlTrans)
            Messages.RemoveAll()
            SaveDeleted += Save(Messages, sqlConn, sqlTrans)
        End If
        'LinkedAppointmentItemReference
        If IsPropertyUsed(LinkedAppointmentItemReferenceDescriptor, IsPropertyUsedIntentEnum.Save) Then
            ' Loading here makes sure the current appointment is known before the parked ones are
            ' deleted.
            EnsureLinkedAppointmentItemReferenceIsLateLoaded(sqlConn, sqlTrans)
            ' Appointments already unlinked and parked in the delete bucket are deleted here; the
            ' current one is deleted last, below.
            If m_LinkedAppointmentItemReferenceDeleteBucket IsNot Nothing Then SaveDeleted += m_LinkedAppointmentItemReferenceDeleteBucket.Sum(Function(itm) OnSiteBusinessEntityBaseWithSavePattern.SaveDeleted(itm, sqlConn, sqlTrans))
        End If
        'QuestionAnswers
        QuestionAnswers.RemoveAll()
        ' Answers are always marked removed and deleted, whether or not they were loaded before.
        SaveDeleted += SaveDeleted(QuestionAnswers, sqlConn, sqlTrans)
        ' The service provider is saved, not deleted, because it outlives the activity.
        If m_ServiceProvider IsNot Nothing Then SaveDeleted += ServiceProvider.SaveEntity(sqlConn, sqlTrans)
        ' Only now is the activity's own row deleted, after everything that points at it has gone.
        SaveDeleted += MyBase.SaveDeleted(sqlConn, sqlTrans)
        ' Called again because the earlier call only runs when the appointment property is used
        ' for saving.
        EnsureLinkedAppointmentItemReferenceIsLateLoaded(sqlConn, sqlTrans)
        'Linked Appointment Item reference has to be the last item deleted as it can cause cascade deleting of activity.
        If LinkedAppointmentItemReference IsNot Nothing Then SaveDeleted += SaveDeleted(LinkedAppointmentItemReference, sqlConn, sqlTrans)
        ' The alias is written to the trace after all deletes have run.
        LogFile.EnterTrace("Activity.SaveDeleted", "Activity (" & GetAlias() & ") has been removed from the database")
    End Function

    ''' <summary>
    ''' Only child collections whose backing fields are already set are saved, so saving never
    ''' late-loads anything. Successor links are not saved from here.
    ''' </summary>
    Protected Overrides Function SaveDependencies(sqlConn As SqlClient.SqlConnection, ByVal Optional sqlTrans As SqlClient.SqlTransaction = Nothing) As Integer
        Dim cnt = MyBase.SaveDependencies(sqlConn, sqlTrans)
        'Messages
        If m_Messages IsNot Nothing Then
            cnt += Save(Messages, sqlConn, sqlTrans)
        End If
        'Predecessors
        If m_Predecessors IsNot Nothing Then
            cnt += Save(Predecessors, sqlConn, sqlTrans)
        End If
        'QuestionAnswers
        If m_QuestionAnswers IsNot Nothing Then
            cnt += Save(QuestionAnswers, sqlConn, sqlTrans)
        End If
        If m_ServiceProvider IsNot Nothing Then cnt += ServiceProvider.SaveEntity(sqlConn, sqlTrans)
        Return cnt
    End Function
    'Intentionally does not implement the base class's SaveEntity method.
    Public Function SaveLinkedAppointmentItem(sqlConn As SqlClient.SqlConnection, ByVal Optional sqlTrans As SqlClient.SqlTransaction = Nothing) As Integer
        ' Returns 0 with no write when PersistenceState is 0 and the option to update appointment
        ' references is off. Note that And evaluates both sides.
        If PersistenceState = 0 And Not Options.ShouldUpdateAppointmentItemReferences Then
            Return 0
        End If

        ' The activity key comes from the first element of DataKey, and its descriptor supplies
        ' both the parameter name and the column.
        Dim activityKey = DataKey.Element1
        Dim activityID = New SqlClient.SqlParameter("@" & activityKey.PropertyDescriptor.Name, activityKey.Value)
        Dim linkedAppointmentItemReferenceParameterName = "@" & LinkedAppointmentItemReferenceDescriptor.Name
        ' With no linked appointment the parameter carries DBNull, so the UPDATE clears the
        ' column.
        Dim linkedAppointmentItemReferenceID = If(LinkedAppointmentItemReference IsNot Nothing,
                                                  New SqlClient.SqlParameter(linkedAppointmentItemReferenceParameterName, CObj(LinkedAppointmentItemReference.PrimaryKey)),
                                                  New SqlClient.SqlParameter(linkedAppointmentItemReferenceParameterName, DBNull.Value))
        Dim sql As New StringBuilder(128)
        ' For example, it becomes "UPDATE <table> SET <appointment column> = @<descriptor name>
        ' WHERE <key column> = @<key name>", with both values passed as parameters.
        sql.Append("UPDATE <ActivityTable> SET <AppointmentColumn> = <AppointmentID> WHERE <Activity> = <ActivityID>")
        sql.Replace("<ActivityTable>", DatabaseTableName)
        sql.Replace("<AppointmentColumn>", LinkedAppointmentItemReferenceDescriptor.DatabaseColumnName)
        sql.Replace("<AppointmentID>", linkedAppointmentItemReferenceParameterName)
        sql.Replace("<Activity>", activityKey.PropertyDescriptor.DatabaseColumnName)
        sql.Replace("<ActivityID>", activityID.ParameterName)
        Dim cnt As Integer
        Using sqlCmd = New SqlClient.SqlCommand(sql.ToString, sqlConn, sqlTrans)
            sqlCmd.Parameters.Add(activityID)
            sqlCmd.Parameters.Add(linkedAppointmentItemReferenceID)
            cnt += sqlCmd.ExecuteNonQuery
        End Using

        ' The parked appointments are deleted after the UPDATE, so the row no longer points at
        ' them when they go.
        If m_LinkedAppointmentItemReferenceDeleteBucket IsNot Nothing Then m_LinkedAppointmentItemReferenceDeleteBucket.ForEach(Sub(itm) cnt += SaveDeleted(itm, sqlConn, sqlTrans))

        ' Only activities that implement IOfflineSynchronisable get a sync log entry for the
        ' appointment change.
        Dim synchronisable = TryCast(Me, OfflineSyncLog.IOfflineSynchronisable)
        If synchronisable IsNot Nothing Then
            cnt += OfflineSyncLog.Insert(synchronisable, LinkedAppointmentItemReferenceDescriptor, OfflineSyncLog.ActionEnum.Update, sqlConn, sqlTrans)
        End If

        Return cnt
    End Function

    ''' <summary>
    ''' Call this once the save has finished. Until then, SaveLinkedAppointmentItem passes the same
    ''' bucket to SaveDeleted on every call.
    ''' </summary>
    Public Sub LinkedAppointmentItemEndSaveData()
        m_LinkedAppointmentItemReferenceDeleteBucket = Nothing
    End Sub

#End Region

#Region " VALIDATION "

    ''' <summary>
    ''' Base checks run first, then duration, the override text (skipped while loading), both
    ''' forecasted dates and the question answers.
    ''' </summary>
    Public Overrides Sub Validate()
        MyBase.Validate()
        ValidateIntegerProperty(DurationDescriptor, m_Duration)
        ValidateServiceDescriptionFreeTextOverride()
        ValidateDateProperty(ForecastedStartDateDescriptor, ForecastedStartDate)
        ValidateDateProperty(ForecastedCompletionDateDescriptor, ForecastedCompletionDate)
        QuestionAnswers.Validate()
    End Sub

    Public Overrides ReadOnly Property HasErrors As Boolean
        Get
            ' Answer errors make the activity report errors even when its own properties are
            ' valid.
            Return If(QuestionAnswers IsNot Nothing AndAlso QuestionAnswers.HasErrors, True, MyBase.HasErrors)
        End Get
    End Property

    ''' <summary>
    ''' The free-text override is not validated while loading, so values read from the database are
    ''' not flagged.
    ''' </summary>
    Private Sub ValidateServiceDescriptionFreeTextOverride()
        If Not IsLoading Then
            ValidateStringProperty(ServiceDescriptionFreeTextOverrideDescriptor, ServiceDescriptionFreeTextOverride)
        End If
    End Sub
#End Region

#Region " STATUS EVENTS "

    ''' <summary>
    ''' Does nothing unless a save is in progress, and then cancels only the child collections that
    ''' were materialised.
    ''' </summary>
    Protected Overrides Sub CancelSaveEntityInternal()
        If IsSaving Then
            MyBase.CancelSaveEntityInternal()
            If m_Messages IsNot Nothing Then Messages.CancelSaveEntities()
            If m_Predecessors IsNot Nothing Then Predecessors.CancelSaveEntities()
            If m_QuestionAnswers IsNot Nothing Then QuestionAnswers.CancelSaveEntities()
            If m_ServiceProvider IsNot Nothing Then ServiceProvider.CancelSaveEntity()
        End If
    End Sub

    ''' <summary>
    ''' Mirrors the cancel path: the base first, then each materialised child collection and the
    ''' service provider.
    ''' </summary>
    Protected Overrides Sub EndSaveEntityInternal()
        If IsSaving Then
            MyBase.EndSaveEntityInternal()
            If m_Messages IsNot Nothing Then Messages.EndSaveEntities()
            If m_Predecessors IsNot Nothing Then Predecessors.EndSaveEntities()
            If m_QuestionAnswers IsNot Nothing Then QuestionAnswers.EndSaveEntities()
            If m_ServiceProvider IsNot Nothing Then ServiceProvider.EndSaveEntity()
        End If
    End Sub

    ''' <summary>
    ''' Runs during a load or a reload. The service provider is read through its property here
    ''' instead of its backing field.
    ''' </summary>
    Protected Overrides Sub EndLoadEntityInternal()
        If IsLoading Or IsReloading Then
            MyBase.EndLoadEntityInternal()
            If m_Messages IsNot Nothing Then Messages.EndLoadEntities()
            If m_Predecessors IsNot Nothing Then Predecessors.EndLoadEntities()
            If m_QuestionAnswers IsNot Nothing Then QuestionAnswers.EndLoadEntities()
            If ServiceProvider IsNot Nothing Then ServiceProvider.EndLoadEntity()
            If m_Predecessors IsNot Nothing Then Predecessors.EndLoadEntities()
        End If
    End Sub
#End Region

#Region " EVENTS "
    ''' <summary>
    ''' Reports whether a change to the given descriptor should trigger a reforecast. For example,
    ''' DurationDescriptor returns True and SequenceDescriptor returns False.
    ''' </summary>
    Private Shared Function IsReforecastNeededForChangedProperty(changedPropertyDescriptor As BusinessEntityPropertyDescriptor) As Boolean
        ' The set is held only weakly, so the garbage collector may free it, and it is rebuilt on
        ' the next call after that.
        Static DescriptorCache As WeakReference(Of HashSet(Of BusinessEntityPropertyDescriptor))
        'found out that referencing the shared members/methods in the static initializer will causing a circular reference during the creation of the shared variables.
        Dim reforecastNeededPropertyDescriptorsSet As HashSet(Of BusinessEntityPropertyDescriptor) = Nothing
        ' On the first call DescriptorCache is Nothing, the null-conditional yields Nothing, and
        ' the If treats that as False, so the set is built.
        If DescriptorCache?.TryGetTarget(reforecastNeededPropertyDescriptorsSet) Then
            Return reforecastNeededPropertyDescriptorsSet.Contains(changedPropertyDescriptor)
        Else
            reforecastNeededPropertyDescriptorsSet = New HashSet(Of BusinessEntityPropertyDescriptor) From
                                                     {Activity.OffsetDescriptor,
                                                      Activity.DurationDescriptor,
                                                      Activity.BookedStartDateDescriptor,
                                                      Activity.StartDateDescriptor,
                                                      Activity.CompletionDateDescriptor,
                                                      Activity.ReforecastBaselinesDescriptor,
                                                      Activity.BookedCompletionDateDescriptor}

            ' The WeakReference object is created once and then only retargeted, so the Static
            ' variable keeps the same reference from then on.
            If DescriptorCache Is Nothing Then
                DescriptorCache = New WeakReference(Of HashSet(Of BusinessEntityPropertyDescriptor))(reforecastNeededPropertyDescriptorsSet)
            Else
                DescriptorCache.SetTarget(reforecastNeededPropertyDescriptorsSet)
            End If
            Return reforecastNeededPropertyDescriptorsSet.Contains(changedPropertyDescriptor)
        End If
    End Function

    ''' <summary>
    ''' No event is raised while loading, or when nobody is subscribed.
    ''' </summary>
    Protected Overridable Sub OnActivityReforecasted(ByVal e As ActivityReforecastedEventArgs)
        If Not IsLoading AndAlso ActivityReforecastedEvent IsNot Nothing Then RaiseEvent ActivityReforecasted(Me, e)
    End Sub

    Protected Sub OnReforecastNeeded(ByVal e As EventArgs)
        ' Also suppressed while the primary activity collection has reforecasting switched off.
        If Not IsLoading AndAlso Not IsPrimaryActivityCollectionReforecastSuppressed() AndAlso ReforecastNeededEvent IsNot Nothing Then RaiseEvent ReforecastNeeded(Me, e)
    End Sub

    Protected Sub OnReforecastTriggered(propertyDescriptor As BusinessEntityPropertyDescriptor)
        ' Subscribers receive the changed descriptor's own PropertyChangedEventArgs.
        If Not IsLoading AndAlso ReforecastTriggeredEvent IsNot Nothing Then RaiseEvent ReforecastTriggered(Me, propertyDescriptor.PropertyChangedEventArgs)
    End Sub

    ''' <summary>
    ''' Base notification runs first. Then a scheduling change raises ReforecastNeeded before
    ''' ReforecastTriggered, and the workflow is told last.
    ''' </summary>
    Protected Overrides Sub OnPropertyChanged(propertyDescriptor As BusinessEntityPropertyDescriptor, Optional behaviour As PropertyChangeBehaviourEnum = Nothing)
        MyBase.OnPropertyChanged(propertyDescriptor, behaviour)
        If Not IsLoading AndAlso IsReforecastNeededForChangedProperty(propertyDescriptor) Then
            OnReforecastNeeded(EventArgs.Empty)
            OnReforecastTriggered(propertyDescriptor)
        End If
        ' The direct predecessors and successors are told of a new Sequence, so their link views
        ' show it. ToList takes a snapshot before SetSequence runs on each one.
        If propertyDescriptor Is SequenceDescriptor And Not IsLoading Then
            Predecessors.GetActivities.ToList.ForEach(Sub(act) act.SetSequence(Sequence))
            Successors.GetActivities.ToList.ForEach(Sub(act) act.SetSequence(Sequence))
        End If
        ' The workflow is notified of every property change, including changes made during
        ' loading, and is skipped when no workflow is set.
        Workflow?.ProcessActivityPropertyChanged(Me, propertyDescriptor.Name)
    End Sub

#End Region
End Class
