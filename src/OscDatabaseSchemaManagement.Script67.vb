' Applies schema upgrade 67 through a nested script class whose ExecuteSQLScriptStub runs a fixed
' list of migration steps one after another. Each step adds tables, columns, codes or permission
' rows, or rewrites existing data. Steps go through inherited helpers: ReferenceTable and
' DefineTable describe tables, AddColumns and CreateTable apply those descriptions, and
' SqlCustomCommand objects bound to Me run raw SQL. Inside a step, tables are created before the
' tables whose foreign keys point at them, and ResetControlStates runs only after every step.
Imports FenvoRix.Foundation

Partial Public NotInheritable Class OscDatabaseSchemaManagement
	Inherits DatabaseSchemaManagement

	Partial Private NotInheritable Class OscSqlScript67
		Inherits OscSqlScriptV2

		''' <summary>
		''' Reports this script's fixed version number, 67, to the base class through this override.
		''' </summary>
		Public Overrides ReadOnly Property SqlScriptVersion As Integer
			Get
				Return 67
			End Get
		End Property
		''' <summary>
		''' Runs each migration step once, in the order listed; ResetControlStates is the last call.
		''' </summary>
		Protected Overrides Sub ExecuteSQLScriptStub()

			Me.CreateStoredSearchFilterTables_OSC_5293()
			Me.ConvertActivitySearchResultSearchs_OSC_5293()

			Me.CreateStaffGroups_OSC_1226()
			Me.AddCustomFieldPermissions_OSC_1628()

			Me.AddServiceDocumentSupport_OSC_1381()

			Me.AddQuestionNoteColumn_OSC_5110()

			Me.AddDocumentTypeRevisionAlerts_OSC_5424()
			Me.AddVariationStoppageAcceptanceCode_OSC_1619()
			Me.AssignStoppageRequestNotifications_OSC_5494()
			Me.AllowSpecifiedDecimalPlaces_OSC_4114()
			Me.AddEstimatedTimeToService_OSC_2988()
			Me.ConvertJobActivityCreatedByValues_OSC_5494()

			Me.AddSMSConfigDomainAndCode_OSCA_40()

			Me.ConvertStoredFilterNameAndDescriptionToNVarChar_OSCA_10()

			Me.AddSMSTestModeOptionsCode_OSCA_72()

			Me.ResolveIncorrectlyLinkedDocumentTemplateBookmarks_OSCA_86()

			Me.AddHonorificToUserDatabaseTable_OSCA_128()

			Me.AddSMSWorkReleaseOptionsCode_OSCA_144()

			Me.ResetControlStates()
		End Sub

		''' <summary>
		''' Adds a nullable Honorific column of up to 20 characters, so existing User rows need no
		''' value.
		''' </summary>
		Private Sub AddHonorificToUserDatabaseTable_OSCA_128()

			Dim table = ReferenceTable("User")

			table.DefineNVarCharColumn("Honorific", 20).SetNullable()

			table.AddColumns()

		End Sub

		Private Sub ResolveIncorrectlyLinkedDocumentTemplateBookmarks_OSCA_86()

			' Looks up a template's TemplateID by its SystemCode; the code is placed inside a
			' quoted SQL literal, and only fixed literals are passed to it below.
			Dim GetTemplateID As New Func(Of String, Guid)(Function(systemCode) Me.Select(Of Guid)("TemplateID", $"FROM DocumentTemplate WHERE SystemCode = '{systemCode}'"))

			' Repoints one Outlook bookmark of a template from an old reportable property number
			' to a new one.
			Dim ChangeBookmark As New Action(Of Guid, String, Integer, Integer)(
				Sub(templateID, bookmarkName, oldReportableProperty, newReportableProperty)

					Dim update = ReferenceTable("DocumentTemplateOutlookBookmark").UpdateRecords("t")
					update.Set("ReportableProperty", newReportableProperty)
					' Matches only rows that still hold the old number, so running the step again
					' changes nothing once a row is corrected. For example, a SiteAddressLine1 row
					' with 3030 becomes 1040, and later runs no longer match it.
					update.Where($"ReportableProperty = {oldReportableProperty} AND DocumentTemplateID = '{templateID}' AND Reference = '{bookmarkName}'")
					update.Commit($"Updating template with ID {bookmarkName} for reference {templateID} with ReportableProperty {oldReportableProperty} to new ReportableProperty {newReportableProperty}")

				End Sub)

			Dim clientCorrespondenceID = GetTemplateID("ClientCorrespondence")
			ChangeBookmark(clientCorrespondenceID, "SiteAddressLine1", 3030, 1040)
			ChangeBookmark(clientCorrespondenceID, "SiteSuburb", 3050, 1060)

			Dim jobContactCorrespondenceID = GetTemplateID("JobContactCorrespondence")
			ChangeBookmark(jobContactCorrespondenceID, "SiteAddressLine1", 3030, 1040)
			ChangeBookmark(jobContactCorrespondenceID, "SiteSuburb", 3050, 1060)

			Dim postHandoverBulkDefectWorkReleaseCorrespondenceID = GetTemplateID("PostHandoverBulkDefectWorkReleaseCorrespondence")
			ChangeBookmark(postHandoverBulkDefectWorkReleaseCorrespondenceID, "SiteAddressLine1", 3030, 1040)
			ChangeBookmark(postHandoverBulkDefectWorkReleaseCorrespondenceID, "SiteSuburb", 3050, 1060)

			Dim postHandoverDefectWorkReleaseCorrespondenceID = GetTemplateID("PostHandoverDefectWorkReleaseCorrespondence")
			ChangeBookmark(postHandoverDefectWorkReleaseCorrespondenceID, "SiteAddressLine1", 3030, 1040)
			' The SiteLot mapping (3240 to 1500) is applied to just the two non-bulk defect work
			' release templates.
			ChangeBookmark(postHandoverDefectWorkReleaseCorrespondenceID, "SiteLot", 3240, 1500)
			ChangeBookmark(postHandoverDefectWorkReleaseCorrespondenceID, "SiteSuburb", 3050, 1060)

			Dim preHandoverBulkDefectWorkReleaseCorrespondenceID = GetTemplateID("PreHandoverBulkDefectWorkReleaseCorrespondence")
			ChangeBookmark(preHandoverBulkDefectWorkReleaseCorrespondenceID, "SiteAddressLine1", 3030, 1040)
			ChangeBookmark(preHandoverBulkDefectWorkReleaseCorrespondenceID, "SiteLot", 3240, 1500)
			ChangeBookmark(preHandoverBulkDefectWorkReleaseCorrespondenceID, "SiteSuburb", 3050, 1060)

			Dim preHandoverDefectWorkReleaseCorrespondenceID = GetTemplateID("PreHandoverDefectWorkReleaseCorrespondence")
			ChangeBookmark(preHandoverDefectWorkReleaseCorrespondenceID, "SiteAddressLine1", 3030, 1040)
			ChangeBookmark(preHandoverDefectWorkReleaseCorrespondenceID, "SiteSuburb", 3050, 1060)
			' SiteAddressSingleLine (2100 to 1020) is remapped for this template alone.
			ChangeBookmark(preHandoverDefectWorkReleaseCorrespondenceID, "SiteAddressSingleLine", 2100, 1020)

			' Same conditional update as ChangeBookmark, but against the Word bookmark table. It
			' is used for the ExtensionOfTime template.
			Dim ChangeWordTemplateBookmark As New Action(Of Guid, String, Integer, Integer)(
				Sub(wordTemplateID, bookmarkName, oldReportableProperty, newReportableProperty)

					Dim update = ReferenceTable("DocumentTemplateWordBookmark").UpdateRecords("t")
					update.Set("ReportableProperty", newReportableProperty)
					update.Where($"ReportableProperty = {oldReportableProperty} AND DocumentTemplateID = '{wordTemplateID}' AND Reference = '{bookmarkName}'")
					update.Commit($"Updating template with ID {bookmarkName} for reference {wordTemplateID} with ReportableProperty {oldReportableProperty} to new ReportableProperty {newReportableProperty}")

				End Sub)

			Dim exetensionOfTimeID = GetTemplateID("ExtensionOfTime")
			ChangeWordTemplateBookmark(exetensionOfTimeID, "ClientCombinedFirstNames", 3303, 3301)
			ChangeWordTemplateBookmark(exetensionOfTimeID, "ClientCombinedFullNames", 3304, 3302)
			ChangeWordTemplateBookmark(exetensionOfTimeID, "PostalAddressMultiLine", 3313, 3314)

		End Sub

		Private Sub ConvertJobActivityCreatedByValues_OSC_5494()

			Dim table As SqlTable = ReferenceTable("JobActivity")

			' CreatedOnUTC defaults to GetUtcDate(). CreatedByNew is defined only when
			' CreatedOnUTC is missing, so a rerun defines neither column.
			If Not table.DefineDateTimeColumn("CreatedOnUTC").SetDefaultConstraintValue("GetUtcDate()").Exists() Then

				table.DefineNVarCharColumn("CreatedByNew", 50).SetDefaultConstraintValue("'System'")

			End If

			' AddColumns returns the columns it added, so the whole conversion runs only on the
			' pass that adds them.
			If table.AddColumns().Any() Then

				Dim updateDates = New CsSqlScriptV2.SqlCustomCommand(Me)

				' Copies the existing CreatedDate into the new column. Rows with a NULL
				' CreatedDate keep the default value set when the column was added.
				updateDates.ExecuteCommand("UPDATE JobActivity SET CreatedOnUTC = CreatedDate WHERE CreatedDate IS NOT NULL")

				' Converts CreatedOnUTC to UTC row by row, identifying each row by ActivityID.
				Dim converter = New UtcDateConverter(table.GetSelf()) With {.DatabaseTableName = "JobActivity"}
				converter.PrimaryKeyColumns.Add("ActivityID")
				converter.UtcDateColumns.Add("CreatedOnUTC")
				converter.ConvertToUtcTime()

				Dim updateUserGuids = New CsSqlScriptV2.SqlCustomCommand(Me)
				Dim sql = New System.Text.StringBuilder(128)

				sql.AppendLine("UPDATE ja")
				' In SQL Server, + with a NULL operand gives NULL under default settings. So a
				' user with a NULL MiddleNames falls back to LogonName through ISNULL.
				sql.AppendLine("SET ja.CreatedByNew = SUBSTRING(ISNULL((u.FirstName + ' ' + u.MiddleNames + ' ' + u.LastName), u.LogonName), 0, 50)")
				sql.AppendLine("FROM JobActivity ja LEFT OUTER JOIN [User] u ON ja.CreatedBy = u.UserID")
				' Activities whose CreatedBy matches no user keep the 'System' default.
				sql.AppendLine("WHERE u.UserID IS NOT NULL")

				updateUserGuids.ExecuteCommand(sql.ToString())

				' The old columns are dropped before the rename because CreatedByNew cannot take
				' the name CreatedBy while that column still exists.
				table.DropColumn("CreatedBy")
				table.DropColumn("CreatedDate")
				table.RenameColumn("CreatedByNew", "CreatedBy")

			End If

		End Sub

		Private Sub AddEstimatedTimeToService_OSC_2988()

			Dim serviceTable = ReferenceTable("Service")
			' Precision 10 and scale 2 allow up to eight digits before the decimal point.
			serviceTable.DefineDecimalColumn("EstimatedTime", 10, 2).SetNullable()
			serviceTable.AddColumns()

		End Sub

		''' <summary>
		''' Adds a nullable NumberScale column. Only controls with ValueType 4 get a scale of 1; all
		''' other rows stay NULL.
		''' </summary>
		Private Sub AllowSpecifiedDecimalPlaces_OSC_4114()

			Dim controlTable = ReferenceTable("CustomControl")
			controlTable.DefineIntColumn("NumberScale").SetNullable()
			controlTable.AddColumns()

			Dim executeUpdate = controlTable.UpdateRecords("t")
			executeUpdate.Set("NumberScale", 1)
			executeUpdate.Where("ValueType", Op.Equals, 4)
			executeUpdate.Commit("Setting number scale to 1.")

		End Sub

		Private Sub AssignStoppageRequestNotifications_OSC_5494()

			' Counts this step as one possible and one actual change before the raw SQL runs.
			MyBase.IncrementPossibleChanges()
			MyBase.IncrementActualChanges()
			OnPrint("Assigning Stoppage Request notifications")

			Dim command = New CsSqlScriptV2.SqlCustomCommand(Me)
			Dim sql = New System.Text.StringBuilder(128)

			' The first CTE gathers groups that hold either stoppage-adding permission with
			' access. The second finds groups that already have a notification permission row with
			' any CanAccess value. The third keeps the groups missing from the second, and
			' DISTINCT removes the duplicate when a group holds both stoppage permissions. Those
			' groups are then granted the notification permission, so a rerun inserts nothing.
			sql.AppendLine("With cte_StoppagePermissionGroupPermissions AS")
			sql.AppendLine("(")
			sql.AppendLine("	SELECT PermissionGroupID")
			sql.AppendLine("    FROM PermissionGroupPermission")
			sql.AppendLine("    WHERE PermissionID = 'Jobs_EditJobs_Stoppages_AddClaimableStoppage' AND CanAccess = 1")
			sql.AppendLine("    UNION ALL")
			sql.AppendLine("	SELECT PermissionGroupID")
			sql.AppendLine("    FROM PermissionGroupPermission")
			sql.AppendLine("    WHERE PermissionID = 'Jobs_EditJobs_Stoppages_AddNonReportableStoppage' AND CanAccess = 1")
			sql.AppendLine("),")
			sql.AppendLine("cte_AddedPermissionItems AS")
			sql.AppendLine("(")
			sql.AppendLine("	SELECT PermissionGroupID")
			sql.AppendLine("	FROM PermissionGroupPermission")
			sql.AppendLine("	WHERE permissionID = 'Jobs_EditJobs_Stoppages_EnableStoppageRequestNotification'")
			sql.AppendLine("),")
			sql.AppendLine("cte_DistinctPermissionSelect AS")
			sql.AppendLine("(")
			sql.AppendLine("	SELECT DISTINCT spgp.*")
			sql.AppendLine("    FROM cte_StoppagePermissionGroupPermissions spgp")
			sql.AppendLine("		 LEFT OUTER JOIN cte_AddedPermissionItems api ON spgp.PermissionGroupID = api.PermissionGroupID")
			sql.AppendLine("	WHERE api.PermissionGroupID IS NULL")
			sql.AppendLine(")")
			sql.AppendLine("INSERT INTO PermissionGroupPermission (PermissionGroupID, PermissionID, CanAccess)")
			sql.AppendLine("SELECT PermissionGroupID, 'Jobs_EditJobs_Stoppages_EnableStoppageRequestNotification', 1")
			sql.AppendLine("FROM cte_DistinctPermissionSelect")

			command.ExecuteCommand(sql.ToString())

		End Sub

		''' <summary>
		''' Inserts code 1 in domain 26. Its Description records how the generic fields are used;
		''' Boolean1 is set to True and Integer1 to 2, and Guid1 is left unset.
		''' </summary>
		Private Sub AddVariationStoppageAcceptanceCode_OSC_1619()

			Dim table = ReferenceTable("Code")

			Dim addToEmployeeCode = table.InsertRecord()
			addToEmployeeCode.Set("DomainNumber", 26, True)
			addToEmployeeCode.Set("CodeNumber", 1, True)
			addToEmployeeCode.Set("Name", "Variation Acceptance Stoppage")
			addToEmployeeCode.Set("Description", "Boolean1=Enabled Guid1=DefaultStoppageReason Integer1=DefaultStoppageType")

			addToEmployeeCode.Set("Boolean1", True)
			addToEmployeeCode.Set("Integer1", 2)

			addToEmployeeCode.Commit("Variation Stoppage Acceptance Code")

		End Sub

		Private Sub AddServiceDocumentSupport_OSC_1381()

			'// ServiceDocument - Links documents to services
			Dim serviceDocumentTable As SqlTable = DefineTable("ServiceDocument")
			' ServiceID and DocumentID together form the primary key, so each service-document
			' pair can appear only once.
			serviceDocumentTable.DefineUniqueIdentifierColumn("ServiceID") _
			  .SetPrimaryKey() _
			  .SetForeignKey(ReferenceTableColumn("Service", "ServiceID"))
			serviceDocumentTable.DefineUniqueIdentifierColumn("DocumentID") _
			  .SetPrimaryKey() _
			  .SetForeignKey(ReferenceTableColumn("Documents", "DocumentID"))
			serviceDocumentTable.CreateTable()

			Dim serviceDirectoryNumberTable As SqlTable = DefineTable("ServiceDocumentDirectoryNumber")
			' One row per service, because ServiceID alone is the key. The identity column numbers
			' rows from 1 upward in steps of 1.
			serviceDirectoryNumberTable.DefineUniqueIdentifierColumn("ServiceID") _
			  .SetPrimaryKey() _
			  .SetForeignKey(ReferenceTableColumn("Service", "ServiceID"))
			serviceDirectoryNumberTable.DefineIntColumn("DocumentDirectoryNumber").SetIdentity(1, 1)
			serviceDirectoryNumberTable.CreateTable()

			Dim serviceTable As SqlTable = ReferenceTable("Service")
			' Nullable, so existing services need no directory number.
			serviceTable.DefineIntColumn("DocumentDirectoryNumber").SetNullable()
			serviceTable.AddColumns()

		End Sub

		Private Sub AddCustomFieldPermissions_OSC_1628()

			' Grants the CustomFields permission to each of these six system groups, passing True
			' and Nothing for the remaining arguments.
			For Each group In New String() _
			 {
			 "Administrator",
			 "Power",
			 "ClientPortalUser",
			 "Standard",
			 "ClientPortalAdministrator",
			 "Basic"
			 }

				AddPermissionToSystemGroup(group, "CustomFields", True, Nothing)

			Next

		End Sub

		Private Sub CreateStoredSearchFilterTables_OSC_5293()

			Dim storedSearchFilterTable = DefineTable("StoredSearchFilter")
			storedSearchFilterTable.DefineUniqueIdentifierColumn("StoredSearchFilterID").SetPrimaryKey().SetDefaultConstraintValue("NEWID()")
			storedSearchFilterTable.DefineUniqueIdentifierColumn("Identifier")
			storedSearchFilterTable.DefineUniqueIdentifierColumn("FilterOwner")
			storedSearchFilterTable.DefineNVarCharColumn("Name", 100).SetNullable()
			storedSearchFilterTable.DefineNVarCharColumn("Description", 250).SetNullable()
			storedSearchFilterTable.DefineDateTimeColumn("LastUpdatedOnUTC").SetDefaultConstraintValue("GETUTCDATE()")
			storedSearchFilterTable.DefineNVarCharColumn("LastUpdatedBy", 50).SetDefaultConstraintValue("'System'")
			storedSearchFilterTable.DefineBitColumn("IsMultiStoredSearchFilter")
			' Sparse and nullable, so rows without a sequence store no value for it.
			storedSearchFilterTable.DefineIntColumn("Sequence").SetSparse().SetNullable()
			storedSearchFilterTable.DefineBitColumn("IsDefaultSearch").SetNullable()

			' The primary key is made nonclustered so that the clustered index below can be on
			' (FilterOwner, Identifier) instead.
			storedSearchFilterTable.PrimaryKey.Clustered = False

			' The indexes are created only when CreateTable returns True. On a run where it
			' returns False, they are not created again.
			If storedSearchFilterTable.CreateTable() Then

				Dim command = New CsSqlScriptV2.SqlCustomCommand(Me)
				Dim createClusteredIndex As String = $"CREATE CLUSTERED INDEX IX_StoredSearchFilter_Identifier_FilterOwner ON {DefaultSchema}.StoredSearchFilter (FilterOwner, Identifier)"
				command.ExecuteCommand(createClusteredIndex)

				Dim createNonClusteredIndex As String = $"CREATE INDEX IX_StoredSearchFilter_Identifier ON {DefaultSchema}.StoredSearchFilter (Identifier)"
				command.ExecuteCommand(createNonClusteredIndex)

			End If

			' Created after StoredSearchFilter because ParentStoredSearchFilterID is a foreign key
			' to that table.
			Dim storedSearchFilterExpressionTable = DefineTable("StoredSearchFilterExpression")
			storedSearchFilterExpressionTable.DefineUniqueIdentifierColumn("StoredSearchFilterExpressionID").SetPrimaryKey().SetDefaultConstraintValue("NEWID()")
			storedSearchFilterExpressionTable.DefineUniqueIdentifierColumn("ParentStoredSearchFilterID").SetForeignKey(ReferenceTableColumn("StoredSearchFilter", "StoredSearchFilterID"))
			storedSearchFilterExpressionTable.DefineNVarCharColumn("Identifier", 1000)
			' A variant column holds the stored value, so one column can keep values of different
			' types.
			storedSearchFilterExpressionTable.DefineVariantColumn("StoredValue").SetNullable()
			storedSearchFilterExpressionTable.DefineIntColumn("ExpressionType")
			storedSearchFilterExpressionTable.CreateTable()

			' Collection items reference an expression row, so this table must come after
			' StoredSearchFilterExpression.
			Dim storedSearchFilterExpressionCollectionItemTable = DefineTable("StoredSearchFilterExpressionCollectionItem")
			storedSearchFilterExpressionCollectionItemTable.DefineUniqueIdentifierColumn("StoredSearchFilterExpressionCollectionItemID").SetPrimaryKey().SetDefaultConstraintValue("NEWID()")
			storedSearchFilterExpressionCollectionItemTable.DefineUniqueIdentifierColumn("ParentExpressionID").SetForeignKey(ReferenceTableColumn("StoredSearchFilterExpression", "StoredSearchFilterExpressionID"))
			storedSearchFilterExpressionCollectionItemTable.DefineUniqueIdentifierColumn("SecondaryIdentifier").SetNullable()
			storedSearchFilterExpressionCollectionItemTable.DefineVariantColumn("StoredValue").SetNullable()
			storedSearchFilterExpressionCollectionItemTable.CreateTable()

			Dim quickStoredSearchFilterStoredSearchFilterTable = DefineTable("UserQuickStoredSearchFilter")
			' The composite key of filter and user allows each user to mark a given filter as a
			' quick filter at most once.
			quickStoredSearchFilterStoredSearchFilterTable.DefineUniqueIdentifierColumn("StoredSearchFilterID").SetPrimaryKey().SetForeignKey(ReferenceTableColumn("StoredSearchFilter", "StoredSearchFilterID"))
			quickStoredSearchFilterStoredSearchFilterTable.DefineUniqueIdentifierColumn("UserID").SetPrimaryKey().SetForeignKey(ReferenceTableColumn("User", "UserID"))
			quickStoredSearchFilterStoredSearchFilterTable.CreateTable()

		End Sub

	End Class

End Class
