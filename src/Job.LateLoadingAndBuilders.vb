' Part of the Job class that loads related data on first use and maps a job to and from its
' database row. Each Ensure method passes a loader lambda, a backing field, its descriptor and the
' caller's optional connection and transaction to LateLoadHelper, so related data can be read
' inside an open transaction. GetSaveBuilder writes properties to columns. GetLoadBuilder maps
' columns back and turns stored foreign-key Guids into objects through dictionaries the caller
' supplies. The private shared helpers build parameterised IN filters, read contract numbers and
' check whether a databuild code already exists.
Imports FenvoRix.Foundation
Imports FenvoRix.OnSiteBusinessEntities.Job
Imports System.Text
Imports System.Data.SqlClient

Partial Public Class Job
    Inherits ProductionWorkflow(Of JobActivity)
    Implements IMessageContainer,
                  OfflineSyncLog.IOfflineSynchronisable,
                  ICustomControlValueContainer,
                  IRootDocumentContainer


    ''' <summary>
    ''' The loader lambda gets a connection, a transaction and a token, and ignores the token. It
    ''' returns the job's links to databuild UDFs, built against the titles loaded just before.
    ''' </summary>
    Public Sub DocumentDatabuildUdfLinksAreLateLoaded(Optional sqlConn As SqlConnection = Nothing, Optional sqlTrans As SqlTransaction = Nothing)
        LateLoadHelper.EnsurePersistedListIsLateLoaded(Of JobDocumentDatabuildUdf)(Me,
                Function(conn, trans, token)
                    ' Documents are loaded first on the same connection and transaction, so the
                    ' link loading that follows reads within the same transaction.
                    Me.EnsureDocumentsAreLateLoaded(conn, trans)
                    Dim dbuTitles = DocumentDatabuildUdfTitle.Load(conn, trans)
                    Return JobDocumentDatabuildUdf.Load(Me, dbuTitles, conn, trans)
                End Function, m_DocumentDatabuildUdfLinks, DocumentDatabuildUdfLinksDescriptor, Job.Connectivity.GetConnection, sqlConn, sqlTrans, Nothing, Nothing)
    End Sub

    ''' <summary>
    ''' Locations are loaded through LocationLoadOptions that name this job, so only this job's
    ''' locations fill m_Locations.
    ''' </summary>
    Public Sub EnsureLocationsAreLateLoaded(Optional sqlConn As SqlConnection = Nothing, Optional sqlTrans As SqlTransaction = Nothing)
        LateLoadHelper.EnsureCollectionIsLateLoaded(Of Location, Location.LocationReferenceCollection)(Me, Function(conn, trans, token) Location.Load(New LocationLoadOptions With {.JobToLoadFor = Me}, conn, trans), m_Locations, LocationsDescriptor, Job.Connectivity.GetConnection(), sqlConn, sqlTrans, Nothing, Nothing)
    End Sub

    Public Sub EnsureSubJobRelationshipIsLateloaded(Optional sqlConn As SqlConnection = Nothing, Optional sqlTrans As SqlTransaction = Nothing)
        ' Without a stored relationship ID nothing is loaded, and m_SubJobRelationship keeps its
        ' current value.
        If m_SubJobRelationshipID.HasValue Then
            LateLoadHelper.EnsureObjectIsLateLoaded(Me, Function(sqlCon, sqlTran, token) FenvoRix.OnSiteBusinessEntities.SubJobRelationship.Load(m_SubJobRelationshipID.Value, sqlCon, sqlTran), m_SubJobRelationship, SubJobRelationshipDescriptor, Job.Connectivity.GetConnection, sqlConn, sqlTrans, Nothing, Nothing)
        End If
    End Sub

    Public Sub EnsureMessagesAreLateLoaded(Optional sqlConn As SqlConnection = Nothing, Optional sqlTrans As SqlTransaction = Nothing)
        ' The filter is added only when the helper returns True and job replies are hidden. It
        ' then keeps only messages whose ParentMessage is Nothing, which are the top-level
        ' messages.
        If LateLoadHelper.EnsureCollectionIsLateLoaded(Of Message, MessageCollection(Of Message))(Me, Function(sqlCon, sqlTran, token) Message.Load(Me, sqlCon, sqlTran), m_JobMessages, MessagesDescriptor, Job.Connectivity.GetConnection, sqlConn, sqlTrans, Nothing, Nothing) AndAlso
                                     Message.Options.ShowJobReplies = False Then
            m_JobMessages.FilterCollection.Add(Function(m As Message) m.ParentMessage Is Nothing)
        End If
    End Sub

    Protected Overrides Sub FinalizeInitializationOfActivitiesCollection(collection As WorkflowActivityList(Of JobActivity))
        MyBase.FinalizeInitializationOfActivitiesCollection(collection)
        ' The base class runs its initialisation before the collection is given its display name.
        collection.Name = "Job Activities Collection"
    End Sub

    Protected Overrides Function GetSaveBuilder() As SqlBuilder
        ' Only a new, never-saved job is blocked offline. Jobs that were already persisted can
        ' still be saved while offline.
        If Me.PersistenceState = IPersistenceState.PersistenceStateEnum.NewAndNotPersisted And Job.Connectivity.IsOffline Then Throw New Exception("Jobs cannot be Created while in offline mode.")
        Dim sqlBuilder As SqlBuilder = MyBase.GetSaveBuilder
        ' JobID is flagged as the primary key column.
        sqlBuilder.AddColumn(JobIDDescriptor, Me.JobID).IsPrimaryKeyColumn = True
        ' When m_Client is Nothing the Client column is left out of the save entirely, instead of
        ' being written as NULL.
        If m_Client IsNot Nothing Then
            sqlBuilder.AddColumn(ClientDescriptor, Me.Client.ClientID)
        End If
        sqlBuilder.AddColumn(ContractNoDescriptor, Me.ContractNo)
        ' Guid.Empty means "no relationship" and is written as NULL. A relationship not yet
        ' late-loaded is saved by its stored ID.
        sqlBuilder.AddColumn(SubJobRelationshipDescriptor, If(m_SubJobRelationship Is Nothing, m_SubJobRelationshipID.GetValueOrDefault(), m_SubJobRelationship.PrimaryKey)).SaveGuidEmptyAsNull = True
        ' A job without a master job stores Guid.Empty, and SaveGuidEmptyAsNull writes that as
        ' NULL.
        sqlBuilder.AddColumn(MasterJobDescriptor, If(Me.MasterJob Is Nothing, Guid.Empty, Me.MasterJob.JobID)).SaveGuidEmptyAsNull = True
        sqlBuilder.AddColumn(SubJobNumberDescriptor, m_SubJobNumber)
        ' The loader writes this column back into m_EndDate, not through a property.
        sqlBuilder.AddColumn(MaximumActivityPreferredCompletionDateDescriptor, Me.MaximumActivityPreferredCompletionDate)

        sqlBuilder.AddColumn(RegionDescriptor, If(Me.Region Is Nothing, Guid.Empty, Me.Region.PrimaryKey)).SaveGuidEmptyAsNull = True

        ' Address is read without a null check, so a job must have an Address before it is saved.
        sqlBuilder.AddColumn(AddressDescriptor, Me.Address.PrimaryKey)
        ' A sub-job saves a calendar only when it is a NonWorkDayGlobalCalendar, and any other
        ' calendar type becomes NULL. A top-level job saves whatever calendar it has, and NULL
        ' when it has none.
        If IsSubJob() Then
            sqlBuilder.AddColumn(GlobalCalendarDescriptor, If(GlobalCalendar IsNot Nothing AndAlso TypeOf Me.GlobalCalendar Is NonWorkDayGlobalCalendar, Me.GlobalCalendar.PrimaryKey, Guid.Empty)).SaveGuidEmptyAsNull = True
        Else
            sqlBuilder.AddColumn(GlobalCalendarDescriptor, If(GlobalCalendar Is Nothing, Guid.Empty, Me.GlobalCalendar.PrimaryKey)).SaveGuidEmptyAsNull = True
        End If


        sqlBuilder.AddColumn(ContractValueIncGSTDescriptor, Me.ContractValueIncGST)
        sqlBuilder.AddColumn(ContractValueExGSTDescriptor, Me.ContractValueExGST)
        sqlBuilder.AddColumn(DatabuildCodeDescriptor, Me.DatabuildCode)
        sqlBuilder.AddColumn(DatabuildCompanyDescriptor, Me.DatabuildCompany)
        sqlBuilder.AddColumn(GatewayProblemDescriptor, Me.GatewayProblem)
        sqlBuilder.AddColumn(GatewayWithProblemDescriptor, Me.GatewayWithProblem)
        sqlBuilder.AddColumn(HoldEndDateDescrpitor, Me.HoldEndDate)
        sqlBuilder.AddColumn(HoldStartDateDescrpitor, Me.HoldStartDate)
        sqlBuilder.AddColumn(HoldNoteDescrpitor, Me.HoldNote)
        sqlBuilder.AddColumn(NextAutoVariationReferenceDescriptor, Me.NextAutoVariationReference)
        sqlBuilder.AddColumn(SubJobSequenceDescrpitor, Me.SubJobSequence)
        Return sqlBuilder.GetSelf
    End Function

    ''' <summary>
    ''' Public, non-generic entry point that uses the generic builder with TJob set to Job.
    ''' </summary>
    Public Shared Function GetLoadBuilder(clientDict As IDictionary(Of Guid, Client),
                                          siteAddressDict As IDictionary(Of Guid, Address),
                                          workflowStatusDict As IDictionary(Of Guid, JobWorkflowStatus),
                                          globalCalendarDict As IDictionary(Of Guid, NonWorkDayGlobalCalendar),
                                          regionDict As IDictionary(Of Guid, Region)) As SqlLoadBuilderWithContext(Of Job)
        Return GetLoadBuilder(Of Job)(clientDict, siteAddressDict, workflowStatusDict, globalCalendarDict, regionDict)
    End Function
    ''' <summary>
    ''' Being generic lets types derived from Job reuse this column mapping. The New constraint lets
    ''' the entity factory create TJob instances.
    ''' </summary>
    Protected Shared Function GetLoadBuilder(Of TJob As {Job, New})(clientDict As IDictionary(Of Guid, Client),
                                                                    siteAddressDict As IDictionary(Of Guid, Address),
                                                                    workflowStatusDict As IDictionary(Of Guid, JobWorkflowStatus),
                                                                    globalCalendarDict As IDictionary(Of Guid, NonWorkDayGlobalCalendar),
                                                                    regionDict As IDictionary(Of Guid, Region)) As SqlLoadBuilderWithContext(Of TJob)
        ' A missing dictionary is replaced by an empty one so the lambdas never index Nothing. A
        ' row that holds a non-null ID absent from its dictionary still throws
        ' KeyNotFoundException when the row is read.
        If clientDict Is Nothing Then clientDict = New Dictionary(Of Guid, Client)
        If siteAddressDict Is Nothing Then siteAddressDict = New Dictionary(Of Guid, Address)
        If workflowStatusDict Is Nothing Then workflowStatusDict = New Dictionary(Of Guid, JobWorkflowStatus)
        If globalCalendarDict Is Nothing Then globalCalendarDict = New Dictionary(Of Guid, NonWorkDayGlobalCalendar)
        If regionDict Is Nothing Then regionDict = New Dictionary(Of Guid, Region)
        Dim loadBuilder = ProductionWorkflow(Of JobActivity).GetLoadBuilder(Of TJob)()
        loadBuilder.DatabaseTable = JOB_DATABASE_TABLE
        ' Each row produces a new TJob, keyed by the Guid read from the JobID column.
        loadBuilder.GetAndSetEntityFactory(Of Guid)(Function() New TJob, False).AddDataKeyElement(Of Guid)(JobIDDescriptor, Sub(dataKey, valueFromDatabase) dataKey.Element1 = valueFromDatabase)
        loadBuilder.AddColumn(Of String, TJob)(ContractNoDescriptor, Sub(c, valueFromDatabase) CType(c, Job).ContractNo = valueFromDatabase)
        loadBuilder.AddColumn(Of Decimal, TJob)(ContractValueExGSTDescriptor, Sub(c, valueFromDatabase) CType(c, Job).ContractValueExGST = valueFromDatabase)
        loadBuilder.AddColumn(Of Decimal, TJob)(ContractValueIncGSTDescriptor, Sub(c, valueFromDatabase) CType(c, Job).ContractValueIncGST = valueFromDatabase)
        ' A NULL DocumentDirectoryNumber leaves the field untouched. Otherwise only its Value is
        ' set.
        loadBuilder.AddColumn(Of Integer?, TJob)(DocumentDirectoryNumberDescriptor, Sub(c, valueFromDatabase) If valueFromDatabase.HasValue Then CType(c, Job).m_DocumentDirectoryNumber.Value = valueFromDatabase.Value)
        loadBuilder.AddColumn(Of Date, TJob)(MaximumActivityPreferredCompletionDateDescriptor, Sub(c, valueFromDatabase) CType(c, Job).m_EndDate = valueFromDatabase)
        loadBuilder.AddColumn(Of String, TJob)(DatabuildCodeDescriptor, Sub(c, valueFromDatabase) CType(c, Job).DatabuildCode = valueFromDatabase)
        loadBuilder.AddColumn(Of String, TJob)(DatabuildCompanyDescriptor, Sub(c, valueFromDatabase) CType(c, Job).DatabuildCompany = valueFromDatabase)
        loadBuilder.AddColumn(Of String, TJob)(GatewayProblemDescriptor, Sub(c, valueFromDatabase) CType(c, Job).GatewayProblem = valueFromDatabase)
        loadBuilder.AddColumn(Of GatewayApplicationEnum, TJob)(GatewayWithProblemDescriptor, Sub(c, valueFromDatabase) CType(c, Job).GatewayWithProblem = valueFromDatabase)
        loadBuilder.AddColumn(Of Date?, TJob)(HoldStartDateDescrpitor, Sub(c, valueFromDatabase) CType(c, Job).HoldStartDate = valueFromDatabase)
        loadBuilder.AddColumn(Of Date?, TJob)(HoldEndDateDescrpitor, Sub(c, valueFromDatabase) CType(c, Job).HoldEndDate = valueFromDatabase)
        loadBuilder.AddColumn(Of String, TJob)(HoldNoteDescrpitor, Sub(c, valueFromDatabase) CType(c, Job).HoldNote = valueFromDatabase)
        ' Client, Address and WorkflowStatus are read as non-nullable Guids and always looked up.
        ' Region and GlobalCalendar are nullable, and a NULL column sets the property to Nothing.
        loadBuilder.AddColumn(Of Guid, TJob)(ClientDescriptor, Sub(j, i) j.m_Client = clientDict(i))
        loadBuilder.AddColumn(Of Guid?, TJob)(RegionDescriptor, Sub(j, i) j.Region = If(i Is Nothing, Nothing, regionDict(CType(i, Guid))))
        loadBuilder.AddColumn(Of Guid, TJob)(AddressDescriptor, Sub(j, i) j.m_Address = siteAddressDict(i))
        loadBuilder.AddColumn(Of Guid?, TJob)(GlobalCalendarDescriptor, Sub(j, i) j.GlobalCalendar = If(i Is Nothing, Nothing, globalCalendarDict(CType(i, Guid))))
        loadBuilder.AddColumn(Of Guid, TJob)(WorkflowStatusDescriptor, Sub(j, i) j.WorkflowStatus = workflowStatusDict(i))
        Return loadBuilder.GetSelf
    End Function

    ''' <summary>
    ''' Opens its own connection and reads ContractNo from every row of the Jobs table, resolving
    ''' the column ordinal once through the descriptor.
    ''' </summary>
    Private Shared Function GetContractNumbers() As List(Of String)
        Dim result As New List(Of String)
        Using sqlConn As SqlConnection = Connectivity.GetSqlConnection
            Using sqlCmd As New SqlCommand("SELECT ContractNo FROM Jobs j", sqlConn)
                sqlConn.Open()
                Using sqlReader As SqlDataReader = sqlCmd.ExecuteReader()
                    Dim contractNumberOrdinal As Integer = GetOrdinal(sqlReader, ContractNoDescriptor)
                    Do While sqlReader.Read
                        ' GetString throws if a ContractNo value is NULL.
                        result.Add(sqlReader.GetString(contractNumberOrdinal))
                    Loop
                End Using
            End Using
        End Using
        Return result
    End Function

    ''' <summary>
    ''' Without a connection, it opens one, calls itself with that connection and no transaction,
    ''' and disposes the connection when the call returns. With a connection, it checks the Jobs
    ''' table column in the dbo schema using the caller's transaction.
    ''' </summary>
    Private Shared Function DatabuildCodeExists(databuildCode As String, Optional sqlConn As SqlConnection = Nothing, Optional sqlTrans As SqlTransaction = Nothing) As Boolean
        If sqlConn Is Nothing Then
            Using newSqlConn = Connectivity.GetSqlConnection()
                newSqlConn.Open()
                Return Job.DatabuildCodeExists(databuildCode, newSqlConn, Nothing)
            End Using
        Else
            Return DoesValueOccurInTable(JOB_DATABASE_TABLE, DatabuildCodeDescriptor.DatabaseColumnName, databuildCode, sqlConn, sqlTrans, "dbo")
        End If
    End Function

    ''' <summary>
    ''' Generate a SQL In Set filter based upon the provided IEnumerable
    ''' </summary>
    Private Shared Function GetColumnInSetFilter(Of TClass As Class, TResult)(columnName As String,
                                                                             tClassCollection As List(Of TClass),
                                                                             selectorFunction As Func(Of TClass, TResult),
                                                                             sqlCommand As SqlCommand,
                                                                             Optional nullDbTypeInstance As TClass = Nothing) As String
        ' Except also removes duplicates. For example, with column X, TClass Foo and items {a,
        ' Nothing, b, a}, the result is "(X IS NULL OR X IN (@Foo0,@Foo1))", where @Foo0 comes
        ' from the selector for a and @Foo1 from the selector for b. An empty list returns "()".
        Dim result As String = String.Empty
        Dim mappedObjectCollection = tClassCollection.Except({nullDbTypeInstance}).ToList
        If tClassCollection.Any(Function(tc) tc Is nullDbTypeInstance) Then
            result = columnName & " IS NULL"
        End If
        If mappedObjectCollection.Any Then
            ' Parameter names come only from the type name and index. Calling this twice on one
            ' command with the same TClass would add duplicate parameter names. The selector's
            ' result is stored as a UniqueIdentifier, so it has to yield a Guid.
            Dim paramNamePrefix As String = "@" & GetType(TClass).Name
            If Not String.IsNullOrEmpty(result) Then result &= " OR "
            result &= columnName & " IN ("
            For i As Integer = 0 To mappedObjectCollection.Count - 1
                result &= paramNamePrefix & i.ToString & ","
                ' Each distinct non-null item gets one parameter, in list order, matching the
                ' placeholder appended just before it.
                sqlCommand.Parameters.Add(paramNamePrefix & i.ToString, SqlDbType.UniqueIdentifier).Value = selectorFunction.Invoke(mappedObjectCollection(i))
            Next
            result = result.TrimEnd(","c) & ")"
        End If
        Return "(" & result & ")"
    End Function

    Private Shared Function GenerateSqlWhereStatementForMultipleColumnsOnOneDatasource(Of TClass As Class, TResult)(tClassCollection As List(Of TClass),
                                                                                                                    selectorFunction As Func(Of TClass, TResult),
                                                                                                                    sqlCommand As SqlCommand,
                                                                                                                    ParamArray columnNames As String()) As String
        Dim result As New StringBuilder(256)
        Dim paramNamePrefix As String = "@" & GetType(TClass).Name

        For Each columnName In columnNames
            ' " OR " goes before every column except the first, found by the column's position in
            ' the array.
            If Array.IndexOf(columnNames, columnName) > 0 Then result.Append(" OR ")
            result.Append(columnName).Append(" IN(")
            For i As Integer = 0 To tClassCollection.Count - 1
                If i > 0 Then result.Append(",")
                result.AppendFormat("{0}{1}", paramNamePrefix, i.ToString)
            Next
            result.Append(")")
        Next
        'Add the parameters.
        For i As Integer = 0 To tClassCollection.Count - 1
            sqlCommand.Parameters.Add(paramNamePrefix & i.ToString, SqlDbType.UniqueIdentifier).Value = selectorFunction.Invoke(tClassCollection(i))
        Next
        Return "(" & result.ToString & ")"
    End Function

    ''' <summary>
    ''' Load a job by its JobID.
    ''' </summary>
    Public Overloads Shared Function Load(filterJobID As Guid?,
                                loadType As Workflow.LoadTypeEnum,
                                sqlConn As SqlConnection,
                                Optional sqlTrans As SqlTransaction = Nothing) As Job
        ' A missing ID returns Nothing without going to the database.
        If Not filterJobID.HasValue Then Return Nothing
        Dim loadOptions As New JobLoadOptions
        If filterJobID.HasValue Then loadOptions.JobIDs.Add(filterJobID.Value)
        ' Loads through JobLoadOptions that name this single JobID, and returns Nothing when no
        ' row matches.
        Return Load(loadOptions, loadType, sqlConn, sqlTrans, Nothing).FirstOrDefault
    End Function

End Class
