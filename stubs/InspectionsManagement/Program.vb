' Stand-in for the outside "Inspections Management" program (which can't be had here): appends the command line it was given ("<command> <id>") as one line to received-commands.txt beside it, and exits.
Module Program
    Function Main(args As String()) As Integer
        Dim log = IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "received-commands.txt")
        IO.File.AppendAllText(log, String.Join(" ", args) & Environment.NewLine)
        Return 0
    End Function
End Module
