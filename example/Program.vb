' A caller of the library: reads its connection settings from an XML file, then runs one in-memory job.
Module Program

    Function Main(args As String()) As Integer
        Dim xmlPath = If(args.Length > 0, args(0), IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "connection.xml"))
        With OnSiteBusinessEntityBase.Connectivity
            .InitialiseFromXml(xmlPath)
            Console.WriteLine("Files directory:      " & .GetFilesWorkingDirectory())
            Console.WriteLine("Files server name:    " & .OnlineFilesWorkingServerName)
            Console.WriteLine("Query timeout:        " & .QueryTimeout)
            Console.WriteLine("File system timeout:  " & .FileSystemTimeout)
            Console.WriteLine("Background image:     " & .DisplayBackgroundImage)
            If .DoErrorsExist() Then Console.Write("Errors:" & vbCrLf & .GetErrors())
        End With

        ' One in-memory job: a master job takes two sub-jobs, then the second moves up.
        Dim master As New Job With {.ContractNo = "A100"}
        Dim first As New Job, second As New Job
        master.AddExistingJobAsSubJob(first)
        master.AddExistingJobAsSubJob(second)
        master.MoveSubJobUp({second})
        Console.WriteLine("Sub-jobs of " & master.ContractNo & ": " & String.Join(", ", master.SubJobs.Select(Function(j) j.ContractNo)))
        Return 0
    End Function

End Module
