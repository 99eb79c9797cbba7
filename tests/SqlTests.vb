Imports System.Data.SqlClient

''' <summary>
''' The SQL that src's entities, load options, upgrade scripts and message filter make, read
''' without a server, and rows mapped into src's entities from DataTable readers.
''' </summary>
Public Class SqlTests

    ''' <summary>Address with its save builder reachable (GetSaveBuilder is protected).</summary>
    Private Class TestAddress
        Inherits Address
        ''' <summary>
        ''' Passes True to the Address constructor, whereas the row-mapping test below gives the
        ''' load builder New Address(False); an address built this way, with no load yet, saves as
        ''' an INSERT, as the first test shows.
        ''' </summary>
        Public Sub New()
            MyBase.New(True)
        End Sub
        ''' <summary>
        ''' Returns whatever the protected GetSaveBuilder gives. The tests only ask it for a command
        ''' and then read the command's text and parameters, so nothing is sent to a server.
        ''' </summary>
        Public Function SaveBuilder() As SqlBuilder
            Return GetSaveBuilder()
        End Function
    End Class

    ''' <summary>
    ''' Each parameter is named after its column with an '@' in front, so the descriptor's column
    ''' name finds the parameter for a property. The collection's indexer throws when the builder
    ''' added no such parameter, which fails the test before any assertion runs.
    ''' </summary>
    Private Shared Function ParameterValue(command As SqlCommand, descriptor As BusinessEntityPropertyDescriptor) As Object
        Return command.Parameters("@" & descriptor.DatabaseColumnName).Value
    End Function

    <Fact>
    Public Sub NewAddressSavesWithInsertOfItsColumns()
        ' Only two properties are set, yet the INSERT still carries the key and the unset post
        ' code as parameters, so a new entity writes its columns whether or not they were set.
        Dim address As New TestAddress With {.Address1 = "1 Main St", .Suburb = "Carlton"}
        Using command = address.SaveBuilder().GetCommand(Address.ADDRESS_DATABASE_TABLE)
            Assert.StartsWith("INSERT INTO [Address] (", command.CommandText)
            Assert.Contains("[" & Address.Address1Descriptor.DatabaseColumnName & "]", command.CommandText)
            Assert.Equal("1 Main St", ParameterValue(command, Address.Address1Descriptor))
            ' The entity's key is sent as a parameter of the INSERT, so a new address holds its
            ' key before anything is saved.
            Assert.Equal(address.PrimaryKey, ParameterValue(command, Address.AddressIDDescriptor))
            ' An unset column goes as NULL, not as an empty string.
            Assert.Equal(DBNull.Value, ParameterValue(command, Address.PostCodeDescriptor))
        End Using
    End Sub

    <Fact>
    Public Sub ChangedAddressSavesWithUpdateByItsKey()
        Dim address As New TestAddress
        ' Values set between BeginLoadEntity and EndLoadEntity count as loaded. The save after the
        ' later change is therefore an UPDATE, not the INSERT that a new address gets.
        address.BeginLoadEntity()
        address.Address1 = "1 Main St"
        address.EndLoadEntity()
        address.Address1 = "2 High St"
        Using command = address.SaveBuilder().GetCommand(Address.ADDRESS_DATABASE_TABLE)
            Dim keyColumn = Address.AddressIDDescriptor.DatabaseColumnName
            Assert.StartsWith("UPDATE [Address]", command.CommandText)
            ' TrimEnd lets trailing whitespace from the builder pass. The statement must end by
            ' comparing the key column with the parameter of the same name, so only this row is
            ' updated.
            Assert.EndsWith("WHERE [" & keyColumn & "] = @" & keyColumn, command.CommandText.TrimEnd())
            ' The key is used only to find the row and is never among the columns set.
            Assert.DoesNotContain("SET [" & keyColumn & "]", command.CommandText)
            Assert.Equal("2 High St", ParameterValue(command, Address.Address1Descriptor))
        End Using
    End Sub

    <Fact>
    Public Sub AddressLoadSelectsItsTableWithTheWhereAsParameter()
        Dim id = Guid.NewGuid()
        ' GetLoadBuilder is called on the type and takes no entity. The WHERE is added to its
        ' WhereBuilder before CreateCommand, which then writes both the select list and the
        ' condition.
        Dim builder = Address.GetLoadBuilder()
        builder.WhereBuilder.Where(Address.AddressIDDescriptor, Op.Equals, id)
        Using command = builder.CreateCommand()
            Assert.Contains("FROM [Address] t", command.CommandText)
            Assert.Contains("t.[" & Address.Address1Descriptor.DatabaseColumnName & "]", command.CommandText)
            ' The builder chooses the parameter's name, so the test reads it from the command
            ' instead of assuming one. Single also checks that the Guid became exactly one
            ' parameter.
            Dim parameter = command.Parameters.Cast(Of SqlParameter).Single()
            Assert.Contains("WHERE (t.[" & Address.AddressIDDescriptor.DatabaseColumnName & "] = " & parameter.ParameterName & ")", command.CommandText)
            Assert.Equal(id, parameter.Value)
        End Using
    End Sub

    <Fact>
    Public Sub AddressRowsAreMappedIntoAddresses()
        Dim id = Guid.NewGuid()
        Dim table As New DataTable
        ' The reader has only three of the entity's columns, so the loader fills what each row
        ' carries. The DBNull suburb reaches the property as null or empty.
        table.Columns.Add(Address.AddressIDDescriptor.DatabaseColumnName, GetType(Guid))
        table.Columns.Add(Address.Address1Descriptor.DatabaseColumnName, GetType(String))
        table.Columns.Add(Address.SuburbDescriptor.DatabaseColumnName, GetType(String))
        table.Rows.Add(id, "1 Main St", DBNull.Value)
        Dim builder = Address.GetLoadBuilder()
        ' The load builder makes each entity through this function, here the Address constructor
        ' with False rather than the True used for saving.
        builder.BusinessEntityConstructorFunction = Function() New Address(False)
        Dim loaded = builder.Load(table.CreateDataReader()).Single()
        Assert.Equal(id, loaded.PrimaryKey)
        Assert.Equal("1 Main St", loaded.Address1)
        Assert.True(String.IsNullOrEmpty(loaded.Suburb))
        ' Load has ended the loading state of the entity it returns.
        Assert.False(loaded.IsLoading)
    End Sub

    <Fact>
    Public Sub RowsWithTheSameKeyMapIntoOneEntity()
        Dim id = Guid.NewGuid()
        Dim table As New DataTable
        table.Columns.Add(AppointmentItemReference.AppointmentItemReferenceIDDescriptor.DatabaseColumnName, GetType(Guid))
        table.Columns.Add(AppointmentItemReference.SubjectDescriptor.DatabaseColumnName, GetType(String))
        table.Rows.Add(id, "Site visit")
        table.Rows.Add(id, "Site visit")
        table.Rows.Add(Guid.NewGuid(), "Handover")
        ' Rows are keyed by their ID. The two rows with the same ID give one entity and the third
        ' row another, so three rows become two entities, with the first key first.
        Dim loaded = AppointmentItemReference.GetLoadBuilder().Load(table.CreateDataReader())
        Assert.Equal(2, loaded.Count)
        Assert.Equal(id, loaded(0).PrimaryKey)
        Assert.Equal("Site visit", loaded(0).Subject)
    End Sub

    <Fact>
    Public Sub ClientRowsMapIntoClientsKeyedByTheirID()
        ' Nothing is passed as the builder's argument. The same builder first writes its SELECT
        ' and then maps the rows, so both halves use one set of column names.
        Dim builder = Client.GetLoadBuilder(Nothing)
        Using command = builder.CreateCommand()
            ' The table constant is placed after FROM as it stands, with no brackets added by the
            ' test.
            Assert.Contains("FROM " & Client.CLIENT_DATABASE_TABLE & " t", command.CommandText)
            Assert.Contains("t.[" & Client.ClientIDDescriptor.DatabaseColumnName & "]", command.CommandText)
        End Using
        Dim id = Guid.NewGuid()
        Dim table As New DataTable
        table.Columns.Add(Client.ClientIDDescriptor.DatabaseColumnName, GetType(Guid))
        table.Columns.Add(Client.EntityCodeDescriptor.DatabaseColumnName, GetType(String))
        table.Rows.Add(id, "E42")
        ' Only the key and entity code columns are given, and ClientID is read back as the key the
        ' row carried.
        Dim loaded = builder.Load(table.CreateDataReader()).Single()
        Assert.Equal(id, loaded.ClientID)
        Assert.Equal("E42", loaded.EntityCode)
    End Sub

    <Fact>
    Public Sub ClientFilterTableSqlTakesTheNameAsParameter()
        ' The name contains an apostrophe. Pasted into the text, the quote would end the SQL
        ' string, so the test checks that the name travels only as a parameter.
        Dim options As New ClientLoadOptions With {.EitherName = "O'Brien"}
        Dim filterSql = options.GetFilterTableSql()
        ' The filter table holds one ClientID per matching client, declared NOT NULL, under the
        ' name the options supply.
        Assert.StartsWith("CREATE TABLE " & options.FilterTableName & " ([" & Client.ClientIDDescriptor.DatabaseColumnName & "] uniqueidentifier NOT NULL", filterSql.SqlString)
        Assert.Contains("FROM dbo.[Client] c", filterSql.SqlString)
        Assert.DoesNotContain("O'Brien", filterSql.SqlString)
        Assert.DoesNotContain("<", filterSql.SqlString)
        ' The parameter carries the name exactly as given, with the apostrophe undoubled, since
        ' the server never parses it as SQL text.
        Assert.Equal("O'Brien", filterSql.SqlParameters.Single().Value)
    End Sub

    <Fact>
    Public Sub CustomFieldFiltersBecomeExistsAndNotExistsOnTheValueTable()
        Dim textField As New CustomControl(CustomControl.CustomControlTypeEnum.Field)
        ' There are two field controls: one filtered on a text value, the other on Nothing, which
        ' asks for clients with no value for that field.
        Dim emptyField As New CustomControl(CustomControl.CustomControlTypeEnum.Field)
        Dim options As New ClientLoadOptions
        options.CustomFieldValues.Add(New CustomControlValueDatabaseFilter(textField) With {.Value = "pump"})
        options.CustomFieldValues.Add(New CustomControlValueDatabaseFilter(emptyField) With {.Value = Nothing})
        ' Each filter adds an EXISTS or NOT EXISTS subquery on the value table, correlated on
        ' ClientID, to the filter table SQL.
        Dim filterSql = options.GetFilterTableSql()
        Dim clientID = Client.ClientIDDescriptor.DatabaseColumnName
        Assert.Contains("EXISTS (SELECT NULL FROM ClientCustomControlValue ccv", filterSql.SqlString)
        Assert.Contains("WHERE ccv." & clientID & " = c." & clientID & " AND (", filterSql.SqlString)
        ' The empty filter matches a NULL value, or no value row at all.
        Assert.Contains("NOT EXISTS (SELECT NULL FROM ClientCustomControlValue ccv", filterSql.SqlString)
        Assert.DoesNotContain("<", filterSql.SqlString)
        Dim values = filterSql.SqlParameters.Select(Function(p) p.Value).ToList()
        ' There are three parameters in all: each field's ID, plus one value for the text filter.
        ' The empty filter adds only its field ID and no value of its own.
        Assert.Equal(3, values.Count)
        Assert.Contains(textField.CustomControlID, values)
        Assert.Contains(emptyField.CustomControlID, values)
        Assert.Contains("pump", values)
    End Sub

    <Fact>
    Public Sub SchemaUpgradeRunsOnlyTheScriptsAboveTheDatabaseVersionInOrder()
        ' GetScriptsToRun gives the scripts whose version is above the one passed, in ascending
        ' order.
        Dim management = OscDatabaseSchemaManagement.Instance()
        ' From version 75 that is 76 then 77, and from 77 nothing. From 0, Range(60, 18) gives
        ' every version from 60 through 77 without a gap.
        Assert.Equal({76, 77}, management.GetScriptsToRun(75).Select(Function(s) s.SqlScriptVersion))
        Assert.Empty(management.GetScriptsToRun(77))
        Assert.Equal(Enumerable.Range(60, 18), management.GetScriptsToRun(0).Select(Function(s) s.SqlScriptVersion))
    End Sub

    <Fact>
    Public Sub MessageFilterForAlertRepliesNamesItsColumns()
        ' Item1 of the result is the SQL and Item2 its parameters. HasAnAlertReply adds a subquery
        ' over the parent message column, and Subject adds a pattern parameter.
        Dim generator As New MessageSqlFilterGenerator With {.HasAnAlertReply = True, .Subject = "pump"}
        Dim result = generator.GenerateFilterTableSqlStatement()
        Dim messageID = Message.MessageIDDescriptor.DatabaseColumnName
        Assert.Contains("WHERE pt." & messageID & " IN (SELECT pt2." & Message.ParentMessageDescriptor.DatabaseColumnName, result.Item1)
        Assert.DoesNotContain("<", result.Item1)
        ' The subject is wrapped in % on both sides, so it matches anywhere within the subject and
        ' not only the whole of it.
        Assert.Equal("%pump%", result.Item2.Single().Value)
        ' The matching IDs are inserted into the table variable @MessageFilterTable rather than
        ' returned directly.
        Assert.Contains("INSERT @MessageFilterTable", result.Item1)
    End Sub

    <Fact>
    Public Sub MessageFilterWithoutFiltersTakesEveryMessageAndKeywordsAreEachRequired()
        ' With no filter set, the statement reads every row of [Message] and needs no parameters.
        Dim all = New MessageSqlFilterGenerator().GenerateFilterTableSqlStatement()
        Assert.EndsWith("FROM [Message]", all.Item1.TrimEnd())
        Assert.Empty(all.Item2)
        ' The keyword text is split at the space into one pattern per word, each wrapped in %. Two
        ' words give two parameters joined by AND, so a message must contain both, and the final
        ' select reads from the cte_MessageText_Keywords CTE.
        Dim keywords = New MessageSqlFilterGenerator With {.MessageText_Keywords = "pump valve"}.GenerateFilterTableSqlStatement()
        Assert.Equal({"%pump%", "%valve%"}, keywords.Item2.Select(Function(p) CStr(p.Value)))
        Assert.Contains(" AND ", keywords.Item1)
        Assert.EndsWith("FROM cte_MessageText_Keywords", keywords.Item1.TrimEnd())
    End Sub

    <Fact>
    Public Sub JobSumsTheDaysOfItsStoppages()
        Dim job As New Job With {.AllowWorkflowStatusRecalculation = False}
        job.Activities.Add(New JobActivity With {.Stoppage = JobActivity.StoppageTypeEnum.ClaimableStoppageIncEot, .Duration = 3})
        job.Activities.Add(New JobActivity With {.Stoppage = JobActivity.StoppageTypeEnum.NonReportableStoppage, .Duration = 4})
        job.Activities.Add(New JobActivity With {.Duration = 5})
        ' TotalStoppageDayCount sums the Duration of activities that have a stoppage type: 3 + 4 =
        ' 7, and the activity with no stoppage adds nothing. Given a type, only that type's 3 days
        ' count.
        Assert.Equal(7, job.TotalStoppageDayCount())
        Assert.Equal(3, job.TotalStoppageDayCount(JobActivity.StoppageTypeEnum.ClaimableStoppageIncEot))
    End Sub

    <Fact>
    Public Sub PersonJobRelationshipRowsAreKeyedByPersonAndJob()
        Dim person As New Person With {.FirstName = "Jane"}
        Dim job As New Job With {.AllowWorkflowStatusRecalculation = False}
        Dim table As New DataTable
        table.Columns.Add(PersonRelationship.PersonDescriptor.DatabaseColumnName, GetType(Guid))
        table.Columns.Add(PersonJobRelationship.JobDescriptor.DatabaseColumnName, GetType(Guid))
        table.Columns.Add("ContactIDAlias", GetType(Guid))
        table.Columns.Add("JobIDAlias", GetType(Guid))
        ' Both the descriptor columns and the alias columns carry the same two IDs, which the
        ' builder looks up in the dictionaries it is given.
        table.Rows.Add(person.PrimaryKey, job.JobID, person.PrimaryKey, job.JobID)
        ' The builder takes the persons and jobs already held, keyed by ID, so a loaded
        ' relationship points at those instances rather than at new ones.
        Dim builder = PersonJobRelationship.GetLoadBuilder(New Dictionary(Of Guid, Person) From {{person.PrimaryKey, person}}, New Dictionary(Of Guid, Job) From {{job.JobID, job}})
        ' Loaded with its person and job: ending the relationship's load ends theirs.
        person.BeginLoadEntity()
        job.BeginLoadEntity()
        Dim loaded = builder.Load(table.CreateDataReader()).Single()
        Assert.Same(person, loaded.Person)
        Assert.Same(job, loaded.Job)
        ' Or, unlike OrElse, evaluates both flags, and either one still loading fails the test.
        Assert.False(person.IsLoading Or job.IsLoading)
        ' The relationship's key is made from the person's ID and the job's ID together, person
        ' first and job second.
        Assert.Equal(New DataKey(Of Guid, Guid)(PersonRelationship.PersonDescriptor, person.PrimaryKey, PersonJobRelationship.JobDescriptor, job.JobID), loaded.DataKey)
    End Sub

    <Fact>
    Public Sub LoadedPersonKeepsTheCreatorOfItsRow()
        Dim table As New DataTable
        table.Columns.Add(Person.PersonIDDescriptor.DatabaseColumnName, GetType(Guid))
        table.Columns.Add(OnSiteBusinessEntityBaseWithSavePattern.CreatedByDescriptor.DatabaseColumnName, GetType(String))
        table.Columns.Add(OnSiteBusinessEntityBaseWithSavePattern.CreatedOnDescriptor.DatabaseColumnName, GetType(Date))
        table.Rows.Add(Guid.NewGuid(), "creator-1", #1/2/2020 3:04:05 AM#)
        ' Only the key and the two creation columns are given. Person's generic load builder is
        ' asked for Person itself, with Nothing as its argument.
        Dim loaded = Person.GetLoadBuilder(Of Person)(Nothing).Load(table.CreateDataReader()).Single()
        Assert.Equal("creator-1", loaded.CreatedBy)
        ' The stored time is taken as UTC and returned in local time: in a zone ten hours ahead of
        ' UTC, a stored 3:04 AM reads as 1:04 PM.
        Assert.Equal(DateTime.SpecifyKind(#1/2/2020 3:04:05 AM#, DateTimeKind.Utc).ToLocalTime(), loaded.CreatedOn)
    End Sub

    <Fact>
    Public Sub EntitiesWithoutDataKeyInsertTheirRows()
        ' As OfflineSyncLog writes a sync-log entry and OscStoredFilter a new filter.
        Dim entry As New OfflineSyncLog.SyncLogEntry With {.TableName = "Job", .ID = Guid.NewGuid()}
        ' The builder is made from the entry, yet its columns come only from the AddColumn calls,
        ' in call order, giving the column list TableName then ID.
        Dim logBuilder As SqlBuilder = New OnSiteSaveCreatedSqlBuilder(entry)
        logBuilder.AddColumn(OfflineSyncLog.SyncLogEntry.TableNameDescriptor, entry.TableName)
        logBuilder.AddColumn(OfflineSyncLog.SyncLogEntry.IDDescriptor, entry.ID)
        Using command = logBuilder.GetCommand(OfflineSyncLog.SyncLogEntry.SYNC_LOG_DATABASE_TABLE)
            Assert.StartsWith("INSERT INTO SyncLog ([TableName], [ID])", command.CommandText)
            ' Each parameter is named after its column with '@' in front, as ParameterValue also
            ' relies on.
            Assert.Equal(entry.ID, command.Parameters("@ID").Value)
        End Using
        Dim filter As New OscStoredFilter
        Dim filterBuilder As New OnSiteSaveCreatedSqlBuilder(filter)
        ' The filter is given a single column, so its INSERT carries exactly one parameter, the
        ' new StoredFilterID.
        filterBuilder.AddColumn(CsStoredFilter.StoredFilterIDDescriptor, filter.StoredFilterID)
        Using command = filterBuilder.GetCommand(OscStoredFilter.STORED_FILTER_DATABASE_TABLE)
            Assert.Equal(filter.StoredFilterID, command.Parameters.Cast(Of SqlParameter).Single().Value)
        End Using
    End Sub

    <Fact>
    Public Sub LiteralsWrittenIntoTheTextKeepTheirLettersAndTheirDates()
        ' The client name search and the custom-field filters write their values into the text.
        Assert.Contains("LIKE N'%Zoë%'", New ClientOldLoadOptions With {.EitherName = "Zoë"}.GetClientFilterTable())
        Dim dateField As New CustomControl(CustomControl.CustomControlTypeEnum.Field) With {.ValueType = CustomControl.CustomControlValueTypeEnum.DateAndTime}
        ' GetCustomFieldFilter takes the filters, the outer alias, the key column and the value
        ' table, and returns condition text with the values written in as literals; the N prefix
        ' in the name search keeps non-ASCII letters Unicode.
        Dim filters As New List(Of CustomControlValueDatabaseFilter) From {New CustomControlValueDatabaseFilter(dateField) With {.Value = #6/1/2025 2:30:00 PM#}}
        ' ISO 8601 with a T reads the same under DATEFORMAT dmy.
        Assert.Contains("= '2025-06-01T14:30:00.000'", CustomControlValueDatabaseFilter.GetCustomFieldFilter(filters, "c", "ClientID", "ClientCustomControlValue"))
    End Sub

    <Fact>
    Public Sub CustomDateFieldFilterRestoredFromItsStoredRangeMatchesTheDatesInTheRange()
        Dim dateField As New CustomControl(CustomControl.CustomControlTypeEnum.Field) With {.ValueType = CustomControl.CustomControlValueTypeEnum.Date}
        Dim june As New DateRangePickerState With {.DateType = DateRangePickerState.DateTypeEnum.BetweenDates, .Date1 = #6/1/2025#, .Date2 = #6/30/2025#, .Active = True}
        ' As a stored search filter restores it: the range is read back from its text.
        Dim filters As New List(Of CustomControlValueDatabaseFilter) From {New CustomControlValueDatabaseFilter(dateField, DateRangePickerState.Serialise(june))}
        ' A Date field is matched on the value table's date column. The lower bound is Date1 at
        ' midnight with >=, and the upper bound is the day after Date2 at midnight with <, so any
        ' time on Date2 still matches.
        Dim column = "ccv." & CustomControlValue.DateDescriptor.DatabaseColumnName
        Assert.Contains(column & " >= '2025-06-01T00:00:00.000' AND " & column & " < '2025-07-01T00:00:00.000')", CustomControlValueDatabaseFilter.GetCustomFieldFilter(filters, "c", "ClientID", "ClientCustomControlValue"))
    End Sub

    <Fact>
    Public Sub UpgradeDropsAColumnsDefaultBeforeTheColumn()
        ' Script 60 drops SyncGroup's flag columns, which were made with DEFAULT 0.
        Dim table As New CsSqlScript.SqlTable With {.TableName = "SyncGroup"}
        ' The SQL finds the column's default constraint by name and drops it, then drops the
        ' column; SQL Server will not drop a column while a default is bound to it. The pattern
        ' ends in $, so dropping the column must come last.
        Dim dropSql = table.GetDropColumnSql("OnlySyncDocumentsForActiveServiceProviders")
        Assert.Matches("c\.name = N'OnlySyncDocumentsForActiveServiceProviders'.* DROP CONSTRAINT .*; ALTER TABLE \S*SyncGroup\S* DROP COLUMN \[OnlySyncDocumentsForActiveServiceProviders\]$", dropSql)
    End Sub

    ''' <summary>Runs a load of src with the stand-in giving it the tables as result sets, and keeps the SQL of its commands.</summary>
    Friend Shared Function LoadFrom(Of T)(tables As DataTable(), load As Func(Of SqlConnection, SqlTransaction, T), Optional sql As List(Of String) = Nothing, Optional failure As Exception = Nothing) As T
        ' CommandReader is shared. Each command that reaches it has its text recorded, throws the
        ' given failure if there is one, and otherwise gets a DataTableReader with one result set
        ' per table, in array order.
        SqlLoadBuilderBase.CommandReader = Function(command) As IDataReader
                                               sql?.Add(command.CommandText)
                                               If failure IsNot Nothing Then Throw failure
                                               ' A new reader is built for each command, so every
                                               ' command starts again from the first table.
                                               Return New DataTableReader(tables)
                                           End Function
        Try
            ' No server: an unopened connection, and a transaction so that src begins none of its own.
            Return load(New SqlConnection, DirectCast(Runtime.Serialization.FormatterServices.GetUninitializedObject(GetType(SqlTransaction)), SqlTransaction))
        Finally
            ' Reset even when the load throws, so later tests get no replaced reader.
            SqlLoadBuilderBase.CommandReader = Nothing
        End Try
    End Function

    <Fact>
    Public Sub FirstLoadOfGlobalCalendarsGivesThemTheirHolidays()
        Dim calendarID = Guid.NewGuid()
        Dim friday = #6/6/2025#
        Dim calendars As New DataTable
        calendars.Columns.Add("CalendarID", GetType(Guid))
        calendars.Rows.Add(calendarID)
        ' One calendar row, and one holiday row for that calendar marked NonWorkDay on the chosen
        ' Friday.
        Dim holidays As New DataTable
        holidays.Columns.Add("EventID", GetType(Guid))
        holidays.Columns.Add("CalendarID", GetType(Guid))
        holidays.Columns.Add("NonWorkDay", GetType(Boolean))
        holidays.Columns.Add("StartDate", GetType(Date))
        holidays.Rows.Add(Guid.NewGuid(), calendarID, True, friday)
        ' Reload comes before the load, so GlobalCalendars reads through LoadFrom with the
        ' calendars as the first result set and the holidays as the second.
        NonWorkDayCalendar.Reload()
        Dim loaded = LoadFrom({calendars, holidays}, Function(conn, trans) NonWorkDayCalendar.GlobalCalendars(conn, trans))
        ' GuidIndex finds the calendar by its ID, and the holiday row has made that day a non-work
        ' day.
        Assert.True(loaded.GuidIndex(calendarID).IsNonWorkDay(friday))
    End Sub

    <Fact>
    Public Sub ContainersDocumentsAreSelectedUnderTheAliasTheirJoinNames()
        ' The document types are read first, so that the documents' load within the second after takes them from memory.
        LoadFrom({New DataTable}, Function(conn, trans) DocumentType.AllDocumentTypes(conn, trans))
        Dim sql As New List(Of String)
        ' The list records each command's text, and Single checks that loading a person's
        ' documents ran exactly one command.
        LoadFrom({New DataTable}, Function(conn, trans) Document.Load(New Person, conn, trans), sql)
        ' The document table, aliased t, is joined through PersonDocument under the alias DocRef
        ' on DocumentID.
        Assert.Matches("FROM \S+ t\s+INNER JOIN PersonDocument DocRef ON t\.DocumentID = ", sql.Single())
    End Sub

    <Fact>
    Public Sub NewInspectionHasNoDefectsToRaise()
        Dim inspector As New User With {.FirstName = "Ivy"}
        Dim inspection As New Inspections.Inspection(New Job(), New Inspections.InspectionTemplate With {.Name = "Handover"}, inspector, Nothing)
        inspection.Validate()
        Assert.False(inspection.HasErrors)
        ' A new inspection passes validation, and with an empty array passed it gives no defect
        ' activities.
        Assert.Empty(inspection.GetCreatedDefectActivities(inspector, {}))
    End Sub

    <Fact>
    Public Sub CustomDateFieldWithARollingIntervalMatchesTheDatesInIt()
        Dim dateField As New CustomControl(CustomControl.CustomControlTypeEnum.Field) With {.ValueType = CustomControl.CustomControlValueTypeEnum.Date}
        ' An active Interval state for the last 7 days, set directly as the filter's value rather
        ' than restored from text.
        Dim lastSevenDays As New DateRangePickerState With {.DateType = DateRangePickerState.DateTypeEnum.Interval, .PeriodInterval = DateRangePickerState.PeriodIntervalEnum.LastPeriod, .PeriodDuration = 7, .Active = True}
        Dim options As New ClientLoadOptions
        options.CustomFieldValues.Add(New CustomControlValueDatabaseFilter(dateField) With {.Value = lastSevenDays})
        Dim filterSql = options.GetFilterTableSql()
        ' The value lies within the interval's bounds; no row matches for being empty.
        Dim bounds = filterSql.SqlParameters.Where(Function(p) TypeOf p.Value Is Date).ToList()
        ' Of the parameters, only the interval's two bounds are Dates. The first is the lower
        ' bound, compared with >=, and the second the upper, compared with <.
        Assert.Equal(2, bounds.Count)
        For Each bound In bounds
            Assert.Contains("ccv." & CustomControlValue.DateDescriptor.DatabaseColumnName & If(bound Is bounds(0), " >= ", " < ") & bound.ParameterName, filterSql.SqlString)
        Next
        ' An active range has no empty case, so no NOT EXISTS is written.
        Assert.DoesNotContain("NOT EXISTS", filterSql.SqlString)
    End Sub

    <Fact>
    Public Sub AcceptedVariationsAreFilteredOnlyByTheirApprovalCodesFlag()
        ' AllAcceptedApprovals is a group of approvals, placed in the list like any other Code.
        Dim options As New JobVariationLoadOptions With {.VariationApprovals = New List(Of Code) From {JobVariation.AllAcceptedApprovals}}
        Dim filterSql = options.GetFilterTableSql()
        ' The group is matched through the code table's Integer2 column being 0, not through the
        ' variation's own state.
        Assert.Contains("WHERE c." & Code.Integer2Descriptor.DatabaseColumnName & " = 0", filterSql.SqlString)
        ' The group is no approval state of its own.
        Assert.DoesNotContain("[" & JobVariation.ApprovalStateDescriptor.DatabaseColumnName & "] IN (", filterSql.SqlString)
    End Sub

    <Fact>
    Public Sub VariationsAreFilteredOnTheirMarkedUpAndFinalCostRanges()
        ' GreaterThan uses Number1 as a strict lower bound, and LessThan uses it as a strict upper
        ' bound.
        Dim options As New JobVariationLoadOptions With {
            .VariationMarkUpEx = New NumberRangePickerState With {.Active = True, .RangeType = NumberRangePickerState.RangeTypeEnum.GreaterThan, .Number1 = 1000D},
            .VariationFinalCost = New NumberRangePickerState With {.Active = True, .RangeType = NumberRangePickerState.RangeTypeEnum.LessThan, .Number1 = 5000D}}
        Dim filterSql = options.GetFilterTableSql()
        ' Neither has a column: each is worked out from the stored cost, mark-up and GST.
        Dim markedUp = "ROUND(w.[CostExGst] * (1 + w.[MarkUpPercentage]), 3)"
        ' Parameters come in the order the filters are written: the mark-up bound first, then the
        ' final cost bound.
        Dim bounds = filterSql.SqlParameters.ToList()
        Assert.Contains("(" & markedUp & " > " & bounds(0).ParameterName & ")", filterSql.SqlString)
        Assert.Contains("(" & markedUp & " + w.[Gst] < " & bounds(1).ParameterName & ")", filterSql.SqlString)
        Assert.Equal({1000D, 5000D}, bounds.Select(Function(p) CDec(p.Value)))
    End Sub

End Class
