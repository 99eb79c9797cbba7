' A caller of the library: reads its connection settings from an XML file, then runs one in-memory job.
Module Program

    Function Main(args As String()) As Integer
        Dim xmlPath = If(args.Length > 0, args(0), IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "connection.xml"))
        With OnSiteBusinessEntityBase.Connectivity
            .InitialiseFromXml(xmlPath)
            Console.WriteLine("Online server:        " & .OnlineConnection.Server)
            Console.WriteLine("Database server name: " & .OnlineDatabaseServerName)
            Console.WriteLine("Files directory:      " & .GetFilesWorkingDirectory())
            Console.WriteLine("Files server name:    " & .OnlineFilesWorkingServerName)
            Console.WriteLine("Query timeout:        " & .QueryTimeout)
            Console.WriteLine("File system timeout:  " & .FileSystemTimeout)
            Console.WriteLine("Background image:     " & .DisplayBackgroundImage)
            If .DoErrorsExist() Then Console.Write("Errors:" & vbCrLf & .GetErrors())
        End With
        Return 0
    End Function

End Module
