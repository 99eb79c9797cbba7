''' <summary>
''' A sub-job moved from one master job to another.
''' </summary>
Public Class SubJobMoveTests

    <Fact>
    Public Sub SubJobMovedUnderAMasterThatUsesItsNumberTakesTheNextOne()
        Dim masterA As New Job With {.ContractNo = "A100"}
        Dim masterB As New Job With {.ContractNo = "B200"}
        Dim moving As New Job
        Dim staying As New Job
        masterA.AddExistingJobAsSubJob(moving)
        masterB.AddExistingJobAsSubJob(staying)

        ' moving still belongs to masterA. The move appends it after staying, and since masterB
        ' already uses number 1, moving takes 2.
        masterB.MoveExistingSubJob(moving)

        Assert.Equal({staying, moving}, masterB.SubJobs)
        Assert.Equal({1, 2}, masterB.SubJobs.Select(Function(j) j.SubJobNumber))
    End Sub

End Class
