' Holds schema and data migration steps for database script versions 70 to 72. Each script class
' inherits OscSqlScriptV2 and, where shown, runs its steps in fixed order from
' ExecuteSQLScriptStub. The steps work through the inherited table builders (DefineTable,
' ReferenceTable, Add/Alter/DropColumns, Insert/Update/DeleteRecords) and through raw SQL sent
' with SqlCustomCommand. Script 70 also holds helpers for index creation, permission grants,
' control-state deletion, function-ID renames and column migration. Most changes first check what
' exists, report progress through OnPrint, and update the possible/actual change counters.
Imports System.ComponentModel
Imports System.Data.SqlClient
Imports System.Runtime.CompilerServices
Imports System.Text
Imports FenvoRix.Foundation
Imports FenvoRix.Foundation.CsSqlScriptV2

Partial Public NotInheritable Class OscDatabaseSchemaManagement
	Inherits FenvoRix.Foundation.DatabaseSchemaManagement

#Region "Script Versions"

	Partial Private NotInheritable Class OscSqlScript70
		Inherits OscSqlScriptV2

		''' <summary>
		''' Creates a link table whose primary key is made of both columns, so an answer can have
		''' many documents but each answer/document pair is stored only once. Each column is also a
		''' foreign key to its parent table.
		''' </summary>
		Private Sub CreateInspectionAnswerDocumentTable_OSCA_3615()
			Dim table = DefineTable("InspectionAnswerDocument")

			table.DefineUniqueIdentifierColumn("InspectionAnswerID").SetPrimaryKey(Nothing, SortOrder.Ascending).SetForeignKey(ReferenceTableColumn("InspectionAnswer", "InspectionAnswerID"), Nothing, Nothing)
			table.DefineUniqueIdentifierColumn("DocumentID").SetPrimaryKey(Nothing, SortOrder.Ascending).SetForeignKey(ReferenceTableColumn("Documents", "DocumentID"), Nothing, Nothing)

			table.CreateTable()
		End Sub

		''' <summary>
		''' Each new column gets a default constraint, so inserts that omit these columns still
		''' receive the current UTC time, 'Unknown' and 1.
		''' </summary>
		Private Sub AddLastUpdatedAndActiveToInspectionTemplateTable_OSCA_3624()
			Dim table = ReferenceTable("InspectionTemplate")

			table.DefineDateTimeColumn("LastUpdatedOnUTC").SetDefaultConstraintValue("GETUTCDATE()")
			table.DefineNVarCharColumn("LastUpdatedBy", 50).SetDefaultConstraintValue("('Unknown')")
			table.DefineBitColumn("Active").SetDefaultConstraintValue("1")

			table.AddColumns()
		End Sub

		''' <summary>
		''' Moves existing grants from the old permission ID to the new one in both the group and
		''' user permission tables. The WHERE text must match the stored old ID exactly.
		''' </summary>
		Private Sub RenameContactMaintenancePermission_OSCA_3751()
			Dim groupPermissionUpdate = ReferenceTable("PermissionGroupPermission").UpdateRecords("t")
			groupPermissionUpdate.Set("PermissionID", "SystemSetup_Maintenance_ContactMaintenance")
			groupPermissionUpdate.Where("PermissionID = 'Contacts_ContactMaintance'")
			groupPermissionUpdate.Commit("Renaming Contact_ContactMaintance permission group permissions")

			Dim userPermissionUpdate = ReferenceTable("UserPermission").UpdateRecords("t")
			userPermissionUpdate.Set("PermissionID", "SystemSetup_Maintenance_ContactMaintenance")
			userPermissionUpdate.Where("PermissionID = 'Contacts_ContactMaintance'")
			userPermissionUpdate.Commit("Renaming Contact_ContactMaintance user permissions")
		End Sub

		''' <summary>
		''' Only acts while the text CompletedBy column still exists, so a second run does nothing.
		''' The old text values are dropped, not carried into the new user reference.
		''' </summary>
		Private Sub ConvertInspectionCompletedByToAForeignKeyToUser_OSCA_3794()
			Dim table = ReferenceTable("Inspection")
			Dim completedByColumn = table.DefineNVarCharColumn("CompletedBy", 50)

			If completedByColumn.Exists Then
				completedByColumn.DropColumn()

				' Table information is cleared after the drop, so the AddColumns call below starts
				' from the newly defined CompletedByUserID column.
				table.ClearTableInformation()

				' The column is nullable so that rows which existed before, and which have no
				' user, can take the new foreign key.
				table.DefineUniqueIdentifierColumn("CompletedByUserID").SetNullable(True).SetForeignKey(ReferenceTableColumn("User", "UserID"), Nothing, "FK_Inspection_User_CompletedByUserID")
				table.AddColumns()
			End If

			table = Nothing
		End Sub

		''' <summary>
		''' Applies the same nullable nvarchar(4000) definition to the Text column of six
		''' custom-control value tables, one AlterColumns call per table.
		''' </summary>
		Private Sub AlterCustomControlValueTextcolumnToNVarChar4000_OSCA_3819()
			Dim table = ReferenceTable("ClientCustomControlValue")

			table.DefineNVarCharColumn("Text", 4000).SetNullable(True)
			table.AlterColumns()

			table = ReferenceTable("ClientWorkflowCustomControlValue")

			table.DefineNVarCharColumn("Text", 4000).SetNullable(True)
			table.AlterColumns()

			table = ReferenceTable("JobCustomControlValue")

			table.DefineNVarCharColumn("Text", 4000).SetNullable(True)
			table.AlterColumns()

			table = ReferenceTable("PersonCustomControlValue")

			table.DefineNVarCharColumn("Text", 4000).SetNullable(True)
			table.AlterColumns()

			table = ReferenceTable("PersonWorkflowCustomControlValue")

			table.DefineNVarCharColumn("Text", 4000).SetNullable(True)
			table.AlterColumns()

			table = ReferenceTable("ServiceProviderCustomControlValue")

			table.DefineNVarCharColumn("Text", 4000).SetNullable(True)
			table.AlterColumns()
		End Sub

		''' <summary>
		''' Removes saved layouts for five grids on frmWhiteboard, using DeleteControlStates' suffix
		''' match on the control name.
		''' </summary>
		Private Sub ResetControlStates()
			DeleteControlStates("frmWhiteboard", "dgrvOverview")
			DeleteControlStates("frmWhiteboard", "dgrvCalculatedMilestoneHeatMap")
			DeleteControlStates("frmWhiteboard", "dgrvCalculatedMilestoneJob")
			DeleteControlStates("frmWhiteboard", "dgrvCompanyMilestoneJob")
			DeleteControlStates("frmWhiteboard", "dgrvCompanyMilestoneHeatMap")
		End Sub

		''' <summary>
		''' Creates an index only if sysindexes has no index of that name on the table. A created
		''' index adds to both change counters; a skipped one adds only to the possible count.
		''' </summary>
		Private Sub CreateIndex(table As CsSqlScriptV2.SqlTable, indexColumns() As CsSqlScriptV2.SqlColumn, Optional indexName As String = Nothing, Optional clustered As Boolean = False, Optional includedColumns() As CsSqlScriptV2.SqlColumn = Nothing)
			Dim indexColumnsNames = indexColumns.Select(Function(x) x.ColumnName).ToList

			' The default name joins the table and column names. For example, table Job with
			' columns ClientID and StatusID gives IX_Job_ClientID_StatusID.
			If String.IsNullOrEmpty(indexName) Then
				indexName = "IX_" & table.TableName & "_" & String.Join("_", indexColumnsNames)
			End If

			' Single quotes in the table and index names are doubled so they stay inside the SQL
			' string literals of the existence query.
			If Not Exists($"SELECT NULL FROM sysindexes WHERE id = OBJECT_ID(N'[{Replace(table.TableName, "'", "''")}]') AND name = N'{Replace(indexName, "'", "''")}'") Then
				Dim printText As String

				If clustered Then
					printText = $"Creating clustered index '{indexName}' on the '{table.TableName}' table with the following columns '{String.Join("', '", indexColumnsNames)}'."
				Else
					printText = $"Creating non clustered index '{indexName}' on the '{table.TableName}' table with the following columns '{String.Join("', '", indexColumnsNames)}'."
				End If

				Dim cmd = New CsSqlScriptV2.SqlCustomCommand(Me)
				Dim sqlCommand = New StringBuilder()

				sqlCommand.AppendLine($"CREATE {If(clustered, "CLUSTERED", "NONCLUSTERED")} INDEX [{indexName}] ON {table.TableName}")
				sqlCommand.AppendLine("(")

				' Each key column goes on its own tab-indented line as [Name] ASC, joined by a
				' comma and CRLF, so the key is always ascending.
				sqlCommand.AppendLine(String.Join("," & vbCrLf, indexColumnsNames.Select(Function(c) vbTab & "[" & c & "] ASC")))

				sqlCommand.AppendLine(")")

				' INCLUDE is written only when includedColumns is non-null and non-empty; the
				' If(...) guard avoids calling Any on Nothing.
				If If(includedColumns IsNot Nothing, includedColumns.Any, False) Then
					' AppendLine returns the same StringBuilder, so includedCommand and sqlCommand
					' are one buffer and the INCLUDE list lands before ON [PRIMARY].
					Dim includedCommand = sqlCommand.AppendLine("INCLUDE (")

					includedCommand.Append(String.Join(",", includedColumns.Select(Function(x) x.ColumnName))).AppendLine(")")
				End If

				sqlCommand.AppendLine("ON [PRIMARY]")

				cmd.ExecuteCommand(sqlCommand.ToString)
				cmd = Nothing
				' The message is printed after ExecuteCommand, so a failing CREATE INDEX is never
				' reported as created.
				OnPrint(printText)

				IncrementActualChanges()
			Else
				OnPrint($"SKIPPING: Creating index '{indexName}' on the '{table.TableName}' table. Reason: Already Exists.")
			End If

			IncrementPossibleChanges()
		End Sub

		''' <summary>
		''' With no alias given, one is built from the arguments. For example, ("ADMIN", "X", False)
		''' gives "Adding Deny 'X' to System Permission Group 'ADMIN'".
		''' </summary>
		Private Sub AddPermissionToSystemGroup(permissionGroupSystemCode As String, permissionToAdd As String, Optional canAccess As Boolean = True, Optional alterationAlias As String = Nothing)
			If String.IsNullOrWhiteSpace(alterationAlias) Then
				alterationAlias = "Adding " & If(canAccess, "Allow ", "Deny ") & "'" & permissionToAdd & "' to System Permission Group '" & permissionGroupSystemCode & "'"
			End If

			' Looks up the group's ID by SystemCode, with quotes doubled. The inserted
			' PermissionGroupPermission row links that ID to the permission and sets CanAccess.
			Dim permissionGroupId = [Select](Of Guid)("PermissionGroupID", "FROM PermissionGroup WHERE SystemCode = '" & Replace(permissionGroupSystemCode, "'", "''") & "'")

			ReferenceTable("PermissionGroupPermission").InsertRecord().Set("PermissionGroupID", permissionGroupId, True).Set("PermissionID", permissionToAdd, True).Set("CanAccess", canAccess, False).Commit(alterationAlias)
		End Sub

		Private Sub DeleteControlStates(formName As String, Optional controlName As String = Nothing)
			' ControlName is matched with LIKE '%name', so any control whose name ends with the
			' given text is removed. When controlName is Nothing, the concatenation yields '%',
			' which deletes every state on the form that has a non-null ControlName.
			ReferenceTable("ControlState").DeleteRecords("t").Where("FormName = '" & Replace(formName, "'", "''") & "' AND ControlName LIKE '%" & Replace(controlName, "'", "''") & "'").Commit("Deleting ControlState for Form: '" & formName & "' Control: '" & controlName & "' ")
		End Sub

		''' <summary>
		''' Replaces every exact occurrence of oldFunctionID in three places that store function
		''' references: report columns, function expressions and custom controls.
		''' </summary>
		Private Sub RenameSystemFunctionReference(oldFunctionID As String, newFunctionID As String)
			Dim reportColumnUpdate = ReferenceTable("ReportWorkflowColumn").UpdateRecords("t")
			reportColumnUpdate.Set("FunctionID", newFunctionID).Where("FunctionID", Nothing, oldFunctionID)
			reportColumnUpdate.Commit("Renaming JobVariation_CreationTime to JobVariation_CreatedOn")

			Dim functionExpressionUpdate = ReferenceTable("FunctionExpression").UpdateRecords("t")
			functionExpressionUpdate.Set("Value", newFunctionID).Where("Value", Nothing, oldFunctionID)
			functionExpressionUpdate.Commit("Renaming JobVariation_CreationTime to JobVariation_CreatedOn")

			Dim customControlUpdate = ReferenceTable("CustomControl").UpdateRecords("t")
			customControlUpdate.Set("SystemFunctionID", newFunctionID).Where("SystemFunctionID", Nothing, oldFunctionID)
			customControlUpdate.Commit("Renaming JobVariation_CreationTime to JobVariation_CreatedOn")
		End Sub

		''' <summary>
		''' Migrates a column dat into a new column definitiion.
		''' </summary>
		''' <param name="sqlTable">The sql table.</param>
		''' <param name="newColumn">The new column definition.</param>
		''' <param name="originalColumnName">The origional column name.</param>
		''' <param name="makeNullable">if set to <c>true</c> [make nullable].</param>
		''' <remarks></remarks>
		Private Sub MigrateColumnAction(sqlTable As SqlTable, newColumn As SqlColumn, originalColumnName As String, makeNullable As Boolean)
			' The caller must already have defined newColumn on sqlTable, because AddColumns adds
			' it from the table definition. The steps run in order: add, copy every row with an
			' unfiltered UPDATE, then optionally relax nullability, then drop. If the original
			' column is missing, only the table information is cleared, so a repeat run leaves the
			' table as it is.
			Dim originalColumn = sqlTable.GetColumn(originalColumnName)

			If originalColumn.Exists Then
				' Add the new column
				sqlTable.AddColumns()

				' Migrate the data
				Dim sqlCustomCommand As New CsSqlScriptV2.SqlCustomCommand(Me)
				' Column names are written without brackets, so they must be plain identifiers.
				sqlCustomCommand.ExecuteCommand($"UPDATE [{sqlTable.TableName}] SET {newColumn.ColumnName} = {originalColumnName}")

				' If the new definition was nullable, only make it nullable after the data has been processed
				If makeNullable Then
					newColumn.SetNullable(makeNullable)
					sqlTable.AlterColumns()
				End If

				' Triggering the old column definition to be resync'd
				originalColumn = sqlTable.GetColumn(originalColumnName)

				' Drop the old column from the SqlTable
				sqlTable.DropColumns()
			End If

			' Clearing the table information
			sqlTable.ClearTableInformation()
		End Sub
	End Class

	Private NotInheritable Class OscSqlScript71
		Inherits OscSqlScriptV2

		''' <summary>
		''' This script reports version 71, and its only step is its own ResetControlStates.
		''' </summary>
		Public Overrides ReadOnly Property SqlScriptVersion() As Integer
			Get
				Return 71
			End Get
		End Property

		Protected Overrides Sub ExecuteSQLScriptStub()
			ResetControlStates()
		End Sub

