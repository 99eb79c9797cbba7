' Upgrades the database schema in separate steps, each private method adding or altering tables
' through SqlTable definitions and then migrating existing rows through CreateUpdateDeleteEntry
' builders. The region step adds a self-referencing parent column and a fixed root region row, and
' the job-region step reuses that row's identifier to fill jobs that have no region before making
' the column non-nullable. The client-sync step creates the sync group tables and turns the flag
' values in the old sync action columns into explicit filter columns and group rows. It then
' points users at those groups, drops the old columns and deletes the related Code options. Raw
' reads are bound to the shared s_SqlTransaction connection and transaction, and the other steps
' add columns, fill in one Code row's reminder settings, or clear dangling references before
' adding a foreign key.
Option Explicit On
Option Infer Off
Imports System.Data.SqlClient
Imports FenvoRix.Foundation
Imports FenvoRix.Foundation.CsSqlScript
Imports System.Text

Partial Public NotInheritable Class OscDatabaseSchemaManagement
    Inherits FenvoRix.Foundation.DatabaseSchemaManagement

    Partial Private NotInheritable Class OscSqlScript60
        Inherits OscSqlScript

#Region "6.0.4595 to 6.0.4596 OSC Version Update"

        ''' <summary>
        ''' Turns the flat region list into a tree under one root row. The columns must exist before
        ''' the foreign key on ParentRegionID can be added, and the root row must be inserted before
        ''' other regions are pointed at it, so that every ParentRegionID written here matches an
        ''' existing RegionID.
        ''' </summary>
        Private Sub ModifyRegionsToBeHierarcical_OSC_4595()
            ' Minimum schema version
            '   6.0.4595
            '
            ' Maximum schema version
            '   6.0.4595
            '
            ' Scripted
            '   28 April 2022

            Const ALL_REGIONS_REGIONID As String = "e9ccab3a-9069-4fbe-bade-c778af4be310"

            Dim tableRegion As SqlTable = New SqlTable With {.TableName = "Region"}

            ' The defaults give the new non-nullable columns a value for rows already in the
            ' table: existing regions become active and not the default job region.
            tableRegion.DefineColumn("Active", SqlDbType.Bit, NullableEnum.IsNotNullable).DefaultConstraintValue = "1"
            ' Nullable so that the root region can have no parent and so that existing rows are
            ' valid before the parenting update below runs.
            tableRegion.DefineColumn("ParentRegionID", SqlDbType.UniqueIdentifier, NullableEnum.IsNullable)
            tableRegion.DefineColumn("IsDefaultJobRegion", SqlDbType.Bit, NullableEnum.IsNotNullable).DefaultConstraintValue = "0"
            tableRegion.AddColumns()
            ' Called with only a name, DefineColumn picks out the column just added for the
            ' foreign key definition that follows; the key references Region itself, which makes
            ' the hierarchy self-referencing.
            tableRegion.DefineColumn("ParentRegionID")
            tableRegion.DefineForeignKeyReferencedTable("Region")
            tableRegion.DefineForeignKeyReferencedColumn("RegionID")
            tableRegion.AddForeignKey()

            Dim update As CreateUpdateDeleteEntry = New CreateUpdateDeleteEntry With {.TableName = "Region", .EntryAlias = "Adding AllRegions Region"}
            update.AddField("RegionID", ALL_REGIONS_REGIONID, True)
            update.AddField("Description", "All Regions", False)
            update.CreateEntry(True)

            ' Parents only regions that have no parent yet, and never the root itself, so existing
            ' parent links survive and the root stays parentless. Example: root R, region A with
            ' no parent, region B under A; afterwards A is under R, B stays under A and R keeps a
            ' NULL parent.
            Dim updateAssignToAllRegions As CreateUpdateDeleteEntry = New CreateUpdateDeleteEntry With {.TableName = "Region", .EntryAlias = "Parenting Regions to AllRegions"}
            updateAssignToAllRegions.AddField("ParentRegionID", ALL_REGIONS_REGIONID, False)
            updateAssignToAllRegions.AddWhere("RegionID", Op.NotEqualTo, ALL_REGIONS_REGIONID).And("ParentRegionID", NullOp.IsNull)
            updateAssignToAllRegions.UpdateEntry(True, True)

            ' The root becomes the default job region only when no region is flagged yet, so a
            ' default chosen earlier is kept.
            If Not Exists("SELECT NULL FROM Region WHERE IsDefaultJobRegion = 1") Then
                Dim setAllRegionsAsDefaultRegion As CreateUpdateDeleteEntry = New CreateUpdateDeleteEntry() With {.TableName = "Region", .EntryAlias = "Setting AllRegions to be the Default JobRegion"}
                setAllRegionsAsDefaultRegion.AddField("IsDefaultJobRegion", 1, False)
                setAllRegionsAsDefaultRegion.AddWhere("RegionID", Op.EqualTo, ALL_REGIONS_REGIONID)
                setAllRegionsAsDefaultRegion.UpdateEntry(True, True)
            End If
        End Sub ' ModifyRegionsToBeHierarcical_OSC_4595 

