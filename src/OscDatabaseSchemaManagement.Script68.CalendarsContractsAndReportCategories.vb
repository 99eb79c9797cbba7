' Applies a series of independent schema and reference-data migration steps, one private Sub per
' change. The steps create tables, add or alter columns and foreign keys, seed Code rows, and
' rename or delete permission IDs. Each step uses the same fluent pattern: DefineTable or
' ReferenceTable, then Define*Column, then CreateTable, AddColumns, AlterColumns or DropColumns;
' row changes go through InsertRecord, UpdateRecords or DeleteRecords and end in Commit with a log
' message. Several steps run their backfill only when AddColumns or CreateTable reports a new
' column or table. Some steps depend on order: ReportCategory must exist before the
' ReportCategoryID foreign keys, and the calendar link reads DefaultJobCalendar before another
' step drops it.
Imports FenvoRix.Foundation
Imports System.Data.SqlClient

Partial Public NotInheritable Class OscDatabaseSchemaManagement
    Inherits DatabaseSchemaManagement
    Private NotInheritable Partial Class OscSqlScript68
        Inherits OscSqlScriptV2

        ' OSCA-451:  Variation Number or Reference in the Activity Description
        Private Sub CreateVariationDescriptionDisplayCode_OSCA_451()

            ' Seeds one Code row under DomainNumber 26, CodeNumber 2, with Integer1 starting at 0.
            ' The third argument of Set is True only for the two identifying columns and False for
            ' the rest, the same pattern as the other Code inserts here.
            With ReferenceTable("Code").InsertRecord()
                .Set("DomainNumber", 26, True)
                .Set("CodeNumber", 2, True)
                .Set("Name", "VariationActivityDescriptionDisplay", False)
                .Set("Description", "Integer1 defines if Variation Number Or Reference Is displayed on Activity Description", False)
                .Set("Integer1", 0, False)
                .Commit("Creating VariationDescriptionDisplay Code")
            End With
        End Sub

        ' OSCA-527:  Whiteboard Milestone Set
        Private Sub AddMilestoneSetItems_OSCA_527()

            ' A fixed GUID gives the default set a known identity. The same value is used for the
            ' seed row and for backfilling existing set items, so both refer to the same row.
            Dim SystemDefaultSetID As New Guid("1CC8DC2C-8C21-44F4-9BB2-549F978A9F15")

            ' Creates the set table, then seeds a single row named System with Default set to 1.
            ' That row becomes the target that existing items are linked to below.
            With DefineTable("WhiteboardMilestoneSet")
                ' The NEWID() default only applies when an insert omits the ID. The seed row
                ' supplies its own fixed ID.
                .DefineUniqueIdentifierColumn("WhiteboardMilestoneSetID").SetPrimaryKey(Nothing, SortOrder.Ascending).SetDefaultConstraintValue("NEWID()")
                .DefineNVarCharColumn("Name", 100).SetNullable(True)
                .DefineBitColumn("Default").SetDefaultConstraintValue("0")
                .DefineNVarCharColumn("CreatedBy", 50).SetDefaultConstraintValue("'System'")
                .DefineDateTimeColumn("CreatedOnUTC").SetDefaultConstraintValue("GETUTCDATE()")
                .CreateTable()

                With .InsertRecord()
                    .Set("WhiteboardMilestoneSetID", SystemDefaultSetID, True)
                    .Set("Name", "System", False)
                    .Set("Default", True, False)
                    .Commit("Creating Default Whiteboard Milestone Set")
                End With

            End With

            ' Relate all Whiteboard setting to the default
            With DefineTable("WhiteboardMilestoneSetItem")
                ' The column is first defined as nullable because existing item rows have no value
                ' for it. The backfill, foreign key and NOT NULL change run only when AddColumns
                ' reports that this exact column was added, so a rerun skips the whole block.
                Dim Column As SqlColumn = .DefineUniqueIdentifierColumn("WhiteboardMilestoneSetID").SetNullable(True)
                If .AddColumns.Contains(Column) Then
                    ' There is no Where clause, and IsWholeTableUpdate is set, so every existing
                    ' item is pointed at the seeded System set.
                    With .UpdateRecords("t")
                        .Set("WhiteboardMilestoneSetID", SystemDefaultSetID)
                        .IsWholeTableUpdate = True
                        .Commit("Setting current items to new value")
                    End With
                    ' The foreign key and the NOT NULL change come after the backfill. At that
                    ' point every row already holds an ID that exists in WhiteboardMilestoneSet;
                    ' any NULL left over would make the NOT NULL alter fail.
                    Column.SetForeignKey(ReferenceTableColumn("WhiteboardMilestoneSet", "WhiteboardMilestoneSetID"), SqlForeignKey.ForeignKeyDeleteRuleEnum.NoAction, Nothing)
                    .AddForeignKeys()
                    ' This changes the same column object in memory. AlterColumns then pushes the
                    ' nullability change to the database.
                    Column.SetNullable(False)

                    .AlterColumns()
                End If
            End With

        End Sub

        ' OSCA-556:  Show custom field in job control flag on custom field screen
        Private Sub AddShowInJobControlToCustomField_OSCA_556()
            ' Adds a bit column with default 0, so existing custom controls start out not shown in
            ' job control.
            With ReferenceTable("CustomControl")
                .DefineBitColumn("ShowInJobControl").SetDefaultConstraintValue("0")
                .AddColumns()
            End With

        End Sub

        ' OSCA-719:  Change System permission group permissions to same name as sub node
        Private Sub MoveStaffGroupPermissionsToSubNode_OSCA_719()

            ' Renames two permission IDs in place for group grants, old ID to new. Each rename is
            ' its own update and commit, and rows with other IDs are untouched.
            With ReferenceTable("PermissionGroupPermission")
                With .UpdateRecords("t")
                    .Set("PermissionID", "SystemSetup_StaffGroups_ViewStaffGroups")
                    .Where("PermissionID", Op.Equal, "SystemSetup_ViewStaffGroups")
                    .Commit("Updating ViewStaffGroup for Global Permission Groups")
                End With

                With .UpdateRecords("t")
                    .Set("PermissionID", "SystemSetup_StaffGroups_EditStaffGroups")
                    .Where("PermissionID", Op.Equal, "SystemSetup_EditStaffGroups")
                    .Commit("Updating EditStaffGroup for Global Permission Groups")
                End With
            End With

            ' Repeats the same two renames for per-user grants, so group and user assignments use
            ' matching IDs.
            With ReferenceTable("UserPermission")
                With .UpdateRecords("t")
                    .Set("PermissionID", "SystemSetup_StaffGroups_ViewStaffGroups")
                    .Where("PermissionID", Op.Equal, "SystemSetup_ViewStaffGroups")
                    .Commit("Updating ViewStaffGroup for User Permission Groups")
                End With

                With .UpdateRecords("t")
                    .Set("PermissionID", "SystemSetup_StaffGroups_EditStaffGroups")
                    .Where("PermissionID", Op.Equal, "SystemSetup_EditStaffGroups")
                    .Commit("Updating EditStaffGroup for User Permission Groups")
                End With
            End With
        End Sub

        ' OSCA-908: Make 'JobActivity.IsBackCharged' non-nullable
        Private Sub MakeJobActivityIsBackChargedNonNullable_OSCA_908()

            ' The guard looks up the default constraint by name. If it exists, Exit Sub leaves the
            ' method, which also skips the NOT NULL alter below. The column is made non-nullable
            ' only in the run that adds the default.
            If Exists("SELECT NULL FROM sys.objects WHERE name = 'DF_JobActivity_IsBackCharged'") Then
                OnPrint("Skipping set default value for JobActivity.IsBackCharged")
                Exit Sub
            Else
                Dim SqlScript As New SqlCustomCommand(Me)
                ' The default is added first so new rows get 0. The existing NULLs are then set to
                ' 0. Both must happen before the alter, because any remaining NULL would block NOT
                ' NULL.
                SqlScript.ExecuteCommand("ALTER TABLE dbo.JobActivity ADD CONSTRAINT [DF_JobActivity_IsBackCharged] DEFAULT 0 FOR IsBackCharged")
                SqlScript.ExecuteCommand("UPDATE dbo.JobActivity SET IsBackCharged = 0  WHERE IsBackCharged IS NULL")
            End If

            ' Now make the column not nullable
            With ReferenceTable("JobActivity")
                ' Redefining the existing column as non-nullable and calling AlterColumns applies
                ' the change. This is safe here because no NULLs remain after the update above.
                .DefineBitColumn("IsBackCharged").SetNullable(False)
                .AlterColumns()
            End With

        End Sub

        ' OSCA-1039:  Rename 'JobVariation.CreationTime' to 'CreatedOnUTC'
        Private Sub RenameJobVariationCreationTimeToCreatedOnUTC_OSCA_1039()

            ' The rename works as add, copy, then drop, because CreatedOnUTC also gets a
            ' GETUTCDATE() default.
            With ReferenceTable("JobVariation")
                .DefineDateTimeColumn("CreatedOnUTC").SetDefaultConstraintValue("GETUTCDATE()")
                'Check that the Column has not already been Renamed (i.e. Fresh Database and already upto date)
                If .AddColumns().Any Then
                    Dim SqlScript As New SqlCustomCommand(Me)
                    ' This shifts each stored local time by the hour offset between server local
                    ' time and UTC at the moment the script runs. For example, on a server at
                    ' UTC+10 the DATEDIFF gives -10, so a stored 14:00 becomes 04:00. That one
                    ' offset is applied to every row.
                    SqlScript.ExecuteCommand("UPDATE dbo.JobVariation SET CreatedOnUTC = DATEADD(hh, DATEDIFF(hh, GETDATE(), GETUTCDATE()), CreationTime)")
                    ' CreationTime is dropped only after its values have been copied into
                    ' CreatedOnUTC.
                    .DropColumn("CreationTime")
                End If
            End With

        End Sub

        ' OSCA-1304: Add new table HiaContractsOnlineMapping
        Private Sub AddHiaContractsOnlineMappingTable_OSCA_1304()
            ' ReferenceID has no default constraint, so every insert must supply it. ServiceID and
            ' CustomControlID are nullable foreign keys, which lets a mapping row refer to a
            ' service, a custom control, or neither.
            With DefineTable("HiaContractsOnlineMapping")
                .DefineUniqueIdentifierColumn("ReferenceID").SetPrimaryKey(Nothing, SortOrder.Ascending)
                .DefineIntColumn("TemplateId")
                .DefineNVarCharColumn("Reference", 512)
                .DefineIntColumn("ReportableProperty")
                .DefineUniqueIdentifierColumn("ServiceID").SetForeignKey(ReferenceTableColumn("Service", "ServiceID"), SqlForeignKey.ForeignKeyDeleteRuleEnum.NoAction, Nothing).SetNullable(True)
                .DefineUniqueIdentifierColumn("CustomControlID").SetForeignKey(ReferenceTableColumn("CustomControl", "CustomControlID"), SqlForeignKey.ForeignKeyDeleteRuleEnum.NoAction, Nothing).SetNullable(True)
                .CreateTable()
            End With
        End Sub

        ' OSCA-1360, If Add Calendar To Region Permission is Enabled, Link to "All Regions".
        Private Sub AddCalendarsToRegionsAndSetAllRegionsCalendar_OSCA_1360()
            ' This is the fixed RegionID of the All Regions row. It is matched in the Where clause
            ' below.
            Dim AllRegionID As Guid = New Guid("E9CCAB3A-9069-4FBE-BADE-C778AF4BE310")

            With ReferenceTable("Region")
                ' Adds a nullable foreign key from Region to GlobalNonWorkDayCalendar.CalendarID.
                ' The NoAction rule blocks deleting a calendar that any region still references.
                Dim Column As SqlColumn = .DefineUniqueIdentifierColumn("GlobalCalendarID").SetNullable(True).SetForeignKey(ReferenceTableColumn("GlobalNonWorkDayCalendar", "CalendarID"), SqlForeignKey.ForeignKeyDeleteRuleEnum.NoAction, Nothing)
                If .AddColumns.Contains(Column) Then
                    ' Reads the CalendarID of the row flagged DefaultJobCalendar = 1. A later step
                    ' in this file drops that column, so this method must run before it.
                    Dim DefaultCalendarID As Guid = [Select](Of Guid)("CalendarID", "FROM GlobalNonWorkDayCalendar WHERE DefaultJobCalendar = 1")

                    ' Only the All Regions row receives the calendar. Every other region keeps a
                    ' NULL GlobalCalendarID.
                    With .UpdateRecords("t")
                        .Set("GlobalCalendarID", DefaultCalendarID)
                        .Where("RegionID", Op.Equal, AllRegionID)
                        .Commit("Setting the All Regions Global Calendar to current default Job Calendar")
                    End With
                End If
            End With

        End Sub

        ' OSCA-1380, Removing Is Default on Global Calendar table since not enabling functionality to have Multiple Default Global Calendars
        Private Sub RemoveDefaultJobCalendarFromNonWorkDayCalendar_OSCA_1380()

            ' DropColumns removes every column defined here, which is just DefaultJobCalendar.
            ' Anything that reads the column, like the region calendar step above, has to run
            ' earlier.
            With ReferenceTable("GlobalNonWorkDayCalendar")
                .DefineBitColumn("DefaultJobCalendar")
                .DropColumns()
            End With
        End Sub

        ' OSCA-1384:  Removing Is Default on Global Calendar table since not enabling functionality to have Multiple Default Global Calendars
        Private Sub RemoveEditDefaultJobCalendarPermissions_OSCA_1384()

            ' Deletes the removed permission from group grants and then from user grants, so
            ' neither table keeps references to it.
            With ReferenceTable("PermissionGroupPermission")
                With .DeleteRecords("t")
                    .Where("permissionID", Op.Equal, "SystemSetup_Calendars_EditGlobalCalendars_EditDefaultJobCalendar")
                    .Commit("Deleting Default Global Job Calendar Permissions for Permission Groups")
                End With
            End With

            With ReferenceTable("UserPermission")
                With .DeleteRecords("t")
                    .Where("permissionID", Op.Equal, "SystemSetup_Calendars_EditGlobalCalendars_EditDefaultJobCalendar")
                    .Commit("Deleting Default Global Job Calendar Permissions for Users")
                End With
            End With
        End Sub

        ' OSCA-1399 - Add Contract Extension of Time Allowance Days to Jobs table
        Private Sub AddContractExtensionOfTimeAllowanceDaysToJobsTable_OSCA_1399()

            ' The default of 0 gives every existing job a zero-day allowance without a separate
            ' update.
            With ReferenceTable("Jobs")
                .DefineIntColumn("ContractExtensionOfTimeAllowanceDays").SetDefaultConstraintValue("0")
                .AddColumns()
            End With
        End Sub

        ' OSCA-1416 - Align the Job and Template entities with the creation of 'ContractExtensionOfTimeAllowanceDays'.
        Private Sub AddContractEOTAllowanceDaysToWorkflowTemplateTable_OSCA_1416()
            ' Adds the same column and the same default of 0 to workflow templates, so templates
            ' and jobs carry matching values.
            With ReferenceTable("WorkflowTemplate")
                .DefineIntColumn("ContractExtensionOfTimeAllowanceDays").SetDefaultConstraintValue("0")
                .AddColumns()
            End With

        End Sub

        ' OSCA-1490 - Adds New 'Add Option User Change Master Sub Default' Code for use with Tree Views
        Private Sub AddOptionUserChangeMasterSubDefault_OSCA_1490()

            ' Seeds Code DomainNumber 20, CodeNumber 9. Boolean1 starts as True, as the default
            ' for the master/sub change option its description names.
            With ReferenceTable("Code").InsertRecord()
                .Set("DomainNumber", 20, True)
                .Set("CodeNumber", 9, True)
                .Set("Name", "UserChangeMasterSubDefault", False)
                .Set("Description", "Boolean1 = Indicates the default value of 'Apply change To all Jobs In Master/Sub Job Relationship' when changing Users on Activities", False)
                .Set("Boolean1", True, False)
                .Commit("Adding new 'Add Option User Change Master Sub Default' Code")
            End With

        End Sub

        ' OSCA-1516 - Add Contract Active Sections Columns
        Private Sub AddContractActiveSectionsColumns_OSCA_1516()

            ' Both WorkflowTemplate and Jobs get ContractActiveSections with the same default of
            ' 15. Existing templates and jobs therefore start with identical values.
            With ReferenceTable("WorkflowTemplate")
                .DefineIntColumn("ContractActiveSections").SetDefaultConstraintValue("15")
                .AddColumns()
            End With

            With ReferenceTable("Jobs")
                .DefineIntColumn("ContractActiveSections").SetDefaultConstraintValue("15")
                .AddColumns()
            End With

        End Sub

        ' OSCA-1766: Removing existing HiaAccountMaintenance permission. 
        Private Sub RemoveExistingHiaPermission_OSCA_1766()

            ' Removes the permission from group grants and from user grants. Both commits use the
            ' same log message.
            With ReferenceTable("PermissionGroupPermission")
                With .DeleteRecords("t")
                    .Where("PermissionID", Op.Equal, "SystemSetup_HiaAccountMaintenance")
                    .Commit("Removing SystemSetup_HiaAccountMaintenance Permission")
                End With
            End With

            With ReferenceTable("UserPermission")
                With .DeleteRecords("t")
                    .Where("PermissionID", Op.Equal, "SystemSetup_HiaAccountMaintenance")
                    .Commit("Removing SystemSetup_HiaAccountMaintenance Permission")
                End With
            End With

        End Sub

        ' OSCA-1773: Add New System Permission 'HIA Contracts Online' to the Administrator Permission Group's
        Private Sub AddHiaContractsOnlinePermissionToSystemAdministrator_OSCA_1773()

            ' Uses the shared helper to give the system group Administrator the HIAContractsOnline
            ' permission. The helper is called with True and Nothing as its last two arguments.
            AddPermissionToSystemGroup("Administrator", "HIAContractsOnline", True, Nothing)

        End Sub

        ' OSCA-2008: Add ReportCategory Table
        Private Sub AddReportCategoryTable_OSCA_2008()

            ' ParentReportCategoryID references the same table under an explicit constraint name,
            ' which lets categories nest. It is nullable so top-level categories have no parent.
            ' The NoAction rule blocks deleting a category that still has children.
            With DefineTable("ReportCategory")
                .DefineUniqueIdentifierColumn("ReportCategoryID").SetPrimaryKey(Nothing, SortOrder.Ascending)
                .DefineUniqueIdentifierColumn("ParentReportCategoryID").SetNullable(True).SetForeignKey(ReferenceTableColumn("ReportCategory", "ReportCategoryID"), SqlForeignKey.ForeignKeyDeleteRuleEnum.NoAction, "FK_ReportCategory_ParentReportCategory")
                .DefineNVarCharColumn("Name", 50)
                .CreateTable()
            End With

        End Sub

        ' OSCA-2011: Add ReportCategoryID Column to ReportWorkflow Table
        Private Sub AddReportCategoryColumnToReportWorkflowTable_OSCA_2011()
            With ReferenceTable("ReportWorkflow")
                ' The foreign key targets ReportCategory, so the table-creation step must already
                ' have run. The column is nullable, so existing workflows need no backfill.
                .DefineUniqueIdentifierColumn("ReportCategoryID").SetNullable(True).SetForeignKey(ReferenceTableColumn("ReportCategory", "ReportCategoryID"), SqlForeignKey.ForeignKeyDeleteRuleEnum.NoAction, Nothing)
                .AddColumns()
            End With
        End Sub

        ' OSCA-2012: Add ReportCategoryID Column to ReportSummary Table
        Private Sub AddReportCategoryColumnToReportSummaryTable_OSCA_2012()
            With ReferenceTable("ReportSummary")
                ' Same nullable foreign key as on ReportWorkflow, and it depends on ReportCategory
                ' in the same way.
                .DefineUniqueIdentifierColumn("ReportCategoryID").SetNullable(True).SetForeignKey(ReferenceTableColumn("ReportCategory", "ReportCategoryID"), SqlForeignKey.ForeignKeyDeleteRuleEnum.NoAction, Nothing)
                .AddColumns()
            End With
        End Sub

        ' OSCA-2250: Add new ExpectedBooleanValue column to ReportWprkflowColumnFormatter Table
        Private Sub AddBooleanValueColumnToReportWorkflowColumnFormatterTable_OSCA_2250()
            With ReferenceTable("ReportWorkflowColumnFormatter")
                ' ExpectedBooleanValue is an int column, not a bit, and existing formatter rows
                ' read 0.
                .DefineIntColumn("ExpectedBooleanValue").SetDefaultConstraintValue("0")
                .AddColumns()
            End With
        End Sub

        ' OSCA-2349: Users should be able to trigger whiteboard message when they touch a Padlock whiteboard milestone artifact[Client]
        Private Sub ConvertWhiteboardMilestoneForPadlockFilter_OSCA_2349()

            ' Updating Stored Filter
            With ReferenceTable("StoredFilterControl")
                ' Rewrites stored filter rows whose ControlName uses the old names, so saved
                ' filters keep matching the renamed controls. The Last and Next milestone renames
                ' are separate updates.
                With .UpdateRecords("t")
                    .Set("ControlName", "mtxbxLastMilestone")
                    .Where("ControlName", Op.Equal, "cmbxLastMilestone")
                    .Commit("Updating Whiteboard Stored filter Last Milestone")
                End With

                With .UpdateRecords("t")
                    .Set("ControlName", "mtxbxNextMilestone")
                    .Where("ControlName", Op.Equal, "cmbxNextMilestone")
                    .Commit("Updating Whiteboard Stored filter Next Milestone")
                End With
            End With
        End Sub

        ' OSCA-2381 : Option to enable Activity Revision Form to be updated on insert in CognitoIntegrationQueue for sending to Cognito Forms.
        Private Sub AddNotificationTypeToDocumentType_OSCA_2381()
            With ReferenceTable("DocumentType")
                .DefineIntColumn("NotificationType").SetDefaultConstraintValue("0")
                ' OSCA-2495 - Added a call to IsWholeTableUpdate to the update statement below.
                ' This change directs OnSite to add a WHERE 1=1 condition to the update statement when preparing the code needed to add
                ' Cognito Integration Queue records to bring the scheduled updates up to date.
                If .AddColumns.Any Then
                    With .UpdateRecords("t")
                        .Set("NotificationType", "2")
                        .SetIsWholeTableUpdate(True)
                        .Commit("Setting Existing DocumentTypes to NotificationType 2 (RevisionedDocuments)")
                    End With
                End If
            End With
        End Sub

        ' OSCA-2380: Work with booking Activities on a pre-arranged Activity and Dates.
        Private Sub AddBookingActivityColumnToServiceTable_OSCA_2380()

            ' Adds a bit column with default 0, so no existing service is treated as a booking
            ' activity.
            With ReferenceTable("Service")
                .DefineBitColumn("BookingActivity").SetDefaultConstraintValue("0")
                .AddColumns()
            End With

        End Sub

        ' OSCA-2385 Add a To-Do code for controlling the auto-completion of booking activities
        Private Sub AddAutoCompleteBookingActivitiesCodetoCodeTable_OSCA_2385()
            ' Seeds Code DomainNumber 0, CodeNumber 33. Boolean1 starts as False, so booking
            ' activities do not auto-complete until the value is changed.
            With ReferenceTable("Code").InsertRecord()
                .Set("DomainNumber", 0, True)
                .Set("CodeNumber", 33, True)
                .Set("Name", "Auto-Complete Booking Activities", False)
                .Set("Description", "Boolean1 = Determines if booking activities auto-complete when a booked Start Date is entered", False)
                .Set("Boolean1", False, False)
                .Commit("Adding new Auto-Complete Booking Activities Code")
            End With
        End Sub

        ' OSCA-2388 Add a To-Do code for controlling the Variation Reference generation
        Private Sub AddVariationReferenceGenerationCodetoCodeTable_OSCA_2388()
            ' Seeds Code DomainNumber 26, CodeNumber 3. Field1 and Field2 start empty, Integer1
            ' starts at 0 and Integer2 at 3. The 0 in Integer1 is the Disabled state, per the
            ' description text.
            With ReferenceTable("Code").InsertRecord()
                .Set("DomainNumber", 26, True)
                .Set("CodeNumber", 3, True)
                .Set("Name", "Variation Reference generation", False)
                .Set("Description", "Field1 = Prefix. Field2 = Suffix. Integer1 determines if active (0=Disabled, 1=Enabled, 2 = Enabled and Locked). Decimal1 is the number of 0s to be padded before the generated reference number.", False)
                .Set("Field1", String.Empty, False)
                .Set("Field2", String.Empty, False)
                .Set("Integer1", 0, False)
                .Set("Integer2", 3, False)
                .Commit("Adding new Variation Reference generation Code")
            End With
        End Sub

        ' OSCA-2391 Add a Jobs column for Next Auto Generated Variation Reference     
        Private Sub AddNextAutoVariationReferenceColumnToJobsTable_OSCA_2391()

            With ReferenceTable("Jobs")
                .DefineIntColumn("NextAutoVariationReference").SetDefaultConstraintValue("1")
                .AddColumns()
            End With
        End Sub

        ' OSCA-2395 Create SMS Bookmark
        Private Sub CreateSmsBookmarkTable_OSCA_2395()

            ' The table has the same shape as HiaContractsOnlineMapping, but with 50-character
            ' Reference and SmsMessageType columns. As there, ReferenceID has no default, so every
            ' insert supplies it.
            With DefineTable("SmsBookmark")
                .DefineUniqueIdentifierColumn("ReferenceID").SetPrimaryKey(Nothing, SortOrder.Ascending)
                .DefineNVarCharColumn("SmsMessageType", 50)
                .DefineNVarCharColumn("Reference", 50)
                .DefineIntColumn("ReportableProperty")
                .DefineUniqueIdentifierColumn("ServiceID").SetForeignKey(ReferenceTableColumn("Service", "ServiceID"), SqlForeignKey.ForeignKeyDeleteRuleEnum.NoAction, Nothing).SetNullable(True)
                .DefineUniqueIdentifierColumn("CustomControlID").SetForeignKey(ReferenceTableColumn("CustomControl", "CustomControlID"), SqlForeignKey.ForeignKeyDeleteRuleEnum.NoAction, Nothing).SetNullable(True)
                ' Seeding is gated on CreateTable's result, in the same way the AddColumns checks
                ' gate backfills elsewhere. This keeps a rerun from adding duplicate bookmarks.
                If .CreateTable() Then
                    ' Each call inserts and commits one row with a fresh GUID, message type
                    ' WorkRelease, the given reference name and its ReportableProperty value. That
                    ' value is passed as a string into the int column.
                    Dim insertBookmark As Action(Of SqlTable, String, String) = Sub(table, reference, reportableProperty)
                                                                                    table _
                                                                                        .InsertRecord() _
                                                                                        .Set("ReferenceID", Guid.NewGuid(), True) _
                                                                                        .Set("SmsMessageType", "WorkRelease", False) _
                                                                                        .Set("Reference", reference, False) _
                                                                                        .Set("ReportableProperty", reportableProperty, False) _
                                                                                        .Commit("Adding a SmsBookmark for " & reference)
                                                                                End Sub
                    ' GetSelf hands the table from the With block to the lambda. The 22 calls
                    ' below each add one bookmark, and the order of the calls has no effect on the
                    ' data.
                    With ReferenceTable("SmsBookmark")
                        insertBookmark(.GetSelf(), "ActivityUsersFullName", "2180")
                        insertBookmark(.GetSelf(), "ActivityUsersMobile", "2206")
                        insertBookmark(.GetSelf(), "ServiceProviderPrimaryContactName", "4020")
                        insertBookmark(.GetSelf(), "ActivityUsersWorkPhone", "2209")
                        insertBookmark(.GetSelf(), "CreateUserPreferredContact", "290")
                        insertBookmark(.GetSelf(), "JobSiteAddressGoogleMapsUrl", "1199")
                        insertBookmark(.GetSelf(), "ActivityDuration", "2230")
                        insertBookmark(.GetSelf(), "CreateUserFullName", "220")
                        insertBookmark(.GetSelf(), "StartDate", "2030")
                        insertBookmark(.GetSelf(), "BookedStartDate", "2010")
                        insertBookmark(.GetSelf(), "CreateUserWorkPhone", "280")
                        insertBookmark(.GetSelf(), "ForecastedCompletionDate", "2040")
                        insertBookmark(.GetSelf(), "ActivityUsersEmail", "2208")
                        insertBookmark(.GetSelf(), "JobContractNo", "1010")
                        insertBookmark(.GetSelf(), "JobSiteAddress", "1020")
                        insertBookmark(.GetSelf(), "ForecastedStartDate", "2020")
                        insertBookmark(.GetSelf(), "ActivityUsersPreferredContact", "2200")
                        insertBookmark(.GetSelf(), "BookedCompletionDate", "2045")
                        insertBookmark(.GetSelf(), "CreateUserMobile", "270")
                        insertBookmark(.GetSelf(), "ServiceProvider", "4016")
                        insertBookmark(.GetSelf(), "ActivityDescription", "2220")
                        insertBookmark(.GetSelf(), "CreateUserEmail", "230")
                    End With
                End If
            End With
        End Sub

    End Class

End Class
