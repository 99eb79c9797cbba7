' Tests for the classes split over several files: Job's sub-job rules, a Person built and validated, activities' saves, links and sequences, and the global calendars.
Public Class SplitClassTests

    <Fact>
    Public Sub AddExistingJobAsSubJob_NumbersTheSubJob_AndMoveExistingSubJobTakesItToTheNewMaster()
        Dim masterA As New Job With {.ContractNo = "A100"}
        Dim masterB As New Job With {.ContractNo = "B200"}
        Dim subJob As New Job

        ' The sub-job has no contract number of its own, which is what lets one be built below.
        masterA.AddExistingJobAsSubJob(subJob)

        Assert.Same(masterA, subJob.MasterJob)
        ' The first sub-job of a master is numbered 1.
        Assert.Equal(1, subJob.SubJobNumber)
        Assert.True(masterA.IsMasterJob())
        ' With no contract number of its own, the sub-job's is built from the master's and its number.
        Assert.Equal("A1001", subJob.ContractNo)

        masterB.MoveExistingSubJob(subJob)

        Assert.Same(masterB, subJob.MasterJob)
        ' masterA loses its only sub-job in the move, so it is no longer a master.
        Assert.False(masterA.IsMasterJob())
        ' The moved job is masterB's only sub-job.
        Assert.Equal({subJob}, masterB.SubJobs)
    End Sub

    <Fact>
    Public Sub MoveSubJobDown_SwapsTheSequenceWithTheNextSubJob()
        Dim master As New Job With {.ContractNo = "M1"}
        Dim first As New Job With {.ContractNo = "S1"}
        Dim second As New Job With {.ContractNo = "S2"}
        master.AddExistingJobAsSubJob(first)
        master.AddExistingJobAsSubJob(second)
        ' Sub-jobs keep the order they were added in: sequence 0 for first and 1 for second, as
        ' the later asserts show.
        Assert.Equal({first, second}, master.SubJobs)

        ' The method takes a set of sub-jobs; moving first down swaps it with the sub-job after
        ' it.
        master.MoveSubJobDown({first})

        Assert.Equal({second, first}, master.SubJobs)
        Assert.Equal(0, second.SubJobSequence)
        Assert.Equal(1, first.SubJobSequence)
    End Sub

    <Fact>
    Public Sub AddExistingJobAsSubJob_RefusesAJobThatIsAlreadyASubJob()
        Dim master As New Job With {.ContractNo = "M1"}
        Dim other As New Job With {.ContractNo = "M2"}
        Dim subJob As New Job With {.ContractNo = "S1"}
        master.AddExistingJobAsSubJob(subJob)

        Assert.Throws(Of ArgumentException)(Sub() other.AddExistingJobAsSubJob(subJob))
        ' The failed add leaves the existing master link untouched.
        Assert.Same(master, subJob.MasterJob)
    End Sub

    <Fact>
    Public Sub MoveExistingSubJob_RefusesToPutAMasterUnderItsOwnSubJob()
        Dim master As New Job With {.ContractNo = "M1"}
        Dim subJob As New Job With {.ContractNo = "S1"}
        Dim subSubJob As New Job With {.ContractNo = "S2"}
        master.AddExistingJobAsSubJob(subJob)
        ' This builds the chain master, then subJob, then subSubJob.
        subJob.AddExistingJobAsSubJob(subSubJob)

        ' subJob is an ancestor of subSubJob, so moving it underneath would form a loop.
        Assert.Throws(Of ArgumentException)(Sub() subSubJob.MoveExistingSubJob(subJob))
        ' The refused move leaves subJob under its original master.
        Assert.Same(master, subJob.MasterJob)
    End Sub

    <Fact>
    Public Sub AddNewSubJob_CopiesTheMastersMarkedCustomFieldValuesIntoValuesOfItsOwn()
        Dim master As New Job With {.ContractNo = "M1"}
        ' CopyToNewSubJob marks this field's values to be carried into new sub-jobs.
        Dim lot As New CustomControl(CustomControl.CustomControlTypeEnum.Field) With {.ValueType = CustomControl.CustomControlValueTypeEnum.Text, .CopyToNewSubJob = True}
        master.CustomControlValues.Add(New CustomControlValue(lot, master) With {.Value = "Lot 7"})
        Dim subJob As New Job

        master.AddNewSubJob(subJob)

        Dim copied = subJob.CustomControlValues.Single()
        ' The copy is a separate value object owned by the sub-job, not the master's object
        ' shared.
        Assert.NotSame(master.CustomControlValues.Single(), copied)
        Assert.Same(subJob, copied.CustomControlValueContainer)
        Assert.Equal("Lot 7", copied.Value)
        copied.Value = "Lot 8"
        ' Editing the copy leaves the master's value as it was.
        Assert.Equal("Lot 7", master.CustomControlValues.Single().Value)
    End Sub

    <Fact>
    Public Sub ReferenceLoad_LinksTheWorkChainOfLoadedActivitiesBothWays()
        Dim service As New Service
        Dim first As New JobActivity With {.Service = service}
        Dim second As New JobActivity With {.Service = service}
        Dim workChain As New DataTable()
        workChain.Columns.Add("ActivityID", GetType(Guid))
        workChain.Columns.Add("WorkChainPreviousActivityID", GetType(Guid))
        ' The row says second's previous activity in the work chain is first.
        workChain.Rows.Add(second.PrimaryKey, first.PrimaryKey)
        ' The predecessor links and question answers follow as empty result sets.
        Dim batch As New DataSet()
        batch.Tables.AddRange({workChain, New DataTable(), New DataTable()})

        ' Load reads the DataSet's tables as consecutive result sets from a single reader.
        Activity.GetReferenceLoadBuilder({first, second}, "JobFilter", "JobID", "JobActivity", "ActivityID", "JobID", "JobActivityQuestionAnswer", "ActivityID",
                                         "JobActivityPredecessor", JobActivity.Predecessor_WorkflowIDDescriptor, "JobID", "JobActivityMessage",
                                         New Concurrent.ConcurrentBag(Of ActivityStartLink)).Load(batch.CreateDataReader())

        Assert.Same(first, second.WorkChainPreviousActivity)
        ' The single row links both ways: second points back to first, and first points on to
        ' second.
        Assert.Same(second, first.WorkChainNextActivity)
    End Sub

    <Fact>
    Public Sub Person_IsBuiltFromTrimmedNameParts_AndValidatesItsPersonalEmail()
        Dim person As New Person With {.Honorific = "Dr", .FirstName = " Jane ", .LastName = "Smith"}

        ' The name parts are trimmed and joined with single spaces, so " Jane " becomes "Jane".
        Assert.Equal("Dr Jane Smith", person.FullName)
        Assert.Equal(person.FullName, person.GetAlias())

        person.PersonalEmail = "not an address"
        ' Validation runs as the email is set, so the error shows at once without a save.
        Assert.True(person.HasError(Person.PersonalEmailDescriptor))

        person.PersonalEmail = "jane@example.com"
        Assert.False(person.HasError(Person.PersonalEmailDescriptor))
    End Sub

    <Fact>
    Public Sub Person_LoadBuilder_KeepsTheRowsKeyAndDirectoryNumber_AndReadsANullLogonScreenAsNoScreen()
        Dim table As New DataTable()
        table.Columns.Add("PersonID", GetType(Guid))
        table.Columns.Add("FirstName", GetType(String))
        table.Columns.Add("LastName", GetType(String))
        table.Columns.Add("PersonalAddressID", GetType(Guid))
        table.Columns.Add("DocumentDirectoryNumber", GetType(Integer))
        table.Columns.Add("ZoomPercentage", GetType(Integer))
        table.Columns.Add("AutoScreenOpenOnLogon", GetType(Integer))
        Dim personID = Guid.NewGuid()
        ' DocumentDirectoryNumber is 42 and AutoScreenOpenOnLogon is NULL.
        table.Rows.Add(personID, "Jane", "Smith", Guid.NewGuid(), 42, 100, DBNull.Value)

        Dim loaded = Person.GetLoadBuilder(Of Person)(Nothing).Load(table.CreateDataReader()).Single()

        ' The key is taken from the row, not generated afresh.
        Assert.Equal(personID, loaded.PersonID)
        Assert.Equal("Jane Smith", loaded.FullName)
        Assert.Equal(42, loaded.DocumentDirectoryNumber)
        ' A NULL logon screen reads as NoScreen.
        Assert.Equal(AutoScreenEnum.NoScreen, loaded.AutoScreenOpenOnLogon)
    End Sub

    ''' <summary>A job activity and a link with their save builders reachable (GetSaveBuilder is protected).</summary>
    Private Class TestJobActivity
        Inherits JobActivity
        ''' <summary>
        ''' Exposes the protected save builder so the test can read the command parameters.
        ''' </summary>
        Public Function SaveBuilder() As SqlBuilder
            Return GetSaveBuilder()
        End Function
    End Class

    Private Class TestActivityStartLink
        Inherits ActivityStartLink
        Public Sub New(successor As Activity, predecessor As Activity)
            MyBase.New(successor, predecessor)
        End Sub
        Public Function SaveBuilder() As SqlBuilder
            Return GetSaveBuilder()
        End Function
    End Class

    <Fact>
    Public Sub JobActivitiesAndTheirLink_SaveUnderTheirOwnColumns_AndTheLinkLoadsBack()
        Dim job As New Job With {.AllowWorkflowStatusRecalculation = False}
        Dim service As New Service
        ' Added first to the job, so it gets sequence 1, and its duration is 3.
        Dim survey As New TestJobActivity With {.Service = service, .Duration = 3}
        Dim roof As New TestJobActivity With {.Service = service}
        job.Activities.Add(survey)
        job.Activities.Add(roof)
        ' The command's parameters are named after columns, so the asserts read them as
        ' @ColumnName.
        Using command = survey.SaveBuilder().GetCommand(JobActivity.JOB_ACTIVITY_DATABASE_TABLE)
            Assert.Equal(survey.PrimaryKey, command.Parameters("@ActivityID").Value)
            Assert.Equal(service.PrimaryKey, command.Parameters("@ServiceID").Value)
            Assert.Equal({1, 3}, {command.Parameters("@Sequence").Value, command.Parameters("@Duration").Value})
        End Using
        ' Roof is the successor and survey the predecessor. They save as ActivityID and
        ' PredecessorID.
        Using command = New TestActivityStartLink(roof, survey).SaveBuilder().GetCommand(JobActivity.JOB_ACTIVITY_PREDECESSOR_DATABASE_TABLE)
            Assert.Equal(roof.PrimaryKey, command.Parameters("@ActivityID").Value)
            Assert.Equal(survey.PrimaryKey, command.Parameters("@PredecessorID").Value)
        End Using
        Dim rows As New DataTable()
        rows.Columns.Add("ActivityID", GetType(Guid))
        rows.Columns.Add("PredecessorID", GetType(Guid))
        rows.Rows.Add(roof.PrimaryKey, survey.PrimaryKey)
        ' The load builder resolves the row's IDs to activities through this dictionary keyed by
        ' primary key.
        Dim activities = New Dictionary(Of Guid, JobActivity) From {{survey.PrimaryKey, survey}, {roof.PrimaryKey, roof}}
        Dim link = ActivityStartLink.GetLoadBuilder(JobActivity.JOB_ACTIVITY_PREDECESSOR_DATABASE_TABLE, JobActivity.Predecessor_WorkflowIDDescriptor, activities).Load(rows.CreateDataReader()).Single()
        Assert.Same(roof, link.SourceActivity)
        ' ActivityID becomes the source (roof) and PredecessorID the destination (survey), as the
        ' link was saved.
        Assert.Same(survey, link.DestinationActivity)
    End Sub

    <Fact>
    Public Sub MovingALinkedActivity_KeepsTheSequences1ToN_AndTheLinkedViewsShowItsNewNumber()
        Dim job As New Job With {.AllowWorkflowStatusRecalculation = False}
        Dim acts = {New JobActivity, New JobActivity, New JobActivity, New JobActivity}
        For i = 0 To 3
            job.Activities.Add(acts(i))
            ' Each activity after the first is linked to the one before it, giving the chain 1, 2,
            ' 3, 4.
            If i > 0 Then Call New ActivityStartLink(acts(i), acts(i - 1)).AssociateSourceToDestination()
        Next
        Dim changed As New List(Of String)
        ' Records the property names that activity 4 raises, though only its predecessor moves.
        AddHandler acts(3).PropertyChanged, Sub(sender, e) changed.Add(e.PropertyName)

        ' Activity 3 moves up to 2, and the activity that was 2 drops to 3.
        job.Activities.MoveUp(acts(2))

        ' The sequences stay a run from 1 to 4 with no gaps: {1, 3, 2, 4}.
        Assert.Equal({1, 3, 2, 4}, acts.Select(Function(a) a.Sequence))
        ' acts(1) now follows the moved activity, numbered 2, and acts(3) still has it as
        ' predecessor. Both views show "2".
        Assert.Equal({"2", "2"}, {acts(1).SuccessorView, acts(3).PredecessorView})
        ' acts(3) raises PredecessorView even though only its predecessor's number changed.
        Assert.Contains("PredecessorView", changed)
    End Sub

    <Fact>
    Public Sub GlobalCalendars_HeldBetweenLoads_GiveANewTemplateNoDefaultCalendarRatherThanAFailure()
        ' No server here, so the first read's load fails; a read within a second of it answers from the calendars held.
        Record.Exception(Function() NonWorkDayCalendar.GlobalCalendars(New SqlClient.SqlConnection))
        ' With nothing loaded, the held set has no active default template calendar, so the result
        ' is Nothing and not an exception.
        Assert.Null(NonWorkDayCalendar.GlobalCalendars(New SqlClient.SqlConnection).FirstOrDefault(Function(c) c.Active And c.DefaultWorkflowTemplateCalendar))
    End Sub

    ''' <summary>ServiceProvider with its save builder reachable (GetSaveBuilder is protected).</summary>
    Private Class TestServiceProvider
        Inherits ServiceProvider
        Public Function SaveBuilder() As SqlBuilder
            Return GetSaveBuilder()
        End Function
    End Class

    <Fact>
    Public Sub ServiceProvider_WithNoEntityType_GetsItsSaveBuilder()
        ' The EntityType setter takes Nothing as well as a code of the entity types domain.
        Dim provider As New TestServiceProvider With {.EntityType = Nothing}
        ' Building the save command with no entity type must not throw.
        Assert.Null(Record.Exception(Function() provider.SaveBuilder()))
    End Sub

End Class
