' Holds a series of SQL Server schema and reference-data migration steps that run through one
' shared transaction. Structural steps either start a new table with DefineTable, declare its
' columns and call CreateTable, or take an existing table with ReferenceTable, declare columns and
' call AddColumns or AlterColumns. Data steps check with Exists first, then write through
' InsertRecord, UpdateRecords or DeleteRecords with Commit, or send raw SQL through
' SqlCustomCommand. Backfills run only when AddColumns reports at least one added column. Foreign
' keys fix some ordering: InspectionDefect must exist before its link tables, and Chart must exist
' before ChartMultipleValueColumns.
Imports FenvoRix.Foundation

Partial Public NotInheritable Class OscDatabaseSchemaManagement
  Inherits DatabaseSchemaManagement

  Partial Private NotInheritable Class OscSqlScript74
    Inherits OscDatabaseSchemaManagement.OscSqlScriptV2

    ''' <summary>
    ''' Builds the Chart table in the dashboard schema. Charts cascade-delete with their parent
    ''' Dashboard, and their data source and report columns point at ReportWorkflow and
    ''' ReportWorkflowColumn.
    ''' </summary>
    Private Sub CreateChartDatabaseTable()
      Dim chartTable = DefineTable(DashboardSchema, "Chart")
      Dim dashboardTable = ReferenceTable(DashboardSchema, "Dashboard")
      chartTable.DefineUniqueIdentifierColumn("ChartID").SetPrimaryKey()
      chartTable.DefineUniqueIdentifierColumn("ParentDashboardID").SetForeignKey(dashboardTable.GetColumn("DashboardID"), SqlForeignKey.ForeignKeyDeleteRuleEnum.Cascade)
      chartTable.DefineIntColumn("ColumnNumber")
      chartTable.DefineIntColumn("RowNumber")
      chartTable.DefineNVarCharColumn("Title", 255)
      chartTable.DefineIntColumn("ChartType")
      chartTable.DefineIntColumn("DataSourceType")
      chartTable.DefineUniqueIdentifierColumn("DataSourceID").SetForeignKey(ReferenceTableColumn("ReportWorkflow", "ReportID"))
      chartTable.DefineIntColumn("ChartOperation")
      chartTable.DefineUniqueIdentifierColumn("WorkflowReportContextColumnID").SetForeignKey(ReferenceTableColumn("ReportWorkflowColumn", "ReportColumnID"))
      ' This is the second foreign key from Chart to ReportWorkflowColumn.ReportColumnID, so it
      ' gets an explicit constraint name to tell it apart from the context-column key. It is also
      ' the only nullable column, so a chart can exist without a secondary column.
      chartTable.DefineUniqueIdentifierColumn("WorkflowReportSecondaryColumnID").SetForeignKey(ReferenceTableColumn("ReportWorkflowColumn", "ReportColumnID"), SqlForeignKey.ForeignKeyDeleteRuleEnum.NoAction, "FK_Chart_ReportWorkflowColumn_Secondary").SetNullable(True)
      chartTable.CreateTable()
    End Sub

    ''' <summary>
    ''' Extends an existing Chart table. The defaults give existing charts a row span of 1,
    ''' drill-down and month grouping off, and a refresh interval of -1.
    ''' AddRefreshIntervalColumnToChartTable_OSCA_8252 declares RefreshInterval again with the same
    ''' -1 default.
    ''' </summary>
    Private Sub AddAdditionalDashboardChartColumns_OSCA_7702()
      Dim chartTable = ReferenceTable(DashboardSchema, "Chart")

      Dim dashboardTable = ReferenceTable(DashboardSchema, "Dashboard")
      chartTable.DefineBitColumn("IgnoreDrillDown").SetDefaultConstraintValue("0")
      chartTable.DefineIntColumn("RowSpan").SetDefaultConstraintValue("1")
      chartTable.DefineIntColumn("NumberRangeGroupingValue").SetNullable(True)
      chartTable.DefineBitColumn("GroupByDateIncludeMonth").SetDefaultConstraintValue("0")
      chartTable.DefineIntColumn("RefreshInterval").SetDefaultConstraintValue("-1")
      chartTable.AddColumns()
    End Sub

    ''' <summary>
    ''' Creates the named schema only when sys.schemas has no row for it. A null name is treated as
    ''' an empty string.
    ''' </summary>
    Private Sub CreateSchema(ByVal schema As String)
      ' The name goes into a string literal, so single quotes are doubled. For example, O'Brien
      ' becomes O''Brien.
      Dim strQuerySql As String = String.Format("SELECT NULL FROM sys.schemas WHERE name = '{0}'", If(schema, String.Empty).Replace("'", "''"))
      If Not Exists(strQuerySql) Then
        ' The name goes inside square brackets here, so each closing bracket is doubled to keep it
        ' part of the identifier. For example, a]b becomes [a]]b].
        Dim strCommand As String = String.Format("CREATE SCHEMA [{0}]", If(schema, String.Empty).Replace("]", "]]"))

        ' Runs on the shared transaction's connection, so the CREATE SCHEMA commits or rolls back
        ' with the rest of the script. The timeout is 300 seconds.
        Using command As New SqlClient.SqlCommand(strCommand) With {
            .Connection = DatabaseSqlTransaction.Connection,
            .Transaction = DatabaseSqlTransaction,
            .CommandTimeout = 300}
          Try
            command.ExecuteNonQuery()
          Catch ex As Exception
            ' The log keeps the original exception and the command text. The exception thrown
            ' afterwards carries only the command text as its message.
            LogFile.EnterException("DatabaseSchemaManagement.SQLOperation.Execute", ex, _
              "Command Text:" & vbCrLf & command.CommandText)
            Throw New Exception(command.CommandText)
          End Try
        End Using
      End If
    End Sub

    ''' <summary>
    ''' Both signature columns are nullable, so existing inspections need no value.
    ''' </summary>
    Private Sub AddSignatureColumnsToInspectionTable_OSCA_5786()
      Dim table = ReferenceTable("Inspection")
      table.DefineXmlColumn("CompletedSignOffSignature").SetNullable(True)
      table.DefineNVarCharColumn("CompletedSignOffName", 50).SetNullable(True)
      table.AddColumns()
    End Sub

    ''' <summary>
    ''' Creates InspectionDefect, linked to an Inspection and a ServiceType, and then two
    ''' many-to-many link tables. The link tables reference InspectionDefect, so they can only be
    ''' created after CreateTable has run for it.
    ''' </summary>
    Private Sub AddInspectionDefectTables_OSCA_5856()
      Dim table = DefineTable("InspectionDefect")
      table.DefineUniqueIdentifierColumn("InspectionDefectID").SetPrimaryKey()
      table.DefineNVarCharColumn("Description", 250)
      table.DefineNVarCharColumn("Action", -1)
      table.DefineNVarCharColumn("Detail", -1)
      table.DefineUniqueIdentifierColumn("InspectionID").SetForeignKey(ReferenceTableColumn("Inspection", "InspectionID"))
      table.DefineUniqueIdentifierColumn("ServiceTypeID").SetForeignKey(ReferenceTableColumn("ServiceType", "ServiceTypeID"))
      table.CreateTable()

      'Link table - InspectionDefectLocation
      Dim link = DefineTable("InspectionDefectLocation")
      ' Both columns are marked as primary key, which gives a composite key. Each defect and
      ' location pair can therefore appear only once.
      link.DefineUniqueIdentifierColumn("InspectionDefectID").SetPrimaryKey().SetForeignKey(ReferenceTableColumn("InspectionDefect", "InspectionDefectID"))
      link.DefineUniqueIdentifierColumn("LocationID").SetPrimaryKey().SetForeignKey(ReferenceTableColumn("Location", "LocationID"))
      link.CreateTable()

      'Link table - InspectionDefectDocument
      link = DefineTable("InspectionDefectDocument")
      ' Same composite-key pattern as the location link, pairing a defect with a row in Documents.
      link.DefineUniqueIdentifierColumn("InspectionDefectID").SetPrimaryKey().SetForeignKey(ReferenceTableColumn("InspectionDefect", "InspectionDefectID"))
      link.DefineUniqueIdentifierColumn("DocumentID").SetPrimaryKey().SetForeignKey(ReferenceTableColumn("Documents", "DocumentID"))
      link.CreateTable()
    End Sub

    ''' <summary>
    ''' Adds a per-inspection defect number in three ordered steps: add the column as nullable so
    ''' existing rows are accepted, fill it, then tighten it to NOT NULL. The fill and the
    ''' tightening run only when the column was newly added, so a rerun never renumbers defects.
    ''' </summary>
    Private Sub AddSequenceToInspectionDefectTable_OSCA_5857()
      Dim table = ReferenceTable("InspectionDefect")
      table.DefineIntColumn("Sequence").SetNullable(True)

      If table.AddColumns.Any Then
        Dim cmd = New SqlCustomCommand(Me)
        'Populate defect numbers of existing defects.
        Dim sbQuery As New Text.StringBuilder(256)
        sbQuery.Append("WITH cte_InspectionDefectSequence AS(")
        ' ROW_NUMBER restarts for each InspectionID and follows SQL Server's uniqueidentifier sort
        ' order, not insertion order. For example, an inspection with three defects gets 1, 2 and
        ' 3, and another with one defect gets 1.
        sbQuery.Append("SELECT InspectionDefectID, ROW_NUMBER() OVER (partition BY InspectionID ORDER BY InspectionDefectID) AS Seq ")
        sbQuery.Append("FROM InspectionDefect)")
        sbQuery.AppendLine()
        sbQuery.Append("UPDATE id SET id.[Sequence] = ids.Seq ")
        sbQuery.Append("FROM InspectionDefect id ")
        sbQuery.Append("INNER JOIN cte_InspectionDefectSequence ids ON id.InspectionDefectID = ids.InspectionDefectID")
        ' The CTE covers every InspectionDefect row, so each row has a Sequence before the NOT
        ' NULL change is applied.
        cmd.ExecuteCommand(sbQuery.ToString)

        'Make Sequence column NOT NULLABLE
        Dim t = ReferenceTable("InspectionDefect")
        t.DefineIntColumn("Sequence").SetNullable(False)
        t.AlterColumns()
      End If
    End Sub

    ''' <summary>
    ''' Relaxes Action and Detail to accept NULL. The length -1 is repeated so the altered columns
    ''' keep the same declared size.
    ''' </summary>
    Private Sub ConvertInspectionDefectActionAndDetailToNullable_OSCA_5758()
      Dim table = ReferenceTable("InspectionDefect")
      table.DefineNVarCharColumn("Action", -1).SetNullable(True)
      table.DefineNVarCharColumn("Detail", -1).SetNullable(True)
      table.AlterColumns()
    End Sub

    Private Sub AddSynchronisedByGatewayToClientWorkflowTable_OSCA_6330()
      Dim table = ReferenceTable("ClientWorkflow")
      ' The column is NOT NULL with a default of 0, so SQL Server fills 0 into existing
      ' ClientWorkflow rows when it adds the column.
      table.DefineIntColumn("SynchronisedByGateway").SetNullable(False).SetDefaultConstraintValue("0")
      table.AddColumns()
    End Sub

    Private Sub AddGatewayProblemColumnsToClientWorkflowTable_OSCA_6646()
      Dim table = ReferenceTable("ClientWorkflow")
      ' GatewayWithProblem starts at 0 for existing rows. GatewayProblem stays NULL until text is
      ' written to it.
      table.DefineIntColumn("GatewayWithProblem").SetNullable(False).SetDefaultConstraintValue("0")
      table.DefineNVarCharColumn("GatewayProblem", -1).SetNullable(True)
      table.AddColumns()
    End Sub

    ''' <summary>
    ''' Sets up the system stoppage service types, keyed by SystemCode. Each insert is guarded, so
    ''' running it again adds nothing.
    ''' </summary>
    Private Sub AddSystemStoppageServiceTypesToServiceTypeTable_OSCA_6738()
      Dim table = ReferenceTable("ServiceType")

      'Update existing Stoppage Service Type
      If Exists("SELECT 'x' FROM dbo.ServiceType WHERE SystemCode = 'Stoppage'") Then
        ' An existing plain Stoppage row is renamed in place rather than replaced. This keeps its
        ' ServiceTypeID, so rows that already reference it stay valid.
        table.UpdateRecords("t").Set("Description", "Stoppage (Not Set)").Set("SystemCode", "Stoppage (Not Set)").Where("SystemCode = 'Stoppage'").Commit("Updating Stoppage Service Type: Stoppage (Not Set)")
      Else
        If Not Exists("SELECT 'x' FROM dbo.ServiceType WHERE SystemCode = 'Stoppage (Not Set)'") Then
          ' On a database without the legacy row, a new one is inserted with a fresh GUID, unless
          ' an earlier run already created it.
          table.InsertRecord().Set("ServiceTypeID", Guid.NewGuid, True).Set("Description", "Stoppage (Not Set)", False).Set("SystemCode", "Stoppage (Not Set)", False).Commit("Inserting Stoppage Service Type: Stoppage (Not Set)")
        End If
      End If

      'Insert Stoppage (Non-Reportable) Service Type
      If Not Exists("SELECT 'x' FROM dbo.ServiceType WHERE SystemCode = 'Stoppage (Non-Reportable)'") Then
        table.InsertRecord().Set("ServiceTypeID", Guid.NewGuid, True).Set("Description", "Stoppage (Non-Reportable)", False).Set("SystemCode", "Stoppage (Non-Reportable)", False).Commit("Inserting Stoppage Service Type: Stoppage (Non-Reportable)")
      End If

      'Insert Stoppage [Claimable (Include EoT)] Service Type
      If Not Exists("SELECT 'x' FROM dbo.ServiceType WHERE SystemCode = 'Stoppage [Claimable (Include EoT)]'") Then
        table.InsertRecord().Set("ServiceTypeID", Guid.NewGuid, True).Set("Description", "Stoppage [Claimable (Include EoT)]", False).Set("SystemCode", "Stoppage [Claimable (Include EoT)]", False).Commit("Inserting Stoppage Service Type: Stoppage [Claimable (Include EoT)]")
      End If

      'Insert Stoppage [Claimable (Not Include EoT)] Service Type
      If Not Exists("SELECT 'x' FROM dbo.ServiceType WHERE SystemCode = 'Stoppage [Claimable (Not Include EoT)]'") Then
        table.InsertRecord().Set("ServiceTypeID", Guid.NewGuid, True).Set("Description", "Stoppage [Claimable (Not Include EoT)]", False).Set("SystemCode", "Stoppage [Claimable (Not Include EoT)]", False).Commit("Inserting Stoppage Service Type: Stoppage [Claimable (Not Include EoT)]")
      End If
      table = Nothing
    End Sub

    ''' <summary>
    ''' Replaces Message.CreatedDate with CreatedOnUTC, but only when CreatedOnUTC was newly added.
    ''' </summary>
    Private Sub ConvertMessageCreatedDateToUTC_OSCA_1251()
      Dim tzLocalTime As Date = Date.Now
      Dim tzZonedTime As Date = TimeZoneInfo.ConvertTimeToUtc(tzLocalTime)
      Dim table = ReferenceTable("Message")
      ' The NOT NULL default gives every existing row a value at once, which the UPDATE below then
      ' overwrites.
      table.DefineDateTimeColumn("CreatedOnUTC").SetNullable(False).SetDefaultConstraintValue("'1970-01-01'")
      If table.AddColumns.Any Then
        Dim cmd = New SqlCustomCommand(Me)
        Dim sbCommand As New Text.StringBuilder(256)
        sbCommand.Append("UPDATE Message ")
        ' Shifts each row by the server's current local-to-UTC offset in seconds. For example, at
        ' UTC+10 the DATEDIFF is -36000, so 14:00 local becomes 04:00. The single offset taken at
        ' run time is applied to every row.
        sbCommand.Append("SET CreatedOnUTC = DATEADD(second, DATEDIFF(second, GETDATE(), GETUTCDATE()), CreatedDate)")
        cmd.ExecuteCommand(sbCommand.ToString)
        ' The drop must come after the UPDATE, because the UPDATE reads CreatedDate.
        table.DropColumn("CreatedDate")
      End If
      table = Nothing
    End Sub

    ''' <summary>
    ''' Creates a table of defect requests raised against a Job. The requests are removed with the
    ''' Job through a cascade.
    ''' </summary>
    Private Sub CreateJobClientPortalDefectRequestTable_OSCA_6794()
      Dim table = DefineTable("JobClientPortalDefectRequest")
      table.DefineUniqueIdentifierColumn("DefectRequestID").SetPrimaryKey()
      table.DefineUniqueIdentifierColumn("JobID").SetForeignKey(ReferenceTableColumn("Jobs", "JobID"), SqlForeignKey.ForeignKeyDeleteRuleEnum.Cascade)
      table.DefineNVarCharColumn("DefectDescription", 250)
      table.DefineNVarCharColumn("DefectDetail", -1)
      table.DefineNVarCharColumn("DefectAction", -1)

      'Response
      table.DefineIntColumn("ResponseState").SetDefaultConstraintValue("0")
      table.DefineNVarCharColumn("ResponseNote", 250).SetNullable(True)
      table.DefineDateTimeColumn("RespondedOnUTC").SetNullable(True)
      table.DefineNVarCharColumn("RespondedBy", -1).SetNullable(True)

      'Requested
      table.DefineDateTimeColumn("RequestedOnUTC")
      table.DefineNVarCharColumn("RequestedBy", -1)
      table.DefineNVarCharColumn("RequestedByEmail", 250)

      'Defect
      table.DefineUniqueIdentifierColumn("DefectID").SetNullable(True).SetForeignKey(ReferenceTableColumn("JobActivity", "ActivityID"), SqlForeignKey.ForeignKeyDeleteRuleEnum.SetNull)

      table.CreateTable()
    End Sub

    Private Sub AddWarningWhenClientWorkflowNameTooLongEnumValueToCodeTable_OSCA_6854()
      Dim table = ReferenceTable("Code")
      ' The Exists guard on the DomainNumber and CodeNumber pair stops a rerun from inserting a
      ' duplicate. Boolean1 starts at 0.
      If Not Exists("SELECT NULL FROM dbo.Code WHERE DomainNumber = 27 And CodeNumber = 6") Then
        table.InsertRecord().Set("DomainNumber", 27, True).Set("CodeNumber", 6, True).
          Set("Name", "Warn When Client Workflow Names Are Too Long", False).
          Set("Description", "'Boolean1 indicates that a warning will be displayed if a Workflow Name is too long for Databuild'", False).
          Set("Boolean1", 0, False).
          Commit("Inserting into Databuild Options Domain the value: 'WarnWhenClientWorkflowNamesAreTooLong'  ")
      End If
      table = Nothing
    End Sub

    Private Sub AddAutoAssignLoggedInUserToUserTable_OSCA_6862()
      Dim table = ReferenceTable("User")
      ' Uses a fixed UserID instead of a new GUID, so the row has the same key in every database
      ' and this check can find it. It is inserted as an active placeholder user.
      If Not Exists("SELECT NULL FROM dbo.[User] WHERE UserID = '7672F3AA-FC86-4695-B567-F149F7EADDDA'") Then
        table.InsertRecord().
              Set("UserID", "7672F3AA-FC86-4695-B567-F149F7EADDDA", True).
              Set("LogonName", "Auto Assign Logged In User", False).
              Set("LoggedOn", 0, False).
              Set("IsActive", 1, False).
              Set("IsPlaceHolder", 1, False).
              Set("Password", "PASSWORD_HASH_PLACEHOLDER", False).
              Set("WorkPrimaryCommunicationMethod", 0, False).
              Set("CanSyncOffline", 0, False).
              Set("AutoScreenOpenOnLogon", 0, False).
              Commit("Inserting 'Auto Assign Logged In User' System User into User Table")
      End If
      table = Nothing
    End Sub

    Private Sub RenameDocumentsPrimaryKey_OSCA_7066()
      Dim table = ReferenceTable("Documents")
      ' Renames the Documents primary key constraint from PK_Reports to PK_Documents, only when
      ' the old name is still present. A later run therefore does nothing.
      If Exists("SELECT * FROM INFORMATION_SCHEMA.KEY_COLUMN_USAGE WHERE CONSTRAINT_NAME = 'PK_Reports' AND TABLE_NAME = 'Documents'") Then
        Dim cmd = New SqlCustomCommand(Me)
        Dim sbQuery As New Text.StringBuilder(256)
        sbQuery.Append("EXEC sp_rename '[dbo].[Documents].[PK_Reports]', 'PK_Documents'")
        cmd.ExecuteCommand(sbQuery.ToString)
      End If
    End Sub

    ''' <summary>
    ''' Drops the JobDollarValue and WorkflowTemplateDollarValue tables, in that order.
    ''' </summary>
    Private Sub RemoveUnusedCashTrackTables_OSCA_7566()
      Dim table = ReferenceTable("JobDollarValue")
      table.DropTable()
      table = ReferenceTable("WorkflowTemplateDollarValue")
      table.DropTable()
    End Sub

    Private Sub RemoveHideCashTrackFromCodeTable_OSCA_7567()
      'Remove Enum Code option
      Dim table = ReferenceTable("Code")
      ' Deletes the Code row with DomainNumber 0 and CodeNumber 24 when it exists.
      If Exists("SELECT NULL FROM dbo.Code WHERE DomainNumber = 0 AND CodeNumber = 24") Then
        table.DeleteRecords("t").Where("DomainNumber = 0 AND CodeNumber = 24").Commit(" 'HideCashTrack' From dbo.Code")
      End If
      table = Nothing
    End Sub

    Private Sub CreateOscClientPortalUser_OSCA_7690()
      ' Inserts an active placeholder user with a fixed UserID and the same flag values as the
      ' auto-assign user above. No existence check comes first.
      ReferenceTable("User").InsertRecord.
        Set("UserID", "cc133b68-ae34-4561-95d2-c9ae3db8ab9c", True).
        Set("LogonName", "OSC Client Portal", False).
        Set("Password", "PASSWORD_HASH_PLACEHOLDER", False).
        Set("WorkPrimaryCommunicationMethod", 0, False).
        Set("CanSyncOffline", 0, False).
        Set("AutoScreenOpenOnLogon", 0, False).
        Set("LoggedOn", 0, False).
        Set("IsActive", 1, False).
        Set("IsPlaceHolder", 1, False).
        Commit("Creating OSC Client Portal")
    End Sub

    Private Sub CreateClusteredIndexOnJobActivit_JobActivityType_OSCA_7887()
      Dim table = ReferenceTable("JobActivity")
      ' Indexes JobActivity on JobActivityType. ActivityID and VariationID go to CreateIndex as a
      ' separate, second column set.
      CreateIndex(table.GetSelf, {ReferenceTableColumn("JobActivity", "JobActivityType")}, Nothing, False,
        {ReferenceTableColumn("JobActivity", "ActivityID"), ReferenceTableColumn("JobActivity", "VariationID")})
      table = Nothing
    End Sub

    ''' <summary>
    ''' Changes only the Description of the two claimable stoppage types. SystemCode is left
    ''' untouched, so lookups by SystemCode still match.
    ''' </summary>
    Private Sub RenameSystemStoppageTypes_OSCA_7943()
      Dim table = ReferenceTable("ServiceType")

      'Update Current Stoppage Service Type
      If Exists("SELECT 'x' FROM dbo.ServiceType WHERE SystemCode = 'Stoppage [Claimable (Not Include EoT)]'") Then
        table.UpdateRecords("t").Set("Description", "Stoppage (Claimable not using Contract Incl. EOT Days)").Where("SystemCode = 'Stoppage [Claimable (Not Include EoT)]'").Commit("Renaming Stoppage Service Type: Stoppage (Claimable not using Contract Incl. EOT Days)")
      End If
      If Exists("SELECT 'x' FROM dbo.ServiceType WHERE SystemCode = 'Stoppage [Claimable (Include EoT)]'") Then
        table.UpdateRecords("t").Set("Description", "Stoppage (Claimable using Contract Incl. EOT Days)").Where("SystemCode = 'Stoppage [Claimable (Include EoT)]'").Commit("Renaming Stoppage Service Type: Stoppage (Claimable using Contract Incl. EOT Days)")
      End If
      table = Nothing
    End Sub

    Private Sub AddLastUpdatedAuditColumnsToDocumentTemplateTable_OSCA_7979()
      Dim table = ReferenceTable("DocumentTemplate")
      ' New template rows get the current UTC time and 'Unknown' from these defaults.
      table.DefineDateTimeColumn("LastUpdatedOnUTC").SetDefaultConstraintValue("GETUTCDATE()")
      table.DefineNVarCharColumn("LastUpdatedBy", 50).SetDefaultConstraintValue("('Unknown')")
      ' Runs only on the run that adds the columns, so later runs never overwrite real audit
      ' values with the fixed initial date.
      If table.AddColumns.Any Then
        Dim tuUpdate = table.UpdateRecords("t")
        tuUpdate.Set("LastUpdatedOnUTC", "1/1/2000")
        'enables UPDATE to run on all rows
        tuUpdate.SetIsWholeTableUpdate(True)
        'now perform the update
        tuUpdate.Commit("Initialising Document Template Last Updated On date to 1/1/2000")
      End If
      table = Nothing
    End Sub

    Private Sub AddLastGeneratedAuditColumnsToDocumentTemplateTable_OSCA_7982()
      Dim table = ReferenceTable("DocumentTemplate")
      table.DefineDateTimeColumn("LastGeneratedOnUTC").SetDefaultConstraintValue("GETUTCDATE()")
      table.DefineNVarCharColumn("LastGeneratedBy", 50).SetDefaultConstraintValue("('Unknown')")
      ' Same pattern as the last-updated columns. Existing templates get the fixed initial date
      ' only when the columns are first added.
      If table.AddColumns.Any Then
        Dim tuUpdate = table.UpdateRecords("t")
        tuUpdate.Set("LastGeneratedOnUTC", "1/1/2000")
        'enables UPDATE to run on all rows
        tuUpdate.SetIsWholeTableUpdate(True)
        'now perform the update
        tuUpdate.Commit("Initialising Document Template Last Generated On date to 1/1/2000")
      End If
      table = Nothing
    End Sub

    Private Sub AddClientPortalColumnsToMessage_OSCA_7557()
      Dim table = ReferenceTable("Message")
      ' Both columns are nullable, so existing messages need no values.
      table.DefineNVarCharColumn("ClientPortalFromName", -1).SetNullable(True)
      table.DefineNVarCharColumn("ClientPortalFromEmail", 250).SetNullable(True)
      table.AddColumns()
    End Sub

    ''' <summary>
    ''' Makes both last-generated columns nullable and drops their defaults. New templates then have
    ''' no generated time or user until one is written.
    ''' </summary>
    Private Sub MakeDocumentTemplateLastGeneratedAuditColumnsNullable_OSCA_8109()
      Dim table = ReferenceTable("DocumentTemplate")
      table.DefineDateTimeColumn("LastGeneratedOnUTC").SetNullable(True).SetDropDefaultConstraintValue(True)
      table.DefineNVarCharColumn("LastGeneratedBy", 50).SetNullable(True).SetDropDefaultConstraintValue(True)
      table.AlterColumns()
    End Sub

    Private Sub AddIsPublicDashboardFlagColumnToDashboardTable_OSCA_8157()
      Dim table = ReferenceTable(DashboardSchema, "Dashboard")
      ' Existing and new dashboards default to 0 for IsPublicDashboard.
      table.DefineBitColumn("IsPublicDashboard").SetDefaultConstraintValue("0")
      table.AddColumns()
    End Sub

    Private Sub AddRequiresDetailColumnToInspectionQuestionTable_OSCA_8202()
      Dim table = ReferenceTable("InspectionQuestion")
      ' Existing and new questions default to 0 for RequiresDetail.
      table.DefineIntColumn("RequiresDetail").SetDefaultConstraintValue("0")
      table.AddColumns()
    End Sub

    Private Sub AddRequiresPhotoColumnToInspectionQuestionTable_OSCA_8218()
      Dim table = ReferenceTable("InspectionQuestion")
      ' Existing and new questions default to 0 for RequiresPhoto.
      table.DefineIntColumn("RequiresPhoto").SetDefaultConstraintValue("0")
      table.AddColumns()
    End Sub

    ''' <summary>
    ''' Creates a mapping table between a chart and several report columns. The two-column primary
    ''' key allows each chart and column pair only once. Deleting either the Chart or the
    ''' ReportWorkflowColumn removes the mapping rows.
    ''' </summary>
    Private Sub CreateChartMultipleValueColumnMappingTable_OSCA_8238()
      Dim link = DefineTable(DashboardSchema, "ChartMultipleValueColumns")
      link.DefineUniqueIdentifierColumn("ParentChartID").SetPrimaryKey().SetForeignKey(ReferenceTableColumn(DashboardSchema, "Chart", "ChartID"), SqlForeignKey.ForeignKeyDeleteRuleEnum.Cascade)
      link.DefineUniqueIdentifierColumn("ReportColumnID").SetPrimaryKey().SetForeignKey(ReferenceTableColumn("ReportWorkflowColumn", "ReportColumnID"), SqlForeignKey.ForeignKeyDeleteRuleEnum.Cascade)
      link.CreateTable()
    End Sub

    Private Sub AddRefreshIntervalColumnToChartTable_OSCA_8252()
      Dim chartTable = ReferenceTable(DashboardSchema, "Chart")
      ' Declares RefreshInterval with the same -1 default that
      ' AddAdditionalDashboardChartColumns_OSCA_7702 uses.
      chartTable.DefineIntColumn("RefreshInterval").SetDefaultConstraintValue("-1")
      chartTable.AddColumns()
    End Sub

    ''' <summary>
    ''' Deletes stored control states for three forms. Only for frmOptions is a control name,
    ''' dgrvDefectReportColumns, also passed.
    ''' </summary>
    Private Sub ResetControlStates()
      DeleteControlStates("frmOptions", "dgrvDefectReportColumns")
      DeleteControlStates("frmActivityReschedule")
      DeleteControlStates("frmServiceProviderComplianceReport")
    End Sub

  End Class

End Class
