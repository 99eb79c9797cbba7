' Schema and data migration steps for database versions 74 to 76, held as nested script classes of
' the schema manager. The version 74 class holds only reusable actions: idempotent index creation,
' permission grants, control state deletion, function ID renaming and column migration. The
' version 75 and 76 classes report their version number and run their actions in a fixed order
' from ExecuteSQLScriptStub. Each schema change first defines columns or keys on a table object
' and then applies them with AddColumns, CreateTable, AlterColumns or AddForeignKeys, while data
' updates are committed with a descriptive message. In version 76 the widget info table is created
' before the tables and columns that depend on it.
Imports System.Data.SqlClient
Imports FenvoRix.Foundation

Partial Public NotInheritable Class OscDatabaseSchemaManagement
  Inherits DatabaseSchemaManagement

#Region "Nested Classes"

#Region " OSC SQL Script 74 "

  Partial Private NotInheritable Class OscSqlScript74
    Inherits OscSqlScriptV2

#Region " Actions "

    ''' <summary>
    ''' Creates an index only when one with the resolved name is not already on the table. It counts
    ''' every call as a possible change and only a created index as an actual change, so reruns are
    ''' reported as skips. When includedColumns is given, those columns are added as non-key INCLUDE
    ''' columns.
    ''' </summary>
    Private Sub CreateIndex(table As CsSqlScriptV2.SqlTable,
                              indexColumns As CsSqlScriptV2.SqlColumn(),
                              Optional indexName As String = Nothing,
                              Optional clustered As Boolean = False,
                              Optional includedColumns As CsSqlScriptV2.SqlColumn() = Nothing)

      ' Column names are used both to build the default index name and to write the key column
      ' list, so they are pulled out once.
      Dim indexColumnNames As List(Of String) = indexColumns.Select(Function(x) x.ColumnName).ToList()

      'If index name is empty/null then build from index columns and table name
      If String.IsNullOrEmpty(indexName) Then
        ' For example, table Job with columns ClientID and StatusID gives
        ' IX_Job_ClientID_StatusID. Two calls on the same columns in the same order therefore
        ' resolve to the same name, and the existence check below skips the second one.
        indexName = "IX_" + table.TableName + "_" + String.Join("_", indexColumnNames)
      End If

      ' The check matches on both the table's object ID and the index name in sysindexes, so an
      ' index with the same name on another table does not block creation here.
      If Not Exists($"SELECT NULL FROM sysindexes WHERE id = OBJECT_ID(N'[{table.TableName}]') AND name = N'{indexName}'") Then

        Dim message As String
        ' The message is built before execution but printed only after ExecuteCommand returns, so
        ' a failed CREATE INDEX is never reported as done.
        If clustered Then
          message = $"Creating clustered index '{indexName}' on the '{table.TableName}' table with the following columns '{String.Join("', '", indexColumnNames)}'."
        Else
          message = $"Creating non clustered index '{indexName}' on the '{table.TableName}' table with the following columns '{String.Join("', '", indexColumnNames)}'."
        End If
        With New CsSqlScriptV2.SqlCustomCommand(Me)
          Dim sql As New Text.StringBuilder
          sql.AppendLine(
            $"CREATE {If(clustered, "CLUSTERED", "NONCLUSTERED")} INDEX [{indexName}] ON {table.TableName}")
          sql.AppendLine("(")
          ' Every key column is bracketed and sorted ascending, one per line and separated by
          ' commas; no per-column sort order is supported.
          sql.AppendLine(String.Join($",{vbNewLine}", indexColumnNames.Select(Function(c As String) $"{vbTab}[{c}] ASC")))
          sql.AppendLine(")")
          ' The null-conditional check treats both Nothing and an empty array as no included
          ' columns, so the INCLUDE clause is left out.
          If includedColumns?.Any() Then
            ' The INCLUDE list follows the closing parenthesis of the key list, which is the order
            ' SQL Server requires.
            sql.AppendLine("INCLUDE (").Append(String.Join(",", includedColumns.Select(Function(x) x.ColumnName))).Append(")")
          End If
          .ExecuteCommand(sql.ToString())
        End With

        OnPrint(message)
        IncrementActualChanges()

      Else
        OnPrint($"SKIPPING: Creating index '{indexName}' on the '{table.TableName}' table. Reason: Already Exists.")
      End If

      ' This runs on both branches so that possible changes always count each attempted index.
      IncrementPossibleChanges()

    End Sub

    ''' <summary>
    ''' Grants or denies one permission to the group found by its SystemCode. With permissionToAdd
    ''' X, group ADMIN and canAccess False, the default alias is: Adding Deny 'X' to System
    ''' Permission Group 'ADMIN'.
    ''' </summary>
    Private Sub AddPermissionToSystemGroup _
        (permissionGroupSystemCode As String, permissionToAdd As String,
         Optional canAccess As Boolean = True, Optional alterationAlias As String = Nothing)
      If String.IsNullOrWhiteSpace(alterationAlias) Then
        alterationAlias = $"Adding {If(canAccess, "Allow ", "Deny ")}'{permissionToAdd}' to System Permission Group '{permissionGroupSystemCode}'"
      End If

      ' The group ID is read first because PermissionGroupPermission is keyed by ID, not by
      ' SystemCode.
      Dim permissionGroupID As Guid = [Select](Of Guid)("PermissionGroupID", "FROM PermissionGroup WHERE SystemCode = '" & permissionGroupSystemCode & "'")
      ReferenceTable("PermissionGroupPermission").InsertRecord() _
      .Set("PermissionGroupID", permissionGroupID, True) _
      .Set("PermissionID", permissionToAdd, True) _
      .Set("CanAccess", canAccess, False) _
      .Commit(alterationAlias)

    End Sub

    ''' <summary>
    ''' Deletes saved control layout rows for a form. When controlName is Nothing, the pattern
    ''' becomes '%%', which matches every row of the form that has a non-null ControlName.
    ''' </summary>
    Private Sub DeleteControlStates _
      (formName As String, Optional controlName As String = Nothing)
      ReferenceTable("ControlState").DeleteRecords("t").Where("FormName = '" & formName & "' AND ControlName LIKE '%" & controlName & "%'").Commit("Deleting ControlState for Form: '" & formName & "' Control: '" & controlName & "' ")
    End Sub

    ''' <summary>
    ''' Points every stored reference to a system function at a new ID. It covers report workflow
    ''' columns, function expression values and custom controls, and matches the old ID exactly in
    ''' each.
    ''' </summary>
    Private Sub RenameSystemFunctionReference(oldFunctionID As String, newFunctionID As String)

      ' Each table gets its own update object, and each update is committed separately, so an
      ' update that has already run stays applied even if a later one fails.
      Dim reportWorkflowColumnUpdate As CsSqlScriptV2.SqlUpdateRow = ReferenceTable("ReportWorkflowColumn").UpdateRecords("t")
      reportWorkflowColumnUpdate.Set("FunctionID", newFunctionID).Where("FunctionID", Op.Equals, oldFunctionID)
      reportWorkflowColumnUpdate.Commit("Renaming JobVariation_CreationTime to JobVariation_CreatedOn")

      Dim functionExpressionUpdate As CsSqlScriptV2.SqlUpdateRow = ReferenceTable("FunctionExpression").UpdateRecords("t")
      functionExpressionUpdate.Set("Value", newFunctionID).Where("Value", Op.Equals, oldFunctionID)
      functionExpressionUpdate.Commit("Renaming JobVariation_CreationTime to JobVariation_CreatedOn")

      Dim customControlUpdate As CsSqlScriptV2.SqlUpdateRow = ReferenceTable("CustomControl").UpdateRecords("t")
      customControlUpdate.Set("SystemFunctionID", newFunctionID).Where("SystemFunctionID", Op.Equals, oldFunctionID)
      customControlUpdate.Commit("Renaming JobVariation_CreationTime to JobVariation_CreatedOn")


    End Sub

    ''' <summary>
    ''' Replaces a column with a new definition by copying its data. newColumn must already be
    ''' defined on sqlTable, because AddColumns takes no argument and adds the table's defined
    ''' columns. Nothing is changed when the original column is missing, which lets a rerun pass
    ''' through.
    ''' </summary>
    Private Sub MigrateColumnAction(sqlTable As CsSqlScriptV2.SqlTable, newColumn As CsSqlScriptV2.SqlColumn, originalColumnName As String, makeNullable As Boolean)

      ' The existence test guards the copy: once the original has been dropped, a later run skips
      ' straight to clearing the table information.
      If sqlTable.GetColumn(originalColumnName).Exists() Then

        'Create a copy of the original column
        sqlTable.AddColumns()

        'Populate the copy with the values from the original
        Call New CsSqlScriptV2.SqlCustomCommand(Me).ExecuteCommand($"UPDATE [{sqlTable.TableName}] SET {newColumn.ColumnName} = {originalColumnName}")

        ' The new column is made nullable only after the copy has run.
        If makeNullable Then
          newColumn.SetNullable(makeNullable)
          sqlTable.AlterColumns()
        End If
        'Remove the original column
        sqlTable.GetColumn(originalColumnName)
        ' The original column is dropped last, after its values are in the new column, so no data
        ' is lost before the copy completes.
        sqlTable.DropColumns()
      End If

      ' This runs whether or not the migration happened.
      sqlTable.ClearTableInformation()

    End Sub

