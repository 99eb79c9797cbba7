' Defines two nested migration-script classes inside the schema manager. The script 69 part
' supplies helpers: index creation guarded by a sysindexes lookup, permission grants to a system
' group, ControlState deletion, and a function-ID rename across three tables. Script 70 reports
' version 70, and its stub runs a fixed sequence of table, column, constraint and row changes,
' ending with ResetControlStates. The order of that sequence matters. JobActivityUpdateAudit is
' filled from JobHalcyonJobActivityAudit before that table is dropped. RoomName becomes Location
' before JobLocation and WorkflowTemplateLocation reference it. DocumentDatabuildUdfTitle exists
' before JobDocumentDatabuildUdf points to it and before UdfNumber is added.
Option Explicit On

Imports FenvoRix.Foundation
Imports FenvoRix.Foundation.CsSqlScriptV2
Imports System.Data.SqlClient
Imports System.Text

Partial Public NotInheritable Class OscDatabaseSchemaManagement
	Inherits DatabaseSchemaManagement


#Region " SQL Scripts "

#Region " Sql Script # 69 "

	Partial Private NotInheritable Class OscSqlScript69
		Inherits OscSqlScriptV2

		''' <summary>
		''' When no name is given, one is built as "IX_" plus the table name plus the column names
		''' joined by underscores, so table Job with columns A and B gives IX_Job_A_B. The index is
		''' created only when sysindexes has no row with that name for the table. In that case both
		''' the actual and possible change counters advance; otherwise only the possible counter
		''' advances.
		''' </summary>
		Private Sub CreateIndex(table As SqlTable, indexColumns() As SqlColumn, Optional indexName As String = Nothing, Optional clustered As Boolean = False, Optional includedColumns() As SqlColumn = Nothing)
			' Retrieve our columns in the index as string..
			Dim columnNames As List(Of String) = indexColumns.Select(Function(x) x.ColumnName).ToList

			' ... and our index name.
			If String.IsNullOrEmpty(indexName) Then indexName = "IX_" & table.TableName & "_" & String.Join("_", columnNames)

			' Does this index already exist for the given table...
			If Not Exists($"SELECT NULL FROM sysindexes WHERE id = OBJECT_ID(N'[{table.TableName}]') AND name = N'{indexName}'") Then
				' The description is built before the index is created, but it is printed only
				' after ExecuteCommand returns.
				Dim scriptDescription As String
				If clustered Then
					scriptDescription = $"Creating clustered index '{indexName}' on the '{table.TableName}' table with the following columns '{String.Join("', '", columnNames)}'."
				Else
					scriptDescription = $"Creating non clustered index '{indexName}' on the '{table.TableName}' table with the following columns '{String.Join("', '", columnNames)}'."
				End If

				' Create the new index.
				Dim cmd As SqlCustomCommand = New SqlCustomCommand(Me)
				With New StringBuilder
					' With no INCLUDE part, the script for IX_Job_A_B reads "CREATE NONCLUSTERED
					' INDEX [IX_Job_A_B] ON Job", then "(", then "[A] ASC," and "[B] ASC", then
					' ")" and "ON [PRIMARY]". The table name is emitted unbracketed and without a
					' schema.
					.AppendLine($"CREATE {If(clustered, "CLUSTERED", "NONCLUSTERED")} INDEX [{indexName}] ON {table.TableName}")
					.AppendLine("(")
					' Each key column is tab-indented and sorted ascending, with the comma placed
					' at the end of every line except the last.
					.AppendLine(String.Join("," & vbCrLf, columnNames.Select(Function(c) $"{vbTab}[{c}] ASC")))
					.AppendLine(")")

					' If we have specified included columns..
					If includedColumns?.Any Then
						' ...append it to the script.
						.AppendLine("INCLUDE (").Append(String.Join(",", includedColumns.Select(Function(x) x.ColumnName))).AppendLine(")")
					End If

					' The filegroup clause comes after any INCLUDE list, which is the order SQL
					' Server requires.
					.AppendLine("ON [PRIMARY]")

					cmd.ExecuteCommand(.ToString)
				End With
				cmd = Nothing

				OnPrint(scriptDescription)
				IncrementActualChanges()
			Else
				' The skip message is printed when the sysindexes lookup already found the index
				' name on this table, even if that index has different columns.
				OnPrint($"SKIPPING: Creating index '{indexName}' on the '{table.TableName}' table. Reason: Already Exists.")
			End If

			' This runs on both branches, so every call counts as one possible change, whether or
			' not an index was created.
			IncrementPossibleChanges()
		End Sub

		''' <summary>
		''' When no alias is given, a commit message is composed from the allow or deny flag, the
		''' permission and the group code. The group's GUID is read by its SystemCode and then used
		''' as the PermissionGroupID of the new PermissionGroupPermission row.
		''' </summary>
		Private Sub AddPermissionToSystemGroup(permissionGroupSystemCode As String, permissionToAdd As String, Optional canAccess As Boolean = True, Optional alterationAlias As String = Nothing)
			If String.IsNullOrWhiteSpace(alterationAlias) Then alterationAlias = $"Adding {If(canAccess, "Allow ", "Deny ")}'{permissionToAdd}' to System Permission Group '{permissionGroupSystemCode}'"
			Dim permissionGroupId = [Select](Of Guid)("PermissionGroupID", $"FROM PermissionGroup WHERE SystemCode = '{permissionGroupSystemCode}'")
			ReferenceTable("PermissionGroupPermission").InsertRecord.
					  Set("PermissionGroupID", permissionGroupId, True).
					  Set("PermissionID", permissionToAdd, True).
					  Set("CanAccess", canAccess).
					  Commit(alterationAlias)

		End Sub

		' Delete the ControlState for the given FormName, and optionally a Control Name.
		Private Sub DeleteControlStates(formName As String, Optional controlName As String = Nothing)
			' The control name is matched with a leading wildcard, so it matches controls whose
			' names end with the given text. When controlName is Nothing, the pattern becomes '%'
			' and every ControlState row for the form is deleted.
			ReferenceTable("ControlState").DeleteRecords("t").Where($"FormName = '{formName}'" & $" AND ControlName LIKE '%{controlName}'").
					   Commit($"Deleting ControlState for Form: '{formName}' Control: '{controlName}' ")
		End Sub

		''' <summary>
		''' The same old-to-new substitution is applied to three stores of function IDs:
		''' ReportWorkflowColumn.FunctionID, FunctionExpression.Value and
		''' CustomControl.SystemFunctionID. Rows holding any other value are left untouched.
		''' </summary>
		Private Sub RenameSystemFunctionReference(oldFunctionID As String, newFunctionID As String)
			ReferenceTable("ReportWorkflowColumn").UpdateRecords("t").Set("FunctionID", newFunctionID).Where("FunctionID", Op.Equals, oldFunctionID).Commit("Renaming JobVariation_CreationTime to JobVariation_CreatedOn")
			ReferenceTable("FunctionExpression").UpdateRecords("t").Set("Value", newFunctionID).Where("Value", Op.Equals, oldFunctionID).Commit("Renaming JobVariation_CreationTime to JobVariation_CreatedOn")
			ReferenceTable("CustomControl").UpdateRecords("t").Set("SystemFunctionID", newFunctionID).Where("SystemFunctionID", Op.Equals, oldFunctionID).Commit("Renaming JobVariation_CreationTime to JobVariation_CreatedOn")
		End Sub

	End Class

#End Region

#Region " Sql Script # 70 "

	Partial Private NotInheritable Class OscSqlScript70
		Inherits OscSqlScriptV2

		Public Overrides ReadOnly Property SqlScriptVersion As Integer
			Get
				Return 70
			End Get
		End Property

		''' <summary>
		''' Steps run top to bottom in one pass. A later step may depend on an earlier one, so
		''' reordering calls can break table creation or lose data.
		''' </summary>
		Protected Overrides Sub ExecuteSQLScriptStub()
			RenameCustomControlPermissions_OSCA_2829()
			AddOnHoldSupport_OSCA_2831()
			ConvertDocumentCreatedByToNVarChar_OSCA_2869()
			CreatePersonServiceProviderRelationshipWorkReleaseServiceTypeTable_OSCA_2871()
			IncreaseSyncLogTableNameColumnLength_OSCA_2875()
			AddDefectWorkReleaseForContacts_OSCA_2925()
			AddForeColourAndCellColourToReportFormetters_OSCA_2970()
			AddWorkReleaseNotificationPreferenceColumnToServiceProvider_OSCA_3005()
			ConvertShowTimeComponentColumnIntoDateTimeFormatEnum_OSCA_3008()
			RemovePointlessSystemControls_OSCA_3041()
			RemoveDocumentPickerStoredFilters_OSCA_3066()
			ConvertDocumentHistoricFileCreatedByToNVarChar_OSCA_3077()
			ConvertServiceQuestionQuestionToNVarChar_OSCA_3082()
			ConvertDocumentFilLastAccessedByToNVarChar_OSCA_2778()
			MigrateJobActivityLinkedDefectActivityToLinkedJobActivity_OSCA_3091()
			RemoveMessageDocumentPermissions_OSCA_3130()
			AddDefectCreatedColumnToJobActivityQuestionAnswer_OSCA_3144()
			ConvertWorkflowStatusNameToNVarChar_OSCA_3202()
			CreateDocumentDatabuildUdfTable_OSCA_3203()
			CreateJobDocumentDatabuildUdfTable_OSCA_3204()
			ConvertWorkflowTemplateNameToNVarChar_OSCA_2768()
			ConvertServiceTypeDescriptionToNVarChar_OSCA_3221()
			InsertDefectReportColumnCodesAndDomain_OSCA_3246()
			ConvertServiceDescriptionAndClientFriendlyNameToNVarChar_OSCA_3283()
			AddClientCodeToCodeTable_OSCA_3287()
			CreateServiceQuestionRegionLinkTable_OSCA_3308()
			AddJobOnHoldNoteColumnToJobTable_OSCA_3303()
			AddRevenueReportServiceSetTable_OSCA_3305()
			' This must run before CreateJobLocationReferenceTable and
			' AddWorkflowTemplateAndLocationReferenceTable, because both define foreign keys to
			' Location.LocationID.
			RenameRoomNameTableToLocation_OSCA_3389()
			AddSendNotificationSMSColumnToDocumentTypeTable_OSCA_3386()
			CreateJobLocationReferenceTable_OSCA_3395()
			CreateDefectLocationSourceCode_OSCA_3418()
			ConvertJobVariationDescriptionToNVarChar_OSCA_3402()
			CreateInspectionTemplateTable_OSCA_3423()
			CreateInspectionQuestionTable_OSCA_3425()
			CreateInspectionTable_OSCA_3427()
			CreateInspectionQuestionLocationTable_OSCA_3424()
			CreateInspectionTemplateQuestionTable_OSCA_3426()
			CreateInspectionAnswerTable_OSCA_3428()
			AddParentQuestionColumnToServiceQuestionTable_OSCA_3369()
			AddSmsSentColumnToMessageTable_OSCA_3435()
			RenameClientClientCodeToEntityCode_OSCA_3461()
			AddSyncDatabuildJobContractValuesCode_OSCA_3407()
			RenameSystemSetupSMSSendPemrission_OSCA_3581()
			AddDuplicateContactWorkflowNameWarningCode_OSCA_3599()
			CreateInspectionQuestionTable_OSCA_3595()
			CreateInspectionQuestionDocumentDirectoryNumberTable_OSCA_3611()
			AddDocumentDirectoryNumberToInspectionQuestionTable_OSCA_3612()
			CreateInspectionAnswerDocumentTable_OSCA_3615()
			AddLastUpdatedAndActiveToInspectionTemplateTable_OSCA_3624()
			AddNumberColumnToDocumentDatabuildUdfTitleTable_OSCA_3633()
			AddCreatedAuditTrailToJobDocumentDatabuildUdfs_OSCA_3635()
			RenameContactMaintenancePermission_OSCA_3751()
			ConvertInspectionCompletedByToAForeignKeyToUser_OSCA_3794()
			AlterCustomControlValueTextcolumnToNVarChar4000_OSCA_3819()
			AddQuestionCountAnswerCountColumnsToInspection_OSCA_4357()
			AddWorkflowTemplateAndLocationReferenceTable_OSCA_4405()
			' This copy must come before the drop on the next line, or the audit rows would be
			' lost.
			CreateJobActivityUpdateAuditTable_OSCA_4505()
			RemoveJobHalcyonJobActivityAuditTable_OSCA_4506()
			' ResetControlStates runs last, after every schema change in the sequence.
			ResetControlStates()
		End Sub

		''' <summary>
		''' JobID is both the primary key and a foreign key to Jobs, so each job has at most one
		''' audit row. The copy runs only when CreateTable reports that it created the table, so a
		''' rerun does not insert duplicates. Because the INSERT lists no columns, the old table's
		''' columns must line up by position with JobID and ActivityLastUpdatedOnUTC.
		''' </summary>
		Private Sub CreateJobActivityUpdateAuditTable_OSCA_4505()
			Dim tblJobActivityUpdateAudit = DefineTable("JobActivityUpdateAudit")
			tblJobActivityUpdateAudit.DefineUniqueIdentifierColumn("JobID").SetPrimaryKey().SetForeignKey(ReferenceTableColumn("Jobs", "JobID"))
			tblJobActivityUpdateAudit.DefineDateTimeColumn("ActivityLastUpdatedOnUTC").SetDefaultConstraintValue("getutcdate()")
			If tblJobActivityUpdateAudit.CreateTable Then
				Dim cmd As New SqlCustomCommand(Me)
				cmd.ExecuteCommand($"INSERT INTO {DefaultSchema}.JobActivityUpdateAudit SELECT * FROM {DefaultSchema}.JobHalcyonJobActivityAudit")
			End If
		End Sub

		Private Sub RemoveJobHalcyonJobActivityAuditTable_OSCA_4506()
			ReferenceTable("JobHalcyonJobActivityAudit").DropTable()
		End Sub


		Private Sub AddWorkflowTemplateAndLocationReferenceTable_OSCA_4405()
			Dim table = DefineTable("WorkflowTemplateLocation")
			' Both columns form a composite primary key, so each template and location pair can
			' appear only once.
			table.DefineUniqueIdentifierColumn("WorkflowTemplateID").SetForeignKey(ReferenceTableColumn("WorkflowTemplate", "WorkflowTemplateID")).SetPrimaryKey()
			table.DefineUniqueIdentifierColumn("LocationID").SetForeignKey(ReferenceTableColumn("Location", "LocationID")).SetPrimaryKey()
			table.CreateTable()
		End Sub

		Private Sub AddQuestionCountAnswerCountColumnsToInspection_OSCA_4357()
			Dim t = ReferenceTable("Inspection")
			' The default constraint supplies 0 for inserts that omit these two counters.
			t.DefineIntColumn("RespondedAnswerCountDenormalised").SetDefaultConstraintValue("0")
			t.DefineIntColumn("AnswerCountDenormalised").SetDefaultConstraintValue("0")
			t.AddColumns()
		End Sub

		Private Sub AddCreatedAuditTrailToJobDocumentDatabuildUdfs_OSCA_3635()
			Dim databuildUdfs = ReferenceTable("JobDocumentDatabuildUdf")
			' Default values are passed as SQL expression text. That is why GetUTCDate() is bare
			' while 'System' carries its own quotes.
			databuildUdfs.DefineDateTimeColumn("CreatedOnUTC").SetDefaultConstraintValue("GetUTCDate()")
			databuildUdfs.DefineNVarCharColumn("CreatedBy", 50).SetDefaultConstraintValue("'System'")
			databuildUdfs.AddColumns()
		End Sub

		Private Sub AddNumberColumnToDocumentDatabuildUdfTitleTable_OSCA_3633()
			Dim table = ReferenceTable("DocumentDatabuildUdfTitle")
			' The column is nullable so existing title rows need no value when it is added.
			table.DefineIntColumn("UdfNumber").SetNullable(True)
			table.AddColumns()
		End Sub

		Private Sub CreateDefectLocationSourceCode_OSCA_3418()
			Dim db = DefineTable("Code")
			Dim insert = db.InsertRecord
			' This row is domain 20, code 10. With Boolean1 stored as False, its description says
			' defect locations are taken from all active locations rather than filtered by the
			' source job.
			insert.Set("DomainNumber", 20, True)
			insert.Set("CodeNumber", 10, True)
			insert.Set("Name", "Defect Location Source")
			insert.Set("Description", "Boolean1 determines if Locations for Defects are filtered by the source Job, if false, all Active Locations")
			insert.Set("Boolean1", False)
			insert.Commit("Creating Defect Location Source code")
		End Sub

		Private Sub CreateJobLocationReferenceTable_OSCA_3395()
			Dim table = DefineTable("JobLocation")
			' The composite key of JobID and LocationID allows each location once per job.
			table.DefineUniqueIdentifierColumn("JobID").SetPrimaryKey().SetForeignKey(ReferenceTableColumn("Jobs", "JobID"))
			table.DefineUniqueIdentifierColumn("LocationID").SetPrimaryKey().SetForeignKey(ReferenceTableColumn("Location", "LocationID"))
			table.CreateTable()
		End Sub

		Private Sub RenameRoomNameTableToLocation_OSCA_3389()
			Dim t = DefineTable("RoomName")
			' Everything below runs only while RoomName still exists, so once the rename has
			' happened a rerun does nothing.
			If t.Exists Then
				Dim cmd As New SqlCustomCommand(Me)
				' The primary key and the foreign key on DefectActivityLocation, and the primary
				' key on RoomName, are dropped first. Their definitions name RoomName and
				' RoomNameID, which are about to be renamed.
				cmd.ExecuteCommand($"ALTER TABLE {DefaultSchema}.DefectActivityLocation DROP CONSTRAINT PK_DefectActivityLocation")
				cmd.ExecuteCommand($"ALTER TABLE {DefaultSchema}.DefectActivityLocation DROP CONSTRAINT FK_DefectActivityLocation_RoomName")
				cmd.ExecuteCommand($"ALTER TABLE {DefaultSchema}.RoomName DROP CONSTRAINT PK_RoomName")

				Dim TableRename As New SqlCustomCommand(Me)
				TableRename.ExecuteCommand($"sp_rename '{DefaultSchema}.RoomName','Location'")
				' The default constraint on IsActive is renamed as well, so its name follows the
				' new table name.
				TableRename.ExecuteCommand($"sp_rename '{DefaultSchema}.DF_RoomName_IsActive','DF_Location_IsActive'")

				Dim tblLocation = DefineTable("Location")
				tblLocation.RenameColumn("RoomNameID", "LocationID")
				' The primary key is redefined on the renamed column, and its generated SQL
				' definition is added back to the table by the ALTER below.
				tblLocation.PrimaryKey.AddReferencedColumn("LocationID")
				Dim strSQLPKDef As String = tblLocation.PrimaryKey.GetSqlDefinition()

				Dim NewCmd As New SqlCustomCommand(Me)
				NewCmd.ExecuteCommand($"ALTER TABLE {DefaultSchema}.Location ADD {strSQLPKDef}")

				Dim tblDefectActivityLocation = DefineTable("DefectActivityLocation")
				tblDefectActivityLocation.RenameColumn("RoomNameID", "LocationID")
				' The new composite key is (LocationID, ActivityID), in that order, built after
				' the column rename so it names LocationID.
				tblDefectActivityLocation.PrimaryKey.AddReferencedColumn("LocationID")
				tblDefectActivityLocation.PrimaryKey.AddReferencedColumn("ActivityID")
				Dim strSQLPKDefDefectActivityLocation As String = tblDefectActivityLocation.PrimaryKey.GetSqlDefinition()

				NewCmd = New SqlCustomCommand(Me)
				NewCmd.ExecuteCommand($"ALTER TABLE {DefaultSchema}.DefectActivityLocation ADD {strSQLPKDefDefectActivityLocation}")

				' The foreign key to Location is restored last, once both the referenced primary
				' key and the renamed column exist.
				tblDefectActivityLocation.DefineUniqueIdentifierColumn("LocationID").SetForeignKey(ReferenceTableColumn("Location", "LocationID"))
				tblDefectActivityLocation.AlterColumns()
			End If

		End Sub

		Private Sub CreateDocumentDatabuildUdfTable_OSCA_3203()
			Dim table = DefineTable("DocumentDatabuildUdfTitle")
			' UdfCounter is a plain int primary key, and JobDocumentDatabuildUdf references it.
			table.DefineIntColumn("UdfCounter").SetPrimaryKey()
			table.DefineNVarCharColumn("UdfName", 50).SetNullable(True)
			table.CreateTable
		End Sub

		Private Sub CreateJobDocumentDatabuildUdfTable_OSCA_3204()
			Dim table = DefineTable("JobDocumentDatabuildUdf")
			table.DefineUniqueIdentifierColumn("JobID").SetPrimaryKey
			table.DefineUniqueIdentifierColumn("DocumentID").SetPrimaryKey
			' The three-part primary key allows one row per job, document and UDF counter.
			table.DefineIntColumn("UdfCounter").SetPrimaryKey.
				SetForeignKey(ReferenceTableColumn("DocumentDatabuildUdfTitle", "UdfCounter"))
			' The composite foreign key to JobDocument is added with hand-written SQL, and only
			' when the table was just created, so it is never added twice. The <Schema>
			' placeholder is swapped for DefaultSchema before the command runs.
			If table.CreateTable Then
				With New StringBuilder(256)
					.AppendLine("ALTER TABLE <Schema>.JobDocumentDatabuildUdf")
					.AppendLine("ADD CONSTRAINT FK_JobDocumentDatabuildUdf_JobIDDocumentID")
					.AppendLine("FOREIGN KEY (JobID, DocumentID)")
					.AppendLine("REFERENCES <Schema>.JobDocument(JobID, DocumentID)")
					.Replace("<Schema>", DefaultSchema)
					Dim cmd As New SqlCustomCommand(Me)
					cmd.ExecuteCommand(.ToString())
				End With
			End If
		End Sub

		Private Sub RemoveMessageDocumentPermissions_OSCA_3130()
			Dim permissions = {"Documents_MessageDocuments_RemoveHistoricFile", "Documents_MessageDocuments_PromoteHistoricFile", "Documents_MessageDocuments_EditHistoricFileNote", "Documents_MessageDocuments_EditDocuments_EditDocumentDescription"}

			' Two tables times four permission IDs gives eight separate delete commits, one per
			' table and permission pair.
			For Each table In {"UserPermission", "PermissionGroupPermission"}
				For Each permission In permissions
					ReferenceTable(table).DeleteRecords("t").Where("PermissionID", Op.Equals, permission).Commit($"Removing the Permission ""{permission}"" from table ""{table}""")
				Next
			Next
		End Sub

		Private Sub RemovePointlessSystemControls_OSCA_3041()
			Dim namesToCheck As (String, String)() = {
				("Job", "ContractValueIncGst"),
				("Job", "ContractValueExGST"),
				("ServiceProvider", "LabourCapacity")
			}
			' Each tuple holds a ClassName and a FieldName. Only SystemControl rows matching both
			' values are deleted.
			For Each pair In namesToCheck
				ReferenceTable("SystemControl").DeleteRecords("t").
				Where($"ClassName = '{pair.Item1}' AND FieldName = '{pair.Item2}'").
				Commit($"Removing the Pointless System Control '{pair.Item1}'/'{pair.Item2}'")
			Next
		End Sub

		Private Sub AddForeColourAndCellColourToReportFormetters_OSCA_2970()
			Dim table = ReferenceTable("ReportWorkflowColumnFormatter")
			table.DefineIntColumn("FontColour").SetNullable(True)
			table.AddColumns()

			' The new FontColour column is added first, then the existing Colour column is renamed
			' to CellColour.
			table.RenameColumn("Colour", "CellColour")

		End Sub

		Private Sub AddDefectWorkReleaseForContacts_OSCA_2925()
			Dim PreferenceNotificationDefectWorkReleaseTable = ReferenceTable("PersonServiceProviderRelationship")
			' The default of 0 supplies "not a defect work-release contact" for inserts that omit
			' the column.
			PreferenceNotificationDefectWorkReleaseTable.DefineBitColumn("IsDefectWorkReleaseContact").SetDefaultConstraintValue("0")
			PreferenceNotificationDefectWorkReleaseTable.AddColumns()
		End Sub

		Private Sub IncreaseSyncLogTableNameColumnLength_OSCA_2875()
			Dim table = ReferenceTable("SyncLog")
			' Redefining the column with length 100 and calling AlterColumns widens TableName in
			' place.
			table.DefineVarCharColumn("TableName", 100)
			table.AlterColumns()
		End Sub

		Private Sub CreatePersonServiceProviderRelationshipWorkReleaseServiceTypeTable_OSCA_2871()
			Dim table = DefineTable("PersonServiceProviderRelationshipWorkReleaseServiceType")
			table.DefineUniqueIdentifierColumn("ServiceProviderID").SetPrimaryKey()
			table.DefineUniqueIdentifierColumn("PersonID").SetPrimaryKey()
			table.DefineUniqueIdentifierColumn("ServiceTypeID").SetPrimaryKey().
				SetForeignKey(ReferenceTableColumn("ServiceType", "ServiceTypeID"))

			' The composite foreign key lists PersonID before ServiceProviderID, matching the
			' column order in the REFERENCES clause. It is added only when the table was newly
			' created.
			If table.CreateTable Then

				' Enforce relationship with PersonServiceProviderRelationship
				With New StringBuilder(256)
					.AppendLine("ALTER TABLE <Schema>.PersonServiceProviderRelationshipWorkReleaseServiceType")
					.AppendLine("ADD CONSTRAINT FK_PersonServiceProviderRelationshipWorkReleaseServiceType_PersonIDServiceProviderID")
					.AppendLine("FOREIGN KEY (PersonID, ServiceProviderID)")
					.AppendLine("REFERENCES <Schema>.PersonServiceProviderRelationship(PersonID, ServiceProviderID)")
					.Replace("<Schema>", DefaultSchema)
					Dim cmd As New SqlCustomCommand(Me)
					cmd.ExecuteCommand(.ToString())
				End With

			End If
		End Sub

		''' <summary>
		''' Example: 'CustomFields_Notes' becomes 'CustomFields_Edit_Notes'. Rows already
		''' starting with CustomFields_Edit_ or CustomFields_View_ are excluded, so a rerun does
		''' not produce 'CustomFields_Edit_Edit_'.
		''' </summary>
		Private Sub RenameCustomControlPermissions_OSCA_2829()
			Dim tableNames() As String = {"UserPermission", "PermissionGroupPermission"}

			For Each tableName In tableNames
				Dim cmd As New SqlCustomCommand(Me)
				With New StringBuilder(256)
					.AppendLine($"UPDATE {tableName}")
					.AppendLine("SET PermissionID = REPLACE(PermissionID, 'CustomFields_', 'CustomFields_Edit_')")
					' [_] matches a literal underscore, because a bare _ in LIKE matches any
					' single character. REPLACE rewrites every occurrence of 'CustomFields_' in
					' the ID, not just the leading one.
					.AppendLine("WHERE PermissionID LIKE 'CustomFields[_]%' AND NOT PermissionID LIKE 'CustomFields[_]Edit[_]%' AND NOT PermissionID LIKE 'CustomFields[_]View[_]%'")
					cmd.ExecuteCommand(.ToString)
				End With
			Next

		End Sub

	End Class


#End Region

#End Region

End Class
