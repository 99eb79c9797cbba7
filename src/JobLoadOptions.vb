' Describes which jobs to load and turns those choices into SQL filters on a shared load-options
' base class. GetPopulatedQueryBuilder starts from the base builder and adds one filter for each
' option that is set. Most filters are SQL templates whose angle-bracket placeholders are replaced
' with table and column names taken from entity descriptors. After the base class has created the
' temporary filter table of matching job IDs, OnFilterTableCreated can widen it with the master
' jobs above those jobs and the sub jobs below them. The linked client, job variation and defect
' activity options narrow the jobs further when their own filter tables were built, and the nested
' AllJobActivitiesLoadOptions filters the activities loaded with each job.
Imports System.Data.SqlClient
Imports System.Text
Imports FenvoRix.Foundation

Public Class JobLoadOptions
    Inherits ProductionWorkflowLoadOptions

#Region " Constructors "

    ''' <summary>
    ''' Only base-class switches are set here. Every other option keeps its field default, so a new
    ''' instance links master and sub jobs, includes predecessors and question answers, and adds
    ''' none of the filters in this file.
    ''' </summary>
    Public Sub New()
        MyBase.CreatePrimaryKeyOnTempTable = True

        MyBase.IncludeMeetsFilterCriteriaColumn = True
    End Sub

#End Region

#Region " Properties "

    ' Load options members for linkable objects.
    Private m_ClientLoadOptions As ClientLoadOptions = New ClientLoadOptions()
    ''' <summary>
    ''' The linked client options narrow jobs only when their filter table was created; then a job's
    ''' client must appear in that table. The property is read-only, so the instance created here is
    ''' the one GetLinkedLoadOptions passes on.
    ''' </summary>
    Public ReadOnly Property ClientLoadOptions As ClientLoadOptions
        Get
            Return Me.m_ClientLoadOptions
        End Get
    End Property

    Private _JobVariationLoadOptions As JobVariationLoadOptions = New JobVariationLoadOptions()
    ''' <summary>
    ''' Unlike the client and defect options, this one can be replaced. It must not be set to
    ''' Nothing, because GetPopulatedQueryBuilder reads its WasFilterTableCreated without a null
    ''' check and GetLinkedLoadOptions hands it on as it stands.
    ''' </summary>
    Public Property JobVariationLoadOptions As JobVariationLoadOptions
        Get
            Return Me._JobVariationLoadOptions
        End Get
        Set(value As JobVariationLoadOptions)
            Me._JobVariationLoadOptions = value
        End Set
    End Property

    ''' <summary>
    ''' The defect options get a reference back to this instance. VB runs field initializers inside
    ''' the constructor after the base constructor has finished, so Me is usable here.
    ''' </summary>
    Private m_DefectActivityLoadOptions As DefectActivityLoadOptions = New DefectActivityLoadOptions() With {
        .JobLoadOptions = Me
    }
    Public ReadOnly Property DefectActivityLoadOptions As DefectActivityLoadOptions
        Get
            Return Me.m_DefectActivityLoadOptions
        End Get
    End Property

    Private _Client As Client
    ''' <summary>
    ''' When set, only jobs whose client column equals this client's ID pass. The Clients list below
    ''' adds its own separate filter.
    ''' </summary>
    Public Property Client As Client
        Get
            Return Me._Client
        End Get
        Set(value As Client)
            Me._Client = value
        End Set
    End Property

    Private _PersonJobInquirer As Person

    ''' <summary>
    ''' When set, only jobs that have a PersonJobEnquiry row for this person's ID pass.
    ''' </summary>
    Public Property PersonJobInquirer As Person
        Get
            Return Me._PersonJobInquirer
        End Get
        Set(value As Person)
            Me._PersonJobInquirer = value
        End Set
    End Property

    Private _ClientJobInquirer As Client
    ''' <summary>
    ''' When set, only jobs that have a ClientJobEnquiry row for this client's ID pass.
    ''' </summary>
    Public Property ClientJobInquirer As Client
        Get
            Return Me._ClientJobInquirer
        End Get
        Set(value As Client)
            Me._ClientJobInquirer = value
        End Set
    End Property

    Private _FilterByNextMilestone As Boolean
    ''' <summary>
    ''' The NextMilestone setter also turns this on. When it is True, the next-milestone EXISTS
    ''' filter is built from the NextMilestones list.
    ''' </summary>
    Public Property FilterByNextMilestone() As Boolean
        Get
            Return _FilterByNextMilestone
        End Get
        Set(value As Boolean)
            _FilterByNextMilestone = value
        End Set
    End Property

    Private _FilterByLastMilestone As Boolean
    Public Property FilterByLastMilestone() As Boolean
        Get
            Return _FilterByLastMilestone
        End Get
        Set(value As Boolean)
            _FilterByLastMilestone = value
        End Set
    End Property

    Private _ContractState As ContractStateEnum?
    Public Property ContractState() As ContractStateEnum?
        Get
            Return Me._ContractState
        End Get
        Set(ByVal value As ContractStateEnum?)
            Me._ContractState = value
        End Set
    End Property

    Private _OnlyLoadOnHold As Boolean
    ''' <summary>
    ''' When True, only jobs with a non-null hold start date pass.
    ''' </summary>
    Public Property OnlyLoadOnHold() As Boolean
        Get
            Return Me._OnlyLoadOnHold
        End Get
        Set(value As Boolean)
            Me._OnlyLoadOnHold = value
        End Set
    End Property

    Private _OnlyLoadJobsWithInspections As Boolean
    ''' <summary>
    ''' When True, only jobs referenced by at least one Inspection row pass.
    ''' </summary>
    Public Property OnlyLoadJobsWithInspections() As Boolean
        Get
            Return Me._OnlyLoadJobsWithInspections
        End Get
        Set(value As Boolean)
            Me._OnlyLoadJobsWithInspections = value
        End Set
    End Property

    Private m_RelationshipToMasterJob As New List(Of SubJobRelationship)
    ''' <summary>
    ''' Each entry adds one alternative to a single OR group in GetPopulatedQueryBuilder. The two
    ''' constant values have their own SQL, and every other value is matched against the master
    ''' job's relationship column. An empty list adds no relationship filter.
    ''' </summary>
    Public ReadOnly Property RelationshipToMasterJob As List(Of SubJobRelationship)
        Get
            'Sub job relationship property nolonger stores value in the database. JM will determine the relationship by querying the job table.
            Return m_RelationshipToMasterJob
        End Get
    End Property

    Private m_NextMilestone As Service
    ''' <summary>
    ''' Setting this also turns on FilterByNextMilestone, and setting it back to Nothing does not
    ''' turn the flag off. The SQL filter reads the NextMilestones list, not this value, so while
    ''' that list is empty the filter keeps only jobs with no open milestone.
    ''' </summary>
    Public Property NextMilestone() As Service
        Get
            Return m_NextMilestone
        End Get
        Set(ByVal value As Service)
            Me.FilterByNextMilestone = True
            m_NextMilestone = value
        End Set
    End Property

    Private m_LastMilestone As Service
    ''' <summary>
    ''' Setting this also turns on FilterByLastMilestone. The SQL filter reads the LastMilestones
    ''' list, so while that list is empty the filter keeps only jobs with no completed milestone.
    ''' </summary>
    Public Property LastMilestone() As Service
        Get
            Return m_LastMilestone
        End Get
        Set(ByVal value As Service)
            Me.FilterByLastMilestone = True
            m_LastMilestone = value
        End Set
    End Property

    Private m_JobIDs As New List(Of Guid)
    ''' <summary>
    ''' An empty list adds no ID filter. Otherwise only these job IDs pass the query, before master
    ''' and sub jobs are linked into the filter table.
    ''' </summary>
    Public ReadOnly Property JobIDs() As List(Of Guid)
        Get
            Return m_JobIDs
        End Get
    End Property

    ''' <summary>
    ''' If Regions is Nothing, is empty, or contains Region.AnyRegion, no region filter is added.
    ''' </summary>
    Public Property Regions As IEnumerable(Of Region)
    ''' <summary>
    ''' Each entry becomes a filter over the JobCustomControlValue table, keyed by the job ID
    ''' column.
    ''' </summary>
    Public ReadOnly Property CustomFieldValues As New List(Of CustomControlValueDatabaseFilter)

    Public ReadOnly Property Clients As New List(Of Client)
    ''' <summary>
    ''' These service lists are read by the milestone filters and matter only when the matching
    ''' FilterBy flag is True.
    ''' </summary>
    Public ReadOnly Property NextMilestones As New List(Of Service)
    Public ReadOnly Property LastMilestones As New List(Of Service)

    Public Enum ContractStateEnum
        HasStarted
        HasNotStarted
        HasContractTriggerActivity
    End Enum

    ''' <summary> Getting this value will determine if we link the operation job with the master job (if applicable).
    ''' </summary>
    Public Property LinkMasterJobs() As Boolean = True
    ''' <summary>
    ''' Both linking flags default to True. Each one runs a single insert into the filter table
    ''' after the table is created, and the master job insert runs first.
    ''' </summary>
    Public Property LinkSubJobs() As Boolean = True

    ''' <summary>
    ''' Each row that the master and sub job inserts add gets this value as 1 or 0 in its second
    ''' column. Rows already placed in the table by the base query are not changed.
    ''' </summary>
    Public Property IncludeAllMasterSubJobs As Boolean
    Public Property IncludeJobMessages As Boolean

    Public Property IncludePredecessors As Boolean = True
    Public Property IncludeQuestionAnswers As Boolean = True

    Public Property LoadCustomControlValues As Boolean
    Public ReadOnly Property CustomControlValuesToLoad As New List(Of CustomControl)