#Region "Reset Control States"

		Private Sub ResetControlStates()

		End Sub

#End Region

	End Class


	Partial Private NotInheritable Class OscSqlScript72
		Inherits OscSqlScriptV2

		Public Overrides ReadOnly Property SqlScriptVersion() As Integer
			Get
				Return 72
			End Get
		End Property

		''' <summary>
		''' WorkCategory must be created before ServiceType gets its WorkCategoryID foreign key, so
		''' those two steps must stay in this order. Control states are reset last.
		''' </summary>
		Protected Overrides Sub ExecuteSQLScriptStub()
			RenameInspectionAnswerNoteToDetail_OSCA_4872()
			AddActionToInspectionAnswer_OSCA_4892()
			AddSupervisorRolleToStaffGroup_OSCA_4950()
			AddSalespersonRoleToStaffGroup_OSCA_4705()
			AddMobileAPICode_OSCA_5010()
			AddWorkCategoryTable_OSCA_5113()
			AddWorkCategoryIdColumnToServiceTypeTable_OSCA_5111()
			AddOverrideRequirementsUntilDateToServiceProvider_OSCA_5120()
			SwapFourExecutiveReportFunctionsCalenderAndWorkDays_OSCA_5138()
			SwapFourCustomReportFunctionsCalenderAndWorkDays_OSCA_5142()
			ConvertHiaAccountPasswordLastChangedbyToNVarChar_OSCA_5164()
			AddDefaultSendToClientPortalToDocumentTypeTable_OSCA_5193()
			AddOnSiteServiceEnabledComponentsCode_OSCA_5309()
			ResetControlStates()
		End Sub
