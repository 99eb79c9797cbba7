' Tests for message recipients and the message filter, the master/sub-job document view's
' permissions, a workflow's activity events, passwords, the people CSV round trip and RTF links.
Public Class MessageWorkflowTests

    ''' <summary>MessageRecipient with its save builder reachable (GetSaveBuilder is protected).</summary>
    Private Class TestMessageRecipient
        Inherits MessageRecipient
        ''' <summary>
        ''' Passes both arguments straight to MessageRecipient's constructor.
        ''' </summary>
        Public Sub New(user As User, message As Message)
            MyBase.New(user, message)
        End Sub
        ''' <summary>
        ''' Exposes the protected GetSaveBuilder so that the test can build the save command.
        ''' </summary>
        Public Function SaveBuilder() As SqlBuilder
            Return GetSaveBuilder()
        End Function
    End Class

    <Fact>
    Public Sub MessageRecipient_IsSavedAndFilteredByItsRecipientIDColumn()
        Dim user As New User With {.FirstName = "Ann", .LastName = "Lee"}
        ' The command is built against the class's own table constant. The Using block disposes it
        ' afterwards.
        Using command = New TestMessageRecipient(user, New Message).SaveBuilder().GetCommand(MessageRecipient.MESSAGE_ALERT_RECIPIENT_DATABASE_TABLE)
            Assert.Contains("[RecipientID]", command.CommandText)
            ' The @RecipientID parameter is expected to carry the user's UserID.
            Assert.Equal(user.UserID, command.Parameters("@RecipientID").Value)
        End Using
        ' Item1 of the returned tuple is the SQL text, and it is expected to filter on
        ' RecipientID.
        Dim filter = New MessageSqlFilterGenerator With {.Recipients = New List(Of User) From {user}}.GenerateFilterTableSqlStatement()
        Assert.Contains("WHERE RecipientID IN (", filter.Item1)
    End Sub

    <Fact>
    Public Sub MessageFilter_JoinsTheMessageTableOfEachContainer()
        ' Each pair holds a container value and the message table it is expected to join.
        For Each container In {(MessageSqlFilterGenerator.ParentMessageContainer.Job, "JobMessage"),
                               (MessageSqlFilterGenerator.ParentMessageContainer.JobActivity, "JobActivityMessage"),
                               (MessageSqlFilterGenerator.ParentMessageContainer.ClientMessage, "ClientMessage"),
                               (MessageSqlFilterGenerator.ParentMessageContainer.ClientActivityMessage, "ClientActivityMessage"),
                               (MessageSqlFilterGenerator.ParentMessageContainer.ServiceProvider, "ServiceProviderMessage")}
            Dim sql = New MessageSqlFilterGenerator With {.MessageParentContainer = container.Item1}.GenerateFilterTableSqlStatement().Item1
            ' Every container is expected to join its table under the alias pmc.
            Assert.Contains("INNER JOIN " & container.Item2 & " pmc ON", sql)
        Next
    End Sub

    <Fact>
    Public Sub DocumentViews_RefuseOnlyWhatTheirRulesRefuse()
        Dim master As New Job With {.ContractNo = "M1"}
        ' Adding a sub-job makes this job a master, which the combined document view below is
        ' built from.
        master.AddExistingJobAsSubJob(New Job)
        Dim view = New Job.MasterSubJobDocumentView(master).GetPermissionAssister()
        Assert.True(view.CanViewDocumentHistoricFiles())
        ' The combined view refuses attaching, while the master job on its own allows it.
        Assert.False(view.CanAttachDocuments())
        Assert.True(master.GetPermissionAssister().CanAttachDocuments())
        ' A message's documents seen from the job: no attaching or unlinking there, viewing as the job allows.
        Dim messageView = New Message().GetSingleContainerView(master).GetPermissionAssister()
        ' Through the message's single-container view, attaching and deleting are both refused,
        ' while viewing historic files is allowed.
        Assert.False(messageView.CanAttachDocuments())
        Assert.False(messageView.CanDeleteDocuments())
        Assert.True(messageView.CanViewDocumentHistoricFiles())
    End Sub

    <Fact>
    Public Sub Workflow_RaisesActivityItemAddedOrRemoved()
        ' No status recalculation: that reads the workflow statuses from the database.
        Dim job As New Job With {.AllowWorkflowStatusRecalculation = False}
        Dim changes As New List(Of ActivityCollectionContentsChangedEventArgs)
        ' Collects every event argument in the order the events are raised.
        AddHandler job.ActivityItemAddedOrRemoved, Sub(sender, e) changes.Add(e)
        Dim activities = {New JobActivity, New JobActivity, New JobActivity}
        For Each activity In activities
            job.Activities.Add(activity)
        Next
        ' Removes the middle activity so the test can check that the Removed event carries that
        ' exact instance.
        job.Activities.Remove(activities(1))
        ' The enum values are joined as their names: three Added events and then one Removed.
        Assert.Equal("Added Added Added Removed", String.Join(" ", changes.Select(Function(c) c.ContentChangeType)))
        Assert.Same(activities(1), changes.Last().Activity)
    End Sub

    <Fact>
    Public Sub Person_TooLongPasswordIsAnError()
        ' A 300-character password is expected to register an error on the password descriptor.
        Dim person As New Person With {.Password = New String("x"c, 300)}
        Assert.True(person.HasError(Person.PasswordDescriptor))
        ' A short password clears the error again.
        person.Password = "secret"
        Assert.False(person.HasError(Person.PasswordDescriptor))
    End Sub

    <Fact>
    Public Sub People_ExportedWithoutCategories_ReadBack()
        Dim path = IO.Path.GetTempFileName()
        Try
            Person.ExportPeopleToCsvFile({New Person With {.FirstName = "Jane", .LastName = "Smith"}}, path)
            ' The salesperson column is dropped: reading it looks the users up in the database.
            Dim rows = IO.File.ReadAllLines(path).Select(Function(l) l.Split(","c)).ToList()
            ' Finds the salesperson column by its friendly name in the header row.
            Dim salesperson = Array.IndexOf(rows(0), Person.SalespersonDescriptor.FriendlyName)
            ' Drops that column from every row by its index. Splitting on plain commas works
            ' because no value in this file contains a comma.
            IO.File.WriteAllLines(path, rows.Select(Function(r) String.Join(",", r.Where(Function(v, i) i <> salesperson))))
            Dim errorText As String = Nothing
            ' Reads the edited file back. errorText is expected to stay Nothing.
            Dim people = Person.GeneratePeopleFromCsvFile(path, errorText)
            Assert.Null(errorText)
            Assert.Equal("Jane Smith", people.Single().FullName)
            ' No categories were exported, so the person read back has none.
            Assert.Empty(people.Single().ContactCategories)
        Finally
            IO.File.Delete(path)
        End Try
    End Sub

    <Fact>
    Public Sub RtfTable_UrlCellKeepsItsGroupsBalanced()
        Dim table As New RtfTableBuilder(Of Job)
        table.Columns.Add(("Contract No", Function(j) j.ContractNo))
        ' The second column wraps a link around the displayed address text.
        table.Columns.Add(("Site Address", Function(j) table.WrapUrlForDisplay("https://maps.example.com/?q=1", "1 Main St")))
        Dim rtf = table.GenerateHtmlTable({New Job With {.ContractNo = "J1"}}, True)
        ' The output is expected to contain equal numbers of opening and closing braces, so the
        ' link keeps its RTF groups balanced.
        Assert.Equal(rtf.Count(Function(c) c = "{"c), rtf.Count(Function(c) c = "}"c))
    End Sub

End Class