#End Region

#Region " Methods "

    ''' <summary>
    ''' Names the column on activity rows that links each activity back to its job.
    ''' </summary>
    Public Overrides Function GetActivityWorkflowDescriptor() As BusinessEntityPropertyDescriptor
        Return JobActivity.JobDescriptor
    End Function

    ''' <summary>
    ''' Activities loaded with jobs use the nested options type below, so its filters apply to them.
    ''' </summary>
    Protected Overrides Function GetNewActivityLoadOptions() As ActivityLoadOptions
        Return New AllJobActivitiesLoadOptions()
    End Function

    ''' <summary> Get the primary key column descriptor for the workflow base table.
    ''' </summary>
    Protected Overrides Function GetWorkflowIDDescriptor() As BusinessEntityPropertyDescriptor
        Return OnSiteBusinessEntities.Job.JobIDDescriptor
    End Function

    ''' <summary>
    ''' Returns the name of the Activity Workflow Status table.
    ''' </summary>
    ''' <returns>The table that stores the name of the Activity Workflow Status.</returns>
    Protected Overrides Function GetWorkflowStatusTableName() As String
        Return "WorkflowStatus"
    End Function

    ''' <summary>
    ''' The base table the job query and the linking inserts run over.
    ''' </summary>
    Protected Overrides Function GetWorkflowTableName() As String
        Return "Jobs"
    End Function

    ''' <summary> Get the workflow name column descriptor for the workflow base table.
    ''' </summary>
    Protected Overrides Function WorkflowNameDescriptor() As BusinessEntityPropertyDescriptor
        Return OnSiteBusinessEntities.Job.ContractNoDescriptor
    End Function

    Protected Overrides Function GetAddressDescriptor() As BusinessEntityPropertyDescriptor
        Return OnSiteBusinessEntities.Job.AddressDescriptor
    End Function

    ''' <summary>
    ''' Adds this class's filters on top of the base filters and returns the same builder. Each
    ''' block runs only when its option is set, so a fresh instance adds nothing here. The
    ''' placeholders &lt;PrimaryTableAlias&gt;, &lt;Schema&gt; and &lt;WITH NOLOCK&gt; are not
    ''' replaced in this method and reach the builder as written.
    ''' </summary>
    Protected Overrides Function GetPopulatedQueryBuilder() As LoadOptionsQueryBuilder
        Dim queryBuilder As LoadOptionsQueryBuilder = MyBase.GetPopulatedQueryBuilder

        If Me.Client IsNot Nothing Then
            queryBuilder.AddEqualityFilter(OnSiteBusinessEntities.Job.ClientDescriptor,
                Me.Client.ClientID)
        End If

        ' Filters on the ID of each client in the list against the primary table. An empty list
        ' skips this block.
        If Me.Clients.Any() Then
            queryBuilder.AddIDInCollectionFilter(OnSiteBusinessEntities.Client.ClientIDDescriptor, Me.Clients.Select(Function(c) c.ClientID),
                                         "<PrimaryTableAlias>")
        End If

        ' The region filter is skipped when Regions is Nothing or contains Region.AnyRegion.
        If Me.Regions IsNot Nothing AndAlso Not Region.IsRegionInList(Region.AnyRegion, Me.Regions) Then
            queryBuilder.AddIDInCollectionFilter(Job.RegionDescriptor, Me.Regions.Select(Function(r) r.PrimaryKey),
                                         "<PrimaryTableAlias>")
        End If

        ' filter by last milestone service
        If Me.FilterByLastMilestone Then
            ' Builds an EXISTS test over the job's completed milestones. A derived table takes,
            ' for each job, the highest sequence among its milestone rows of the plain job
            ' activity type that have a completion date. The current job passes only if such a
            ' group exists for it.
            Dim lastMilestoneSb As StringBuilder = New StringBuilder(128)

            ' With no services listed, the test is negated, so a job passes only if it has no
            ' completed milestone at all.
            If Me.LastMilestones.IsNullOrEmpty Then
                lastMilestoneSb.Append("NOT ")
            End If

            lastMilestoneSb.AppendLine("EXISTS(SELECT NULL")
            lastMilestoneSb.AppendLine("       FROM <JobTable> <PrimaryTableAlias>1")
            lastMilestoneSb.AppendLine("            INNER JOIN <JobTable> <PrimaryTableAlias>2 ON <PrimaryTableAlias>1.<JobID> = <PrimaryTableAlias>.<JobID>")
            lastMilestoneSb.AppendLine("            INNER JOIN (SELECT MAX(ja.<ActivitySequence>) AS <ActivitySequence>, ja.<Job>")
            lastMilestoneSb.AppendLine("                        FROM <JobActivityTable> ja")
            lastMilestoneSb.AppendLine("                        WHERE ja.<Milestone> = 1 AND ja.<Type> = <JobActivityType> AND ja.<CompletionDate> IS NOT NULL")

            ' Service IDs are written into the SQL as literals by GetSqlValueAsString. The service
            ' restriction sits in the WHERE before the GROUP BY, so a job matches when any of its
            ' completed milestones uses a listed service.
            If Not Me.LastMilestones.IsNullOrEmpty Then
                lastMilestoneSb.AppendLine("                              AND ja.<ServiceID> IN (<ServiceIDParameters>)")
                lastMilestoneSb.Replace("<ServiceID>", Activity.ServiceDescriptor.DatabaseColumnName)
                lastMilestoneSb.Replace("<ServiceIDParameters>", String.Join(",", Me.LastMilestones.Select(Function(lms) GetSqlValueAsString(lms.PrimaryKey))))
            End If

            lastMilestoneSb.AppendLine("                        GROUP BY ja.JobID) ja")
            lastMilestoneSb.AppendLine("                       ON <PrimaryTableAlias>1.<JobID> = ja.<Job>)")

            ' Every placeholder ends with '>', so shorter names such as <Job> or <Type> never
            ' match inside <JobID> or <JobActivityType>. The order of these Replace calls
            ' therefore does not matter.
            lastMilestoneSb.Replace("<JobTable>", "Jobs")

            lastMilestoneSb.Replace("<JobID>", Job.JobIDDescriptor.DatabaseColumnName)
            lastMilestoneSb.Replace("<ActivitySequence>", Activity.SequenceDescriptor.DatabaseColumnName)
            lastMilestoneSb.Replace("<Job>", JobActivity.JobDescriptor.DatabaseColumnName)
            lastMilestoneSb.Replace("<JobActivityTable>", "JobActivity")
            lastMilestoneSb.Replace("<Milestone>", Activity.MilestoneDescriptor.DatabaseColumnName)
            lastMilestoneSb.Replace("<Type>", JobActivity.JobActivityTypeDescriptor.DatabaseColumnName)
            ' The type comparison uses the integer value of JobActivityTypeEnum.JobActivity, so
            ' variation and defect activities never count as milestones here.
            lastMilestoneSb.Replace("<JobActivityType>", CInt(JobActivity.JobActivityTypeEnum.JobActivity).ToString)
            lastMilestoneSb.Replace("<CompletionDate>", Activity.CompletionDateDescriptor.DatabaseColumnName)

            queryBuilder.AddFilter(lastMilestoneSb.ToString)
        End If

        'filter by next milestone service
        If Me.FilterByNextMilestone Then
            ' Mirrors the last-milestone filter for open milestones: it takes the MIN sequence
            ' among milestone job activities with no completion date. With NextMilestones empty
            ' the test is negated, so only jobs with no open milestone pass. With services listed,
            ' a job passes when any of its open milestones uses one of them.
            Dim nextMilestoneSb As StringBuilder = New StringBuilder(128)

            If Me.NextMilestones.IsNullOrEmpty Then
                nextMilestoneSb.Append("NOT ")
            End If

            nextMilestoneSb.AppendLine("EXISTS(SELECT NULL")
            nextMilestoneSb.AppendLine("       FROM <JobTable> <PrimaryTableAlias>1")
            nextMilestoneSb.AppendLine("            INNER JOIN <JobTable> <PrimaryTableAlias>2 ON <PrimaryTableAlias>1.<JobID> = <PrimaryTableAlias>.<JobID>")
            nextMilestoneSb.AppendLine("            INNER JOIN (SELECT MIN(ja.<ActivitySequence>) AS <ActivitySequence>, ja.<Job>")
            nextMilestoneSb.AppendLine("                        FROM <JobActivityTable> ja")
            nextMilestoneSb.AppendLine("                        WHERE ja.<Milestone> = 1 AND ja.<Type> = <JobActivityType> AND ja.<CompletionDate> IS NULL ")

            If Not Me.NextMilestones.IsNullOrEmpty Then
                nextMilestoneSb.AppendLine("                              AND ja.<ServiceID> IN (<ServiceIDParameters>)")
                nextMilestoneSb.Replace("<ServiceID>", Activity.ServiceDescriptor.DatabaseColumnName)
                nextMilestoneSb.Replace("<ServiceIDParameters>", String.Join(",", Me.NextMilestones.Select(Function(nms) GetSqlValueAsString(nms.PrimaryKey))))
            End If

            nextMilestoneSb.AppendLine("                        GROUP BY ja.JobID) ja")
            nextMilestoneSb.AppendLine("                       ON <PrimaryTableAlias>1.<JobID> = ja.<Job>)")

            nextMilestoneSb.Replace("<JobTable>", "Jobs")

            nextMilestoneSb.Replace("<JobID>", Job.JobIDDescriptor.DatabaseColumnName)
            nextMilestoneSb.Replace("<ActivitySequence>", Activity.SequenceDescriptor.DatabaseColumnName)
            nextMilestoneSb.Replace("<Job>", JobActivity.JobDescriptor.DatabaseColumnName)
            nextMilestoneSb.Replace("<JobActivityTable>", "JobActivity")
            nextMilestoneSb.Replace("<Milestone>", Activity.MilestoneDescriptor.DatabaseColumnName)
            nextMilestoneSb.Replace("<Type>", JobActivity.JobActivityTypeDescriptor.DatabaseColumnName)
            nextMilestoneSb.Replace("<JobActivityType>", CInt(JobActivity.JobActivityTypeEnum.JobActivity).ToString)
            nextMilestoneSb.Replace("<CompletionDate>", Activity.CompletionDateDescriptor.DatabaseColumnName)

            queryBuilder.AddFilter(nextMilestoneSb.ToString)
        End If

        ' Added only when the linked client options built their filter table. Each job's client
        ' column must then appear in that table's client ID column.
        If Me.ClientLoadOptions.WasFilterTableCreated Then
            queryBuilder.AddExistsInTableFilter(
                Me.ClientLoadOptions.FilterTableName,
                OnSiteBusinessEntities.Job.ClientDescriptor,
                OnSiteBusinessEntities.Client.ClientIDDescriptor)
        End If

        ' Custom field filters are joined on the job ID column against the JobCustomControlValue
        ' table.
        If Me.CustomFieldValues.Any() Then
            AddCustomFieldsFilter(queryBuilder, Me.CustomFieldValues, "<PrimaryTableAlias>",
                                  OnSiteBusinessEntities.Job.JobIDDescriptor.DatabaseColumnName,
                                  "JobCustomControlValue")
        End If

        ' filter by requested job IDs
        If Me.JobIDs.Any() Then
            ' Restricts the base query to the requested IDs. Master and sub jobs added later by
            ' OnFilterTableCreated are not bound by this filter.
            queryBuilder.AddIDInCollectionFilter(Job.JobIDDescriptor, Me.JobIDs, "<PrimaryTableAlias>")
        End If

        If Me.OnlyLoadOnHold Then
            queryBuilder.AddIsNotNullFilter(OnSiteBusinessEntities.Job.HoldStartDateDescrpitor)
        End If

        If Me.OnlyLoadJobsWithInspections Then
            queryBuilder.AddExistsInTableFilter("Inspection",
                OnSiteBusinessEntities.Job.JobIDDescriptor,
                OnSiteBusinessEntities.Inspections.Inspection.JobDescriptor)
        End If

        If Not Me.Regions.IsNullOrEmpty AndAlso Not Region.IsRegionInList(Region.AnyRegion, Me.Regions) Then
            queryBuilder.AddIDInCollectionFilter(Job.RegionDescriptor, Me.Regions.Select(Function(r) r.PrimaryKey),
                                         "<PrimaryTableAlias>")
        End If

        ' Keeps jobs that have a ClientJobEnquiry row matching both the job ID and this client's
        ' ID. The ID is passed to AddExistsInTableFilter as a value.
        If Me.ClientJobInquirer IsNot Nothing Then
            queryBuilder.AddExistsInTableFilter("ClientJobEnquiry",
                                                OnSiteBusinessEntities.Job.JobIDDescriptor,
                                                ClientJobEnquiry.JobIDDescriptor,
                                                OnSiteBusinessEntities.ClientJobEnquiry.ClientIDDescriptor, Me.ClientJobInquirer.ClientID)
        End If
        ' Keeps jobs that have a PersonJobEnquiry row matching both the job ID and this person's
        ' ID.
        If Me.PersonJobInquirer IsNot Nothing Then
            queryBuilder.AddExistsInTableFilter("PersonJobEnquiry",
                                               OnSiteBusinessEntities.Job.JobIDDescriptor,
                                               PersonJobEnquiry.JobIDDescriptor,
                                               OnSiteBusinessEntities.PersonJobEnquiry.PersonIDDescriptor, Me.PersonJobInquirer.PersonID)
        End If


        ' Each selected relationship kind becomes one SQL condition, and all of them are joined
        ' with OR inside one parenthesised filter. A job passes if it fits any one of them.
        If Me.RelationshipToMasterJob.Any() Then
            Dim relationshipFilters As New List(Of StringBuilder)

            ' Except removes both constants and also collapses duplicate entries under the type's
            ' equality, so each remaining relationship becomes exactly one parameter.
            Dim otherSubJobs = Me.RelationshipToMasterJob.Except(
                    {SubJobRelationship.AbsoluteMasterJobConstant, SubJobRelationship.StandardJobsConstant})

            If otherSubJobs.Any() Then
                Dim subJobRelationshipSb As New StringBuilder(128)

                ' A job passes when its master job's relationship column holds one of the
                ' remaining values. Jobs without a master never match, because their master column
                ' is NULL and the equality fails.
                subJobRelationshipSb.AppendLine("EXISTS (SELECT NULL")
                subJobRelationshipSb.AppendLine("        FROM <Schema>.<JobsTable> <WITH NOLOCK>")
                subJobRelationshipSb.AppendLine("        WHERE <PrimaryTableAlias>.<MasterJobID> = <JobsTable>.<JobID> AND")
                subJobRelationshipSb.AppendLine("              <JobsTable>.<SubJobRelationship> IN (<Parameters>))")

                subJobRelationshipSb.Replace("<JobsTable>", "Jobs")

                subJobRelationshipSb.Replace("<MasterJobID>", OnSiteBusinessEntities.Job.MasterJobDescriptor.DatabaseColumnName)
                subJobRelationshipSb.Replace("<JobID>", OnSiteBusinessEntities.Job.JobIDDescriptor.DatabaseColumnName)
                subJobRelationshipSb.Replace("<SubJobRelationship>", OnSiteBusinessEntities.Job.SubJobRelationshipDescriptor.DatabaseColumnName)

                ' Select is lazy, so AddSqlParameter runs while String.Join enumerates on the next
                ' line, once per value. Enumerating otherSubJobRelationships a second time would
                ' add a second set of parameters.
                Dim otherSubJobRelationships = otherSubJobs.Select(Function(m) queryBuilder.AddSqlParameter(m.PrimaryKey))
                subJobRelationshipSb.Replace("<Parameters>", String.Join(",", otherSubJobRelationships.Select(Function(p) p.ParameterName)))

                relationshipFilters.Add(subJobRelationshipSb)
            End If

            ' Selects top-level masters: jobs that are the master of at least one other job and
            ' have no master themselves.
            If Me.RelationshipToMasterJob.Contains(SubJobRelationship.AbsoluteMasterJobConstant) Then
                Dim absoluteSubJobSb As New StringBuilder(128)

                absoluteSubJobSb.AppendLine("EXISTS (SELECT NULL")
                absoluteSubJobSb.AppendLine("        FROM <Schema>.<JobsTable> <WITH NOLOCK>")
                absoluteSubJobSb.AppendLine("        WHERE <PrimaryTableAlias>.<JobID> = <JobsTable>.<MasterJobID>")
                ' The trailing AND sits outside the EXISTS. AND binds tighter than the OR used to
                ' join the alternatives, so this pair stays together in the combined filter.
                absoluteSubJobSb.AppendLine(") AND <PrimaryTableAlias>.<MasterJobID> IS NULL")

                absoluteSubJobSb.Replace("<JobsTable>", "Jobs")

                absoluteSubJobSb.Replace("<MasterJobID>", OnSiteBusinessEntities.Job.MasterJobDescriptor.DatabaseColumnName)
                absoluteSubJobSb.Replace("<JobID>", OnSiteBusinessEntities.Job.JobIDDescriptor.DatabaseColumnName)
                absoluteSubJobSb.Replace("<SubJobRelationship>", OnSiteBusinessEntities.Job.SubJobRelationshipDescriptor.DatabaseColumnName)

                relationshipFilters.Add(absoluteSubJobSb)
            End If

            ' Selects standalone jobs: jobs that no other job names as its master and that have no
            ' master themselves.
            If Me.RelationshipToMasterJob.Contains(SubJobRelationship.StandardJobsConstant) Then
                Dim standardSubJobs As New StringBuilder(128)

                standardSubJobs.AppendLine("NOT EXISTS(SELECT NULL")
                standardSubJobs.AppendLine("           FROM <Schema>.<JobsTable> <WITH NOLOCK>")
                standardSubJobs.AppendLine("           WHERE <PrimaryTableAlias>.<JobID> = <JobsTable>.<MasterJobID>")
                standardSubJobs.AppendLine(") AND <PrimaryTableAlias>.<MasterJobID> IS NULL")

                standardSubJobs.Replace("<JobsTable>", "Jobs")

                standardSubJobs.Replace("<MasterJobID>", OnSiteBusinessEntities.Job.MasterJobDescriptor.DatabaseColumnName)
                standardSubJobs.Replace("<JobID>", OnSiteBusinessEntities.Job.JobIDDescriptor.DatabaseColumnName)
                standardSubJobs.Replace("<SubJobRelationship>", OnSiteBusinessEntities.Job.SubJobRelationshipDescriptor.DatabaseColumnName)

                relationshipFilters.Add(standardSubJobs)
            End If

            ' For example, selecting both constants gives '(EXISTS(...) AND master IS NULL OR NOT
            ' EXISTS(...) AND master IS NULL)'. That keeps every top-level job, whether or not it
            ' has sub jobs.
            queryBuilder.AddFilter("(" & String.Join(" OR ", relationshipFilters) & ")")
        End If

        ' When the linked variation options built a filter table, a job passes only if some row in
        ' that table names it as the parent job.
        If Me.JobVariationLoadOptions.WasFilterTableCreated Then
            queryBuilder.AddExistsInTableFilter(Me.JobVariationLoadOptions.FilterTableName,
                OnSiteBusinessEntities.Job.JobIDDescriptor,
                OnSiteBusinessEntities.JobVariation.ParentJobDescriptor)
        End If

        ' Keeps jobs that own at least one job activity whose activity ID appears in the defect
        ' options' filter table. The activity table's job column links each activity back to the
        ' outer job.
        If Me.DefectActivityLoadOptions.WasFilterTableCreated Then

            Dim defectExistsSb As New StringBuilder(128)
            defectExistsSb.Append("EXISTS (SELECT NULL FROM <Schema>.<DefectActivityTable> da <WITH NOLOCK> ")
            defectExistsSb.Append("INNER JOIN <DefectActivityFilterTable> daf ON da.<ActivityID> = daf.<ActivityID> ")
            defectExistsSb.Append("WHERE <PrimaryTableAlias>.<JobID> = da.<Job>)")

            defectExistsSb.Replace("<DefectActivityTable>", "JobActivity")
            defectExistsSb.Replace("<DefectActivityFilterTable>", Me.DefectActivityLoadOptions.FilterTableName)
            defectExistsSb.Replace("<ActivityID>", OnSiteBusinessEntities.Activity.ActivityIDDescriptor.DatabaseColumnName)

            defectExistsSb.Replace("<JobID>", OnSiteBusinessEntities.Job.JobIDDescriptor.DatabaseColumnName)
            defectExistsSb.Replace("<Job>", JobActivity.JobDescriptor.DatabaseColumnName)

            queryBuilder.AddFilter(defectExistsSb.ToString)

        End If

        Return queryBuilder
    End Function

    ''' <summary>
    ''' Runs after the base class has filled the filter table. The base step runs first, then master
    ''' jobs are added, then sub jobs. The sub job step reads the table after the master step has
    ''' written to it, so jobs under any added master are pulled in too, and siblings of the
    ''' original jobs end up in the table.
    ''' </summary>
    Protected Overrides Sub OnFilterTableCreated(sqlConn As SqlConnection, Optional sqlTrans As SqlTransaction = Nothing)
        MyBase.OnFilterTableCreated(sqlConn, sqlTrans)

        ' Insert the master jobs of the jobs in the filter table (if applicable).
        If Me.LinkMasterJobs Then
            ' if the master job (parent job) of a job is not in the filter table
            ' then we add it to the table
            ' also check if the parent's parent job
            Dim sb As New StringBuilder(128)
            ' The recursive CTE climbs the master chain. Example: C is in the table, C's master is
            ' B and B's master is A. The anchor gives (C,B), recursion gives (B,A) and then
            ' (A,NULL), and recursion stops because no row joins on NULL. The insert skips C,
            ' which is already present, and adds B and A once each because of DISTINCT.
            sb.AppendLine("WITH cte_AllMasterJobs AS")
            sb.AppendLine("(")
            sb.AppendLine("    SELECT j.<JobID>, j.<MasterJobID>")
            sb.AppendLine("    FROM <JobTable> j <WITH NOLOCK>")
            sb.AppendLine("         INNER JOIN <FilterTable> fj ON j.<JobID> = fj.<JobID>")
            sb.AppendLine("    WHERE j.<MasterJobID> IS NOT NULL")

            sb.AppendLine("    UNION ALL")

            sb.AppendLine("    SELECT j.<JobID>, j.<MasterJobID>")
            sb.AppendLine("    FROM <JobTable> j <WITH NOLOCK>")
            sb.AppendLine("         INNER JOIN cte_AllMasterJobs amj ON j.<JobID> = amj.<MasterJobID>")
            sb.AppendLine(")")

            ' The INSERT lists no columns, so it relies on the filter table having a job ID column
            ' followed by exactly one other column, which receives the IncludeMasterSub value.
            sb.AppendLine("INSERT <FilterTable> ")
            sb.AppendLine("SELECT DISTINCT mj.<JobID>, <IncludeMasterSub>")
            sb.AppendLine("FROM   cte_AllMasterJobs mj LEFT OUTER JOIN <FilterTable> AS fj ON mj.<JobID> = fj.<JobID>")

            sb.AppendLine("WHERE  fj.<JobID> IS NULL")

            sb.Replace("<JobTable>", "Jobs")
            ' WITH (NOLOCK) is written only when the base class's WithNoLock is set. Otherwise the
            ' placeholder is replaced with an empty string.
            sb.Replace("<WITH NOLOCK>", If(MyBase.WithNoLock, "WITH (NOLOCK)", String.Empty))
            sb.Replace("<FilterTable>", MyBase.FilterTableName)
            sb.Replace("<MasterJobID>", OnSiteBusinessEntities.Job.MasterJobDescriptor.DatabaseColumnName)

            sb.Replace("<JobDatabaseTable>", "Jobs")
            sb.Replace("<JobID>", OnSiteBusinessEntities.Job.JobIDDescriptor.DatabaseColumnName)
            sb.Replace("<IncludeMasterSub>", If(Me.IncludeAllMasterSubJobs, "1", "0"))

            ' Runs on the connection passed in, and on its transaction when one is given, so the
            ' inserts share the transaction in which the filter table was filled.
            Using cmd As New SqlCommand(sb.ToString, sqlConn, sqlTrans)
                cmd.ExecuteNonQuery()
            End Using
        End If

        If Me.LinkSubJobs Then
            Dim sb As New StringBuilder(128)
            ' This CTE walks downward: the anchor takes jobs whose master is in the filter table,
            ' and recursion takes their sub jobs in turn. Example: A is in the table, B's master
            ' is A and C's master is B. The anchor gives (B,A), recursion gives (C,B), and B and C
            ' are inserted if they are missing.
            sb.AppendLine("WITH cte_AllSubJobs AS")
            sb.AppendLine("(")
            sb.AppendLine("    SELECT j.<JobID>, j.<MasterJobID>")
            sb.AppendLine("    FROM <JobTable> j <WITH NOLOCK>")
            sb.AppendLine("         INNER JOIN <FilterTable> fj ON j.<MasterJobID> = fj.JobID")

            sb.AppendLine("    UNION ALL")

            sb.AppendLine("    SELECT j.<JobID>, j.<MasterJobID>")
            sb.AppendLine("    FROM <JobTable> j <WITH NOLOCK>")
            sb.AppendLine("         INNER JOIN cte_AllSubJobs sj ON j.<MasterJobID> = sj.<JobID>")
            sb.AppendLine(")")

            'Please note:  the second part of the insert is using the jobs relationship to the master job.  
            'We could do an exists within exists/Job table but might be a little less performing

            sb.AppendLine("INSERT <FilterTable> ")
            ' The LEFT JOIN with the IS NULL test filters out rows already in the table, including
            ' those the master step has just added. DISTINCT keeps a job that is reached more than
            ' once from being inserted twice.
            sb.AppendLine("SELECT DISTINCT sj.<JobID>, <IncludeMasterSub>")
            sb.AppendLine("FROM   cte_AllSubJobs AS sj LEFT OUTER JOIN <FilterTable> AS fj ON sj.<JobID> = fj.<JobID>")

            sb.AppendLine("WHERE  fj.<JobID> IS NULL")

            sb.Replace("<JobTable>", "Jobs")
            sb.Replace("<WITH NOLOCK>", If(MyBase.WithNoLock, "WITH (NOLOCK)", String.Empty))
            sb.Replace("<FilterTable>", MyBase.FilterTableName)
            sb.Replace("<MasterJobID>", OnSiteBusinessEntities.Job.MasterJobDescriptor.DatabaseColumnName)

            sb.Replace("<JobDatabaseTable>", "Jobs")
            sb.Replace("<JobID>", OnSiteBusinessEntities.Job.JobIDDescriptor.DatabaseColumnName)
            sb.Replace("<IncludeMasterSub>", If(Me.IncludeAllMasterSubJobs, "1", "0"))

            Using cmd As New SqlCommand(sb.ToString, sqlConn, sqlTrans)
                cmd.ExecuteNonQuery()
            End Using
        End If

    End Sub

    ''' <summary>
    ''' Adds the three linked options to the base list. Union drops any entry already present,
    ''' judged by equality.
    ''' </summary>
    Protected Overrides Function GetLinkedLoadOptions() As IEnumerable(Of BusinessEntityLoadOptions)
        Return MyBase.GetLinkedLoadOptions.
            Union(New BusinessEntityLoadOptions() {
                Me.ClientLoadOptions,
                Me.JobVariationLoadOptions,
                Me.DefectActivityLoadOptions
            })
    End Function

    ''' <summary>
    ''' Override this to indicate wether or not the filter table must be created even when there are no filtering options specified.
    ''' </summary>
    Protected Overrides Function ForceFilterTableCreation() As Boolean
        ' Returning True creates the filter table, and so runs the master and sub job linking,
        ' even for an instance with no filters set.
        Return True
    End Function

