' Upgrades the schema to version 62 by running a fixed list of steps one after another, then
' ResetControlStates. The shown steps add or alter columns through SqlTable, write rows through
' CreateUpdateDeleteEntry and run raw SQL through SQLCustomOperation. Where existing rows need a
' value, a column is first added as nullable. It is filled only when AddColumns returns something,
' meaning the column was newly added, and is then made NOT NULL, so a rerun skips the fill.
Imports FenvoRix.Foundation
Imports FenvoRix.Foundation.CsSqlScript

Partial Public NotInheritable Class OscDatabaseSchemaManagement

    Partial Private NotInheritable Class OscSqlScript62
        Inherits OscSqlScript

        Private Const SCHEMA As String = "dbo"

        Public ReadOnly Overrides Property SqlScriptVersion() As Integer
            Get
                Return 62
            End Get
        End Property

        ''' <summary>
        ''' Steps run top to bottom, each against the schema left by the ones before it.
        ''' </summary>
        Protected Overrides Sub ExecuteSQLScriptStub()
            AddInDefectDetailAndActionCodes_OSC_4709()
            AddSubJobRelationshipDescriptions_OSC_4703()
            LinkVariationWorkflowTemplatesToSummaries_OSC_2924()
            AddHiaAccountFunctionality_OSC_4772()
            MoveDatabuildCodesIntoDatabuildDomain_OSC_4529()
            AddViewEditSyncGroupPermissionToAdmin_OSC_4754()
            AddHiaCodesAndDomain_OSC_4751()
            CreateDocumentOptionsDomainAndCodes_OSC_4773()
            AddLastGeneratedToExecutiveReports_OSC_4179()
            MoveSalespersonAndReferralSourcePermissions_OSC_3841()
            AddSubJobSequence_OSC_4717()
            MakeLastUpdatedAuditingConsistant_OSC_4821()
            AddAuditingToExecutiveReports_OSC_4178()
            AddStandardOutlookRecipientColumns_OSC_4103()
            AddRoomNameFunctinalityToDefects_OSC_4236()
            AddDefectCategoryFunctionality_OSC_4243()
            AddSupportForDocumentDescriptionToBeRenamed_OSC_1910()
            RebuildEditColumnScreen_OSC_4860()
            ConvertDaysUntilCompletionToPreferredDate_OSC_4685()
            AddStartDateRequiredToService_OSC_3489()
            AddCodeDocumentImporterGateway_OSC_3574()
            ClaimableStoppageUpgradeScript_OSC_689()
            AddDefaultValueToContactWorkflowSynchronisedByGateway_OSC_4924()
            AddWorkRescheduleDocuments_OSC_2976()
            AddSynchronisedByGatewayFlagToJobVariation_OSC_4929()
            AddSupportForFormattingTypesForAnyDataType_OSC_4896()
            AddSynchronisedByGatewayFlagToDefectCategories_OSC_4930()
            ApplyBackChargedForeignKeyConstraint_OSC_4688()
            RenameTotalBaselineDaysFunctionCalls_OSC_4133()
            AddOrderedByToDatabuildOrders_OSC_5043()
            AddOrderedOnUTCToDatabuildOrders_OSC_4782()
            AddAbilityToSaveCriticalPathSets_OSC_5068()
            AddOnSiteServiceInformation_OSC_5083()
            AddOnSiteServicePermission_OSC_5086()
            AlterCollation_OSC_5140()
            ExplicitlyDisableCashTrack_OSC_5144()
            AddDefaultWidthToExecutiveReportColumns_OSC_5109()
            AddFunctionServiceReferenceSearchMethod_OSC_4914()
            AddBlankEmailTemplate_OSC_3770()

            ResetControlStates()
        End Sub

        ''' <summary>
        ''' Looks up the Email document type, then creates the blank template row. TemplateID is a
        ''' new Guid on every call, and SystemCode is the only field added with True.
        ''' </summary>
        Private Sub AddBlankEmailTemplate_OSC_3770()
            Dim newDocumentTemplate As New CreateUpdateDeleteEntry With {.TableName = "DocumentTemplate"}
            Dim emailDocumentTypeIDIT As Guid = CsSqlScript.Select(Of Guid)("TypeID", "FROM [DocumentType] WHERE SystemCode = 'Email'")

            With newDocumentTemplate
                .EntryAlias = "Blank Email Document Template"

                .AddField("TemplateID", Guid.NewGuid, False)
                .AddField("Description", " - - - No Email Template - - - ", False)
                .AddField("Summary", "The blank email Template", False)
                .AddField("Path", "\Templates\ - System Generated Template - ", False)
                .AddField("Type", emailDocumentTypeIDIT, False)
                .AddField("SaveToJob", True, False)
                .AddField("SaveToServiceProvider", True, False)
                .AddField("SaveToJobVariation", True, False)
                .AddField("SaveToContactWorkflow", True, False)
                .AddField("SaveToContact", True, False)
                .AddField("DefaultDescription", True, False)
                .AddField("DefaultAvailableOffline", True, False)
                .AddField("SystemCode", "BlankEmailTemplate", True)
                .CreateEntry(True)
            End With
        End Sub

        Private Sub AddFunctionServiceReferenceSearchMethod_OSC_4914()
            ' For each of the two tables, adds ActivitySearchMethod as nullable. Only when the
            ' column was newly added does it set every row to 0 and then make the column NOT NULL.
            ' The column has to stay nullable while existing rows have no value.
            For Each tableName In {"CustomControlService", "ReportWorkflowColumnService"}
                Dim columnTable As New SqlTable With {.TableName = tableName}
                columnTable.DefineColumn("ActivitySearchMethod", SqlDbType.Int, NullableEnum.Yes)

                If columnTable.AddColumns.Any Then
                    Dim updateColumns As New CreateUpdateDeleteEntry With {.TableName = tableName}
                    updateColumns.AddField("ActivitySearchMethod", 0, False)
                    ' The entry has no where clause, so the update applies to every row of the
                    ' table.
                    updateColumns.UpdateEntry(True, True)
                    columnTable.DefineColumn("ActivitySearchMethod", SqlDbType.Int, NullableEnum.No)
                    columnTable.AlterColumns()
                End If

                columnTable = Nothing
            Next
        End Sub

        Private Sub AddDefaultWidthToExecutiveReportColumns_OSC_5109()
            Dim widthColumnTable As New SqlTable With {.TableName = "ReportWorkflowColumn"}
            ' NOT NULL with default 100, so existing report columns get a width of 100 when the
            ' column is added.
            widthColumnTable.DefineColumn("DefaultWidth", SqlDbType.Int, NullableEnum.No).DefaultConstraintValue = "100"
            widthColumnTable.AddColumns()
        End Sub

        Private Sub ExplicitlyDisableCashTrack_OSC_5144()
            ' Explicitly disable the CashTrack Integration
            Dim disableCashTrack As New CreateUpdateDeleteEntry With {.TableName = "Code"}
            With disableCashTrack
                .AddField("Boolean1", True, False)
                ' Targets only the Code row with DomainNumber 0 and CodeNumber 24, setting its
                ' Boolean1.
                .Where(.AddWhere("DomainNumber", Op.Equals, 0).And("CodeNumber", Op.Equals, 24))
                .UpdateEntry(True, True)
            End With
        End Sub

        Private Sub AlterCollation_OSC_5140()
            ' Each pair is a table followed by a column, handed in turn to FixCollationOfColumn.
            Dim collationChanges As Tuple(Of String, String)() = {Tuple.Create("Domain", "Name"), Tuple.Create("Service", "Description"), Tuple.Create("JobActivity", "LateCompletion")}

            For Each item In collationChanges
                FixCollationOfColumn(item.Item1, item.Item2)
            Next
        End Sub

        Private Sub AddOnSiteServicePermission_OSC_5086()
            AddPermissionToGroup("Administrator", "OnSiteService")
        End Sub

        Private Sub AddOnSiteServiceInformation_OSC_5083()
            ' Creates domain 30 first, then reuses the entry for code 1 in that domain. Field1
            ' starts as Nothing.
            Dim onSiteServiceDomain As New CreateUpdateDeleteEntry With {.TableName = "Domain"}
            With onSiteServiceDomain
                .AddField("DomainNumber", 30, True)
                .AddField("Name", "OnSite Service Options", False)
                .AddField("Description", "OnSite Service Options", False)
                .AddField("Active", True, False)
                .CreateEntry(True)
                .TableName = "Code"
                .AddField("DomainNumber", 30, True)
                .AddField("CodeNumber", 1, True)
                .AddField("Name", "OnSite Service Connection", False)
                .AddField("Description", "Field1 contains the SQL connection string to the OnSite Service database.", False)
                .AddField("Field1", Nothing, False)
                .CreateEntry(True)
            End With
        End Sub

        Private Sub AddOrderedByToDatabuildOrders_OSC_5043()
            Dim orderedByColumn As New SqlTable With {.TableName = "JobDatabuildOrder"}
            With orderedByColumn
                .DefineColumn("OrderedBy", SqlDbType.NVarChar, 50, NullableEnum.Yes)
                .AddColumns()
            End With
        End Sub

        Private Sub AddOrderedOnUTCToDatabuildOrders_OSC_4782()
            Dim orderedOnUTCColumn As New SqlTable With {.TableName = "JobDatabuildOrder"}
            With orderedOnUTCColumn
                .DefineColumn("OrderedOnUTC", SqlDbType.DateTime, NullableEnum.Yes)
                ' Copies only when the column was just added. DATEDIFF(second, GETDATE(),
                ' GETUTCDATE()) is the server's offset at the moment the script runs. On a server
                ' at UTC+10 it is -36000, so an OrderedDate of 10:00 becomes 00:00. The same
                ' offset is applied to every row.
                If .AddColumns.Any Then
                    Dim copyOrderedDate As New SQLCustomOperation()
                    ' OrderedDate held local time; it is shifted by the server's UTC offset, as for Message.CreatedOnUTC.
                    copyOrderedDate.ExecuteCommand("UPDATE JobDatabuildOrder SET OrderedOnUTC = DATEADD(second, DATEDIFF(second, GETDATE(), GETUTCDATE()), OrderedDate)")
                End If
            End With

            ' Now drop the old date column as it is no longer needed
            Dim deleteOrderedOnColumn As New SqlTable With {.TableName = "JobDatabuildOrder"}
            ' The drop follows the copy because the copy reads OrderedDate.
            With deleteOrderedOnColumn
                .DefineColumn("OrderedDate")
                .DropColumns()
            End With
        End Sub

        Private Sub RenameTotalBaselineDaysFunctionCalls_OSC_4133()
            RenameSystemFunctionReference("Workflow_TotalBaselineDays", "Workflow_BaselineTotalWorkDays")
        End Sub

        Private Sub ApplyBackChargedForeignKeyConstraint_OSC_4688()
            ' First Cleanse any backcharge information where it no longer exists
            Dim sqlCleanser As New SQLCustomOperation()

            Dim cleanseData As New Text.StringBuilder(128)
            ' Clears back-charge ids that point at no ServiceProvider row. Without this, adding
            ' the foreign key afterwards would fail on those orphaned values.
            cleanseData.AppendLine("UPDATE ja")
            cleanseData.AppendLine("SET ja.BackChargedServiceProviderID = NULL")
            cleanseData.AppendLine("FROM JobActivity ja")
            cleanseData.AppendLine("    LEFT JOIN ServiceProvider sp ON ja.BackChargedServiceProviderID = sp.ServiceProviderID")
            cleanseData.AppendLine("WHERE sp.ServiceProviderID IS NULL AND ja.BackChargedServiceProviderID IS NOT NULL")

            sqlCleanser.ExecuteCommand(cleanseData.ToString())

            Dim ServiceProviderID As New SqlTable With {.TableName = "JobActivity"}
            With ServiceProviderID
                .DefineColumn("BackChargedServiceProviderID")
                ' The constraint is given an explicit name rather than a generated one.
                .DefineForeignKeyName("FK_JobActivity_BackChargedServiceProviderID_ServiceProviderID")
                .DefineForeignKeyReferencedTable("ServiceProvider")
                .DefineForeignKeyReferencedColumn("ServiceProviderID")
                .AddForeignKey()
            End With
        End Sub

        Private Sub AddSupportForFormattingTypesForAnyDataType_OSC_4896()
            Dim columnFormatterType As New SqlTable With {.TableName = "ReportWorkflowColumnFormatter"}
            columnFormatterType.DefineColumn("ColumnFormatterType", SqlDbType.Int, NullableEnum.Yes)

            ' Backfills only when the column was just added. The CASE takes the first match: a row
            ' with StringValue null and DecimalValue1 set gets 2, and a row with all three values
            ' null gets 1.
            If columnFormatterType.AddColumns.Any Then
                Dim updateColumnFormatterType As New SQLCustomOperation()
                Dim updateColumnNameScript As New Text.StringBuilder(128)

                updateColumnNameScript.AppendLine("UPDATE ReportWorkflowColumnFormatter")
                updateColumnNameScript.AppendLine("SET ColumnFormatterType = Case")
                updateColumnNameScript.AppendLine("                              WHEN StringValue IS NOT NULL THEN 1")
                updateColumnNameScript.AppendLine("                              WHEN DecimalValue1 IS NOT NULL THEN 2")
                updateColumnNameScript.AppendLine("                              WHEN DateRangePickerState IS NOT NULL THEN 3")
                updateColumnNameScript.AppendLine("                              ELSE 1")
                updateColumnNameScript.AppendLine("                          END")
                updateColumnFormatterType.ExecuteCommand(updateColumnNameScript.ToString())
            End If

            ' Runs on every pass, after the backfill, so every row has a value when the column
            ' becomes NOT NULL.
            columnFormatterType.DefineColumn("ColumnFormatterType", SqlDbType.Int, NullableEnum.No)
            columnFormatterType.AlterColumns()
        End Sub

    End Class

End Class
