' Tests for the classes split over several files: Job's sub-job rules and a Person built and validated.
Public Class SplitClassTests

    <Fact>
    Public Sub AddExistingJobAsSubJob_NumbersTheSubJob_AndMoveExistingSubJobTakesItToTheNewMaster()
        Dim masterA As New Job With {.ContractNo = "A100"}
        Dim masterB As New Job With {.ContractNo = "B200"}
        Dim subJob As New Job

        masterA.AddExistingJobAsSubJob(subJob)

        Assert.Same(masterA, subJob.MasterJob)
        Assert.Equal(1, subJob.SubJobNumber)
        Assert.True(masterA.IsMasterJob())
        ' With no contract number of its own, the sub-job's is built from the master's and its number.
        Assert.Equal("A1001", subJob.ContractNo)

        masterB.MoveExistingSubJob(subJob)

        Assert.Same(masterB, subJob.MasterJob)
        Assert.False(masterA.IsMasterJob())
        Assert.Equal({subJob}, masterB.SubJobs)
    End Sub

    <Fact>
    Public Sub AddExistingJobAsSubJob_RefusesAJobThatIsAlreadyASubJob()
        Dim master As New Job With {.ContractNo = "M1"}
        Dim other As New Job With {.ContractNo = "M2"}
        Dim subJob As New Job With {.ContractNo = "S1"}
        master.AddExistingJobAsSubJob(subJob)

        Assert.Throws(Of ArgumentException)(Sub() other.AddExistingJobAsSubJob(subJob))
        Assert.Same(master, subJob.MasterJob)
    End Sub

    <Fact>
    Public Sub MoveExistingSubJob_RefusesToPutAMasterUnderItsOwnSubJob()
        Dim master As New Job With {.ContractNo = "M1"}
        Dim subJob As New Job With {.ContractNo = "S1"}
        Dim subSubJob As New Job With {.ContractNo = "S2"}
        master.AddExistingJobAsSubJob(subJob)
        subJob.AddExistingJobAsSubJob(subSubJob)

        ' subJob is an ancestor of subSubJob, so moving it underneath would form a loop.
        Assert.Throws(Of ArgumentException)(Sub() subSubJob.MoveExistingSubJob(subJob))
        Assert.Same(master, subJob.MasterJob)
    End Sub

    <Fact>
    Public Sub Person_IsBuiltFromTrimmedNameParts_AndValidatesItsPersonalEmail()
        Dim person As New Person With {.Honorific = "Dr", .FirstName = " Jane ", .LastName = "Smith"}

        Assert.Equal("Dr Jane Smith", person.FullName)
        Assert.Equal(person.FullName, person.GetAlias())

        person.PersonalEmail = "not an address"
        person.Validate()
        Assert.True(person.HasError(Person.PersonalEmailDescriptor))

        person.PersonalEmail = "jane@example.com"
        person.Validate()
        Assert.False(person.HasError(Person.PersonalEmailDescriptor))
    End Sub

    <Fact>
    Public Sub Person_PrimaryCommunicationValue_FollowsTheChosenMethod()
        Dim person As New Person With {.PersonalMobile = "0400 000 000", .PersonalEmail = "jane@example.com"}

        person.PersonalPrimaryCommunicationMethod = Contact.PrimaryCommunicationMethodEnum.Mobile
        Assert.Equal("0400 000 000", person.PersonalPrimaryCommunicationValue)

        person.PersonalPrimaryCommunicationMethod = Contact.PrimaryCommunicationMethodEnum.Email
        Assert.Equal("jane@example.com", person.PersonalPrimaryCommunicationValue)
    End Sub

End Class
