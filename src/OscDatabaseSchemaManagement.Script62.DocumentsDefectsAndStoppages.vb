' Applies one batch of database schema and data upgrade steps, each as a private Sub of the nested
' script class. The steps clone two document templates along with their child rows and add default
' constraints. They also seed Code rows, renumber reportable properties, and rename permissions
' and function references. Other steps rebuild a table with a surrogate key, add and backfill
' columns, create the defect category and room name tables, and number sub-jobs. The Subs share no
' fields; each builds its own helper objects and works on the database directly. The template
' clones read and write the StandardToRecipients, StandardCCRecipients and StandardBCCRecipients
' columns, so those columns must already exist when the clones run.
Imports FenvoRix.Foundation
Imports FenvoRix.Foundation.DatabaseSchemaUpgradeModule


Partial Public NotInheritable Class OscDatabaseSchemaManagement
    Inherits Foundation.DatabaseSchemaManagement

    Partial Private NotInheritable Class OscSqlScript62
        Inherits OscSqlScript

        ''' <summary>
        ''' Creates two document templates by copying every setting column from an existing
        ''' template. Only the SystemCode, TemplateID, Description and Summary are given new values.
        ''' Each new template's child rows are copied only when its CreateEntry call returns True.
        ''' </summary>
        Private Sub AddWorkRescheduleDocuments_OSC_2976()
            Dim sse = New CsSqlScript.CreateUpdateDeleteEntry()
            ' Each call runs a separate single-column select against the source template row and
            ' returns the value as Object. A template is therefore copied one column at a time,
            ' and the value keeps its database type when passed to AddField.
            Dim GetTemp = Function(input As String) CsSqlScript.Select(Of Object)(input,
                    "FROM [DocumentTemplate] WHERE SystemCode = 'JobWorkReleaseCorrespondence'")
            ' The ID is generated here, not by the database, so that the child-row copies below
            ' can embed it.
            Dim newTemplateId = Guid.NewGuid
            sse.TableName = "DocumentTemplate"
            sse.AddField("SystemCode", "WorkRecheduleCorrespondence", True)
            sse.AddField("TemplateID", newTemplateId, False)
            sse.AddField("Description", "Reschedule Work Release Correspondence", False)
            sse.AddField("Summary", "Used when emailing a Reschedule Work Release", False)
            sse.AddField("Path", GetTemp("Path"), False)
            sse.AddField("SaveToJob", GetTemp("SaveToJob"), False)
            sse.AddField("Type", GetTemp("Type"), False)
            sse.AddField("SaveToServiceProvider", GetTemp("SaveToServiceProvider"), False)
            sse.AddField("Password", GetTemp("Password"), False)
            sse.AddField("SaveToJobVariation", GetTemp("SaveToJobVariation"), False)
            sse.AddField("DefaultDescription", GetTemp("DefaultDescription"), False)
            sse.AddField("DefaultAvailableOffline", GetTemp("DefaultAvailableOffline"), False)
            sse.AddField("Active", GetTemp("Active"), False)
            sse.AddField("GenerateAsPdf", GetTemp("GenerateAsPdf"), False)
            sse.AddField("SaveToContactWorkflow", GetTemp("SaveToContactWorkflow"), False)
            sse.AddField("SaveToContact", GetTemp("SaveToContact"), False)
            sse.AddField("SendToClientPortal", GetTemp("SendToClientPortal"), False)
            sse.AddField("OutlookTemplateType", GetTemp("OutlookTemplateType"), False)
            sse.AddField("OutlookTemplateLinkedMeetingItemID", GetTemp("OutlookTemplateLinkedMeetingItemID"), False)
            sse.AddField("OutlookTemplateShouldGenerateMeetingItem", GetTemp("OutlookTemplateShouldGenerateMeetingItem"), False)
            sse.AddField("StandardToRecipients", GetTemp("StandardToRecipients"), False)
            sse.AddField("StandardCCRecipients", GetTemp("StandardCCRecipients"), False)
            sse.AddField("StandardBCCRecipients", GetTemp("StandardBCCRecipients"), False)
            ' When CreateEntry returns False, the associated-template and bookmark copies below
            ' are skipped entirely.
            If sse.CreateEntry(True) Then
                'copy associated word templates
                Dim sqlCommand = New CsSqlScript.SQLCustomOperation
                ' Reads the source template's ID a second time to select its child rows.
                Dim contractTemplateId = GetTemp("TemplateID")
                Dim stringBuilder = New System.Text.StringBuilder(256)
                stringBuilder.AppendLine("INSERT INTO DocumentTemplateAssociatedTemplate(OwningTemplateID, ReferencedTemplateID)")
                ' The GUID is inlined as a quoted string literal, so SQL Server converts it to
                ' uniqueidentifier when inserting.
                stringBuilder.AppendLine("SELECT '" & newTemplateId.ToString & "', dt.ReferencedTemplateID")
                stringBuilder.AppendLine("FROM DocumentTemplateAssociatedTemplate dt")
                stringBuilder.AppendLine(" WHERE dt.OwningTemplateID = '" & contractTemplateId.ToString & "'")
                sqlCommand.ExecuteCommand(stringBuilder.ToString)
                Dim sqlStatement = New Text.StringBuilder(256)
                sqlStatement.AppendLine("INSERT INTO DocumentTemplateOutlookBookmark (ReferenceID, DocumentTemplateID, Reference, ReportableProperty, ServiceID, OutlookBookmarkType, CustomControlID)")
                ' NEWID() gives each copied Outlook bookmark its own ReferenceID, so the copies do
                ' not share the source rows' ReferenceID values.
                sqlStatement.AppendLine("SELECT NEWID(), '" & newTemplateId.ToString() & "', dt.Reference, dt.ReportableProperty, dt.ServiceID, dt.OutlookBookmarkType, dt.CustomControlID")
                sqlStatement.AppendLine("FROM [DocumentTemplateOutlookBookmark] dt")
                sqlStatement.AppendLine("WHERE dt.DocumentTemplateID = '" & contractTemplateId.ToString & "'")
                sqlCommand.ExecuteCommand(sqlStatement.ToString)
            End If

            ' Second clone, taken from the JobWorkRelease template. Unlike the first clone, it
            ' copies Word bookmarks rather than Outlook bookmarks.
            Dim sse2 = New CsSqlScript.CreateUpdateDeleteEntry()
            Dim GetTemp2 = Function(input As String) CsSqlScript.Select(Of Object)(input,
                    "FROM [DocumentTemplate] WHERE SystemCode = 'JobWorkRelease'")
            Dim newTemplateId2 = Guid.NewGuid
            sse2.TableName = "DocumentTemplate"
            sse2.AddField("SystemCode", "WorkRescheduleRelease", True)
            sse2.AddField("TemplateID", newTemplateId2, False)
            sse2.AddField("Description", "Reschedule Work Release", False)
            sse2.AddField("Summary", "Used when generating a Reschedule Work Release", False)
            sse2.AddField("Path", GetTemp2("Path"), False)
            sse2.AddField("SaveToJob", GetTemp2("SaveToJob"), False)
            sse2.AddField("Type", GetTemp2("Type"), False)
            sse2.AddField("SaveToServiceProvider", GetTemp2("SaveToServiceProvider"), False)
            sse2.AddField("Password", GetTemp2("Password"), False)
            sse2.AddField("SaveToJobVariation", GetTemp2("SaveToJobVariation"), False)
            sse2.AddField("DefaultDescription", GetTemp2("DefaultDescription"), False)
            sse2.AddField("DefaultAvailableOffline", GetTemp2("DefaultAvailableOffline"), False)
            sse2.AddField("Active", GetTemp2("Active"), False)
            sse2.AddField("GenerateAsPdf", GetTemp2("GenerateAsPdf"), False)
            sse2.AddField("SaveToContactWorkflow", GetTemp2("SaveToContactWorkflow"), False)
            sse2.AddField("SaveToContact", GetTemp2("SaveToContact"), False)
            sse2.AddField("SendToClientPortal", GetTemp2("SendToClientPortal"), False)
            sse2.AddField("OutlookTemplateType", GetTemp2("OutlookTemplateType"), False)
            sse2.AddField("OutlookTemplateLinkedMeetingItemID", GetTemp2("OutlookTemplateLinkedMeetingItemID"), False)
            sse2.AddField("OutlookTemplateShouldGenerateMeetingItem", GetTemp2("OutlookTemplateShouldGenerateMeetingItem"), False)
            sse2.AddField("StandardToRecipients", GetTemp2("StandardToRecipients"), False)
            sse2.AddField("StandardCCRecipients", GetTemp2("StandardCCRecipients"), False)
            sse2.AddField("StandardBCCRecipients", GetTemp2("StandardBCCRecipients"), False)
            If sse2.CreateEntry(True) Then
                Dim sqlCommand = New CsSqlScript.SQLCustomOperation()

                'copy associated word templates
                Dim vowTemplateId = GetTemp2("TemplateID")
                Dim stringBuilder = New System.Text.StringBuilder(256)
                stringBuilder.AppendLine("INSERT INTO DocumentTemplateAssociatedTemplate(OwningTemplateID, ReferencedTemplateID)")
                stringBuilder.AppendLine("SELECT '" & newTemplateId2.ToString & "', dt.ReferencedTemplateID")
                stringBuilder.AppendLine("FROM DocumentTemplateAssociatedTemplate dt")
                stringBuilder.AppendLine(" WHERE dt.OwningTemplateID = '" & vowTemplateId.ToString & "'")
                sqlCommand.ExecuteCommand(stringBuilder.ToString)

                'copy word bookmarks
                Dim sqlStatement = New Text.StringBuilder(256)
                ' The column list matches the Outlook copy except that it has no
                ' OutlookBookmarkType.
                sqlStatement.AppendLine("INSERT INTO [DocumentTemplateWordBookmark] (ReferenceID, DocumentTemplateID, Reference, ReportableProperty, ServiceID, CustomControlID)")
                sqlStatement.AppendLine("SELECT NEWID(), '" & newTemplateId2.ToString() & "', dt.Reference, dt.ReportableProperty, dt.ServiceID, dt.CustomControlID")
                sqlStatement.AppendLine("FROM [DocumentTemplateWordBookmark] dt")
                sqlStatement.AppendLine("WHERE dt.DocumentTemplateID = '" & vowTemplateId.ToString() & "'")
                sqlCommand.ExecuteCommand(sqlStatement.ToString)

            End If
        End Sub

        ''' <summary>
        ''' Gives the SynchronisedByGateway column in both workflow custom-control value tables a
        ''' default of 0.
        ''' </summary>
        Private Sub AddDefaultValueToContactWorkflowSynchronisedByGateway_OSC_4924()
            AddDefaultConstraintToExistingColumn("PersonWorkflowCustomControlValue", "SynchronisedByGateway", "0", Nothing)
            AddDefaultConstraintToExistingColumn("ClientWorkflowCustomControlValue", "SynchronisedByGateway", "0", Nothing)
        End Sub

        ''' <summary>
        ''' Seeds Code domain 20, code 8 with Boolean1 set to True. It then renumbers reportable
        ''' properties in three template tables and renames a permission and four system function
        ''' references.
        ''' </summary>
        Private Sub ClaimableStoppageUpgradeScript_OSC_689()
            Dim sp = New CsSqlScript.CreateUpdateDeleteEntry
            sp.TableName = "Code"
            sp.AddField("DomainNumber", 20, True)
            sp.AddField("CodeNumber", 8, True)
            sp.AddField("Name", "ClaimableStoppagesAffectContract", False)
            sp.AddField("Description", "Boolean1 Determines if Claimable Stoppages affects the Contract's Duration.", False)
            sp.AddField("Boolean1", True, False)
            sp.CreateEntry(True)

            'rename reportableProperties in the DocumentTemplateWordBookmark, DocumenTTemplateExcelCell, and DocumentTemplateOutlookBookmark tables
            Dim renames = {Tuple.Create(1230, 1232), Tuple.Create(1240, 1241)}
            ' Item1 is the old property number and Item2 is the new one, so rows holding 1230
            ' become 1232. No new number equals a later old number, so the two passes cannot
            ' chain. That makes three tables times two pairs, or six updates, through the one
            ' reused sp object.
            For Each rename As Tuple(Of Integer, Integer) In renames
                For Each tableName In {"DocumentTemplateWordBookmark", "DocumenTTemplateExcelCell", "DocumentTemplateOutlookBookmark"}
                    sp.TableName = tableName
                    sp.AddField("ReportableProperty", rename.Item2, False)
                    sp.Where(sp.AddWhere("ReportableProperty", Op.Equal, rename.Item1))
                    sp.UpdateEntry(True, True)
                Next
            Next

            ' renaming permissions
            RenamePermission("Jobs_EditJobs_Stoppages_AddNonClaimableStoppage", "Jobs_EditJobs_Stoppages_AddNonReportableStoppage")

            ' renaming functions
            sp = Nothing
            ' Each tuple passes the old function name first and the new name second to
            ' RenameSystemFunctionReference.
            For Each func In {Tuple.Create("Job_TotalStoppageDays", "Job_TotalStoppageCalendarDays"),
                Tuple.Create("Job_StoppageCount", "Job_ClaimableStoppageCount"),
                Tuple.Create("Job_TotalClaimableStoppageCalenderDays", "Job_TotalClaimableStoppageCalendarDays"),
                Tuple.Create("Job_TotalNonReportableStoppageCalenderDays", "Job_TotalNonReportableStoppageCalendarDays")}
                RenameSystemFunctionReference(func.Item1, func.Item2)
            Next

        End Sub

        ''' <summary>
        ''' Rebuilds ReportWorkflowColumnService with a GUID key column by round-tripping its rows
        ''' through a temporary copy. The steps run in order: copy out, drop, recreate, copy back,
        ''' add foreign keys, drop the copy. The original is dropped only after its rows are saved,
        ''' and the copy is dropped only after they are restored.
        ''' </summary>
        Private Sub RebuildEditColumnScreen_OSC_4860()
            Dim sql = New CsSqlScript.SqlTable With {.TableName = "ReportWorkflowColumnService2"}
            ' ReportColumnID and Sequence are both passed to DefinePrimaryKeyColumn for the
            ' temporary copy.
            sql.DefinePrimaryKeyColumn(sql.DefineColumn("ReportColumnID", SqlDbType.UniqueIdentifier, CsSqlScript.NullableEnum.No))
            sql.DefineColumn("ServiceID", SqlDbType.UniqueIdentifier, CsSqlScript.NullableEnum.No)
            sql.DefinePrimaryKeyColumn(sql.DefineColumn("Sequence", SqlDbType.Int, CsSqlScript.NullableEnum.No))
            sql.CreateTable()
            'copy data
            Dim copyScript = New CsSqlScript.SQLCustomOperation
            copyScript.ExecuteCommand("INSERT INTO ReportWorkflowColumnService2(ReportColumnID, ServiceID, Sequence) SELECT ReportColumnID, ServiceID, Sequence FROM ReportWorkflowColumnService")
            'drop the table
            sql.TableName = "ReportWorkflowColumnService"
            sql.DropTable()

            'recreate with new primary key column
            sql.TableName = "ReportWorkflowColumnService"
            ' The copy-back insert below omits this column, so each restored row gets its key from
            ' the NEWID() default.
            sql.DefinePrimaryKeyColumn(sql.DefineColumn("ExecutiveReportColumnServiceReferenceID", SqlDbType.UniqueIdentifier, CsSqlScript.NullableEnum.No).SetDefaultConstraintValue("NEWID()"))
            sql.DefineColumn("ReportColumnID", SqlDbType.UniqueIdentifier, CsSqlScript.NullableEnum.No)
            sql.DefineColumn("ServiceID", SqlDbType.UniqueIdentifier, CsSqlScript.NullableEnum.No)
            sql.DefineColumn("Sequence", SqlDbType.Int, CsSqlScript.NullableEnum.No)
            sql.CreateTable()
            'copy data
            Call New CsSqlScript.SQLCustomOperation().ExecuteCommand("INSERT INTO ReportWorkflowColumnService(ReportColumnID, ServiceID, Sequence) SELECT ReportColumnID, ServiceID, Sequence FROM ReportWorkflowColumnService2")
            'create foreign keys
            sql.DefineColumn("ReportColumnID")
            ' The foreign keys are added after the data is restored, so the restored rows are
            ' checked against ReportWorkflowColumn and Service as the constraints are created.
            sql.DefineForeignKeyReferencedColumn("ReportColumnID")
            sql.DefineForeignKeyReferencedTable("ReportWorkflowColumn")
            sql.AddForeignKey()
            sql.DefineColumn("ServiceID")
            sql.DefineForeignKeyReferencedColumn("ServiceID")
            sql.DefineForeignKeyReferencedTable("Service")
            sql.AddForeignKey()
            'drop the backup table
            sql.TableName = "ReportWorkflowColumnService2"
            ' The same sql object is retargeted at the copy and dropped last.
            sql.DropTable()
        End Sub

        ''' <summary>
        ''' Adds DocumentDescription as a nullable column, fills it from the matching Documents row,
        ''' then alters it to NOT NULL. The column starts nullable so that existing rows can receive
        ''' it. Any row left NULL after the fill, because it has no match or its Description is
        ''' NULL, makes the NOT NULL alter fail.
        ''' </summary>
        Private Sub AddSupportForDocumentDescriptionToBeRenamed_OSC_1910()
            Dim sql = New CsSqlScript.SqlTable With {.TableName = "DocumentHistoricFile"}
            sql.DefineColumn("DocumentDescription", SqlDbType.NVarChar, 150, CsSqlScript.NullableEnum.Yes)
            sql.AddColumns()

            Dim customOp = New CsSqlScript.SQLCustomOperation()
            customOp.ExecuteCommand("UPDATE DocumentHistoricFile" & vbCrLf &
                                    "SET DocumentHistoricFile.DocumentDescription = Documents.Description" & vbCrLf &
                                    "FROM Documents " & vbCrLf &
                                    "WHERE DocumentHistoricFile.DocumentID = Documents.DocumentID")

            Dim oSql = New CsSqlScript.SqlTable() With {.TableName = "DocumentHistoricFile"}
            oSql.DefineColumn("DocumentDescription", SqlDbType.NVarChar, 150, CsSqlScript.NullableEnum.No)
            oSql.AlterColumns()
        End Sub

        ''' <summary>
        ''' Replaces the integer DefectCategory column on JobActivity with a foreign key to a new
        ''' DefectCategory table. The table is seeded with three rows, and existing activities are
        ''' mapped to them.
        ''' </summary>
        Private Sub AddDefectCategoryFunctionality_OSC_4243()

            'create new table
            Dim sql = New CsSqlScript.SqlTable With {.TableName = "DefectCategory"}
            sql.DefinePrimaryKeyColumn(sql.DefineColumn("DefectCategoryID", SqlDbType.UniqueIdentifier, CsSqlScript.NullableEnum.No).SetDefaultConstraintValue("NEWID()"))
            sql.DefineColumn("Name", SqlDbType.NVarChar, 50, CsSqlScript.NullableEnum.Yes)
            ' Bit defaults are passed as the SQL literals "1" and "0".
            sql.DefineColumn("IsActive", SqlDbType.Bit, CsSqlScript.NullableEnum.No).DefaultConstraintValue = "1"
            sql.DefineColumn("IsDefaultNew", SqlDbType.Bit, CsSqlScript.NullableEnum.No).DefaultConstraintValue = "0"
            sql.DefineColumn("IsDefaultFromActivity", SqlDbType.Bit, CsSqlScript.NullableEnum.No).DefaultConstraintValue = "0"
            sql.DefineColumn("Type", SqlDbType.Int, CsSqlScript.NullableEnum.No).DefaultConstraintValue = "0"
            sql.CreateTable()

            'Add new column
            sql.TableName = "JobActivity"
            sql.DefineColumn("DefectCategoryID", SqlDbType.UniqueIdentifier, CsSqlScript.NullableEnum.Yes)
            sql.AddColumns()

            'add foreign key
            sql.DefineColumn("DefectCategoryID")
            sql.DefineForeignKeyReferencedTable("DefectCategory")
            sql.DefineForeignKeyReferencedColumn("DefectCategoryID")
            sql.AddForeignKey()

            'populate new table and update relevent relations
            Dim postHandoverId = Guid.NewGuid()
            Dim preHandoverId = Guid.NewGuid()
            Dim nonReportableId = Guid.NewGuid()
            Dim sse = New CsSqlScript.CreateUpdateDeleteEntry()

            ' Each tuple holds the enum member, the new row ID and the Type value. Only
            ' PostHandover gets Type 1, and each Name comes from the enum member's GetDescription.
            Dim CategoryEnum = {
                Tuple.Create(DefectCategoryEnum.PostHandover, postHandoverId, 1),
                Tuple.Create(DefectCategoryEnum.NonReportable, nonReportableId, 0),
                Tuple.Create(DefectCategoryEnum.PreHandover, preHandoverId, 0)}

            For Each Category In CategoryEnum
                sse.TableName = "DefectCategory"
                sse.AddField("DefectCategoryID", Category.Item2, False)
                sse.AddField("Name", Category.Item1.GetDescription, True)
                sse.AddField("Type", Category.Item3, False)
                sse.CreateEntry(True)
            Next
            sse = Nothing

            ' OSC-5415 this customscript is run twice during the creation of the database in automated test 
            If CsSqlScript.ColumnExists("DefectCategory", "JobActivity") Then
                ' The old integers map as 0 to post-handover, 1 to pre-handover and 2 to
                ' non-reportable, which is not the order of the tuples above. Activities with any
                ' other value, or NULL, keep a NULL DefectCategoryID, which the nullable column
                ' allows.
                Dim customOperation = New CsSqlScript.SQLCustomOperation
                customOperation.ExecuteCommand("UPDATE JobActivity SET DefectCategoryID = " _
                               & DataHelperModule.GetSqlValueAsString(postHandoverId) _
                               & " WHERE DefectCategory = " & 0)
                customOperation.ExecuteCommand("UPDATE JobActivity SET DefectCategoryID = " _
                               & DataHelperModule.GetSqlValueAsString(preHandoverId) _
                               & " WHERE DefectCategory = " & 1)
                customOperation.ExecuteCommand("UPDATE JobActivity SET DefectCategoryID = " _
                               & DataHelperModule.GetSqlValueAsString(nonReportableId) _
                               & " WHERE DefectCategory = " & 2)

                'remove unused column
                Dim unUsedColumn = New CsSqlScript.SqlTable With {.TableName = "JobActivity"}
                ' The old column is dropped only after all three updates have read it.
                unUsedColumn.DefineColumn("DefectCategory")
                unUsedColumn.DropColumns()
            End If
        End Sub

        ''' <summary>
        ''' Creates a RoomName lookup table and seeds it with fourteen names. It then adds the
        ''' DefectActivityLocation link table between room names and job activities, and Code domain
        ''' 8, code 22 with Boolean1 set to False.
        ''' </summary>
        Private Sub AddRoomNameFunctinalityToDefects_OSC_4236()

            'create new table
            Dim sql = New CsSqlScript.SqlTable With {.TableName = "RoomName"}
            sql.DefinePrimaryKeyColumn(sql.DefineColumn("RoomNameID", SqlDbType.UniqueIdentifier, CsSqlScript.NullableEnum.No).SetDefaultConstraintValue("NEWID()"))
            sql.DefineColumn("Name", SqlDbType.NVarChar, 50, CsSqlScript.NullableEnum.Yes)
            sql.DefineColumn("Sequence", SqlDbType.Int, CsSqlScript.NullableEnum.No)
            sql.DefineColumn("IsActive", SqlDbType.Bit, CsSqlScript.NullableEnum.No).DefaultConstraintValue = "1"
            sql.CreateTable()

            Dim sse = New CsSqlScript.CreateUpdateDeleteEntry()

            sse.TableName = "RoomName"
            ' The indexed Select pairs each name with its zero-based position, so Entry gets
            ' Sequence 0 and Garage gets 13. Each row also gets a fresh GUID.
            For Each entry In {"Entry", "Hallway", "Living Room", "Lounge Room", "Kitchen", "Dining Room", "Bathroom", "Laundry", "Main Bedroom", "Ensuite", "Bedroom 1", "Bedroom 2", "Study", "Garage"}.Select(Function(rn, i) Tuple.Create(rn, i))
                sse.AddField("Name", entry.Item1, True)
                sse.AddField("Sequence", entry.Item2, False)
                sse.AddField("RoomNameID", Guid.NewGuid(), False)
                sse.CreateEntry(True)
            Next
            sse = Nothing

            ' add defect location table with relations
            sql = New CsSqlScript.SqlTable With {.TableName = "DefectActivityLocation"}
            sql.DefinePrimaryKeyColumn(sql.DefineColumn("RoomNameID", SqlDbType.UniqueIdentifier, CsSqlScript.NullableEnum.No))
            sql.DefinePrimaryKeyColumn(sql.DefineColumn("ActivityID", SqlDbType.UniqueIdentifier, CsSqlScript.NullableEnum.No))
            ' The table is created with both ID columns passed to DefinePrimaryKeyColumn, and the
            ' two foreign keys are added afterwards on the same object.
            sql.CreateTable()
            sql.DefineColumn("RoomNameID")
            sql.DefineForeignKeyReferencedTable("RoomName")
            sql.DefineForeignKeyReferencedColumn("RoomNameID")
            sql.AddForeignKey()
            sql.DefineColumn("ActivityID")
            sql.DefineForeignKeyReferencedTable("JobActivity")
            sql.DefineForeignKeyReferencedColumn("ActivityID")
            sql.AddForeignKey()

            'add code
            Dim lsc = New CsSqlScript.CreateUpdateDeleteEntry With {.TableName = "Code"}
            lsc.AddField("DomainNumber", 8, True)
            lsc.AddField("CodeNumber", 22, True)
            lsc.AddField("Description", "Boolean 1 contains the flag indicating if the Defect Location in the Work Release column selector form is checked by default", False)
            lsc.AddField("Name", "ActivityDefectLocation", False)
            lsc.AddField("Boolean1", False, False)
            lsc.CreateEntry(True)

        End Sub

        ''' <summary>
        ''' Adds three nullable nvarchar(1024) recipient columns to DocumentTemplate.
        ''' </summary>
        Private Sub AddStandardOutlookRecipientColumns_OSC_4103()
            'Create new columns
            Dim sql = New CsSqlScript.SqlTable With {.TableName = "DocumentTemplate"}
            sql.DefineColumn("StandardToRecipients", SqlDbType.NVarChar, 1024, CsSqlScript.NullableEnum.Yes)
            sql.DefineColumn("StandardCCRecipients", SqlDbType.NVarChar, 1024, CsSqlScript.NullableEnum.Yes)
            sql.DefineColumn("StandardBCCRecipients", SqlDbType.NVarChar, 1024, CsSqlScript.NullableEnum.Yes)
            sql.AddColumns()
        End Sub

        ''' <summary>
        ''' Adds a nullable SubJobSequence column and backfills it with each sub-job's zero-based
        ''' position within its master job.
        ''' </summary>
        Private Sub AddSubJobSequence_OSC_4717()
            'add column 
            Dim sql = New CsSqlScript.SqlTable With {.TableName = "Jobs"}
            sql.DefineColumn("SubJobSequence", SqlDbType.Int, CsSqlScript.NullableEnum.Yes)
            sql.AddColumns()

            Dim sqlScriptQuery = New CsSqlScript.SQLCustomOperation

            Dim stringBuilder = New System.Text.StringBuilder(128)
            stringBuilder.AppendLine("With cte_SubJobNumber AS")
            stringBuilder.AppendLine(vbTab & "(")
            ' Subtracting 1 makes the numbering start at 0. For example, sub-jobs numbered 3, 5
            ' and 9 under one master get 0, 1 and 2, and rows with a NULL MasterJobID all fall
            ' into one partition.
            stringBuilder.AppendLine(vbTab & vbTab & "SELECT JobID, (ROW_NUMBER() OVER (PARTITION BY MasterJobID ORDER BY SubJobNumber) - 1) AS RowNumber")
            stringBuilder.AppendLine(vbTab & vbTab & "FROM Jobs")
            stringBuilder.AppendLine(vbTab & vbTab & "WHERE SubJobNumber IS NOT NULL")
            stringBuilder.AppendLine(vbTab & ")")
            stringBuilder.AppendLine("UPDATE j")
            stringBuilder.AppendLine("SET j.SubJobSequence = sjn.RowNumber")
            stringBuilder.AppendLine("FROM Jobs j INNER JOIN cte_SubJobNumber sjn ON j.JobID = sjn.JobID")
            ' Only rows whose SubJobSequence is still NULL are set, so existing values are kept.
            ' Jobs without a SubJobNumber stay NULL.
            stringBuilder.AppendLine("WHERE j.SubJobSequence IS NULL AND j.SubJobNumber IS NOT NULL")

            sqlScriptQuery.ExecuteCommand(stringBuilder.ToString)

        End Sub

    End Class

End Class