#End Region

  End Class

#End Region

#Region " OSC SQL Script 75 "

  ''' <summary>
  ''' Version 75 reorganises Client Portal message permissions, adds message acknowledgement columns
  ''' and a chart sort direction, seeds the HIA unformatted tags table, and clears stale layouts for
  ''' one form.
  ''' </summary>
  Private NotInheritable Class OscSqlScript75
    Inherits OscSqlScriptV2
    Public Overrides ReadOnly Property SqlScriptVersion As Integer
      Get
        ' This number identifies which schema version this script brings the database to.
        Return 75
      End Get
    End Property

#Region " Context "
    ''' <summary>
    ''' The dashboard tables live in this schema rather than the default one, so references to them
    ''' must pass it explicitly.
    ''' </summary>
    Public ReadOnly Property DashboardSchema() As String
      Get
        Return "oscdash"
      End Get
    End Property

#End Region

    ''' <summary>
    ''' The actions run in this order; the control state reset comes last, after the schema and
    ''' permission changes it follows.
    ''' </summary>
    Protected Overrides Sub ExecuteSQLScriptStub()
      MoveClientPortalMessagePermissionsIntoSubNode_OSCA_8247()
      AddClientPortalAcknowledgColumnsToMessageTable_OSCA_8417()
      AddSortDirectionColumnToChartTable_OSCA_8572()
      CreateAndPopulateHiaUnformattedTagsTable_OSCA_8520()
      ResetControlStates()
    End Sub

#Region " Actions "
    ''' <summary>
    ''' Renames six permission IDs so they sit under new parent nodes, and applies the same renames
    ''' to both group-level and user-level grants so both stay consistent. Each update matches the
    ''' old ID exactly, so a rerun finds no rows, and no rename catches IDs that only share a
    ''' prefix.
    ''' </summary>
    Private Sub MoveClientPortalMessagePermissionsIntoSubNode_OSCA_8247()

      'PermissionGroupPermission
      Dim permissionGroupPermission As CsSqlScriptV2.SqlTable = ReferenceTable("PermissionGroupPermission")

      Dim groupUpdate1 As CsSqlScriptV2.SqlUpdateRow = permissionGroupPermission.UpdateRecords("t")
      ' For example, a group holding ClientPortal_ClientPortalMessages ends up holding
      ' ClientPortal_ClientPortalMessages_AddAndRemoveClientPortalMessages instead.
      groupUpdate1.Set("PermissionID", "ClientPortal_ClientPortalMessages_AddAndRemoveClientPortalMessages")
      groupUpdate1.Where("PermissionID", Op.Equals, "ClientPortal_ClientPortalMessages")
      groupUpdate1.Commit("Reorganising ClientPortal_ClientPortalMessages_AddAndRemoveClientPortalMessages Permission under new Subnode")
      'Should be moving underneath the ClientPortal_ClientPortalMessages_AddAndRemoveClientPortalMessages  node
      Dim groupUpdate2 As CsSqlScriptV2.SqlUpdateRow = permissionGroupPermission.UpdateRecords("t")
      groupUpdate2.Set("PermissionID", "ClientPortal_ClientPortalMessages_AddAndRemoveClientPortalMessages_AddClientPortalMessage")
      groupUpdate2.Where("PermissionID", Op.Equals, "ClientPortal_ClientPortalMessages_AddClientPortalMessage")
      groupUpdate2.Commit("Reorganising ClientPortal_ClientPortalMessages_AddClientPortalMessage Permission under new Subnode")
      'Should be moving underneath the ClientPortal_ClientPortalMessages_AddAndRemoveClientPortalMessages  node
      Dim groupUpdate3 As CsSqlScriptV2.SqlUpdateRow = permissionGroupPermission.UpdateRecords("t")
      groupUpdate3.Set("PermissionID", "ClientPortal_ClientPortalMessages_AddAndRemoveClientPortalMessages_RemoveClientPortalMessage")
      groupUpdate3.Where("PermissionID", Op.Equals, "ClientPortal_ClientPortalMessages_RemoveClientPortalMessage")
      groupUpdate3.Commit("Reorganising ClientPortal_ClientPortalMessages_RemoveClientPortalMessage Permission under new Subnode")
      Dim groupUpdate4 As CsSqlScriptV2.SqlUpdateRow = permissionGroupPermission.UpdateRecords("t")
      groupUpdate4.Set("PermissionID", "ClientPortal_ClientPortalMessages_ClientPortalMessageNotifcations")
      groupUpdate4.Where("PermissionID", Op.Equals, "ClientPortal_ClientPortalMessageNotifcations")
      groupUpdate4.Commit("Reorganising ClientPortal_ClientPortalMessageNotifcations Permission under new Subnode")
      Dim groupUpdate5 As CsSqlScriptV2.SqlUpdateRow = permissionGroupPermission.UpdateRecords("t")
      groupUpdate5.Set("PermissionID", "ClientPortal_ClientPortalMessages_ClientPortalMessageNotifcations_CheckMyJobs")
      groupUpdate5.Where("PermissionID", Op.Equals, "ClientPortal_ClientPortalMessageNotifcations_CheckMyJobs")
      groupUpdate5.Commit("Reorganising ClientPortal_ClientPortalMessageNotifcations_CheckMyJobs Permission under new Subnode")
      Dim groupUpdate6 As CsSqlScriptV2.SqlUpdateRow = permissionGroupPermission.UpdateRecords("t")
      groupUpdate6.Set("PermissionID", "ClientPortal_ClientPortalMessages_ClientPortalMessageNotifcations_CheckAllJobs")
      groupUpdate6.Where("PermissionID", Op.Equals, "ClientPortal_ClientPortalMessageNotifcations_CheckAllJobs")
      groupUpdate6.Commit("Reorganising ClientPortal_ClientPortalMessageNotifcations_CheckAllJobs Permission under new Subnode")

      'UserPermission
      Dim userPermission As CsSqlScriptV2.SqlTable = ReferenceTable("UserPermission")

      ' This repeats the same six mappings for permissions granted directly to users.
      Dim userUpdate1 As CsSqlScriptV2.SqlUpdateRow = userPermission.UpdateRecords("t")
      userUpdate1.Set("PermissionID", "ClientPortal_ClientPortalMessages_AddAndRemoveClientPortalMessages")
      userUpdate1.Where("PermissionID", Op.Equals, "ClientPortal_ClientPortalMessages")
      userUpdate1.Commit("Reorganising ClientPortal_ClientPortalMessages_AddAndRemoveClientPortalMessages Permission under new Subnode")
      'Should be moving underneath the ClientPortal_ClientPortalMessages_AddAndRemoveClientPortalMessages  node
      Dim userUpdate2 As CsSqlScriptV2.SqlUpdateRow = userPermission.UpdateRecords("t")
      userUpdate2.Set("PermissionID", "ClientPortal_ClientPortalMessages_AddAndRemoveClientPortalMessages_AddClientPortalMessage")
      userUpdate2.Where("PermissionID", Op.Equals, "ClientPortal_ClientPortalMessages_AddClientPortalMessage")
      userUpdate2.Commit("Reorganising ClientPortal_ClientPortalMessages_AddClientPortalMessage Permission under new Subnode")
      'Should be moving underneath the ClientPortal_ClientPortalMessages_AddAndRemoveClientPortalMessages  node
      Dim userUpdate3 As CsSqlScriptV2.SqlUpdateRow = userPermission.UpdateRecords("t")
      userUpdate3.Set("PermissionID", "ClientPortal_ClientPortalMessages_AddAndRemoveClientPortalMessages_RemoveClientPortalMessage")
      userUpdate3.Where("PermissionID", Op.Equals, "ClientPortal_ClientPortalMessages_RemoveClientPortalMessage")
      userUpdate3.Commit("Reorganising ClientPortal_ClientPortalMessages_RemoveClientPortalMessage Permission under new Subnode")
      Dim userUpdate4 As CsSqlScriptV2.SqlUpdateRow = userPermission.UpdateRecords("t")
      userUpdate4.Set("PermissionID", "ClientPortal_ClientPortalMessages_ClientPortalMessageNotifcations")
      userUpdate4.Where("PermissionID", Op.Equals, "ClientPortal_ClientPortalMessageNotifcations")
      userUpdate4.Commit("Reorganising ClientPortal_ClientPortalMessageNotifcations Permission under new Subnode")
      Dim userUpdate5 As CsSqlScriptV2.SqlUpdateRow = userPermission.UpdateRecords("t")
      userUpdate5.Set("PermissionID", "ClientPortal_ClientPortalMessages_ClientPortalMessageNotifcations_CheckMyJobs")
      userUpdate5.Where("PermissionID", Op.Equals, "ClientPortal_ClientPortalMessageNotifcations_CheckMyJobs")
      userUpdate5.Commit("Reorganising ClientPortal_ClientPortalMessageNotifcations_CheckMyJobs Permission under new Subnode")
      Dim userUpdate6 As CsSqlScriptV2.SqlUpdateRow = userPermission.UpdateRecords("t")
      userUpdate6.Set("PermissionID", "ClientPortal_ClientPortalMessages_ClientPortalMessageNotifcations_CheckAllJobs")
      userUpdate6.Where("PermissionID", Op.Equals, "ClientPortal_ClientPortalMessageNotifcations_CheckAllJobs")
      userUpdate6.Commit("Reorganising ClientPortal_ClientPortalMessageNotifcations_CheckAllJobs Permission under new Subnode")

    End Sub

    ''' <summary>
    ''' Adds who acknowledged a message in the Client Portal and when. Both columns are nullable so
    ''' that existing messages remain valid without a value.
    ''' </summary>
    Private Sub AddClientPortalAcknowledgColumnsToMessageTable_OSCA_8417()

      Dim tbl As CsSqlScriptV2.SqlTable = ReferenceTable("Message")

      tbl.DefineDateTimeColumn("ClientPortalAcknowledgedOnUTC").SetNullable(True)
      ' The acknowledging user must exist in User. With NoAction as the delete rule, a user still
      ' referenced here cannot be deleted.
      tbl.DefineUniqueIdentifierColumn("ClientPortalAcknowledgedByID").
       SetNullable(True).SetForeignKey(ReferenceTableColumn("User", "UserID"), CsSqlScriptV2.SqlForeignKey.ForeignKeyDeleteRuleEnum.NoAction, Nothing)

      ' Both columns defined above are added in this single call.
      tbl.AddColumns()

    End Sub

    ''' <summary>
    ''' The default of 0 gives existing chart rows a value for the new column.
    ''' </summary>
    Private Sub AddSortDirectionColumnToChartTable_OSCA_8572()
      Dim tbl As CsSqlScriptV2.SqlTable = ReferenceTable(DashboardSchema, "Chart")
      tbl.DefineIntColumn("SortDirection").SetDefaultConstraintValue("0")
      tbl.AddColumns()
    End Sub

    ''' <summary>
    ''' Creates the tag lookup table and fills it only when CreateTable reports that it created the
    ''' table, so a rerun does not insert duplicate tags.
    ''' </summary>
    Private Sub CreateAndPopulateHiaUnformattedTagsTable_OSCA_8520()
      Dim tableName As String = "HiaContractsOnlineUnformattedTags"
      Dim columnName As String = "Tag"
      Dim table As CsSqlScriptV2.SqlTable = DefineTable(tableName)
      table.DefineNVarCharColumn(columnName, 500)
      If table.CreateTable() Then
        ' Each tag already carries its own single quotes, so the list can be joined directly into
        ' SQL literals.
        Dim tagsList As New List(Of String)
        tagsList.Add("'hia:payment_price / deposit'")
        tagsList.Add("'hia:payment_price / total_ex_gst'")
        tagsList.Add("'hia:payment_price / total_inc_gst'")
        tagsList.Add("'hia:payment_price / gst'")
        tagsList.Add("'hia:funding_list / item / approval_period'")
        tagsList.Add("'hia:damages / late_completion_daily'")
        tagsList.Add("'hia:damages / liquidated_daily'")
        tagsList.Add("'hia:damages / late_completion_percentage'")
        tagsList.Add("'hia:damages / late_payment_percentage'")
        tagsList.Add("'hia:damages / delay_daily'")
        ' Joining with "), (" builds one multi-row VALUES clause, for example VALUES ('a'), ('b'),
        ' which inserts all ten tags in one statement.
        Call New CsSqlScriptV2.SqlCustomCommand(Me).ExecuteCommand($"INSERT INTO [{tableName}] ({columnName}) VALUES ({String.Join("), (", tagsList)})")
      End If
    End Sub

    Private Sub ResetControlStates()
      ' Passing Nothing as the control name clears every saved control state row for this form
      ' that has a non-null control name.
      DeleteControlStates("frmClientPortalMessageDetails", Nothing)
    End Sub
    ''' <summary>
    ''' This is a copy of the version 74 helper with the same pattern rule, which this class needs
    ''' because it inherits from OscSqlScriptV2 rather than from the version 74 class.
    ''' </summary>
    Private Sub DeleteControlStates _
      (formName As String, Optional controlName As String = Nothing)
      ReferenceTable("ControlState").DeleteRecords("t").Where("FormName = '" & formName & "' AND ControlName LIKE '%" & controlName & "%'").Commit("Deleting ControlState for Form: '" & formName & "' Control: '" & controlName & "' ")
    End Sub

