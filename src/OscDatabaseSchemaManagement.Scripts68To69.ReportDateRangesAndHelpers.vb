' Holds the schema upgrade steps for database versions 68 and 69, built on the table, record and
' command API inherited through OscSqlScriptV2 and Foundation.DatabaseSchemaManagement. The
' version 68 class moves work-release regions out of PersonServiceProviderRelationship into a new
' link table, adds nullable columns to SyncLog and ReportWorkflowColumn, and inserts a Code row.
' It also rewrites fixed report column codes into one code plus serialized date-range XML, and
' supplies helpers for indexes, permissions, control states and function renames. The date-range
' conversion writes DateRangePickerState, so the step that adds that column must run first. The
' version 69 class reports version 69, and its stub calls only its own ResetControlStates.
#Region "Sql Scripts"

Partial Public NotInheritable Class OscDatabaseSchemaManagement
    Inherits Foundation.DatabaseSchemaManagement

#Region "Version 68"

	Partial Private NotInheritable Class OscSqlScript68
		Inherits OscSqlScriptV2

#Region "OSCA-2447 Remove Work Release Regions from Person."

		''' <summary>
		''' Builds a link table whose three columns together form the primary key, and each is also
		''' a foreign key to its own table. One person and provider pair can then hold many regions,
		''' but any region only once. The copy and the two drops run only when CreateTable returns
		''' True.
		''' </summary>
		Private Sub CreatePersonServiceProviderRelationshipRegionTable_OSCA_2447()
			Dim PersonServiceProviderRelationshipWorkReleaseRegionTable = DefineTable("PersonServiceProviderRelationshipWorkReleaseRegion")

			' Each column is both part of the composite key and a foreign key, so a link row
			' cannot point at a missing Person, ServiceProvider or Region.
			PersonServiceProviderRelationshipWorkReleaseRegionTable.DefineUniqueIdentifierColumn("PersonID").SetPrimaryKey().SetForeignKey(ReferenceTableColumn("Person", "PersonID"))
			PersonServiceProviderRelationshipWorkReleaseRegionTable.DefineUniqueIdentifierColumn("ServiceProviderID").SetPrimaryKey().SetForeignKey(ReferenceTableColumn("ServiceProvider", "ServiceProviderID"))
			PersonServiceProviderRelationshipWorkReleaseRegionTable.DefineUniqueIdentifierColumn("RegionID").SetPrimaryKey().SetForeignKey(ReferenceTableColumn("Region", "RegionID"))

			' A False result skips the copy and the drops, so the old WorkReleaseRegionID column
			' stays on PersonServiceProviderRelationship.
			If (PersonServiceProviderRelationshipWorkReleaseRegionTable.CreateTable()) Then

				Dim InsertRowsQuery As New SqlCustomCommand(Me)
				Dim CommandText1 As New System.Text.StringBuilder(512)

				' The copy must come before the column drop below, or the existing region
				' assignments would be lost. Rows with a null WorkReleaseRegionID are left out
				' because RegionID is a key column.
				CommandText1.AppendLine("INSERT INTO PersonServiceProviderRelationshipWorkReleaseRegion(PersonID, ServiceProviderID, RegionID)")
				CommandText1.AppendLine("Select PersonID, ServiceProviderID, WorkReleaseRegionID")
				CommandText1.AppendLine("From PersonServiceProviderRelationship")
				CommandText1.AppendLine("Where WorkReleaseRegionID Is Not Null")
				InsertRowsQuery.ExecuteCommand(CommandText1.ToString())

				Dim DeleteForeignKeyConstraint As New SqlCustomCommand(Me)
				Dim CommandText2 As New Text.StringBuilder(512)

				' SQL Server will not drop a column that a foreign key constraint still
				' references, so the constraint on WorkReleaseRegionID goes first.
				CommandText2.AppendLine("ALTER TABLE dbo.PersonServiceProviderRelationship")
				CommandText2.AppendLine("DROP CONSTRAINT FK_PersonServiceProviderRelationship_Region")
				DeleteForeignKeyConstraint.ExecuteCommand(CommandText2.ToString())

				' Runs last, after the data has been copied and the constraint removed.
				ReferenceTable("PersonServiceProviderRelationship").DropColumn("WorkReleaseRegionID")

			End If

		End Sub

