Option Strict On
Option Explicit On

Imports FenvoRix.Foundation
Imports FenvoRix.Foundation.Serialisation
Imports System.Data.SqlClient
Imports System.Collections.ObjectModel
Imports System.ComponentModel
Imports System.Threading
Imports System.Diagnostics.CodeAnalysis
Imports orm = FenvoRix.Foundation.OnSiteData.DataAccess
Imports FenvoRix.Foundation.DataAccess


Partial Public Class Job
    Inherits ProductionWorkflow(Of JobActivity)

#Region "Reforecasting"

    Protected Overrides Sub OnReforecastActivitiesComplete(ByVal sender As Object, ByVal e As EventArgs)

        ' DO NOT change the order of execution here!
        '
        ReCalculateJobDatabuildOrderDeliveryDates()
        ' The base handler runs only after the order delivery dates are recalculated. The
        ' notifications below come after both steps, so bound views refresh against finished
        ' values.
        MyBase.OnReforecastActivitiesComplete(sender, e)
        '
        OnPropertyChanged(MaximumActivityCompletionDateDescriptor)
        OnPropertyChanged(MaximumActivityForecastedCompletionDateDescriptor)
        OnPropertyChanged(MaximumActivityPreferredCompletionDateDescriptor)
        OnPropertyChanged(MaximumBaselineActivityForecastedCompletionDateDescriptor)
        OnPropertyChanged(MaximumBaselineActivityPreferredCompletionDateDescriptor)
        OnPropertyChanged(ForecastRelativeToBaselineInWorkDaysDescriptor)
        OnPropertyChanged(PreferredRelativeToBaselineInWorkDaysDescriptor)
        OnPropertyChanged(PreferredRelativeToContractInCalendarDaysDescriptor)
        OnPropertyChanged(OnTimeDescriptor)
        OnPropertyChanged(ContractProgressStateDescriptor)

    End Sub
#End Region

