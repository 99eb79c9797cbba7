' Creates and fills a table linking service providers to regions and flags one region as their
' default, inside the script class for schema version 60. The rest of the class is shared helpers.
' Some are check-then-act helpers that query the catalog or data, print what they do or skip, and
' add to m_PossibleChanges on every call but to m_ActualChanges only when they change something.
' Others update or delete permission and function references in two tables each. Enums describe
' offline sync filters and flag combinations.
Imports FenvoRix.Foundation
Imports FenvoRix.Foundation.CsSqlScript

Partial Public NotInheritable Class OscDatabaseSchemaManagement
	Inherits FenvoRix.Foundation.DatabaseSchemaManagement

	Partial Private NotInheritable Class OscSqlScript60
		Inherits OscSqlScript

		''' <summary>
		''' Runs four steps in order: create the link table with its keys, copy every service
		''' provider into it against one fixed region, add the default-region flag column to Region,
		''' then set that flag on the same fixed region. The flag column must exist before the last
		''' step, which filters on it.
		''' </summary>
		Private Sub LinkServiceProviderstoRegions_OSC_1933()
			' Script for 2015_OSC_1933 - Link ServiceProviders to Regions

			' Create a "MainRegion" in case everything will be moved there.
			Dim ServiceProviderRegionGuid As String = "e9ccab3a-9069-4fbe-bade-c778af4be310"

			Dim SPRTable As New SqlTable With {.TableName = "ServiceProviderRegion"}
			With SPRTable
				.DefineColumn("ServiceProviderID", SqlDbType.UniqueIdentifier, NullableEnum.No)
				.DefineColumn("RegionID", SqlDbType.UniqueIdentifier, NullableEnum.No)

				' Both columns together form a composite primary key, so each provider can be
				' linked to a given region only once.
				.DefinePrimaryKeyColumn("ServiceProviderID", True)
				.DefinePrimaryKeyColumn("RegionID", True)
				.CreateTable()

				' Naming the existing column again makes it the subject of the foreign-key
				' definitions that follow; RegionID is handled the same way below.
				.DefineColumn("ServiceProviderID")
				.DefineForeignKeyReferencedTable("ServiceProvider")
				.DefineForeignKeyReferencedColumn("ServiceProviderID")
				.AddForeignKey()

				.DefineColumn("RegionID")
				.DefineForeignKeyReferencedTable("Region")
				.DefineForeignKeyReferencedColumn("RegionID")
				.AddForeignKey()
			End With

			' Seeds only when the table has no rows, so a rerun does not insert duplicates that
			' the composite key would reject. Any existing row, even one, skips the whole seed.
			If Not CsSqlScript.Exists("SELECT NULL FROM ServiceProviderRegion") Then
				OnPrint("Populating ServiceProviderRegion Table Default Data.")
				Dim commandObj As New SQLCustomOperation
				Dim command As New Text.StringBuilder
				command.AppendLine("INSERT INTO ServiceProviderRegion")
				command.AppendLine("(ServiceProviderID,RegionID)")
				' INSERT ... SELECT adds one row per ServiceProvider row: with 3 providers it
				' inserts 3 rows, all pointing at the fixed region, and with none it inserts
				' nothing.
				command.AppendLine("(Select ServiceProviderID, '" + ServiceProviderRegionGuid + "' FROM ServiceProvider)")

				commandObj.ExecuteCommand(command.ToString())
				m_ActualChanges += 1
			Else
				OnPrint("SKIPPING: Populating ServiceProviderRegion Table Default Data. Reason: Data already exists in Table.")
			End If
			m_PossibleChanges += 1

			Dim RegionTable As New SqlTable With {.TableName = "Region"}
			With RegionTable
				' Declared NOT NULL with default 0, so rows already in Region get 0 when the
				' column is added.
				.DefineColumn("IsDefaultServiceProviderRegion", SqlDbType.Bit, NullableEnum.No).DefaultConstraintValue = "0"

				.AddColumns()
			End With

			' Skips when any region is already flagged, leaving an existing default untouched. If
			' no Region row has the fixed id, the update matches no rows.
			If Not CsSqlScript.Exists("SELECT NULL FROM Region WHERE IsDefaultServiceProviderRegion = 1") Then
				Dim MainRegion As New CreateUpdateDeleteEntry With {.TableName = "Region", .EntryAlias = "Setting AllRegions to be the Default ServiceProviderRegion"}
				With MainRegion
					.AddField("IsDefaultServiceProviderRegion", 1, False)
					.AddWhere("RegionID", Op.Equals, ServiceProviderRegionGuid)
					.UpdateEntry(True, True)
				End With
			End If
		End Sub

		''' <summary>
		''' Adds a DEFAULT constraint to a column that already exists. With no name given it uses
		''' DF_table_column; for example, table Job and column Status give DF_Job_Status.
		''' </summary>
		Public Sub AddDefaultConstraintToExistingColumn(table As String, column As String, defaultValue As String, Optional constantName As String = Nothing)
			Dim constName As String = If(constantName, String.Join("_", {"DF", table, column}))

			' Looks for any default constraint on the column, whatever its name, so an existing
			' default under another name also causes a skip. Single quotes are doubled to keep the
			' names inside the string literals.
			If Not CsSqlScript.Exists("SELECT NULL from sysconstraints WHERE id=OBJECT_ID('" + Replace(table, "'", "''") + "') AND COL_NAME(id,colid)='" + Replace(column, "'", "''") + "' AND OBJECTPROPERTY(constid, 'IsDefaultCnst')=1") Then
				OnPrint("Adding default constraint on " & table & "." & column & " column.")
				Dim commandObj As New SQLCustomOperation()
				' Table, constraint and column are bracket-quoted with ] doubled, but defaultValue
				' is placed as is. Callers therefore pass SQL expression text such as 0 or
				' NEWID(), with their own quotes around string literals.
				Dim command = "ALTER TABLE [" + Replace(table, "]", "]]") + "] ADD CONSTRAINT [" + Replace(constName, "]", "]]") + "] DEFAULT " + defaultValue + " FOR [" + Replace(column, "]", "]]") + "]"
				commandObj.ExecuteCommand(command)

				m_ActualChanges += 1
			Else
				OnPrint("SKIPPING: Adding default constraint on " & table & "." & column & " column. Reason: Constraint Already Exists.")
			End If
			m_PossibleChanges += 1
		End Sub

		''' <summary>
		''' Creates an index unless one of that name already exists on the table. A null or empty
		''' name becomes IX_table_columns; for example, table Job with columns A and B gives
		''' IX_Job_A_B. The clustered flag chooses between clustered and nonclustered creation.
		''' </summary>
		Private Sub AddIndexWithCheck(tableName As String, columnNames() As String, Optional indexName As String = Nothing, Optional clustered As Boolean = False)
			Dim newIndexName As String = indexName

			If String.IsNullOrEmpty(newIndexName) Then
				newIndexName = "IX_" & tableName & "_" & String.Join("_", columnNames)
			End If

			' Matches on name only, so an index with this name but different columns still counts
			' as existing.
			If Not Exists($"SELECT NULL FROM sysindexes WHERE id = OBJECT_ID(N'[{Replace(tableName, "'", "''")}]') AND name = N'{Replace(newIndexName, "'", "''")}'") Then
				Dim createForeignKey As SQLCreateIndexOperation
				Dim printMessage As String

				If clustered Then
					printMessage = $"Creating clustered index '{newIndexName}' on the '{tableName}' table with the following columns '{String.Join("', '", columnNames)}'."
					createForeignKey = CreateClusteredIndex(newIndexName)
				Else
					printMessage = $"Creating non clustered index '{newIndexName}' on the '{tableName}' table with the following columns '{String.Join("', '", columnNames)}'."
					createForeignKey = CreateNonClusteredIndex(newIndexName)
				End If

				OnPrint(printMessage)
				' The operation receives the table and columns only here, after the message has
				' been printed.
				createForeignKey.On(tableName, columnNames)
				m_ActualChanges += 1
			Else
				OnPrint($"SKIPPING: Creating index '{newIndexName}' on the '{tableName}' table. Reason: Already Exists.")
			End If

			m_PossibleChanges += 1
		End Sub

		''' <summary>
		''' Looks up the group by SystemCode and creates a PermissionGroupPermission row granting
		''' access. Group and permission ids are added with True and CanAccess with False, the same
		''' pattern other entries in these scripts use for their identifying fields.
		''' </summary>
		Private Sub AddPermissionToGroup(permissionGroupSystemCode As String, permissionToAdd As String)
			Dim permissionGroupID As Guid = CsSqlScript.Select(Of Guid)("PermissionGroupID", "FROM PermissionGroup WHERE SystemCode = '" + Replace(permissionGroupSystemCode, "'", "''") + "'")

			Dim newPermission As New CreateUpdateDeleteEntry With {.TableName = "PermissionGroupPermission"}
			newPermission.AddField("PermissionGroupID", permissionGroupID, True)
			newPermission.AddField("PermissionID", permissionToAdd, True)
			newPermission.AddField("CanAccess", True, False)

			newPermission.EntryAlias = "Adding " & permissionToAdd & " to System Permission Group " & permissionGroupSystemCode

			newPermission.CreateEntry(True)
		End Sub

		''' <summary>
		''' Removes a permission from group links and then from user grants. The escaped name is
		''' substituted once, and the template is then reused for each table. Where no rows match,
		''' nothing is deleted.
		''' </summary>
		Private Sub DeletePermission(permissionName As String)
			Dim deleteGeneric As String = "DELETE FROM <TableName> WHERE PermissionID = '<Permission>'".Replace("<Permission>", Replace(permissionName, "'", "''"))

			Dim commandObject As New SQLCustomOperation()

			commandObject.ExecuteCommand(deleteGeneric.Replace("<TableName>", "PermissionGroupPermission"))
			commandObject.ExecuteCommand(deleteGeneric.Replace("<TableName>", "UserPermission"))
		End Sub

		''' <summary>
		''' Wraps the DROP in IF EXISTS inside a single command, so an absent function is a no-op.
		''' StringBuilder.Replace replaces every occurrence, filling both placeholders on both
		''' lines.
		''' </summary>
		Private Sub DropFunctionIfExists(functionName As String)
			Dim command As New Text.StringBuilder(128)
			command.AppendLine("IF EXISTS(SELECT NULL FROM Information_schema.Routines WHERE Specific_schema = '<Schema>' AND specific_name = '<FunctionName>')")
			command.AppendLine("DROP FUNCTION <Schema>.<FunctionName>")
			command.Replace("<Schema>", SCHEMA)
			command.Replace("<FunctionName>", functionName)

			Dim commandObj As New SQLCustomOperation()
			commandObj.ExecuteCommand(command.ToString())
		End Sub

		''' <summary>
		''' Grants or denies a permission to the group found by Name, not by SystemCode as
		''' AddPermissionToGroup does. The existence check and the insert both look the group up by
		''' that name, and canAccess becomes 1 or 0 in the SQL.
		''' </summary>
		Private Sub InsertPermissionGroupPermission(permissionGroupName As String, permissionID As String, canAccess As Boolean)
			Dim checkScript As String = "SELECT * FROM [dbo].[PermissionGroupPermission] AS pgp JOIN [dbo].[PermissionGroup] AS pg ON pgp.PermissionGroupID = pg.PermissionGroupID WHERE pgp.PermissionID = '" & Replace(permissionID, "'", "''") & "' AND pg.Name = '" & Replace(permissionGroupName, "'", "''") & "'"

			If Not Exists(checkScript) Then
				OnPrint("Adding permission " & permissionID & " to " & permissionGroupName)
				Dim executeInsert As New SQLCustomOperation()
				Dim insertCommand As New Text.StringBuilder(256)
				With insertCommand
					.Append("INSERT INTO PermissionGroupPermission (PermissionGroupID, PermissionID, CanAccess) ")
					.Append("VALUES(")
					.Append("       (SELECT pg.PermissionGroupID FROM PermissionGroup AS pg WHERE pg.Name = '<PermissionGroupName>'),")
					.Append("       '<PermissionID>',")
					.Append("       <CanAccess>")
					.Append(")")
					.Replace("<PermissionGroupName>", Replace(permissionGroupName, "'", "''"))
					.Replace("<PermissionID>", Replace(permissionID, "'", "''"))
					.Replace("<CanAccess>", If(canAccess, "1", "0"))
				End With
				executeInsert.ExecuteCommand(insertCommand.ToString())
				m_ActualChanges += 1
			Else
				OnPrint("SKIPPING: The permission " & permissionID & " already exists for " & permissionGroupName & ".")
			End If

			m_PossibleChanges += 1
		End Sub

		''' <summary>
		''' Moves data from an old column into a new one, then drops the old column. The caller must
		''' have defined newColumn on sqlTable beforehand, since AddColumns adds what is defined.
		''' Nothing happens when the original column is already gone, so reruns are a no-op. The
		''' defined columns are cleared in either case so the table object can be reused.
		''' </summary>
		Private Sub MigrateColumnAction(sqlTable As SqlTable, newColumn As SqlColumn, originalColumnName As String, removeNullable As Boolean)
			If CsSqlScript.ColumnExists(originalColumnName, sqlTable.TableName) Then
				sqlTable.AddColumns()
				Dim com As New SQLCustomOperation
				com.ExecuteCommand(String.Format("UPDATE [{0}] SET {1} = {2}", sqlTable.TableName, newColumn.ColumnName, originalColumnName))

				If removeNullable Then
					' Tightening to NOT NULL comes after the copy, so it only succeeds when every
					' copied value is non-null.
					sqlTable.DefineColumn(newColumn).Nullable = NullableEnum.No
					sqlTable.AlterColumns()
				End If

				' Redefining by name alone targets the original column for the drop.
				sqlTable.DefineColumn(originalColumnName)
				sqlTable.DropColumns()
			End If
			sqlTable.ClearDefinedColumns()
		End Sub

		''' <summary>
		''' Replaces references to one function id with another, first in
		''' ReportWorkflowColumn.FunctionID and then in FunctionExpression.Value. The same entry is
		''' reused, with its table name switched between the two updates.
		''' </summary>
		Private Sub RenameSystemFunctionReference(oldFunctionID As String, newFunctionID As String)
			Dim updateFunctionIDReference As New CreateUpdateDeleteEntry With {.TableName = "ReportWorkflowColumn"}
			With updateFunctionIDReference
				.AddField("FunctionID", newFunctionID, False)
				.AddWhere("FunctionID", Op.Equals, oldFunctionID)

				.UpdateEntry(True, True)

				.TableName = "FunctionExpression"
				.AddField("Value", newFunctionID, False)
				.AddWhere("Value", Op.Equals, oldFunctionID)

				.UpdateEntry(True, True)
			End With
		End Sub

		''' <summary>
		''' Same pattern as the function rename, applied to PermissionID in group grants and then in
		''' user grants.
		''' </summary>
		Private Sub RenamePermission(oldPermissionName As String, newPermissionName As String)
			Dim updateNames As New CreateUpdateDeleteEntry With {.TableName = "PermissionGroupPermission"}
			With updateNames
				.AddField("PermissionID", newPermissionName, False)
				.AddWhere("PermissionID", Op.Equals, oldPermissionName)

				.UpdateEntry(True, True)

				.TableName = "UserPermission"
				.AddField("PermissionID", newPermissionName, False)
				.AddWhere("PermissionID", Op.Equals, oldPermissionName)

				.UpdateEntry(True, True)
			End With
		End Sub

		''' <summary>
		''' My is 0 here but 1 in FileSyncFilterEnum, which puts None first, so values of the two
		''' enums are not interchangeable.
		''' </summary>
		Public Enum DataSyncFilterEnum
			My
			Active
			All
		End Enum

		Public Enum FileSyncFilterEnum
			None
			My
			Active
			All
		End Enum

		''' <summary>
		''' Combined values, worked out from the bits: MyDataWithMyFiles is 1+2+4+8+16+32 = 63, and
		''' removing DownloadFiles and UploadFiles gives 45. Removing RestrictToMyDataOnly from 63
		''' gives 55, and then removing RestrictToMyFilesOnly gives 23. Removing both file bits from
		''' 23 leaves 5, which is UploadData with DownloadData. GlobalAction is -1 and has every bit
		''' set, so it contains every flag.
		''' </summary>
		<Flags()>
		Public Enum OfflineSyncActionEnum
			GlobalAction = -1
			None = 0
			UploadData = 1
			UploadFiles = 1 << 1
			DownloadData = 1 << 2
			RestrictToMyDataOnly = 1 << 3
			DownloadFiles = 1 << 4
			RestrictToMyFilesOnly = 1 << 5
			UploadAndDownloadMyDataWithMyFiles = UploadData Or UploadFiles Or DownloadData Or RestrictToMyDataOnly Or DownloadFiles Or RestrictToMyFilesOnly
			UploadAndDownloadMyDataWithNoFiles = UploadAndDownloadMyDataWithMyFiles And Not DownloadFiles And Not UploadFiles
			UploadAndDownloadAllDataWithMyFiles = UploadAndDownloadMyDataWithMyFiles And Not RestrictToMyDataOnly
			UploadAndDownloadAllDataWithAllFiles = UploadAndDownloadAllDataWithMyFiles And Not RestrictToMyFilesOnly
			UploadAndDownloadAllDataWithNoFiles = UploadAndDownloadAllDataWithAllFiles And Not DownloadFiles And Not UploadFiles
		End Enum

		Public Enum SyncActionEntityTypeEnum
			Job
			Client
			Person
			ServiceProvider
		End Enum

	End Class

End Class
