' Migration steps for one schema script: they create and extend tables, add SMS codes in domain
' 31, convert saved activity-search filters to the newer stored-search-filter tables, and clear
' saved control layouts. Most steps build SQL from templates and replace the "<Schema>"
' placeholder with DefaultSchema before running each statement through a new SqlCustomCommand,
' while table changes go through the SqlTable definition helpers of the base class. The filter
' conversion must run in order: parent filters, then expressions, then collection items and quick
' filters, and only then the deletes of the old rows. The conversion relies on carrying the old
' primary key values into the new tables so that child rows can find their parents.
' UtcDateConverter holds a table reference with two lists of column names for its callers to fill.
Imports System.Data.SqlClient
Imports System.IO
Imports System.Text
Imports FenvoRix.Foundation
Imports FenvoRix.OnSiteBusinessEntities.CountryEnum
Imports FenvoRix.Foundation.DataSession
Imports FenvoRix.Foundation.CsSqlScriptV2
Imports FenvoRix.OnSiteBusinessEntities.MessageMediaService
Imports FenvoRix.OnSiteBusinessEntities.OnlineIdBuilder

Partial Public NotInheritable Class OscDatabaseSchemaManagement
    Inherits FenvoRix.Foundation.DatabaseSchemaManagement

#Region "7.5 SqlScripts"

    Partial Private NotInheritable Class OscSqlScript67
        Inherits OscSqlScriptV2