#End Region

  End Class

#End Region

#Region " OSC SQL Script 76 "

  Partial Private NotInheritable Class OscSqlScript76
    Inherits OscSqlScriptV2
    Public Overrides ReadOnly Property SqlScriptVersion As Integer
      Get
        ' This number identifies which schema version this script brings the database to.
        Return 76
      End Get
    End Property

    ''' <summary>
    ''' The order matters: UserNotificationWidgetInfo is created before the alert column table that
    ''' references it, and RebuildAlertColumnTable runs after AddAlertNoficiationColumnTable so that
    ''' it can replace the table created there.
    ''' </summary>
    Protected Overrides Sub ExecuteSQLScriptStub()
      RenameServiceProviderEntityTypeDomainDescription_OSCA_8676()
      AddDatabaseVersionCodeChanges_OSCA_8536()
      CreateDocumentDirectoryNumberSequences_OSCA_8733()
      SetServiceProviderEntityTypesCodeSequencesToInteger1Value_OSCA_8750()
      AddFileLastWriteTimeUtcCacheColumntoDocumentTable_OSCA_8971()
      AddInspectionReportSystemTemplate_OSC_8831()
      DropJobIDColumnFromSync_OSCA_9115()
      AddInpsectionTemplateColumnToServiceTable_OSCA_9204()
      RenameNotSetStoppageTypesAgain_OSCA_9253()
      ChangeServiceTypeGuidsToConstants_OSCA_6944()
      AddCachedMetaDataProcessorLastRunTimeCode_OSCA_9248()
      AddFileLastWriteTimeUtcCacheColumnToHistoricDocumentHistoricFileTable_OSCA_9175()
      AddDocumentOptionExpandAllCode_OSCA_9295()
      AddServiceTypesTable_OSCA_9390()
      MoveSchemaOwnershipForOscDash_OSCA_9400()
      AddForignKeyFromInspectionAnswerToInspectionLocation_OSCA_9456()
      AddCentralizedNotificationLayoutToUser_OSCA_9573()
      AddNotificationWidgetInfoTable_OSCA_9575()
      AddClientActivityForeignKeyConstraint_OSCA_9602()
      AddUserNotificationWidgetInfoUserTable_OSCA_9592()
      AddAlertNoficiationColumnTable_OSCA_9694()
      AddRefreshIntervalToWidgetInfo_OSCA_9723()
      RebuildAlertColumnTable_OSCA_9773()
      UpdateMessageCreatedOnUTCDefaultConstraint_OSCA_9164()
      AddPersonActivityForeignKeyConstraint_OSCA_9800()
      AddTitleColumnToUserNotificationWidgetInfoTable_OSCA_9837()
      UpdateDocumentTemplatesPath_OSCA_9517()
      CreateInspectionAnswerDefectServiceTypesTable_OSCA_9793()
      ReplaceInspectionAnswerDefectServiceTypesTable_OSCA_9997()
      ResetControlStates()
    End Sub

#Region " Actions "

    ''' <summary>
    ''' Adds a named foreign key from an existing PredecessorID column to PersonActivity.ActivityID.
    ''' With NoAction, an activity that is still referenced as a predecessor cannot be deleted.
    ''' </summary>
    Private Sub AddPersonActivityForeignKeyConstraint_OSCA_9800()
      Dim sqlTable As CsSqlScriptV2.SqlTable = ReferenceTable("PersonActivityPredecessor")
      sqlTable.GetColumn("PredecessorID").SetForeignKey _
      (ReferenceTableColumn("PersonActivity", "ActivityID"),
       CsSqlScriptV2.SqlForeignKey.ForeignKeyDeleteRuleEnum.NoAction, "FK_PredecessorID_PersonActivity_ActivityID")
      sqlTable.AddForeignKeys()

    End Sub

    ''' <summary>
    ''' Redefines CreatedOnUTC as not nullable with getutcdate() as its default. The drop flag is
    ''' set on the same definition before the new default value, and AlterColumns applies the whole
    ''' definition.
    ''' </summary>
    Private Sub UpdateMessageCreatedOnUTCDefaultConstraint_OSCA_9164()
      Dim tbl As CsSqlScriptV2.SqlTable = ReferenceTable("Message")
      tbl.DefineDateTimeColumn("CreatedOnUTC").SetNullable(False).SetDropDefaultConstraintValue(True).SetDefaultConstraintValue("getutcdate()")
      tbl.AlterColumns()
    End Sub

    ''' <summary>
    ''' The table is dropped only when it still has NotificationProperty, which is the shape created
    ''' by AddAlertNoficiationColumnTable. It is then defined again with the new columns, so on a
    ''' rerun the drop is skipped.
    ''' </summary>
    Private Sub RebuildAlertColumnTable_OSCA_9773()

      With ReferenceTable("UserNotificationWidgetInfoColumn")
        If .GetColumn("NotificationProperty").Exists() Then
          .DropTable()
        End If
      End With

      Dim sqlTable As CsSqlScriptV2.SqlTable = DefineTable("UserNotificationWidgetInfoColumn")
      ' Unlike the earlier shape, the primary key here has no NEWID() default, so inserts must
      ' supply WidgetColumnID.
      sqlTable.DefineUniqueIdentifierColumn("WidgetColumnID").SetPrimaryKey(Nothing, SortOrder.Ascending)
      sqlTable.DefineIntColumn("ColumnType")
      ' With Cascade, deleting a widget also deletes its column rows.
      sqlTable.DefineUniqueIdentifierColumn("WidgetID").SetForeignKey(ReferenceTableColumn("UserNotificationWidgetInfo", "WidgetID"), CsSqlScriptV2.SqlForeignKey.ForeignKeyDeleteRuleEnum.Cascade, Nothing)
      ' Both alert column values are nullable, presumably so a row can fill in only the one that
      ' matches its ColumnType.
      sqlTable.DefineIntColumn("MyAlertsColumn").SetNullable(True)
      sqlTable.DefineIntColumn("AlertColumn").SetNullable(True)
      sqlTable.CreateTable()
    End Sub

    Private Sub AddRefreshIntervalToWidgetInfo_OSCA_9723()
      Dim sqlTable As CsSqlScriptV2.SqlTable = ReferenceTable("UserNotificationWidgetInfo")
      ' Existing widgets get 60 as their refresh interval through this default.
      sqlTable.DefineIntColumn("RefreshInterval").SetDefaultConstraintValue("60")
      sqlTable.AddColumns()
    End Sub

    ''' <summary>
    ''' Creates the first shape of the widget column table, with a generated ID and a
    ''' NotificationProperty column. That column is the marker the rebuild step checks for.
    ''' </summary>
    Private Sub AddAlertNoficiationColumnTable_OSCA_9694()
      Dim sqlTable1 As CsSqlScriptV2.SqlTable = DefineTable("UserNotificationWidgetInfoColumn")
      sqlTable1.DefineUniqueIdentifierColumn("AlertNotificationColumnID").SetPrimaryKey(Nothing, SortOrder.Ascending).SetDefaultConstraintValue("NEWID()")
      sqlTable1.DefineUniqueIdentifierColumn("WidgetID").SetForeignKey(ReferenceTableColumn("UserNotificationWidgetInfo", "WidgetID"), CsSqlScriptV2.SqlForeignKey.ForeignKeyDeleteRuleEnum.Cascade, Nothing)
      sqlTable1.DefineIntColumn("NotificationProperty")
      sqlTable1.CreateTable()
    End Sub

    ''' <summary>
    ''' Adds a named foreign key from ClientActivityPredecessor.PredecessorID to
    ''' ClientActivity.ActivityID, the same way as the person activity constraint.
    ''' </summary>
    Private Sub AddClientActivityForeignKeyConstraint_OSCA_9602()
      Dim sqlTable As CsSqlScriptV2.SqlTable = ReferenceTable("ClientActivityPredecessor")
      sqlTable.GetColumn("PredecessorID").SetForeignKey _
      (ReferenceTableColumn("ClientActivity", "ActivityID"),
       CsSqlScriptV2.SqlForeignKey.ForeignKeyDeleteRuleEnum.NoAction, "FK_PredecessorID_ClientActivity_ActivityID")
      sqlTable.AddForeignKeys()

    End Sub

    ''' <summary>
    ''' Creates the per-user widget table that the widget column table and the refresh interval step
    ''' depend on. WidgetID has no default value, so callers must supply it.
    ''' </summary>
    Private Sub AddNotificationWidgetInfoTable_OSCA_9575()
      Dim sqlTable1 As CsSqlScriptV2.SqlTable = DefineTable("UserNotificationWidgetInfo")
      sqlTable1.DefineUniqueIdentifierColumn("WidgetID").SetPrimaryKey(Nothing, SortOrder.Ascending)
      sqlTable1.DefineUniqueIdentifierColumn("UserID").SetForeignKey(ReferenceTableColumn("User", "UserID"), CsSqlScriptV2.SqlForeignKey.ForeignKeyDeleteRuleEnum.NoAction, Nothing)
      sqlTable1.DefineIntColumn("WidgetType")
      ' Column position defaults to 0, while RowIndex has no default and must be given on insert.
      sqlTable1.DefineIntColumn("ColumnIndex").SetDefaultConstraintValue("0")
      sqlTable1.DefineIntColumn("RowIndex")
      sqlTable1.CreateTable()
    End Sub

    Private Sub AddCentralizedNotificationLayoutToUser_OSCA_9573()
      Dim sqlTable As CsSqlScriptV2.SqlTable = ReferenceTable("User")
      ' Existing users receive 0 as their layout value through this default.
      sqlTable.DefineIntColumn("CentralizedNotificationLayout").SetDefaultConstraintValue("0")
      sqlTable.AddColumns()
    End Sub

    Private Sub MoveSchemaOwnershipForOscDash_OSCA_9400()
      ' Transfers ownership of the oscdash dashboard schema to dbo.
      Call New CsSqlScriptV2.SqlCustomCommand(Me).ExecuteCommand("ALTER AUTHORIZATION ON SCHEMA::oscdash TO dbo")
    End Sub

#End Region


  End Class

#End Region


#End Region

End Class