#Region "Defect Activties"

    ''' <summary>
    ''' Reforecasts just the defect activities of the job.
    ''' </summary>
    Public Sub ReforecastDefectActivities()
        m_DefectActivities.Reforecast()
    End Sub

    Protected Overridable Sub m_DefectActivities_ReforecastCompleted(ByVal sender As Object, ByVal e As EventArgs) Handles m_DefectActivities.ReforecastCompleted

        ' This job is raised as the sender rather than the defect collection, so subscribers
        ' receive the Job.
        RaiseEvent ReforecastDefectActivitiesComplete(Me, e)

    End Sub

    Private Sub m_DefectActivities_ReforecastStarting(ByVal sender As Object, ByVal e As CancelEventArgs) Handles m_DefectActivities.ReforecastStarting

        ' Cancel reforecast activities if we are loading.
        If IsLoading Then
            ' While the job is loading, the activities are not yet complete, so a defect
            ' reforecast would work on partial data.
            e.Cancel = True
        End If

    End Sub
#End Region

#Region "Sub Job Functions"
    <MethodPermissionToken(Foundation.PermissionCodeEnum.Write)>
    Public Sub AddExistingJobAsSubJob(ByVal existingJob As Job)

        ' Check the existing Job can become a sub-job
        If existingJob.IsSubJob Then Throw New ArgumentException("Existing Job must not be a Sub-Job. Call ""MoveExistingSubJob"" instead.", "existingJob")

        ' Is existingJob a sub-job of this job or a sub-job of a sub-job etc?
        If IsInSubJobHierarchy(existingJob, Me) Then Throw New ArgumentException("Parameter ""existingJob"" will create a circular reference if moved.", "existingJob")

        ' Add the existing Job as a sub-job
        AddSubJob(existingJob)

    End Sub

    ''' <summary>
    ''' Initialises and adds a new sub-job to this job.
    ''' </summary>
    ''' <param name="newSubJob">The new sub-job to add.</param>
    ''' <remarks>Recursion is utilised when deciding contract numbers for the sub-job and all its sub-jobs.</remarks>
    <MethodPermissionToken(Foundation.PermissionCodeEnum.Create)>
    Public Sub AddNewSubJob(ByVal newSubJob As Job)

        ' Set some important properties on the sub-job before adding it
        newSubJob.WorkflowCalendar.ParentCalendar = GetWorkflowCalendar_WithExceptionCalendars()
        ' The sub-job takes this job's region, client and start date before AddSubJob runs.
        newSubJob.Region = Me.Region
        newSubJob.Client = Me.Client
        newSubJob.StartDate = StartDate

        ' Copy the address before adding it
        Address.Copy(Me.Address, newSubJob.Address)

        ' Copy custom controls as well
        ' There could be other properties that need to be copied, so be careful about not overwriting important things!
        newSubJob.CustomControlValues.AddRange( _
            From ccv As CustomControlValue _
            In CustomControlValues _
            Where ccv.CustomControl.CopyToNewSubJob _
            Select New CustomControlValue(ccv.CustomControl, newSubJob) With {.Value = ccv.Value})

        ' Add the sub-job
        ' NOTE: This must be here and after the copy, becuase calling "AddSubJob" looks for a ContractNo, and if it isnt included then a new one gets generated.
        AddSubJob(newSubJob)


    End Sub

    ' Moves the subJobToMove job from its current Master Job to this Job.
    Public Sub MoveExistingSubJob(ByVal subJobToMove As Job)

        If subJobToMove.IsSubJob = False Then Throw New ArgumentException("subJobToMove must have a Master Job. Call ""AddExistingJobAsSubJob"" or ""AddNewSubJob"" where appropriate.", "subJobToMove")
        ' This is true when subJobToMove is an ancestor of this job, because placing it underneath
        ' would form a loop.
        If IsMasterJobInRelationship(subJobToMove) Then Throw New ArgumentException("Parameter ""subJobToMove"" will create a circular reference if moved.", "subJobToMove")

        ' Remove it from the source Master Job that owns it
        subJobToMove.MasterJob.InnerSubJobs.Remove(subJobToMove)

        ' Because we are moving the sub-job to a new master job, it needs to remove all links across workflows
        ' Before adding the sub-job, disassociate it from other job's activities because they want never see it again!
        For Each acrossWorkflowSource In subJobToMove.Activities.SelectMany(Function(x) x.Predecessors).Where(Function(x) x.DoesLinkGoAcrossWorkflows).ToList

            ' ToList takes a snapshot first, so disassociating a link cannot change the sequence
            ' being enumerated.
            acrossWorkflowSource.DisassociateSourceToDestination()

        Next
        ' The successor side is handled as well, so that cross-workflow links are dropped in both
        ' directions.
        For Each acrossWorkflowDestination In subJobToMove.Activities.SelectMany(Function(x) x.Successors).Where(Function(x) x.DoesLinkGoAcrossWorkflows).ToList

            acrossWorkflowDestination.DisassociateSourceToDestination()

        Next

        ' Take a new sub-job number if the number is already used under this master
        If InnerSubJobs.Any(Function(j) j.m_SubJobNumber.Equals(subJobToMove.m_SubJobNumber)) Then subJobToMove.m_SubJobNumber = Nothing

        ' Add the sub-job
        AddSubJob(subJobToMove)


    End Sub

    ' Starts a recursion process to add the ContractNo of each SubJob from root to leaf
    ' ie. if the Contract No of the first Master job is 123, then the first sub-job's Contract No will become 123-3,
    ' and its sub-job will become 123-3-1 etc.
    Public Sub AddSubJobFromDatabase(ByVal subJob As Job)

#Region "SimultanousExecutionPreventer"
        ' A Static local in an instance method exists once per Job. The guard is therefore shared
        ' by all calls on this master, and it is released when the Using block ends, including on
        ' an exception.
        Static sep As New SimultanousExecutionPreventer
        Using sep.ContinueWorkWhenOtherThreadsCompleted(Thread.CurrentThread.ManagedThreadId)
#End Region

            ' Add the sub-job
            AddSubJob(subJob)

#Region "Using"
        End Using
