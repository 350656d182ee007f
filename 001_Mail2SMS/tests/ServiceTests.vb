' Runs the built service as it really starts, against the hosts that hosts.sh starts on 127.0.0.1:
' postfix, dovecot (the polled mailbox is /var/mail/mail2sms, the sender's /var/mail/alice) and the SMS stand-in.
Public Class ServiceTests

    ' The test's own route table: prefix 4477 to the SMS stand-in, 4479 to a port with no listener
    Private Const Routes As String = "<Routes>" &
        "<Route MobileLength=""12"" Prefix=""4477"" Locale=""en-GB"" Website=""127.0.0.1:8089"" />" &
        "<Route MobileLength=""12"" Prefix=""4479"" Locale=""en-US"" Website=""127.0.0.1:9"" /></Routes>"

    ''' <summary>
    ''' Folder of the test assembly. The built Mail2SMS.exe and Mail2SMS.exe.config are copied from
    ''' here into each run's folder.
    ''' </summary>
    Private Shared ReadOnly Here As String = AppDomain.CurrentDomain.BaseDirectory

    Private Shared Function Outbox() As String
        Dim dir = Here
        Do Until File.Exists(Path.Combine(dir, "hosts.sh"))
            ' BaseDirectory ends in a slash, and GetDirectoryName of "a/b/" gives "a/b". Trimming
            ' first makes each pass go up one real level.
            dir = Path.GetDirectoryName(dir.TrimEnd("/"c))
        Loop
        Dim outboxFile = Path.Combine(dir, ".run", "outbox.jsonl")
        Return If(File.Exists(outboxFile), File.ReadAllText(outboxFile), "")
    End Function

    Private Shared Function Mailbox(user As String) As String
        ' A missing mailbox reads as empty, so Contains checks simply stay false instead of
        ' throwing.
        Return If(File.Exists("/var/mail/" & user), File.ReadAllText("/var/mail/" & user), "")
    End Function

    ''' <summary>
    ''' Polls every 200 ms and fails the test through Assert.True once the deadline passes. The
    ''' default 30 seconds allows about 150 polls.
    ''' </summary>
    Private Shared Sub WaitFor(condition As Func(Of Boolean), Optional seconds As Integer = 30)
        Dim deadline = DateTime.Now.AddSeconds(seconds)
        Do Until condition()
            Assert.True(DateTime.Now < deadline, "timed out")
            Threading.Thread.Sleep(200)
        Loop
    End Sub

    ' Empties the polled and the sender's mailboxes
    Private Shared Sub ClearMailboxes()
        For Each user In {"mail2sms", "alice"}
            ' Truncates the mailbox file rather than deleting it, and only when it already exists.
            If File.Exists("/var/mail/" & user) Then File.WriteAllText("/var/mail/" & user, "")
        Next
    End Sub

    ' Mails from Alice through postfix and waits until the mail lands in the polled mailbox
    Private Shared Sub Deliver(toAddress As String, subject As String)
        Using smtp As New Net.Mail.SmtpClient("127.0.0.1", 25)
            smtp.Send("Alice <alice@localhost>", toAddress, subject, "Hello SMS " & subject)
        End Using
        ' The subject is unique per test, so finding it in the polled mailbox proves this very
        ' mail arrived.
        WaitFor(Function() Mailbox("mail2sms").Contains(subject))
    End Sub

    ' Starts the service under mono-service in a folder of its own, waits until its timer has run passesBeforeStop
    ' passes, stops it with SIGTERM (OnStop runs the last pass) and returns its event log entries
    Private Shared Function RunService(Optional configure As Func(Of String, String) = Nothing,
                                       Optional passesBeforeStop As Integer = 0) As String
        ' Each run gets a fresh folder, so service.lock, the event log and the edited config never
        ' mix between runs, such as the two runs in one test.
        Dim dir = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(dir)
        File.Copy(Path.Combine(Here, "Mail2SMS.exe"), Path.Combine(dir, "Mail2SMS.exe"))
        Dim config = File.ReadAllText(Path.Combine(Here, "Mail2SMS.exe.config"))
        ' The configure callback receives the shipped config text and returns the text to write.
        ' The password test swaps value="secret" for value="wrong".
        File.WriteAllText(Path.Combine(dir, "Mail2SMS.exe.config"), If(configure Is Nothing, config, configure(config)))
        File.WriteAllText(Path.Combine(dir, "Settings.xml"), Routes)
        Dim start As New ProcessStartInfo("mono-service", "--debug -l:service.lock Mail2SMS.exe") With {
            .WorkingDirectory = dir, .UseShellExecute = False}
        ' The local: event log type writes entries as files under the run folder, which the
        ' function reads back at the end.
        start.EnvironmentVariables("MONO_EVENTLOG_TYPE") = "local:" & Path.Combine(dir, "eventlog")
        Dim log = Path.Combine(dir, "eventlog", "Email2SMSLog")
        Using service = Process.Start(start)
            Threading.Thread.Sleep(3000) ' mono-service takes SIGTERM once the service has started
            ' Each .log file counts as one entry. Waiting for at least passesBeforeStop of them,
            ' up to 90 seconds, lets that many timer passes log before the stop. With 0 it stops
            ' right after the start-up sleep.
            WaitFor(Function() Directory.GetFiles(log, "*.log").Length >= passesBeforeStop, 90)
            Process.Start("kill", "-TERM " & service.Id).WaitForExit()
            Assert.True(service.WaitForExit(60000), "the service did not stop")
        End Using
        ' All entries are joined with LF into one text that the tests search.
        Return String.Join(vbLf, Directory.GetFiles(log, "*.log").Select(AddressOf File.ReadAllText))
    End Function

    <Fact>
    Public Sub ATimerPassTurnsAMailIntoAnSmsAndTheStopRunsALastPass()
        ClearMailboxes()
        Dim subject = Guid.NewGuid().ToString("N")
        Deliver("447700900123@sms.example", subject)

        ' One timer pass plus the pass run by OnStop gives the two "Process completed" entries
        ' counted below.
        Dim summary = RunService(passesBeforeStop:=1)

        ' Single requires exactly one outbox line for this subject, so a duplicate send fails the
        ' test.
        Dim sms = Outbox().Split(ControlChars.Lf).Single(Function(line) line.Contains(subject))
        ' The sender name keeps the space before the angle bracket, matching GetFromName.
        Assert.Contains("""FromName"": ""Alice """, sms)
        Assert.Contains("""FromNumber"": ""447700900000""", sms)
        Assert.Contains("""ToNumber"": ""447700900123""", sms)
        Assert.Contains("""Message"": ""Hello SMS " & subject, sms)
        Assert.Contains("""locale"": ""en-GB""", sms)
        Assert.DoesNotContain("\u0000", sms)
        ' After a successful send, the mail is gone from the polled mailbox.
        Assert.DoesNotContain(subject, Mailbox("mail2sms"))
        WaitFor(Function() Mailbox("alice").Contains("Subject: Message sent"))
        Assert.Contains("Successfully sent message to 447700900123", summary)
        Assert.Equal(2, Text.RegularExpressions.Regex.Matches(summary, "Process completed").Count)
    End Sub

    <Fact>
    Public Sub FailedCallsUnroutedNumbersOtherDomainsAndAWrongPasswordAreReported()
        ClearMailboxes()
        Dim id = Guid.NewGuid().ToString("N")
        ' Prefix 4479 routes to port 9, where nothing listens, so the call fails. Alice gets the
        ' "Message sending failed" reply checked below.
        Deliver("447900000001@sms.example", "dead route " & id)
        Deliver("449900000001@sms.example", "no route " & id)
        ' "12" matches neither route, as both routes need prefix 4477 or 4479.
        Deliver("12@sms.example", "short number " & id)
        Deliver("mail2sms@localhost", "other domain " & id)

        Dim summary = RunService()

        Assert.Contains("No URL found for 449900000001", summary)
        Assert.DoesNotContain("no route " & id, Outbox())
        Assert.Contains("no route " & id, Mailbox("mail2sms"))
        Assert.Contains("No URL found for 12", summary)
        ' The expected text, including its double space, is matched exactly as the service logs
        ' it.
        Assert.Contains("To number doesnt contain  sms.example", summary)
        Assert.Contains("other domain " & id, Mailbox("mail2sms"))
        WaitFor(Function() Mailbox("alice").Contains("Subject: Message sending failed"))
        ' A second run with a changed password reports the failed mailbox login in its event log.
        Assert.Contains("Login Failed", RunService(Function(config) config.Replace("value=""secret""", "value=""wrong""")))
    End Sub

    <Fact>
    Public Sub FromNameAndMailAddressAreSplitAtTheAngleBracket()
        ' Calls the parsing methods directly on a service instance, without the hosts.
        Dim svc As New Mail2SMS.Srvc_Mail2SMS
        Assert.Equal("Alice ", svc.GetFromName("Alice <alice@localhost>"))
        Assert.Equal("alice@localhost", svc.GetMailAddress("Alice <alice@localhost>"))
        ' Without an angle bracket, both methods return the whole address unchanged.
        Assert.Equal("alice@localhost", svc.GetFromName("alice@localhost"))
        Assert.Equal("alice@localhost", svc.GetMailAddress("alice@localhost"))
    End Sub

End Class