#Region "Database Alterations: Remove during final build"
		''' <summary>
		''' Adds a Code row for domain 0, code 37. Per its description, Boolean1 holds the Mobile
		''' API flag, and it starts as False.
		''' </summary>
		Private Sub AddMobileAPICode_OSCA_5010()
			Dim insertCode = ReferenceTable("Code").InsertRecord()
			insertCode.Set("DomainNumber", 0, True)
			insertCode.Set("CodeNumber", 37, True)
			insertCode.Set("Name", "Mobile API Endabled", False)
			insertCode.Set("Description", "Boolean1 indicates if the Mobile API is enabled", False)
			insertCode.Set("Boolean1", False, False)
			insertCode.Commit("Adding the Mobile API Enabled Code")
		End Sub
		''' <summary>
		''' The new int role column defaults to 0, so existing staff groups are given 0.
		''' </summary>
		Private Sub AddSalespersonRoleToStaffGroup_OSCA_4705()
			Dim table = ReferenceTable("StaffGroup")
			table.DefineIntColumn("SalespersonRole").SetDefaultConstraintValue("0")
			table.AddColumns()
		End Sub

		Private Sub AddSupervisorRolleToStaffGroup_OSCA_4950()
			Dim table = ReferenceTable("StaffGroup")
			table.DefineIntColumn("SupervisorRole").SetDefaultConstraintValue("0")
			table.AddColumns()
		End Sub

		''' <summary>
		''' Defines a nullable Detail column and hands it to MigrateColumnAction, which adds Detail,
		''' copies Note into it and drops Note.
		''' </summary>
		Private Sub RenameInspectionAnswerNoteToDetail_OSCA_4872()
			Dim table As SqlTable = ReferenceTable("InspectionAnswer")
			MigrateColumnAction(table.GetSelf, table.DefineNVarCharColumn("Detail", -1).SetNullable(True), "Note", True)
			table = Nothing
		End Sub

		Private Sub AddActionToInspectionAnswer_OSCA_4892()
			Dim table = ReferenceTable("InspectionAnswer")
			table.DefineNVarCharColumn("Action", -1).SetNullable(True)
			table.AddColumns()
		End Sub

		Private Sub AddWorkCategoryIdColumnToServiceTypeTable_OSCA_5111()
			Dim table = ReferenceTable("ServiceType")

			' Nullable, so existing service types need no category. The foreign key requires
			' WorkCategory to exist already.
			table.DefineUniqueIdentifierColumn("WorkCategoryID").SetNullable(True).SetForeignKey(ReferenceTableColumn("WorkCategory", "WorkCategoryID"), Nothing, Nothing)
			table.AddColumns()
		End Sub

		Private Sub AddWorkCategoryTable_OSCA_5113()
			Dim table = DefineTable("WorkCategory")
			' Each category is keyed by a GUID and carries a description of up to 250 characters.
			table.DefineUniqueIdentifierColumn("WorkCategoryID").SetPrimaryKey(Nothing, SortOrder.Ascending)
			table.DefineNVarCharColumn("Description", 250)
			table.CreateTable()
		End Sub

		Private Sub AddOverrideRequirementsUntilDateToServiceProvider_OSCA_5120()
			Dim table = ReferenceTable("ServiceProvider")
			table.DefineDateTimeColumn("OverrideRequirementsUntilDate").SetNullable(True)
			table.AddColumns()
		End Sub
		''' <summary>
		''' A single UPDATE with CASE swaps the work-day and calendar-day IDs of both pairs. For
		''' example, a row holding ...WorkDays becomes ...CalendarDays, and one holding
		''' ...CalendarDays becomes ...WorkDays. Two separate updates would leave both rows with the
		''' same ID. The WHERE clause keeps other rows out, since they would otherwise have no CASE
		''' match. The swap is its own inverse, and 126 is only the builder's starting capacity.
		''' </summary>
		Private Sub SwapFourExecutiveReportFunctionsCalenderAndWorkDays_OSCA_5138()
			Dim sqlCommand As New StringBuilder(126)

			sqlCommand.AppendLine("UPDATE ReportWorkflowColumn")
			sqlCommand.AppendLine("SET FunctionID =")
			sqlCommand.AppendLine(vbTab & "CASE FunctionID")
			sqlCommand.AppendLine(vbTab & vbTab & "WHEN 'Job_TotalClaimableStoppageWorkDays' THEN 'Job_TotalClaimableStoppageCalendarDays'")
			sqlCommand.AppendLine(vbTab & vbTab & "WHEN 'Job_TotalClaimableStoppageCalendarDays' THEN 'Job_TotalClaimableStoppageWorkDays'")
			sqlCommand.AppendLine(vbTab & vbTab & "WHEN 'Job_TotalNonReportableStoppageCalendarDays' THEN 'Job_TotalNonReportableStoppageWorkDays'")
			sqlCommand.AppendLine(vbTab & vbTab & "WHEN 'Job_TotalNonReportableStoppageWorkDays' THEN 'Job_TotalNonReportableStoppageCalendarDays'")
			sqlCommand.AppendLine(vbTab & "END")
			sqlCommand.AppendLine("WHERE FunctionID = 'Job_TotalClaimableStoppageWorkDays' " &
								  "OR FunctionID = 'Job_TotalClaimableStoppageCalendarDays' " &
								  "OR FunctionID = 'Job_TotalNonReportableStoppageCalendarDays' " &
								  "OR FunctionID = 'Job_TotalNonReportableStoppageWorkDays'")

			Dim sqlCustomCommand As New CsSqlScriptV2.SqlCustomCommand(Me)
			sqlCustomCommand.ExecuteCommand(sqlCommand.ToString)
			OnPrint("Updating FunctionIDs relating to Total Stoppage Days in dbo.ReportWorkflowColumn to reflect the corrected Stoppage Day calculations.")

		End Sub

		''' <summary>
		''' Applies the same four-way swap to FunctionExpression.Value, so custom report expressions
		''' match the report columns changed above.
		''' </summary>
		Private Sub SwapFourCustomReportFunctionsCalenderAndWorkDays_OSCA_5142()
			Dim sqlCommand As New StringBuilder(126)

			sqlCommand.AppendLine("UPDATE FunctionExpression")
			sqlCommand.AppendLine("set [Value] =")
			sqlCommand.AppendLine(vbTab & "case [Value]")
			sqlCommand.AppendLine(vbTab & vbTab & "when 'Job_TotalClaimableStoppageWorkDays' then 'Job_TotalClaimableStoppageCalendarDays'")
			sqlCommand.AppendLine(vbTab & vbTab & "when 'Job_TotalClaimableStoppageCalendarDays' then 'Job_TotalClaimableStoppageWorkDays'")
			sqlCommand.AppendLine(vbTab & vbTab & "when 'Job_TotalNonReportableStoppageCalendarDays' then 'Job_TotalNonReportableStoppageWorkDays'")
			sqlCommand.AppendLine(vbTab & vbTab & "when 'Job_TotalNonReportableStoppageWorkDays' then 'Job_TotalNonReportableStoppageCalendarDays'")
			sqlCommand.AppendLine(vbTab & "end")
			sqlCommand.AppendLine("WHERE [Value] = 'Job_TotalClaimableStoppageWorkDays' " &
								  "OR [Value] = 'Job_TotalClaimableStoppageCalendarDays' " &
								  "OR [Value] = 'Job_TotalNonReportableStoppageCalendarDays' " &
								  "OR [Value] = 'Job_TotalNonReportableStoppageWorkDays'")


			Dim sqlCustomCommand As New CsSqlScriptV2.SqlCustomCommand(Me)
			sqlCustomCommand.ExecuteCommand(sqlCommand.ToString)
			OnPrint("Updating Values relating to Total Stoppage Days in dbo.FunctionExpression to reflect the corrected Stoppage Day calculations.")
		End Sub
		Private Sub ConvertHiaAccountPasswordLastChangedbyToNVarChar_OSCA_5164()
			' Alters the single PasswordLastChangedBy column to nvarchar(50) directly.
			ReferenceTable("HiaAccount").DefineNVarCharColumn("PasswordLastChangedBy", 50).AlterColumn()
			OnPrint("Altering HiaAccount PasswordLastChangedBy to nVarChar.")
		End Sub

		Private Sub AddDefaultSendToClientPortalToDocumentTypeTable_OSCA_5193()
			Dim table = ReferenceTable("DocumentType")
			' The bit defaults to 0, so existing document types start with the flag off.
			table.DefineBitColumn("DefaultSendToClientPortal").SetDefaultConstraintValue("0")
			table.AddColumns()
		End Sub

		''' <summary>
		''' Adds a Code row for domain 30, code 2. Per its description, Integer1 stores the enabled
		''' OnSite Service components, and it starts at 1.
		''' </summary>
		Private Sub AddOnSiteServiceEnabledComponentsCode_OSCA_5309()
			Dim insertCode = ReferenceTable("Code").InsertRecord()
			insertCode.Set("DomainNumber", 30, True)
			insertCode.Set("CodeNumber", 2, True)
			insertCode.Set("Name", "Enabled OnSiteService Components", False)
			insertCode.Set("Description", "Integer1 Stores the Enabled OnSite Service Components", False)
			insertCode.Set("Integer1", 1, False)
			insertCode.Commit("Adding the OnSite Service Enabled Components Code")
		End Sub

#End Region
#Region "Reset Control States"

		Private Sub ResetControlStates()
			' Passing Nothing as the control name clears every saved control state on
			' frmAttachDocument, not just one grid.
			DeleteControlStates("frmAttachDocument", Nothing)
			DeleteControlStates("frmMaintenance", "dgrvServiceType")
			DeleteControlStates("frmMaintenance", "dgrvService")
			DeleteControlStates("frmWorkflowReport", "dgrvReportColumns")
			DeleteControlStates("frmWhiteboard", "dgrvOverview")
			DeleteControlStates("frmWhiteboard", "dgrvCalculatedMilestoneHeatMap")
			DeleteControlStates("frmWhiteboard", "dgrvCalculatedMilestoneJob")
			DeleteControlStates("frmWhiteboard", "dgrvCompanyMilestoneJob")
			DeleteControlStates("frmWhiteboard", "dgrvCompanyMilestoneHeatMap")
		End Sub

#End Region
	End Class

#End Region

End Class
