' Defines a batch of schema and reference-data migration steps for a database script class, each a
' private Sub built on the fluent helpers it inherits. A step either gets a handle to an existing
' table with ReferenceTable, describes columns with Define... calls and applies them with
' AddColumns, AlterColumns or AlterColumn, or starts a new table with DefineTable and ends with
' CreateTable. Reference rows are changed through InsertRecord, UpdateRecords and DeleteRecords,
' each finished by Commit. Some steps check the current schema first so that running them again
' does nothing. Several new tables hold foreign keys to other new tables, so a referenced table
' must be created before the table that points at it.
Imports System.Data.SqlClient
Imports System.Text
Imports FenvoRix.Foundation
Partial Public NotInheritable Class OscDatabaseSchemaManagement
  Inherits DatabaseSchemaManagement

#Region "Scripter class"
  Partial Private NotInheritable Class OscSqlScript70
    Inherits OscSqlScriptV2

    ''' <summary>
    ''' Both hold dates are nullable, so existing jobs need no value. The new WorkflowStatus bit
    ''' defaults to 0, so every existing status starts as not on hold.
    ''' </summary>
    Private Sub AddOnHoldSupport_OSCA_2831()
      With ReferenceTable("Jobs")
        .DefineDateTimeColumn("HoldStartDate").SetNullable(True)
        .DefineDateTimeColumn("HoldEndDate").SetNullable(True)
        .AddColumns()
      End With
      With ReferenceTable("WorkflowStatus")
        .DefineBitColumn("IsOnHold").SetDefaultConstraintValue("0")
        .AddColumns()
      End With
    End Sub

    Private Sub ConvertDocumentCreatedByToNVarChar_OSCA_2869()
      ' The query returns a row only when CreatedBy is already nvarchar, so the conversion runs
      ' only while it is some other type.
      Dim existsCommandText As String = "SELECT DATA_TYPE
                            FROM INFORMATION_SCHEMA.COLUMNS
                            WHERE TABLE_NAME = 'Documents' AND
                                  COLUMN_NAME = 'CreatedBy' AND
                                  DATA_TYPE = 'nvarchar'"
      If Exists(existsCommandText) = False Then
        With ReferenceTable("Documents")
          ' The replacement nvarchar(50) column is built under a temporary name from the existing
          ' CreatedBy and then renamed to take its place. The inner quotes make the default a SQL
          ' string literal.
          MigrateColumnAction(.GetSelf, .DefineNVarCharColumn("TempCreatedBy", 50).SetDefaultConstraintValue("'System Generated'"), "CreatedBy", False)
          .RenameColumn("TempCreatedBy", "CreatedBy")
        End With
      End If
    End Sub

    Private Sub AddWorkReleaseNotificationPreferenceColumnToServiceProvider_OSCA_3005()
      ' The code row at domain 31, code 3 gets a description that documents Integer1 as the global
      ' preference. The per-provider column below is nullable, so existing providers hold no
      ' value.
      With ReferenceTable("Code").UpdateRecords("t")
        ' The value is passed as plain text, like the other updates.
        .Set("Description", "Field1 = Text of a Work Release SMS. Integer1 = The global Work Release Notification Preference")
        .Where("DomainNumber = 31 AND CodeNumber = 3")
        .Commit("Modifying the Description for the Work Release SMS code")
      End With

      ReferenceTable("ServiceProvider").DefineIntColumn("WorkReleaseNotificationPreference").SetNullable(True).AddColumn()
    End Sub

    ''' <summary>
    ''' Both tables receive the same change: an int DateTimeFormat column with default 0, built from
    ''' their ShowTimeComponent column.
    ''' </summary>
    Private Sub ConvertShowTimeComponentColumnIntoDateTimeFormatEnum_OSCA_3008()
      With ReferenceTable("ReportWorkflowColumn")
        MigrateColumnAction(.GetSelf, .DefineIntColumn("DateTimeFormat").SetDefaultConstraintValue("0"), "ShowTimeComponent", False)
      End With
      With ReferenceTable("CustomControl")
        MigrateColumnAction(.GetSelf, .DefineIntColumn("DateTimeFormat").SetDefaultConstraintValue("0"), "ShowTimeComponent", False)
      End With
    End Sub

    Private Sub RemoveDocumentPickerStoredFilters_OSCA_3066()
      ' Only stored filters with this one identifier are removed. If none exist, the delete
      ' affects no rows.
      With ReferenceTable("StoredSearchFilter").DeleteRecords("t")
        .Where("Identifier = 'CAEB6914-8B39-49C1-A675-84B679f5AA88'")
        .Commit("Document Picker Stored Filters")
      End With
    End Sub

    Private Sub ConvertDocumentHistoricFileCreatedByToNVarChar_OSCA_3077()
      ReferenceTable("DocumentHistoricFile").DefineNVarCharColumn("CreatedBy", 50).AlterColumn()
    End Sub

    Private Sub ConvertServiceQuestionQuestionToNVarChar_OSCA_3082()
      ReferenceTable("ServiceQuestion").DefineNVarCharColumn("Question", 200).AlterColumn()
    End Sub

    Private Sub ConvertDocumentFilLastAccessedByToNVarChar_OSCA_2778()
      With ReferenceTable("Documents")
        ' SQL Server will not alter a column while a default constraint depends on it. The
        ' existing default is therefore marked to be dropped, and the same default is declared
        ' again for the altered column.
        .DefineNVarCharColumn("FileLastAccessedBy", 50).SetDropDefaultConstraintValue(True).SetDefaultConstraintValue("'System Generated'")
        .AlterColumns
      End With
    End Sub

    ''' <summary>
    ''' The whole step runs only while LinkedDefectActivity still exists, which makes a rerun a
    ''' no-op. It adds the new column, indexes it, copies the links, removes the old index and
    ''' foreign key, and finally drops the old column.
    ''' </summary>
    Private Sub MigrateJobActivityLinkedDefectActivityToLinkedJobActivity_OSCA_3091()
      With ReferenceTable("JobActivity")
        ' This definition only gives a handle for the existence check and the final drop. No
        ' AddColumns follows it.
        Dim linkedDefectActivityColumn As SqlColumn = .DefineUniqueIdentifierColumn("LinkedDefectActivity")
        If linkedDefectActivityColumn.Exists = True Then
          ' The new column is nullable so it can be added to existing rows before the copy fills
          ' it.
          Dim linkedJobActivityColumn = .DefineUniqueIdentifierColumn("LinkedJobActivity").SetForeignKey(ReferenceTableColumn("JobActivity", "ActivityID"), , "FK_ActivityID_LinkedJobActivity").SetNullable(True)
          .AddColumns
          CreateIndex(.GetSelf, {linkedJobActivityColumn})
          Dim updateSql As New StringBuilder(512)

          updateSql.AppendLine("UPDATE ja")
          updateSql.AppendLine("SET ja.LinkedJobActivity = lja.ActivityID")
          ' The link is reversed while it is copied. If row B has LinkedDefectActivity = A, then
          ' row A gets LinkedJobActivity = B. Rows that no other row points at keep NULL.
          updateSql.AppendLine("FROM JobActivity ja JOIN JobActivity lja ON lja.LinkedDefectActivity = ja.ActivityID")
          ' The index and foreign key on the old column must go before DropColumn can remove the
          ' column itself.
          updateSql.AppendLine("DROP INDEX JobActivity.IX_JobActivity_LinkedDefectActivity").AppendLine
          updateSql.AppendLine("ALTER TABLE JobActivity DROP CONSTRAINT FK_ActivityID_LinkedDefectActivity")

          Dim command As New SqlClient.SqlCommand(updateSql.ToString)
          ' The command is bound to the script's shared connection and transaction, so the copy
          ' and drops take part in the same transaction as the other steps. The timeout allows 300
          ' seconds for large tables.
          command.Connection = DatabaseSqlTransaction.Connection
          command.Transaction = DatabaseSqlTransaction
          command.CommandTimeout = 300
          Using command
            Try
              command.ExecuteNonQuery()
            Catch ex As Exception
              ' The exception is logged together with the full SQL. A new exception carrying the
              ' SQL as its message is then thrown, so the step stops before DropColumn is reached.
              LogFile.EnterException(NameOf(DatabaseSchemaManagement) & "." & NameOf(SQLOperation) & "." & NameOf(SQLOperation.Execute), ex, "Command Text:" & ControlChars.NewLine & command.CommandText)
              Throw New Exception(command.CommandText)
            End Try
          End Using
          linkedDefectActivityColumn.DropColumn
        End If
      End With
    End Sub

    Private Sub AddDefectCreatedColumnToJobActivityQuestionAnswer_OSCA_3144()
      With ReferenceTable("JobActivityQuestionAnswer")
        .DefineBitColumn("DefectCreated").SetDefaultConstraintValue("0")
        .AddColumns
      End With
    End Sub

    Private Sub ConvertWorkflowStatusNameToNVarChar_OSCA_3202()
      With ReferenceTable("WorkflowStatus")
        .DefineNVarCharColumn("Name", 50)
        .AlterColumns
      End With
    End Sub

    Private Sub ConvertWorkflowTemplateNameToNVarChar_OSCA_2768()
      ReferenceTable("WorkflowTemplate").DefineNVarCharColumn("Name", 250).AlterColumn
    End Sub

    Private Sub ConvertServiceTypeDescriptionToNVarChar_OSCA_3221()
      ReferenceTable("ServiceType").DefineNVarCharColumn("Description", 250).AlterColumn
    End Sub

    Private Sub InsertDefectReportColumnCodesAndDomain_OSCA_3246()
      ' Domain 32 is inserted first because every code row below belongs to that domain.
      With ReferenceTable("Domain").InsertRecord
        .Set("DomainNumber", 32, True)
        .Set("Name", "Defect Report Column states")
        .Set("Description", "Column states for use when generating a Defect Report.")
        .Set("Active", 1)
        .Commit("Inserting Defect Report Column states Domain")
      End With

      With ReferenceTable("Code")
        ' Each tuple holds the code number, the column name, the width and visibility (1 or 0).
        ' Only the first four columns are visible by default.
        For Each column In {
          (0, "Description", 175, 1),
          (1, "Defect Locations", 125, 1),
          (2, "Service Provider", 125, 1),
          (3, "Completion Date", 70, 1),
          (4, "Booked Start Date", 100, 0),
          (5, "Forecasted Start Date", 100, 0),
          (6, "Start Date", 100, 0),
          (7, "Forecasted Completion Date", 100, 0),
          (8, "Booked Completion Date", 100, 0),
          (9, "User", 100, 0),
          (10, "Defect Type", 100, 0),
          (11, "Defect Category", 100, 0),
          (12, "Defect Detail", 100, 0),
          (13, "Defect Action", 100, 0)
                 }
          With .InsertRecord
            .Set("DomainNumber", 32, True)
            .Set("CodeNumber", column.Item1, True)
            .Set("Name", column.Item2)
            .Set("Integer1", column.Item3)
            .Set("Boolean1", column.Item4)
            ' Sequence is one more than the code number. For example, Description (code 0) gets
            ' sequence 1, and Defect Action (code 13) gets sequence 14.
            .Set("Sequence", column.Item1 + 1)
            .Set("Description", "Name = Column name, Integer1 = Column width, Boolean1 = Column visibility and Sequence = Column sequence")
            .Commit($"{column.Item2} column Code")
          End With
        Next
      End With
    End Sub

    Private Sub ConvertServiceDescriptionAndClientFriendlyNameToNVarChar_OSCA_3283()
      With ReferenceTable("Service")
        .DefineNVarCharColumn("Description", 250)
        .DefineNVarCharColumn("ClientFriendlyName", 250).SetNullable(True)
        .AlterColumns
      End With
    End Sub

    Private Sub AddClientCodeToCodeTable_OSCA_3287()
      With ReferenceTable("Code").InsertRecord
        ' The new code's Boolean1 is taken from Integer1 of domain 2, code 4. It is True only when
        ' that value exists and its lowest bit is clear. For example, 4 gives 4 And 1 = 0, which
        ' is True. A value of 5 gives False, and a missing or null value gives False.
        Dim clientCodeSetting As Integer? = [Select](Of Integer?)("Integer1 FROM dbo.Code", "WHERE DomainNumber = 2 AND CodeNumber = 4")
        Dim doSetClientCodeRelatedActivated As Nullable(Of Boolean) = clientCodeSetting.HasValue AndAlso Not (clientCodeSetting And 1) = 1
        .Set("DomainNumber", 0, True)
        .Set("CodeNumber", 35, True)
        .Set("Name", "Display Client Code")
        .Set("Description", "Boolean1 = determines if the Client Code should be displayed to the user")
        .Set("Boolean1", doSetClientCodeRelatedActivated)
        .Commit("Display Client Code")
      End With
    End Sub

    Private Sub CreateServiceQuestionRegionLinkTable_OSCA_3308()

      ' Both columns form the primary key and each is a foreign key, so a question-region pair can
      ' appear only once.
      With DefineTable("ServiceQuestionRegion")
        .DefineUniqueIdentifierColumn("QuestionID").SetPrimaryKey.SetForeignKey(ReferenceTableColumn("ServiceQuestion", "QuestionID"))
        .DefineUniqueIdentifierColumn("RegionID").SetPrimaryKey.SetForeignKey(ReferenceTableColumn("Region", "RegionID"))
        .CreateTable
      End With

    End Sub

    Private Sub AddJobOnHoldNoteColumnToJobTable_OSCA_3303()
      With ReferenceTable("Jobs")
        .DefineNVarCharColumn("HoldNote", 500).SetNullable(True)
        .AddColumns
      End With
    End Sub

    Private Sub AddRevenueReportServiceSetTable_OSCA_3305()
      ' The set table is created before the item table because each item's RevenueServiceSetID
      ' references it.
      With DefineTable("RevenueReportServiceSet")
        .DefineUniqueIdentifierColumn("RevenueReportServiceSetID").SetPrimaryKey
        .DefineNVarCharColumn("Description", 270)
        .CreateTable
      End With

      With DefineTable("RevenueReportServiceSetItem")
        .DefineUniqueIdentifierColumn("RevenueReportServiceSetItemID").SetPrimaryKey
        .DefineUniqueIdentifierColumn("RevenueServiceSetID").SetForeignKey(ReferenceTableColumn("RevenueReportServiceSet", "RevenueReportServiceSetID"))
        .DefineUniqueIdentifierColumn("ReferencedServiceID").SetForeignKey(ReferenceTableColumn("Service", "ServiceID"))
        .DefineIntColumn("Sequence")
        ' Precision 5 with scale 4 leaves one digit before the decimal point. Stored values stay
        ' below 10, such as 0.2500 or 1.0000.
        .DefineDecimalColumn("RevenuePercentage", 5, 4)
        .CreateTable
      End With
    End Sub

    Private Sub AddSendNotificationSMSColumnToDocumentTypeTable_OSCA_3386()
      With ReferenceTable("DocumentType")
        .DefineBitColumn("SendNotificationSMS").SetDefaultConstraintValue("0")
        .AddColumns
      End With
    End Sub

    Private Sub ConvertJobVariationDescriptionToNVarChar_OSCA_3402()
      Dim cmd As New SqlCustomCommand(Me)
      ' This change is issued as raw SQL. NULL is stated explicitly so that the altered column
      ' still accepts nulls instead of depending on session defaults.
      cmd.ExecuteCommand("ALTER TABLE JobVariation ALTER COLUMN Description nvarchar(MAX) NULL")
    End Sub

    Private Sub CreateInspectionTemplateTable_OSCA_3423()
      With DefineTable("InspectionTemplate")
        .DefineUniqueIdentifierColumn("InspectionTemplateID").SetPrimaryKey
        .DefineNVarCharColumn("Name", 250)
        ' DefectCategoryID is not set nullable here, unlike the optional columns in other steps.
        .DefineUniqueIdentifierColumn("DefectCategoryID").SetForeignKey(ReferenceTableColumn("DefectCategory", "DefectCategoryID"))
        .DefineIntColumn("DefaultResponse")
        .CreateTable
      End With
    End Sub

    Private Sub CreateInspectionQuestionTable_OSCA_3425()
      With DefineTable("InspectionQuestion")
        .DefineUniqueIdentifierColumn("InspectionQuestionID").SetPrimaryKey
        .DefineUniqueIdentifierColumn("ServiceTypeID").SetForeignKey(ReferenceTableColumn("ServiceType", "ServiceTypeID"))
        .DefineBitColumn("CreatesDefect").SetDefaultConstraintValue("0")
        .DefineNVarCharColumn("Name", 250)
        .CreateTable
      End With
    End Sub

    Private Sub CreateInspectionTable_OSCA_3427()
      With DefineTable("Inspection")
        .DefineUniqueIdentifierColumn("InspectionID").SetPrimaryKey
        ' The foreign keys to Jobs, DefectCategory and User require those tables to exist when
        ' this table is created.
        .DefineUniqueIdentifierColumn("JobID").SetForeignKey(ReferenceTableColumn("Jobs", "JobID"))
        .DefineNVarCharColumn("Name", 250)
        .DefineUniqueIdentifierColumn("DefectCategoryID").SetForeignKey(ReferenceTableColumn("DefectCategory", "DefectCategoryID"))
        .DefineUniqueIdentifierColumn("UserID").SetForeignKey(ReferenceTableColumn("User", "UserID"))
        .DefineNVarCharColumn("CreatedBy", 50)
        .DefineDateTimeColumn("CreatedOnUTC")
        ' The completion fields are nullable because they stay empty until the inspection is
        ' completed. Complete defaults to 0.
        .DefineNVarCharColumn("CompletedBy", 50).SetNullable(True)
        .DefineDateTimeColumn("CompletedOnUTC").SetNullable(True)
        .DefineBitColumn("Complete").SetDefaultConstraintValue("0")
        .CreateTable
      End With
    End Sub

    Private Sub CreateInspectionQuestionLocationTable_OSCA_3424()
      With DefineTable("InspectionQuestionLocation")
        ' The composite key of LocationID and InspectionQuestionID allows each location to be
        ' linked to a question once.
        .DefineUniqueIdentifierColumn("LocationID").SetPrimaryKey.SetForeignKey(ReferenceTableColumn("Location", "LocationID"))
        .DefineUniqueIdentifierColumn("InspectionQuestionID").SetPrimaryKey.SetForeignKey(ReferenceTableColumn("InspectionQuestion", "InspectionQuestionID"))
        .CreateTable
      End With
    End Sub

    Private Sub CreateInspectionTemplateQuestionTable_OSCA_3426()
      With DefineTable("InspectionTemplateQuestion")
        ' The composite key stops a question from being added to the same template twice. Sequence
        ' orders the questions within a template.
        .DefineUniqueIdentifierColumn("InspectionTemplateID").SetPrimaryKey.SetForeignKey(ReferenceTableColumn("InspectionTemplate", "InspectionTemplateID"))
        .DefineUniqueIdentifierColumn("InspectionQuestionID").SetPrimaryKey.SetForeignKey(ReferenceTableColumn("InspectionQuestion", "InspectionQuestionID"))
        .DefineIntColumn("Sequence")
        .CreateTable
      End With
    End Sub

    Private Sub CreateInspectionAnswerTable_OSCA_3428()
      ' Each answer references an Inspection, a question and a location, so all three tables must
      ' already exist before this one is created.
      With DefineTable("InspectionAnswer")
        .DefineUniqueIdentifierColumn("InspectionAnswerID").SetPrimaryKey
        .DefineUniqueIdentifierColumn("InspectionID").SetForeignKey(ReferenceTableColumn("Inspection", "InspectionID"))
        .DefineUniqueIdentifierColumn("InspectionQuestionID").SetForeignKey(ReferenceTableColumn("InspectionQuestion", "InspectionQuestionID"))
        .DefineUniqueIdentifierColumn("LocationID").SetForeignKey(ReferenceTableColumn("Location", "LocationID"))
        .DefineIntColumn("Response")
        .DefineNVarCharColumn("Note", -1).SetNullable(True)
        .DefineIntColumn("Sequence")
        .CreateTable
      End With
    End Sub

    Private Sub AddParentQuestionColumnToServiceQuestionTable_OSCA_3369()
      With ReferenceTable("ServiceQuestion")
        ' The self-referencing key is nullable, so top-level questions have no parent.
        .DefineUniqueIdentifierColumn("ParentQuestionID").SetNullable(True).SetForeignKey(ReferenceTableColumn("ServiceQuestion", "QuestionID"))
        .AddColumns
      End With
    End Sub

    Private Sub AddSmsSentColumnToMessageTable_OSCA_3435()
      With ReferenceTable("Message")
        .DefineBitColumn("SmsSent").SetDefaultConstraintValue("0")
        .AddColumns
      End With
    End Sub

    Private Sub RenameClientClientCodeToEntityCode_OSCA_3461()
      With ReferenceTable("Client")
        ' Client's code column is rebuilt under the name EntityCode. The matching SystemControl
        ' rows are then updated so they refer to the new field name.
        MigrateColumnAction(.GetSelf, .DefineVarCharColumn("EntityCode", 10).SetNullable(True), "ClientCode", True)
      End With
      With ReferenceTable("SystemControl").UpdateRecords("t")
        .Set("FieldName", "EntityCode")
        .Where("ClassName = 'Client' AND FieldName = 'ClientCode'")
        .Commit("Renaming the Client ClientCode System Control to EntityCode")
      End With
    End Sub

    Private Sub AddSyncDatabuildJobContractValuesCode_OSCA_3407()
      With ReferenceTable("Code").InsertRecord()
        .Set("DomainNumber", 2, True)
        .Set("CodeNumber", 6, True)
        .Set("Name", "Databuild SyncDatabuildJobContractValues")
        .Set("Description", "Boolean1 indicates if the Job Contract Values are synced from Databuild.")
        ' The sync setting is inserted as off (0).
        .Set("Boolean1", 0)
        .Commit("Databuild SyncDatabuildJobContractValues Code")
      End With
    End Sub

    Private Sub RenameSystemSetupSMSSendPemrission_OSCA_3581()
      ' The permission is renamed in both the user and the group permission tables, so existing
      ' grants keep pointing at a valid identifier.
      With ReferenceTable("UserPermission").UpdateRecords("t")
        .Set("PermissionID", "SystemSetup_SMS_SendWorkRelease")
        .Where("PermissionID = 'SystemSetup_SMS_Send'")
        .Commit("Renaming the Send SMS Work Release permission in UserPermission")
      End With

      With ReferenceTable("PermissionGroupPermission").UpdateRecords("t")
        .Set("PermissionID", "SystemSetup_SMS_SendWorkRelease")
        .Where("PermissionID = 'SystemSetup_SMS_Send'")
        .Commit("Renaming the Send SMS Work Release permission in PermissionGroupPermission")
      End With
    End Sub

    Private Sub AddDuplicateContactWorkflowNameWarningCode_OSCA_3599()
      With ReferenceTable("Code").InsertRecord
        .Set("DomainNumber", 0, True)
        .Set("CodeNumber", 36, True)
        .Set("Name", "Enable duplicate ContactWorkflowName warning")
        .Set("Description", "Boolean1 determines if the user should be warned when creating a contact workflow if another workflow with the same name already exists")
        ' Unlike the sync setting, this warning is inserted as enabled.
        .Set("Boolean1", True)
        .Commit("Show duplicate ContactWorkflowName warning Code")
      End With
    End Sub

    Private Sub CreateInspectionQuestionTable_OSCA_3595()
      ' The composite key links each question to a document at most once.
      With DefineTable("InspectionQuestionDocument")
        .DefineUniqueIdentifierColumn("InspectionQuestionID").SetPrimaryKey.SetForeignKey(ReferenceTableColumn("InspectionQuestion", "InspectionQuestionID"))
        .DefineUniqueIdentifierColumn("DocumentID").SetPrimaryKey.SetForeignKey(ReferenceTableColumn("Documents", "DocumentID"))
        .CreateTable
      End With
    End Sub

    Private Sub CreateInspectionQuestionDocumentDirectoryNumberTable_OSCA_3611()
      With DefineTable("InspectionQuestionDocumentDirectoryNumber")
        .DefineUniqueIdentifierColumn("InspectionQuestionID").SetPrimaryKey.SetForeignKey(ReferenceTableColumn("InspectionQuestion", "InspectionQuestionID"))
        ' Identity(1, 1) numbers rows 1, 2, 3 and so on as each question row is inserted, so each
        ' question gets its own directory number.
        .DefineIntColumn("DocumentDirectoryNumber").SetIdentity(1, 1)
        .CreateTable
      End With
    End Sub

    Private Sub AddDocumentDirectoryNumberToInspectionQuestionTable_OSCA_3612()
      ' The column is nullable, so existing questions are added without a directory number.
      With ReferenceTable("InspectionQuestion")
        .DefineIntColumn("DocumentDirectoryNumber").SetNullable(True)
        .AddColumns
      End With
    End Sub

  End Class

#End Region

End Class
