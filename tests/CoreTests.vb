Imports System.ComponentModel

''' <summary>
''' The in-memory behaviour of src's entities on the entity core: property changes and state,
''' validation, descriptors (also before any entity is built), data keys, class rules of use,
''' method permissions, collections, sequencing and sorting.
''' </summary>
Public Class CoreTests

    ''' <summary>Person with its save builder reachable (GetSaveBuilder is protected).</summary>
    Private Class TestPerson
        Inherits Person
        ''' <summary>
        ''' Exposes the protected GetSaveBuilder, so a test can read the command text and parameters
        ''' a save would send.
        ''' </summary>
        Public Function SaveBuilder() As SqlBuilder
            Return GetSaveBuilder()
        End Function
    End Class

    ''' <summary>Custom field value with its save builder reachable.</summary>
    Private Class TestCustomControlValue
        Inherits CustomControlValue
        ''' <summary>
        ''' The container is what the value belongs to. In the tests it is a Job, whose key the
        ''' saved row carries.
        ''' </summary>
        Public Sub New(customControl As CustomControl, container As ICustomControlValueContainer)
            MyBase.New(customControl, container)
        End Sub
        ''' <summary>
        ''' Exposes the protected GetSaveBuilder, so a test can read the command text and parameters
        ''' a save of this value would send.
        ''' </summary>
        Public Function SaveBuilder() As SqlBuilder
            Return GetSaveBuilder()
        End Function
        ''' <summary>
        ''' Used only by the factory in LoadBuilder, which needs an empty value to fill from each
        ''' row.
        ''' </summary>
        Private Sub New()
        End Sub
        ''' <summary>
        ''' The factory makes every loaded row a TestCustomControlValue. The controls passed in are
        ''' the ones the rows are matched against by their control ID column.
        ''' </summary>
        Public Shared Function LoadBuilder(customControls As IEnumerable(Of CustomControl), table As String) As SqlLoadBuilderWithContext(Of CustomControlValue)
            Return GetLoadBuilder(customControls, Function() New TestCustomControlValue(), table)
        End Function
    End Class

    ''' <summary>Feature use log with its save and load builders reachable.</summary>
    Private Class TestFeatureUseLog
        Inherits FeatureUseLog
        ''' <summary>
        ''' Passes fixed arguments to the base constructor. The tests only look at which columns the
        ''' builders name, not at these values.
        ''' </summary>
        Public Sub New()
            MyBase.New("Export", "Jane")
        End Sub
        Public Function SaveBuilder() As SqlBuilder
            Return GetSaveBuilder()
        End Function
        ''' <summary>
        ''' Exposes the protected shared GetLoadBuilder, so a test can read the SELECT text.
        ''' </summary>
        Public Shared Function LoadBuilder() As SqlLoadBuilderWithContext(Of FeatureUseLog)
            Return GetLoadBuilder()
        End Function
    End Class

    ''' <summary>
    ''' Builds a region the way a database read would. Values set between BeginLoadEntity and
    ''' EndLoadEntity leave it Clean and not new, as the first test asserts. Tests that need an
    ''' already stored entity use this helper.
    ''' </summary>
    Private Shared Function LoadedRegion(description As String) As Region
        Dim r As New Region
        r.BeginLoadEntity()
        r.Description = description
        r.EndLoadEntity()
        Return r
    End Function

    <Fact>
    Public Sub ChangingALoadedRegionRaisesPropertyChangedAndMarksItModified()
        Dim r = LoadedRegion("North")
        Assert.Equal(IPersistenceState.PersistenceStateEnum.Clean, r.PersistenceState)
        Dim changed As New List(Of String)
        ' Collects property names in the order the events fire, so the test can check both that
        ' only one event is raised and which one.
        AddHandler r.PropertyChanged, Sub(s, e) changed.Add(e.PropertyName)

        r.Description = " North "   ' trimmed to the same text: no change
        Assert.Empty(changed)
        Assert.False(r.IsDirty)

        r.Active = True
        ' Only Active is recorded. The earlier Description assignment raised nothing, because it
        ' trimmed to the stored text.
        Assert.Equal({"Active"}, changed)
        Assert.Equal(IPersistenceState.PersistenceStateEnum.Modified, r.PersistenceState)
        ' Change tracking is per descriptor, so the Description assignment that trimmed back to
        ' its old value does not count as changed.
        Assert.True(r.HasPropertyChanged(Region.ActiveDescriptor))
        Assert.False(r.HasPropertyChanged(Region.DescriptionDescriptor))
    End Sub

    <Fact>
    Public Sub UnassignedDescriptorsAreTakenFromTheirPropertyAndAttribute()
        Dim r As New Region
        ' None of these descriptors was given a column name, length or name explicitly. Each value
        ' comes from the property itself or from its attribute.
        Assert.Equal("ParentRegionID", Region.ParentRegionDescriptor.DatabaseColumnName)
        ' This 150 is the limit that the next test checks at 151 and 150 characters.
        Assert.Equal(150, Region.DescriptionDescriptor.MaxLength)
        Assert.Equal("RegionID", Region.RegionIDDescriptor.Name)
        ' A descriptor is the same object wherever it is asked for.
        Assert.Same(Region.DescriptionDescriptor, BusinessEntityPropertyDescriptor.GetPropertyDescriptors(GetType(Region))("Description"))
    End Sub

    <Fact>
    Public Sub DescriptionLongerThanItsColumnIsAnErrorUntilShortened()
        ' One character over the limit from the descriptor's MaxLength. The error shows as soon as
        ' the property is set, with no separate validate call.
        Dim r As New Region With {.Description = New String("x"c, 151)}
        Assert.True(r.HasError(Region.DescriptionDescriptor))
        Assert.True(r.HasErrors)
        ' Exactly at the limit, which is allowed, so the error clears.
        r.Description = New String("x"c, 150)
        Assert.False(r.HasError(Region.DescriptionDescriptor))
    End Sub

    <Fact>
    Public Sub RemovingALoadedEntityFromACollectionMarksItDeletedAndRemovingANewOneDropsIt()
        Dim loaded = LoadedRegion("North")
        Dim fresh As New Region With {.Description = "South"}
        Dim regions As New BusinessEntityCollection(Of Region)
        Dim events As New List(Of ListChangedType)
        AddHandler regions.ListChanged, Sub(s, e) events.Add(e.ListChangedType)
        ' AddFromDatabase treats the region as already stored, so it does not go into
        ' InsertBucket. Plain Add on the next line does.
        regions.AddFromDatabase(loaded)
        regions.Add(fresh)
        Assert.Equal({fresh}, regions.InsertBucket)

        ' A stored entity removed from the collection is kept in DeleteBucket and marked Deleted,
        ' so a later save can delete its row.
        regions.Remove(loaded)
        ' A new entity was never stored, so removing it only takes it out of InsertBucket. It
        ' stays IsNew.
        regions.Remove(fresh)

        ' Both removals raise ItemDeleted, even though only the stored entity is kept for
        ' deletion.
        Assert.Equal(New ListChangedType() {ListChangedType.ItemAdded, ListChangedType.ItemAdded, ListChangedType.ItemDeleted, ListChangedType.ItemDeleted}, events.ToArray())
        Assert.Equal({loaded}, regions.DeleteBucket)
        Assert.Equal(IPersistenceState.PersistenceStateEnum.Deleted, loaded.PersistenceState)
        Assert.True(fresh.IsNew)
        Assert.Empty(regions.InsertBucket)
        ' Put back before saving, the loaded region is no longer deleted.
        regions.Add(loaded)
        ' Re-adding takes the region back out of DeleteBucket and clears its Deleted state.
        Assert.False(regions.HasDeletedEntities)
        Assert.NotEqual(IPersistenceState.PersistenceStateEnum.Deleted, loaded.PersistenceState)
    End Sub

    <Fact>
    Public Sub SequencedActivityListMovesActivitiesAndRenumbers()
        Dim list As New SequencedActivityList(Of WorkflowTemplateActivity)
        Dim a As New WorkflowTemplateActivity, b As New WorkflowTemplateActivity, c As New WorkflowTemplateActivity
        list.Add(a) : list.Add(b) : list.Add(c)
        ' Add numbers each activity by its position, starting at 1.
        Assert.Equal({1, 2, 3}, {a.Sequence, b.Sequence, c.Sequence})

        ' MoveUp swaps c with the item before it and renumbers, so Sequence always equals the
        ' 1-based position. After the swap, c is 2 and b is 3.
        list.MoveUp(c)
        Assert.Equal({a, c, b}, list.ToArray())
        Assert.Equal({1, 2, 3}, {a.Sequence, c.Sequence, b.Sequence})

        list.MoveDown(a)
        Assert.Equal({c, a, b}, list.ToArray())
        ' The first cannot move up, the last cannot move down.
        Assert.Null(list.MoveUp(c))
        Assert.Null(list.MoveDown(b))
        Assert.Equal({c, a, b}, list.ToArray())
    End Sub

    <Fact>
    Public Sub AJobActivitysDurationMayBeSet()
        Dim frame As New JobActivity
        ' CanSetProperty takes a lambda that names the property, and checks the rules of use for
        ' that property on this instance.
        Assert.True(BusinessEntityBase.CanSetProperty(Function() frame.Duration))
    End Sub

    <Fact>
    Public Sub NewContactsTakeTheOkProblemStateOnlyWhereTheirClassStoresIt()
        ' With no database the domains hold the codes asked for; code 0 is the OK state.
        Dim personOk = Person.Options().EntityOkProblemStateCode
        Dim providerOk = ServiceProvider.Options().EntityOkProblemStateCode
        ' The result is discarded. The call is there so that the no-source referral code is held
        ' before any contact is built.
        OnSiteBusinessEntityBase.OnSiteBusinessEntityBaseOptions.GetCode(DomainEnum.ReferralSources, Contact.REFERRAL_SOURCE_NO_SOURCE_CODE_NUMBER)

        Dim jane As New TestPerson With {.FirstName = "Jane", .LastName = "Doe"}
        Assert.Same(personOk, jane.ProblemState)
        ' An unsaved person saves as an INSERT. Its problem-state parameter holds the OK code's
        ' number, not the code object.
        Using command = jane.SaveBuilder().GetCommand(Person.PERSON_DATABASE_TABLE)
            Assert.StartsWith("INSERT INTO " & Person.PERSON_DATABASE_TABLE & " (", command.CommandText)
            Assert.Equal(0, command.Parameters("@" & Contact.ProblemStateDescriptor.DatabaseColumnName).Value)
        End Using

        Dim provider As New ServiceProvider
        Assert.Same(providerOk, provider.ProblemState)
        Assert.Equal("This Service Provider is Compliant.", provider.GetComplianceString())

        ' A client stores no problem state, so a copy leaves it out.
        Dim copy As New Client
        ' Copies from a fresh client. Since a client stores no problem state, the target keeps
        ' Nothing rather than getting an OK default.
        Client.Copy(New Client, copy)
        Assert.Null(copy.ProblemState)
    End Sub

    <Fact>
    Public Sub CustomFieldOfANewJobShowsItsRuleErrorAndSavesUnderTheJobsKey()
        Dim job As New Job With {.AllowWorkflowStatusRecalculation = False}
        Dim field As New CustomControl(CustomControl.CustomControlTypeEnum.Field) With {.ValueType = CustomControl.CustomControlValueTypeEnum.Email}
        ' Passing the job as container is what ties the saved value to the job's key column and
        ' table.
        Dim value As New TestCustomControlValue(field, job)

        value.Value = "not an address"
        ' The indexer takes a property name and returns that property's error text. The email rule
        ' is checked as soon as Value is set.
        Assert.Contains("not a valid email address", value(CustomControlValue.ValueDescriptor.Name))
        value.Value = "jane@example.com"
        ' With a valid address there is no error text, so the indexer returns Nothing.
        Assert.Null(value(CustomControlValue.ValueDescriptor.Name))

        Using command = value.SaveBuilder().GetCommand(job.CustomControlValueDatabaseTable)
            ' The key parameter carries the job's ID even though the job itself has never been
            ' saved.
            Assert.Equal(job.JobID, command.Parameters("@JobID").Value)
            Assert.Equal(field.CustomControlID, command.Parameters("@" & CustomControl.CustomControlIDDescriptor.DatabaseColumnName).Value)
            ' The text column that email, text, url and path values share holds the email.
            Assert.Equal("jane@example.com", command.Parameters("@" & CustomControlValue.TextDescriptor.DatabaseColumnName).Value)
        End Using
    End Sub

    <Fact>
    Public Sub CustomFieldValuesAndSyncStepsLoadUnderTheEntitiesTheirKeyColumnsName()
        Dim lot As New CustomControl(CustomControl.CustomControlTypeEnum.Field) With {.ValueType = CustomControl.CustomControlValueTypeEnum.Text}
        ' Precision 1 matches the single decimal place in the 99.5 stored for this field below.
        Dim area As New CustomControl(CustomControl.CustomControlTypeEnum.Field) With {.ValueType = CustomControl.CustomControlValueTypeEnum.Number, .NumberPrecision = 1}
        Dim due As New CustomControl(CustomControl.CustomControlTypeEnum.Field) With {.ValueType = CustomControl.CustomControlValueTypeEnum.Date}
        ' Mimics the value table. Each row fills only the column for its control's value type and
        ' leaves the others DBNull.
        Dim values As New DataTable
        values.Columns.Add(CustomControlValue.CustomControlDescriptor.DatabaseColumnName, GetType(Guid))
        values.Columns.Add(CustomControlValue.TextDescriptor.DatabaseColumnName, GetType(String))
        values.Columns.Add(CustomControlValue.NumberDescriptor.DatabaseColumnName, GetType(Decimal))
        values.Columns.Add(CustomControlValue.DateDescriptor.DatabaseColumnName, GetType(Date))
        values.Rows.Add(lot.CustomControlID, "Lot 7", DBNull.Value, DBNull.Value)
        values.Rows.Add(area.CustomControlID, DBNull.Value, 99.5D, DBNull.Value)
        values.Rows.Add(due.CustomControlID, DBNull.Value, DBNull.Value, #6/1/2025#)

        ' Each row is matched to its control by ID. Value then reads from the column that matches
        ' that control's ValueType: text, number or date.
        Dim loaded = TestCustomControlValue.LoadBuilder({lot, area, due}, New Job().CustomControlValueDatabaseTable).Load(values.CreateDataReader())
        Assert.Equal({lot, area, due}, loaded.Select(Function(v) v.CustomControl))
        ' Rows come back in reader order, each holding only its typed value.
        Assert.Equal(New Object() {"Lot 7", 99.5D, #6/1/2025#}, loaded.Select(Function(v) v.Value))

        ' A sync event's steps report their loaded statuses to the event.
        Dim syncEvent As New OfflineSyncEvent
        Dim reported As New List(Of OfflineSyncStatusEnum)
        ' Records statuses in the order the event reports them, so the assertion checks that each
        ' step reported and in which order.
        AddHandler syncEvent.SyncStepStatusChanged, Sub(s, e) reported.Add(e.Status)
        Dim steps As New DataTable
        steps.Columns.Add(OfflineSyncEventStep.ParentSyncEventDescriptor.DatabaseColumnName, GetType(Guid))
        steps.Columns.Add(OfflineSyncEventStep.SyncStepDescriptor.DatabaseColumnName, GetType(Integer))
        steps.Columns.Add(OfflineSyncEventStep.StatusDescriptor.DatabaseColumnName, GetType(Integer))
        ' Both steps name the same event ID, so both must resolve to the one event in the
        ' dictionary.
        steps.Rows.Add(syncEvent.SyncEventID, 1, OfflineSyncStatusEnum.Running)
        steps.Rows.Add(syncEvent.SyncEventID, 2, OfflineSyncStatusEnum.Waiting)
        Dim events As New Dictionary(Of Guid, OfflineSyncEvent) From {{syncEvent.SyncEventID, syncEvent}}

        ' The dictionary maps each parent ID column value to its event. Loading a step attaches it
        ' to that event, and the event then raises SyncStepStatusChanged with the loaded status.
        Dim loadedSteps = OfflineSyncEventStep.GetLoadBuilder(events).Load(steps.CreateDataReader())
        Assert.Equal(New OfflineSyncStatusEnum() {OfflineSyncStatusEnum.Running, OfflineSyncStatusEnum.Waiting}, reported.ToArray())
        Assert.All(loadedSteps, Sub(s) Assert.Same(syncEvent, s.ParentSyncEvent))
    End Sub

    <Fact>
    Public Sub FeatureUseIsWrittenAndReadWithTheColumnsOfItsTableOnly()
        ' The save command brackets its column names. The gateway column is absent because the
        ' feature-use table does not have it.
        Using command = New TestFeatureUseLog().SaveBuilder().GetCommand(FeatureUseLog.FEATURE_USE_LOG_DATABASE_TABLE_NAME)
            Assert.Contains("[" & FeatureUseLog.FeatureDescriptor.DatabaseColumnName & "]", command.CommandText)
            Assert.DoesNotContain(BusinessEntityBase.SynchronisedByGatewayDescriptor.DatabaseColumnName, command.CommandText)
        End Using
        ' A person's table holds the gateway column, so a person still writes it.
        Using command = New TestPerson With {.FirstName = "Jane"}.SaveBuilder().GetCommand(Person.PERSON_DATABASE_TABLE)
            Assert.Contains("[" & BusinessEntityBase.SynchronisedByGatewayDescriptor.DatabaseColumnName & "]", command.CommandText)
        End Using
    End Sub

    <Fact>
    Public Sub LoadsSelectOnlyTheColumnsTheirClassUses()
        ' Selected columns appear as an alias followed by .[Column]. Matching on the leading dot
        ' and bracket avoids false hits on other text.
        Dim featureUse = TestFeatureUseLog.LoadBuilder().GetSqlText()
        Assert.Contains(".[" & FeatureUseLog.UsingUserDescriptor.DatabaseColumnName & "]", featureUse)
        ' The audit and gateway columns come from the base classes, yet none of them is selected
        ' for feature use.
        For Each unused In {OnSiteBusinessEntityBaseWithSavePattern.CreatedByDescriptor, OnSiteBusinessEntityBaseWithSavePattern.LastUpdatedOnDescriptor, BusinessEntityBase.SynchronisedByGatewayDescriptor}
            Assert.DoesNotContain(".[" & unused.DatabaseColumnName & "]", featureUse)
        Next
        ' The users query (behind the Salesperson lookup) leaves out the person columns a user lacks.
        Dim users = Person.GetLoadBuilder(Of User)(Nothing).GetSqlText()
        Assert.Contains(".[" & Person.LogonNameDescriptor.DatabaseColumnName & "]", users)
        Assert.DoesNotContain(".[" & BusinessEntityBase.SynchronisedByGatewayDescriptor.DatabaseColumnName & "]", users)
        Assert.DoesNotContain(".[" & OnSiteBusinessEntityBaseWithSavePattern.CreatedOnDescriptor.DatabaseColumnName & "]", users)
        Assert.Contains(".[" & BusinessEntityBase.SynchronisedByGatewayDescriptor.DatabaseColumnName & "]", Person.GetLoadBuilder(Of Person)(Nothing).GetSqlText())
    End Sub

    <Fact>
    Public Sub JobAndGlobalHolidaysAreWrittenUnderTheCalendarColumnTheirLoadsRead()
        Dim job As New Job With {.AllowWorkflowStatusRecalculation = False}
        ' GetSaveBuilder is a non-public instance method. Reflection reaches it without writing a
        ' test subclass of the event.
        Dim getSaveBuilder = GetType(NonWorkDayEvent).GetMethod("GetSaveBuilder", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance)
        ' Each pair is a calendar and the key parameter it must save under: JobID for a job's
        ' calendar and CalendarID for the global one. Both save into the same table.
        For Each target In {(CType(job.WorkflowCalendar, NonWorkDayCalendar), "JobID"), (New NonWorkDayGlobalCalendar, "CalendarID")}
            Dim holiday = target.Item1.GetNewEvent()
            holiday.Calendar = target.Item1
            Using command = DirectCast(getSaveBuilder.Invoke(holiday, Nothing), SqlBuilder).GetCommand(NonWorkDayEvent.JOB_NON_WORK_DAY_EVENT_DATABASE_TABLE)
                ' The key parameter must equal the calendar's own PrimaryKey, the same value its
                ' loads read by.
                Assert.Equal(target.Item1.PrimaryKey, command.Parameters("@" & target.Item2).Value)
            End Using
        Next
    End Sub

    <Fact>
    Public Sub MovesSnoozeAndAcknowledgeAreOfferedOnlyWhereTheirRulesAllow()
        Dim region As New CustomControl(CustomControl.CustomControlTypeEnum.Region)
        ' Two fields under one parent region. The first in order cannot move up, and the last
        ' cannot move down.
        Dim first As New CustomControl(CustomControl.CustomControlTypeEnum.Field) With {.ParentControl = region}
        Dim second As New CustomControl(CustomControl.CustomControlTypeEnum.Field) With {.ParentControl = region}
        Assert.False(BusinessEntityBase.CanAccessMethod(Sub() first.MoveUp()))
        Assert.True(BusinessEntityBase.CanAccessMethod(Sub() second.MoveUp()))
        Assert.True(BusinessEntityBase.CanAccessMethod(Sub() first.MoveDown()))
        Assert.False(BusinessEntityBase.CanAccessMethod(Sub() second.MoveDown()))
        ' Only a recipient may snooze or acknowledge; with nobody logged on there is none.
        Dim message As New Message
        ' Message is new and nobody is logged on, so neither method may be used.
        Assert.False(BusinessEntityBase.CanAccessMethod(Sub() message.Snooze()))
        Assert.False(BusinessEntityBase.CanAccessMethod(Sub() message.Acknowledge()))
    End Sub

    ''' <summary>
    ''' Runs the callback in a fresh application domain, where nothing of the library has run yet, and
    ''' gives back its "result". The domain is left to end with the process: unloading one can crash Mono.
    ''' </summary>
    Private Shared Function RunFirstInFreshDomain(callback As CrossAppDomainDelegate) As Object
        ' The new domain reuses the current setup information, so it finds the same assemblies but
        ' none of their shared state. Its callback must store its answer under "result", which is
        ' read back once the callback has run.
        Dim domain = AppDomain.CreateDomain("first call", Nothing, AppDomain.CurrentDomain.SetupInformation)
        domain.DoCallBack(callback)
        Return domain.GetData("result")
    End Function

    ''' <summary>
    ''' Shared and capturing nothing, so the delegate can run in the other domain. It stores a
    ''' string, which can cross back to the calling domain.
    ''' </summary>
    Private Shared Sub SearchJobsByStatusName()
        Dim options As New JobLoadOptions With {.WorkflowStatusName = "Hold"}
        AppDomain.CurrentDomain.SetData("result", options.GetFilterTableSql().SqlString)
    End Sub

    <Fact>
    Public Sub JobSearchByStatusNameAsTheFirstCallNamesTheStatusColumn()
        ' Asking for a job search by status name before anything else in the library has run must
        ' still give the status column its name.
        Assert.Contains("ws." & WorkflowStatus.NameDescriptor.DatabaseColumnName & " LIKE", CStr(RunFirstInFreshDomain(AddressOf SearchJobsByStatusName)))
    End Sub

    Private Shared Sub GroupJobActivities()
        Dim job As New Job With {.AllowWorkflowStatusRecalculation = False}
        job.Activities.Add(New JobActivity With {.Service = New Service With {.Description = "Framing"}})
        Dim group As New CombinedDisplayActivityGroup(job, New ActivitySearchFilterState.ActivitySearchFilterLoadOptions)
        ' Single fails the test unless the group yields exactly one activity for the one job
        ' activity added above.
        Dim shown = group.GetDynamicActivities().Single()
        AppDomain.CurrentDomain.SetData("result", CType(shown, Activity).Description)
    End Sub

    Private Shared Sub GroupJobActivitiesAfterARegion()
        ' The unused region is built only so that its class is first to initialise. The grouping
        ' must give the same result in that order too.
        Dim region As New Region
        GroupJobActivities()
    End Sub

    <Fact>
    Public Sub JobActivitiesAreGroupedForDisplayWhateverIsBuiltFirst()
        ' Each run is in its own fresh domain, so the two orders do not affect each other.
        Assert.Equal("Framing", RunFirstInFreshDomain(AddressOf GroupJobActivities))
        Assert.Equal("Framing", RunFirstInFreshDomain(AddressOf GroupJobActivitiesAfterARegion))
    End Sub

    <Fact>
    Public Sub ContractDatesAreWorkedOutWhereTheClassSavesThem()
        Dim job As New Job With {.AllowWorkflowStatusRecalculation = False}
        Dim baseline As New BaselineWorkflow(job)
        For Each w As Workflow In {job, baseline}
            ' The same fixed-date inputs are set on both the job and its baseline, so any
            ' difference in the results comes from the class alone.
            w.ContractCalculation = Workflow.ContractCalculationEnum.PickStartAndEnd
            w.ContractActiveSections = Workflow.ContractActiveSectionsEnum.All
            w.ContractStartUsesTriggerActivities = False
            w.ContractStartDateFixed = #5/4/2026#
            w.ContractEndDateFixed = #5/20/2026#
        Next
        Assert.Equal(#5/4/2026#, job.ContractStartDate.Value)
        Assert.Equal(#5/20/2026#, job.ContractEndDate.Value)
        ' The fixed start and end are 16 days apart, and the duration is 17, so both end days are
        ' counted.
        Assert.Equal(17, job.ContractDuration)
        ' A baseline is never saved, so it keeps none.
        Assert.Null(baseline.ContractStartDate)
        Assert.Null(baseline.ContractDuration)
    End Sub

    <Fact>
    Public Sub RegionsSortByDescriptionInABindingListAndWithASortingSupporter()
        ' The sort is not ordinal. An ordinal comparison would put lower-case "east" after "West",
        ' but it sorts first here.
        Dim regions As New CsBindingList(Of Region)({LoadedRegion("West"), LoadedRegion("east"), LoadedRegion("North")})
        regions.ApplySort(Region.DescriptionDescriptor.Name, ListSortDirection.Ascending)
        Assert.Equal({"east", "North", "West"}, regions.Select(Function(r) r.Description))
        Assert.True(regions.IsSorted)

        ' The same property name and direction drive an ordering outside the binding list, here
        ' reversed.
        Dim descending = regions.OrderBy(SortingSupporter(Of Region).Create(Region.DescriptionDescriptor.Name, ListSortDirection.Descending))
        Assert.Equal({"West", "North", "east"}, descending.Select(Function(r) r.Description))
    End Sub

    <Fact>
    Public Sub ActivitiesMarkedNotApplicableAreSetAndSpreadAlongTheirWorkchainOnlyWhenAsked()
        Dim job As New Job With {.AllowWorkflowStatusRecalculation = False}
        ' Only framing asks for the not-applicable mark to spread, and roofing is the next
        ' activity in its work chain.
        Dim framing As New JobActivity With {.Service = New Service With {.Description = "Framing"}, .ShouldWorkChainPropagateCompletionNA = True}
        Dim roofing As New JobActivity With {.Service = New Service With {.Description = "Roofing"}}
        Dim fencing As New JobActivity With {.Service = New Service With {.Description = "Fencing"}}
        job.Activities.Add(framing) : job.Activities.Add(roofing) : job.Activities.Add(fencing)
        framing.WorkChainNextActivity = roofing

        ' With False, only the listed activity is marked, and a not-applicable activity counts as
        ' complete.
        Activity.NARange(New List(Of Activity) From {fencing}, False)
        Assert.True(fencing.NotApplicable)
        Assert.True(fencing.IsComplete)

        ' With True, the mark follows WorkChainNextActivity from framing on to roofing.
        Activity.NARange(New List(Of Activity) From {framing}, True)
        Assert.True(framing.NotApplicable)
        Assert.True(roofing.NotApplicable)
    End Sub

    <Fact>
    Public Sub GivingALoadedClientTheSalespersonItAlreadyHasLeavesItUnchanged()
        Dim jane As New TestPerson With {.FirstName = "Jane", .LastName = "Doe"}
        Dim client As New Client
        client.BeginLoadEntity()
        ' Set during load, so the client stays Clean.
        client.Salesperson = jane
        client.EndLoadEntity()
        Assert.Equal(IPersistenceState.PersistenceStateEnum.Clean, client.PersistenceState)

        ' Assigning the same person again is not a change. The state stays Clean and the client is
        ' not dirty.
        client.Salesperson = jane
        Assert.Equal(IPersistenceState.PersistenceStateEnum.Clean, client.PersistenceState)
        Assert.False(client.IsDirty)
    End Sub

End Class
