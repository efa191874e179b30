Imports System.IO.Compression
Imports System.Net.Mail
Imports System.Threading
Imports SharedBatteryGUI.OutgoingMessagesClass

''' <summary>
''' All tests in the class share one SmtpServer fixture, so each test tags its subjects with Token
''' and finds its own mails by that text.
''' </summary>
Public Class OutgoingMessagesTests
    Implements IClassFixture(Of SmtpServer)

    Private ReadOnly Smtp As SmtpServer

    Public Sub New(Smtp As SmtpServer)
        Me.Smtp = Smtp
    End Sub

    Private Shared Function NewFolder() As String
        Return Path.Combine(Path.GetTempPath, "ogm-" & Guid.NewGuid.ToString("N"))
    End Function

    ''' <summary>
    ''' Port 0 selects the fixture's server; the failure test passes another port instead. With
    ''' these settings, mails stay buffered for at least three seconds unless Flush is called, as
    ''' the delay test checks.
    ''' </summary>
    Private Function Settings(Optional Port As Integer = 0) As MessageSettingsClass
        Return New MessageSettingsClass With {
            .SMTPServerName = "127.0.0.1", .SMTPServerPort = If(Port = 0, Smtp.Port, Port),
            .eMailAdmins = "admin@example.com", .eMailAlerts = "alert1@example.com;alert2@example.com",
            .eMailReports = "report@example.com", .eMailSender = "sender@example.com",
            .FlushSecondsAfterStart = 0, .Signature = "Signed"}
    End Function

    Private Shared Function Token() As String
        ' Twelve hex digits from a new GUID keep the subjects distinct across tests that share the
        ' server.
        Return Guid.NewGuid.ToString("N").Substring(0, 12)
    End Function

    <Fact>
    Public Sub LoggedAlertIsMailedToItsGroupOnFlush()
        Dim Folder = NewFolder(), Subject = "Alert " & Token()
        Dim Messages As New OutgoingMessagesClass(Folder, Settings)
        ' The constructor is expected to create the three work folders.
        For Each Name In {"AdminLog", "eMailBuffer", "SMSBuffer"}
            Assert.True(Directory.Exists(Path.Combine(Folder, Name)))
        Next
        ' Log buffers the alert as a single .mail file under eMailBuffer\Alert; Flush sends it and
        ' removes the file.
        Messages.Log(MessageTypeEnum.Alert, Subject, "Cell 3 at 70C", EventLogEntryType.Warning, 7)
        Assert.Single(Directory.GetFiles(Path.Combine(Folder, "eMailBuffer", "Alert"), "*.mail"))
        Messages.Flush()
        Dim Mail = Smtp.WaitFor(Subject, 2)
        Assert.Equal(Subject, Mail.Header("Subject"))
        ' The semicolon-separated Alerts setting becomes a comma-separated To header.
        Assert.Equal("alert1@example.com, alert2@example.com", Mail.Header("To"))
        Assert.Equal("sender@example.com", Mail.Header("From"))
        Assert.Equal("Warning", Mail.Header("X-SolreVex-EventType"))
        Assert.Equal("7", Mail.Header("X-SolreVex-EventID"))
        ' The body starts with the event type between bars, followed by the subject. Line endings
        ' are normalised because SMTP carries CRLF; the signature follows the usual "-- "
        ' separator line.
        Assert.Contains("|Warning| " & Subject & vbLf & "Cell 3 at 70C", Mail.Text.Replace(vbCrLf, vbLf))
        Assert.Contains("-- " & vbLf & "Signed", Mail.Text.Replace(vbCrLf, vbLf))
        Assert.Empty(Directory.GetFiles(Path.Combine(Folder, "eMailBuffer", "Alert"), "*.mail"))
        Assert.Contains(Subject, Messages.AdminLog(Messages.AdminLogList()(0)))
        ' Settings are already given in the constructor, so a second SetSettings is expected to
        ' throw ApplicationException.
        Assert.Throws(Of ApplicationException)(Sub() Messages.SetSettings(Settings))
    End Sub

    <Fact>
    Public Sub BatchGoesAsOneMailAndDirectGoesAlone()
        Dim T = Token()
        Dim Messages As New OutgoingMessagesClass(NewFolder(), Settings)
        Messages.Queue(MessageTypeEnum.Report, "", "", "Report one " & T, "1")
        ' The pause makes report two strictly later, so it is the "latest" named in the batch
        ' subject.
        Thread.Sleep(20)
        Messages.Queue(MessageTypeEnum.Report, "", "", "Report two " & T & vbCrLf & "second line", "2")
        ' Direct mail goes out without Flush, while both reports stay buffered until Flush.
        Messages.Queue(MessageTypeEnum.Direct, "boss@example.com", "me@example.com", "Direct " & T, "to you")
        Dim Direct = Smtp.WaitFor("Direct " & T, 10)
        Assert.Equal("boss@example.com", Direct.Header("To"))
        Assert.Equal("me@example.com", Direct.Header("From"))
        Assert.Empty(Smtp.Mails("Report two " & T))
        Messages.Flush()
        ' The batch subject names the latest subject with its line break turned into a space. Both
        ' reports go to the Reports group in exactly one mail.
        Dim Batch = Smtp.WaitFor(T & " second line", 2)
        Assert.Equal("Multiple messages, latest: Report two " & T & " second line", Batch.Header("Subject"))
        Assert.Equal("report@example.com", Batch.Header("To"))
        Assert.Contains("Report one " & T, Batch.Text)
        Assert.Single(Smtp.Mails(T & " second line"))
    End Sub

    <Fact>
    Public Sub AttachmentsArriveZippedWhenAsked()
        Dim T = Token(), Folder = NewFolder()
        Directory.CreateDirectory(Folder)
        File.WriteAllText(Path.Combine(Folder, "file.txt"), "from a file")
        Dim Plain = Settings()
        Plain.ZipAttachments = False
        Dim Messages As New OutgoingMessagesClass(Folder, Plain)
        ' The three attachments come from a text, a byte array and a file on disk.
        Dim Files As New List(Of AttachmentClass) From {
            New AttachmentClass("C:\dir/a.txt", "text å"),
            New AttachmentClass("b.bin", New Byte() {1, 2, 3}),
            New AttachmentClass("file.txt", New FileInfo(Path.Combine(Folder, "file.txt")))}
        Messages.Queue(MessageTypeEnum.Administrative, "", "", "Loose " & T, "", Files, False)
        Messages.Flush()
        Dim Loose = Smtp.WaitFor("Loose " & T, 2)
        ' "C:\dir/a.txt" arrives as "C--dir-a.txt": the colon, the backslash and the slash each
        ' become a dash.
        Assert.Equal({"C--dir-a.txt", "b.bin", "file.txt"}, Loose.Attachments.Keys)
        Assert.Equal({1, 2, 3}, Loose.Attachments("b.bin").Select(Function(B) CInt(B)))
        Assert.Equal("from a file", Text.Encoding.UTF8.GetString(Loose.Attachments("file.txt")))

        Messages.Queue(MessageTypeEnum.Administrative, "", "", "Zipped " & T, "", Files, True)
        Messages.Queue(MessageTypeEnum.Alert, "", "", "One " & T, "", Files(1), True)
        Messages.Flush()
        ' With zipping asked, several attachments go as one archive named after their count,
        ' MultipleFiles(3).zip. A single attachment becomes its own name plus .zip.
        Dim Zip = Smtp.WaitFor("Zipped " & T, 2).Attachments("MultipleFiles(3).zip")
        Using Archive As New ZipArchive(New MemoryStream(Zip))
            Assert.Equal({"C--dir-a.txt", "b.bin", "file.txt"}, Archive.Entries.Select(Function(E) E.Name))
            Using Reader As New StreamReader(Archive.GetEntry("C--dir-a.txt").Open)
                ' StreamReader reads UTF-8 by default, so this checks that å was stored as UTF-8.
                Assert.Equal("text å", Reader.ReadToEnd)
            End Using
        End Using
        Assert.Equal({"b.bin.zip"}, Smtp.WaitFor("One " & T, 2).Attachments.Keys)
    End Sub

    <Fact>
    Public Sub DelaysHoldBatchesUntilFlushOrFlushTimer()
        Dim T = Token()
        ' Delayed uses the default settings, Spaced has no delay before its first mail, and
        ' FlushedByTimer flushes one second after start.
        Dim Delayed As New OutgoingMessagesClass(NewFolder(), Settings)
        Dim Between = Settings()
        Between.TimeToDelayFirstEMail_s = 0
        Dim Spaced As New OutgoingMessagesClass(NewFolder(), Between)
        Dim Timed = Settings()
        Timed.FlushSecondsAfterStart = 1
        Dim FlushedByTimer As New OutgoingMessagesClass(NewFolder(), Timed)
        FlushedByTimer.Queue(MessageTypeEnum.Alert, "", "", "Timer " & T, "")
        Delayed.Queue(MessageTypeEnum.Alert, "", "", "First delay " & T, "")
        Spaced.Queue(MessageTypeEnum.Alert, "", "", "Sent at once " & T, "")
        ' Only the timer-flushed mail and Spaced's undelayed first mail arrive without Flush.
        ' Spaced's next mail then has to wait out the time between mails.
        Smtp.WaitFor("Timer " & T, 5)
        Smtp.WaitFor("Sent at once " & T, 5)
        Spaced.Queue(MessageTypeEnum.Alert, "", "", "Time between " & T, "")
        ' Nothing arrives within three seconds, so both waits are longer than that. Flush then
        ' sends both mails anyway.
        Thread.Sleep(3000)
        Assert.Empty(Smtp.Mails("First delay " & T))
        Assert.Empty(Smtp.Mails("Time between " & T))
        Delayed.Flush()
        Spaced.Flush()
        Smtp.WaitFor("First delay " & T, 2)
        Smtp.WaitFor("Time between " & T, 2)
    End Sub

    <Fact>
    Public Sub FailedSendKeepsFilesAndBacksOff()
        Dim Folder = NewFolder(), Subject = "Kept " & Token()
        ' The test expects no server on a port from FreePort, so the send fails.
        Dim Messages As New OutgoingMessagesClass(Folder, Settings(SmtpServer.FreePort))
        Messages.Queue(MessageTypeEnum.Alert, "", "", Subject, "")
        Messages.Flush()
        ' The failed mail stays buffered, and the admin log records the error with a 100 s
        ' back-off.
        Assert.Single(Directory.GetFiles(Path.Combine(Folder, "eMailBuffer", "Alert"), "*.mail"))
        Assert.Contains("|Error|" & vbTab & "SendeMails. Waiting 100s.", Messages.AdminLog(Messages.AdminLogList()(0)))

        ' Direct mail sent by the timer honours its back-off too, and is not retried every tick.
        Dim DirectFolder = NewFolder()
        Dim Direct As New OutgoingMessagesClass(DirectFolder, Settings(SmtpServer.FreePort))
        Direct.Queue(MessageTypeEnum.Direct, "boss@example.com", "", Subject, "")
        ' Counts "Waiting 100s." over all admin log files; splitting on that text gives one more
        ' piece than it has occurrences.
        Dim Waits = Function() Directory.GetFiles(Path.Combine(DirectFolder, "AdminLog")).Sum(
            Function(F) File.ReadAllText(F).Split({"Waiting 100s."}, StringSplitOptions.None).Length - 1)
        ' After the first failed timer send is logged, four more seconds with exactly one entry
        ' show that no retry happens inside the back-off.
        SmtpServer.Poll(Function() If(Waits() > 0, "", Nothing), "No failed direct send", 10)
        Thread.Sleep(4000)
        Assert.Equal(1, Waits())
        Assert.Single(Directory.GetFiles(Path.Combine(DirectFolder, "eMailBuffer"), "*.mail", SearchOption.AllDirectories))
    End Sub

    <Fact>
    Public Sub QueueReturnsItsReasons()
        Dim Folder = NewFolder()
        ' Without settings, Queue returns its reason as text instead of throwing. OnlyLogFile
        ' needs no mail settings and returns an empty string.
        Dim Unconfigured As New OutgoingMessagesClass(Folder)
        ' A planted older log checks that AdminLogList lists today's UTC log first and the older
        ' one after it.
        File.WriteAllText(Path.Combine(Folder, "AdminLog", "2020-01-01.log"), "old")
        Assert.Equal("No SMTPServerName.", Unconfigured.Queue(MessageTypeEnum.Alert, "", "", "s", "b"))
        Assert.Equal("", Unconfigured.Queue(MessageTypeEnum.OnlyLogFile, "", "", "Only file", "b"))
        Assert.Equal({DateTime.UtcNow.ToString("yyyy-MM-dd"), "2020-01-01"}, Unconfigured.AdminLogList())
        Assert.Contains("Only file", Unconfigured.AdminLog(Unconfigured.AdminLogList()(0)))
        Dim NoGroups As New OutgoingMessagesClass(NewFolder())
        ' The three group address lists are Nothing, so each group type reports its own missing
        ' list. Direct mail fails instead on a bad To or From address.
        NoGroups.SetSettings("127.0.0.1", Smtp.Port, CType(Nothing, String()), Nothing, Nothing, "sender@example.com", 10, 100, 300, True, False)
        Assert.Equal("No eMailAdmins.", NoGroups.Queue(MessageTypeEnum.Administrative, "", "", "s", "b"))
        Assert.Equal("No eMailAlerts.", NoGroups.Queue(MessageTypeEnum.Alert, "", "", "s", "b"))
        Assert.Equal("No eMailReports.", NoGroups.Queue(MessageTypeEnum.Report, "", "", "s", "b"))
        Assert.NotEqual("", NoGroups.Queue(MessageTypeEnum.Direct, "no address", "", "s", "b"))
        Assert.NotEqual("", NoGroups.Queue(MessageTypeEnum.Direct, "boss@example.com", "no sender", "s", "b"))
        ' Refused messages leave no .mail file in the buffer.
        Assert.Empty(Directory.GetFiles(NoGroups.eMailBufferFolder, "*.mail", SearchOption.AllDirectories))
    End Sub

    <Fact>
    Public Sub RepeatsAreMutedAfterTheSecond()
        Dim T = Token()
        Dim Messages As New OutgoingMessagesClass(NewFolder(), Settings)
        ' Three identical alerts: the mail carries the subject twice, the second time marked as
        ' muted for 300 s, and the third is left out. GetLatestMessages still lists all three.
        For Each Body In {"same", "same", "same"}
            Messages.Log(MessageTypeEnum.Alert, "Repeat " & T, Body)
        Next
        Messages.Log(MessageTypeEnum.Report, "Other " & T, "")
        Messages.Flush()
        Dim Mail = Smtp.WaitFor("Repeat " & T, 2)
        Assert.Equal(2, Mail.Text.Split({"Repeat " & T}, StringSplitOptions.None).Length - 1)
        Assert.Contains("(This message will be muted for 300s)", Mail.Text)
        Assert.Equal(3, Messages.GetLatestMessages(MessageTypeEnum.Alert).Count)
        Assert.Equal("Other " & T, Messages.GetLatestMessages(MessageTypeEnum.Report).Single.Subject)
        ' Default lists every type together: three alerts plus one report.
        Assert.Equal(4, Messages.GetLatestMessages(MessageTypeEnum.Default).Count)
    End Sub

    <Fact>
    Public Sub TryToLogWithAndWithoutInstance()
        Dim Subject = "Fallback " & Token()
        Dim Messages As New OutgoingMessagesClass(NewFolder(), Settings)
        ' With an instance, the message is mailed to the admins. Without one, it is written as a
        ' .txt file in a temp folder.
        OutgoingMessagesClass.TryToLog(Subject, "with instance", Messages)
        Assert.Equal("admin@example.com", Smtp.WaitFor(Subject, 2).Header("To"))
        ' The fallback folder is the temp path plus the started program's file name, extension
        ' included.
        Dim TempFolder = Path.Combine(Path.GetTempPath, New FileInfo(Environment.GetCommandLineArgs(0)).Name)
        OutgoingMessagesClass.TryToLog(Subject, "without instance", Nothing)
        Assert.Contains(Directory.GetFiles(TempFolder, "*.txt"), Function(F) File.ReadAllText(F).Contains(Subject & Environment.NewLine & "without instance"))
    End Sub

    <Fact>
    Public Sub LocalEventLogGetsTheEntry()
        Dim EventFolder = NewFolder(), Subject = "Event " & Token()
        ' Mono reads MONO_EVENTLOG_TYPE and keeps a local, file-based event log in this folder, so
        ' the entry can be found as a file under Application.
        Environment.SetEnvironmentVariable("MONO_EVENTLOG_TYPE", "local:" & EventFolder)
        Dim WithEventLog = Settings()
        WithEventLog.UseLocalEventLog = True
        WithEventLog.MuteAlarmFor_s = 0
        Dim Messages As New OutgoingMessagesClass(NewFolder(), WithEventLog)
        Messages.Log(MessageTypeEnum.Alert, Subject, "body")
        Assert.Contains(Directory.GetFiles(Path.Combine(EventFolder, "Application"), "*", SearchOption.AllDirectories), Function(F) File.ReadAllText(F).Contains(Subject))
    End Sub

    <Fact>
    Public Sub AddressesParseAndReportBadOnes()
        Dim Addresses = OutgoingMessagesClass.StringToeMailAddresses("a@example.com; b@example.com;")
        ' Spaces after separators are dropped, and every address is followed by a semicolon,
        ' including the last.
        Assert.Equal("a@example.com;b@example.com;", OutgoingMessagesClass.eMailAddressesToString(Addresses))
        Assert.Equal("x;y;", OutgoingMessagesClass.StringsToAddressString(New List(Of String) From {"x", "y"}))
        ' Every bad entry is named in the single ArgumentException, not just the first one.
        Dim Bad = Assert.Throws(Of ArgumentException)(Function() OutgoingMessagesClass.StringToeMailAddresses("ok@example.com;no at;also bad"))
        Assert.Contains("no at", Bad.Message)
        Assert.Contains("also bad", Bad.Message)
    End Sub

End Class