#End Region

    ''' <summary>
    ''' Activity options for the activities loaded with jobs, created through
    ''' GetNewActivityLoadOptions. Its filters work on JobActivity rows, with the job column as the
    ''' link to the workflow.
    ''' </summary>
    Public Class AllJobActivitiesLoadOptions
        Inherits ActivityLoadOptions

#Region " Properties "

        Private _OnlyRetrieveActiveActivities As Boolean
        ''' <summary>
        ''' When True, activities with a completion date are dropped. Open activities tied to a
        ''' variation remain only when that variation's approval state maps to a Code row with
        ''' Boolean1 = 1.
        ''' </summary>
        Public Property OnlyRetrieveActiveActivities() As Boolean
            Get
                Return Me._OnlyRetrieveActiveActivities
            End Get
            Set(value As Boolean)
                Me._OnlyRetrieveActiveActivities = value
            End Set
        End Property

        Private _HasDefectActivities As Boolean
        ''' <summary>
        ''' Each of the three Has flags allows one activity type. When all three are False, no type
        ''' filter is added.
        ''' </summary>
        Public Property HasDefectActivities() As Boolean
            Get
                Return Me._HasDefectActivities
            End Get
            Set(value As Boolean)
                Me._HasDefectActivities = value
            End Set
        End Property

        Private _HasVariationActivities As Boolean
        Public Property HasVariationActivities() As Boolean
            Get
                Return Me._HasVariationActivities
            End Get
            Set(ByVal value As Boolean)
                Me._HasVariationActivities = value
            End Set
        End Property

        Private _HasJobActivities As Boolean
        Public Property HasJobActivities() As Boolean
            Get
                Return Me._HasJobActivities
            End Get
            Set(ByVal value As Boolean)
                Me._HasJobActivities = value
            End Set
        End Property