#Region "7.5.0 - Development"

        'OSC-5293
        Private Sub ConvertActivitySearchResultSearchs_OSC_5293()
            ' Counted as a possible change on every run, but the actual change at the end of the
            ' conversion branch is counted only when old filters exist, so the two counts differ
            ' when the conversion is skipped.
            MyBase.IncrementPossibleChanges()
            ' The conversion runs only when some StoredFilter rows belong to 'frmActivitySearch'.
            ' The identifier renames after this If block run either way. On a later run they match
            ' no rows, because none of the new identifiers carry the old control-name prefixes.
            If Exists("SELECT NULL FROM StoredFilter WHERE FormName = 'frmActivitySearch'") Then
                'first convert to a Stored Filter Collection.
                Dim storedFilterScript As New StringBuilder(128)

                ' Two passes: the first GUID's text is stored as the Identifier for company
                ' filters (IsCompanyFilter = 1), the second for all other filters (IsCompanyFilter
                ' = 0).
                Dim t = {Tuple.Create(Guid.Parse("FEBBAF6A-1224-4CB2-885E-54E440C4D1B3"), True), Tuple.Create(Guid.Parse("FEBBAF6A-1224-4CB2-885E-54E440C4D1B4"), False)}
                For Each StoredFilterIdAndCompanyFilter In t
                    ' A fresh builder on each pass is needed because Replace edits the template in
                    ' place; reusing one would leave no placeholders to fill on the second pass.
                    storedFilterScript = New StringBuilder(128)
                    storedFilterScript.AppendLine("INSERT INTO <Schema>.StoredSearchFilter (StoredSearchFilterID, Identifier, FilterOwner, Name, Description, IsMultiStoredSearchFilter, IsDefaultSearch)")
                    ' StoredFilterID is copied unchanged as StoredSearchFilterID. The expression
                    ' inserts use sfc.StoredFilterID as ParentStoredSearchFilterID, and the
                    ' quick-filter join matches on the same value, so both depend on the IDs
                    ' staying equal.
                    storedFilterScript.AppendLine("SELECT StoredFilterID, '<Identifier>', FilterOwnerID, FilterName, FilterDescription, 1, IsDefaultFilter")
                    storedFilterScript.AppendLine("FROM <Schema>.StoredFilter")
                    storedFilterScript.AppendLine("WHERE IsCompanyFilter = <IsCompanyFilterValue> AND FormName = 'frmActivitySearch'")

                    storedFilterScript.Replace("<Schema>", DefaultSchema)
                    storedFilterScript.Replace("<Identifier>", StoredFilterIdAndCompanyFilter.Item1.ToString())
                    ' The Boolean becomes a bare SQL literal, so the second tuple turns the WHERE
                    ' clause into "IsCompanyFilter = 0".
                    storedFilterScript.Replace("<IsCompanyFilterValue>", If(StoredFilterIdAndCompanyFilter.Item2, "1", "0"))

                    ' Each statement runs as its own command, so the rows inserted here already
                    ' exist when the later statements select from them.
                    Call New CsSqlScriptV2.SqlCustomCommand(Me).ExecuteCommand(storedFilterScript.ToString())
                Next
                ' Both builders are assigned later in this branch; commandText is reused for the
                ' quick-filter copy and then for the delete batch.
                Dim storedFilterCollectionItemScript As StringBuilder
                Dim commandText As StringBuilder

                'Then Convert the Filter Control Filters to Expression Filters
                For Each sqlControlAndIdentifier In {Tuple.Create("drpkActivityForecastedStartDate", "drpkActivityForecastedStartDate"),
                                                     Tuple.Create("drpkActivityBookedStartDate", "drpkActivityBookedStartDate"),
                                                     Tuple.Create("drpkActivityStartDate", "drpkActivityStartDate"),
                                                     Tuple.Create("drpkActivityPreferredStartDate", "drpkActivityPreferredStartDate"),
                                                     Tuple.Create("drpkActivityForecastedCompletionDate", "drpkActivityForecastedCompletionDate"),
                                                     Tuple.Create("drpkActivityBookedCompletionDate", "drpkActivityBookedCompletionDate"),
                                                     Tuple.Create("drpkActivityCompletionDate", "drpkActivityCompletionDate"),
                                                     Tuple.Create("ckbxActivityIsMilestone", "ckbxActivityIsMilestone"),
                                                     Tuple.Create("drpkActivityPreferredCompletionDate", "drpkActivityPreferredCompletionDate"),
                                                     Tuple.Create("ckbxActivityType", "ckbxActivityType"),
                                                     Tuple.Create("ckbxActivityAllPredecessorsAreComplete", "ckbxActivityAllPredecessorsAreComplete"),
                                                     Tuple.Create("ckbxActivityCompliantServiceProviders", "ckbxActivityCompliantServiceProviders"),
                                                     Tuple.Create("ckbxActivityServiceProviderProblematic", "ckbxActivityServiceProviderProblematic"),
                                                     Tuple.Create("cmbxActivityCompliantServiceProviders", "cmbxActivityCompliantServiceProviders"),
                                                     Tuple.Create("ckbxActivityNotApplicable", "ckbxActivityNotApplicable"),
                                                     Tuple.Create("cmbxActivityServiceProviderProblematic", "cmbxActivityServiceProviderProblematic"),
                                                     Tuple.Create("cmbxActivityNotApplicable", "cmbxActivityNotApplicable"),
                                                     Tuple.Create("txbxJobSiteAddress", "txbxJobSiteAddress"),
                                                     Tuple.Create("txbxJobContractNo", "txbxJobContractNo"),
                                                     Tuple.Create("ckbxJobClientCategory", "ckbxJobClientCategory"),
                                                     Tuple.Create("txbxJobClientName", "txbxJobClientName"),
                                                     Tuple.Create("ckbxJobActivityWorkflowStatus", "ckbxJobActivityWorkflowStatus"),
                                                     Tuple.Create("ckbxJobWorkflowStatus", "ckbxJobWorkflowStatus"),
                                                     Tuple.Create("ckbxJobMasterSub", "ckbxJobMasterSub"),
                                                     Tuple.Create("txbxContactName", "txbxContactName"),
                                                     Tuple.Create("ckbxContactSalesperson", "ckbxContactSalesperson"),
                                                     Tuple.Create("ckbxContactActivityStatus", "ckbxContactActivityStatus"),
                                                     Tuple.Create("txbxContactWorkflowName", "txbxContactWorkflowName"),
                                                     Tuple.Create("ckbxContactWorkflowStatus", "ckbxContactWorkflowStatus")}
                    ' Handles the single-value controls (date pickers, check boxes, text boxes,
                    ' combo boxes) as ExpressionType 0. The identifier is the control name for
                    ' now, and the rename loops below replace it. StoredFilterControlID becomes
                    ' the expression ID.
                    storedFilterScript = New StringBuilder(128)
                    storedFilterScript.AppendLine("INSERT INTO <Schema>.StoredSearchFilterExpression (StoredSearchFilterExpressionID, ParentStoredSearchFilterID, Identifier, StoredValue, ExpressionType)")
                    ' The control's PropertyValue is carried over unchanged as the expression's
                    ' StoredValue; one expression row is produced per matching StoredFilterControl
                    ' row.
                    storedFilterScript.AppendLine("SELECT sfc.StoredFilterControlID, sfc.StoredFilterID, '<Identifier>', sfc.PropertyValue, 0")
                    storedFilterScript.AppendLine("FROM <Schema>.StoredFilterControl sfc INNER JOIN <Schema>.StoredFilter sf ON sfc.StoredFilterID = sf.StoredFilterID")
                    storedFilterScript.AppendLine("WHERE sf.FormName = 'frmActivitySearch' AND sfc.ControlName = '<ControlName>'")

                    storedFilterScript.Replace("<Schema>", DefaultSchema)
                    storedFilterScript.Replace("<ControlName>", sqlControlAndIdentifier.Item1)
                    storedFilterScript.Replace("<Identifier>", sqlControlAndIdentifier.Item2)

                    ' A control name with no saved rows makes this INSERT add nothing, so absent
                    ' controls need no special handling.
                    Call New CsSqlScriptV2.SqlCustomCommand(Me).ExecuteCommand(storedFilterScript.ToString())
                Next

                For Each controlNameAndIdentifier In {Tuple.Create("dgrvServiceProviders", "dgrvServiceProviders"),
                                                      Tuple.Create("dgrvServices", "dgrvServices"),
                                                      Tuple.Create("dgrvServiceTypes", "dgrvServiceTypes"),
                                                      Tuple.Create("mtxbxActivityType", "mtxbxActivityType"),
                                                      Tuple.Create("dgrvActivityUsers", "dgrvActivityUsers"),
                                                      Tuple.Create("mtxbxJobClientCategory", "mtxbxJobClientCategory"),
                                                      Tuple.Create("mtxbxJobActivityWorkflowStatus", "mtxbxJobActivityWorkflowStatus"),
                                                      Tuple.Create("mtxbxJobWorkflowStatus", "mtxbxJobWorkflowStatus"),
                                                      Tuple.Create("dgrvJobRegions", "dgrvJobRegions"),
                                                      Tuple.Create("dgrvJobCustomFields", "dgrvJobCustomFields"),
                                                      Tuple.Create("mtxbxContactSalesperson", "mtxbxContactSalesperson"),
                                                      Tuple.Create("mtxbxContactActivityStatus", "mtxbxContactActivityStatus"),
                                                      Tuple.Create("dgrvClientCustomFields", "dgrvClientCustomFields"),
                                                      Tuple.Create("mtxbxContactWorkflowStatus", "mtxbxContactWorkflowStatus"),
                                                      Tuple.Create("mtxbxContactCategory", "mtxbxContactCategory"),
                                                      Tuple.Create("dgrvPersonCustomFields", "dgrvPersonCustomFields"),
                                                      Tuple.Create("mtxbxMasterJob", "mtxbxMasterJob")}
                    ' Handles the list-type controls (grids and multi-value text boxes) as
                    ' ExpressionType 1. Their selected items live in StoredFilterCollectionItem
                    ' and are copied separately below.
                    storedFilterScript = New StringBuilder(128)
                    storedFilterScript.AppendLine("INSERT INTO <Schema>.StoredSearchFilterExpression (StoredSearchFilterExpressionID, ParentStoredSearchFilterID, Identifier, StoredValue, ExpressionType)")
                    ' Same column mapping as the single-value pass; only the ExpressionType
                    ' constant differs.
                    storedFilterScript.AppendLine("SELECT sfc.StoredFilterControlID, sfc.StoredFilterID, '<Identifier>', sfc.PropertyValue, 1")
                    storedFilterScript.AppendLine("FROM <Schema>.StoredFilterControl sfc INNER JOIN <Schema>.StoredFilter sf ON sfc.StoredFilterID = sf.StoredFilterID")
                    storedFilterScript.AppendLine("WHERE sf.FormName = 'frmActivitySearch' AND sfc.ControlName = '<ControlName>'")

                    storedFilterScript.Replace("<Schema>", DefaultSchema)
                    storedFilterScript.Replace("<ControlName>", controlNameAndIdentifier.Item1)
                    storedFilterScript.Replace("<Identifier>", controlNameAndIdentifier.Item2)

                    Call New CsSqlScriptV2.SqlCustomCommand(Me).ExecuteCommand(storedFilterScript.ToString())
                Next

                'FilterItems Convert to use Expression Collections.
                storedFilterCollectionItemScript = New StringBuilder(256)
                ' Must run after both expression passes: ParentExpressionID takes
                ' sfci.StoredFilterControlID, which only points to a converted expression because
                ' expression IDs were copied from StoredFilterControlID.
                storedFilterCollectionItemScript.AppendLine("INSERT INTO <Schema>.StoredSearchFilterExpressionCollectionItem (StoredSearchFilterExpressionCollectionItemID, ParentExpressionID, SecondaryIdentifier, StoredValue)")
                ' When PropertyValue is NULL, SecondaryIdentifier is NULL and StoredValue takes
                ' ItemIdentifier. Otherwise ItemIdentifier is converted to a uniqueidentifier for
                ' SecondaryIdentifier and StoredValue takes PropertyValue. For example,
                ' ItemIdentifier 'X' with PropertyValue 'abc' gives SecondaryIdentifier X and
                ' StoredValue 'abc'. The CONVERT raises an error unless ItemIdentifier holds GUID
                ' text on rows that have a PropertyValue.
                storedFilterCollectionItemScript.AppendLine("SELECT sfci.StoredFilterCollectionItemID, sfci.StoredFilterControlID, CASE WHEN sfci.PropertyValue IS NULL THEN NULL ELSE CONVERT(UniqueIdentifier, sfci.ItemIdentifier) END,  ISNULL(sfci.PropertyValue, sfci.ItemIdentifier)")
                storedFilterCollectionItemScript.AppendLine("FROM <Schema>.StoredFilterCollectionItem sfci")
                storedFilterCollectionItemScript.AppendLine("     INNER JOIN <Schema>.StoredFilterControl sfc ON sfci.StoredFilterControlID = sfc.StoredFilterControlID")
                storedFilterCollectionItemScript.AppendLine("     INNER JOIN <Schema>.StoredFilter sf ON sfc.StoredFilterID = sf.StoredFilterID")
                ' Restricted through the control and filter joins, so only items belonging to
                ' 'frmActivitySearch' filters are copied.
                storedFilterCollectionItemScript.AppendLine("WHERE sf.FormName = 'frmActivitySearch'")

                ' Only the schema placeholder exists in this template.
                storedFilterCollectionItemScript.Replace("<Schema>", DefaultSchema)

                ' Must come before the delete batch, which removes the StoredFilterCollectionItem
                ' rows this statement reads.
                Call New CsSqlScriptV2.SqlCustomCommand(Me).ExecuteCommand(storedFilterCollectionItemScript.ToString())

                commandText = New StringBuilder(256)
                ' Copies each user's quick-filter assignment into UserQuickStoredSearchFilter,
                ' keeping the filter ID and owner as the user.
                commandText.AppendLine("INSERT INTO <Schema>.UserQuickStoredSearchFilter (StoredSearchFilterID, UserID)")
                commandText.AppendLine("SELECT qf.StoredFilterID, qf.QuickFilterOwnerID")
                commandText.AppendLine("FROM <Schema>.QuickFilter qf")
                ' The inner join keeps only quick filters whose StoredFilterID now exists as a
                ' StoredSearchFilterID; the others are not copied.
                commandText.AppendLine("    INNER JOIN StoredSearchFilter ssf ON qf.StoredFilterID = ssf.StoredSearchFilterID")

                commandText.Replace("<Schema>", DefaultSchema)

                ' Runs before the delete batch, which removes the QuickFilter rows copied here.
                Call New CsSqlScriptV2.SqlCustomCommand(Me).ExecuteCommand(commandText.ToString())

                'Finally Delete the Old StoredFilter, QuickFilters, StoredFilterControls and StoredFilterCollectionControlItems
                commandText = New StringBuilder(128)
                With commandText
                    ' The four deletes run as one batch, children first: quick filters, collection
                    ' items, controls, then the filters themselves. Each delete runs while its
                    ' join partners still exist, because the collection-item and control deletes
                    ' locate their rows through StoredFilter.
                    .AppendLine("DELETE qf")
                    .AppendLine("FROM <Schema>.QuickFilter qf")
                    ' Removes every QuickFilter row whose filter was copied into
                    ' StoredSearchFilter, which is the same set the previous insert copied.
                    .AppendLine("    INNER JOIN StoredSearchFilter ssf ON qf.StoredFilterID = ssf.StoredSearchFilterID")

                    .AppendLine("DELETE sfci")
                    .AppendLine("FROM <Schema>.StoredFilterCollectionItem sfci")
                    .AppendLine("     INNER JOIN <Schema>.StoredFilterControl sfc ON sfci.StoredFilterControlID = sfc.StoredFilterControlID")
                    .AppendLine("     INNER JOIN <Schema>.StoredFilter sf ON sfc.StoredFilterID = sf.StoredFilterID")
                    ' Same join path as the collection-item insert, so exactly the copied items
                    ' are removed.
                    .AppendLine("WHERE sf.FormName = 'frmActivitySearch'")

                    .AppendLine("DELETE sfc")
                    .AppendLine("FROM <Schema>.StoredFilterControl sfc ")
                    .AppendLine("     INNER JOIN <Schema>.StoredFilter sf ON sfc.StoredFilterID = sf.StoredFilterID")
                    ' Controls are deleted after their collection items, which the previous delete
                    ' found through these same control rows.
                    .AppendLine("WHERE sf.FormName = 'frmActivitySearch'")

                    ' The parent StoredFilter rows go last; the earlier deletes reached their rows
                    ' through them.
                    .AppendLine("DELETE FROM <Schema>.StoredFilter")
                    .AppendLine("WHERE FormName = 'frmActivitySearch'")

                    ' Replaces every "<Schema>" in the whole batch in one call, since all four
                    ' statements share the builder.
                    .Replace("<Schema>", DefaultSchema)
                End With

                ' The whole delete batch is sent as a single command text.
                Call New CsSqlScriptV2.SqlCustomCommand(Me).ExecuteCommand(commandText.ToString())
                ' The progress message is printed only after all statements have run, so an error
                ' above stops the method before it is printed.
                Call OnPrint("Converting 'frmActivitySearch' Stored Filters to Stored Search Filters.")
                ' Paired with the IncrementPossibleChanges call at the start; reached only on the
                ' conversion branch.
                MyBase.IncrementActualChanges()

            Else
                ' A database with no old activity-search filters counts no actual change and
                ' reports why.
                Call OnPrint("SKIPPED: Converting 'frmActivitySearch' Stored Filters to Stored Search Filters. REASON: No Stored Filters to convert.")

            End If

            'Convert to the New Identifiers
            For Each controlNameAndIdentifier In {
                Tuple.Create("drpkActivityForecastedStartDate", "ActivityForecastedStartDate"),
                Tuple.Create("drpkActivityBookedStartDate", "ActivityBookedStartDate"),
                Tuple.Create("drpkActivityStartDate", "ActivityStartDate"),
                Tuple.Create("drpkActivityPreferredStartDate", "ActivityPreferredStartDate"),
                Tuple.Create("drpkActivityForecastedCompletionDate", "ActivityForecastedCompletionDate"),
                Tuple.Create("drpkActivityBookedCompletionDate", "ActivityBookedCompletionDate"),
                Tuple.Create("drpkActivityCompletionDate", "ActivityCompletionDate"),
                Tuple.Create("ckbxActivityIsMilestone", "IsActivityMilestone"),
                Tuple.Create("drpkActivityPreferredCompletionDate", "ActivityPreferredCompletionDate"),
                Tuple.Create("ckbxActivityType", "IsActivityTypesActive"),
                Tuple.Create("ckbxActivityAllPredecessorsAreComplete", "IsAllActivityPredecessorsComplete"),
                Tuple.Create("ckbxActivityCompliantServiceProviders", "IsActivityServiceProviderComplianceActive"),
                Tuple.Create("ckbxActivityServiceProviderProblematic", "IsActivityServiceProviderProblematicActive"),
                Tuple.Create("cmbxActivityCompliantServiceProviders", "ActivityServiceProviderComplianceState"),
                Tuple.Create("ckbxActivityNotApplicable", "IsActivityNotApplicableActive"),
                Tuple.Create("cmbxActivityServiceProviderProblematic", "IsActivityServiceProviderProblematic"),
                Tuple.Create("cmbxActivityNotApplicable", "IsActivityNotApplicable"),
                Tuple.Create("txbxJobSiteAddress", "JobSiteAddress"),
                Tuple.Create("txbxJobContractNo", "JobContractNumber"),
                Tuple.Create("ckbxJobClientCategory", "IsJobClientCategoryActive"),
                Tuple.Create("txbxJobClientName", "JobClientName"),
                Tuple.Create("ckbxJobActivityWorkflowStatus", "IsJobActivityWorkflowStatusesActive"),
                Tuple.Create("ckbxJobWorkflowStatus", "IsJobWorkflowStatusActive"),
                Tuple.Create("ckbxJobMasterSub", "IsRelationshipToMasterJobActive"),
                Tuple.Create("txbxContactName", "ContactName"),
                Tuple.Create("ckbxContactSalesperson", "IsContactSalespeopleActive"),
                Tuple.Create("ckbxContactActivityStatus", "IsContactActivityWorkflowStatusActive"),
                Tuple.Create("txbxContactWorkflowName", "ContactWorkflowName"),
                Tuple.Create("ckbxContactWorkflowStatus", "IsContactWorkflowStatusesActive")}

                ' Each pass renames one old control-name identifier across all of
                ' StoredSearchFilterExpression, not only rows from the conversion above. For
                ' example, 'drpkActivityStartDate' becomes 'ActivityStartDate'.
                Dim commandText As New StringBuilder(128)
                With commandText
                    .AppendLine("UPDATE <Schema>.StoredSearchFilterExpression")
                    .AppendLine("SET Identifier = '<NewIdentifier>'")
                    .AppendLine("WHERE Identifier = '<OldIdentifier>'")

                    ' Schema first, then old and new identifiers; every placeholder is distinct,
                    ' so the replacement order does not change the result.
                    .Replace("<Schema>", DefaultSchema)
                    .Replace("<OldIdentifier>", controlNameAndIdentifier.Item1)
                    .Replace("<NewIdentifier>", controlNameAndIdentifier.Item2)
                End With

                ' An old identifier with no matching rows updates nothing, so this loop is
                ' harmless when the conversion was skipped.
                Call New CsSqlScriptV2.SqlCustomCommand(Me).ExecuteCommand(commandText.ToString())
            Next

            ' Renames the list-type identifiers, mostly to plural names; for example
            ' 'mtxbxContactCategory' becomes 'ContactClientCategories' and 'mtxbxMasterJob'
            ' becomes 'RelationshipsToMasterJob'.
            For Each controlNameAndIdentifier In {
                Tuple.Create("dgrvServiceProviders", "ServiceProviders"),
                Tuple.Create("dgrvServices", "Services"),
                Tuple.Create("dgrvServiceTypes", "ServiceTypes"),
                Tuple.Create("mtxbxActivityType", "ActivityTypes"),
                Tuple.Create("dgrvActivityUsers", "ActivityUsers"),
                Tuple.Create("mtxbxJobClientCategory", "JobClientCategories"),
                Tuple.Create("mtxbxJobActivityWorkflowStatus", "JobActivityWorkflowStatuses"),
                Tuple.Create("mtxbxJobWorkflowStatus", "JobWorkflowStatuses"),
                Tuple.Create("dgrvJobRegions", "JobRegions"),
                Tuple.Create("dgrvJobCustomFields", "JobCustomFields"),
                Tuple.Create("mtxbxContactSalesperson", "ContactSalespeople"),
                Tuple.Create("mtxbxContactActivityStatus", "ContactActivityWorkflowStatuses"),
                Tuple.Create("dgrvClientCustomFields", "ClientCustomFields"),
                Tuple.Create("mtxbxContactWorkflowStatus", "ContactWorkflowStatuses"),
                Tuple.Create("mtxbxContactCategory", "ContactClientCategories"),
                Tuple.Create("dgrvPersonCustomFields", "PersonCustomFields"),
                Tuple.Create("mtxbxMasterJob", "RelationshipsToMasterJob")}

                ' The builder is rebuilt on each pass for the same reason as above: Replace
                ' consumes the placeholders.
                Dim commandText = New StringBuilder(128)
                With commandText
                    .AppendLine("UPDATE <Schema>.StoredSearchFilterExpression")
                    .AppendLine("SET Identifier = '<NewIdentifier>'")
                    .AppendLine("WHERE Identifier = '<OldIdentifier>'")

                    .Replace("<Schema>", DefaultSchema)
                    .Replace("<OldIdentifier>", controlNameAndIdentifier.Item1)
                    .Replace("<NewIdentifier>", controlNameAndIdentifier.Item2)
                End With

                ' Each rename is its own UPDATE statement, so each identifier pair costs one round
                ' trip.
                Call New CsSqlScriptV2.SqlCustomCommand(Me).ExecuteCommand(commandText.ToString())
            Next

        End Sub

        'OSC-1226
        Private Sub CreateStaffGroups_OSC_1226()
            ' Add Staff Group Members
            Dim sqlTable As SqlTable = MyBase.DefineTable("StaffGroup")
            ' StaffGroup must be created before StaffGroupUser, whose foreign key references it.
            ' The document-type alert tables also reference StaffGroup, so this method must run
            ' before AddDocumentTypeRevisionAlerts_OSC_5424.
            sqlTable.DefineUniqueIdentifierColumn("StaffGroupID").SetPrimaryKey()
            sqlTable.DefineNVarCharColumn("Name", 100)
            sqlTable.CreateTable()

            ' Both columns form the primary key, so a user can belong to a given staff group at
            ' most once, and each column references its own parent table.
            sqlTable = MyBase.DefineTable("StaffGroupUser")
            sqlTable.DefineUniqueIdentifierColumn("StaffGroupID").SetPrimaryKey().SetForeignKey(MyBase.ReferenceTableColumn("StaffGroup", "StaffGroupID"))
            sqlTable.DefineUniqueIdentifierColumn("UserID").SetPrimaryKey().SetForeignKey(MyBase.ReferenceTableColumn("User", "UserID"))
            sqlTable.CreateTable()
        End Sub

        'OSC-5110
        Private Sub AddQuestionNoteColumn_OSC_5110()
            ' ReferenceTable targets an existing table, and AddColumns adds the defined column to
            ' it. The same optional Note column of 250 characters goes onto all three
            ' question-answer tables.
            Dim sqlTable As SqlTable = MyBase.ReferenceTable("JobActivityQuestionAnswer")
            sqlTable.DefineNVarCharColumn("Note", 250).SetNullable(True)
            sqlTable.AddColumns()

            sqlTable = MyBase.ReferenceTable("PersonActivityQuestionAnswer")
            sqlTable.DefineNVarCharColumn("Note", 250).SetNullable(True)
            sqlTable.AddColumns()

            sqlTable = MyBase.ReferenceTable("ClientActivityQuestionAnswer")
            sqlTable.DefineNVarCharColumn("Note", 250).SetNullable(True)
            sqlTable.AddColumns()
        End Sub

        'OSC-5424
        Private Sub AddDocumentTypeRevisionAlerts_OSC_5424()
            ' Composite key of DocumentTypeID and StaffGroupID: one alert row per staff group per
            ' document type. DocumentTypeID references DocumentType.TypeID, not a column named
            ' DocumentTypeID.
            Dim sqlTable As SqlTable = MyBase.DefineTable("DocumentTypeRevisionAlertStaffGroup")
            sqlTable.DefineUniqueIdentifierColumn("DocumentTypeID").SetPrimaryKey().SetForeignKey(MyBase.ReferenceTableColumn("DocumentType", "TypeID"))
            sqlTable.DefineUniqueIdentifierColumn("StaffGroupID").SetPrimaryKey().SetForeignKey(MyBase.ReferenceTableColumn("StaffGroup", "StaffGroupID"))
            sqlTable.DefineIntColumn("AlertNotificationCondition")
            sqlTable.CreateTable()

            ' Same shape as the staff-group table, with individual users instead of groups.
            sqlTable = MyBase.DefineTable("DocumentTypeRevisionAlertUser")
            sqlTable.DefineUniqueIdentifierColumn("DocumentTypeID").SetPrimaryKey().SetForeignKey(MyBase.ReferenceTableColumn("DocumentType", "TypeID"))
            sqlTable.DefineUniqueIdentifierColumn("UserID").SetPrimaryKey().SetForeignKey(MyBase.ReferenceTableColumn("User", "UserID"))
            sqlTable.DefineIntColumn("AlertNotificationCondition")
            sqlTable.CreateTable()

            ' Extends the existing DocumentType table with optional alert text of up to 500
            ' characters through AddColumns.
            sqlTable = MyBase.DefineTable("DocumentType")
            sqlTable.DefineNVarCharColumn("RevisionAlertText", 500).SetNullable(True)
            sqlTable.AddColumns()
        End Sub
