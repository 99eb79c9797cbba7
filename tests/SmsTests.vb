Imports System.IO
Imports System.Net.Sockets

''' <summary>
''' SMSApi against the MessageMedia stand-in (stubs/MessageMedia, started here on a free port), and
''' InspectionsApplication starting the Inspections Management stand-in (stubs/InspectionsManagement).
''' Both programs are looked for where `dotnet build` puts them, beside this test build.
''' </summary>
Public Class SmsTests
    Implements IClassFixture(Of SmsTests.MessageMediaService)

    Private Const API_KEY = "test-api-key"
    Private Const SECRET_KEY = "test-secret"
    Private ReadOnly m_Service As MessageMediaService

    ''' <summary>
    ''' xUnit shares one fixture across the class but runs this constructor before each test, so
    ''' every test starts with these options.
    ''' </summary>
    Public Sub New(service As MessageMediaService)
        m_Service = service
        SMSApi.BaseAddress = service.BaseAddress
        With SMSApi.Options()
            .SMSEnabledCode.Boolean1 = True
            .SMSTestModeCode.Boolean1 = False
            ' Test mode is off in both flags, so messages go out in the chosen sending mode and
            ' are not held back.
            .SMSTestModeCode.Boolean2 = False
            .MessageMediaAuthenticationCode.Field1 = API_KEY
            .MessageMediaAuthenticationCode.Field2 = SECRET_KEY
        End With
    End Sub

    ''' <summary>The built stand-in program: under tests/bin/&lt;config&gt;/net48 or an artifacts bin folder.</summary>
    Friend Shared Function FindStandIn(project As String, exe As String) As String
        Dim here = AppDomain.CurrentDomain.BaseDirectory
        Dim candidates = {Path.Combine(here, "..", "..", "..", "..", "stubs", project, "bin", "Debug", "net48", exe),
                          Path.Combine(here, "..", "..", project, "debug", exe)}
        ' Each candidate is normalised to a full path, and the first file that exists wins.
        Dim found = candidates.Select(Function(c) Path.GetFullPath(c)).FirstOrDefault(Function(c) File.Exists(c))
        ' When neither build location holds the program, the error lists both paths that were
        ' tried.
        If found Is Nothing Then Throw New FileNotFoundException($"Build stubs/{project} first; looked at " & String.Join(", ", candidates))
        Return found
    End Function

    ''' <summary>Runs the MessageMedia stand-in for the tests of this class and ends it (by its process) afterwards.</summary>
    Public Class MessageMediaService
        Implements IDisposable

        Private ReadOnly m_Process As Process

        Public Sub New()
            ' Binding to port 0 lets the OS pick a free port, whose number is then read from the
            ' listener.
            Dim probe As New TcpListener(Net.IPAddress.Loopback, 0)
            probe.Start()
            Dim port = DirectCast(probe.LocalEndpoint, Net.IPEndPoint).Port
            probe.Stop()
            m_Process = Process.Start(New ProcessStartInfo(FindStandIn("MessageMedia", "MessageMedia.exe"), $"{port} {API_KEY} {SECRET_KEY}") With {
                                          .UseShellExecute = False, .RedirectStandardOutput = True})
            ' The stand-in prints one line once it listens.
            m_Process.StandardOutput.ReadLine()
            BaseAddress = $"http://127.0.0.1:{port}"
        End Sub

        Public ReadOnly Property BaseAddress As String

        Public Sub Dispose() Implements IDisposable.Dispose
            ' Kill is skipped if the process has already exited.
            If Not m_Process.HasExited Then m_Process.Kill()
            m_Process.Dispose()
        End Sub
    End Class

    Private Shared Function SentReport(since As Date) As MessageMediaMessagesDetail
        ' The window runs from the test's start to a minute past now, so messages just sent fall
        ' inside it.
        Dim report = SMSApi.ReportingMessagesObjects(since, Date.UtcNow.AddMinutes(1), 1, True)
        ' On failure, Item1 carries the message shown by the assertion.
        Assert.True(report.Item2 IsNot Nothing, report.Item1)
        Return report.Item2
    End Function

    <Fact>
    Public Sub QueuedMessagesAreSentAndTheSentReportListsThem()
        ' Starting a second early keeps this test's messages inside the report window.
        Dim since = Date.UtcNow.AddSeconds(-1)
        Dim first As New SMSMessage("0412 345 678", "Job 42 is booked for Monday") With {.Metadata = New Dictionary(Of String, String) From {{"job", "42"}}}
        Dim second As New SMSMessage("+61498765432", "Bring the ""blue"" tiles")
        SMSMessage.AddSMSMessageToQueue(first)
        SMSMessage.AddSMSMessageToQueue(second)

        SMSMessage.ProcessAllQueuedSMSs()

        Assert.True(first.Sent)
        Assert.True(second.Sent)
        Dim data = SentReport(since).Data
        ' The local number "0412 345 678" is reported in international form. Each test uses its
        ' own destination, so Single finds only this test's message.
        Dim toFirst = data.Single(Function(d) d.Destination_address = "+61412345678")
        Assert.Equal("Job 42 is booked for Monday", toFirst.Content)
        ' The metadata dictionary is rendered as "key: value".
        Assert.Equal("job: 42", toFirst.MetadataString())
        Assert.Equal("delivered", toFirst.Status)
        Assert.Equal("Bring the ""blue"" tiles", data.Single(Function(d) d.Destination_address = "+61498765432").Content)
    End Sub

    <Fact>
    Public Sub FailedDeliveryTestModeShowsAsFailedInTheReport()
        Dim since = Date.UtcNow.AddSeconds(-1)
        Dim response = MessageMediaSendResponse.Deserialize(SMSApi.SendMessage("0400 111 222", "Test", SMSApi.SendingModeEnum.functional_test_delivery_failed))
        Assert.Equal("queued", response.Messages.Single().Status)
        Dim sent = SentReport(since).Data.Single(Function(d) d.Id = response.Messages.Single().Message_Id)
        Assert.Equal("failed", sent.Status)
        Assert.Equal("+61400111222", sent.Destination_address)
    End Sub

    <Fact>
    Public Sub WithSmsDisabledNothingIsSentAndTheMessageStaysQueued()
        Dim since = Date.UtcNow.AddSeconds(-1)
        ' Options are shared by the whole class, so the flag is turned back on in Finally.
        SMSApi.Options().SMSEnabledCode.Boolean1 = False
        Dim message As New SMSMessage("0412 000 000", "Not to be sent")
        Try
            Dim answer = SMSApi.SendMessage(message.PhoneNumber, message.MessageText, SMSApi.SendingModeEnum.production)
            ' With SMS disabled, SendMessage returns this text rather than throwing.
            Assert.Equal("SMS API operation attempted while SMS not Enabled: SMSApi.SendMessage", answer)
            SMSMessage.AddSMSMessageToQueue(message)
            SMSMessage.ProcessAllQueuedSMSs()
            Assert.False(message.Sent)
        Finally
            SMSApi.Options().SMSEnabledCode.Boolean1 = True
        End Try
        ' Checked after SMS is enabled again, so the report request is not itself refused.
        Assert.DoesNotContain(SentReport(since).Data, Function(d) d.Destination_address = "+61412000000")
    End Sub

    <Fact>
    Public Sub AWrongSecretIsRefusedByTheServiceAndTheMessageIsNotMarkedSent()
        SMSApi.Options().MessageMediaAuthenticationCode.Field2 = "not-the-secret"
        Dim message As New SMSMessage("0412 999 999", "Signed with the wrong key")
        Try
            Dim response = MessageMediaSendResponse.Deserialize(SMSApi.SendMessage(message.PhoneNumber, message.MessageText, SMSApi.SendingModeEnum.production))
            ' The service rejects the signature, returns the reason in Message and no message
            ' list.
            Assert.Equal("HMAC signature does not match", response.Message)
            Assert.Null(response.Messages)
            SMSMessage.AddSMSMessageToQueue(message)
            SMSMessage.ProcessAllQueuedSMSs()
            ' A refused send must leave the queued message not marked as sent.
            Assert.False(message.Sent)
        Finally
            SMSApi.Options().MessageMediaAuthenticationCode.Field2 = SECRET_KEY
        End Try
    End Sub

    <Fact>
    Public Sub AMessageWithAnAccentIsSignedAsTheServiceChecksIt()
        Dim since = Date.UtcNow.AddSeconds(-1)
        ' The text holds a non-ASCII character, so the signature must be computed over the same
        ' encoded bytes the service checks.
        Dim message As New SMSMessage("0412 555 002", "Caf" & ChrW(&HE9) & " order is ready")
        SMSMessage.AddSMSMessageToQueue(message)
        SMSMessage.ProcessAllQueuedSMSs()

        Assert.True(message.Sent)
        Assert.Equal(message.MessageText, SentReport(since).Data.Single(Function(d) d.Destination_address = "+61412555002").Content)
    End Sub

    <Fact>
    Public Sub CreateInspectionStartsInspectionsManagementWithTheJobsId()
        Dim program = FindStandIn("InspectionsManagement", "Inspections Management.exe")
        Dim received = Path.Combine(Path.GetDirectoryName(program), "received-commands.txt")
        ' InspectionsApplication launches whatever program this location names.
        OnSiteBusinessEntityBase.Connectivity.InspectionsManagementLocation = program
        Dim job As New Job

        Call New InspectionsApplication().CreateInspection(job)

        Dim expected = "CreateInspection " & job.JobID.ToString()
        ' The program runs as a separate process, so the file is polled every 100 ms for up to 20
        ' seconds.
        Dim deadline = Date.Now.AddSeconds(20)
        Do Until (File.Exists(received) AndAlso File.ReadAllLines(received).Contains(expected)) OrElse Date.Now > deadline
            Threading.Thread.Sleep(100)
        Loop
        ' Checked once more after the loop, so a timeout fails with the file's contents rather
        ' than hanging.
        Assert.Contains(expected, File.ReadAllLines(received))
    End Sub

End Class