#End Region

#Region " Methods "

        Public Overrides Function GetActivityTableName() As String
            Return "JobActivity"
        End Function

        Public Overrides Function GetActivityWorkflowDescriptor() As BusinessEntityPropertyDescriptor
            Return JobActivity.JobDescriptor
        End Function

        Protected Overrides Function GetPredecessorTableName() As String
            Return "JobActivityPredecessor"
        End Function

        Protected Overrides Function GetServiceWorkflowStatusDescriptor() As BusinessEntityPropertyDescriptor
            Return Service.WorkflowStatusDescriptor
        End Function

        Protected Overrides Function GetServiceWorkflowStatusTableName() As String
            Return "WorkflowStatus"
        End Function

        ''' <summary>
        ''' Adds the activity filters below to the base filters and returns the same builder.
        ''' </summary>
        Protected Overrides Function GetPopulatedQueryBuilder() As LoadOptionsQueryBuilder
            Dim queryBuilder As LoadOptionsQueryBuilder = MyBase.GetPopulatedQueryBuilder

            'Retrieve all activities that are not completed, or for completed activities, the active JobVariation Activity
            If Me.OnlyRetrieveActiveActivities Then
                'create an OR filter
                Dim orFilterSb As New StringBuilder(128)
                ' Both alternatives require the activity to be incomplete. Rows with no variation
                ' pass, and rows tied to a variation pass only when a Code row in the variation's
                ' approval domain, with CodeNumber equal to its approval state, has Boolean1 = 1.
                orFilterSb.AppendLine("<PrimaryTableAlias>.<CompletionDate> IS NULL AND ")
                orFilterSb.AppendLine("(<PrimaryTableAlias>.<JobVariationActivityVariationID> IS NULL OR")
                orFilterSb.AppendLine(" EXISTS(SELECT NULL")
                orFilterSb.AppendLine("        FROM <JobVariationTable> as jv ")
                orFilterSb.AppendLine("             INNER JOIN <CodeTable> as c ON jv.<JobVariationApprovalState> = c.CodeNumber AND")
                orFilterSb.AppendLine("                                            jv.VariationApprovalDomain = c.<CodeDomain>")
                orFilterSb.AppendLine("        WHERE c.Boolean1 = 1 AND ")
                orFilterSb.AppendLine("              <PrimaryTableAlias>.<JobVariationActivityVariationID> = jv.<JobVariationVariationId>))")

                orFilterSb.Replace("<CompletionDate>", Activity.CompletionDateDescriptor.DatabaseColumnName)
                orFilterSb.Replace("<JobVariationActivityVariationID>", JobVariationActivity.VariationDescriptor.DatabaseColumnName)
                orFilterSb.Replace("<JobVariationTable>", "JobVariation")
                orFilterSb.Replace("<JobVariationVariationId>", JobVariation.VariationIdDescriptor.DatabaseColumnName)
                orFilterSb.Replace("<CodeTable>", "Code")
                orFilterSb.Replace("<CodeDomain>", Code.DomainDescriptor.DatabaseColumnName)
                orFilterSb.Replace("<JobVariationApprovalState>", JobVariation.ApprovalStateDescriptor.DatabaseColumnName)


                queryBuilder.AddFilter(orFilterSb.ToString)
            End If

            ' The VB Or evaluates all three flags. If any one of them is True, a type filter is
            ' added.
            If Me.HasDefectActivities Or Me.HasJobActivities Or Me.HasVariationActivities Then
                'Created lists of filter string builder
                Dim filterSbList As New List(Of StringBuilder)

                If Me.HasVariationActivities Then
                    Dim stringBuilder As New StringBuilder(64)

                    'add activity type = variationactivity filter
                    stringBuilder.Append("<ActivityType> = <VariationParameter>")

                    'replace the Activity type
                    stringBuilder.Replace("<ActivityType>", JobActivity.JobActivityTypeDescriptor.DatabaseColumnName)

                    'replace the activity type value for variation activity
                    stringBuilder.Replace("<VariationParameter>", queryBuilder.AddSqlParameter(JobActivity.JobActivityTypeEnum.JobVariationActivity).ParameterName)
                    filterSbList.Add(stringBuilder)
                End If

                If Me.HasDefectActivities Then
                    Dim stringBuilder As New StringBuilder(64)

                    'add activity type = defectactivity filter
                    stringBuilder.Append("<ActivityType> = <VariationParameter>")

                    'replace the Activity type
                    stringBuilder.Replace("<ActivityType>", JobActivity.JobActivityTypeDescriptor.DatabaseColumnName)

                    'replace the activity type value for defect activity
                    stringBuilder.Replace("<VariationParameter>", queryBuilder.AddSqlParameter(JobActivity.JobActivityTypeEnum.DefectActivity).ParameterName)
                    filterSbList.Add(stringBuilder)
                End If

                If Me.HasJobActivities Then
                    Dim stringBuilder As New StringBuilder(64)

                    'add activity type = jobactivity filter
                    stringBuilder.Append("<ActivityType> = <VariationParameter>")

                    'replace the Activity type
                    stringBuilder.Replace("<ActivityType>", JobActivity.JobActivityTypeDescriptor.DatabaseColumnName)

                    'replace the activity type value for job activity
                    stringBuilder.Replace("<VariationParameter>", queryBuilder.AddSqlParameter(JobActivity.JobActivityTypeEnum.JobActivity).ParameterName)
                    filterSbList.Add(stringBuilder)
                End If

                ' Example: with HasDefectActivities and HasJobActivities set, the filter is '(type
                ' = @p1 OR type = @p2)'. The defect part comes before the job part, and a
                ' variation part would come first of all.
                queryBuilder.AddFilter("(" & String.Join(" OR ", filterSbList) & ")")
            End If

            Return queryBuilder
        End Function

        ''' <summary>
        ''' Answers True to the base class whenever it filters by service type.
        ''' </summary>
        Protected Overrides Function WhenFilteringServiceTypeSupportDefectType() As Boolean
            Return True
        End Function

#End Region

    End Class

End Class