#End Region ' 6.0.4595 to 6.0.4596 OSC Version Update

#Region "6.0.4496 to 6.0.4549 OSC Version Update"

        ''' <summary>
        ''' Creates the sync group tables and new columns first, then converts old data in two
        ''' blocks, each guarded by ColumnExists on the column it later drops, so a second run skips
        ''' the conversion. The Code options are read inside those blocks and are deleted only at
        ''' the end, after every read.
        ''' </summary>
        Private Sub AddSupportForClientSynchronisation_OSC_4496()
            ' Minimum schema version
            '   6.0.4207
            '
            ' Maximum schema version
            '   6.0.4207
            '
            ' Scripted
            '   22 July 2021

            Dim tableSyncGroup As SqlTable = New SqlTable With {.TableName = "SyncGroup"}

            ' SyncGroupID is the only key column of SyncGroup; the child table below uses a
            ' two-column key instead.
            tableSyncGroup.DefinePrimaryKeyColumn(tableSyncGroup.DefineColumn("SyncGroupID", SqlDbType.UniqueIdentifier, NullableEnum.IsNotNullable))
            tableSyncGroup.DefineColumn("Name", SqlDbType.NVarChar, 100, NullableEnum.IsNotNullable)
            tableSyncGroup.DefineColumn("OnlySyncDocumentsForActiveServiceProviders", SqlDbType.Bit, NullableEnum.IsNotNullable).DefaultConstraintValue = "0"
            tableSyncGroup.DefineColumn("OnlySyncDocumentsForRelevantServiceProvidersWhenSyncingMyFiles", SqlDbType.Bit, NullableEnum.IsNotNullable).DefaultConstraintValue = "0"
            ' The audit columns default to the UTC time and 'System', so the group insert further
            ' down, which supplies only the ID, name and two flags, still fills them.
            tableSyncGroup.DefineColumn("LastUpdatedOnUTC", SqlDbType.DateTime, NullableEnum.IsNotNullable).DefaultConstraintValue = "GETUTCDATE()"
            tableSyncGroup.DefineColumn("LastUpdatedBy", SqlDbType.NVarChar, 50, NullableEnum.IsNotNullable).DefaultConstraintValue = "'System'"
            tableSyncGroup.DefineColumn("CreatedOnUTC", SqlDbType.DateTime, NullableEnum.IsNotNullable).DefaultConstraintValue = "GETUTCDATE()"
            tableSyncGroup.DefineColumn("CreatedBy", SqlDbType.NVarChar, 50, NullableEnum.IsNotNullable).DefaultConstraintValue = "'System'"
            tableSyncGroup.CreateTable()

            ' The same SqlTable object is retargeted by setting TableName. The key is
            ' ParentSyncGroupID plus EntityType, so each group can hold at most one row per entity
            ' type.
            tableSyncGroup.TableName = "SyncGroupEntityType"
            tableSyncGroup.DefinePrimaryKeyColumn(tableSyncGroup.DefineColumn("ParentSyncGroupID", SqlDbType.UniqueIdentifier, NullableEnum.IsNotNullable))
            tableSyncGroup.DefinePrimaryKeyColumn(tableSyncGroup.DefineColumn("EntityType", SqlDbType.Int, NullableEnum.IsNotNullable))
            tableSyncGroup.DefineColumn("DataSyncFilter", SqlDbType.Int, NullableEnum.IsNotNullable).DefaultConstraintValue = "0"
            tableSyncGroup.DefineColumn("FileSyncFilter", SqlDbType.Int, NullableEnum.IsNotNullable).DefaultConstraintValue = "0"
            ' The foreign key is added after CreateTable, reselecting ParentSyncGroupID by name,
            ' and links each entity-type row to its SyncGroup.
            tableSyncGroup.CreateTable()
            tableSyncGroup.DefineColumn("ParentSyncGroupID")
            tableSyncGroup.DefineForeignKeyReferencedTable("SyncGroup")
            tableSyncGroup.DefineForeignKeyReferencedColumn("SyncGroupID")
            tableSyncGroup.AddForeignKey()

            tableSyncGroup.TableName = "User"
            ' Both group references are nullable, so existing users stay valid before the
            ' conversion below and users who match no sync action can stay without a group.
            tableSyncGroup.DefineColumn("PrimarySyncGroupID", SqlDbType.UniqueIdentifier, NullableEnum.IsNullable)
            tableSyncGroup.DefineColumn("SecondarySyncGroupID", SqlDbType.UniqueIdentifier, NullableEnum.IsNullable)
            tableSyncGroup.AddColumns()
            tableSyncGroup.DefineColumn("PrimarySyncGroupID")
            tableSyncGroup.DefineForeignKeyReferencedTable("SyncGroup")
            tableSyncGroup.DefineForeignKeyReferencedColumn("SyncGroupID")
            ' Each of the two user columns gets its own foreign key to SyncGroup, defined by the
            ' same three calls repeated per column.
            tableSyncGroup.AddForeignKey()
            tableSyncGroup.DefineColumn("SecondarySyncGroupID")
            tableSyncGroup.DefineForeignKeyReferencedTable("SyncGroup")
            tableSyncGroup.DefineForeignKeyReferencedColumn("SyncGroupID")
            tableSyncGroup.AddForeignKey()

            tableSyncGroup.TableName = "SyncEvent"
            ' Explicit columns that replace the SyncActions flags value; every non-nullable one
            ' defaults to 0 until the conversion loop fills it.
            tableSyncGroup.DefineColumn("SyncGroupName", SqlDbType.NVarChar, 100, NullableEnum.IsNullable)
            tableSyncGroup.DefineColumn("UploadData", SqlDbType.Bit, NullableEnum.IsNotNullable).DefaultConstraintValue = "0"
            tableSyncGroup.DefineColumn("UploadFiles", SqlDbType.Bit, NullableEnum.IsNotNullable).DefaultConstraintValue = "0"
            tableSyncGroup.DefineColumn("DownloadData", SqlDbType.Bit, NullableEnum.IsNotNullable).DefaultConstraintValue = "0"
            tableSyncGroup.DefineColumn("DownloadFiles", SqlDbType.Bit, NullableEnum.IsNotNullable).DefaultConstraintValue = "0"
            tableSyncGroup.DefineColumn("JobDataSync", SqlDbType.Int, NullableEnum.IsNotNullable).DefaultConstraintValue = "0"
            tableSyncGroup.DefineColumn("JobFileSync", SqlDbType.Int, NullableEnum.IsNotNullable).DefaultConstraintValue = "0"
            tableSyncGroup.DefineColumn("ClientDataSync", SqlDbType.Int, NullableEnum.IsNotNullable).DefaultConstraintValue = "0"
            tableSyncGroup.DefineColumn("ClientFileSync", SqlDbType.Int, NullableEnum.IsNotNullable).DefaultConstraintValue = "0"
            tableSyncGroup.DefineColumn("PersonFileSync", SqlDbType.Int, NullableEnum.IsNotNullable).DefaultConstraintValue = "0"
            tableSyncGroup.AddColumns()

            ' The conversion runs only while the old SyncActions column is still present; it is
            ' dropped at the end of this block.
            If ColumnExists("SyncActions", "SyncEvent") Then
                Dim syncEventActions As New List(Of OfflineSyncActionEnum)

                ' Reads distinct flag values so one UPDATE per value covers every SyncEvent row
                ' that shares it.
                Using command As System.Data.SqlClient.SqlCommand = New SqlCommand("SELECT DISTINCT SyncACtions FROM [SyncEvent]", s_SqlTransaction.Connection, s_SqlTransaction)
                    Using reader As SqlDataReader = command.ExecuteReader()
                        Do While reader.Read
                            syncEventActions.Add(CType(reader.GetInt32(0), OfflineSyncActionEnum))
                        Loop
                    End Using
                End Using

                ' Reads the sync options from Code domain 19 before those rows are deleted at the
                ' end of the method.
                Dim optionCanOnlySyncActiveJobs As Boolean = [Select](Of Boolean)("Boolean1", "FROM [Code] WHERE DomainNumber = 19 AND CodeNumber = 5")
                Dim optionCanOnlySyncUsersRelevantDocuments As Boolean = [Select](Of Boolean)("Boolean1", "FROM [Code] WHERE DomainNumber = 19 AND CodeNumber = 6")
                Dim optionCanSyncApprovedOrAcceptedJobsOnly As Boolean = [Select](Of Boolean)("Boolean1", "FROM [Code] WHERE DomainNumber = 19 AND CodeNumber = 2")

                For Each syncEventAction As OfflineSyncActionEnum In syncEventActions
                    ' The data filter is My when the RestrictToMyDataOnly flag is set, whatever
                    ' the option says; otherwise the CodeNumber 2 option chooses Active when True
                    ' and All when False.
                    Dim jobDataFilter As DataSyncFilterEnum = If((syncEventAction And OfflineSyncActionEnum.RestrictToMyDataOnly) = OfflineSyncActionEnum.RestrictToMyDataOnly, DataSyncFilterEnum.My, If(optionCanSyncApprovedOrAcceptedJobsOnly, DataSyncFilterEnum.Active, DataSyncFilterEnum.All))
                    Dim jobFileFilter As FileSyncFilterEnum

                    ' Files are synced only with DownloadFiles. For example, DownloadFiles with
                    ' RestrictToMyFilesOnly gives My, DownloadFiles alone gives All, and
                    ' RestrictToMyFilesOnly without DownloadFiles gives None.
                    If syncEventAction.HasFlag(OfflineSyncActionEnum.DownloadFiles) Then
                        If syncEventAction.HasFlag(OfflineSyncActionEnum.RestrictToMyFilesOnly) Then
                            jobFileFilter = FileSyncFilterEnum.My
                        Else
                            jobFileFilter = FileSyncFilterEnum.All
                        End If
                    Else
                        jobFileFilter = FileSyncFilterEnum.None
                    End If

                    Dim updateSyncEvent As New CreateUpdateDeleteEntry With {.TableName = "SyncEvent"}

                    ' The name comes from the enum value's text run through
                    ' ToSpaceSeperatedPascalCaseString and LeftWithElispis with 100, matching the
                    ' NVarChar(100) width of SyncGroupName.
                    updateSyncEvent.AddField("SyncGroupName", ToSpaceSeperatedPascalCaseString(syncEventAction.ToString()).LeftWithElispis(100), False)
                    updateSyncEvent.AddField("UploadData", syncEventAction.HasFlag(OfflineSyncActionEnum.UploadData), False)
                    updateSyncEvent.AddField("UploadFiles", syncEventAction.HasFlag(OfflineSyncActionEnum.UploadFiles), False)
                    updateSyncEvent.AddField("DownloadData", syncEventAction.HasFlag(OfflineSyncActionEnum.DownloadData), False)
                    updateSyncEvent.AddField("DownloadFiles", syncEventAction.HasFlag(OfflineSyncActionEnum.DownloadFiles), False)
                    updateSyncEvent.AddField("JobDataSync", jobDataFilter, False)
                    updateSyncEvent.AddField("JobFileSync", jobFileFilter, False)
                    ' Client data is set to My for every event. Client files follow the job file
                    ' filter only as far as on or off, giving My or None, and person files are All
                    ' for every event.
                    updateSyncEvent.AddField("ClientDataSync", DataSyncFilterEnum.My, False)
                    updateSyncEvent.AddField("ClientFileSync", If(jobFileFilter <> FileSyncFilterEnum.None, FileSyncFilterEnum.My, FileSyncFilterEnum.None), False)
                    updateSyncEvent.AddField("PersonFileSync", FileSyncFilterEnum.All, False)
                    ' Matching on the old flags value gives every row with the same value the same
                    ' derived settings.
                    updateSyncEvent.Where(updateSyncEvent.AddWhere("SyncActions", Op.EqualTo, syncEventAction))
                    updateSyncEvent.UpdateEntry(True, True)
                Next syncEventAction

                ' Dropping SyncActions after every distinct value has been converted also makes
                ' the ColumnExists guard above false on a rerun.
                Dim tableSyncEvent As New SqlTable With {.TableName = "SyncEvent"}

                tableSyncEvent.DefineColumn("SyncActions")
                tableSyncEvent.DropColumns()
            End If

            If ColumnExists("PrimarySyncAction", "User") Then
                ' The client and service-provider defaults both come from the CodeNumber 4 row, in
                ' Integer1 and Integer2 respectively.
                Dim clientSyncAction As OfflineSyncActionEnum = CType([Select](Of Integer)("Integer1", "FROM [Code] WHERE [DomainNumber] = 19 AND [CodeNumber] = 4"), OfflineSyncActionEnum)
                Dim serviceProviderSyncAction As OfflineSyncActionEnum = CType([Select](Of Integer)("Integer2", "FROM [Code] WHERE [DomainNumber] = 19 AND [CodeNumber] = 4"), OfflineSyncActionEnum)
                Dim syncEventActions As New List(Of OfflineSyncActionEnum)
                Dim command As System.Data.SqlClient.SqlCommand

                ' The NULL filter keeps users without an action out of the list; those users are
                ' handled by the default-group updates further down.
                command = New SqlCommand("SELECT DISTINCT PrimarySyncAction FROM [User] WHERE PrimarySyncAction IS NOT NULL")
                command.Connection = s_SqlTransaction.Connection
                command.Transaction = s_SqlTransaction

                Using cmd As SqlCommand = command
                    Using reader As SqlDataReader = cmd.ExecuteReader()
                        Do While reader.Read
                            syncEventActions.Add(CType(reader.GetInt32(0), OfflineSyncActionEnum))
                        Loop
                    End Using
                End Using

                command = New SqlCommand("SELECT DISTINCT SecondarySyncAction FROM [User] WHERE SecondarySyncAction IS NOT NULL")
                command.Connection = s_SqlTransaction.Connection
                command.Transaction = s_SqlTransaction

                Using cmd As SqlCommand = command
                    Using reader As SqlDataReader = cmd.ExecuteReader()
                        Do While reader.Read
                            syncEventActions.Add(CType(reader.GetInt32(0), OfflineSyncActionEnum))
                        Loop
                    End Using
                End Using

                ' Adding the two default actions ensures groups exist for them even when no user
                ' currently has them, which the updates for users without an action rely on.
                If Not syncEventActions.Contains(clientSyncAction) Then
                    syncEventActions.Add(clientSyncAction)
                End If

                If Not syncEventActions.Contains(serviceProviderSyncAction) Then
                    syncEventActions.Add(serviceProviderSyncAction)
                End If

                Dim optionCanOnlySyncActiveJobs As Boolean = [Select](Of Boolean)("Boolean1", "FROM [Code] WHERE DomainNumber = 19 AND CodeNumber = 5")
                Dim optionCanOnlySyncUsersRelevantDocuments As Boolean = [Select](Of Boolean)("Boolean1", "FROM [Code] WHERE DomainNumber = 19 AND CodeNumber = 6")
                Dim optionCanSyncApprovedOrAcceptedJobsOnly As Boolean = [Select](Of Boolean)("Boolean1", "FROM [Code] WHERE DomainNumber = 19 AND CodeNumber = 2")

                ' Primary and secondary values can repeat across the two reads, so Distinct gives
                ' one SyncGroup per action value. For example, one user with primary 5 and another
                ' with secondary 5 share a single group.
                For Each syncEventAction As OfflineSyncActionEnum In syncEventActions.Distinct
                    Dim updateSyncGroup As New CreateUpdateDeleteEntry
                    ' A new GUID per action value ties together the group row, its three
                    ' entity-type rows and the user references set below.
                    Dim syncGroupId As Guid = Guid.NewGuid()

                    updateSyncGroup.TableName = "SyncGroup"
                    updateSyncGroup.AddField("SyncGroupID", syncGroupId, False)
                    updateSyncGroup.AddField("Name", ToSpaceSeperatedPascalCaseString(syncEventAction.ToString()).LeftWithElispis(100), True)
                    updateSyncGroup.AddField("OnlySyncDocumentsForActiveServiceProviders", optionCanOnlySyncActiveJobs, False)
                    updateSyncGroup.AddField("OnlySyncDocumentsForRelevantServiceProvidersWhenSyncingMyFiles", optionCanOnlySyncUsersRelevantDocuments, False)

                    ' The three entity-type rows are inserted only when CreateEntry returns True
                    ' for the group row. The users are updated with syncGroupId whichever way the
                    ' insert went.
                    If updateSyncGroup.CreateEntry(True) Then
                        Dim jobDataFilter As DataSyncFilterEnum = If((syncEventAction And OfflineSyncActionEnum.RestrictToMyDataOnly) = OfflineSyncActionEnum.RestrictToMyDataOnly, DataSyncFilterEnum.My, If(optionCanSyncApprovedOrAcceptedJobsOnly, DataSyncFilterEnum.Active, DataSyncFilterEnum.All))
                        Dim jobFileFilter As FileSyncFilterEnum

                        If syncEventAction.HasFlag(OfflineSyncActionEnum.DownloadFiles) Then
                            If syncEventAction.HasFlag(OfflineSyncActionEnum.RestrictToMyFilesOnly) Then
                                jobFileFilter = FileSyncFilterEnum.My
                            Else
                                jobFileFilter = FileSyncFilterEnum.All
                            End If
                        Else
                            jobFileFilter = FileSyncFilterEnum.None
                        End If

                        ' The builder is retargeted to the child table, and three rows, Job,
                        ' Client and Person, are written under the same ParentSyncGroupID, which
                        ' the two-column key allows once each.
                        updateSyncGroup.TableName = "SyncGroupEntityType"

                        ' Insert Job settings
                        updateSyncGroup.AddField("ParentSyncGroupID", syncGroupId, True)
                        updateSyncGroup.AddField("EntityType", SyncActionEntityTypeEnum.Job, True)
                        ' Job settings use the same data and file filter rules as the SyncEvent
                        ' conversion above.
                        updateSyncGroup.AddField("DataSyncFilter", jobDataFilter, False)
                        updateSyncGroup.AddField("FileSyncFilter", jobFileFilter, False)
                        updateSyncGroup.CreateEntry(True)

                        ' Insert Client settings
                        updateSyncGroup.AddField("ParentSyncGroupID", syncGroupId, True)
                        updateSyncGroup.AddField("EntityType", SyncActionEntityTypeEnum.Client, True)
                        updateSyncGroup.AddField("DataSyncFilter", DataSyncFilterEnum.My, False)
                        ' Client and Person rows both take My for data, and My for files when job
                        ' files are synced at all, otherwise None.
                        updateSyncGroup.AddField("FileSyncFilter", If(jobFileFilter <> FileSyncFilterEnum.None, FileSyncFilterEnum.My, FileSyncFilterEnum.None), False)
                        updateSyncGroup.CreateEntry(True)

                        ' Insert Person settings
                        updateSyncGroup.AddField("ParentSyncGroupID", syncGroupId, True)
                        updateSyncGroup.AddField("EntityType", SyncActionEntityTypeEnum.Person, True)
                        updateSyncGroup.AddField("DataSyncFilter", DataSyncFilterEnum.My, False)
                        updateSyncGroup.AddField("FileSyncFilter", If(jobFileFilter <> FileSyncFilterEnum.None, FileSyncFilterEnum.My, FileSyncFilterEnum.None), False)
                        updateSyncGroup.CreateEntry(True)
                    End If

                    ' Users whose old primary action equals this value get the new group as their
                    ' primary group; the next update does the same for secondary actions.
                    updateSyncGroup.TableName = "User"
                    updateSyncGroup.AddField("PrimarySyncGroupID", syncGroupId, False)
                    updateSyncGroup.AddWhere(updateSyncGroup.Where("PrimarySyncAction", Op.EqualTo, syncEventAction))
                    updateSyncGroup.UpdateEntry(True, True)

                    updateSyncGroup.AddField("SecondarySyncGroupID", syncGroupId, False)
                    updateSyncGroup.AddWhere(updateSyncGroup.Where("SecondarySyncAction", Op.EqualTo, syncEventAction))
                    updateSyncGroup.UpdateEntry(True, True)

                    ' Users who can sync offline but have no primary action get the group built
                    ' for the client default. This works because that value was added to the list
                    ' above, so the loop reaches it exactly once after Distinct.
                    If syncEventAction = clientSyncAction Then
                        updateSyncGroup.TableName = "User"
                        updateSyncGroup.AddField("PrimarySyncGroupID", syncGroupId, False)
                        updateSyncGroup.AddWhere(updateSyncGroup.Where("PrimarySyncAction", NullOp.IsNull).And("CanSyncOffline", Op.EqualTo, True))
                        updateSyncGroup.UpdateEntry(True, True)
                    End If

                    ' The same rule for secondary groups, using the service-provider default.
                    If syncEventAction = serviceProviderSyncAction Then
                        updateSyncGroup.TableName = "User"
                        updateSyncGroup.AddField("SecondarySyncGroupID", syncGroupId, False)
                        updateSyncGroup.AddWhere(updateSyncGroup.Where("SecondarySyncAction", NullOp.IsNull).And("CanSyncOffline", Op.EqualTo, True))
                        updateSyncGroup.UpdateEntry(True, True)
                    End If

                    updateSyncGroup = Nothing
                Next syncEventAction

                ' Drop the Sync action columns
                Dim dropSyncActionColumns As SqlTable = New SqlTable() With {.TableName = "User"}

                ' Drops the old action columns only after the loop, because every user update
                ' above filters on them; the same two columns are also dropped from Person.
                dropSyncActionColumns.DefineColumn("PrimarySyncAction")
                dropSyncActionColumns.DefineColumn("SecondarySyncAction")
                dropSyncActionColumns.DropColumns()

                dropSyncActionColumns.TableName = "Person"
                dropSyncActionColumns.DefineColumn("PrimarySyncAction")
                dropSyncActionColumns.DefineColumn("SecondarySyncAction")
                dropSyncActionColumns.DropColumns()
            End If

            ' Deletes Code domain 19 rows 0, 2, 4, 5 and 6 whether or not the conversion blocks
            ' ran. Row 1 is left in place, and the reminder step reads and updates it.
            Dim updateSyncOptions As CreateUpdateDeleteEntry = New CreateUpdateDeleteEntry With {.TableName = "Code", .EntryAlias = "Primary and Secondary Sync Option"}

            updateSyncOptions.Where(
                updateSyncOptions.AddWhere("DomainNumber", Op.EqualTo, 19).And("CodeNumber", Op.EqualTo, 0)
            )
            updateSyncOptions.DeleteEntry(True, True)

            ' The same builder is reused for each delete, with only the alias and the CodeNumber
            ' condition changed.
            updateSyncOptions.EntryAlias = "Only Sync Active Jobs"
            updateSyncOptions.Where(
                updateSyncOptions.AddWhere("DomainNumber", Op.EqualTo, 19).And("CodeNumber", Op.EqualTo, 2)
            )
            updateSyncOptions.DeleteEntry(True, True)

            updateSyncOptions.EntryAlias = "Allow File Sync"
            updateSyncOptions.Where(
                updateSyncOptions.AddWhere("DomainNumber", Op.EqualTo, 19).And("CodeNumber", Op.EqualTo, 4)
            )
            updateSyncOptions.DeleteEntry(True, True)

            updateSyncOptions.EntryAlias = "Only Sync Docs for Active SPs"
            updateSyncOptions.Where(
                updateSyncOptions.AddWhere("DomainNumber", Op.EqualTo, 19).And("CodeNumber", Op.EqualTo, 5)
            )
            updateSyncOptions.DeleteEntry(True, True)

            updateSyncOptions.EntryAlias = "Sync Docs for Relevant SPs"
            updateSyncOptions.Where(
                updateSyncOptions.AddWhere("DomainNumber", Op.EqualTo, 19).And("CodeNumber", Op.EqualTo, 6)
            )
            updateSyncOptions.DeleteEntry(True, True)
        End Sub ' AddSupportForClientSynchronisation_OSC_4496

        ''' <summary>
        ''' Adds only nullable columns, so existing appointment references need no values.
        ''' ActivitySequence is added by a second AddColumns call after the first four.
        ''' </summary>
        Private Sub AddMeetingRequestIdentifiers_OSC_4644()
            ' Minimum schema version
            '   6.0.4597
            '
            ' Maximum schema version
            '   6.0.4642
            '
            ' Scripted
            '   04 July 2022

            Dim tableAppointmentItemReference As SqlTable = New SqlTable With {.TableName = "AppointmentItemReference"}
            tableAppointmentItemReference.DefineColumn("ContractNumber", SqlDbType.NVarChar, 50, NullableEnum.IsNullable)
            tableAppointmentItemReference.DefineColumn("EntityName", SqlDbType.NVarChar, 250, NullableEnum.IsNullable)
            tableAppointmentItemReference.DefineColumn("SiteAddress", SqlDbType.NVarChar, 500, NullableEnum.IsNullable)
            tableAppointmentItemReference.DefineColumn("ActivityDescription", SqlDbType.NVarChar, 500, NullableEnum.IsNullable)
            tableAppointmentItemReference.AddColumns()
            tableAppointmentItemReference.DefineColumn("ActivitySequence", SqlDbType.Int, NullableEnum.IsNullable)
            tableAppointmentItemReference.AddColumns()
        End Sub ' AddMeetingRequestIdentifiers_OSC_4644

        ''' <summary>
        ''' Fills in the reminder settings only when row 1 exists and all five target fields are
        ''' still NULL, so a row that has already been configured is left as it is.
        ''' </summary>
        Private Sub AddSyncReminderFunctionalityToSyncReminderCode_OSC_4576()
            ' Minimum schema version
            '   6.0.4496
            '
            ' Maximum schema version
            '   6.0.4644
            '
            ' Scripted
            '   11 July 2022

            If Exists("SELECT NULL FROM Code WHERE DomainNumber = 19 AND CodeNumber = 1 AND Boolean2 IS NULL AND Integer1 IS NULL AND Integer2 IS NULL AND Field2 IS NULL AND Field3 IS NULL") Then
                Dim updateSyncCode As CreateUpdateDeleteEntry = New CreateUpdateDeleteEntry() With {.TableName = "Code", .EntryAlias = "Adding Sync Reminder functionality"}
                updateSyncCode.AddField("Description", "Field2 determines the unit of time to restore the acceptable non sync time as. Default = h. " &
                                                       "Field3 determines the unit of time to restore the snooze time as. Default = h. " &
                                                       "Boolean2 determines if the Sync Reminder should be active during use. Default = False. " &
                                                       "Integer1 determines the acceptable non sync time in seconds. " &
                                                       "Integer2 determines the snooze time in seconds.", False)
                ' Boolean1 is cleared and Boolean2 is set to 0, which the new description gives as
                ' the default False.
                updateSyncCode.AddField("Boolean1", DBNull.Value, False)
                updateSyncCode.AddField("Boolean2", 0, False)
                ' Both values are in seconds, as the description states: 172800 / 3600 = 48 hours
                ' of acceptable non-sync time and 3600 seconds = 1 hour of snooze time, matching
                ' the "h" units stored in Field2 and Field3.
                updateSyncCode.AddField("Integer1", 172800, False)
                updateSyncCode.AddField("Integer2", 3600, False)
                updateSyncCode.AddField("Field2", "h", False)
                updateSyncCode.AddField("Field3", "h", False)
                updateSyncCode.AddWhere("DomainNumber", Op.EqualTo, 19).And("CodeNumber", Op.EqualTo, 1)
                updateSyncCode.UpdateEntry(True, True)
            End If
        End Sub ' AddSyncReminderFunctionalityToSyncReminderCode_OSC_4576

        ''' <summary>
        ''' Works in the order fill, default, alter. Existing NULL regions are filled first because
        ''' SQL Server rejects altering a column to NOT NULL while NULLs remain, and the default
        ''' then fills RegionID for later inserts that omit it.
        ''' </summary>
        Private Sub MakeJobRegionsMandatory_OSC_4596()
            ' Minimum schema version
            '   6.0.4595
            '
            ' Maximum schema version
            '   6.0.4643
            '
            ' Scripted
            '   29 April 2022

            Const ALL_REGIONS_REGIONID As String = "e9ccab3a-9069-4fbe-bade-c778af4be310"

            ' Uses the same root region identifier as the region step, so jobs without a region
            ' land under the top of the tree.
            Dim updateJobs As CreateUpdateDeleteEntry = New CreateUpdateDeleteEntry With {.TableName = "Jobs", .EntryAlias = "Setting all Jobs without a Region to AllRegions"}
            updateJobs.AddField("RegionID", ALL_REGIONS_REGIONID, False)
            updateJobs.AddWhere("RegionID", NullOp.IsNull)
            updateJobs.UpdateEntry(True, True)

            ' The identifier is wrapped in quotes because the default is written as a SQL literal
            ' expression.
            AddDefaultConstraintToExistingColumn("Jobs", "RegionID", "'" & ALL_REGIONS_REGIONID & "'", Nothing)

            Dim tableJobs As SqlTable = New SqlTable With {.TableName = "Jobs"}

            ' Redefining RegionID with the same type but IsNotNullable and calling AlterColumns
            ' changes only its nullability.
            tableJobs.DefineColumn("RegionID", SqlDbType.UniqueIdentifier, NullableEnum.IsNotNullable)
            tableJobs.AlterColumns()
        End Sub ' MakeJobRegionsMandatory_OSC_4596 

        ''' <summary>
        ''' Clears references that point at missing service providers before adding the foreign key,
        ''' since SQL Server refuses a checked key while existing rows break it.
        ''' </summary>
        Private Sub ApplyBackChargedForeignKeyConstraint_OSC_4627()
            ' Minimum schema version
            '   6.0.4596
            '
            ' Maximum schema version
            '   6.0.4643
            '
            ' Scripted
            '   04 July 2022

            Dim customOperation As SQLCustomOperation = New SQLCustomOperation()
            Dim cleanUpBackChargeServiceProviderIDs As StringBuilder = New StringBuilder(128)

            ' The LEFT JOIN leaves sp.ServiceProviderID NULL when no provider matches. For
            ' example, an activity that points at a deleted provider is set to NULL, while
            ' activities with a valid provider or already NULL are untouched.
            cleanUpBackChargeServiceProviderIDs.AppendLine("UPDATE ja")
            cleanUpBackChargeServiceProviderIDs.AppendLine("SET ja.BackChargedServiceProviderID = NULL")
            cleanUpBackChargeServiceProviderIDs.AppendLine("FROM JobActivity ja")
            cleanUpBackChargeServiceProviderIDs.AppendLine("    LEFT JOIN ServiceProvider sp ON ja.BackChargedServiceProviderID = sp.ServiceProviderID")
            cleanUpBackChargeServiceProviderIDs.AppendLine("WHERE sp.ServiceProviderID IS NULL AND ja.BackChargedServiceProviderID IS NOT NULL")
            customOperation.ExecuteCommand(cleanUpBackChargeServiceProviderIDs.ToString())

            Dim tableJobActivity As SqlTable = New SqlTable() With {.TableName = "JobActivity"}

            ' The column is selected by name only, and the key is added to the existing column
            ' once the data can satisfy it.
            tableJobActivity.DefineColumn("BackChargedServiceProviderID")
            tableJobActivity.DefineForeignKeyReferencedTable("ServiceProvider")
            tableJobActivity.DefineForeignKeyReferencedColumn("ServiceProviderID")
            tableJobActivity.AddForeignKey()
        End Sub ' ApplyBackChargedForeignKeyConstraint_OSC_4627

#End Region ' 6.0.4496 to 6.0.4549 OSC Version Update

    End Class ' OscSqlScript60

End Class ' OscDatabaseSchemaManagement