#End Region

#Region "6.1.2 Development"
        'OSCA-40
        Private Sub AddSMSConfigDomainAndCode_OSCA_40()
            ' The domain row for number 31 is inserted before its codes. Codes 0 and 2 are added
            ' here, code 1 in AddSMSTestModeOptionsCode_OSCA_72 and code 3 in
            ' AddSMSWorkReleaseOptionsCode_OSCA_144.
            Dim sqlInsert As SqlInsertRow = MyBase.ReferenceTable("Domain").InsertRecord()
            sqlInsert.Set("DomainNumber", 31, True)
            sqlInsert.Set("Name", "SMS", False)
            sqlInsert.Set("Description", "Contains SMS related codes", False)
            sqlInsert.Set("Active", True, False)
            Call sqlInsert.Commit("Adding SMS Domain")

            sqlInsert = MyBase.ReferenceTable("Code").InsertRecord()
            sqlInsert.Set("DomainNumber", 31, True)
            sqlInsert.Set("CodeNumber", 0, True)
            sqlInsert.Set("Name", "SMS Enabled", False)
            ' The description documents that Boolean1 of this code holds the enabled flag; the row
            ' is created without a value for it.
            sqlInsert.Set("Description", "Boolean1 indicates if SMS is enabled", False)
            sqlInsert.Set("Active", True, False)
            Call sqlInsert.Commit("Adding SMS Enabled Code")

            sqlInsert = MyBase.ReferenceTable("Code").InsertRecord()
            sqlInsert.Set("DomainNumber", 31, True)
            sqlInsert.Set("CodeNumber", 2, True)
            sqlInsert.Set("Name", "MessageMedia Authentication", False)
            ' Only the description of the credential fields is written here; Field1 and Field2 are
            ' left empty for configuration.
            sqlInsert.Set("Description", "Field1 = MessageMedia HMACApiKey. Field2 = HMACSecretKey.", False)
            sqlInsert.Set("Active", True, False)
            Call sqlInsert.Commit("Adding MessageMedia Authentication Code")


        End Sub

        'OSCA-10
        Private Sub ConvertStoredFilterNameAndDescriptionToNVarChar_OSCA_10()
            ' AlterColumns changes the types of these existing columns to nvarchar.
            ' FilterDescription is declared nullable, while FilterName is declared without
            ' SetNullable.
            Dim sqlTable As SqlTable = MyBase.ReferenceTable("StoredFilter")
            sqlTable.DefineNVarCharColumn("FilterName", 100)
            sqlTable.DefineNVarCharColumn("FilterDescription", 250).SetNullable(True)
            sqlTable.AlterColumns()
        End Sub

        'OSCA-72
        Private Sub AddSMSTestModeOptionsCode_OSCA_72()
            ' Code 1 in domain 31 fills the gap between the codes 0 and 2 added for OSCA-40.
            Dim sqlInsert As SqlInsertRow = MyBase.ReferenceTable("Code").InsertRecord()
            sqlInsert.Set("DomainNumber", 31, True)
            sqlInsert.Set("CodeNumber", 1, True)
            sqlInsert.Set("Name", "SMS Test Mode", False)
            ' Describes three settings: Field1 holds the override number, Boolean1 switches its
            ' use on, and Boolean2 selects test sending.
            sqlInsert.Set("Description", "Field1 = The Override Number to Send Messages to. Boolean1 = True if the Override Number should be used. Boolean2 = True when the Messages will be sent in a Test SendingMode.", False)
            sqlInsert.Set("Active", True, False)
            Call sqlInsert.Commit("Adding SMS Test Mode Code")
        End Sub

        'OSCA-144
        Private Sub AddSMSWorkReleaseOptionsCode_OSCA_144()
            Dim sqlInsert As SqlInsertRow = MyBase.ReferenceTable("Code").InsertRecord()
            sqlInsert.Set("DomainNumber", 31, True)
            sqlInsert.Set("CodeNumber", 3, True)
            sqlInsert.Set("Name", "Work Release SMS", False)
            sqlInsert.Set("Description", "Field1 = Text of a Work Release SMS. Integer1 = The Default Notification Selection.", False)
            ' Unlike the other SMS codes, this one gets a starting value for its message text in
            ' Field1.
            sqlInsert.Set("Field1", "*** Do Not Reply ***", False)
            sqlInsert.Set("Active", True, False)
            Call sqlInsert.Commit("Adding Work Releases SMS Options Code")
        End Sub