#End Region

    End Sub

    <MethodPermissionToken(Foundation.PermissionCodeEnum.Create)>
    <MethodPermissionToken(Foundation.PermissionCodeEnum.Write)>
    Private Sub AddSubJob(ByVal newSubJob As Job)

        ' A number that is already set, such as one loaded from the database, is kept. The next
        ' number is taken before the add, so the new job is not counted in the maximum.
        If newSubJob.m_SubJobNumber Is Nothing Then newSubJob.m_SubJobNumber = GetNextSubJobNumber()

        ' Add it to the sub-job collection and set the master job
        InnerSubJobs.Add(newSubJob)
        ' The master must be set before the loop below, which builds each contract number from
        ' currentJob.MasterJob.
        newSubJob.m_MasterJob = Me

        ' Take care of the contract number, 
        ' and then the contract numbers of all the sub-jobs below it in the recursion - but only if either:
        '  - automatic generation of contract numbers is enforced or,
        '  - Contract number has not been supplied by a 3rd party application
        ' ie. if the Contract No of the first Master job is 123, then the first sub-job's Contract No will become 123-3,
        ' and its sub-job will become 123-3-1 etc.
        '
        ' NOTE: We can't just check it has a contract no - it needs to be recursive too! think of use cases!
        ' NOTE: at the moment i say we check on a new sub job being added - the ECM load is done seperately with all the sub job relationship classes first, and then all the sub job entities.
        '
        If Options.IsAutomaticSubJobContractNoGenerationEnforced Or String.IsNullOrEmpty(newSubJob.ContractNo) Then

            ' This is a breadth-first walk, so a master's contract number is always set before any
            ' of its sub-jobs read it. The condition above is only tested on the added job, and
            ' once it passes, every descendant is renumbered, even those that already had a
            ' number.
            Dim jobsToProcess = New Queue(Of Job)
            jobsToProcess.Enqueue(newSubJob)

            While jobsToProcess.Any

                Dim currentJob = jobsToProcess.Dequeue

                currentJob.ContractNo = GenerateSubJobContractNumber(currentJob.SubJobNumber, currentJob.MasterJob)

                ' ToList takes a snapshot, so the queue is filled from a fixed copy of the
                ' sub-jobs.
                currentJob.SubJobs.ToList.ForEach(Sub(sj) jobsToProcess.Enqueue(sj))
            End While
        End If


        ' If we are not loading the sub-job from the database, but instead we are
        ' adding the sub-job to a master job already loaded from the database, then we have to take care of the relationship object
        If Options.SynchronisedWithSapEcmZaldatecGateway AndAlso (m_SubJobRelationship Is Nothing And m_SubJobRelationshipID Is Nothing) Then

            ' Just load one... because they should all have the same data in this case
            Using cn As SqlConnection = Connectivity.GetSqlConnection()

                cn.Open()

                ' Only this job's relationship is checked, not the sub-job's. First throws if Load
                ' returns no rows.
                SubJobRelationship = SubJobRelationship.Load(cn, Nothing).First

            End Using 'using sqlconn

        End If

        ' need to let grid know
        newSubJob.OnPropertyChanged(Job.MasterJobDescriptor)
        ' Notifications are raised only after the number and the master are both set, so the grid
        ' reads the final values.
        newSubJob.OnPropertyChanged(Job.SubJobNumberDescriptor)

    End Sub

    Public Shared Function GetAbsoluteMasterJob(ByVal job As Job) As Job
        ' This walks up through the MasterJob links until it reaches a job without a master.
        If job.IsSubJob Then Return GetAbsoluteMasterJob(job.MasterJob)
        Return job
    End Function

    ''' <summary>
    ''' Returns all the jobs in a Master-SubJob tree. So the top level Master job, plus all sub job recursively underneath.
    ''' </summary>
    ''' <param name="job">Any job within a Master-SubJob tree that you want to flatten.</param>
    ''' <returns>All the jobs from a Master-SubJob tree.</returns>
    Public Shared Function FlattenMasterSubJobTree(ByVal job As Job) As IEnumerable(Of Job)

        ' Get the master job
        Dim masterJob = GetAbsoluteMasterJob(job)

        ' Include it as the first item, but chuck the rest of it's sub-jobs in
        Return {masterJob}.Union(GetAllSubJobs(masterJob))

    End Function

    ''' <summary>
    ''' Returns all the sub jobs of a given job. If the given job itself has no subjobs - the collection will be empty.
    ''' Recursion occurs of all the sub-jobs.
    ''' </summary>
    ''' <param name="job">Job entity to find all sub-jobs for.</param>
    Public Shared Function GetAllSubJobs(ByVal job As Job) As IEnumerable(Of Job)

        ' Union drops repeats, and the result lists direct sub-jobs first and then deeper ones.
        ' The query is deferred, so it reflects the tree at the time it is enumerated. A job with
        ' no sub-jobs gives an empty sequence.
        Return job.SubJobs.Union(
            job.SubJobs.SelectMany(Function(sj) GetAllSubJobs(sj)))

    End Function

    ''' <summary>
    ''' Gets all the Parent master jobs for a given job, the direct parent, and then the next parent
    ''' up the chain and all the way up to the top.
    ''' </summary>
    Public Shared Function GetAllParentMasterJobs(ByVal job As Job) As IEnumerable(Of Job)

        If job.MasterJob Is Nothing Then Return Enumerable.Empty(Of Job)()

        ' The result is ordered from the root down, with the direct master last. A job without a
        ' master gives an empty sequence.
        Return GetAllParentMasterJobs(job.MasterJob).Union({job.MasterJob})

    End Function


    <MethodPermissionToken(Foundation.PermissionCodeEnum.Write)>
    Public Sub MoveSubJobUp(ByVal subJobsToMove As IEnumerable(Of Job))
        ' The lowest sequence is moved first, so each selected job moves up before the one below
        ' it does. A block of adjacent selected jobs keeps its order this way.
        For Each subJob In subJobsToMove.OrderBy(Function(sjm) sjm.SubJobSequence)

            Me.m_InnerSubJobs.MoveUp(subJob)

        Next

    End Sub

    <MethodPermissionToken(Foundation.PermissionCodeEnum.Write)>
    Public Sub MoveSubJobDown(ByVal subJobsToMove As IEnumerable(Of Job))

        ' For the same reason, the highest sequence is moved down first.
        For Each subJob In subJobsToMove.OrderByDescending(Function(sjm) sjm.SubJobSequence)

            Me.m_InnerSubJobs.MoveDown(subJob)

        Next
    End Sub

    Public Function IsMasterJob() As Boolean

        ' The result is False when the sub-job collection has not been created yet.
        Return If(m_InnerSubJobs Is Nothing, False, m_InnerSubJobs.Any)

    End Function

    Public Function IsSubJob() As Boolean

        Return Not m_MasterJob Is Nothing

    End Function

    Private Function GetNextSubJobNumber() As Integer

        ' Simply incrementing the maximum sub job number will ensure duplicate numbers are not used
        ' although the sequence could have gaps in it

        If m_InnerSubJobs Is Nothing OrElse m_InnerSubJobs.Any = False Then Return 1

        ' The new number is always one above the highest in use. For example, with sub-jobs
        ' numbered 1, 2 and 5 the next is 6, and the gaps 3 and 4 are not reused.
        Return m_InnerSubJobs.Where(Function(j) j.m_SubJobNumber IsNot Nothing).Max(Function(j) j.SubJobNumber) + 1

    End Function

    Private Function GetSubJobNumberAddress() As IEnumerable(Of Integer)
        ' Returns a list of all the sub job numbers contained in this job
        If Not IsSubJob() Then Return Enumerable.Empty(Of Integer)()
        ' The result is the path of sub-job numbers from the root. For 123-3-1 it yields 3, then
        ' 1.
        Return MasterJob.GetSubJobNumberAddress().Concat({SubJobNumber})
    End Function

    Private Shared Function IsInSubJobHierarchy(ByVal masterJob As Job, ByVal subJobToFind As Job) As Boolean
        ' This is a quick exit when neither job belongs to any master or sub-job tree.
        If Not (masterJob.IsSubJob() Or masterJob.IsMasterJob() Or subJobToFind.IsSubJob() Or subJobToFind.IsMasterJob()) Then Return False
        Return GetAllSubJobs(masterJob).Contains(subJobToFind)
    End Function

    Private Function IsMasterJobInRelationship(ByVal job As Job) As Boolean
        ' If neither job is a sub-job or master-job, then there is definately no relationship
        If Not (IsSubJob() Or IsMasterJob() Or job.IsSubJob() Or job.IsMasterJob()) Then Return False

        ' This checks whether the job passed in is an ancestor of this one.
        Return GetAllParentMasterJobs(Me).Contains(job)
    End Function

    Protected Overrides Function GetContractDurationAdjustment() As Integer
        Dim durationAdjustment = MyBase.GetContractDurationAdjustment()

        ' Add valid claimable extension of time stoppages.
        If Options.ShouldClaimableStoppagesAffectContract Then
            ' Only claimable days beyond the EOT allowance are added. For example, 12 stoppage
            ' days with an allowance of 5 adds 7, and 3 days adds 0 instead of a negative value.
            durationAdjustment += Math.Max(0, TotalStoppageDayCount(JobActivity.StoppageTypeEnum.ClaimableStoppageIncEot, Options.UseWorkDaysForContractDates) - ContractEotAllowanceDays)
            ' Stoppages that are not covered by the EOT allowance are added in full. Both counts
            ' use work days or calendar days, whichever the option selects.
            durationAdjustment += TotalStoppageDayCount(JobActivity.StoppageTypeEnum.ClaimableStoppageNotIncEot, Options.UseWorkDaysForContractDates)
        End If

        Return durationAdjustment

    End Function

    ''' <summary>
    ''' The calendar a new sub-job takes as parent: this job's workflow calendar, which holds the
    ''' job's own non-work-day exceptions on top of its global calendar, so the sub-job sees both
    ''' (the same parent a loaded sub-job gets from its master).
    ''' </summary>
    Private Function GetWorkflowCalendar_WithExceptionCalendars() As NonWorkDayCalendar
        Return WorkflowCalendar
    End Function

    Protected Overrides Function GetContractWorkflow() As Workflow

        ' This follows the master chain for as long as each job uses its master's contract. A job
        ' with no master uses its own contract.
        If ContractCalculation = Workflow.ContractCalculationEnum.UseContractOfMasterJob Then Return If(MasterJob IsNot Nothing, MasterJob.GetContractWorkflow, Me)
        Return Me

    End Function

#End Region

#Region "Contract No Generation"

    Public Shared Function JobDatabuildCode_AutomaticGeneration() As String

        ' This placeholder is returned instead of a code when the configured format cannot fit.
        If Options.IsAutomaticDatabuildOrderFormatTooLong Then Return "<Invalid>"

        ' Left cuts the code to the column length. For example, prefix "JB", next number 42,
        ' padding 5 and suffix "X" give "JB00042X".
        Return _
            Left(String.Format("{0}{1}{2}", _
                Options.GenerateJobDatabuildCode_Prefix, _
                Options.GenerateJobDatabuildCode_NextNumber.ToString("D" + Options.GenerateJobDatabuildCode_PaddingNumber.ToString), _
                Options.GenerateJobDatabuildCode_Suffix), _
                DatabuildCodeDescriptor.MaxLength)

    End Function

    Public Sub JobDatabuildCode_Generate(Optional ByVal sqlConn As SqlConnection = Nothing, Optional ByVal sqlTrans As SqlTransaction = Nothing)

        ' In any other generation state the current code is kept unchanged.
        Dim jobDatabuildCodeProposed = DatabuildCode

        Select Case Options.GenerateJobDatabuildCode_ActiveState

            Case JobDatabuildContractGenerationStateEnum.AutomaticGeneration

                jobDatabuildCodeProposed = JobDatabuildCode_GenerateUniqueAutomaticGeneration_WithIncrement(sqlConn, sqlTrans)

            Case JobDatabuildContractGenerationStateEnum.CopyJobContract

                jobDatabuildCodeProposed = Left(ContractNo, DatabuildCodeDescriptor.MaxLength)

        End Select

        DatabuildCode = jobDatabuildCodeProposed


        ' This runs even when the code did not change, and it applies its own checks before
        ' copying anything.
        TryCopyJobDatabuildCodeToClientDatabuildCode()

    End Sub

    '' Generates a code via automatic number generation that does not already exist in the system somewhere.
    Private Shared Function JobDatabuildCode_GenerateUniqueAutomaticGeneration_WithIncrement(Optional ByVal sqlConn As SqlConnection = Nothing, Optional ByVal sqlTrans As SqlTransaction = Nothing) As String

        ' Generate a new number
        Dim contractNoProposed = JobDatabuildCode_AutomaticGeneration()

        ' If the number exists - keep trying new numbers until it doesnt exist
        While Not Options.IsAutomaticDatabuildOrderFormatTooLong AndAlso DatabuildCodeExists(contractNoProposed, sqlConn, sqlTrans)

            ' Increment the number, update the proposed number
            Options.GenerateJobDatabuildCode_IncrementNumber()
            ' Each code that is already taken moves the counter on, so the loop ends at the first
            ' unused code.
            contractNoProposed = JobDatabuildCode_AutomaticGeneration()

        End While


        ' The proposed number can be used, so increment it, because we are about to use it, so next time we
        ' need a new one
        Options.GenerateJobDatabuildCode_IncrementNumber(sqlConn, sqlTrans)

        ' The returned code's number has already been used up by the increment above, so the next
        ' call starts past it.
        Return contractNoProposed

    End Function

    Public Sub TryCopyJobDatabuildCodeToClientDatabuildCode()

        ' A missing client, a job that is loading, or a switched-off option or gateway all mean
        ' nothing is copied.
        If (Me.Client Is Nothing Or
            IsLoading Or
            Not Options.ShouldCopyJobDatabuildCodeToClientDatabuildCode Or
            Not Options.SynchronisedWithDatabuildGateway) _
            Then Return

        ' The client's code is only filled in when it is empty, and it is never overwritten. It is
        ' also skipped while the job's own code has a validation error.
        If String.IsNullOrEmpty(Me.Client.DatabuildCode) And
            Not HasError(DatabuildCodeDescriptor) And
            CanSetProperty(Function() Me.Client.DatabuildCode) Then Me.Client.DatabuildCode = DatabuildCode
    End Sub

#End Region


#Region "Load Save and Delete"

    Protected Overrides Sub BeginLoadEntityInternal()
        MyBase.BeginLoadEntityInternal()

        Address.BeginLoadEntity()

        ' If the previous store for variations is set but we are NOT loading Job, then set the current store for the
        ' variations.
        If m_Variations IsNot Nothing And m_VariationsWhileJobIsLoading Is Nothing Then

            ' NOTE - This basically saves the Bulk Save getting potentially huge.
            m_VariationsWhileJobIsLoading = m_Variations
            ' The variations are parked here while the job loads, and EndLoadEntityInternal puts
            ' them back. If a parked set already exists, it is not overwritten.
            m_Variations = Nothing

        End If

    End Sub

    Protected Overrides Sub BeginSaveEntityInternal()
        MyBase.BeginSaveEntityInternal()

        ' If we are saving a SubJob, and we are enforcing a SubJob contract, then check if there is a number in the contract no
        ' property.  If it doesnt, then generate one.
        If IsSubJob() And Options.IsAutomaticSubJobContractNoGenerationEnforced Then ContractNo = GenerateSubJobContractNumber(SubJobNumber, MasterJob)

    End Sub

    ''Cancels the save on the client, all the variations, all the defect activities, the job messages and insurances
    Protected Overrides Sub CancelSaveEntityInternal()

        'Cancels call to this cancel in relation objects..
        If Me.IsSaving And Not m_CancelingSaveData Then
            ' This flag stops the cancel from looping, because cancelling a sub-job cancels its
            ' master and cancelling a master cancels its sub-jobs again. Any nested call finds the
            ' flag set and skips this block.
            m_CancelingSaveData = True

            'Cancels Client's saving.
            If m_Client IsNot Nothing Then Client.CancelSaveEntity()

            'Cancels the defect activities saving  Should potentially remove
            If m_DefectActivities IsNot Nothing Then DefectActivities.CancelSaveEntities()

            'Cancels variations saving
            Variations.CancelSaveEntities()

            'Cancels Databuild orders saving
            If m_DatabuildOrders IsNot Nothing Then DatabuildOrders.CancelSaveEntities()

            'Cancels Job messages saving
            If m_JobMessages IsNot Nothing Then Me.Messages.CancelSaveEntities()

            'Cancels Custom Controls saving
            If m_CustomControlValues IsNot Nothing Then Me.CustomControlValues.CancelSaveEntities()

            'Cancels Person realtionships saving
            If m_PersonRelationships IsNot Nothing Then Me.PersonRelationships.CancelSaveEntities()

            'Cancels Document DataBuild Udf link saving
            If m_DocumentDatabuildUdfLinks IsNot Nothing Then
                m_DocumentDatabuildUdfLinks.CancelSaveEntities()
            End If

            'Cancels corresponding address saving (cancels referenced activities bank validation results resolution failures in the process)
            Address.CancelSaveEntity()

            ' The base cancel runs after the related data has been cancelled, and before the
            ' cancel is passed on to the master and sub-jobs.
            MyBase.CancelSaveEntityInternal()

            'Cancels recurssively the saving of master jobs.
            If Me.IsMasterJob Then m_InnerSubJobs.CancelSaveEntities()

            'Cancels recurssively the saving of master jobs.
            If Me.IsSubJob Then MasterJob.CancelSaveEntity()

            m_CancelingSaveData = False

        End If

        'Cancels save on locations
        If m_Locations IsNot Nothing Then m_Locations.CancelSaveEntities()

    End Sub

    Protected Overrides Sub EndLoadEntityInternal()

        ' DefectActivities must come before End Save Entity because
        ' EndSaveEntity > CheckForPeerConstraintViolations requires
        ' DefectActivities to be loaded if there are any
        For Each da As DefectActivity In DefectActivities
            da.EndLoadEntity()
        Next

        Variations.EndLoadEntities()
        Address.EndLoadEntity()

        If m_JobMessages IsNot Nothing Then Me.Messages.EndLoadEntities()
        If m_CustomControlValues IsNot Nothing Then Me.CustomControlValues.EndLoadEntities()
        If m_PersonRelationships IsNot Nothing Then Me.PersonRelationships.EndLoadEntities()

        'document databuild udf link object
        If m_DocumentDatabuildUdfLinks IsNot Nothing Then m_DocumentDatabuildUdfLinks.EndLoadEntities()

        ' If the previous store for variations is set but we are NOT loading Job, then set the current store for the
        ' variations.
        If m_Variations Is Nothing And m_VariationsWhileJobIsLoading IsNot Nothing Then
            ' NOTE - This basically saves the Bulk Save getting potentially huge.
            m_Variations = m_VariationsWhileJobIsLoading
            ' This undoes the parking done in BeginLoadEntityInternal. Without it, Variations
            ' would stay on the loading store.
            m_VariationsWhileJobIsLoading = Nothing
        End If

        ' Locations are loaded with the job they are given, or are specified to be lazy
        If m_Locations IsNot Nothing Then m_Locations.EndLoadEntities()

        ' The base load ends last, after all related data has finished loading.
        MyBase.EndLoadEntityInternal()

    End Sub


    ''' <summary>
    ''' Ends the saving on this entity, ensuring that it only does this when still in save mode
    ''' Ends the saving of the client attached to this one, its corresponding address, and then this one (jobs can now be sub jobs, so if this is a MASTER, then end recurs
    ''' the end saving entity of all the sub jobs.
    ''' </summary>
    Protected Overrides Sub EndSaveEntityInternal()

        If Me.IsSaving And Not m_EndingSaveData Then
            ' This is the same guard as the cancel path. EndSaveEntity is passed up to the master
            ' and down to the sub-jobs, and the flag stops the two from calling each other without
            ' end.
            m_EndingSaveData = True

            ' Ending runs in the opposite order to cancelling. The base entity is ended first and
            ' the related data after it, while the cancel path ends with the base.
            MyBase.EndSaveEntityInternal()

            'Ends the Client's saving, after the job has completed
            If m_Client IsNot Nothing Then Client.EndSaveEntity()

            'Ends the defect activities save here, after the job has completed
            If m_DefectActivities IsNot Nothing Then DefectActivities.EndSaveEntities()

            'Ends the variations save here, after the job has completed
            Variations.EndSaveEntities()

            'Ends the Databuild orders save here, after the job has completed
            If m_DatabuildOrders IsNot Nothing Then DatabuildOrders.EndSaveEntities()
            'Ends the Job message save here, after the job has completed
            If m_JobMessages IsNot Nothing Then Me.Messages.EndSaveEntities()
            'Ends the Custom Controls save here, after the job has completed
            If m_CustomControlValues IsNot Nothing Then Me.CustomControlValues.EndSaveEntities()

            'Ends the Person relationships save here, after the job has completed
            If m_PersonRelationships IsNot Nothing Then Me.PersonRelationships.EndSaveEntities()

            'Ends the Contact Centre orders save here, after the job has completed
            If m_Orders IsNot Nothing Then m_Orders.EndSaveEntities()

            'ends document databuild udf link save
            If m_DocumentDatabuildUdfLinks IsNot Nothing Then m_DocumentDatabuildUdfLinks.EndSaveEntities()

            Address.EndSaveEntity()

            If Me.IsMasterJob Then m_InnerSubJobs.EndSaveEntities()
            If Me.IsSubJob Then MasterJob.EndSaveEntity()

            If m_Locations IsNot Nothing Then m_Locations.EndSaveEntities()

            m_EndingSaveData = False
        End If

    End Sub

#End Region

    Protected Overrides ReadOnly Property DatabaseTableName As String
        Get
            Return JOB_DATABASE_TABLE
        End Get
    End Property

#Region "Lazy Loading"
    Public Sub EnsureCustomControlValuesAreLateLoaded(Optional ByVal sqlConn As SqlConnection = Nothing, Optional ByVal sqlTrans As SqlTransaction = Nothing)

        ' The ListChanged handler is attached only when the helper returns True. Attaching it on
        ' every call would add the same handler again each time.
        If LateLoadHelper.EnsureCollectionIsLateLoaded(Of CustomControlValue, CustomControlValueCollection)(Me _
                                                                           , Function(conn As SqlConnection, trans As SqlTransaction, token As CancellationToken) CustomControlValue.Load(Me, conn, trans) _
                                                                           , m_CustomControlValues _
                                                                           , CustomControlValuesDescriptor _
                                                                           , Connectivity.GetConnection() _
                                                                           , sqlConn _
                                                                           , sqlTrans _
                                                                           , Nothing _
                                                                           , Nothing) Then _
                            AddHandler m_CustomControlValues.ListChanged, AddressOf m_CustomControlValues_ListChanged

    End Sub

    Public Sub EnsurePersonRelationshipsAreLateLoaded(Optional ByVal sqlConn As SqlConnection = Nothing, Optional ByVal sqlTrans As SqlTransaction = Nothing)
        LateLoadHelper.EnsureCollectionIsLateLoaded(Of PersonJobRelationship, BusinessEntityCollection(Of PersonJobRelationship))(Me _
                                                    , Function(conn As SqlConnection, trans As SqlTransaction, token As CancellationToken) PersonJobRelationship.Load(Me, conn, trans, token) _
                                                    , m_PersonRelationships _
                                                    , PersonRelationshipsDescriptor _
                                                    , Connectivity.GetConnection() _
                                                    , sqlConn _
                                                    , sqlTrans _
                                                    , Nothing _
                                                    , Nothing)
    End Sub

    Public Sub EnsureJobStoppageRelationshipsAreLateLoaded(Optional ByVal sqlConn As SqlConnection = Nothing, Optional ByVal sqlTrans As SqlTransaction = Nothing)
        LateLoadHelper.EnsureCollectionIsLateLoaded(Of JobStoppageRequest, BusinessEntityCollection(Of JobStoppageRequest))(Me _
                                                    , Function(conn As SqlConnection, trans As SqlTransaction, token As CancellationToken) JobStoppageRequest.Load(Me, conn, trans) _
                                                    , m_StoppageRequests _
                                                    , StoppageRequestsDescriptor _
                                                    , Connectivity.GetConnection() _
                                                    , sqlConn _
                                                    , sqlTrans _
                                                    , Nothing _
                                                    , Nothing)
    End Sub

#End Region

End Class
