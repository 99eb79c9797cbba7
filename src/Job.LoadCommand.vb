' Builds one batched SQL command that returns the jobs chosen by a filter and, for deep loads,
' their non-work-day events, variations, activities, variation-affected activities and optionally
' their messages and alert recipients. Another Job.Load overload then runs the command and builds
' the collection. The filter first creates and fills its own table, which every statement joins
' to. Placeholders in angle brackets are replaced with database column names, the filter table
' name and an optional NOLOCK hint before the command runs.
Imports System.Threading
Imports FenvoRix.Foundation

Partial Public Class Job
    Inherits ProductionWorkflow(Of JobActivity)
    Implements IMessageContainer
    Implements OfflineSyncLog.IOfflineSynchronisable
    Implements ICustomControlValueContainer
    Implements IRootDocumentContainer

#Region "Fields"

#End Region


#Region "Public"

    ''' <summary>
    ''' Statements are appended in a fixed order: jobs, events, variations, activities, affected
    ''' activities, then messages and recipients. The command returns its result sets in that same
    ''' order, so adding or moving a statement changes the position of every set after it.
    ''' </summary>
    Public Overloads Shared Function Load(ByVal databaseFilter As JobLoadOptions, ByVal loadType As Workflow.LoadTypeEnum _
                                         , ByVal sqlConn As Data.SqlClient.SqlConnection _
                                         , Optional ByVal sqlTrans As Data.SqlClient.SqlTransaction = Nothing _
                                         , Optional ByVal cancellationTokenSource As System.Threading.CancellationTokenSource = Nothing _
                                         ) As JobCollection

        Dim stopWatch As Stopwatch = Stopwatch.StartNew()

        ' Delimit the sql with a semicolon where the result set is a list of objects
        Dim sql As New System.Text.StringBuilder(8192)
        With sql
            .AppendLine("; ")
            .AppendLine("SELECT j.JobId, j.ContractNo, j.ClientID, j.StartDate, j.WorkflowStatusID, j.RegionID, j.DocumentDirectoryNumber, ")
            .AppendLine("       j.ContractValueExGST, ContractValueIncGST, j.EndDate, j.GlobalCalendarID, j.MasterJobID, j.SubJobNumber, ")
            .AppendLine("       j.ContractCalculation, j.ContractStartUsesTriggerActivities, j.ContractStartIsOffset, j.ContractStartOffset, j.ContractCompareToActivity, ")
            .AppendLine("       j.ContractDurationFixed, j.ContractStartDateFixed, j.ContractEndDateFixed, ")
            .AppendLine("       j.ContractDurationDenormalised, j.ContractStartDateDenormalised, j.ContractEndDateDenormalised, ")
            .AppendLine("       j.DatabuildCode, j.DatabuildCompany, j.SynchronisedByGateway, j.GatewayProblem, j.GatewayWithProblem, ")
            ' These angle-bracket tokens are not SQL. The Replace calls below turn them into
            ' column names taken from descriptors.
            .AppendLine("       j.WorkflowStatusLastUpdatedBy, j.WorkflowStatusLastUpdatedOnUTC, j.<SubJobRelationship>, ")
            .AppendLine("       j.LastUpdatedBy, j.LastUpdatedOnUTC, j.<SubJobSequence>, j.ContractExtensionOfTimeAllowanceDays, j.ContractActiveSections, j.NextAutoVariationReference,")
            .AppendLine("       j.HoldStartDate, j.HoldEndDate, j.HoldNote, ")
            .AppendLine("       al.AddressID, al.address1, al.address2, al.suburb, al.state, al.Postcode, al.Country, al.LotNumber, ")
            .AppendLine("       al.DpLotNumber, al.BlockNumber, al.SectionNumber, al.PoBoxNumber, al.PropertyName, al.MapFriendlyAddress,")
            .AppendLine("       al.<SynchronisedByGateway> AS <AddressSynchronisedByGateway>,")
            .AppendLine("       fj.MeetsFilterCriteria ")
            ' <WITH NOLOCK> stays in the text until the filter table exists. It then becomes
            ' either "WITH (NOLOCK)" or nothing, depending on the filter's WithNoLock setting.
            .AppendLine("FROM   Jobs j <WITH NOLOCK> ")
            ' The inner join with the filter table limits the rows to the filtered job ids. It
            ' also supplies the per-job MeetsFilterCriteria flag selected above.
            .AppendLine("       INNER JOIN <FilteredJobsTable> fj ON j.JobId = fj.JobId ")
            .AppendLine("       INNER JOIN [Address] al <WITH NOLOCK> ON j.AddressID = al.AddressID")


            ' StringBuilder.Replace only affects text already appended, so these replacements
            ' reach just the jobs statement. Any token added later needs its own Replace.
            .Replace("<SubJobRelationship>", SubJobRelationshipDescriptor.DatabaseColumnName)
            .Replace("<SubJobSequence>", SubJobSequenceDescrpitor.DatabaseColumnName)
            .Replace("<SynchronisedByGateway>", BusinessEntityBase.SynchronisedByGatewayDescriptor.DatabaseColumnName)
            ' The address table's gateway column is aliased to a constant name, so it does not
            ' clash with the job's SynchronisedByGateway column in the same row.
            .Replace("<AddressSynchronisedByGateway>", ADDRESS_SYNCHRONISED_BY_GATEWAY_VALUE)

            ' A load that is not Deep stops here and returns only the jobs result set.
            If loadType = Workflow.LoadTypeEnum.Deep Then
                ' Job Non-Work Day Events
                .AppendLine("; ")
                .AppendLine("SELECT e.EventID, e.JobID, e.Name, e.NonWorkDay, e.StartDate, e.RepeatCycle, ")
                .AppendLine("       e.RepeatEvery, e.EndOccurences, e.EndDate, ")
                .AppendLine("       e.WeeklyMonday, e.WeeklyTuesday, e.WeeklyWednesday, e.WeeklyThursday, e.WeeklyFriday, e.WeeklySaturday, e.WeeklySunday, ")
                .AppendLine("       e.MonthlyOption ")
                .AppendLine("FROM   JobNonWorkDayEvent e <WITH NOLOCK> ")
                .AppendLine("       INNER JOIN <FilteredJobsTable> fj ON e.JobId = fj.JobId ")

                ' Variations
                .AppendLine("; ")
                .AppendLine("SELECT v.VariationId, v.JobId, v.VariationNumber, ")
                .AppendLine("       v.CreatedOnUTC, v.CreatedBy, ")
                .AppendLine("       v.HasBeenInvoiced, v.InvoiceNumber,")
                .AppendLine("       v.StartDate, v.Reference, v.CostExGst, v.Gst, v.Summary, ")
                .AppendLine("       v.LastUpdatedOnUTC, v.LastUpdatedBy,")
                .AppendLine("       v.VariationApprovalCode, v.VariationReasonCode, ")
                .AppendLine("       v.VariationApprovalLastUpdatedBy, v.VariationApprovalLastUpdatedOnUTC, ")
                .AppendLine("       v.MarkUpPercentage, ")
                .AppendLine("       v.SynchronisedByGateway")
                .AppendLine("FROM   JobVariation AS v <WITH NOLOCK> INNER JOIN")
                .AppendLine("       <FilteredJobsTable> fj ON v.JobId = fj.JobId")

                ' Job Activities
                With .AppendFormat("; ")
                    .AppendFormat("SELECT ActivityID, ja.JobID, ").AppendLine()
                    .AppendFormat("       ServiceID, ServiceProviderID, ").AppendLine()
                    .AppendFormat("       Sequence, Offset, Duration, BaselineOffset, BaselineDuration, ").AppendLine()
                    ' {0} placeholders insert descriptor column names directly into the text, not
                    ' as query parameters.
                    .AppendFormat("       Milestone, FreeTextOverride, UserID, {0}, WorkChainPreviousActivityID, ", Activity.BookedStartDateDescriptor.DatabaseColumnName).AppendLine()
                    .AppendFormat("       {0}, {1}, {2}, {3}, NotApplicable, ", Activity.ForecastedStartDateDescriptor.DatabaseColumnName, Activity.StartDateDescriptor.DatabaseColumnName, Activity.CompletionDateDescriptor.DatabaseColumnName, Activity.BookedCompletionDateDescriptor.DatabaseColumnName).AppendLine()
                    .AppendFormat("       LateCompletion, MasterSubBulkChangeable, ").AppendLine()
                    .AppendFormat("       {0}, Stoppage, DefectDescription, ", Activity.ForecastedCompletionDateDescriptor.DatabaseColumnName).AppendLine()
                    .AppendFormat("       JobActivityType, IsContractTrigger, IsContractComparison, ").AppendLine()
                    .AppendFormat("       {0}, {1}, ReforecastBaseline, ", OnSiteBusinessEntityBaseWithSavePattern.CreatedOnDescriptor.DatabaseColumnName, OnSiteBusinessEntityBaseWithSavePattern.CreatedByDescriptor.DatabaseColumnName).AppendLine()
                    .AppendFormat("       VariationId, ClientPortalProgressActivity, ClientPortalContractWeight, LinkedJobActivity, ").AppendLine()
                    .AppendFormat("       <MessageIndicator>,").AppendLine()
                    ' These three appends add no line break, so their text runs onto one line up
                    ' to the FROM. The trailing spaces and commas keep the column list valid.
                    .AppendFormat("ShouldWorkChainPropagateBookedStartDate, ShouldWorkChainPropagateCompletionNA, ")
                    .AppendFormat("{0},", Activity.LinkedAppointmentItemReferenceDescriptor.DatabaseColumnName)
                    .AppendFormat("AutoCarbonCopyUponCompletion ")

                    .AppendFormat("FROM	JobActivity ja <WITH NOLOCK> ").AppendLine()
                    .AppendFormat("       INNER JOIN <FilteredJobsTable> fj ON ja.JobId = fj.JobId ").AppendLine()
                    ' Defect activities are left out by comparing the activity type column with
                    ' the enum's integer value, written into the SQL as a literal.
                    .AppendLine("WHERE ja.<ActivityType> <> <DefectActivityTypeValue>")
                    ' Rows come back grouped by job and in sequence order within each job.
                    .AppendFormat("ORDER BY ja.JobID, Sequence ASC ").AppendLine()

                    ' The message indicator column comes from a helper, given the message table
                    ' name and the "ja" alias used in this statement.
                    .Replace("<MessageIndicator>", Activity.GetMessageIndicatorSqlColumn("JobActivityMessage", "ja"))
                    .Replace("<DefectCategory>", DefectActivity.DefectCategoryDescriptor.DatabaseColumnName)

                    .Replace("<ActivityType>", JobActivity.JobActivityTypeDescriptor.DatabaseColumnName)
                    ' CInt then ToString turns the enum member into its numeric text, so the SQL
                    ' compares integers rather than names.
                    .Replace("<DefectActivityTypeValue>", CInt(JobActivity.JobActivityTypeEnum.DefectActivity).ToString)
                End With

                ' Variation Affected Activity
                .AppendLine("; ")
                .AppendLine("SELECT jvaa.VariationId, jvaa.ActivityID")
                .AppendLine("FROM   JobVariationAffectedActivity AS jvaa <WITH NOLOCK> INNER JOIN")
                .AppendLine("       <FilteredJobsTable> fj ON jvaa.JobId = fj.JobId")

                ' Message statements are added only for deep loads that also ask for job messages,
                ' so the number of result sets depends on both settings.
                If databaseFilter.IncludeJobMessages Then
                    ' JobMessages
                    .AppendLine("; ")
                    .AppendLine("SELECT     Message.MessageID, Message.FromUserID, Message.ServiceProviderID, Message.MessageType, Message.CreatedDate, Message.Subject, Message.MessageText, Message.PersistentAlert, Message.NotifyEveryone, Message.ParentMessageID, fj.JobID")
                    .AppendLine("FROM       JobMessage INNER JOIN")
                    .AppendLine("           <FilteredJobsTable> As fj ON JobMessage.JobID = fj.JobId INNER JOIN")
                    .AppendLine("           Message ON JobMessage.MessageID = Message.MessageID")

                    ' Message Alert Recipients
                    .AppendLine("; ")
                    .AppendLine("SELECT     mar.MessageID, mar.RecipientID, mar.OpenedDate, mar.AcknowledgeDate")
                    .AppendLine("FROM       <MessageAlertRecipientTable> mar")
                    .AppendLine("           INNER JOIN <JobMessageTable> jm ON mar.<MessageID> = jm.<MessageID>")
                    .Replace("<MessageAlertRecipientTable>", "MessageAlertRecipient")
                    .Replace("<JobMessageTable>", "JobMessage")
                    ' <MessageID> appears on both sides of the join, and this single Replace
                    ' rewrites both.
                    .Replace("<MessageID>", MessageRecipient.MessageIDDescriptor.DatabaseColumnName)

                End If

            End If

        End With

        ' The filter table is created and filled on the caller's connection and transaction before
        ' the command exists. Its disposable scope lasts until the collection has been read.
        Using databaseFilter.CreateAndPopulateFilterTable(sqlConn, sqlTrans)

            ' The filter table name is only known once the table is created, which is why this
            ' substitution happens here and not with the others.
            sql.Replace("<FilteredJobsTable>", databaseFilter.FilterTableName)
            ' When WithNoLock is False, every hint token is removed, and the statements read with
            ' the default locking.
            sql.Replace("<WITH NOLOCK>", If(databaseFilter.WithNoLock, "WITH (NOLOCK)", String.Empty))

            Using sqlCmd As New SqlClient.SqlCommand
                sqlCmd.Connection = sqlConn
                ' The command joins the caller's transaction, which may be Nothing, so it can see
                ' the rows the filter table was filled with.
                sqlCmd.Transaction = sqlTrans
                ' The timeout comes from the shared connectivity setting rather than the
                ' SqlCommand default.
                sqlCmd.CommandTimeout = OnSiteBusinessEntityBase.Connectivity.QueryTimeout
                sqlCmd.CommandText = sql.ToString

                ' The suppressor scope covers the whole materialisation, including any user
                ' lookups made while the rows are read.
                Using (User.GetUserReloadSuppressor())
                    ' The other overload gets the command, load type and cancellation source, runs
                    ' the batch and builds the JobCollection from the result sets in the order
                    ' appended above.
                    Dim jobs As JobCollection = Job.Load(databaseFilter.FilterTableName, databaseFilter, sqlCmd, loadType, cancellationTokenSource)

                    stopWatch.Stop()

                    ' Returning here disposes the suppressor, the command and the filter table
                    ' scope, in that order, after the collection is built.
                    Return jobs

                End Using
            End Using

        End Using

    End Function


#End Region

End Class