#End Region

        ''' <summary>
        ''' Clears saved layout state for the listed activity-related grids. A Nothing control name
        ''' removes every saved control on that form, because the name becomes an empty string and
        ''' the pattern reduces to LIKE '%'.
        ''' </summary>
        Private Sub ResetControlStates()
            DeleteControlStates("frmJob", "dgrvJobActivities")
            DeleteControlStates("frmJob", "dgrvVariationActivities")
            DeleteControlStates("frmClient", "dgrvClientActivities")
            DeleteControlStates("frmPerson", "dgrvPersonActivities")
            DeleteControlStates("frmToDo", "dgrvActivities_AllJobs")
            DeleteControlStates("frmToDo", "dgrvActivities_ByJob")
            DeleteControlStates("frmActivitySearchResults", "dgrvActivities")
            DeleteControlStates("frmMaintenance", "dgrvService")
            DeleteControlStates("frmCompleteActivity", Nothing)
            DeleteControlStates("frmViewActivityQuestions", Nothing)
            DeleteControlStates("frmWorkflowReport", "dgrvReportColumns")
        End Sub

        Private Sub AddPermissionToSystemGroup(ByVal permissionGroupSystemCode As String, ByVal permissionToAdd As String, Optional ByVal canAccess As Boolean = True, Optional ByVal alterationAlias As String = Nothing)
            ' With no alias given, one is built from the arguments; for example ("ADMIN",
            ' "EditJob") gives "Adding Allow 'EditJob' to System Permission Group 'ADMIN'".
            If String.IsNullOrWhiteSpace(alterationAlias) Then
                alterationAlias = "Adding " & If(canAccess, "Allow ", "Deny ") & "'" & permissionToAdd & "' to System Permission Group '" & permissionGroupSystemCode & "'"
            End If
            ' Looks up the group ID by system code. A Nothing code is treated as an empty string,
            ' and single quotes are doubled so the code stays inside the SQL string literal.
            Dim permissionGroupId As Guid = MyBase.Select(Of Guid)("PermissionGroupID", "FROM PermissionGroup WHERE SystemCode = '" & If(permissionGroupSystemCode, "").Replace("'", "''") & "'")
            ' Inserts one PermissionGroupPermission row in a single chained call; canAccess =
            ' False stores a deny entry instead of an allow.
            Call MyBase.ReferenceTable("PermissionGroupPermission").InsertRecord().Set("PermissionGroupID", permissionGroupId, True).Set("PermissionID", permissionToAdd, True).Set("CanAccess", canAccess, False).Commit(alterationAlias)
        End Sub

        Private Sub DeleteControlStates(ByVal formName As String, Optional ByVal controlName As String = Nothing)
            ' The pattern is '%' followed by the control name, so it matches every control name
            ' ending with the given text. For example, 'dgrvActivities' also matches any longer
            ' name ending in it on the same form. Quotes are doubled in both values, and Nothing
            ' becomes an empty string.
            Call MyBase.ReferenceTable("ControlState").DeleteRecords("t").Where("FormName = '" & If(formName, "").Replace("'", "''") & "' AND ControlName LIKE '%" & If(controlName, "").Replace("'", "''") & "'").Commit("Deleting ControlState for Form: '" & formName & "' Control: '" & controlName & "' ")
        End Sub

        Partial Private Class UtcDateConverter
            ''' <summary>
            ''' The list references are read-only but their contents are not; callers add the key
            ''' and UTC date column names after construction.
            ''' </summary>
            Public ReadOnly PrimaryKeyColumns As New List(Of String)
            Public ReadOnly UtcDateColumns As New List(Of String)
            Private _SqlTable As SqlTable
            Private _DatabaseTableName As String

            ''' <summary>
            ''' Only the table is supplied here; both column lists start empty.
            ''' </summary>
            Public Sub New(ByVal sqlTable As SqlTable)
                MyBase.New()
                _SqlTable = sqlTable
            End Sub
            ''' <summary>
            ''' Read-only access to the table given to the constructor.
            ''' </summary>
            Public ReadOnly Property SqlTable As SqlTable
                Get
                    Return _SqlTable
                End Get
            End Property

        End Class

    End Class
#End Region

End Class
