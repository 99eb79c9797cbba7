' Runs one script's worth of schema and data migration steps against a SQL Server database. The
' steps rename and copy permissions, add lookup codes and domains, renumber codes into new
' domains, create tables with foreign keys, and bring the LastUpdated audit columns into line. Row
' inserts and updates go through CreateUpdateDeleteEntry, table and column changes go through
' SqlTable, and raw statements go through SQLCustomOperation. Several steps share the
' m_ActualChanges and m_PossibleChanges counters and report through OnPrint. Within a method the
' order matters: rows and tables must exist before foreign keys refer to them, and nulls must be
' filled before a column becomes NOT NULL.
Option Strict On

Imports System.Text
Imports FenvoRix.Foundation
Imports FenvoRix.Foundation.CsSqlScript

Partial Public NotInheritable Class OscDatabaseSchemaManagement
	Inherits DatabaseSchemaManagement

#Region "OscSqlScript - Partial Class"

		Partial Private NotInheritable Class OscSqlScript62
			Inherits OscSqlScript


			''' <summary>
			''' Four renames run first, then eight INSERT statements: two tables, times two
			''' permission branches, times two leaf permissions. Each INSERT adds one to both change
			''' counters.
			''' </summary>
			Private Sub MoveSalespersonAndReferralSourcePermissions_OSC_3841()

				' These renames come before the copy loop. Any row that they leave under a new
				' name is then seen by the loop's NOT EXISTS check, so it is kept rather than
				' overwritten with the parent's value.
				RenamePermission("Contacts_EditContacts_OtherSalespersons_ContactProfile_EditSalesPerson",
												 "Contacts_EditContacts_OtherSalespersons_EditSalesPerson")
				RenamePermission("Contacts_EditContacts_OtherSalespersons_ContactProfile_EditReferralSource",
												 "Contacts_EditContacts_OtherSalespersons_EditReferralSource")
				RenamePermission("Contacts_EditContacts_NoSalespersons_ContactProfile_EditSalesPerson",
												 "Contacts_EditContacts_NoSalespersons_EditSalesPerson")
				RenamePermission("Contacts_EditContacts_NoSalespersons_ContactProfile_EditReferralSource",
												 "Contacts_EditContacts_NoSalespersons_EditReferralSource")

				' Each pair names a permission table and the column in it that holds the owner's
				' ID. The same SQL template runs against both tables.
				Dim permissionTablesWithIDColumnName = New Tuple(Of String, String)() {
					Tuple.Create("UserPermission", "UserID"),
					Tuple.Create("PermissionGroupPermission", "PermissionGroupID")
				}

				For Each tableWithIDColumnName In permissionTablesWithIDColumnName
					Dim permissionTableName As String = tableWithIDColumnName.Item1
					Dim userIDColumnName As String = tableWithIDColumnName.Item2

					For Each permissionBranch In _
							New String() {"Contacts_EditContacts_NoSalespersons",
														"Contacts_EditContacts_OtherSalespersons"}
						' This is the old parent permission, for example
						' Contacts_EditContacts_NoSalespersons_ContactProfile. Its CanAccess value
						' is pushed down to each new leaf permission.
						Dim oldPermissionBranch As String = permissionBranch + "_" + "ContactProfile"

						For Each newPermission In New String() {"EditSalesPerson", "EditReferralSource"}

							' For the OtherSalespersons branch and EditReferralSource, this gives
							' Contacts_EditContacts_OtherSalespersons_EditReferralSource. That is
							' the same name the rename above produces.
							Dim fullNewPermission = permissionBranch + "_" + newPermission

							Dim sql = New StringBuilder(128)
							' Each row holding the old parent permission is copied as a new row
							' with the new permission ID. The owner ID and the CanAccess value are
							' kept.
							sql.AppendLine("INSERT INTO <TableName> (<IDColumn>, PermissionID, CanAccess)")
							sql.AppendLine("SELECT pg.<IDColumn>, '<NewPermission>', pg.CanAccess")
							sql.AppendLine("FROM <TableName> pg")
							sql.AppendLine("WHERE pg.PermissionID = '<OldPermissionBranch>' AND ")
							' The NOT EXISTS guard skips owners who already hold the new
							' permission. This avoids duplicate rows and means a second run
							' inserts nothing.
							sql.AppendLine("	  NOT EXISTS(SELECT NULL ")
							sql.AppendLine("				 FROM <TableName> pg2 ")
							sql.AppendLine("				 WHERE pg2.<IDColumn> = pg.<IDColumn> AND ")
							sql.AppendLine("					   pg2.PermissionID = '<NewPermission>')")

							' Placeholders are filled by plain text replacement. No placeholder
							' name contains another, and no value contains a placeholder, so the
							' order of these four calls does not change the result.
							sql.Replace("<TableName>", permissionTableName)
							sql.Replace("<IDColumn>", userIDColumnName)
							sql.Replace("<NewPermission>", fullNewPermission)
							sql.Replace("<OldPermissionBranch>", oldPermissionBranch)

							' One statement runs per table, branch and permission. With
							' UserPermission, UserID, the NoSalespersons branch and
							' EditSalesPerson, it inserts rows for
							' Contacts_EditContacts_NoSalespersons_EditSalesPerson. They are
							' copied from rows for
							' Contacts_EditContacts_NoSalespersons_ContactProfile.
							Call New SQLCustomOperation().ExecuteCommand(sql.ToString)

							' Counted as one change per statement, whether or not any rows were
							' inserted.
							m_ActualChanges += 1
							m_PossibleChanges += 1
							OnPrint("Pushing the possibily implicitly set value """ + oldPermissionBranch + """ to """ +
											fullNewPermission + """")
						Next
					Next
				Next
			End Sub

			Private Sub AddViewEditSyncGroupPermissionToAdmin_OSC_4754()
				' Grants SystemSetup_EditViewSyncGroups to the Administrator permission group.
				AddPermissionToGroup("Administrator", "SystemSetup_EditViewSyncGroups")
			End Sub

			''' <summary>
			''' Adds the "ActivityDeffectDetail" and "ActivityDefectAction" lookup code.
			''' </summary>
			Private Sub AddInDefectDetailAndActionCodes_OSC_4709()

				' Creates two rows in Code domain 8, codes 20 and 21. The same entry object is
				' refilled with the second row's fields after the first CreateEntry.
				Dim queryDefectCode As New CreateUpdateDeleteEntry With {.TableName = "Code"}
				queryDefectCode.AddField("DomainNumber", 8, True)
				queryDefectCode.AddField("CodeNumber", 20, True)
				queryDefectCode.AddField("Name", "ActivityDefectDetail", False)
				queryDefectCode.AddField("Description", "Boolean 1 contains the flag indicating if the Defect Detail in the Work Release column selector form is checked by default", False)
				queryDefectCode.CreateEntry(True)

				queryDefectCode.AddField("DomainNumber", 8, True)
				queryDefectCode.AddField("CodeNumber", 21, True)
				queryDefectCode.AddField("Name", "ActivityDefectAction", False)
				queryDefectCode.AddField("Description", "Boolean 1 contains the flag indicating if the Defect Action in the Work Release column selector form is checked by default", False)
				queryDefectCode.CreateEntry(True)

			End Sub

			''' <summary>
			''' Adds the SubJobRelationship lookup table needed as part of the Execution and Variation Backcharge reporting (OSC-4703)
			''' </summary>
			Private Sub AddSubJobRelationshipDescriptions_OSC_4703()

				' Defines the lookup table with a uniqueidentifier primary key that defaults to
				' NEWID(). It also has a required Description of up to 50 characters and an
				' IsActive bit that defaults to 1.
				Dim sqlTable As New SqlTable With {.TableName = "SubJobRelationship"}
				sqlTable.DefinePrimaryKeyColumn _
					(sqlTable.DefineColumn("SubJobRelationshipID", SqlDbType.UniqueIdentifier, NullableEnum.NotNullable).
						SetDefaultConstraintValue("NEWID()"))
				sqlTable.DefineColumn("Description", SqlDbType.NVarChar, 50, NullableEnum.NotNullable)
				sqlTable.DefineColumn("IsActive", SqlDbType.Bit, NullableEnum.NotNullable).DefaultConstraintValue = "1"
				sqlTable.CreateTable()

				'Populate the DbTable
				Dim relationshipDescription = [Select](Of Guid?)("SubJobRelationshipID", "FROM SubJobRelationship WHERE Description = 'Sub-Job'")
				Dim relationshipDescriptionID = If(relationshipDescription Is Nothing, Guid.NewGuid(), relationshipDescription.Value)
				Dim queryManuInspections = New CreateUpdateDeleteEntry With {.TableName = "SubJobRelationship"}
				queryManuInspections.AddField("SubJobRelationshipID", relationshipDescriptionID, False)
				queryManuInspections.AddField("Description", "Sub-Job", True)
				queryManuInspections.CreateEntry(True)

				'Add new Jobs subjobrelationship column and add foreign key constraint
				sqlTable.TableName = "Jobs"
				' The same SqlTable object is reused with its TableName switched to Jobs. The new
				' column is nullable because existing jobs have no value for it, and only some of
				' them are filled below.
				sqlTable.DefineColumn("SubJobRelationshipID", SqlDbType.UniqueIdentifier, NullableEnum.Nullable)
				sqlTable.AddColumns()

				'Update the jobs table with the Sub-Job relationship for all jobs that have sub jobs
				Dim relationshipUpdateJobTable =
						New CreateUpdateDeleteEntry() With {.TableName = "Jobs"}
				relationshipUpdateJobTable.AddField("SubJobRelationshipID", relationshipDescriptionID, False)
				' Only jobs are set whose SubJobRelationshipID is still null and whose JobID
				' appears as another job's MasterJobID. For example, if job B's MasterJobID equals
				' job A's JobID, A gets the Sub-Job ID, while B does not unless it is a master
				' too. The null test leaves earlier assignments alone.
				relationshipUpdateJobTable.AddWhere(
					relationshipUpdateJobTable.Where(
						"SubJobRelationshipID", NullOp.IsNull).And("EXISTS(SELECT NULL FROM Jobs j2 WHERE Jobs.JobID = j2.MasterJobID)"))
				relationshipUpdateJobTable.UpdateEntry(True, True)

				'Add foreign key constraint to the jobs table
				sqlTable.TableName = "Jobs"
				' The foreign key is added after the Jobs update. By then every value in the
				' column is relationshipDescriptionID, the ID of the SubJobRelationship row
				' written above.
				sqlTable.DefineColumn("SubJobRelationshipID")
				sqlTable.DefineForeignKeyReferencedTable("SubJobRelationship")
				sqlTable.DefineForeignKeyReferencedColumn("SubJobRelationshipID")
				sqlTable.AddForeignKey()

				'Unique constraint needed for the SubJobRelationship table
				AddUniqueConstraint("SubJobRelationship", "Description")
			End Sub

			Private Sub LinkVariationWorkflowTemplatesToSummaries_OSC_2924()

				' Rewrites the description of domain 11 so that it says GUID1 holds the linked
				' WorkflowTemplateID.
				Dim q = New CreateUpdateDeleteEntry() With {.TableName = "[Domain]", .EntryAlias = "Updating Variation Summaries Description"}
				q.AddField(
					"Description",
					"User definable Variation Summaries. Used for auto-completing Variation Summaries. Field1 = User set value. GUID1 is the linked WorkflowTemplateID. Active is used. Sorted by Sequence.",
					False)
				' Matches only while the description still holds the old text. A rerun, or a
				' description already changed by other means, updates nothing.
				q.AddWhere("DomainNumber", Op.Equals, 11).And(
					"Description",
					Op.Equals,
					"User definable Variation Summaries. Used for auto-completing Variation Summaries. Field1 = User set value. Active is used. Sorted by Sequence.")

				q.UpdateEntry(True, True)

			End Sub

			Private Sub AddHiaAccountFunctionality_OSC_4772()

				' Creates the HiaAccount table keyed on AccountID. Username, Password,
				' PasswordLastChangedBy and PasswordLastChangedOnUTC are required, and Description
				' is optional.
				Dim table = New SqlTable() With {.TableName = "HiaAccount"}

				table.DefineColumn("AccountID", SqlDbType.UniqueIdentifier, NullableEnum.NotNullable)
				table.DefineColumn("Username", SqlDbType.NVarChar, 250, NullableEnum.NotNullable)
				table.DefineColumn("Password", SqlDbType.VarChar, 250, NullableEnum.NotNullable)
				table.DefineColumn("Description", SqlDbType.NVarChar, 250, NullableEnum.Nullable)
				table.DefineColumn("PasswordLastChangedBy", SqlDbType.VarChar, 50, NullableEnum.NotNullable)
				table.DefineColumn("PasswordLastChangedOnUTC", SqlDbType.DateTime, NullableEnum.NotNullable)
				table.DefinePrimaryKeyColumn("AccountID", True)
				table.CreateTable()
				' Usernames must be unique across HiaAccount rows.
				AddUniqueConstraint("HiaAccount", "Username")

				table = New SqlTable() With {.TableName = "User"}
				' User gets a nullable HiaAccountID, since existing users have no linked account.
				table.DefineColumn("HiaAccountID", SqlDbType.UniqueIdentifier, NullableEnum.Nullable)
				table.AddColumns()

				' The column is named again on the same SqlTable to describe the foreign key to
				' HiaAccount.AccountID. Both the referenced table and the new column exist by this
				' point.
				table.DefineColumn("HiaAccountID")
				table.DefineForeignKeyReferencedColumn("AccountID")
				table.DefineForeignKeyReferencedTable("HiaAccount")
				table.AddForeignKey()

			End Sub

			''' <summary>
			''' All databuild related codes (currently all codes in domain 20) must be moved to the Databuild Domain
			''' (domain 27). This method migrates existing codes' domain.
			''' </summary>
			Private Sub MoveDatabuildCodesIntoDatabuildDomain_OSC_4529()
				' Moves three codes from domain 20 to domain 27 and renumbers them: code 5 becomes
				' 1, 6 becomes 2 and 8 becomes 3.
				Dim moveGenerateDatabuildNoCode As New CreateUpdateDeleteEntry With {.TableName = "[Code]"}
				moveGenerateDatabuildNoCode.EntryAlias = "Moving 'Generate Databuild No' to Databuild Domain"
				moveGenerateDatabuildNoCode.AddField("DomainNumber", 27, False)
				moveGenerateDatabuildNoCode.AddField("CodeNumber", 1, False)
				' Each update matches on the old domain and code number. Once a row has moved it
				' no longer matches, so a rerun changes nothing.
				moveGenerateDatabuildNoCode.AddWhere("DomainNumber", Op.Equals, 20).And("CodeNumber", Op.Equals, 5)
				moveGenerateDatabuildNoCode.UpdateEntry(True, True)

				Dim movePushJobDbCodeToClientDbCode As New CreateUpdateDeleteEntry With {.TableName = "[Code]"}
				movePushJobDbCodeToClientDbCode.EntryAlias = "Moving 'Push Job DB Code to Client DB Code' to Databuild Domain"
				movePushJobDbCodeToClientDbCode.AddField("DomainNumber", 27, False)
				movePushJobDbCodeToClientDbCode.AddField("CodeNumber", 2, False)
				movePushJobDbCodeToClientDbCode.AddWhere("DomainNumber", Op.Equals, 20).And("CodeNumber", Op.Equals, 6)
				movePushJobDbCodeToClientDbCode.UpdateEntry(True, True)

				Dim moveDatabuildOverviewInterval As New CreateUpdateDeleteEntry With {.TableName = "[Code]"}
				moveDatabuildOverviewInterval.EntryAlias = "Moving 'Databuild Overview Interval' to Databuild Domain"
				moveDatabuildOverviewInterval.AddField("DomainNumber", 27, False)
				moveDatabuildOverviewInterval.AddField("CodeNumber", 3, False)
				' This code is matched by its old key, like the codes above. Domain 20 code 8 is
				' also the key of the Job option ClaimableStoppagesAffectContract (see
				' ClaimableStoppageUpgradeScript_OSC_689), which stays in domain 20.
				moveDatabuildOverviewInterval.AddWhere("DomainNumber", Op.Equals, 20).And("CodeNumber", Op.Equals, 8).And("Name", Op.NotEqualTo, "ClaimableStoppagesAffectContract")
				moveDatabuildOverviewInterval.UpdateEntry(True, True)
			End Sub

			Private Sub AddHiaCodesAndDomain_OSC_4751()

				' Creates domain 28 and then two codes in it. The domain row is written first. The
				' single entry object is reused by switching TableName and EntryAlias and adding
				' fresh fields for each row.
				Dim query = New CreateUpdateDeleteEntry() With {.EntryAlias = "the HIA Domain", .TableName = "Domain"}
				query.AddField("DomainNumber", 28, True)
				query.AddField("Name", "HIA", False)
				query.AddField("Description", "Contains HIA related codes.", False)
				query.AddField("Active", 1, False)
				query.CreateEntry(True)

				' Code 0 keeps, in Field1, the redirect URL passed to the user authorisation
				' endpoint.
				query.EntryAlias = "the HIA User Login Redirect URL Code"
				query.TableName = "Code"
				query.AddField("DomainNumber", 28, True)
				query.AddField("CodeNumber", 0, True)
				query.AddField("Name", "HIA User Login Redirect URL", False)
				query.AddField("Description", "Field1 = The redirect URL to be supplied when calling the user authorisation endpoint.", False)
				query.AddField("Field1", "https://hia.com.au/", False)
				query.CreateEntry(True)

				' Code 1 keeps three HTML element IDs, one each in Field1, Field2 and Field3, for
				' the username input, the password input and the login button.
				query.EntryAlias = "the HIA User Login HTML Element IDs Code"
				query.TableName = "Code"
				query.AddField("DomainNumber", 28, True)
				query.AddField("CodeNumber", 1, True)
				query.AddField("Name", "HIA User Login HTML Element IDs", False)
				query.AddField("Description",
											 "Field1 = The element ID of the username input control. Field2 = The element ID of the password input control. Field3 = The element ID of the login button.",
											 False)
				query.AddField("Field1", "username", False)
				query.AddField("Field2", "password", False)
				query.AddField("Field3", "login", False)
				query.CreateEntry(True)

			End Sub

			Private Sub CreateDocumentOptionsDomainAndCodes_OSC_4773()

				' Creates domain 29, then moves four domain 0 codes into it, renumbered in order:
				' 16 becomes 0, 19 becomes 1, 22 becomes 2 and 26 becomes 3.
				Dim createQuery = New CreateUpdateDeleteEntry With {.EntryAlias = "the Document Options Domain", .TableName = "Domain"}
				createQuery.AddField("DomainNumber", 29, True)
				createQuery.AddField("Name", "Document Options", False)
				createQuery.AddField("Description", "Document Options to be used in OnSite Companion.", False)
				createQuery.AddField("Active", 1, False)
				createQuery.CreateEntry(True)

				' Each move matches on the old domain 0 key, so it does nothing once the row has
				' moved. A fresh entry object is made for each move.
				Dim updateQuery = New CreateUpdateDeleteEntry With {.EntryAlias = "Moving 'Document Move Option' Code to the Document Options Domain", .TableName = "[Code]"}
				updateQuery.AddField("DomainNumber", 29, False)
				updateQuery.AddField("CodeNumber", 0, False)
				updateQuery.AddWhere("DomainNumber", Op.Equals, 0).And("CodeNumber", Op.Equals, 16)
				updateQuery.UpdateEntry(True, True)

				updateQuery = New CreateUpdateDeleteEntry With {.EntryAlias = "Moving 'Document Directory Padding' Code to the Document Options Domain", .TableName = "[Code]"}
				updateQuery.AddField("DomainNumber", 29, False)
				updateQuery.AddField("CodeNumber", 1, False)
				updateQuery.AddWhere("DomainNumber", Op.Equals, 0).And("CodeNumber", Op.Equals, 19)
				updateQuery.UpdateEntry(True, True)

				updateQuery = New CreateUpdateDeleteEntry With {.EntryAlias = "Moving 'Default Generated Document' Code to the Document Options Domain", .TableName = "[Code]"}
				updateQuery.AddField("DomainNumber", 29, False)
				updateQuery.AddField("CodeNumber", 2, False)
				updateQuery.AddWhere("DomainNumber", Op.Equals, 0).And("CodeNumber", Op.Equals, 22)
				updateQuery.UpdateEntry(True, True)

				updateQuery = New CreateUpdateDeleteEntry With {.EntryAlias = "Moving 'ShowAllDocumentTypes' Code to the Document Options Domain", .TableName = "[Code]"}
				updateQuery.AddField("DomainNumber", 29, False)
				updateQuery.AddField("CodeNumber", 3, False)
				updateQuery.AddWhere("DomainNumber", Op.Equals, 0).And("CodeNumber", Op.Equals, 26)
				updateQuery.UpdateEntry(True, True)

				' Looks up the TypeID of the DocumentType whose SystemCode is SystemReport. It is
				' stored in GUID1 of the new domain 29 code 4.
				Dim docTypeIDReportType = [Select](Of Guid)("TypeID", "FROM [DocumentType] WHERE [SystemCode] = 'SystemReport'")
				Dim createCode = New CreateUpdateDeleteEntry With {.EntryAlias = "the Default DocumentType For Downloaded HIA Contracts Code", .TableName = "Code"}
				createCode.AddField("DomainNumber", 29, True)
				createCode.AddField("CodeNumber", 4, True)
				createCode.AddField("Name", "Default DocumentType For Downloaded HIA Contracts", False)
				createCode.AddField("Description", "GUID1 specifies the default DocumentType ID that the contract should be assigned to, when downloaded into OnSite Companion.", False)
				createCode.AddField("GUID1", docTypeIDReportType, False)
				createCode.CreateEntry(True)

			End Sub

			''' <summary>
			''' Adds the last generated by and last generated on columns to the Executive Report table, along with their
			''' Summary table counterpart, to allow the setting of the time and user of who last generated the report 
			''' </summary>
			Private Sub AddLastGeneratedToExecutiveReports_OSC_4179()
				' Both columns are nullable, since existing reports have no record of being
				' generated.
				Dim sqlTable As New SqlTable With {.TableName = "ReportWorkflow"}
				sqlTable.DefineColumn("LastGeneratedOnUTC", SqlDbType.DateTime, NullableEnum.Nullable)
				sqlTable.DefineColumn("LastGeneratedBy", SqlDbType.NVarChar, 50, NullableEnum.Nullable)
				sqlTable.AddColumns()

				' ReportSummary gets the same two columns, with the same types and nullability as
				' ReportWorkflow.
				Dim sqlTableSummary As New SqlTable With {.TableName = "ReportSummary"}
				sqlTableSummary.DefineColumn("LastGeneratedOnUTC", SqlDbType.DateTime, NullableEnum.Nullable)
				sqlTableSummary.DefineColumn("LastGeneratedBy", SqlDbType.NVarChar, 50, NullableEnum.Nullable)
				sqlTableSummary.AddColumns()
			End Sub

			Private Sub MoveContactSalespersonAndReferralSourcePermissions_OSC_3841()
			End Sub

			''' <summary>OSC-4821
			''' Updates the existng 'LastUpdated' auditing columns.
			''' </summary>
			Private Sub MakeLastUpdatedAuditingConsistant_OSC_4821()

				' Runs the per-table LastUpdated fixes in a fixed sequence.
				UpdateJobLastUpdatedAuditing_OSC_4821()
				UpdateJobVariationLastUpdatedAuditing_OSC_4821()
				UpdateQuestionAnswerLastUpdatedAuditing_OSC_4821()
				UpdateSyncGroupLastUpdatedAuditing_OSC_4821()
				UpdateWorkflowTemplateLastUpdatedAuditing_OSC_4821()
				UpdateCsStoredFilterLastUpdatedAuditing_OSC_4821()

			End Sub

			''' <summary>OSC-4821:
			''' Fix the LastUpdated auditing in the Jobs Table. Replace the 'System' value of 'LastUpdatedBy' with 'Unknown'
			''' and make 'Unknown' the default value.
			''' </summary>
			Private Sub UpdateJobLastUpdatedAuditing_OSC_4821()

				' Existing 'System' values become 'Unknown' first, so old rows carry the same
				' marker that the new default gives to later inserts.
				Dim migrateFromJobsLastUpdateFlagsToLastUpdatedBy = New CreateUpdateDeleteEntry() With {.TableName = "jobs"}
				migrateFromJobsLastUpdateFlagsToLastUpdatedBy.AddField("LastUpdatedBy", "Unknown", False)
				migrateFromJobsLastUpdateFlagsToLastUpdatedBy.AddWhere("LastUpdatedBy", Op.Equals, "System")
				' After this update, the default constraint is dropped by its fixed name
				' DF_Jobs_LastUpdatedBy and recreated with 'Unknown'. A default cannot be altered
				' in place, and the drop needs a constraint of that name to exist.
				migrateFromJobsLastUpdateFlagsToLastUpdatedBy.UpdateEntry(True, True)

				'Drop the 'LastUpdatedBY' default constraint so we can update the default value
				Call New SQLCustomOperation().ExecuteCommand("ALTER TABLE Jobs DROP CONSTRAINT DF_Jobs_LastUpdatedBy")
				'Update the default value for the 'LastUpdateBy' column to the new default value 'Unknown'
				AddDefaultConstraintToExistingColumn("jobs", "LastUpdatedBy", "'Unknown'", Nothing)

				' One change is counted for the table as a whole.
				m_ActualChanges += 1
				m_PossibleChanges += 1
				OnPrint("Updaing LastUpdated Auditing Columns on Table: jobs")
			End Sub

			''' <summary>OSC-4821
			''' Fix the LastUpdated auditing fields in the JobVariation Table.
			''' - [LastUpdatedBy] is set to 'Unknown' where missing and made NOT NULL.
			''' - [LastUpdatedTime] is migrated to the 'LastUpdatedOnUTC' column.
			''' </summary>
			Private Sub UpdateJobVariationLastUpdatedAuditing_OSC_4821()

				' Nulls are replaced with 'Unknown' before the column is altered to NOT NULL,
				' because the alter fails while any null remains.
				Dim migrateNullToUnknown = New CreateUpdateDeleteEntry() With {.TableName = "JobVariation"}
				migrateNullToUnknown.AddField("LastUpdatedBy", "Unknown", False)
				migrateNullToUnknown.AddWhere("LastUpdatedBy", NullOp.IsNull)
				migrateNullToUnknown.UpdateEntry(True, True)

				' Redefines LastUpdatedBy as nvarchar(50) NOT NULL. The 'Unknown' default is added
				' only after this alter.
				Dim alterColumn = New SqlTable() With {.TableName = "JobVariation"}
				alterColumn.DefineColumn("LastUpdatedBy", SqlDbType.NVarChar, 50, NullableEnum.NotNullable)
				alterColumn.AlterColumns()

				'The column is now NOT NULL, so we can set the default constraint to the new strict default
				AddDefaultConstraintToExistingColumn("JobVariation", "LastUpdatedBy", "'Unknown'", Nothing)

				'migrate the [LastUpdatedTime] to the [LastUpdatedOnUTC] column
				If ColumnExists("LastUpdatedTime", "JobVariation") Then

					' This migration runs only while the old LastUpdatedTime column exists.
					' MigrateColumnAction gets the table, the new nullable LastUpdatedOnUTC
					' definition and the old column's name.
					With New SqlTable() With {.TableName = "JobVariation"}
						MigrateColumnAction(.GetSelf(), .DefineColumn("LastUpdatedOnUTC", SqlDbType.DateTime, NullableEnum.Nullable), "LastUpdatedTime", True)
					End With
					' The converter is given the table, its VariationId key to address each row,
					' and LastUpdatedOnUTC as the date column to convert.
					Dim converter = New UtcDateConverter() With {.DatabaseTableName = "JobVariation"}
					converter.PrimaryKeyColumns.Add("VariationId")
					converter.UtcDateColumns.Add("LastUpdatedOnUTC")
					converter.ConvertToUtcTime()

					' This getutcdate() default is added only inside the guarded block, so only on
					' a run where the old column was present.
					AddDefaultConstraintToExistingColumn("JobVariation", "LastUpdatedOnUTC", "getutcdate()", Nothing)
				End If

				' Counted once for the table, whether or not the migration block ran.
				m_ActualChanges += 1
				m_PossibleChanges += 1
				OnPrint("Updaing LastUpdated Auditing Columns on Table: JobVariation")
			End Sub

			''' <summary>OSC-4821
			''' Add the 'LastUpdatedOnUTC' column and deprecate the 'LastUpdatedTime' column
			''' </summary>
			Private Sub UpdateQuestionAnswerLastUpdatedAuditing_OSC_4821()

				' The three answer tables first get an 'Unknown' default for LastUpdatedBy. Each
				' then runs the same guarded migration as JobVariation.
				AddDefaultConstraintToExistingColumn("ClientActivityQuestionAnswer", "LastUpdatedBy", "'Unknown'", Nothing)

				AddDefaultConstraintToExistingColumn("JobActivityQuestionAnswer", "LastUpdatedBy", "'Unknown'", Nothing)

				AddDefaultConstraintToExistingColumn("PersonActivityQuestionAnswer", "LastUpdatedBy", "'Unknown'", Nothing)

				'migrate activity question answer table
				If ColumnExists("LastUpdatedTime", "ClientActivityQuestionAnswer") Then

					' The converter is keyed on ActivityID plus QuestionID, the pair it uses to
					' address each answer row.
					With New SqlTable() With {.TableName = "ClientActivityQuestionAnswer"}
						MigrateColumnAction(.GetSelf(), .DefineColumn("LastUpdatedOnUTC", SqlDbType.DateTime, NullableEnum.Nullable), "LastUpdatedTime", True)
					End With
					Dim converter As New UtcDateConverter With {.DatabaseTableName = "ClientActivityQuestionAnswer"}
					converter.PrimaryKeyColumns.Add("ActivityID")
					converter.PrimaryKeyColumns.Add("QuestionID")
					converter.UtcDateColumns.Add("LastUpdatedOnUTC")
					converter.ConvertToUtcTime()
				End If
				' The counters rise after each table's block even when that block was skipped. So
				' a call always adds three to each counter.
				m_ActualChanges += 1
				m_PossibleChanges += 1
				OnPrint("Updaing LastUpdated Auditing Columns on Table: ClientActivityQuestionAnswer")

				'migrate job activity question answer table
				If ColumnExists("LastUpdatedTime", "JobActivityQuestionAnswer") Then

					' Same guarded migration and composite key as for the client answer table.
					With New SqlTable() With {.TableName = "JobActivityQuestionAnswer"}
						MigrateColumnAction(.GetSelf(), .DefineColumn("LastUpdatedOnUTC", SqlDbType.DateTime, NullableEnum.Nullable), "LastUpdatedTime", True)
					End With
					Dim converter As New UtcDateConverter With {.DatabaseTableName = "JobActivityQuestionAnswer"}
					converter.PrimaryKeyColumns.Add("ActivityID")
					converter.PrimaryKeyColumns.Add("QuestionID")
					converter.UtcDateColumns.Add("LastUpdatedOnUTC")
					converter.ConvertToUtcTime()
				End If
				m_ActualChanges += 1
				m_PossibleChanges += 1
				OnPrint("Updaing LastUpdated Auditing Columns on Table: JobActivityQuestionAnswer")

				'migrate the column renaming in the PersonActivityQuestionAnswer table
				If ColumnExists("LastUpdatedTime", "PersonActivityQuestionAnswer") Then

					' Same guarded migration and composite key as the two tables above.
					With New SqlTable() With {.TableName = "PersonActivityQuestionAnswer"}
						MigrateColumnAction(.GetSelf(), .DefineColumn("LastUpdatedOnUTC", SqlDbType.DateTime, NullableEnum.Nullable), "LastUpdatedTime", True)
					End With
					Dim converter As New UtcDateConverter With {.DatabaseTableName = "PersonActivityQuestionAnswer"}
					converter.PrimaryKeyColumns.Add("ActivityID")
					converter.PrimaryKeyColumns.Add("QuestionID")
					converter.UtcDateColumns.Add("LastUpdatedOnUTC")
					converter.ConvertToUtcTime()
				End If
				' These getutcdate() defaults sit outside the guarded blocks, so they run on every
				' call. They need LastUpdatedOnUTC to exist in all three tables.
				AddDefaultConstraintToExistingColumn("ClientActivityQuestionAnswer", "LastUpdatedOnUTC", "(getutcdate())", Nothing)
				AddDefaultConstraintToExistingColumn("JobActivityQuestionAnswer", "LastUpdatedOnUTC", "(getutcdate())", Nothing)
				AddDefaultConstraintToExistingColumn("PersonActivityQuestionAnswer", "LastUpdatedOnUTC", "(getutcdate())", Nothing)

				m_ActualChanges += 1
				m_PossibleChanges += 1
				OnPrint("Updaing LastUpdated Auditing Columns on Table: PersonActivityQuestionAnswer")

			End Sub

			''' <summary>OSC-4821
			''' Fix the LastUpdated Auditing in the SyncGroup table. Replace the 'System' value of 'LastUpdatedBy' with
			''' 'Unknown' and make 'Unknown' the default value.
			''' </summary>
			Private Sub UpdateSyncGroupLastUpdatedAuditing_OSC_4821()

				' 'System' values become 'Unknown', as for Jobs.
				Dim migrateSyncGroupsSystemToUnknown = New CreateUpdateDeleteEntry() With {.TableName = "SyncGroup"}
				migrateSyncGroupsSystemToUnknown.AddField("LastUpdatedBy", "Unknown", False)
				migrateSyncGroupsSystemToUnknown.AddWhere("LastUpdatedBy", Op.Equals, "System")
				migrateSyncGroupsSystemToUnknown.UpdateEntry(True, True)

				' The old default is dropped by name only when sysconstraints shows a default
				' constraint on SyncGroup.LastUpdatedBy. A table without one goes straight to
				' adding the new default.
				If Exists("SELECT NULL from sysconstraints WHERE id=OBJECT_ID('SyncGroup') AND COL_NAME(id,colid)='LastUpdatedBy' AND OBJECTPROPERTY(constid, 'IsDefaultCnst')=1") Then
					'Drop the 'LastUpdatedBY' default constraint so we can update the default value
					Call New SQLCustomOperation().ExecuteCommand("ALTER TABLE SyncGroup DROP CONSTRAINT DF_SyncGroup_LastUpdatedBy")
				End If
				'Update the default value for the 'LastUpdateBy' column to the new default value 'Unknown'
				AddDefaultConstraintToExistingColumn("SyncGroup", "LastUpdatedBy", "'Unknown'", Nothing)

				' One change is counted for the table.
				m_ActualChanges += 1
				m_PossibleChanges += 1
				OnPrint("Updaing LastUpdated Auditing Columns on Table: SyncGroup")
			End Sub

			''' <summary>OSC-4821
			''' Set the defaults of the 'LastUpdatedBy' and 'LastUpdatedOnUTC' columns, fill in their missing values and
			''' make both columns NOT NULL.
			''' </summary>
			Private Sub UpdateWorkflowTemplateLastUpdatedAuditing_OSC_4821()

				' Defaults are set first. They govern only later inserts, so the existing nulls
				' are filled by the updates below before each column becomes NOT NULL.
				AddDefaultConstraintToExistingColumn("WorkflowTemplate", "LastUpdatedBy", "'Unknown'", Nothing)
				AddDefaultConstraintToExistingColumn("WorkflowTemplate", "LastUpdatedOnUTC", "(getutcdate())", Nothing)

				' Null LastUpdatedBy values become 'Unknown', so the following alter to NOT NULL
				' can succeed.
				Dim migrateNullToUnknown = New CreateUpdateDeleteEntry() With {.TableName = "WorkflowTemplate"}
				migrateNullToUnknown.AddField("LastUpdatedBy", "Unknown", False)
				migrateNullToUnknown.AddWhere("LastUpdatedBy", NullOp.IsNull)
				migrateNullToUnknown.UpdateEntry(True, True)

				Dim alterColumn = New SqlTable() With {.TableName = "WorkflowTemplate"}
				alterColumn.DefineColumn("LastUpdatedBy", SqlDbType.NVarChar, 50, NullableEnum.NotNullable)
				alterColumn.AlterColumns()

				' Rows with no LastUpdatedOnUTC get the fixed oldEpoc value. Without it, the alter
				' to NOT NULL below would fail on those rows.
				Dim oldEpoc As New Date(2000, 1, 1)
				Dim migrateNullateLastUpdateOnUtc = New CreateUpdateDeleteEntry() With {.TableName = "WorkflowTemplate"}
				migrateNullateLastUpdateOnUtc.AddField("LastUpdatedOnUTC", oldEpoc, False)
				migrateNullateLastUpdateOnUtc.AddWhere("LastUpdatedOnUTC", NullOp.IsNull)
				migrateNullateLastUpdateOnUtc.UpdateEntry(True, True)

				' Redefines LastUpdatedOnUTC as datetime NOT NULL now that no nulls remain.
				Dim alterColumn2 As New SqlTable() With {.TableName = "WorkflowTemplate"}
				alterColumn2.DefineColumn("LastUpdatedOnUTC", SqlDbType.DateTime, NullableEnum.NotNullable)
				alterColumn2.AlterColumns()

				' One change is counted for the table.
				m_ActualChanges += 1
				m_PossibleChanges += 1
				OnPrint("Updaing LastUpdated Auditing Columns on Table: WorkflowTemplate")

			End Sub


		End Class

#End Region
	End Class
