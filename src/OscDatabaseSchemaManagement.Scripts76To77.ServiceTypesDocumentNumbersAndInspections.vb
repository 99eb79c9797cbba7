' Schema and data migration steps for database script versions 76 and 77, written as two nested
' script classes of the partial schema manager. Most steps go through the table helpers inherited
' from OscSqlScriptV2 (DefineTable, ReferenceTable, InsertRecord, UpdateRecords, Commit) or
' through SqlCustomCommand. The steps that read values back or pass parameters build SqlCommand
' objects on the shared DatabaseSqlTransaction, so they run inside the same transaction as the
' helper calls. Script 77 gives its version number and runs its steps in a fixed order through
' ExecuteSQLScriptStub. Several steps depend on earlier ones: a column must exist before it is
' filled, a sequence before a default uses it, and data must be converted before its column type
' changes.
Imports System.Data.SqlClient
Imports System.Text
Imports FenvoRix.Foundation

Partial Public NotInheritable Class OscDatabaseSchemaManagement
  Inherits DatabaseSchemaManagement

  Partial Private NotInheritable Class OscSqlScript76
    Inherits OscSqlScriptV2

    ''' <summary>
    ''' Replaces the single ServiceTypeID column on InspectionQuestion with a link table, so one
    ''' question can be tied to many service types.
    ''' </summary>
    Private Sub AddServiceTypesTable_OSCA_9390()
      ' Both columns are part of the primary key, so each question and service type pair can
      ' appear only once.
      Dim asSqlTable = DefineTable("InspectionQuestionServiceType")
      asSqlTable.DefineUniqueIdentifierColumn("InspectionQuestionID").SetForeignKey(ReferenceTableColumn("InspectionQuestion", "InspectionQuestionID")).SetPrimaryKey()
      asSqlTable.DefineUniqueIdentifierColumn("ServiceTypeID").SetForeignKey(ReferenceTableColumn("ServiceType", "ServiceTypeID")).SetPrimaryKey()
      asSqlTable.CreateTable()

      ' The copy runs only while the old column still exists, so a second run skips it once the
      ' column is gone. Each question's current service type becomes its first link row.
      If ReferenceTableColumn("InspectionQuestion", "ServiceTypeID").Exists() Then
        Dim asStringBuilder = New StringBuilder
        asStringBuilder.AppendLine($"INSERT INTO {DefaultSchema}.InspectionQuestionServiceType (InspectionQuestionID, ServiceTypeID)")
        asStringBuilder.AppendLine("SELECT InspectionQuestionID, ServiceTypeID")
        asStringBuilder.AppendLine($"FROM {DefaultSchema}.InspectionQuestion")
        Dim asCustomCommand = New SqlCustomCommand(Me)
        asCustomCommand.ExecuteCommand(asStringBuilder.ToString)
        ' SQL Server will not drop a column that a foreign key constraint still references, so the
        ' constraint is dropped first.
        asCustomCommand.ExecuteCommand($"ALTER TABLE {DefaultSchema}.InspectionQuestion DROP CONSTRAINT FK_InspectionQuestion_ServiceType")
        ReferenceTableColumn("InspectionQuestion", "ServiceTypeID").DropColumn()
      End If


    End Sub


    ''' <summary>
    ''' Rows with SystemCode "Stoppage" become "Stoppage (Not Set)". That is one of the codes
    ''' ChangeServiceTypeGuidsToConstants_OSCA_6944 looks up, so it finds these rows only after this
    ''' rename has run.
    ''' </summary>
    Private Sub RenameNotSetStoppageTypesAgain_OSCA_9253()
      Dim asUpdateRow = ReferenceTable("ServiceType").UpdateRecords("t")
      asUpdateRow.Set("SystemCode", "Stoppage (Not Set)")
      asUpdateRow.Where("SystemCode", Op.Equals, "Stoppage")

      asUpdateRow.Commit("Renaming Stoppage (Not Set) System Type.")

    End Sub

    ''' <summary>
    ''' Moves each listed system service type onto a fixed Guid. It inserts a copy under the new
    ''' Guid, points every reference at the copy, then demotes the original row.
    ''' </summary>
    Private Sub ChangeServiceTypeGuidsToConstants_OSCA_6944()
      Dim asSystemCodeParameters() As (GuidConstant As String, NewGuidConstant As Guid) =
      {
        ("Stoppage [Claimable (Include EoT)]", New Guid("01189998-8199-9119-7253-FFFFFFFFFFFF")),
        ("Stoppage (Non-Reportable)", New Guid("F0118999-8819-9911-9725-3FFFFFFFFFFF")),
        ("Stoppage [Claimable (Not Include EoT)]", New Guid("FF011899-9881-9991-1972-53FFFFFFFFFF")),
        ("Defect", New Guid("FFF01189-9988-1999-1197-253FFFFFFFFF")),
        ("Stoppage (Not Set)", New Guid("FFFF0118-9998-8199-9119-7253FFFFFFFF")),
        ("DefaultNew", New Guid("FFFFF011-8999-8819-9911-97253FFFFFFF"))
      }

      ' The three lookups below use the same SystemCode filter to read the old row's description,
      ' work category and key.
      For Each asSystemParameter In asSystemCodeParameters

        Dim serviceTypeDescription As String = [Select](Of String)("Description", $"FROM {DefaultSchema}.ServiceType WHERE SystemCode = '{asSystemParameter.GuidConstant}'")
        Dim workCategoryId As Guid? = [Select](Of Guid?)("WorkCategoryID", $"FROM {DefaultSchema}.ServiceType WHERE SystemCode = '{asSystemParameter.GuidConstant}'")
        Dim serviceTypeId As Guid? = [Select](Of Guid?)("ServiceTypeID", $"FROM {DefaultSchema}.ServiceType WHERE SystemCode = '{asSystemParameter.GuidConstant}'")

        Dim asInsertRow = ReferenceTable("ServiceType").InsertRecord
        asInsertRow.Set("ServiceTypeID", asSystemParameter.NewGuidConstant, True)
        asInsertRow.Set("Description", serviceTypeDescription)
        asInsertRow.Set("SystemCode", asSystemParameter.GuidConstant)
        asInsertRow.Set("WorkCategoryID", workCategoryId)

        ' References are moved only when the insert of the copy reports success, so a failed
        ' insert leaves existing references on the old row.
        If asInsertRow.Commit($"Adding Constant Guid Service type for {asSystemParameter.GuidConstant}") = True Then

          ' Every table and column that stores a service type key. JobActivity keeps it in
          ' DefectType instead of ServiceTypeID.
          Dim asTableColumns() As (Table As String, ColumnName As String) =
           {
             ("InspectionDefect", "ServiceTypeID"),
             ("InspectionQuestion", "ServiceTypeID"),
             ("JobActivity", "DefectType"),
             ("Service", "ServiceTypeID"),
             ("JobOrder", "ServiceTypeID"),
             ("PersonServiceProviderRelationshipWorkReleaseServiceType", "ServiceTypeID"),
             ("ServiceProviderServiceType", "ServiceTypeID"),
             ("JobDatabuildOrder", "ServiceTypeID")
           }

          For Each tableColumn In asTableColumns
            Dim asUpdateRow = ReferenceTable(tableColumn.Table).UpdateRecords("t")

            asUpdateRow.Set(tableColumn.ColumnName, asSystemParameter.NewGuidConstant)
            ' Only rows holding the old key are repointed, so rows tied to other service types are
            ' untouched.
            asUpdateRow.Where(tableColumn.ColumnName, Op.Equals, serviceTypeId)
            asUpdateRow.Commit($"Replacing Old Service Type References in ""{tableColumn.Table}"" for column ""{tableColumn.ColumnName}"" with SystemCode ""{asSystemParameter.GuidConstant}""")
          Next

          ' The old row stays, because rows outside these eight columns may still reference it. It
          ' loses its SystemCode so lookups by code now find only the new row. For example, a
          ' description of "Defect" becomes "zDefect OLD".
          Dim asUpdateServiceType = ReferenceTable("ServiceType").UpdateRecords("t")
          asUpdateServiceType.Set("Description", $"z{serviceTypeDescription} OLD")
          asUpdateServiceType.Set("SystemCode", CType(Nothing, String))
          asUpdateServiceType.Where("ServiceTypeID", Op.Equals, serviceTypeId)
          asUpdateServiceType.Commit($"Removing System Type Status from old Service Type with System Code ""{asSystemParameter.GuidConstant}""")

        End If

      Next

    End Sub

#Region "OSCA-9115: [Metadata Overhaul] Metadata Updater: Sync Errors - removing JobID column from SyncLog table in DB"

    ''' <summary>
    ''' GetColumn picks the JobID column of SyncLog, and DropColumns then applies the drop to the
    ''' table.
    ''' </summary>
    Private Sub DropJobIDColumnFromSync_OSCA_9115()
      Dim asTable = ReferenceTable("SyncLog")
      Dim asColumn = asTable.GetColumn("JobID")
      asTable.DropColumns()
    End Sub

#End Region

    Private Sub RenameServiceProviderEntityTypeDomainDescription_OSCA_8676()
      Dim asUpdateRow = ReferenceTable("Domain").UpdateRecords("t")

      asUpdateRow.Set("Description", "User definable Service Provider Entity Types. Field1 = User set value. Active is used. Sorted by Sequence.")
      ' Domain 12 holds the service provider entity types. The new description says they are
      ' sorted by Sequence, and
      ' SetServiceProviderEntityTypesCodeSequencesToInteger1Value_OSCA_8750 fills that field.
      asUpdateRow.Where("DomainNumber", Op.Equals, "12")

      asUpdateRow.Commit("Renaming Description of the ServiceProviderEntityType Domain")

    End Sub

    Private Sub AddDatabaseVersionCodeChanges_OSCA_8536()
      Dim asUpdate = ReferenceTable("Code").UpdateRecords("t")
      asUpdate.Set("Description", "Used by update scripts. DO NOT CHANGE. Field 1 contains the current Database Version. Field 2 contains Audit Information for the last Database Version Update. Date 1 is the Time that the Database Version was updated last in UTC Time. Date 2 is the Time that the OnSite Companion Application is slated for Upgrade. Boolean1 is used to flag if Upgrade pending mode is enabled. Boolean2 is used to Flag if the OnSite Comapnion should be in Upgrade Pending mode.")
      asUpdate.Set("Name", "Database Upgrade")
      ' A raw WHERE clause picks the single Code row, domain 0 code 2, that holds the database
      ' version.
      asUpdate.Where("DomainNumber = 0 AND CodeNumber = 2")
      asUpdate.Commit("Updating Domain 0 Code 2's Description")
    End Sub

    ''' <summary>
    ''' Turns six identity-based number tables into SQL Server sequences of the same name. Each
    ''' block reads the table's current identity value, drops the table, and creates a sequence that
    ''' continues from that value.
    ''' </summary>
    Private Sub CreateDocumentDirectoryNumberSequences_OSCA_8733()
      Dim newSequenceSeed As Integer
      Dim asStringBuilder As New StringBuilder(128)

      ' Each block runs only if its table exists. After a run the table is gone, so that block is
      ' skipped on any later run.
      If ReferenceTable("ClientDocumentDirectoryNumber").Exists Then
        Dim tbl = ReferenceTable("ClientDocumentDirectoryNumber")

        ' IDENT_CURRENT returns the last identity value issued for the table, even if the row
        ' holding it was deleted.
        asStringBuilder.AppendLine("SELECT IDENT_CURRENT('ClientDocumentDirectoryNumber')")
        Using asSqlCommand As New SqlClient.SqlCommand(asStringBuilder.ToString,
                                                           DatabaseSqlTransaction.Connection,
                                                           DatabaseSqlTransaction)
          newSequenceSeed = CInt(asSqlCommand.ExecuteScalar())
        End Using
        asStringBuilder.Clear()


        ' The table is dropped before CREATE SEQUENCE, because a sequence cannot share a name with
        ' a table in the same schema.
        tbl.DropTable()
        tbl = Nothing

        asStringBuilder.AppendLine("CREATE SEQUENCE ClientDocumentDirectoryNumber AS INTEGER")
        ' The sequence starts one past the identity value read above, so document numbers carry on
        ' from the old table.
        asStringBuilder.AppendLine("START WITH " + (newSequenceSeed + 1).ToString)
        ' NO CACHE makes the sequence record every value as it is issued, so a server restart
        ' cannot skip a block of cached numbers.
        asStringBuilder.AppendLine("MINVALUE 0")
        asStringBuilder.AppendLine("NO CACHE")
        Using asSqlCommand2 As New SqlClient.SqlCommand(asStringBuilder.ToString(),
                                                        DatabaseSqlTransaction.Connection,
                                                        DatabaseSqlTransaction)
          asSqlCommand2.ExecuteNonQuery()
        End Using
        asStringBuilder.Clear()

      End If

      ' Same steps as the client block. If IDENT_CURRENT returns 41, the sequence starts at 42.
      If ReferenceTable("InspectionQuestionDocumentDirectoryNumber").Exists Then
        Dim tbl = ReferenceTable("InspectionQuestionDocumentDirectoryNumber")

        asStringBuilder.AppendLine("SELECT IDENT_CURRENT('InspectionQuestionDocumentDirectoryNumber')")
        Using asSqlCommand As New SqlClient.SqlCommand(asStringBuilder.ToString,
                                                       DatabaseSqlTransaction.Connection,
                                                       DatabaseSqlTransaction)
          newSequenceSeed = CInt(asSqlCommand.ExecuteScalar())
        End Using
        asStringBuilder.Clear()


        tbl.DropTable()
        tbl = Nothing

        asStringBuilder.AppendLine("CREATE SEQUENCE InspectionQuestionDocumentDirectoryNumber AS INTEGER")
        asStringBuilder.AppendLine("START WITH " + (newSequenceSeed + 1).ToString)
        asStringBuilder.AppendLine("MINVALUE 0")
        asStringBuilder.AppendLine("NO CACHE")
        Using asSqlCommand2 As New SqlClient.SqlCommand(asStringBuilder.ToString(),
                                                        DatabaseSqlTransaction.Connection,
                                                        DatabaseSqlTransaction)
          asSqlCommand2.ExecuteNonQuery()
        End Using
        asStringBuilder.Clear()
      End If


      ' This sequence becomes the default for Jobs.DocumentDirectoryNumber in
      ' AutomaticJobDocumentDirectoryNumber_OSCA_10494, so that step needs this one to have run.
      If ReferenceTable("JobDocumentDirectoryNumber").Exists Then
        Dim tbl = ReferenceTable("JobDocumentDirectoryNumber")

        asStringBuilder.AppendLine("SELECT IDENT_CURRENT('JobDocumentDirectoryNumber')")
        Using asSqlCommand As New SqlClient.SqlCommand(asStringBuilder.ToString,
                                                       DatabaseSqlTransaction.Connection,
                                                       DatabaseSqlTransaction)
          newSequenceSeed = CInt(asSqlCommand.ExecuteScalar())
        End Using
        asStringBuilder.Clear()


        tbl.DropTable()
        tbl = Nothing

        asStringBuilder.AppendLine("CREATE SEQUENCE JobDocumentDirectoryNumber AS INTEGER")
        asStringBuilder.AppendLine("START WITH " + (newSequenceSeed + 1).ToString)
        asStringBuilder.AppendLine("MINVALUE 0")
        asStringBuilder.AppendLine("NO CACHE")
        Using asSqlCommand2 As New SqlClient.SqlCommand(asStringBuilder.ToString(),
                                                        DatabaseSqlTransaction.Connection,
                                                        DatabaseSqlTransaction)
          asSqlCommand2.ExecuteNonQuery()
        End Using
        asStringBuilder.Clear()
      End If


      ' Same read, drop and create steps for person document numbers.
      If ReferenceTable("PersonDocumentDirectoryNumber").Exists Then
        Dim tbl = ReferenceTable("PersonDocumentDirectoryNumber")

        asStringBuilder.AppendLine("SELECT IDENT_CURRENT('PersonDocumentDirectoryNumber')")
        Using asSqlCommand As New SqlClient.SqlCommand(asStringBuilder.ToString,
                                                       DatabaseSqlTransaction.Connection,
                                                       DatabaseSqlTransaction)
          newSequenceSeed = CInt(asSqlCommand.ExecuteScalar())
        End Using
        asStringBuilder.Clear()


        tbl.DropTable()
        tbl = Nothing

        asStringBuilder.AppendLine("CREATE SEQUENCE PersonDocumentDirectoryNumber AS INTEGER")
        asStringBuilder.AppendLine("START WITH " + (newSequenceSeed + 1).ToString)
        asStringBuilder.AppendLine("MINVALUE 0")
        asStringBuilder.AppendLine("NO CACHE")
        Using asSqlCommand2 As New SqlClient.SqlCommand(asStringBuilder.ToString(),
                                                        DatabaseSqlTransaction.Connection,
                                                        DatabaseSqlTransaction)
          asSqlCommand2.ExecuteNonQuery()
        End Using
        asStringBuilder.Clear()
      End If

      ' Same read, drop and create steps for service document numbers.
      If ReferenceTable("ServiceDocumentDirectoryNumber").Exists Then
        Dim tbl = ReferenceTable("ServiceDocumentDirectoryNumber")

        asStringBuilder.AppendLine("SELECT IDENT_CURRENT('ServiceDocumentDirectoryNumber')")
        Using asSqlCommand As New SqlClient.SqlCommand(asStringBuilder.ToString,
                                                       DatabaseSqlTransaction.Connection,
                                                       DatabaseSqlTransaction)
          newSequenceSeed = CInt(asSqlCommand.ExecuteScalar())
        End Using
        asStringBuilder.Clear()


        tbl.DropTable()
        tbl = Nothing

        asStringBuilder.AppendLine("CREATE SEQUENCE ServiceDocumentDirectoryNumber AS INTEGER")
        asStringBuilder.AppendLine("START WITH " + (newSequenceSeed + 1).ToString)
        asStringBuilder.AppendLine("MINVALUE 0")
        asStringBuilder.AppendLine("NO CACHE")
        Using asSqlCommand2 As New SqlClient.SqlCommand(asStringBuilder.ToString(),
                                                        DatabaseSqlTransaction.Connection,
                                                        DatabaseSqlTransaction)
          asSqlCommand2.ExecuteNonQuery()
        End Using
        asStringBuilder.Clear()
      End If

      ' Same read, drop and create steps for service provider document numbers.
      If ReferenceTable("ServiceProviderDocumentDirectoryNumber").Exists Then
        Dim tbl = ReferenceTable("ServiceProviderDocumentDirectoryNumber")

        asStringBuilder.AppendLine("SELECT IDENT_CURRENT('ServiceProviderDocumentDirectoryNumber')")
        Using asSqlCommand As New SqlClient.SqlCommand(asStringBuilder.ToString,
                                                       DatabaseSqlTransaction.Connection,
                                                       DatabaseSqlTransaction)
          newSequenceSeed = CInt(asSqlCommand.ExecuteScalar())
        End Using
        asStringBuilder.Clear()


        tbl.DropTable()
        tbl = Nothing

        asStringBuilder.AppendLine("CREATE SEQUENCE ServiceProviderDocumentDirectoryNumber AS INTEGER")
        asStringBuilder.AppendLine("START WITH " + (newSequenceSeed + 1).ToString)
        asStringBuilder.AppendLine("MINVALUE 0")
        asStringBuilder.AppendLine("NO CACHE")
        Using asSqlCommand2 As New SqlClient.SqlCommand(asStringBuilder.ToString(),
                                                        DatabaseSqlTransaction.Connection,
                                                        DatabaseSqlTransaction)
          asSqlCommand2.ExecuteNonQuery()
        End Using
        asStringBuilder.Clear()
      End If

    End Sub

    Private Sub SetServiceProviderEntityTypesCodeSequencesToInteger1Value_OSCA_8750()
      ' Copies each domain 12 code's Integer1 value into its Sequence column, so the sort order
      ' follows Integer1.
      Dim updateQuery = "Update Code Set [Sequence] = Integer1 Where DomainNumber = 12"

      Dim Command = New SqlCustomCommand(Me)

      Command.ExecuteCommand(updateQuery)
    End Sub

    Private Sub AddFileLastWriteTimeUtcCacheColumntoDocumentTable_OSCA_8971()

      Dim asTable = ReferenceTable("Documents")
      ' The column is nullable, so existing document rows get NULL until a value is cached.
      Dim asColumn = asTable.DefineDateTimeColumn("FileLastWriteTimeUtcCache")
      asColumn.Nullable = True
      asTable.AddColumns()

    End Sub

    Private Sub AddInspectionReportSystemTemplate_OSC_8831()

      ' The template key is fixed so the bookmark rows below can refer to it.
      Dim asNewTemplateId = New Guid("4B8C858C-97F9-43B7-9D35-91F0D3067F51")
      Dim asInsertRow = ReferenceTable("DocumentTemplate").InsertRecord()
      asInsertRow.Set("TemplateID", asNewTemplateId)
      asInsertRow.Set("Description", "Inspection Report")
      asInsertRow.Set("Summary", "Used when generating an Inspection Report")
      asInsertRow.Set("Path", "\Templates\OSC_InspectionReport.dotx")
      ' The document type is looked up by its SystemCode rather than a fixed key, so it uses
      ' whatever TypeID the database gives the 'SystemReport' type.
      asInsertRow.Set("Type", [Select](Of Guid)("TypeID", "FROM [DocumentType] WHERE SystemCode = 'SystemReport'"))
      asInsertRow.Set("SaveToJob", True)
      asInsertRow.Set("SaveToServiceProvider", False)
      asInsertRow.Set("SaveToJobVariation", False)
      asInsertRow.Set("SaveToContactWorkflow", False)
      asInsertRow.Set("SaveToContact", False)
      asInsertRow.Set("DefaultDescription", False)
      asInsertRow.Set("DefaultAvailableOffline", True)
      asInsertRow.Set("SystemCode", "InspectionReport", True)

      ' Bookmarks are added only when the template insert reports success, so no bookmark row
      ' points at a template that was not written.
      If asInsertRow.Commit("Inserting Inspection Report System Template") Then

        ' A Word bookmark name can appear only once in a document. The same property shown twice
        ' therefore needs two names, such as InspectionName and InspectionName2, both mapped to
        ' 40000.
        Dim asBookmarks() As (PropertyId As Integer, BookmarkReference As String) =
         {
           (40010, "InspectionCreatedByFullName"),
           (40020, "InspectionCreationDate"),
           (40000, "InspectionName"),
           (40000, "InspectionName2"),
           (1020, "SiteAddressSingleLine"),
           (1020, "SiteAddressSingleLine2")
         }

        For Each adBookmark In asBookmarks

          Dim asInsertBookmarkRow = ReferenceTable("DocumentTemplateWordBookmark").InsertRecord()
          ' Each bookmark row gets a fresh random key. The template key and reference are the
          ' values passed with the flag set.
          asInsertBookmarkRow.Set("ReferenceID", Guid.NewGuid())
          asInsertBookmarkRow.Set("DocumentTemplateID", asNewTemplateId, True)
          asInsertBookmarkRow.Set("Reference", adBookmark.BookmarkReference, True)
          asInsertBookmarkRow.Set("ReportableProperty", adBookmark.PropertyId)

          asInsertBookmarkRow.Commit("Populating InspectionReport Bookmarks - " & adBookmark.BookmarkReference)

        Next

      End If

    End Sub

    Public Sub AddInpsectionTemplateColumnToServiceTable_OSCA_9204()
      Dim asTable = ReferenceTable("Service")
      ' The column is nullable, so services without an inspection template keep NULL.
      asTable.DefineUniqueIdentifierColumn("InspectionTemplateID").
        SetNullable(True).
        SetForeignKey(ReferenceTableColumn("InspectionTemplate", "InspectionTemplateID"))
      asTable.AddColumns()
    End Sub

    Private Sub AddCachedMetaDataProcessorLastRunTimeCode_OSCA_9248()
      Dim asInsertRow = ReferenceTable("Code").InsertRecord()
      ' Domain 30 code 3 is a new Code row. Its Date1 field is meant to hold the last metadata
      ' caching run.
      asInsertRow.Set("DomainNumber", 30, True)
      asInsertRow.Set("CodeNumber", 3, True)
      asInsertRow.Set("Description", "Date1 contains the last time the Metadata Caching processor was run in UTC time.")
      asInsertRow.Set("Name", "Document Metadata Caching information")
      asInsertRow.Commit("Creating Cached Metadata Code")

    End Sub

    Private Sub AddFileLastWriteTimeUtcCacheColumnToHistoricDocumentHistoricFileTable_OSCA_9175()

      Dim asTable = ReferenceTable("DocumentHistoricFile")
      ' Like the Documents column, this one is nullable so existing historic file rows start with
      ' NULL.
      Dim asColumn = asTable.DefineDateTimeColumn("FileLastWriteTimeUtcCache")
      asColumn.Nullable = True
      asTable.AddColumns()

    End Sub

    Private Sub AddDocumentOptionExpandAllCode_OSCA_9295()
      Dim asInsertRow = ReferenceTable("Code").InsertRecord()
      ' Domain 29 code 5 is stored with Boolean1 set to True, so the tree view starts expanded.
      asInsertRow.Set("DomainNumber", 29, True)
      asInsertRow.Set("CodeNumber", 5, True)
      asInsertRow.Set("Description", "Boolean1=Toggles if all nodes should initially be expanded or collapsed when displaying document types in a tree view.")
      asInsertRow.Set("Name", "Expand all Document Types on open")
      asInsertRow.Set("Boolean1", True)
      asInsertRow.Commit("Creating 'Expand all Document Types on open' Code")
    End Sub

    Private Sub AddForignKeyFromInspectionAnswerToInspectionLocation_OSCA_9456()
      Dim asTable = ReferenceTable("InspectionAnswer")
      ' Only the foreign key is applied here. No AddColumns call is made for this table.
      asTable.DefineUniqueIdentifierColumn("InspectionLocationID").SetForeignKey(ReferenceTableColumn("InspectionLocation", "InspectionLocationID"))
      asTable.AddForeignKeys()
    End Sub

    Private Sub AddUserNotificationWidgetInfoUserTable_OSCA_9592()
      Dim asTable = DefineTable("UserNotificationWidgetInfoUser")
      ' Both keys cascade on delete, so removing a widget or a user also removes its link rows.
      asTable.DefineUniqueIdentifierColumn("WidgetID").SetForeignKey(ReferenceTableColumn("UserNotificationWidgetInfo", "WidgetID"), SqlForeignKey.ForeignKeyDeleteRuleEnum.Cascade).SetPrimaryKey()
      asTable.DefineUniqueIdentifierColumn("UserID").SetForeignKey(ReferenceTableColumn("User", "UserID"), SqlForeignKey.ForeignKeyDeleteRuleEnum.Cascade).SetPrimaryKey()
      asTable.CreateTable()
    End Sub

    Private Sub AddTitleColumnToUserNotificationWidgetInfoTable_OSCA_9837()
      Dim asTable = ReferenceTable("UserNotificationWidgetInfo")
      ' The default value is written as a quoted SQL literal. Because the column is NOT NULL, SQL
      ' Server writes that default into every existing row when the column is added.
      asTable.DefineNVarCharColumn("Title", 255).SetNullable(False).SetDefaultConstraintValue("'Widget Title'")
      asTable.AddColumns()
    End Sub

    Private Sub UpdateDocumentTemplatesPath_OSCA_9517()
      Dim documentTemplateTable = ReferenceTable("DocumentTemplate")
      ' Applies to every template row, for example \Templates\OSC_InspectionReport.dotx becomes
      ' \OSC Templates\OSC_InspectionReport.dotx. Paths without \Templates\ are left unchanged.
      Dim updateQuery = "Update DocumentTemplate Set [Path] = REPLACE(Path, '\Templates\', '\OSC Templates\')"
      Dim Command = New SqlCustomCommand(Me)
      Command.ExecuteCommand(updateQuery)
    End Sub

    Private Sub CreateInspectionAnswerDefectServiceTypesTable_OSCA_9793()
      Dim asTable = DefineTable("InspectionAnswerDefectServiceTypes")
      ' Composite key on answer and service type, so each pair is stored once.
      asTable.DefineUniqueIdentifierColumn("InspectionAnswerID").SetPrimaryKey().SetForeignKey(ReferenceTableColumn("InspectionAnswer", "InspectionAnswerID"))
      asTable.DefineUniqueIdentifierColumn("ServiceTypeID").SetPrimaryKey().SetForeignKey(ReferenceTableColumn("ServiceType", "ServiceTypeID"))
      asTable.CreateTable()
    End Sub

    ''' <summary>
    ''' Drops the table created by CreateInspectionAnswerDefectServiceTypesTable_OSCA_9793 and
    ''' recreates it with the same two-column shape under a new name. This step therefore needs that
    ''' one to have run first.
    ''' </summary>
    Private Sub ReplaceInspectionAnswerDefectServiceTypesTable_OSCA_9997()
      Dim asTable = ReferenceTable("InspectionAnswerDefectServiceTypes")
      asTable.DropTable()

      Dim asTable2 = DefineTable("InspectionAnswerDefectCreationExcludedServiceTypes")
      asTable2.DefineUniqueIdentifierColumn("InspectionAnswerID").SetPrimaryKey().SetForeignKey(ReferenceTableColumn("InspectionAnswer", "InspectionAnswerID"))
      asTable2.DefineUniqueIdentifierColumn("ServiceTypeID").SetPrimaryKey().SetForeignKey(ReferenceTableColumn("ServiceType", "ServiceTypeID"))
      asTable2.CreateTable()
    End Sub

    ''' <summary>
    ''' Clears the saved layouts of two grids on OscPickerForm, so they are rebuilt instead of
    ''' restored with out-of-date columns.
    ''' </summary>
    Private Sub ResetControlStates()
      DeleteControlStates("OscPickerForm", "dgrvDocuments")
      DeleteControlStates("OscPickerForm", "DocumentFileLastAccessedDataGridViewTextBox")
    End Sub

    Private Sub DeleteControlStates(formName As String, Optional controlName As String = Nothing)
      ' The control name is matched as a substring. When controlName is Nothing, VB joins it as an
      ' empty string, giving LIKE '%%', which deletes every row for the form that has a non-null
      ' ControlName.
      ReferenceTable("ControlState").DeleteRecords("t").Where("FormName = '" & formName & "' AND ControlName LIKE '%" & controlName & "%'").Commit("Deleting ControlState for Form: '" & formName & "' Control: '" & controlName & "' ")
    End Sub

  End Class

  Partial Private NotInheritable Class OscSqlScript77
    Inherits OscSqlScriptV2

    ''' <summary>
    ''' The version number this script reports for itself.
    ''' </summary>
    Public Overrides ReadOnly Property SqlScriptVersion() As Integer
      Get
        Return 77
      End Get
    End Property

    ''' <summary>
    ''' Each step's order matters here. The inspections column must exist before the controller user
    ''' is updated, and signatures must be re-encoded while the column can still be read as text,
    ''' before its type changes. This class's own ResetControlStates runs last.
    ''' </summary>
    Protected Overrides Sub ExecuteSQLScriptStub()
      AddCanAccessInspectionsColumnToUserTable_OSCA_10377()
      AutomaticJobDocumentDirectoryNumber_OSCA_10494()
      AddConvertedJobIDColumnToClientWorkflowTable_OSCA_10418()
      UpdateControllerUserSetCanAccessInspectionsTrue_OSCA_10506()
      ConvertInspectionCompletionSignatureToSvg_OSCA_10636()
      ConvertInspectionCompletionSignatureColumnToVarChar_OSCA_10703()

      ResetControlStates()
    End Sub

    Public Sub AddCanAccessInspectionsColumnToUserTable_OSCA_10377()
      Dim asTable = ReferenceTable("User")
      ' New users get 0 from the default constraint unless a value is given.
      Dim asColumn = asTable.DefineBitColumn("CanAccessInspections")
      asColumn.SetDefaultConstraintValue("0")
      asTable.AddColumns()
    End Sub

    Public Sub AutomaticJobDocumentDirectoryNumber_OSCA_10494()
      Dim asCustomCommand = New SqlCustomCommand(Me)
      ' The IF NOT EXISTS check on the constraint name keeps a second run from failing. After
      ' this, new Jobs rows get the next sequence value automatically.
      asCustomCommand.ExecuteCommand("IF NOT EXISTS (SELECT NULL FROM SYS.OBJECTS WHERE TYPE = 'D' AND NAME = 'DF_Jobs_DocumentDirectoryNumber')   ALTER TABLE [dbo].[Jobs] ADD CONSTRAINT DF_Jobs_DocumentDirectoryNumber DEFAULT       (NEXT VALUE FOR [dbo].[JobDocumentDirectoryNumber]) FOR [DocumentDirectoryNumber]")
      ' NEXT VALUE FOR is evaluated for each updated row, so every job that had no number gets its
      ' own value.
      asCustomCommand.ExecuteCommand("UPDATE [dbo].[Jobs] SET [DocumentDirectoryNumber] = (NEXT VALUE FOR [dbo].[JobDocumentDirectoryNumber]) WHERE [DocumentDirectoryNumber] IS NULL")
      ' This runs last because NOT NULL can be applied only once no NULL values remain.
      asCustomCommand.ExecuteCommand("ALTER TABLE [dbo].[Jobs] ALTER COLUMN [DocumentDirectoryNumber] INTEGER NOT NULL")
    End Sub

    Public Sub AddConvertedJobIDColumnToClientWorkflowTable_OSCA_10418()
      ' The Job a Client Workflow was converted into (ClientWorkflow.ConvertedJob).
      Dim asTable = ReferenceTable("ClientWorkflow")
      ' Nullable, because only workflows that were converted have a job.
      asTable.DefineUniqueIdentifierColumn("ConvertedJobID").SetNullable(True).SetForeignKey(ReferenceTableColumn("Jobs", "JobID"), Nothing, Nothing)
      asTable.AddColumns()
    End Sub

    Public Sub UpdateControllerUserSetCanAccessInspectionsTrue_OSCA_10506()
      ' The column added by OSCA_10377 defaults to 0; the Controller keeps access to everything.
      Dim asUpdate = ReferenceTable("User").UpdateRecords("t")
      asUpdate.Set("CanAccessInspections", True)
      asUpdate.Where("LogonName", Nothing, User.CONTROLLER_LOGON_NAME)
      asUpdate.Commit("Setting CanAccessInspections for the Controller User")
    End Sub

    ''' <summary>
    ''' The signature was kept as SVG markup in the Xml column; it is now kept as the base64 text of
    ''' that markup (Inspection.SignOffSignatureSvg, read back by WordDocumentTemplate). Only values
    ''' still holding markup are re-encoded, so the step can run again.
    ''' </summary>
    Public Sub ConvertInspectionCompletionSignatureToSvg_OSCA_10636()
      Dim signatures As New List(Of Tuple(Of Guid, String))
      ' SQL Server cannot apply LIKE to an Xml column, so the value is cast to NVARCHAR(MAX) for
      ' both the filter and the read.
      Using asSqlCommand As New SqlClient.SqlCommand("SELECT [InspectionID], CAST([CompletedSignOffSignature] AS NVARCHAR(MAX)) FROM [dbo].[Inspection] WHERE CAST([CompletedSignOffSignature] AS NVARCHAR(MAX)) LIKE N'<%'",
                                                     DatabaseSqlTransaction.Connection,
                                                     DatabaseSqlTransaction)
        ' Every row is read before any update runs, because the reader must be closed first.
        Using reader = asSqlCommand.ExecuteReader
          Do While reader.Read
            signatures.Add(Tuple.Create(reader.GetGuid(0), reader.GetString(1)))
          Loop
        End Using
      End Using

      For Each signature In signatures
        Using asSqlCommand As New SqlClient.SqlCommand("UPDATE [dbo].[Inspection] SET [CompletedSignOffSignature] = @Signature WHERE [InspectionID] = @InspectionID",
                                                       DatabaseSqlTransaction.Connection,
                                                       DatabaseSqlTransaction)
          ' Size -1 means NVARCHAR(MAX). The markup is encoded to UTF-8 bytes and then to base64,
          ' for example "<a/>" becomes "PGEvPg==". The base64 alphabet has no '<', so converted
          ' rows no longer match the LIKE filter.
          asSqlCommand.Parameters.Add("@Signature", SqlDbType.NVarChar, -1).Value = Convert.ToBase64String(Encoding.UTF8.GetBytes(signature.Item2))
          ' The update uses parameters, so the signature text reaches the server as a value and
          ' not as part of the SQL text.
          asSqlCommand.Parameters.Add("@InspectionID", SqlDbType.UniqueIdentifier).Value = signature.Item1
          asSqlCommand.ExecuteNonQuery()
        End Using
      Next
    End Sub

    Public Sub ConvertInspectionCompletionSignatureColumnToVarChar_OSCA_10703()
      ' Base64 text needs no Xml type; the column becomes VarChar(MAX) as Inspection maps it.
      Dim asTable = ReferenceTable("Inspection")
      ' Size -1 gives VarChar(MAX). The column stays nullable, so inspections without a signature
      ' keep NULL.
      asTable.DefineVarCharColumn("CompletedSignOffSignature", -1).SetNullable(True)
      asTable.AlterColumns()
    End Sub

    ''' <summary>
    ''' This class has its own private ResetControlStates, and script 76's copy is not called from
    ''' here.
    ''' </summary>
    Private Sub ResetControlStates()
      ' No saved control layout depends on the columns changed by this script.
    End Sub

  End Class


End Class
