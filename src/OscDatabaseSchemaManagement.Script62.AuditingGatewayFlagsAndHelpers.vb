Imports System.Text
Imports FenvoRix.Foundation
Imports FenvoRix.Foundation.CsSqlScript

Partial Public NotInheritable Class OscDatabaseSchemaManagement
    Inherits DatabaseSchemaManagement

    Partial Private NotInheritable Class OscSqlScript62
        Inherits OscSqlScript

        ''' <summary>Updates the LastUpdated columns to be proper auditing columns for StoredFilter.</summary>
        Private Sub UpdateCsStoredFilterLastUpdatedAuditing_OSC_4821()
            With (New SqlTable() With {.TableName = "StoredFilter"})
                ' The ALTER to NOT NULL needs every existing row to already have a LastUpdatedBy
                ' value.
                .DefineColumn("LastUpdatedBy", SqlDbType.NVarChar, 50, NullableEnum.NotAllowed)
                .AlterColumns()

                ' The constraint is added only when the column has no default yet, so re-running
                ' is harmless.
                AddDefaultConstraintToExistingColumn("StoredFilter", "LastUpdatedBy", "'Unknown'")
            End With

            ' The move and the UTC conversion run only while the old LastUpdated column still
            ' exists. Once it is dropped, a re-run skips this block, so already converted values
            ' are not shifted a second time.
            If CsSqlScript.ColumnExists("LastUpdated", "StoredFilter") Then
                With (New SqlTable())
                    .TableName = "StoredFilter"
                    ' The new column is defined as nullable so it can be added to a table with
                    ' rows. The final True makes it NOT NULL after LastUpdated is copied in, and
                    ' LastUpdated is then dropped.
                    MigrateColumnAction(.GetSelf(), .DefineColumn("LastUpdatedOnUTC", SqlDbType.DateTime, NullableEnum.Allowed), "LastUpdated", True)
                End With

                Dim converter As New UtcDateConverter()
                converter.DatabaseTableName = "StoredFilter"
                converter.PrimaryKeyColumns.Add("StoredFilterID")
                converter.UtcDateColumns.Add("LastUpdatedOnUTC")
                converter.ConvertToUtcTime()

                ' After this, new rows get a server UTC time, which matches the converted values
                ' now held as UTC.
                AddDefaultConstraintToExistingColumn("StoredFilter", "LastUpdatedOnUTC", "getutcdate()")
            End If

            m_ActualChanges += 1
            m_PossibleChanges += 1

            OnPrint("Updaing LastUpdated Auditing Columns on Table: StoredFilter")
        End Sub

        ''' <summary>Adds auditing columns to the Executive Reports tables.</summary>
        Private Sub AddAuditingToExecutiveReports_OSC_4178()
            ' Existing rows get this fixed marker date instead of the upgrade time that the
            ' GetUTCDate() default would put in them.
            Dim refactorDate = New DateTime(2000, 1, 1)

            Dim addedColumns1 As SqlColumn
            Dim addedColumns2 As SqlColumn
            Dim addedColumns3 As SqlColumn
            Dim addedColumns4 As SqlColumn
            Dim addedColumns5 As SqlColumn

            With (New SqlTable() With {.TableName = "ReportWorkflow"})
                .DefineColumn("CreatedBy", SqlDbType.NVarChar, 50, NullableEnum.NotAllowed).SetDefaultConstraintValue("'Unknown'")
                addedColumns1 = .DefineColumn("CreatedOnUTC", SqlDbType.DateTime, NullableEnum.NotAllowed).SetDefaultConstraintValue("GetUTCDate()")
                .DefineColumn("LastUpdatedBy", SqlDbType.NVarChar, 50, NullableEnum.NotAllowed).SetDefaultConstraintValue("'Unknown'")
                addedColumns2 = .DefineColumn("LastUpdatedOnUTC", SqlDbType.DateTime, NullableEnum.NotAllowed).SetDefaultConstraintValue("GetUTCDate()")
                ' The ActionedState checks below must come after AddColumns.
                .AddColumns()

                ' And binds tighter than AndAlso, so each member access still comes after its own
                ' IsNot Nothing test. The backfill runs only when both date columns were added on
                ' this run, so a re-run never overwrites dates on rows created after the upgrade.
                If addedColumns1 IsNot Nothing AndAlso addedColumns1.ActionedState = SqlColumnActionedStateEnum.Added And
                   addedColumns2 IsNot Nothing AndAlso addedColumns2.ActionedState = SqlColumnActionedStateEnum.Added Then
                    ' No AddWhere is given, so this update has no row condition.
                    With New CreateUpdateDeleteEntry() With {.TableName = "ReportWorkflow"}
                        .AddField("CreatedOnUTC", refactorDate, False)
                        .AddField("LastUpdatedOnUTC", refactorDate, False)
                        .UpdateEntry(True, True)
                    End With
                End If
            End With

            With (New SqlTable() With {.TableName = "ReportSummary"})
                .DefineColumn("CreatedBy", SqlDbType.NVarChar, 50, NullableEnum.NotAllowed).SetDefaultConstraintValue("'Unknown'")
                addedColumns3 = .DefineColumn("CreatedOnUTC", SqlDbType.DateTime, NullableEnum.NotAllowed).SetDefaultConstraintValue("GetUTCDate()")
                .DefineColumn("LastUpdatedBy", SqlDbType.NVarChar, 50, NullableEnum.NotAllowed).SetDefaultConstraintValue("'Unknown'")
                addedColumns4 = .DefineColumn("LastUpdatedOnUTC", SqlDbType.DateTime, NullableEnum.NotAllowed).SetDefaultConstraintValue("GetUTCDate()")
                .AddColumns()

                If addedColumns3 IsNot Nothing AndAlso addedColumns3.ActionedState = SqlColumnActionedStateEnum.Added And
                   addedColumns4 IsNot Nothing AndAlso addedColumns4.ActionedState = SqlColumnActionedStateEnum.Added Then
                    With New CreateUpdateDeleteEntry() With {.TableName = "ReportSummary"}
                        .AddField("CreatedOnUTC", refactorDate, False)
                        .AddField("LastUpdatedOnUTC", refactorDate, False)
                        .UpdateEntry(True, True)
                    End With
                End If
            End With

            With (New SqlTable() With {.TableName = "ReportFilter"})
                .DefineColumn("LastUpdatedBy", SqlDbType.NVarChar, 50, NullableEnum.NotAllowed).SetDefaultConstraintValue("'Unknown'")
                addedColumns5 = .DefineColumn("LastUpdatedOnUTC", SqlDbType.DateTime, NullableEnum.NotAllowed).SetDefaultConstraintValue("GetUTCDate()")
                .AddColumns()

                ' The same rule applies as above: the backfill runs only on the run that added the
                ' column.
                If addedColumns5 IsNot Nothing AndAlso addedColumns5.ActionedState = SqlColumnActionedStateEnum.Added Then
                    With New CreateUpdateDeleteEntry() With {.TableName = "ReportFilter"}
                        .AddField("LastUpdatedOnUTC", refactorDate, False)
                        .UpdateEntry(True, True)
                    End With
                End If
            End With

        End Sub

        ''' <summary>Renames the [Activity_DaysUntilForecastedCompletion] as [Activity_DaysUntilPreferredCompletion].</summary>
        Private Sub ConvertDaysUntilCompletionToPreferredDate_OSC_4685()
            With New CreateUpdateDeleteEntry With {
                                .TableName = "[ReportWorkflowColumn]",
                                .EntryAlias = "Converting Activity_DaysUntilForecastedCompletion to Activity_DaysUntilPreferredCompletion"
            }

                ' Only rows still holding the old ID match, so a re-run updates nothing.
                .AddField("FunctionID", "Activity_DaysUntilPreferredCompletion", False)
                .AddWhere("FunctionID", Op.Equals, "Activity_DaysUntilForecastedCompletion")
                .UpdateEntry(True, True)
            End With
        End Sub

        ''' <summary>Adds a column to Service table so that whether the Service requires a start date or not can be set independently of the EndDateRequiredFlag column.</summary>
        Private Sub AddStartDateRequiredToService_OSC_3489()
            Dim serviceTable As New SqlTable With {.TableName = "Service"}

            ' The default of 0 lets the NOT NULL column be added to a populated table, and
            ' existing services get 0.
            serviceTable.DefineColumn("StartDateRequired", SqlDbType.Bit, NullableEnum.NotAllowed).SetDefaultConstraintValue("0")

            serviceTable.AddColumns()
        End Sub

        ''' <summary>Adds code to indicate if the document importer gateway is enabled or not.</summary>
        Private Sub AddCodeDocumentImporterGateway_OSC_3574()
            With New CreateUpdateDeleteEntry With {.TableName = "Code", .EntryAlias = "Code for Document Importer Gateway"}
                .AddField("DomainNumber", "2", True)
                .AddField("CodeNumber", "5", True)
                .AddField("Name", "DocumentImporterGateway", False)
                .AddField("Description", "Boolean1 indicates is the Document Importer Gateway is enabled. True for enabled, False for disabled.", False)
                ' The gateway code row is created with Boolean1 set to True.
                .AddField("Boolean1", True, False)
                .CreateEntry(True)
            End With
        End Sub

        ''' <summary>Adds column for 'SynchronisedByGateway' field for save JobVariation entities.</summary>
        Private Sub AddSynchronisedByGatewayFlagToJobVariation_OSC_4929()
            With New SqlTable With {.TableName = "JobVariation"}

                ' "0" is the default, so the NOT NULL column can be added to a table with existing
                ' rows, and those rows take 0.
                .DefineColumn("SynchronisedByGateway", SqlDbType.Int, Nothing, Nothing, NullableEnum.NotAllowed, "0")

                .AddColumns()
            End With
        End Sub

        ''' <summary>Adds column for 'SynchronisedByGateway' field for save DefectCategory entities.</summary>
        Private Sub AddSynchronisedByGatewayFlagToDefectCategories_OSC_4930()
            With New SqlTable With {.TableName = "DefectCategory"}

                ' The same column definition is used as for JobVariation.
                .DefineColumn("SynchronisedByGateway", SqlDbType.Int, Nothing, Nothing, NullableEnum.NotAllowed, "0")

                .AddColumns()
            End With
        End Sub

        ''' <summary>Adds a table to save critical path sets.</summary>
        Private Sub AddAbilityToSaveCriticalPathSets_OSC_5068()
            ' First build the table:
            With New SqlTable With {.TableName = "CriticalPathSet"}
                ' The ID column is defined first and then made the primary key.
                .DefinePrimaryKeyColumn(.DefineColumn("CriticalPathSetID", SqlDbType.UniqueIdentifier, NullableEnum.NotAllowed))
                .DefineColumn("StartService", SqlDbType.UniqueIdentifier, NullableEnum.NotAllowed)
                .DefineColumn("EndService", SqlDbType.UniqueIdentifier, NullableEnum.NotAllowed)
                .DefineColumn("Name", SqlDbType.NVarChar, 100, NullableEnum.Allowed)

                ' The table is created with its core columns first. The audit columns are added
                ' next, and their defaults mean inserts need no values for them.
                .CreateTable()

                ' Add the audit columns.
                .DefineColumn("CreatedBy", SqlDbType.NVarChar, 50, NullableEnum.NotAllowed).SetDefaultConstraintValue("'System Created'")
                .DefineColumn("CreatedOnUTC", SqlDbType.DateTime, NullableEnum.NotAllowed).SetDefaultConstraintValue("GetUTCDate()")

                .AddColumns()

                ' Add the foreign keys:
                .DefineForeignKeyName("FK_Service_ServiceID_CriticalPathSet_StartService")
                ' This refers to the existing StartService column by name as the column for the
                ' foreign key.
                .DefineColumn("StartService")
                .DefineForeignKeyReferencedTable("Service")
                .DefineForeignKeyReferencedColumn("ServiceID")
                .AddForeignKey()

                ' Each foreign key gets its own name, column and referenced table and column
                ' before AddForeignKey.
                .DefineForeignKeyName("FK_Service_ServiceID_CriticalPathSet_EndService")
                .DefineColumn("EndService")
                .DefineForeignKeyReferencedTable("Service")
                .DefineForeignKeyReferencedColumn("ServiceID")
                .AddForeignKey()
            End With
        End Sub

        ''' <summary>Deletes all control states of Options.</summary>
        Private Sub ResetControlStates()
            DeleteControlStates("frmOptions")
            DeleteControlStates("frmServiceProviderComplianceReport", "dgrvComplianceReport")
            DeleteControlStates("frmMaintenance")
            DeleteControlStates("frmWhiteboard")
            DeleteControlStates("frmFunctionPicker")
            DeleteControlStates("frmSetUpFunction")
        End Sub

        ''' <summary>
        ''' Checks if a table has a default constraint on a column or not, if not will create it.
        ''' </summary>
        ''' <param name="table">The table that must be on.</param>
        ''' <param name="column">The column that must be on.</param>
        ''' <param name="defaultValue">The value to default to.</param>
        ''' <param name="constantName">The name of the constraint that must be present.</param>
        Public Sub AddDefaultConstraintToExistingColumn(table As String, column As String, defaultValue As String, Optional constantName As String = Nothing)
            ' The default name is built from table and column, e.g. "StoredFilter" and
            ' "LastUpdatedBy" give DF_StoredFilter_LastUpdatedBy. defaultValue is spliced in as
            ' raw SQL, so a text default must carry its own quotes, as in "'Unknown'".
            Dim name = If(constantName, String.Join("_", "DF", table, column))
            Dim sqlStatement = String.Concat("SELECT NULL from sysconstraints" &
                                              " WHERE id=OBJECT_ID('", table, "')" &
                                                " AND COL_NAME(id,colid)='", column, "'" &
                                                " AND OBJECTPROPERTY(constid, 'IsDefaultCnst')=1")
            ' The check matches any default constraint on the column, whatever its name, because
            ' SQL Server allows only one per column. A column with a differently named default is
            ' skipped rather than given a second one.
            If Not Exists(sqlStatement) Then
                OnPrint("Adding default constraint on " & table & "." & column & " column.")

                Dim cmd As New SQLCustomOperation
                cmd.ExecuteCommand(String.Concat("ALTER TABLE [", table, "]", " ADD CONSTRAINT [", name, "] DEFAULT ", defaultValue, " FOR [", column, "]"))

                m_ActualChanges += 1
            Else
                OnPrint("SKIPPING: Adding default constraint on " & table & "." & column & " column. Reason: Constraint Already Exists.")
            End If

            ' This counts as a possible change whether or not the constraint was added.
            m_PossibleChanges += 1
        End Sub

        ''' <summary>Add unique constraing on column.</summary>
        Private Sub AddUniqueConstraint(tableName As String, columnName As String)
            ' For example, table "Code" and column "Name" give UQ_Code_Name.
            Dim name = String.Concat("UQ_", tableName, "_", columnName)

            ' This counts as a possible change whether or not the constraint is added.
            m_PossibleChanges += 1

            ' SQL Server backs a unique constraint with an index of the same name, so sysindexes
            ' is checked by that name. A unique constraint on the same column under another name
            ' is not detected.
            If Not CsSqlScript.Exists($"SELECT NULL FROM  sysindexes WHERE id = OBJECT_ID(N'[{tableName}]') AND name = N'{name}'") Then
                OnPrint("Adding the Unique Constraint """ & name & """ to the table """ & tableName & """ for the column """ & columnName & """")

                Dim cmd As New SQLCustomOperation
                cmd.ExecuteCommand($"ALTER TABLE {tableName} ADD CONSTRAINT {name} UNIQUE ({columnName})")

                m_ActualChanges += 1
            Else
                OnPrint("SKIPPING: Adding the Unique Constraint """ & name & """ to the table """ & tableName & """ for the column """ & columnName & """ REASON: Already exists.")
            End If
        End Sub

        ''' <summary>
        ''' Creates an index with a given name if the table/columns combination does not already exists.
        ''' </summary>
        ''' <param name="tableName">The name of the Table in which to create an Index.</param>
        ''' <param name="columnNames">The name(s) of the columns to add to the Index.</param>
        ''' <param name="indexName">The name of the Index to create.
        ''' <para>Note: If not specified, this index name will be IX_{TableName}_{ColumnName1}_{ColumnName2}_...</para>
        ''' </param>
        ''' <param name="clustered">Pass True to make this index clustered. If unspecified or false, the index will be unclustered.</param>
        Private Sub AddIndexWithCheck(tableName As String, columnNames As String(), Optional indexName As String = Nothing, Optional clustered As Boolean = False)
            Dim name = indexName

            If String.IsNullOrEmpty(name) Then
                ' For example, table "Job" with columns {"A", "B"} gives IX_Job_A_B.
                name = "IX_" & tableName & "_" & String.Join("_", columnNames)
            End If

            ' The check is by index name only. An index on the same columns under a different name
            ' is not detected.
            If Not CsSqlScript.Exists($"SELECT NULL FROM sysindexes WHERE id = OBJECT_ID(N'[{tableName}]') AND name = N'{name}'") Then
                Dim indexOperation As SQLCreateIndexOperation
                Dim message As String
                If clustered Then
                    message = $"Creating clustered index '{name}' on the '{tableName}' table with the following columns '{String.Join("', '", columnNames)}'."
                    indexOperation = CreateClusteredIndex(name)
                Else
                    message = $"Creating non clustered index '{name}' on the '{tableName}' table with the following columns '{String.Join("', '", columnNames)}'."
                    indexOperation = CreateNonClusteredIndex(name)
                End If

                OnPrint(message)

                indexOperation.On(tableName, columnNames)

                m_ActualChanges += 1
            Else
                OnPrint($"SKIPPING: Creating index '{name}' on the '{tableName}' table. Reason: Already Exists.")
            End If

            ' This counts as a possible change whether or not the index is created.
            m_PossibleChanges += 1
        End Sub

        ''' <summary>
        ''' Adds a permission to a Permission Group using the SystemCode fields.
        ''' </summary>
        ''' <param name="permissionGroupSystemCode">The SystemCode of the PermissionGroup to add permissions to.</param>
        ''' <param name="permissionToAdd">The permission string to add.</param>
        Private Sub AddPermissionToGroup(permissionGroupSystemCode As String, permissionToAdd As String)
            ' The system code has its quotes doubled, and Nothing becomes an empty string, before
            ' it goes into the WHERE clause.
            Dim systemPermissionGroupID = CsSqlScript.Select(Of Guid)("PermissionGroupID", "FROM PermissionGroup WHERE SystemCode = '" & If(permissionGroupSystemCode, "").Replace("'", "''") & "'")

            With New CreateUpdateDeleteEntry() With {.TableName = "PermissionGroupPermission"}
                .AddField("PermissionGroupID", systemPermissionGroupID, True)
                .AddField("PermissionID", permissionToAdd, True)
                .AddField("CanAccess", True, False)
                .EntryAlias = "Adding " & permissionToAdd & " to System Permission Group " & permissionGroupSystemCode
                .CreateEntry(True)
            End With
        End Sub

        ''' <summary>
        ''' Removes a permission from the database
        ''' Removes the permission from the permissiongroup (and all its permission groups) and the users that have it
        '''</summary>
        ''' <param name="permissionName"> The permission name</param>
        Private Sub DeletePermission(permissionName As String)
            'Strings to be replaced
            Dim oldStr As String = "DELETE FROM <TableName> WHERE PermissionID = '<Permission>'"
            ' The permission name has its quotes doubled, and Nothing becomes an empty string.
            Dim newStr As String = oldStr.Replace("<Permission>", If(permissionName, "").Replace("'", "''"))

            'Execute the command
            Dim cmd As New SQLCustomOperation()

            'Delete the permission from the PermissionGroupPermission table
            cmd.ExecuteCommand(newStr.Replace("<TableName>", "PermissionGroupPermission"))

            ' Remove the permission from all the users that have it
            cmd.ExecuteCommand(newStr.Replace("<TableName>", "UserPermission"))
        End Sub

        ''' <summary>
        ''' Drops the function if it exists.
        ''' </summary>
        ''' <param name="functionName">The name of the User Defined Function (UDF).</param>
        Private Sub DropFunctionIfExists(functionName As String)
            ' Initialize the string builder to contain 128 characters:
            Dim sb = New StringBuilder(128)

            ' By default, the string builders can contain 16 characters before requiring expansion.
            sb.AppendLine("IF EXISTS(SELECT NULL FROM Information_schema.Routines WHERE Specific_schema = '<Schema>' AND specific_name = '<FunctionName>')")
            ' The DROP runs only when the routine exists in the SCHEMA schema, so a missing
            ' function raises no error. functionName is not quoted and must be a plain identifier.
            sb.AppendLine("DROP FUNCTION <Schema>.<FunctionName>")

            ' StringBuilder.Replace replaces every occurrence, so both lines receive the schema.
            sb.Replace("<Schema>", SCHEMA)
            sb.Replace("<FunctionName>", functionName)

            Dim cs As New SQLCustomOperation
            cs.ExecuteCommand(sb.ToString)
        End Sub

        ''' <summary>
        ''' Adds a permission to a Permission Group by the group's name, if the group does not already have it.
        ''' </summary>
        ''' <param name="permissionGroupName">The Name of the PermissionGroup to add the permission to.</param>
        ''' <param name="permissionID">The permission to add.</param>
        ''' <param name="canAccess">Whether the permission grants access.</param>
        Private Sub InsertPermissionGroupPermission(permissionGroupName As String, permissionID As String, canAccess As Boolean)
            ' Quotes are doubled so a name with an apostrophe stays inside the SQL literal.
            ' Nothing becomes an empty string.
            Dim safeGroupName = If(permissionGroupName, "").Replace("'", "''")
            Dim safePermissionID = If(permissionID, "").Replace("'", "''")

            ' The existence check joins on the group Name, which keeps a second run from adding a
            ' duplicate link.
            If Not CsSqlScript.Exists("SELECT * FROM [dbo].[PermissionGroupPermission] AS pgp JOIN [dbo].[PermissionGroup] AS pg ON pgp.PermissionGroupID = pg.PermissionGroupID WHERE pgp.PermissionID = '" & safePermissionID & "' AND pg.Name = '" & safeGroupName & "'") Then
                OnPrint("Adding permission " & permissionID & " to " & permissionGroupName)

                Dim cmd As New SQLCustomOperation
                Dim sb As New StringBuilder(256)

                With sb
                    .Append("INSERT INTO PermissionGroupPermission (PermissionGroupID, PermissionID, CanAccess) ")
                    .Append("VALUES(")
                    ' The subquery must yield at most one row. If several groups share this Name,
                    ' SQL Server rejects the insert.
                    .Append("       (SELECT pg.PermissionGroupID FROM PermissionGroup AS pg WHERE pg.Name = '<PermissionGroupName>'),")
                    .Append("       '<PermissionID>',")
                    .Append("       <CanAccess>")
                    .Append(")")

                    .Replace("<PermissionGroupName>", safeGroupName)
                    .Replace("<PermissionID>", safePermissionID)
                    ' CanAccess is written as the bit literal 1 or 0.
                    .Replace("<CanAccess>", If(canAccess, "1", "0"))
                End With

                cmd.ExecuteCommand(sb.ToString)

                m_ActualChanges += 1
            Else
                OnPrint("SKIPPING: The permission " & permissionID & " already exists for " & permissionGroupName & ".")
            End If

            m_PossibleChanges += 1
        End Sub

        ''' <summary>Migrates the data in an existing column to a new column.</summary>
        ''' <param name="sqlTable">The table being migrated.</param>
        ''' <param name="newColumn">The new column being migrated to.</param>
        ''' <param name="originalColumnName">The original column being migrated from.</param>
        ''' <param name="removeNullable">Pass True to make the new column non-nullable once the migration is complete.
        ''' The original column is removed once the new column is populated from its contents.</param>
        Private Sub MigrateColumnAction(sqlTable As SqlTable, newColumn As SqlColumn, originalColumnName As String, removeNullable As Boolean)
            ' When the original column is missing, nothing is added, copied or dropped, so a
            ' repeated run does nothing to the table.
            If CsSqlScript.ColumnExists(originalColumnName, sqlTable.TableName) Then
                sqlTable.AddColumns()

                Dim customOp As New SQLCustomOperation
                ' This copies every row. Column names go in unbracketed, so they must be plain
                ' identifiers.
                customOp.ExecuteCommand($"UPDATE [{sqlTable.TableName}] SET {newColumn.ColumnName} = {originalColumnName}")

                If removeNullable Then
                    ' NOT NULL is applied only after the copy. The alter needs the original column
                    ' to have had no NULLs.
                    sqlTable.DefineColumn(newColumn).Nullable = NullableEnum.NotAllowed
                    sqlTable.AlterColumns()
                End If

                ' The original column is dropped last, once its data is in the new column.
                sqlTable.DefineColumn(originalColumnName)
                sqlTable.DropColumns()
            End If

            ' Defined columns are cleared on both paths, so the table object can be reused without
            ' carrying these definitions into the next action.
            sqlTable.ClearDefinedColumns()
        End Sub

        ''' <summary>Renames the system function across the system.</summary>
        ''' <param name="oldFunctionID">The old system function.</param>
        ''' <param name="newFunctionID">The new system function.</param>
        Private Sub RenameSystemFunctionReference(oldFunctionID As String, newFunctionID As String)
            'ReportWorkflowColumn FunctionID references SystemFunctionDefinition FunctionID
            Dim update As New CreateUpdateDeleteEntry With {.TableName = "ReportWorkflowColumn"}

            ' Each referencing table is updated only where it holds the old ID, so a re-run
            ' changes nothing.
            update.AddField("FunctionID", newFunctionID, False)
            update.AddWhere("FunctionID", Op.Equals, oldFunctionID)
            update.UpdateEntry(True, True)

            'FunctionExpression's Value field can contain a SystemFunction reference
            update.TableName = "FunctionExpression"
            update.AddField("Value", newFunctionID, False)
            update.AddWhere("Value", Op.Equals, oldFunctionID)
            update.UpdateEntry(True, True)

            'CustomControl SystemFunctionID references UserDefinedFunction FunctionID
            update.TableName = "CustomControl"
            update.AddField("SystemFunctionID", newFunctionID, False)
            update.AddWhere("SystemFunctionID", Op.Equals, oldFunctionID)
            update.UpdateEntry(True, True)
        End Sub

        ''' <summary>
        ''' Renames the permission in the database
        ''' </summary>
        ''' <param name="oldPermissionName"> The old permission name</param>
        ''' <param name="newPermissionName"> The new permission name</param>
        Private Sub RenamePermission(oldPermissionName As String, newPermissionName As String)
            'PermissionGroupPermission PermissionID references Permission PermissionID
            Dim update As New CreateUpdateDeleteEntry With {.TableName = "PermissionGroupPermission"}
            ' Group links are updated first, then the per-user grants, both matched on the old
            ' name.
            update.AddField("PermissionID", newPermissionName, False)
            update.AddWhere("PermissionID", Op.Equals, oldPermissionName)
            update.UpdateEntry(True, True)

            update.TableName = "UserPermission"
            update.AddField("PermissionID", newPermissionName, False)
            update.AddWhere("PermissionID", Op.Equals, oldPermissionName)
            update.UpdateEntry(True, True)
        End Sub

        ''' <summary>
        ''' Sets the collation for a given column. The data type is modified to be the same, but with the collation specified.
        ''' </summary>
        ''' <param name="tableName">The name of the table for the column to set the collation on.</param>
        ''' <param name="columnName">The name of the column for which to set the data type</param>
        Private Sub FixCollationOfColumn(tableName As String, columnName As String)
            Dim currentCollationName = CsSqlScript.Select(Of String)("c.COLLATION_NAME",
                                                                   $"FROM sys.Columns c INNER JOIN sys.Objects o ON c.[object_id] = o.[object_id] WHERE c.[Name] = '{columnName}' AND o.[Name] = '{tableName}'")

            ' The possible change is counted before the early return, so a skipped column still
            ' counts.
            m_PossibleChanges += 1

            ' The comparison is ordinal and case-sensitive.
            If String.Equals(currentCollationName, "Latin1_General_CI_AS") Then
                OnPrint($"SKIPPED: Setting Collation on {tableName}.{columnName} to {"Latin1_General_CI_AS"} REASON: Already set to {"Latin1_General_CI_AS"}.")

                Return
            Else
                OnPrint($"Setting Collation on {tableName}.{columnName} to {"Latin1_General_CI_AS"}")

                ' The actual change is counted before the ALTER is executed.
                m_ActualChanges += 1
            End If

            Dim selectCurrentDataType As New StringBuilder(126)

            selectCurrentDataType.AppendLine("t.name + CASE WHEN t.[name] NOT IN ('ntext', 'text')")
            selectCurrentDataType.AppendLine("             THEN '(' +")
            selectCurrentDataType.AppendLine("             CASE")
            selectCurrentDataType.AppendLine("                 WHEN t.name IN ('nchar', 'nvarchar') AND c.max_Length != -1")
            ' For nchar/nvarchar, max_length is in bytes, so it is halved: nvarchar(50) is stored
            ' as 100 and gives "nvarchar(50)". A max_length of -1 means MAX, as in "varchar(MAX)".
            ' text and ntext get no length suffix.
            selectCurrentDataType.AppendLine("                     THEN CAST(c.max_Length / 2 AS VARCHAR(10))")
            selectCurrentDataType.AppendLine("                 WHEN t.name IN ('char', 'varchar') AND c.max_length != -1")
            selectCurrentDataType.AppendLine("                     THEN CAST(c.max_length AS VARCHAR(10))")
            selectCurrentDataType.AppendLine("                 WHEN t.name IN ('nchar', 'nvarchar', 'char', 'varchar') AND c.max_length = -1 ")
            selectCurrentDataType.AppendLine("                     THEN 'MAX'")
            selectCurrentDataType.AppendLine("                 ELSE CAST(c.max_length AS VARCHAR(10))")
            selectCurrentDataType.AppendLine("             END + ')'")
            selectCurrentDataType.AppendLine("          END")

            Dim fromStatement As New StringBuilder(64)

            fromStatement.AppendLine("FROM sys.Columns c")
            fromStatement.AppendLine("     INNER JOIN sys.Objects o ON c.[object_id] = o.[object_id]")
            ' Matching user_type_id picks the column's own type row. Matching system_type_id alone
            ' would also return alias types that share a base type, e.g. sysname shares
            ' nvarchar's.
            fromStatement.AppendLine("     INNER JOIN sys.types t ON c.system_type_id = t.system_type_id AND c.user_type_id = t.user_type_id")
            fromStatement.AppendFormat("WHERE c.[Name] = '{0}' AND o.[Name] = '{1}'", columnName, tableName).AppendLine()

            Dim selectIsNullable As New StringBuilder(64)

            selectIsNullable.AppendLine("CASE WHEN c.is_nullable = 1")
            selectIsNullable.AppendLine("    THEN 'NULL'")
            selectIsNullable.AppendLine("    ELSE 'NOT NULL'")
            selectIsNullable.AppendLine("END")

            Dim currentDataType = CsSqlScript.Select(Of String)(selectCurrentDataType.ToString, fromStatement.ToString)
            ' Nullability is read so it can be stated again in the ALTER. Without it, ALTER COLUMN
            ' can change the column's nullability.
            Dim isNullableString = CsSqlScript.Select(Of String)(selectIsNullable.ToString, $"FROM sys.columns c JOIN sys.objects o ON c.[object_id] = o.[object_id] WHERE c.[Name] = '{columnName}' AND o.[Name] = '{tableName}'")
            Dim cmd As New SQLCustomOperation

            ' ALTER COLUMN needs the full type, so the current type is restated with only the
            ' collation changed.
            cmd.ExecuteCommand($"ALTER TABLE {tableName} ALTER COLUMN {columnName} {currentDataType} COLLATE {"Latin1_General_CI_AS"} {isNullableString}")
        End Sub

        ''' <summary>
        ''' Class to help converting values stored in a table from Local times to Utc Times.
        '''
        ''' ${Designer:Ignore}
        ''' </summary>
        Partial Private Class UtcDateConverter

            ''' <summary>The set of Primary Key columns used to uniquely identify a single table row.</summary>
            Public ReadOnly PrimaryKeyColumns As New List(Of String)

            ''' <summary>The set of columns containing dates held as Local times in the database.</summary>
            Public ReadOnly UtcDateColumns As New List(Of String)

            ''' <summary>The database table containing the column(s) that need converting to UTC dates.</summary>
            Public Property DatabaseTableName As String

        End Class

    End Class

End Class
