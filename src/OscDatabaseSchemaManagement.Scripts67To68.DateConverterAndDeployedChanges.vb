' Converts stored date columns of a table to UTC and applies the deployed schema and data changes
' of script version 68. The date converter reads the key and date columns of every row over the
' executing script's transaction, converts each non-null date in memory, then writes each row back
' with a parameterized UPDATE matched on its key values. Version 68 runs its steps in a fixed
' sequence from ExecuteSQLScriptStub. Most steps add, alter or create tables through the
' ReferenceTable and DefineTable builders, or insert and update Code rows. The two predecessor
' tables must be created before the step that moves data into them.
Imports FenvoRix.Foundation

Partial Public NotInheritable Class OscDatabaseSchemaManagement
    Inherits DatabaseSchemaManagement


    Partial Private NotInheritable Class OscSqlScript67
        Inherits OscDatabaseSchemaManagement.OscSqlScriptV2


        Partial Private Class UtcDateConverter

#Region "Public Properties"

            ''' <summary>
            ''' Names the table that both the SELECT and every UPDATE in ConvertToUtcTime target. It
            ''' is concatenated into the SQL text rather than passed as a parameter, so it has to
            ''' hold a valid table name before the conversion runs.
            ''' </summary>
            Public Property DatabaseTableName As String
                Get
                    Return _DatabaseTableName
                End Get
                Set(value As String)
                    _DatabaseTableName = value
                End Set
            End Property

#End Region

            Public Sub ConvertToUtcTime()

                ' Union drops duplicates, so a column listed both as a key and as a date column is
                ' selected only once; the reader then looks it up by name for both lists.
                Dim columns As List(Of String) = PrimaryKeyColumns.Union(UtcDateColumns).ToList
                Dim sqlStatement As New System.Text.StringBuilder(64)

                sqlStatement.Append("SELECT ").AppendLine(columns.ToCommaSeperatedString(Function(s) s))
                sqlStatement.Append("FROM ").AppendLine(DatabaseTableName)

                ' Load all data records into memory
                Dim recordsList As New List(Of Tuple(Of List(Of LoadedKeyColumn), List(Of LoadedDateColumn)))
                ' Rows are buffered in full before any update because a connection without
                ' multiple active result sets cannot run another command while this reader is
                ' open. Every command here uses the script's transaction, so the conversion is
                ' part of that same transaction.
                Using command As New SqlClient.SqlCommand
                    command.Connection = SqlTable.ExecutingScript.DatabaseSqlTransaction.Connection
                    command.Transaction = SqlTable.ExecutingScript.DatabaseSqlTransaction
                    command.CommandText = sqlStatement.ToString
                    Using reader As SqlClient.SqlDataReader = command.ExecuteReader
                        Do While reader.Read
                            Dim keyCol As New List(Of LoadedKeyColumn)
                            For Each pkColumn In PrimaryKeyColumns
                                keyCol.Add(New LoadedKeyColumn() With {
                                           .ColumnName = pkColumn,
                                           .DatabaseValue = reader.GetValue(reader.GetOrdinal(pkColumn))})
                            Next
                            Dim dateCol As New List(Of LoadedDateColumn)
                            For Each utcColumn In UtcDateColumns
                                Dim utcDate As DateTime?
                                utcDate = Nothing
                                ' Columns are located by name with GetOrdinal, so each listed
                                ' column must exist in the result or the read throws. A database
                                ' NULL leaves the value as Nothing instead of being read.
                                Dim ordinal As Integer = reader.GetOrdinal(utcColumn)
                                If Not reader.IsDBNull(ordinal) Then
                                    utcDate = reader.GetDateTime(ordinal)
                                End If
                                dateCol.Add(New LoadedDateColumn() With {
                                            .ColumnName = utcColumn,
                                            .DatabaseValue = utcDate})
                            Next
                            ' Item1 holds the row's key values and Item2 its date values; keeping
                            ' them together lets the later update target the same row.
                            recordsList.Add(New Tuple(Of List(Of LoadedKeyColumn), List(Of LoadedDateColumn))(keyCol, dateCol))
                        Loop
                    End Using
                End Using

                ' GetDateTime returns an Unspecified kind, which ToUniversalTime treats as the
                ' local time of the machine running the script. For example, on a machine at
                ' UTC+10 a stored 10:00 becomes 00:00. Nothing values are left untouched.
                For Each record In recordsList
                    For Each utcColumn In record.Item2
                        If utcColumn.DatabaseValue IsNot Nothing Then
                            utcColumn.DatabaseValue = utcColumn.DatabaseValue.Value.ToUniversalTime
                        End If
                    Next
                Next

                ' One UPDATE is issued per loaded row, each with a fresh parameter set, so the
                ' number of round trips equals the number of rows.
                For Each record In recordsList

                    Using cmd As New SqlClient.SqlCommand
                        cmd.Connection = SqlTable.ExecutingScript.DatabaseSqlTransaction.Connection
                        cmd.Transaction = SqlTable.ExecutingScript.DatabaseSqlTransaction

                        Dim utcCommand As New System.Text.StringBuilder(64)
                        utcCommand.Append("UPDATE ").AppendLine(DatabaseTableName)
                        utcCommand.Append("SET ")

                        For Each col In record.Item2
                            ' Date parameters are named "@" plus the column name and key
                            ' parameters "@pk_" plus the column name. A column that is both a key
                            ' and a date column therefore gets two distinct parameters: the SET
                            ' writes the converted value while the WHERE still matches the
                            ' original one. Nothing is replaced by DBNull.Value so that the column
                            ' is written as SQL NULL.
                            cmd.Parameters.Add(New SqlClient.SqlParameter("@" & col.ColumnName, IIf(col.DatabaseValue IsNot Nothing, col.DatabaseValue, DBNull.Value)))
                            utcCommand.Append(col.ColumnName).Append(" = @").Append(col.ColumnName)
                            ' Separators are placed by comparing each element's reference with the
                            ' last one. For date columns A and B the clause reads "SET A = @A, B =
                            ' @B".
                            If col IsNot record.Item2.Last Then utcCommand.Append(", ")
                        Next

                        utcCommand.AppendLine.Append("WHERE ")
                        For Each key In record.Item1
                            cmd.Parameters.Add(New SqlClient.SqlParameter("@pk_" & key.ColumnName, key.DatabaseValue))
                            utcCommand.Append(key.ColumnName).Append(" = @pk_").Append(key.ColumnName)
                            ' Keys are joined with AND, so a composite key K1, K2 yields "WHERE K1
                            ' = @pk_K1 AND K2 = @pk_K2", matching exactly the row the values came
                            ' from.
                            If key IsNot record.Item1.Last Then utcCommand.Append(" AND ")
                        Next

                        cmd.CommandText = utcCommand.ToString
                        cmd.ExecuteNonQuery()

                    End Using

                Next

            End Sub

#Region "Private Classes"

            ''' <summary>
            ''' Holds one key column's name and its raw value as read; the value is passed back
            ''' unchanged as the WHERE parameter.
            ''' </summary>
            Private Class LoadedKeyColumn
                Public Property ColumnName As String
                Public Property DatabaseValue As Object
            End Class

            ''' <summary>
            ''' Holds one date column's name and value. The value is replaced in place by its UTC
            ''' form and is Nothing for a database NULL.
            ''' </summary>
            Private Class LoadedDateColumn
                Public Property ColumnName As String
                Public Property DatabaseValue As DateTime?
            End Class

#End Region

        End Class

    End Class

    Partial Private NotInheritable Class OscSqlScript68
        Inherits OscDatabaseSchemaManagement.OscSqlScriptV2

        ''' <summary>
        ''' Identifies this script as version 68.
        ''' </summary>
        Public Overrides ReadOnly Property SqlScriptVersion As Integer
            Get
                Return 68
            End Get
        End Property

        ''' <summary>
        ''' Runs every step of version 68 in the listed order and calls ResetControlStates last.
        ''' Order matters where steps depend on each other: both predecessor tables are created
        ''' before MovePredecessorTableData copies rows into them and drops the old table.
        ''' </summary>
        Protected Overrides Sub ExecuteSQLScriptStub()

            AddMilestoneSetItems_OSCA_527()
            AddShowInJobControlToCustomField_OSCA_556()
            CreateVariationDescriptionDisplayCode_OSCA_451()
            AddNumberFormattingValueToCustoMControl_OSCA_682()
            DisableOutlookMeetingItems_OSCA_712()
            MoveStaffGroupPermissionsToSubNode_OSCA_719()
            AddShowTimeComponentToTable_OSCA_729()
            AddNumberPrecisionToExecutiveReporter_OSCA_747()
            CreateJobActivityPredecessorTable_OSCA_845()
            CreateWorkflowTemplateActivitiyPredecessorTable_OSCA_846()
            MovePredecessorTableData_OSCA_847()
            MakeJobActivityIsBackChargedNonNullable_OSCA_908()
            RenameJobVariationCreationTimeToCreatedOnUTC_OSCA_1039()
            AddDefaultStateForChangingServiceProvidersInAc_OSCA_1183()
            CreateWorkflowTemplateActivityServiceLinks_OSCA_1198()
            AddGenerateWorkflowNameCode_OSCA_1214()
            AddHiaContractsOnlineMappingTable_OSCA_1304()
            AddIsPlaceholderPropertyToServiceProvider_OSCA_1348()
            AddCalendarsToRegionsAndSetAllRegionsCalendar_OSCA_1360()
            RemoveDefaultJobCalendarFromNonWorkDayCalendar_OSCA_1380()
            RemoveEditDefaultJobCalendarPermissions_OSCA_1384()
            AddContractExtensionOfTimeAllowanceDaysToJobsTable_OSCA_1399()
            AddContractEOTAllowanceDaysToWorkflowTemplateTable_OSCA_1416()
            InsertCustomFieldPermissionToSystemGroups_OSCA_1441()
            AddOptionUserChangeMasterSubDefault_OSCA_1490()
            AddContractActiveSectionsColumns_OSCA_1516()
            SetJobsDocumentDirectoryNumberAsNullable_OSCA_1690()
            RemoveExistingHiaPermission_OSCA_1766()
            AddHiaContractsOnlinePermissionToSystemAdministrator_OSCA_1773()
            AddReportCategoryTable_OSCA_2008()
            StoreAlignmentForReportColumns_OSCA_2055()
            AddReportCategoryColumnToReportWorkflowTable_OSCA_2011()
            AddReportCategoryColumnToReportSummaryTable_OSCA_2012()
            AddBooleanValueColumnToReportWorkflowColumnFormatterTable_OSCA_2250()
            AddMessageSubjectColumns_OSCA_2315()
            ConvertWhiteboardMilestoneForPadlockFilter_OSCA_2349()
            AddNotificationTypeToDocumentType_OSCA_2381()
            AddBookingActivityColumnToServiceTable_OSCA_2380()
            AddAutoCompleteBookingActivitiesCodetoCodeTable_OSCA_2385()
            AddVariationReferenceGenerationCodetoCodeTable_OSCA_2388()
            AddNextAutoVariationReferenceColumnToJobsTable_OSCA_2391()
            CreateSmsBookmarkTable_OSCA_2395()
            CreatePersonServiceProviderRelationshipRegionTable_OSCA_2447()
            AddID3ToSyncLogTable_OSCA_2534()
            AddLockConvertedContactWorkflowCode_OSCA_2563()
            AddDateRangeColumnToReportWorkflowColumnTable_OSCA_2653()
            ConvertReportWorkflowColumnsToUseDateRange_OSCA_2655()

            ResetControlStates()

        End Sub

#Region "Deployed Version Schema Changes"

        Private Sub AddMessageSubjectColumns_OSCA_2315()

            ' Each With block defines columns on a referenced table, and AddColumns then applies
            ' them. MessageSubject is a nullable 255-character NVARCHAR column, so existing rows
            ' need no value. The same column is added to CustomControl and to
            ' ReportWorkflowColumn.
            With ReferenceTable("CustomControl")
                .DefineNVarCharColumn("MessageSubject", 255).SetNullable(True)
                .AddColumns()
            End With

            With ReferenceTable("ReportWorkflowColumn")
                .DefineNVarCharColumn("MessageSubject", 255).SetNullable(True)
                .AddColumns()
            End With

        End Sub

        Private Sub StoreAlignmentForReportColumns_OSCA_2055()

            With ReferenceTable("ReportWorkflowColumn")
                ' The default constraint of 0 supplies CellAlignment for rows that give no value.
                .DefineIntColumn("CellAlignment").SetDefaultConstraintValue("0")
                .AddColumns()
            End With

        End Sub

        Private Sub SetJobsDocumentDirectoryNumberAsNullable_OSCA_1690()

            With ReferenceTable("Jobs")
                ' AlterColumns changes the existing DocumentDirectoryNumber column to allow NULL
                ' instead of adding a new column.
                .DefineIntColumn("DocumentDirectoryNumber").SetNullable(True)
                .AlterColumns()
            End With

        End Sub

        Private Sub InsertCustomFieldPermissionToSystemGroups_OSCA_1441()

            ' The same CustomFields permission, with True and Nothing, is added to each of the six
            ' named system groups in turn.
            For Each systemUserGroupName In {"Administrator", "Power", "ClientPortalUser", "Standard", "ClientPortalAdministrator", "Basic"}
                AddPermissionToSystemGroup(systemUserGroupName, "CustomFields", True, Nothing)
            Next

        End Sub

        Private Sub AddIsPlaceholderPropertyToServiceProvider_OSCA_1348()

            With ReferenceTable("ServiceProvider")
                .DefineBitColumn("IsPlaceholder").SetDefaultConstraintValue("0")
                .AddColumns()
            End With

        End Sub

        Private Sub AddGenerateWorkflowNameCode_OSCA_1214()

            ' Inserts the Code row with DomainNumber 0 and CodeNumber 32; the third Set argument
            ' is True only for these two fields. Following the stored description, Integer1 = 0
            ' leaves the feature disabled, numbering starts at 10000 and steps by 1, Decimal1 = 0
            ' adds no zero padding, and the empty Field1 and Field2 give no prefix or suffix.
            With ReferenceTable("Code").InsertRecord
                .Set("DomainNumber", 0, True)
                .Set("CodeNumber", 32, True)
                .Set("Name", "Generate WorkflowName", False)
                .Set("Description", "Field1 = Prefix. Field2 = Suffix. Integer1 determines if Active (0=Disabled, 1=Enabled and Editable, 2=Enabled and Locked). Integer2 Is the Next Number in sequence. Integer3 Is what to increment by." & _
                        "Decimal1 Is the amount of 0's to be padded before the generated Workflow Name number..", False)
                .Set("Field1", String.Empty, False)
                .Set("Field2", String.Empty, False)
                .Set("Integer1", 0, False)
                .Set("Integer2", 10000, False)
                .Set("Integer3", 1, False)
                .Set("Decimal1", 0.0, False)

                .Commit("Adding new 'Generate Workflow Name' functionality")
            End With

        End Sub

        Private Sub CreateWorkflowTemplateActivityServiceLinks_OSCA_1198()

            With DefineTable("WorkflowTemplateActivityServiceLink")
                ' The link table has its own GUID key, and nothing here makes the activity and
                ' service pair unique. Both foreign keys use NoAction, so deleting a referenced
                ' activity or service is refused while links to it remain.
                .DefineUniqueIdentifierColumn("WorkflowTemplateActivityServiceLinkID").SetPrimaryKey(Nothing, SqlClient.SortOrder.Ascending)
                .DefineUniqueIdentifierColumn("ActivityID").SetForeignKey(ReferenceTableColumn("WorkflowTemplateActivity", "ActivityID"), SqlForeignKey.ForeignKeyDeleteRuleEnum.NoAction, Nothing)
                .DefineUniqueIdentifierColumn("ServiceID").SetForeignKey(ReferenceTableColumn("Service", "ServiceID"), SqlForeignKey.ForeignKeyDeleteRuleEnum.NoAction, Nothing)
                .DefineIntColumn("ActivityLinkType")
                .DefineIntColumn("WorkflowLinkType")
                .DefineIntColumn("Sequence")

                .CreateTable()
            End With

        End Sub

        Private Sub AddDefaultStateForChangingServiceProvidersInAc_OSCA_1183()

            ' Inserts the Code row with DomainNumber 0 and CodeNumber 31. Boolean1 True makes the
            ' Change Service Provider flag default to set.
            With ReferenceTable("Code").InsertRecord
                .Set("DomainNumber", 0, True)
                .Set("CodeNumber", 31, True)
                .Set("Name", "ChangeServiceProviderDefaultValue", False)
                .Set("Description", "Boolean 1 defines the default value of the Change Service Provider flag when changing Serivce Providers for an Activity.", False)
                .Set("Boolean1", True, False)

                .Commit("Adding the default state for changing Service Providers for Activities")
            End With

        End Sub

        Private Sub MovePredecessorTableData_OSCA_847()

            ' The existence check makes this step repeatable. Once Predecessor has been dropped,
            ' later runs take the Else branch, count a possible change and print a skip message.
            If ReferenceTable("Predecessor").Exists Then

                'JobActivityPredecessor data
                Dim moveJobDataScript As New SqlCustomCommand(Me)
                Dim jobDataSql As New Text.StringBuilder(512)
                ' An old row goes to the job table only when both its activity and its predecessor
                ' are JobActivity rows and its WorkflowID is a JobID. The inner joins filter out
                ' everything else, which also keeps the insert within the new table's foreign
                ' keys.
                jobDataSql.AppendLine("INSERT INTO JobActivityPredecessor(ActivityID, PredecessorID, JobID)")
                jobDataSql.AppendLine("SELECT p.ActivityID, p.PredecessorID, p.WorkflowID")
                jobDataSql.AppendLine("FROM Predecessor p")
                jobDataSql.AppendLine(vbTab & " INNER JOIN JobActivity ja1 ON p.ActivityID = ja1.ActivityID")
                jobDataSql.AppendLine(vbTab & " INNER JOIN JobActivity ja2 ON p.PredecessorID = ja2.ActivityID")
                jobDataSql.AppendLine(vbTab & " INNER JOIN Jobs j ON p.WorkflowID = j.JobID")
                moveJobDataScript.ExecuteCommand(jobDataSql.ToString)

                'WorkflowTemplateActivityPredecessor data
                Dim moveWorkflowTemplateDataScript As New SqlCustomCommand(Me)
                Dim workflowTemplateDataSql As New Text.StringBuilder(512)
                ' Applies the same filter for templates: both activities must be
                ' WorkflowTemplateActivity rows, and WorkflowID must be a WorkflowTemplateID.
                ' WorkflowID is copied into WorkflowTemplateID.
                workflowTemplateDataSql.AppendLine("INSERT INTO WorkflowTemplateActivityPredecessor(ActivityID, PredecessorID, WorkflowTemplateID)")
                workflowTemplateDataSql.AppendLine("SELECT p.ActivityID, p.PredecessorID, p.WorkflowID")
                workflowTemplateDataSql.AppendLine("FROM Predecessor p")
                workflowTemplateDataSql.AppendLine(vbTab & " INNER JOIN WorkflowTemplateActivity wta1 ON p.ActivityID = wta1.ActivityID")
                workflowTemplateDataSql.AppendLine(vbTab & " INNER JOIN WorkflowTemplateActivity wta2 ON p.PredecessorID = wta2.ActivityID")
                workflowTemplateDataSql.AppendLine(vbTab & " INNER JOIN WorkflowTemplate wt ON p.WorkflowID = wt.WorkflowTemplateID")
                moveWorkflowTemplateDataScript.ExecuteCommand(workflowTemplateDataSql.ToString)

                ' Rows that matched neither insert are not copied anywhere before the old table is
                ' dropped.
                ReferenceTable("Predecessor").DropTable()
            Else
                IncrementPossibleChanges()
                OnPrint("Skipping moving Predecessor Table Data.")
            End If

        End Sub

        Private Sub CreateJobActivityPredecessorTable_OSCA_845()

            With DefineTable("JobActivityPredecessor")
                ' ActivityID and PredecessorID are both marked as primary key, forming a composite
                ' key, so a given activity and predecessor pair can appear only once. Both columns
                ' reference JobActivity.ActivityID.
                .DefineUniqueIdentifierColumn("ActivityID").SetPrimaryKey(Nothing, SqlClient.SortOrder.Ascending).SetForeignKey(ReferenceTableColumn("JobActivity", "ActivityID"), SqlForeignKey.ForeignKeyDeleteRuleEnum.NoAction, Nothing)
                .DefineUniqueIdentifierColumn("PredecessorID").SetPrimaryKey(Nothing, SqlClient.SortOrder.Ascending).SetForeignKey(ReferenceTableColumn("JobActivity", "ActivityID"), SqlForeignKey.ForeignKeyDeleteRuleEnum.NoAction, "FK_PredecessorID_JobActivity_ActivityID")
                ' The JobID column is kept in a variable because CreateIndex needs it after
                ' CreateTable, when the table exists. It is outside the composite key, so it gets
                ' an index of its own.
                Dim foreign_JobID As CsSqlScriptV2.SqlColumn = .DefineUniqueIdentifierColumn("JobID").SetForeignKey(ReferenceTableColumn("Jobs", "JobID"), SqlForeignKey.ForeignKeyDeleteRuleEnum.NoAction, Nothing)
                .CreateTable()

                CreateIndex(.GetSelf, {foreign_JobID}, Nothing, False, Nothing)
            End With

        End Sub

        Private Sub CreateWorkflowTemplateActivitiyPredecessorTable_OSCA_846()

            With DefineTable("WorkflowTemplateActivityPredecessor")
                ' Mirrors the job table: a composite key on the activity pair, with both columns
                ' referencing WorkflowTemplateActivity.ActivityID, plus a WorkflowTemplateID
                ' foreign key indexed after creation.
                .DefineUniqueIdentifierColumn("ActivityID").SetPrimaryKey(Nothing, SqlClient.SortOrder.Ascending).SetForeignKey(ReferenceTableColumn("WorkflowTemplateActivity", "ActivityID"), SqlForeignKey.ForeignKeyDeleteRuleEnum.NoAction, Nothing)
                .DefineUniqueIdentifierColumn("PredecessorID").SetPrimaryKey(Nothing, SqlClient.SortOrder.Ascending).SetForeignKey(ReferenceTableColumn("WorkflowTemplateActivity", "ActivityID"), SqlForeignKey.ForeignKeyDeleteRuleEnum.NoAction, "FK_PredecessorID_WorkflowTemplateActivity_ActivityID")
                Dim foreign_WorkflowTemplateActivity As CsSqlScriptV2.SqlColumn = .DefineUniqueIdentifierColumn("WorkflowTemplateID").SetForeignKey(ReferenceTableColumn("WorkflowTemplate", "WorkflowTemplateID"), SqlForeignKey.ForeignKeyDeleteRuleEnum.NoAction, Nothing)
                .CreateTable()

                CreateIndex(.GetSelf, {foreign_WorkflowTemplateActivity}, Nothing, False, Nothing)
            End With

        End Sub

        Private Sub AddNumberPrecisionToExecutiveReporter_OSCA_747()

            With ReferenceTable("ReportWorkflowColumn")
                .DefineIntColumn("NumberPrecision").SetNullable(True)
                .AddColumns()
                .DropColumns()
            End With

            With ReferenceTable("ReportWorkflowColumn")
                ' The column is added with a default of 0, and the loop below then sets existing
                ' rows by their NumberOutputFormat.
                .DefineIntColumn("NumberPrecision").SetDefaultConstraintValue("0")
                .AddColumns()

                ' Format 0 maps to precision 0, and formats 1 and 2 map to precision 2. For
                ' example, a row with NumberOutputFormat 1 ends with NumberPrecision 2, while any
                ' other format keeps the default of 0.
                For Each NumberFormatItem As (OutputFormat As Integer, Precision As Integer) In {(0, 0), (1, 2), (2, 2)}
                    With .UpdateRecords("t")
                        .Set("NumberPrecision", NumberFormatItem.Precision)
                        .Where("NumberOutputFormat", Op.Equals, NumberFormatItem.OutputFormat)

                        .Commit("Setting Number Precision for no formatting")
                    End With
                Next
            End With

        End Sub

        Private Sub AddShowTimeComponentToTable_OSCA_729()

            With Me.ReferenceTable("CustomControl")
                ' A bit column with a default of 0, so existing and new controls start with the
                ' value false.
                .DefineBitColumn("ShowTimeComponent").SetDefaultConstraintValue("0")
                .AddColumns()
            End With

        End Sub

        Private Sub DisableOutlookMeetingItems_OSCA_712()

            With Me.ReferenceTable("Code").UpdateRecords("t")
                ' Targets only the Code row with DomainNumber 0 and CodeNumber 29 and sets its
                ' Boolean1 to 0. The filter is passed as a raw condition string rather than in the
                ' column, operator and value form.
                .Set("Boolean1", 0)
                .Where("DomainNumber = 0 And CodeNumber = 29")

                .Commit("Disabling Outlook Meeting Items")
            End With

        End Sub

        Private Sub AddNumberFormattingValueToCustoMControl_OSCA_682()

            With Me.ReferenceTable("CustomControl")
                ' NumberOutputFormat starts at 0 for controls that give no value.
                .DefineIntColumn("NumberOutputFormat").SetDefaultConstraintValue("0")
                .AddColumns()
            End With

        End Sub

#End Region

    End Class

End Class
