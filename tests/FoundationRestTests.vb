Imports System.IO

''' <summary>
''' src's classes on the rest of the framework: date-range filters, schedule data sources, gateway
''' flags, CSV import/export, stored filters and the Excel row export.
''' </summary>
Public Class FoundationRestTests

    ''' <summary>
    ''' Builds a fresh, active filter whose bounds are midnight on 1 March and midnight on 31 March
    ''' 2026. The first test expects a time late on 31 March to pass, so the end date counts as a
    ''' whole day.
    ''' </summary>
    Private Shared Function MarchRange() As ExecutiveReportColumnDateFilterState
        Dim state As New ExecutiveReportColumnDateFilterState
        With state.DateRangePickerState
            .DateType = DateRangePickerState.DateTypeEnum.BetweenDates
            .Date1 = #3/1/2026#
            .Date2 = #3/31/2026#
            .Active = True
        End With
        Return state
    End Function

    <Fact>
    Public Sub DateColumnFilterSurvivesSavingAndKeepsItsRange()
        ' Runs the filter through Serialise and then Deserialise, so every assertion below checks
        ' the restored copy and not the original state.
        Dim restored = ExecutiveReportColumnDateFilterState.Deserialise(ExecutiveReportColumnDateFilterState.Serialise(MarchRange()))

        ' At 5 PM on 31 March the time is past Date2's midnight, yet it is expected to match. The
        ' range therefore includes all of its last day.
        Assert.True(restored.MeetsFilter(#3/31/2026 5:00:00 PM#))
        Assert.True(restored.MeetsFilter(#3/1/2026#))
        Assert.False(restored.MeetsFilter(#4/1/2026#))
        ' One minute before midnight on 28 February is expected to fail, so the start bound is not
        ' widened backwards.
        Assert.False(restored.MeetsFilter(#2/28/2026 11:59:00 PM#))
        ' Nothing is expected to fail an active filter. Compare the inactive case in the next
        ' test, where Nothing passes.
        Assert.False(restored.MeetsFilter(Nothing))
        ' The expected text uses ToString("d"), the current culture's short date, so the test
        ' holds under any date format.
        Assert.Equal("is between " & #3/1/2026#.ToString("d") & " and " & #3/31/2026#.ToString("d"), restored.FilterDescription)
    End Sub

    <Fact>
    Public Sub InactiveDateFilterLetsEveryDateThroughAndChangesRaiseTheDescription()
        ' MarchRange returns a new state on each call, so the handler added here sees only this
        ' test's changes.
        Dim state = MarchRange()
        Dim raised As New List(Of String)
        ' Records each property name that the outer filter state raises.
        AddHandler state.PropertyChanged, Sub(s, e) raised.Add(e.PropertyName)

        ' Only the nested picker's Active flag changes here. The outer state is still expected to
        ' raise FilterDescription.
        state.DateRangePickerState.Active = False
        ' Once the filter is inactive, a date far outside March passes, and so does Nothing.
        Assert.True(state.MeetsFilter(#1/1/1990#))
        Assert.True(state.MeetsFilter(Nothing))
        Assert.Contains("FilterDescription", raised)
    End Sub

    <Fact>
    Public Sub JobScheduleListsItsActivitiesAsTasks()
        ' No status recalculation: that reads the workflow statuses from the database.
        Dim job As New Job With {.ContractNo = "C-77", .AllowWorkflowStatusRecalculation = False}
        ' Framing has both a start and a completion date. Roofing has no CompletionDate. Fencing
        ' is NotApplicable. These three cases give the expected percentages of 100, 0 and 100.
        Dim framing As New JobActivity With {.Service = New Service With {.Description = "Framing"}, .StartDate = #5/4/2026#, .CompletionDate = #5/8/2026#}
        Dim roofing As New JobActivity With {.Service = New Service With {.Description = "Roofing"}, .StartDate = #5/11/2026#}
        ' Marking an activity not applicable completes it as of today.
        Dim fencing As New JobActivity With {.Service = New Service With {.Description = "Fencing"}, .StartDate = #5/12/2026#, .NotApplicable = True}
        ' The order in which activities are added sets the task order that the assertions below
        ' expect.
        job.Activities.Add(framing)
        job.Activities.Add(roofing)
        job.Activities.Add(fencing)

        ' The job is used through IMicrosoftProjectDataSource, so Name and Tasks are read the way
        ' a schedule consumer reads them.
        Dim schedule As IMicrosoftProjectDataSource = New JobProjectDatasource(job)
        Assert.Equal("C-77", schedule.Name)
        Dim tasks = schedule.Tasks.ToList()
        Assert.Equal({"Framing", "Roofing", "Fencing"}, tasks.Select(Function(t) t.Name))
        ' A completed activity reads 100 and one with no completion reads 0. The not-applicable
        ' activity also reads 100.
        Assert.Equal({100, 0, 100}, tasks.Select(Function(t) t.PercentComplete))
        ' The not-applicable activity is the only task expected to be inactive.
        Assert.Equal({True, True, False}, tasks.Select(Function(t) t.IsActive))
        ' Start and Finish come straight from the activity's StartDate and CompletionDate.
        Assert.Equal(#5/4/2026#, tasks(0).Start)
        Assert.Equal(#5/8/2026#, tasks(0).Finish)
        ' Each task without a provider brings its own placeholder resource.
        Assert.Equal(3, schedule.Resources.Count())
        ' Setting Sequence on a task is expected to throw NotImplementedException, and the test
        ' pins that behaviour.
        Assert.Throws(Of NotImplementedException)(Sub() tasks(0).Sequence = 5)
    End Sub

    <Fact>
    Public Sub MonthlyNonWorkDayIsExportedAsAWeekdayOfTheMonthException()
        ' 29 June 2026 is a Monday, and 30 June is a Tuesday, so it is the last Monday of the
        ' month. That is why MonthPosition is expected to be Last and MonthItem Monday.
        Dim holiday As IMsProjectExceptionDataSource = New NonWorkDayContactEvent With {
            .Name = "Site shutdown", .StartDate = #6/29/2026#, .RepeatCycle = NonWorkDayEvent.RepeatCycleEnum.Monthly,
            .MonthlyOption = NonWorkDayEvent.MonthlyOptionEnum.DayOfWeek, .EndType = NonWorkDayEvent.EndTypeEnum.AfterOccurences,
            .EndOccurences = 3, .RepeatEvery = 1, .Monday = True}

        Assert.Equal("Site shutdown", holiday.Name)
        ' A monthly cycle with MonthlyOption DayOfWeek is expected to become the MonthlyDay repeat
        ' type.
        Assert.Equal(MsProjectException.RepeatType.MonthlyDay, holiday.RepeatType)
        Assert.Equal(MsProjectException.MonthPositionEnum.Last, holiday.MonthPosition)
        Assert.Equal(MsProjectException.MonthItemEnum.Monday, holiday.MonthItem)
        Assert.Equal(MsProjectException.DaysOfWeekEnum.Monday, holiday.DaysOfWeek)
        ' EndType AfterOccurences is expected to become a count-limited repeat, with EndOccurences
        ' carried over as RepeatCount.
        Assert.True(holiday.RepeatsByCount)
        Assert.Equal(3, holiday.RepeatCount)
        ' EndDate is expected to equal StartDate for this event.
        Assert.Equal(holiday.StartDate, holiday.EndDate)
    End Sub

    <Fact>
    Public Sub ClientPortalFlagIsOneGatewayAmongOthers()
        Dim category As New DefectCategory
        ' SynchronisedByGateway starts with only ClientPortal set.
        category.SynchronisedByGateway = GatewayApplicationEnum.ClientPortal

        ' Setting the flag adds DefectCategoryClientPortal and keeps ClientPortal, so the value
        ' acts as a set of flags.
        category.IsSynchronisedWithClientPortal = True
        Assert.True(category.SynchronisedByGateway.Contains(GatewayApplicationEnum.DefectCategoryClientPortal))
        Assert.True(category.SynchronisedByGateway.Contains(GatewayApplicationEnum.ClientPortal))

        ' Clearing the flag removes only DefectCategoryClientPortal. ClientPortal stays set, yet
        ' IsSynchronisedWithClientPortal reads False.
        category.IsSynchronisedWithClientPortal = False
        Assert.False(category.IsSynchronisedWithClientPortal)
        Assert.Equal(GatewayApplicationEnum.ClientPortal, category.SynchronisedByGateway)
    End Sub

    <Fact>
    Public Sub ClientsAreReadFromACsvFileByColumnName()
        ' GetTempFileName creates an empty file. The Finally block deletes it even when an
        ' assertion fails.
        Dim path = IO.Path.GetTempFileName()
        Try
            ' Columns are found by their friendly name ("Entity Name") or the one given ("ClientCode").
            ' Empty cells leave the client as it is (categories and subscriptions unread).
            File.WriteAllText(path, "ClientCode,Entity Name,Ignored,ContactCategories,ClientSubscriptions" & vbCrLf &
                                    "AC1,""Acme, Pty Ltd"",x,," & vbCrLf &
                                    "BX2,,y,," & vbCrLf)
            ' errorText is passed by reference and is expected to stay Nothing when the read
            ' succeeds.
            Dim errorText As String = Nothing
            ' The quoted "Acme, Pty Ltd" contains a comma, so the reader must treat it as a single
            ' field. The Ignored column matches no property.
            Dim clients = Client.GenerateClientsFromCsvFile(path, errorText)

            Assert.Null(errorText)
            ' BX2 has an empty name cell but is still returned, so an empty cell does not drop its
            ' row.
            Assert.Equal({"AC1", "BX2"}, clients.Select(Function(c) c.EntityCode))
            Assert.Equal("Acme, Pty Ltd", clients(0).OrganisationName)
            ' A missing file returns Nothing instead of throwing. This overload is called without
            ' errorText.
            Assert.Null(Client.GenerateClientsFromCsvFile(path & ".missing"))
        Finally
            File.Delete(path)
        End Try
    End Sub

    <Fact>
    Public Sub BrokenCsvGivesNoClientsAndSaysWhichLine()
        Dim path = IO.Path.GetTempFileName()
        Try
            File.WriteAllText(path, "ClientCode,Entity Name" & vbCrLf & "AC1,Acme" & vbCrLf & "BX2,""Unclosed" & vbCrLf & "CX3,Other""x" & vbCrLf)
            Dim errorText As String = Nothing
            Assert.Null(Client.GenerateClientsFromCsvFile(path, errorText))
            Assert.StartsWith("Line 3", errorText)
        Finally
            File.Delete(path)
        End Try
    End Sub

    <Fact>
    Public Sub PeopleAreWrittenToCsvWithAddressColumnsPerAddress()
        Dim path = IO.Path.GetTempFileName()
        Try
            ' The last name holds both a comma and an apostrophe, so the writer has to quote it.
            Dim jane As New Person With {.FirstName = "Jane", .LastName = "O'Neil, Jr", .WorkEmail = "jane@example.com"}
            jane.WorkAddress.Suburb = "Carlton"
            Person.ExportPeopleToCsvFile({jane}, path)

            Dim lines = File.ReadAllLines(path)
            ' The file holds a header plus one row. The quoted comma must not split the row over
            ' two lines.
            Assert.Equal(2, lines.Length)
            ' Splitting the header on plain commas works here only because no header name contains
            ' a comma.
            Dim headers = lines(0).Split(","c).ToList()
            ' TextFieldParser honours quotes, so the quoted last name comes back as one field.
            Dim values = New FileIO.TextFieldParser(New StringReader(lines(1))) With {.TextFieldType = FileIO.FieldType.Delimited, .Delimiters = {","}}.ReadFields()
            ' Matching counts show that the comma inside the last name did not create an extra
            ' column.
            Assert.Equal(headers.Count, values.Length)
            Assert.Equal("O'Neil, Jr", values(headers.IndexOf("Last Name")))
            ' Address columns are named by prefixing the address kind to the suburb descriptor's
            ' friendly name, giving one set of columns per address.
            Assert.Equal("Carlton", values(headers.IndexOf("Work" & Address.SuburbDescriptor.FriendlyName)))
            ' An address that was never filled in is still written, as an empty value.
            Assert.Equal("", values(headers.IndexOf("Personal" & Address.SuburbDescriptor.FriendlyName)))
        Finally
            File.Delete(path)
        End Try
    End Sub

    <Fact>
    Public Sub StoredFilterTakesOnlyAUserAsOwner()
        Dim filter As New OscStoredFilter
        ' Any owner that is not a User is expected to throw Exception. A Region is used as the
        ' example.
        Assert.Throws(Of Exception)(Sub() filter.FilterOwner = New Region)
        ' Nothing is accepted as an owner and displays as an empty string.
        filter.FilterOwner = Nothing
        Assert.Equal(String.Empty, filter.FilterOwnerDisplayValue)
    End Sub

    <Fact>
    Public Sub StoredFilterChangeStampsItsTimeAndUserButLoadingDoesNot()
        ' The logged-on user is read from the database at logon: stand one in.
        Dim loggedOn = GetType(User).GetField("s_CurrentlyLoggedInUser", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Static)
        ' Keeps the current static value so that the Finally block can restore it, leaving other
        ' tests unaffected.
        Dim previous = loggedOn.GetValue(Nothing)
        loggedOn.SetValue(Nothing, New User With {.LogonName = "ivy"})
        Try
            Dim filter As New OscStoredFilter
            ' Between BeginLoadEntity and EndLoadEntity, setting FilterName does not stamp
            ' anything. The LastUpdatedOn and LastUpdatedBy set during loading are kept.
            filter.BeginLoadEntity()
            filter.FilterName = "North jobs"
            filter.LastUpdatedOn = #1/2/2020#
            filter.LastUpdatedBy = "loader"
            filter.EndLoadEntity()
            Assert.Equal(#1/2/2020#, filter.LastUpdatedOn)
            ' Captures the time before the change so the stamp can be checked against a range.
            Dim before = Date.Now
            ' A change made after loading stamps the current time and the logged-on user's
            ' LogonName.
            filter.FilterName = "South jobs"
            Assert.InRange(filter.LastUpdatedOn, before, Date.Now)
            Assert.Equal("ivy", filter.LastUpdatedBy)
        Finally
            loggedOn.SetValue(Nothing, previous)
        End Try
    End Sub

    <Fact>
    Public Sub DocumentsLeaveTheirSaveWithTheMessageOrContactThatHoldsThem()
        Dim message As New Message With {.Subject = "Plans"}
        Dim plan As New Document With {.Description = "Site plan"}
        message.Documents.Add(plan)
        ' src begins a document's save through its container and ends (or cancels) it with the container's.
        message.BeginSaveEntity()
        ' The document's save is begun after its container's save, as the code expects.
        plan.BeginSaveEntity()
        ' Cancelling the message's save is expected to cancel the document's save too, leaving the
        ' document new.
        message.CancelSaveEntity()
        Assert.False(plan.IsSaving)
        Assert.True(plan.IsNew)
        message.BeginSaveEntity()
        plan.BeginSaveEntity()
        ' Ending the message's save is expected to end the document's save as well. After that, an
        ' edit marks the document Modified instead of leaving it New.
        message.EndSaveEntity()
        Assert.False(plan.IsSaving)
        plan.Description = "Site plan, rev B"
        Assert.Equal(IPersistenceState.PersistenceStateEnum.Modified, plan.PersistenceState)
        ' A contact ends its documents' saves while it is itself still saving.
        Dim person As New Person With {.FirstName = "Ann", .LastName = "Lee"}
        Dim licence As New Document With {.Description = "Licence"}
        person.Documents.Add(licence)
        ' The contact's save runs the same way: the contact begins first, then its document.
        person.BeginSaveEntity()
        licence.BeginSaveEntity()
        person.EndSaveEntity()
        ' Or evaluates both operands, so the check requires that neither the document nor the
        ' person is still saving.
        Assert.False(licence.IsSaving Or person.IsSaving)
    End Sub

    <Fact>
    Public Sub CancelledSaveKeepsTheStaffGroupLinksPendingForTheRetry()
        ' The settings are for the Job entity type under a new SyncGroup.
        Dim settings As New SyncGroupEntityType(New SyncGroup, SyncGroupEntityType.SyncActionEntityTypeEnum.Job)
        Dim added As New StaffGroup
        Dim dropped As New StaffGroup
        ' A new link goes into the insert bucket.
        settings.MyDataStaffGroupLinks.Add(added)
        ' A link loaded from the database and then removed becomes a pending delete.
        settings.MyFileStaffGroupLinks.AddFromDatabase(dropped)
        settings.MyFileStaffGroupLinks.Remove(dropped)
        settings.BeginSaveEntity()
        ' Cancelling the save is expected to keep both pending changes, so a retried save still
        ' sees them.
        settings.CancelSaveEntity()
        Assert.Equal({added}, settings.MyDataStaffGroupLinks.InsertBucket)
        Assert.Equal({dropped}, settings.MyFileStaffGroupLinks.DeletedObjects)
    End Sub

    <Fact>
    Public Sub OneOffNonWorkDayOccursOnItsDateAfterBeingARepeatEveryTwoDays()
        ' The event starts as a daily repeat every two days from 29 June.
        Dim shutdown As New NonWorkDayContactEvent With {.Name = "Site shutdown", .StartDate = #6/29/2026#, .RepeatCycle = NonWorkDayEvent.RepeatCycleEnum.Daily, .RepeatEvery = 2}
        ' Made a one-off, the event keeps its RepeatEvery of 2.
        shutdown.RepeatCycle = NonWorkDayEvent.RepeatCycleEnum.None
        ' As a one-off, the event occurs on its start date. 1 July would have been the next
        ' two-day repeat, yet it is expected not to occur, so RepeatEvery no longer counts.
        Assert.True(shutdown.IsOccurring(#6/29/2026#))
        Assert.False(shutdown.IsOccurring(#7/1/2026#))
    End Sub

End Class
