' Adds shared helpers and a series of schema and data migration steps to the nested script classes
' of the database schema manager. The version-72 class provides helpers that create an index only
' when its name is not yet on the table, grant a permission to a system group, delete saved
' control states, repoint function IDs and move data from one column to another. The version-74
' class runs a fixed list of steps in order through ExecuteSQLScriptStub. Each step works through
' table definitions (DefineTable, ReferenceTable) or raw SQL in which a <Schema> placeholder is
' replaced with DefaultSchema. Several steps depend on earlier ones: the oscdash schema and its
' Dashboard table are created before a user column gets a foreign key to it and before its
' IsDefault column is dropped.
Imports System.Text
Imports FenvoRix.Foundation
Imports FenvoRix.Foundation.CsSqlScriptV2

Partial Public NotInheritable Class OscDatabaseSchemaManagement
    Inherits DatabaseSchemaManagement

    Partial Private NotInheritable Class OscSqlScript72
        Inherits OscSqlScriptV2

        ''' <summary>
        ''' Derives a default index name, skips the work when an index of that name is already on
        ''' the table, and otherwise builds and runs a CREATE INDEX statement.
        ''' IncrementPossibleChanges runs on both branches and IncrementActualChanges runs only
        ''' after a create, so the actual count never exceeds the possible count.
        ''' </summary>
        Private Sub CreateIndex(table As SqlTable, indexColumns As SqlColumn(), Optional indexName As String = Nothing, Optional clustered As Boolean = False, Optional includedColumns As SqlColumn() = Nothing)
            Dim columns As List(Of String) = indexColumns.Select(Function(x) x.ColumnName).ToList
            If String.IsNullOrEmpty(indexName) Then
                ' For example, table Job with columns JobID and Status gives IX_Job_JobID_Status.
                indexName = "IX_" & table.TableName & "_" & String.Join("_", columns)
            End If
            ' The check matches on both the table's object ID and the index name, so an index with
            ' the same name on a different table does not cause a skip.
            If Exists(String.Format("SELECT NULL FROM sysindexes WHERE id = OBJECT_ID(N'[{0}]') AND name = N'{1}'", table.TableName, indexName)) = False Then
                Dim message As String
                If clustered = True Then
                    message = String.Format("Creating clustered index '{0}' on the '{1}' table with the following columns '{2}'.", indexName, table.TableName, String.Join("', '", columns))
                Else
                    message = String.Format("Creating non clustered index '{0}' on the '{1}' table with the following columns '{2}'.", indexName, table.TableName, String.Join("', '", columns))
                End If
                With New SqlCustomCommand(Me)
                    Dim sql As New StringBuilder()
                    ' The clustered flag chooses between the CLUSTERED and NONCLUSTERED keywords;
                    ' the table name is inserted without brackets.
                    sql.AppendLine(String.Format("CREATE {0} INDEX [{1}] ON {2}", If(clustered = True, "CLUSTERED", "NONCLUSTERED"), indexName, table.TableName))
                    sql.AppendLine("(")
                    ' Puts each key column on its own tab-indented line in ascending order, so
                    ' columns A and B become "[A] ASC," followed by a line "[B] ASC".
                    sql.AppendLine(String.Join("," & vbCrLf, columns.Select(Function(c) vbTab & "[" & c & "] ASC")))
                    sql.AppendLine(")")
                    ' Because of the null-conditional, both Nothing and an empty array skip the
                    ' INCLUDE clause. The included column names are joined with commas and are not
                    ' bracketed.
                    If includedColumns?.Any = True Then
                        sql.AppendLine("INCLUDE (").Append(String.Join(",", includedColumns.Select(Function(x) x.ColumnName))).AppendLine(")")
                    End If
                    sql.AppendLine("ON [PRIMARY]")
                    .ExecuteCommand(sql.ToString)
                End With
                ' The message is printed only after ExecuteCommand has returned.
                OnPrint(message)
                IncrementActualChanges()
            Else
                OnPrint(String.Format("SKIPPING: Creating index '{0}' on the '{1}' table. Reason: Already Exists.", indexName, table.TableName))
            End If
            IncrementPossibleChanges()
        End Sub

        ''' <summary>
        ''' Looks up the group's PermissionGroupID by its SystemCode and inserts one
        ''' PermissionGroupPermission row that links it to the permission with the given CanAccess
        ''' value. With the default alias, a deny of permission X on group ADMIN reads "Adding Deny
        ''' 'X' to System Permission Group 'ADMIN'".
        ''' </summary>
        Private Sub AddPermissionToSystemGroup(permissionGroupSystemCode As String,
                                               permissionToAdd As String,
                                               Optional canAccess As Boolean = True,
                                               Optional alterationAlias As String = Nothing)
            If String.IsNullOrWhiteSpace(alterationAlias) Then
                alterationAlias = "Adding " & If(canAccess, "Allow ", "Deny ") & "'" & permissionToAdd & "' to System Permission Group '" & permissionGroupSystemCode & "'"
            End If
            ' A Nothing code becomes an empty string, and single quotes are doubled so the value
            ' stays a SQL literal; for example, O'Neil becomes O''Neil.
            Dim permissionGroupID As Guid = Me.Select(Of Guid)("PermissionGroupID", String.Format("FROM PermissionGroup WHERE SystemCode = '{0}'", If(permissionGroupSystemCode, String.Empty).Replace("'", "''")))
            ReferenceTable("PermissionGroupPermission").InsertRecord _
                .Set("PermissionGroupID", permissionGroupID, True) _
                .Set("PermissionID", permissionToAdd, True) _
                .Set("CanAccess", canAccess, False) _
                .Commit(alterationAlias)
        End Sub

        ''' <summary>
        ''' FormName must match exactly, while ControlName is matched as a substring. When
        ''' controlName is Nothing the pattern becomes LIKE '%%', which matches every non-null
        ''' ControlName, so all states for the form are deleted.
        ''' </summary>
        Private Sub DeleteControlStates(formName As String,
                                        Optional controlName As String = Nothing)
            ReferenceTable("ControlState").DeleteRecords("t") _
                .Where("FormName = '" & If(formName, String.Empty).Replace("'", "''") & "' AND ControlName LIKE '%" & If(controlName, String.Empty).Replace("'", "''") & "%'") _
                .Commit("Deleting ControlState for Form: '" & formName & "' Control: '" & controlName & "' ")
        End Sub

        ''' <summary>
        ''' Repoints every reference to oldFunctionID in three places:
        ''' ReportWorkflowColumn.FunctionID, FunctionExpression.Value and
        ''' CustomControl.SystemFunctionID. Each table is updated in its own commit, with only rows
        ''' equal to the old ID changed.
        ''' </summary>
        Private Sub RenameSystemFunctionReference(oldFunctionID As String, newFunctionID As String)
            With ReferenceTable("ReportWorkflowColumn").UpdateRecords("t")
                .Set("FunctionID", newFunctionID).Where("FunctionID", Op.Equals, oldFunctionID)
                .Commit("Renaming JobVariation_CreationTime to JobVariation_CreatedOn")
            End With
            With ReferenceTable("FunctionExpression").UpdateRecords("t")
                .Set("Value", newFunctionID).Where("Value", Op.Equals, oldFunctionID)
                .Commit("Renaming JobVariation_CreationTime to JobVariation_CreatedOn")
            End With
            With ReferenceTable("CustomControl").UpdateRecords("t")
                .Set("SystemFunctionID", newFunctionID).Where("SystemFunctionID", Op.Equals, oldFunctionID)
                .Commit("Renaming JobVariation_CreationTime to JobVariation_CreatedOn")
            End With
        End Sub

        ''' <summary>
        ''' Expects newColumn to be defined on sqlTable already, since AddColumns creates the
        ''' columns defined on the table. In order, it adds the column, copies the old values into
        ''' it, optionally makes it nullable, then drops the original. ClearTableInformation runs on
        ''' both paths, so the table object is reset even when nothing was migrated.
        ''' </summary>
        Private Sub MigrateColumnAction(sqlTable As SqlTable,
                                        newColumn As SqlColumn,
                                        originalColumnName As String,
                                        makeNullable As Boolean)
            Dim originalColumn As SqlColumn = sqlTable.GetColumn(originalColumnName)
            ' first check to see if the original column exists
            ' - if it doesn't then do nothing
            ' - if the new column already exists we cant copy the data into the new column
            ' * so the benefits here is that this function can be run multiple times 
            ' unless we actually modify data
            If originalColumn.Exists = True Then
                ' add the columns
                sqlTable.AddColumns()
                ' copy the data over from the original column
                Dim command As New SqlCustomCommand(Me)
                ' The UPDATE has no WHERE clause, so the value is copied in every row.
                command.ExecuteCommand(String.Format("UPDATE [{0}] SET {1} = {2}", sqlTable.TableName, newColumn.ColumnName, originalColumnName))
                ' make the column nullable
                If makeNullable = True Then
                    ' makeNullable is always True at this point, so this always sets the column to
                    ' nullable before AlterColumns applies it.
                    newColumn.SetNullable(makeNullable)
                    sqlTable.AlterColumns()
                End If
                ' now drop the old column
                originalColumn = sqlTable.GetColumn(originalColumnName)
                sqlTable.DropColumns()
            End If
            ' make sure we reset everything
            sqlTable.ClearTableInformation()
        End Sub

    End Class

    ''' <summary>
    ''' Reports version 73. Its stub calls only ResetControlStates, whose body here is empty, so
    ''' running it changes nothing.
    ''' </summary>
    Private NotInheritable Class OscSqlScript73
        Inherits OscSqlScriptV2

        Public Overrides ReadOnly Property SqlScriptVersion As Integer
            Get
                Return 73
            End Get
        End Property

        Protected Overrides Sub ExecuteSQLScriptStub()
            ResetControlStates()
        End Sub

        Private Sub ResetControlStates()
        End Sub

    End Class

    Partial Private NotInheritable Class OscSqlScript74
        Inherits OscSqlScriptV2

        Public Overrides ReadOnly Property SqlScriptVersion As Integer
            Get
                Return 74
            End Get
        End Property

        ''' <summary>
        ''' Keeping the dashboard schema name in one property keeps CreateSchema, DefineTable and
        ''' ReferenceTable pointed at the same schema.
        ''' </summary>
        Public ReadOnly Property DashboardSchema As String
            Get
                Return "oscdash"
            End Get
        End Property

        ''' <summary>
        ''' Runs the version-74 steps in the listed order. CreateDashboardTables must come before
        ''' the steps that add a foreign key from User to oscdash.Dashboard and that drop
        ''' Dashboard.IsDefault, because those steps reference the table it creates. The inspection
        ''' location step relies on the Inspection and Location tables already existing.
        ''' </summary>
        Protected Overrides Sub ExecuteSQLScriptStub()
            ' scripts
            UpdateMessageSearchMessageSubjectFilterTextProperty_OSCA_5565()
            CreateDashboardTables_OSCA_5684()
            AddSignatureColumnsToInspectionTable_OSCA_5786()
            AddInspectionDefectTables_OSCA_5856()
            AddSequenceToInspectionDefectTable_OSCA_5857()
            ConvertInspectionDefectActionAndDetailToNullable_OSCA_5758()
            AddFilterOwnerTypeToStoredSearchFilter_OSCA_6065()
            RemoveUnusedReportWorkflowStoredFilters_OSCA_6075()
            RemoveRogueCustomControlStoredSearchValues_OSCA_6244()
            AddSynchronisedByGatewayToClientWorkflowTable_OSCA_6330()
            AddGatewayProblemColumnsToClientWorkflowTable_OSCA_6646()
            AddSystemStoppageServiceTypesToServiceTypeTable_OSCA_6738()
            FixPersonJobRelationshipPrefCommGroupDefaultConstrant_OSCA_6755()
            ConvertMessageCreatedDateToUTC_OSCA_1251()
            FixPersonJobRelatinoshipDescriptionDefaultConstraint_OSCA_6756()
            CreateJobClientPortalDefectRequestTable_OSCA_6794()
            AddWarningWhenClientWorkflowNameTooLongEnumValueToCodeTable_OSCA_6854()
            AddAutoAssignLoggedInUserToUserTable_OSCA_6862()
            AddDefaultDashboardIdToUserTable_OSCA_6918()
            RemoveIsDefaultColumnFromDashbardTable_OSCA_6919()
            RenameDocumentsPrimaryKey_OSCA_7066()
            RemoveBookingScreenCode_OSCA_7444()
            AddStaffGroupSyncGroupEntityTypeTable_OSCA_7453()
            AddInspectionLocationChanges_OSCA_7475()
            RemoveUnusedCashTrackTables_OSCA_7566()
            RemoveHideCashTrackFromCodeTable_OSCA_7567()
            CreateOscClientPortalUser_OSCA_7690()
            AddAdditionalDashboardChartColumns_OSCA_7702()
            CreateClusteredIndexOnJobActivit_JobActivityType_OSCA_7887()
            RenameSystemStoppageTypes_OSCA_7943()
            AddLastUpdatedAuditColumnsToDocumentTemplateTable_OSCA_7979()
            AddLastGeneratedAuditColumnsToDocumentTemplateTable_OSCA_7982()
            AddClientPortalColumnsToMessage_OSCA_7557()
            MakeDocumentTemplateLastGeneratedAuditColumnsNullable_OSCA_8109()
            AddFeatureLoggingFunctionality_OSCA_8153()
            AddIsPublicDashboardFlagColumnToDashboardTable_OSCA_8157()
            AddRequiresDetailColumnToInspectionQuestionTable_OSCA_8202()
            AddRequiresPhotoColumnToInspectionQuestionTable_OSCA_8218()
            CreateChartMultipleValueColumnMappingTable_OSCA_8238()
            AddRefreshIntervalColumnToChartTable_OSCA_8252()
            ResetControlStates()
        End Sub

        ''' <summary>
        ''' FeatureUseLogs stores one row per feature use. UsageTimeUTC defaults to the server's
        ''' GETUTCDATE(), so callers may omit the timestamp.
        ''' </summary>
        Private Sub AddFeatureLoggingFunctionality_OSCA_8153()
            With DefineTable("FeatureUseLogs")
                .DefineUniqueIdentifierColumn("FeatureUseLogID").SetPrimaryKey()
                .DefineNVarCharColumn("Feature", 200)
                .DefineDateTimeColumn("UsageTimeUTC").SetDefaultConstraintValue("GETUTCDATE()")
                ' The inner quotes make the default a SQL string literal rather than an
                ' identifier.
                .DefineNVarCharColumn("UsingUser", 200).SetDefaultConstraintValue("'System'")
                .CreateTable()
            End With
        End Sub

        ''' <summary>
        ''' Creates InspectionLocation and runs the data migration only when CreateTable returns
        ''' True. Existing answers are then regrouped: one InspectionLocation row is created per
        ''' distinct (InspectionID, LocationID) pair, each answer is pointed at its row, and the
        ''' answer's own InspectionID and LocationID columns are removed.
        ''' </summary>
        Private Sub AddInspectionLocationChanges_OSCA_7475()

            With DefineTable("InspectionLocation")
                ' The NEWID() default is required because the INSERT below leaves out
                ' InspectionLocationID and relies on the server to generate it.
                .DefineUniqueIdentifierColumn("InspectionLocationID").SetPrimaryKey().SetDefaultConstraintValue("NEWID()")
                .DefineUniqueIdentifierColumn("InspectionID").SetForeignKey(ReferenceTableColumn("Inspection", "InspectionID"), CsSqlScriptV2.SqlForeignKey.ForeignKeyDeleteRuleEnum.OnDeleteCascade)
                .DefineUniqueIdentifierColumn("LocationID").SetForeignKey(ReferenceTableColumn("Location", "LocationID"), CsSqlScriptV2.SqlForeignKey.ForeignKeyDeleteRuleEnum.NoAction)
                ' Rows inserted by the migration get NotApplicable = 0 from this default.
                .DefineBitColumn("NotApplicable").SetDefaultConstraintValue("0")
                If .CreateTable() Then

                    ' rename location id column to inspection location id
                    With DefineTable("InspectionAnswer")
                        ' Starts as nullable because existing answers have no value until the
                        ' backfill; it is made non-nullable after the UPDATE has filled it.
                        .DefineUniqueIdentifierColumn("InspectionLocationID").SetNullable(True).SetForeignKey(ReferenceTableColumn("InspectionLocation", "InspectionLocationID"), CsSqlScriptV2.SqlForeignKey.ForeignKeyDeleteRuleEnum.OnDeleteCascade)
                        .AddColumns()
                    End With

                    ' create a unique key on location id
                    With New SqlCustomCommand(Me)
                        .ExecuteCommand(String.Format("CREATE INDEX IDX_InspectionLocation_InspectionID ON {0}.InspectionLocation (InspectionID)", DefaultSchema))
                        ' The unique constraint matches the GROUP BY below, so each pair maps to
                        ' exactly one row and the join in the UPDATE finds one match per answer.
                        .ExecuteCommand(String.Format("ALTER TABLE {0}.InspectionLocation ADD CONSTRAINT UC_InspectionLocation UNIQUE (InspectionID, LocationID)", DefaultSchema))
                        Dim sql As New StringBuilder()
                        ' For example, answers with pairs (I1,L1), (I1,L1) and (I1,L2) produce two
                        ' InspectionLocation rows. The UPDATE then gives the first two answers one
                        ' ID and the third answer the other.
                        sql.AppendLine("INSERT INTO <Schema>.InspectionLocation (InspectionID, LocationID)")
                        sql.AppendLine("SELECT InspectionID, LocationID")
                        sql.AppendLine("FROM <Schema>.InspectionAnswer")
                        sql.AppendLine("GROUP BY InspectionID, LocationID")

                        sql.AppendLine("UPDATE ia")
                        sql.AppendLine("SET ia.InspectionLocationID = il.InspectionLocationID")
                        sql.AppendLine("FROM InspectionAnswer ia")
                        ' The join uses both keys, so answers for the same location on different
                        ' inspections get different InspectionLocationIDs.
                        sql.AppendLine("INNER JOIN InspectionLocation il ON ia.LocationID = il.LocationID AND ia.InspectionID = il.InspectionID")

                        ' The placeholder is replaced in the whole batch at once, so the INSERT
                        ' and the UPDATE run as a single command.
                        sql.Replace("<Schema>", DefaultSchema)
                        .ExecuteCommand(sql.ToString)

                        ' there is a circular reference on the foreign key for inspection answer location, we need to remove that

                        .ExecuteCommand(String.Format("ALTER TABLE {0}.InspectionAnswer DROP CONSTRAINT FK_InspectionAnswer_Inspection", DefaultSchema))
                        ' Both foreign keys must be dropped before the two columns they cover are
                        ' dropped below, because SQL Server will not drop a column that a
                        ' constraint still references.
                        .ExecuteCommand(String.Format("ALTER TABLE {0}.InspectionAnswer DROP CONSTRAINT FK_InspectionAnswer_Location", DefaultSchema))

                    End With

                    With DefineTable("InspectionAnswer")
                        .DefineUniqueIdentifierColumn("InspectionLocationID").SetNullable(False)
                        .AlterColumns()
                        .DropColumn("InspectionID")
                        .DropColumn("LocationID")
                    End With

                End If

            End With


        End Sub

        ''' <summary>
        ''' Creates two staff-group tables with the same layout, each keyed on all three of its
        ''' columns. StaffGroupID cascades on delete to StaffGroup. A second foreign key, spanning
        ''' two columns, is added to SyncGroupEntityType with raw SQL, and only when CreateTable
        ''' reports the table as newly created.
        ''' </summary>
        Private Sub AddStaffGroupSyncGroupEntityTypeTable_OSCA_7453()
            Dim ptables() As String = {"SyncGroupEntityTypeDataStaffGroup", "SyncGroupEntityTypeFileStaffGroup"}
            For Each tableName As String In ptables

                With DefineTable(tableName)
                    .DefineUniqueIdentifierColumn("ParentSyncGroupID").SetPrimaryKey()
                    .DefineIntColumn("ParentEntityType").SetPrimaryKey()
                    .DefineUniqueIdentifierColumn("StaffGroupID").SetPrimaryKey().SetForeignKey(ReferenceTableColumn("StaffGroup", "StaffGroupID"), CsSqlScriptV2.SqlForeignKey.ForeignKeyDeleteRuleEnum.OnDeleteCascade)
                    If .CreateTable Then
                        Dim sql As New StringBuilder(256)
                        sql.AppendLine(String.Format("ALTER TABLE <Schema>.{0}", tableName))
                        ' The constraint name includes the table name, for example
                        ' FK_SyncGroupEntityTypeDataStaffGroup_ParentSyncGroupIDParentEntityType,
                        ' so the two tables do not produce a name clash.
                        sql.AppendLine(String.Format("ADD CONSTRAINT FK_{0}_ParentSyncGroupIDParentEntityType", tableName))
                        sql.AppendLine("FOREIGN KEY (ParentSyncGroupID, ParentEntityType)")
                        ' The child's ParentEntityType column maps to the parent's EntityType
                        ' column. The order of the columns in both lists must match.
                        sql.AppendLine("REFERENCES <Schema>.SyncGroupEntityType(ParentSyncGroupID, EntityType)")
                        ' Deleting a SyncGroupEntityType row also removes the staff group rows
                        ' that point at it.
                        sql.AppendLine("ON DELETE CASCADE")
                        sql.Replace("<Schema>", DefaultSchema)
                        Using command As New SqlCustomCommand(Me)
                            command.ExecuteCommand(sql.ToString)
                        End Using
                    End If
                End With
            Next


        End Sub

        ''' <summary>
        ''' Removes the Code row identified by this domain and code number pair. On a second run
        ''' nothing matches, so nothing is deleted.
        ''' </summary>
        Private Sub RemoveBookingScreenCode_OSCA_7444()
            ReferenceTable("Code").DeleteRecords("t") _
                .Where("DomainNumber = 8 AND CodeNumber = 11") _
                .Commit("Removing the Booking Screen Code")
        End Sub

        ''' <summary>
        ''' Drops the IsDefault column from the dashboard table in the oscdash schema, which
        ''' CreateDashboardDatabaseTable created earlier in the same run.
        ''' </summary>
        Private Sub RemoveIsDefaultColumnFromDashbardTable_OSCA_6919()
            ReferenceTable(DashboardSchema, "Dashboard").DropColumn("IsDefault")
        End Sub

        ''' <summary>
        ''' The column is nullable, which SQL Server requires for ON DELETE SET NULL. Deleting a
        ''' dashboard therefore clears the default dashboard of any user pointing at it instead of
        ''' blocking the delete.
        ''' </summary>
        Private Sub AddDefaultDashboardIdToUserTable_OSCA_6918()
            With ReferenceTable("User")
                .DefineUniqueIdentifierColumn("DefaultDashboardID").SetNullable(True).SetForeignKey(ReferenceTableColumn(DashboardSchema, "Dashboard", "DashboardID"), CsSqlScriptV2.SqlForeignKey.ForeignKeyDeleteRuleEnum.OnDeleteSetNull)
                .AddColumns()
            End With
        End Sub

        ''' <summary>
        ''' Drops the description default constraint and re-adds it under the same name. The drop
        ''' must come first because the name must be free before the ADD can succeed.
        ''' </summary>
        Private Sub FixPersonJobRelatinoshipDescriptionDefaultConstraint_OSCA_6756()
            ' this script contains a wrong default constraint which needs to be removed and then recreated correctly
            ' drop the existing default constraint
            Dim dropDefaultSql As New StringBuilder(512)
            dropDefaultSql.AppendLine("ALTER TABLE PersonJobRelationship")
            dropDefaultSql.AppendLine("DROP CONSTRAINT DF_PersonJobRelationship_Description")

            Dim addDefaultSql As New StringBuilder(512)
            addDefaultSql.AppendLine("ALTER TABLE PersonJobRelationship ")
            addDefaultSql.AppendLine("ADD CONSTRAINT DF_PersonJobRelationship_Description ")
            ' The default is computed for each insert from database functions rather than stored
            ' as a fixed value.
            addDefaultSql.AppendLine("DEFAULT ([dbo].[GetCodeField1]([dbo].[PERSON_RELATIONSHIP_DESCRIPTIONS_DOMAIN](),[dbo].[GetDefaultPersonJobRelationshipCode]())) FOR Description")

            Using command As New SqlCustomCommand(Me)
                command.ExecuteCommand(dropDefaultSql.ToString)
                command.ExecuteCommand(addDefaultSql.ToString)
            End Using
        End Sub

        ''' <summary>
        ''' Follows the same drop-then-re-add pattern for the preferred communication group default,
        ''' with both statements qualified by DefaultSchema.
        ''' </summary>
        Private Sub FixPersonJobRelationshipPrefCommGroupDefaultConstrant_OSCA_6755()
            ' this script contains a wrong default constraint which needs to be removed and then recreated correctly
            ' drop the existing default constraint
            Dim dropDefaultSql As New StringBuilder(512)
            dropDefaultSql.AppendLine("ALTER TABLE <Schema>.PersonJobRelationship")
            dropDefaultSql.AppendLine("DROP CONSTRAINT DF_PersonJobRelationship_PreferredCommunicationGroup")
            dropDefaultSql.Replace("<Schema>", DefaultSchema)

            ' recreate the correct constraint
            Dim addDefaultSql As New StringBuilder(512)
            addDefaultSql.AppendLine("ALTER TABLE <Schema>.PersonJobRelationship ")
            addDefaultSql.AppendLine("ADD CONSTRAINT DF_PersonJobRelationship_PreferredCommunicationGroup ")
            ' The new default is an integer code taken from the options domain through database
            ' functions, computed for each insert.
            addDefaultSql.AppendLine("DEFAULT ([dbo].[GetCodeInteger2]([dbo].[OPTIONS_DOMAIN_NUMBER](),[dbo].[GetDefaultPreferredCommunicationCodeNumber]())) FOR PreferredCommunicationGroup")
            addDefaultSql.Replace("<Schema>", DefaultSchema)

            Using command As New SqlCustomCommand(Me)
                command.ExecuteCommand(dropDefaultSql.ToString)
                command.ExecuteCommand(addDefaultSql.ToString)
            End Using

        End Sub

        ''' <summary>
        ''' Deletes saved search items that point at custom controls which no longer exist: the LEFT
        ''' OUTER JOIN with "cc.CustomControlID IS NULL" keeps only items with no matching
        ''' CustomControl. Only expressions or controls whose identifier or name contains "Custom"
        ''' are considered. An item whose control still exists is kept.
        ''' </summary>
        Private Sub RemoveRogueCustomControlStoredSearchValues_OSCA_6244()

            ' create a SQL statement that will perform the necessary cleanup
            Using command As New SqlCustomCommand(Me)

                Dim sql As New StringBuilder(256)
                ' This first delete covers stored search filter expression items. The second
                ' delete applies the same rule to stored filter collection items.
                sql.AppendLine("DELETE ssfeci")
                sql.AppendLine("FROM <Schema>.StoredSearchFilterExpressionCollectionItem ssfeci")
                sql.AppendLine("INNER JOIN <Schema>.StoredSearchFilterExpression ssfe ON ssfeci.ParentExpressionID = ssfe.StoredSearchFilterExpressionID")
                sql.AppendLine("LEFT OUTER JOIN <Schema>.CustomControl cc ON ssfeci.SecondaryIdentifier = cc.CustomControlID")
                sql.AppendLine("WHERE ssfe.Identifier LIKE '%Custom%' AND cc.CustomControlID IS NULL")

                sql.AppendLine("DELETE sfci")
                sql.AppendLine("FROM <Schema>.[StoredFilterCollectionItem] sfci")
                sql.AppendLine("INNER JOIN <Schema>.StoredFilterControl sfc ON sfci.StoredFilterControlID = sfc.StoredFilterControlID")
                sql.AppendLine("LEFT OUTER JOIN <Schema>.CustomControl cc ON sfci.ItemIdentifier = cc.CustomControlID")
                sql.AppendLine("WHERE sfc.ControlName LIKE '%Custom%' AND cc.CustomControlID IS NULL")

                sql.Replace("<Schema>", DefaultSchema)

                command.ExecuteCommand(sql.ToString)

                ' The message is printed after both deletes have run in a single command.
                OnPrint("Removing rogue Custom Control Stored Search Values")

            End Using

        End Sub

        ''' <summary>
        ''' Drops ReportWorkflowStoredFilter, then removes every stored filter belonging to the
        ''' three report view forms, along with its controls and collection items.
        ''' </summary>
        Private Sub RemoveUnusedReportWorkflowStoredFilters_OSCA_6075()
            ReferenceTable("ReportWorkflowStoredFilter").DropTable()

            ' delete all of the filter collection items, filter controls and filters associated with the report workflow forms
            Dim command As New SqlCustomCommand(Me)

            Dim sql As New StringBuilder(128)
            ' Deletes run from child to parent: items join to controls by StoredFilterControlID
            ' and controls join to filters by StoredFilterID. Each referencing row is therefore
            ' removed while the row it joins through still exists.
            sql.AppendLine("DELETE FROM sfci")
            sql.AppendLine("FROM StoredFilterCollectionItem sfci")
            sql.AppendLine("INNER JOIN StoredFilterControl sfc ON sfci.StoredFilterControlID = sfc.StoredFilterControlID")
            sql.AppendLine("INNER JOIN StoredFilter sf ON sfc.StoredFilterID = sf.StoredFilterID")
            sql.AppendLine("WHERE sf.FormName IN ('frmJobReportView', 'frmJobVariationReportView', 'frmContactReportView')")

            sql.AppendLine("DELETE FROM sfc")
            sql.AppendLine("FROM StoredFilterControl sfc")
            sql.AppendLine("INNER JOIN StoredFilter sf ON sfc.StoredFilterID = sf.StoredFilterID")
            sql.AppendLine("WHERE sf.FormName IN ('frmJobReportView', 'frmJobVariationReportView', 'frmContactReportView')")

            sql.AppendLine("DELETE FROM sf")
            sql.AppendLine("FROM StoredFilter sf")
            sql.AppendLine("WHERE sf.FormName IN ('frmJobReportView', 'frmJobVariationReportView', 'frmContactReportView')")

            command.ExecuteCommand(sql.ToString)


        End Sub

        ''' <summary>
        ''' Adds FilterOwnerType as nullable, sets it to 1 in every existing row, then alters it to
        ''' non-nullable. Doing it in that order avoids the failure of adding a non-nullable column
        ''' with no values to a table that has rows. For example, 50 existing rows all get 1 before
        ''' the column becomes NOT NULL.
        ''' </summary>
        Private Sub AddFilterOwnerTypeToStoredSearchFilter_OSCA_6065()

            With ReferenceTable("StoredSearchFilter")
                .DefineIntColumn("FilterOwnerType").SetNullable(True)

                ' we should get a column back if it has been added which means we should update it
                If .AddColumns().Any Then

                    ' when adding a non nullable column, you will have to explicitly set the value for all
                    ' rows, so just set any column to this value
                    With .UpdateRecords("t")
                        .Set("FilterOwnerType", 1)
                        .SetIsWholeTableUpdate(True)
                        .Commit("Setting Filter Owner Type to 1")
                    End With

                    ' now make it not nullable
                    .DefineIntColumn("FilterOwnerType").SetNullable(False)

                    ' now alter the columns so the new column becomes not nullable
                    .AlterColumns()

                End If

            End With


        End Sub

        ''' <summary>
        ''' Sets ControlProperty to SubjectText for the msgsubSubjectSearch control, but only on
        ''' stored filters that belong to frmMessageSearch. A control with that name on another
        ''' form's filters is left unchanged.
        ''' </summary>
        Private Sub UpdateMessageSearchMessageSubjectFilterTextProperty_OSCA_5565()

            With ReferenceTable("StoredFilterControl").UpdateRecords("t")
                .Set("ControlProperty", "SubjectText")
                Dim sql As New StringBuilder(256)
                sql.Append("ControlName = 'msgsubSubjectSearch' AND ")
                ' The correlated EXISTS refers to the outer row through <Alias>, which must match
                ' the alias given to the update.
                sql.Append("EXISTS(SELECT NULL FROM StoredFilter sf WHERE sf.FormName = 'frmMessageSearch' AND sf.StoredFilterID = <Alias>.StoredFilterID)")
                ' The alias is set before the Replace so that the placeholder becomes "t", the
                ' same alias passed to UpdateRecords.
                .TableAlias = "t"
                sql.Replace("<Alias>", .TableAlias)
                .Where(sql.ToString)
                .Commit("Updating Message Search Message Subject Filter Text Properties")
            End With

        End Sub

        Private Sub CreateDashboardTables_OSCA_5684()

            ' The schema is created before the tables that are defined inside it.
            CreateSchema(DashboardSchema)

            CreateDashboardDatabaseTable()

            CreateChartDatabaseTable()

        End Sub

        ''' <summary>
        ''' Defines the Dashboard table in the oscdash schema. Its owner's foreign key to User uses
        ''' NO ACTION, so SQL Server rejects deleting a user who still owns dashboards.
        ''' </summary>
        Private Sub CreateDashboardDatabaseTable()
            With DefineTable(DashboardSchema, "Dashboard")
                .DefineUniqueIdentifierColumn("DashboardID").SetPrimaryKey()
                .DefineNVarCharColumn("Name", 255)
                .DefineIntColumn("Layout")
                .DefineUniqueIdentifierColumn("DashboardOwnerID").SetForeignKey(ReferenceTableColumn("User", "UserID"), CsSqlScriptV2.SqlForeignKey.ForeignKeyDeleteRuleEnum.NoAction)
                ' IsDefault is created here and dropped by a later step in the same version.
                .DefineBitColumn("IsDefault")
                .CreateTable()
            End With
        End Sub

    End Class

End Class