#End Region

#Region "OSCA-2534 Add ID3 to SyncLog"

		''' <summary>
		''' Adds a nullable uniqueidentifier ID3 to SyncLog, so existing rows need no value. The
		''' column is defined on the table reference first, and AddColumns then applies it.
		''' </summary>
		Private Sub AddID3ToSyncLogTable_OSCA_2534()
			Dim SyncLogTable = ReferenceTable("SyncLog")

			SyncLogTable.DefineUniqueIdentifierColumn("ID3").SetNullable(True)
			SyncLogTable.AddColumns()
		End Sub

#End Region

#Region "OSCA-2563 Add Lock Converted Contact Workflow Code"

		''' <summary>
		''' Inserts one Code row with DomainNumber 0 and CodeNumber 34. The third argument is True
		''' only for those two columns, the same pattern AddPermissionToSystemGroup uses for
		''' PermissionGroupID and PermissionID.
		''' </summary>
		Private Sub AddLockConvertedContactWorkflowCode_OSCA_2563()
			Dim LockConvertedContactWorkflowCode = ReferenceTable("Code").InsertRecord()

			LockConvertedContactWorkflowCode.Set("DomainNumber", 0, True)
			LockConvertedContactWorkflowCode.Set("CodeNumber", 34, True)
			LockConvertedContactWorkflowCode.Set("Name", "LockConvertedContactWorkflow", False)
			LockConvertedContactWorkflowCode.Set("Description", "Boolean1 determines if you should lock Contact Workflows after they have been converted to a Job", False)
			' Starts as True, so locking after conversion is switched on unless the row is changed
			' later.
			LockConvertedContactWorkflowCode.Set("Boolean1", True, False)
			LockConvertedContactWorkflowCode.Commit("Adding new 'Lock Converted Contact Workflow' Code")
		End Sub

#End Region

#Region "OSCA-2653 Add DateRangePickerState to ReportWorkflowColumn"

		''' <summary>
		''' Adds a nullable NVarChar(1024) column that holds the XML state written by the conversion
		''' below. Any XML stored there has to fit within 1024 characters.
		''' </summary>
		Private Sub AddDateRangeColumnToReportWorkflowColumnTable_OSCA_2653()
			Dim ReportWorkflowColumnTable = ReferenceTable("ReportWorkflowColumn")

			ReportWorkflowColumnTable.DefineNVarCharColumn("DateRangePickerState", 1024).SetNullable(True)
			ReportWorkflowColumnTable.AddColumns()
		End Sub

#End Region

#Region "OSCA-2655 Convert ReportWorkflowColumns to use DateRangePickerState"

		''' <summary>
		''' Each update matches rows by an old SystemColumnCode, sets it to 21 and stores matching
		''' date-range XML. Converted rows no longer match any old code, so running this again
		''' changes nothing. It depends on the DateRangePickerState column that the method above
		''' adds.
		''' </summary>
		Private Sub ConvertReportWorkflowColumnsToUseDateRange_OSCA_2655()
			Dim ReportWorkflowColumnTable = ReferenceTable("ReportWorkflowColumn")

			' Single-period state: ThisPeriod over one Month. All date and second-period elements
			' are nil, so no fixed dates are stored.
			Dim ThisMonthState As New System.Text.StringBuilder()
			ThisMonthState.AppendLine("<?xml version=""1.0"" encoding=""utf-16""?>")
			ThisMonthState.AppendLine("<DateRangePickerStateXmlSerialiser xmlns:xsd=""http://www.w3.org/2001/XMLSchema"" xmlns:xsi=""http://www.w3.org/2001/XMLSchema-instance"">")
			ThisMonthState.AppendLine("<DateType>ThisPeriod</DateType>")
			ThisMonthState.AppendLine("<Date1 xsi:nil=""true"" />")
			ThisMonthState.AppendLine("<Date2 xsi:nil=""true"" />")
			ThisMonthState.AppendLine("<IncludeTimeComponent xsi:nil=""true"" />")
			ThisMonthState.AppendLine("<PeriodInterval xsi:nil=""true"" />")
			ThisMonthState.AppendLine("<PeriodDuration xsi:nil=""true"" />")
			ThisMonthState.AppendLine("<PeriodType>Month</PeriodType>")
			ThisMonthState.AppendLine("<Active>true</Active>")
			ThisMonthState.AppendLine("<SecondPeriodDuration xsi:nil=""true"" />")
			ThisMonthState.AppendLine("<SecondPeriodType xsi:nil=""true"" />")
			ThisMonthState.AppendLine("<SecondPeriodInterval xsi:nil=""true"" />")
			ThisMonthState.AppendLine("</DateRangePickerStateXmlSerialiser>")

			' Rows with SystemColumnCode 6 become code 21 with the this-month state.
			Dim RemainingThisMonthUpdate = ReportWorkflowColumnTable.UpdateRecords("t")
			RemainingThisMonthUpdate.Set("DateRangePickerState", ThisMonthState.ToString())
			RemainingThisMonthUpdate.Set("SystemColumnCode", 21)
			RemainingThisMonthUpdate.Where("SystemColumnCode", Foundation.Op.Equal, 6)
			RemainingThisMonthUpdate.Commit("Updating ReportWorkflowColumn RemainingThisMonth to use DateRangePickerState")

			' Replaced by plain string replacement, not XML handling, so this exact text must not
			' appear anywhere else in the template. Both PeriodDuration and SecondPeriodDuration
			' receive the same number.
			Dim MonthNumberPlaceholder As String = "<MonthNumber>"

			' Template for a BetweenTwoPeriods range in which both ends use NextPeriod over Month
			' with the same duration. Each update below fills in the month count.
			Dim NextMonthsState As New System.Text.StringBuilder()
			NextMonthsState.AppendLine("<?xml version=""1.0"" encoding=""utf-16""?>")
			NextMonthsState.AppendLine("<DateRangePickerStateXmlSerialiser xmlns:xsd=""http://www.w3.org/2001/XMLSchema"" xmlns:xsi=""http://www.w3.org/2001/XMLSchema-instance"">")
			NextMonthsState.AppendLine("<DateType>BetweenTwoPeriods</DateType>")
			NextMonthsState.AppendLine("<Date1 xsi:nil=""true"" />")
			NextMonthsState.AppendLine("<Date2 xsi:nil=""true"" />")
			NextMonthsState.AppendLine("<IncludeTimeComponent xsi:nil=""true"" />")
			NextMonthsState.AppendLine("<PeriodInterval>NextPeriod</PeriodInterval>")
			NextMonthsState.AppendLine("<PeriodDuration>" & MonthNumberPlaceholder & "</PeriodDuration>")
			NextMonthsState.AppendLine("<PeriodType>Month</PeriodType>")
			NextMonthsState.AppendLine("<Active>true</Active>")
			NextMonthsState.AppendLine("<SecondPeriodDuration>" & MonthNumberPlaceholder & "</SecondPeriodDuration>")
			NextMonthsState.AppendLine("<SecondPeriodType>Month</SecondPeriodType>")
			NextMonthsState.AppendLine("<SecondPeriodInterval>NextPeriod</SecondPeriodInterval>")
			NextMonthsState.AppendLine("</DateRangePickerStateXmlSerialiser>")

			' Code 7 gets a month count of 1, so both duration elements read 1.
			Dim NextMonthUpdate = ReportWorkflowColumnTable.UpdateRecords("t")
			NextMonthUpdate.Set("DateRangePickerState", NextMonthsState.ToString().Replace(MonthNumberPlaceholder, "1"))
			NextMonthUpdate.Set("SystemColumnCode", 21)
			NextMonthUpdate.Where("SystemColumnCode", Foundation.Op.Equal, 7)
			NextMonthUpdate.Commit("Updating ReportWorkflowColumn ExpectedRevenueNextMonth to use DateRangePickerState")

			' From here the month count is the old code minus 7. For example, code 9 gives 2 and
			' code 15 gives 8.
			Dim In02MonthsUpdate = ReportWorkflowColumnTable.UpdateRecords("t")
			In02MonthsUpdate.Set("DateRangePickerState", NextMonthsState.ToString().Replace(MonthNumberPlaceholder, "2"))
			In02MonthsUpdate.Set("SystemColumnCode", 21)
			In02MonthsUpdate.Where("SystemColumnCode", Foundation.Op.Equal, 9)
			In02MonthsUpdate.Commit("Updating ReportWorkflowColumn ExpectedRevenueIn02Months to use DateRangePickerState")

			Dim In03MonthsUpdate = ReportWorkflowColumnTable.UpdateRecords("t")
			In03MonthsUpdate.Set("DateRangePickerState", NextMonthsState.ToString().Replace(MonthNumberPlaceholder, "3"))
			In03MonthsUpdate.Set("SystemColumnCode", 21)
			In03MonthsUpdate.Where("SystemColumnCode", Foundation.Op.Equal, 10)
			In03MonthsUpdate.Commit("Updating ReportWorkflowColumn ExpectedRevenueIn03Months to use DateRangePickerState")

			Dim In04MonthsUpdate = ReportWorkflowColumnTable.UpdateRecords("t")
			In04MonthsUpdate.Set("DateRangePickerState", NextMonthsState.ToString().Replace(MonthNumberPlaceholder, "4"))
			In04MonthsUpdate.Set("SystemColumnCode", 21)
			In04MonthsUpdate.Where("SystemColumnCode", Foundation.Op.Equal, 11)
			In04MonthsUpdate.Commit("Updating ReportWorkflowColumn ExpectedRevenueIn04Months to use DateRangePickerState")

			Dim In05MonthsUpdate = ReportWorkflowColumnTable.UpdateRecords("t")
			In05MonthsUpdate.Set("DateRangePickerState", NextMonthsState.ToString().Replace(MonthNumberPlaceholder, "5"))
			In05MonthsUpdate.Set("SystemColumnCode", 21)
			In05MonthsUpdate.Where("SystemColumnCode", Foundation.Op.Equal, 12)
			In05MonthsUpdate.Commit("Updating ReportWorkflowColumn ExpectedRevenueIn05Months to use DateRangePickerState")

			Dim In06MonthsUpdate = ReportWorkflowColumnTable.UpdateRecords("t")
			In06MonthsUpdate.Set("DateRangePickerState", NextMonthsState.ToString().Replace(MonthNumberPlaceholder, "6"))
			In06MonthsUpdate.Set("SystemColumnCode", 21)
			In06MonthsUpdate.Where("SystemColumnCode", Foundation.Op.Equal, 13)
			In06MonthsUpdate.Commit("Updating ReportWorkflowColumn ExpectedRevenueIn06Months to use DateRangePickerState")

			Dim In07MonthsUpdate = ReportWorkflowColumnTable.UpdateRecords("t")
			In07MonthsUpdate.Set("DateRangePickerState", NextMonthsState.ToString().Replace(MonthNumberPlaceholder, "7"))
			In07MonthsUpdate.Set("SystemColumnCode", 21)
			In07MonthsUpdate.Where("SystemColumnCode", Foundation.Op.Equal, 14)
			In07MonthsUpdate.Commit("Updating ReportWorkflowColumn ExpectedRevenueIn07Months to use DateRangePickerState")

			Dim In08MonthsUpdate = ReportWorkflowColumnTable.UpdateRecords("t")
			In08MonthsUpdate.Set("DateRangePickerState", NextMonthsState.ToString().Replace(MonthNumberPlaceholder, "8"))
			In08MonthsUpdate.Set("SystemColumnCode", 21)
			In08MonthsUpdate.Where("SystemColumnCode", Foundation.Op.Equal, 15)
			In08MonthsUpdate.Commit("Updating ReportWorkflowColumn ExpectedRevenueIn08Months to use DateRangePickerState")

			Dim In09MonthsUpdate = ReportWorkflowColumnTable.UpdateRecords("t")
			In09MonthsUpdate.Set("DateRangePickerState", NextMonthsState.ToString().Replace(MonthNumberPlaceholder, "9"))
			In09MonthsUpdate.Set("SystemColumnCode", 21)
			In09MonthsUpdate.Where("SystemColumnCode", Foundation.Op.Equal, 16)
			In09MonthsUpdate.Commit("Updating ReportWorkflowColumn ExpectedRevenueIn09Months to use DateRangePickerState")

			Dim In10MonthsUpdate = ReportWorkflowColumnTable.UpdateRecords("t")
			In10MonthsUpdate.Set("DateRangePickerState", NextMonthsState.ToString().Replace(MonthNumberPlaceholder, "10"))
			In10MonthsUpdate.Set("SystemColumnCode", 21)
			In10MonthsUpdate.Where("SystemColumnCode", Foundation.Op.Equal, 17)
			In10MonthsUpdate.Commit("Updating ReportWorkflowColumn ExpectedRevenueIn10Months to use DateRangePickerState")

			Dim In11MonthsUpdate = ReportWorkflowColumnTable.UpdateRecords("t")
			In11MonthsUpdate.Set("DateRangePickerState", NextMonthsState.ToString().Replace(MonthNumberPlaceholder, "11"))
			In11MonthsUpdate.Set("SystemColumnCode", 21)
			In11MonthsUpdate.Where("SystemColumnCode", Foundation.Op.Equal, 18)
			In11MonthsUpdate.Commit("Updating ReportWorkflowColumn ExpectedRevenueIn11Months to use DateRangePickerState")

			Dim In12MonthsUpdate = ReportWorkflowColumnTable.UpdateRecords("t")
			In12MonthsUpdate.Set("DateRangePickerState", NextMonthsState.ToString().Replace(MonthNumberPlaceholder, "12"))
			In12MonthsUpdate.Set("SystemColumnCode", 21)
			In12MonthsUpdate.Where("SystemColumnCode", Foundation.Op.Equal, 19)
			In12MonthsUpdate.Commit("Updating ReportWorkflowColumn ExpectedRevenueIn12Months to use DateRangePickerState")

			' Code 20 gives the largest count, 13. Every update in this method writes code 21, so
			' afterwards the XML alone tells the old codes apart.
			Dim In13MonthsUpdate = ReportWorkflowColumnTable.UpdateRecords("t")
			In13MonthsUpdate.Set("DateRangePickerState", NextMonthsState.ToString().Replace(MonthNumberPlaceholder, "13"))
			In13MonthsUpdate.Set("SystemColumnCode", 21)
			In13MonthsUpdate.Where("SystemColumnCode", Foundation.Op.Equal, 20)
			In13MonthsUpdate.Commit("Updating ReportWorkflowColumn ExpectedRevenueIn13Months to use DateRangePickerState")
		End Sub

#End Region

		''' <summary>
		''' Deletes the stored ControlState rows for form frmAttachFromExisting whose ControlName
		''' ends in splcDocuments. DeleteControlStates matches with LIKE and a leading %.
		''' </summary>
		Private Sub ResetControlStates()
			DeleteControlStates("frmAttachFromExisting", "splcDocuments")
		End Sub

#Region "Helpers"

		''' <summary>
		''' Creates an index only when no index with the final name exists on the table. If no name
		''' is given, the name is IX_, the table name and the column names joined by underscores, so
		''' table Job with columns A and B gives IX_Job_A_B. The actual-change counter moves only
		''' when the index is created, but the possible-change counter moves on both paths.
		''' </summary>
		Private Sub CreateIndex(table As SqlTable, indexColumns As SqlColumn(), Optional indexName As String = Nothing, Optional clustered As Boolean = False, Optional includedColumns As SqlColumn() = Nothing)
			Dim FinalIndexName As String = indexName
			Dim IndexColumnNames As List(Of String) = indexColumns.Select(Function(x) x.ColumnName).ToList()

			If String.IsNullOrEmpty(FinalIndexName) Then
				FinalIndexName = "IX_" & table.TableName & "_" & String.Join("_", IndexColumnNames)
			End If

			' The check looks only at the index name in sysindexes, so an index that already has
			' this name but different columns is skipped, not rebuilt. Single quotes are doubled
			' so that names with quotes stay inside the SQL literals.
			If Not Exists(String.Format("SELECT NULL FROM sysindexes WHERE id = OBJECT_ID(N'[{0}]') AND name = N'{1}'", Replace(table.TableName, "'", "''"), Replace(FinalIndexName, "'", "''"))) Then

				Dim PrintMessage As String
				If clustered Then
					PrintMessage = String.Format("Creating clustered index '{0}' on the '{1}' table with the following columns '{2}'.", FinalIndexName, table.TableName, String.Join("', '", IndexColumnNames))
				Else
					PrintMessage = String.Format("Creating non clustered index '{0}' on the '{1}' table with the following columns '{2}'.", FinalIndexName, table.TableName, String.Join("', '", IndexColumnNames))
				End If

				Dim CreateIndexCommand As New SqlCustomCommand(Me)
				Dim CommandText As New System.Text.StringBuilder()

				CommandText.AppendLine(String.Format("CREATE {0} INDEX [{1}] ON {2}", If(clustered, "CLUSTERED", "NONCLUSTERED"), FinalIndexName, table.TableName))
				CommandText.AppendLine("(")
				' Each key column is bracketed, sorted ascending and put on its own tab-indented
				' line, with a comma and CRLF between lines.
				CommandText.AppendLine(String.Join("," & vbCrLf, IndexColumnNames.Select(Function(c) vbTab & "[" & c & "] ASC")))
				CommandText.AppendLine(")")

				' An INCLUDE clause is added only when the array is non-null and holds at least
				' one column. An empty array produces the same SQL as Nothing.
				If includedColumns IsNot Nothing AndAlso includedColumns.Any() Then
					CommandText.AppendLine("INCLUDE (").Append(String.Join(",", includedColumns.Select(Function(x) x.ColumnName))).AppendLine(")")
				End If

				' The index is always placed on the PRIMARY filegroup.
				CommandText.AppendLine("ON [PRIMARY]")

				CreateIndexCommand.ExecuteCommand(CommandText.ToString())
				CreateIndexCommand = Nothing

				' The create message is printed only after ExecuteCommand returns.
				OnPrint(PrintMessage)
				IncrementActualChanges()
			Else
				OnPrint(String.Format("SKIPPING: Creating index '{0}' on the '{1}' table. Reason: Already Exists.", FinalIndexName, table.TableName))
			End If

			' Runs on both the create path and the skip path, so possible changes are always at
			' least as many as actual changes.
			IncrementPossibleChanges()
		End Sub

		''' <summary>
		''' Looks up a permission group's ID by its SystemCode and inserts a
		''' PermissionGroupPermission row that allows or denies one permission. With no alias given,
		''' arguments Admin and X give "Adding Allow 'X' to System Permission Group 'Admin'".
		''' </summary>
		Private Sub AddPermissionToSystemGroup(permissionGroupSystemCode As String, permissionToAdd As String, Optional canAccess As Boolean = True, Optional alterationAlias As String = Nothing)
			If String.IsNullOrWhiteSpace(alterationAlias) Then
				alterationAlias = "Adding " & If(canAccess, "Allow ", "Deny ") & "'" & permissionToAdd & "' to System Permission Group '" & permissionGroupSystemCode & "'"
			End If

			' Quotes in the system code are doubled before it is placed in the WHERE literal.
			Dim PermissionGroupID As Guid = Me.Select(Of Guid)("PermissionGroupID", "FROM PermissionGroup WHERE SystemCode = '" & Replace(permissionGroupSystemCode, "'", "''") & "'")

			ReferenceTable("PermissionGroupPermission").InsertRecord().Set("PermissionGroupID", PermissionGroupID, True).Set("PermissionID", permissionToAdd, True).Set("CanAccess", canAccess, False).Commit(alterationAlias)
		End Sub

		''' <summary>
		''' Deletes ControlState rows for the exact form name whose ControlName ends with
		''' controlName, because of the leading % in the LIKE pattern. Quotes in both names are
		''' doubled before they go into the SQL.
		''' </summary>
		Private Sub DeleteControlStates(formName As String, Optional controlName As String = Nothing)
			ReferenceTable("ControlState").DeleteRecords("t").Where("FormName = '" & Replace(formName, "'", "''") & "' AND ControlName LIKE '%" & Replace(controlName, "'", "''") & "'").Commit("Deleting ControlState for Form: '" & formName & "' Control: '" & controlName & "' ")
		End Sub

		''' <summary>
		''' Replaces every exact match of oldFunctionID with newFunctionID in three places:
		''' ReportWorkflowColumn.FunctionID, FunctionExpression.Value and
		''' CustomControl.SystemFunctionID. Each table gets its own update and commit.
		''' </summary>
		Private Sub RenameSystemFunctionReference(oldFunctionID As String, newFunctionID As String)
			Dim ReportWorkflowColumnUpdate = ReferenceTable("ReportWorkflowColumn").UpdateRecords("t")
			ReportWorkflowColumnUpdate.Set("FunctionID", newFunctionID).Where("FunctionID", Foundation.Op.Equal, oldFunctionID)
			ReportWorkflowColumnUpdate.Commit("Renaming JobVariation_CreationTime to JobVariation_CreatedOn")

			Dim FunctionExpressionUpdate = ReferenceTable("FunctionExpression").UpdateRecords("t")
			FunctionExpressionUpdate.Set("Value", newFunctionID).Where("Value", Foundation.Op.Equal, oldFunctionID)
			FunctionExpressionUpdate.Commit("Renaming JobVariation_CreationTime to JobVariation_CreatedOn")

			Dim CustomControlUpdate = ReferenceTable("CustomControl").UpdateRecords("t")
			CustomControlUpdate.Set("SystemFunctionID", newFunctionID).Where("SystemFunctionID", Foundation.Op.Equal, oldFunctionID)
			CustomControlUpdate.Commit("Renaming JobVariation_CreationTime to JobVariation_CreatedOn")
		End Sub

#End Region

	End Class

#End Region

#Region "Version 69"

	Partial Private NotInheritable Class OscSqlScript69
		Inherits OscSqlScriptV2

#Region "Version 69 Upgrade Script"

		''' <summary>
		''' Fixed at 69, matching the Version 69 region that contains this class.
		''' </summary>
		Public Overrides ReadOnly Property SqlScriptVersion As Integer
			Get
				Return 69
			End Get
		End Property

		''' <summary>
		''' Calls this class's own ResetControlStates below. The version 68 method of the same name
		''' belongs to a separate nested class and is not reached from here.
		''' </summary>
		Protected Overrides Sub ExecuteSQLScriptStub()
			ResetControlStates()
		End Sub

		Private Sub ResetControlStates()
		End Sub

#End Region

	End Class

#End Region

End Class

#End Region
