' Queues outgoing mail and SMS as XML files under a work folder and sends them later from
' background timers. Administrative, alert and report messages are batched per recipient group,
' and direct mail is batched per recipient. Each group folder keeps a FirstReceived marker and a
' LastSent marker, which delay the first send and space out later ones. Log feeds the queue: it
' mutes repeated messages, writes daily admin log files and the Windows event log, and keeps a
' short in-memory history. SetSettings must be called once per instance before any timer starts,
' and MessageSettingsClass holds every tunable value along with encrypted secrets.
Imports System.ComponentModel
Imports System.DateTime
Imports System.Globalization
Imports System.IO
Imports System.IO.Compression
Imports System.Net.Mail
Imports System.Text
Imports System.Threading
Imports System.Web
Imports System.Xml.Serialization

''' <summary>
''' Every buffer, log and marker path is built from WorkFolder. One instance should own a work
''' folder, because the locks are per instance while the files are shared on disk.
''' </summary>
Public Class OutgoingMessagesClass


  ''' <summary>
  ''' Fallback address used where a configured address cannot be parsed, and in GetDummy settings.
  ''' </summary>
  Public Const ExampleAddress As String = "invalid@example.com"

  ''' <summary>
  ''' Replaced once by SetSettings. Until then it is a default MessageSettingsClass with no SMTP
  ''' server, so Queue returns early for every mail type.
  ''' </summary>
  Private ActiveSettings As MessageSettingsClass
  ''' <summary>
  ''' Stored without a trailing backslash, because every folder function below appends its own
  ''' separator.
  ''' </summary>
  Private ReadOnly WorkFolder As String

  ''' <summary>
  ''' Guards LatestMessagesList for both the writer in PutLatestMessage and the snapshot copies in
  ''' GetLatestMessages.
  ''' </summary>
  Private ReadOnly LatestMessagesListLock As New Object
  ''' <summary>
  ''' Held in arrival order, oldest first, which lets pruning stop at the first entry that is still
  ''' fresh.
  ''' </summary>
  Private ReadOnly LatestMessagesList As New List(Of LatestMessageClass)
  ''' <summary>
  ''' Held while appending in Queue and while reading in AdminLog, so a reader never sees half of an
  ''' entry.
  ''' </summary>
  Private ReadOnly AdminLogFilesLock As New Object

  ''' <summary>
  ''' Direct mail goes to one folder per recipient named with this prefix, and both
  ''' SendPendingMessages and SendeMails recognise those folders by it.
  ''' </summary>
  Private Const DirectFolderPrefix As String = "Direct-"
  ''' <summary>
  ''' Serializes the timer's send pass with Flush, so two passes never read and delete the same
  ''' buffer files.
  ''' </summary>
  Private ReadOnly eMailsPendingLock As New Object

  ''' <summary>
  ''' One-shot timers: each handler restarts its own timer when it finishes, so passes never
  ''' overlap, and a handler that does not restart it leaves it stopped.
  ''' </summary>
  Private WithEvents PendingMessages As New Timers.Timer
  ''' <summary>
  ''' Fires once after FlushSecondsAfterStart and then, if FlushEveryMinutes is set, repeatedly at
  ''' that period.
  ''' </summary>
  Private WithEvents FlushTimer As New Timers.Timer
  ''' <summary>
  ''' Restarted after every SMS pass, after 2.5 s normally or after 100 s when a send failed.
  ''' </summary>
  Private WithEvents PendingSMS As New Timers.Timer

#Region "Mail operations."
  ''' <summary>
  ''' Marker files are written inside each buffer subfolder and hold a serialized UTC Date. When a
  ''' marker is missing or unreadable, the Date(1) tick value is used, which counts as long ago.
  ''' </summary>
  Private Const FileNameLastSent As String = "LastSent.bin"
  Private ReadOnly LastSentLock As New Object
  Private Const FileNameFirstReceived As String = "FirstReceived.bin"
  Private ReadOnly FirstReceivedLock As New Object
#End Region

  ''' <summary>
  ''' Splits on ';' and skips blank parts, so a string with an empty entry between two addresses and
  ''' a trailing ';' gives two addresses. Every bad entry is collected first and then reported in a
  ''' single ArgumentException, so one typo rejects the whole string.
  ''' </summary>
  Public Shared Function StringToeMailAddresses(Input As String) As List(Of MailAddress)
    Dim Result As New List(Of MailAddress)
    Dim Errors As String = String.Empty

    ' Input must not be Nothing, because Split is called on it directly.
    For Each eMail As String In Input.Split(";"c)
      Try
        If eMail.Trim.Length > 0 Then Result.Add(New MailAddress(eMail))
      Catch ex As Exception
        Errors &= eMail & " " & ex.Message
      End Try
    Next

    If Errors.Length > 0 Then Throw New ArgumentException(Errors)
    Return Result
  End Function

  ''' <summary>
  ''' Writes ';' after every address, so the output always ends in ';' unless the list is empty.
  ''' StringToeMailAddresses reads it back, because blank parts are skipped.
  ''' </summary>
  Public Shared Function eMailAddressesToString(Input As List(Of MailAddress)) As String
    Dim Result As String = String.Empty
    For Each eMail As MailAddress In Input
      Result &= eMail.Address & ";"
    Next
    Return Result
  End Function

  ''' <summary>
  ''' Uses the same trailing ';' format as eMailAddressesToString. A Nothing list throws on For
  ''' Each, so callers must pass an empty list instead.
  ''' </summary>
  Public Shared Function StringsToAddressString(Input As List(Of String)) As String
    Dim Result As String = String.Empty
    For Each EMail In Input
      Result &= EMail & ";"
    Next
    Return Result
  End Function
#Region "Files"
  ''' <summary>
  ''' Daily admin log files, named yyyy-MM-dd.log by LogToFile.
  ''' </summary>
  Public Function AdminLogFolder() As String
    Return WorkFolder & "\AdminLog\"
  End Function

  ''' <summary>
  ''' Holds one subfolder per recipient group or per direct recipient, and each subfolder holds
  ''' .mail files plus its marker files.
  ''' </summary>
  Public Function eMailBufferFolder() As String
    Return WorkFolder & "\eMailBuffer\"
  End Function

  Private Function SMSBufferFolder() As String
    Return WorkFolder & "\SMSBuffer\"
  End Function
#End Region
  ''' <summary>
  ''' Creates all three folders at once. When no settings are given, defaults are used and no timer
  ''' is started, so nothing is sent until SetSettings is called.
  ''' </summary>
  Public Sub New(WorkFolder As String, Optional MessageSettings As MessageSettingsClass = Nothing)
    Me.WorkFolder = WorkFolder.TrimEnd("\"c)
    Directory.CreateDirectory(AdminLogFolder)
    Directory.CreateDirectory(eMailBufferFolder)
    Directory.CreateDirectory(SMSBufferFolder)
    ' The default settings have an empty SMTPServerName, so Queue only writes log files until real
    ' settings arrive.
    If MessageSettings Is Nothing Then
      ActiveSettings = New MessageSettingsClass
    Else
      SetSettings(MessageSettings)
    End If
  End Sub

#Region "Settings"
  ''' <summary>
  ''' Turns Nothing arrays into empty lists, so the list overload never loops over Nothing.
  ''' </summary>
  Public Sub SetSettings(SMTPServerName As String, SMTPServerPort As Integer, eMailAdmins As String(), eMailAlerts As String(), eMailReports As String(), eMailSender As String,
                            TimeToDelayFirstEMail_s As Integer, TimeBetweenEMails_s As Integer, MuteAlarmFor_s As Integer, SendDirectImmediately As Boolean, UseLocalEventLog As Boolean)
    Dim Admins As New List(Of String)
    If eMailAdmins IsNot Nothing Then
      Admins.AddRange(eMailAdmins)
    End If

    Dim Alerts As New List(Of String)
    If eMailAlerts IsNot Nothing Then
      Alerts.AddRange(eMailAlerts)
    End If

    Dim Report As New List(Of String)
    If eMailReports IsNot Nothing Then
      Report.AddRange(eMailReports)
    End If
    SetSettings(SMTPServerName, SMTPServerPort, Admins, Alerts, Report, eMailSender, TimeToDelayFirstEMail_s, TimeBetweenEMails_s, MuteAlarmFor_s, SendDirectImmediately, UseLocalEventLog)
  End Sub

  ''' <summary>
  ''' Builds a fresh MessageSettingsClass. Address lists pass through StringsToAddressString and the
  ''' property setters, so an invalid address throws ArgumentException here, before any settings are
  ''' applied.
  ''' </summary>
  Public Sub SetSettings(SMTPServerName As String, SMTPServerPort As Integer, eMailAdmins As List(Of String), eMailAlerts As List(Of String), eMailReports As List(Of String), eMailSender As String,
                            TimeToDelayFirstEMail_s As Integer, TimeBetweenEMails_s As Integer, MuteAlarmFor_s As Integer, SendDirectImmediately As Boolean, UseLocalEventLog As Boolean)
    Dim NewSettings As New MessageSettingsClass
    NewSettings.SMTPServerName = SMTPServerName
    NewSettings.SMTPServerPort = SMTPServerPort

    NewSettings.TimeToDelayFirstEMail_s = TimeToDelayFirstEMail_s
    NewSettings.TimeBetweenEMails_s = TimeBetweenEMails_s
    NewSettings.MuteAlarmFor_s = MuteAlarmFor_s
    NewSettings.SendDirectImmediately = SendDirectImmediately

    ' The setter parses the joined string back into MailAddress lists that SendeMails uses
    ' directly.
    NewSettings.eMailAdmins = StringsToAddressString(eMailAdmins)
    NewSettings.eMailAlerts = StringsToAddressString(eMailAlerts)
    NewSettings.eMailReports = StringsToAddressString(eMailReports)
    NewSettings.eMailSender = eMailSender

    NewSettings.UseLocalEventLog = UseLocalEventLog

    SetSettings(NewSettings)
  End Sub

  ''' <summary>
  ''' The Static flag lives per instance, so a second call on the same object throws before anything
  ''' changes, and the timers are started exactly once.
  ''' </summary>
  Public Sub SetSettings(Settings As MessageSettingsClass)
    Static Locker As New Object
    SyncLock Locker
      ' Set inside the lock, so two threads racing here cannot both pass the check.
      Static DoneBefore As Boolean = False
      If DoneBefore Then Throw New ApplicationException("Can only set OutgoingMessages settings once")
      DoneBefore = True
    End SyncLock

    ActiveSettings = Settings

    ' The first checks happen 2.5 s after settings arrive. Each handler then reschedules itself.
    StartPendingMessages(2500)
    StartPendingSMS(2500)

    ' FlushSecondsAfterStart takes priority for the first tick. For example, 20 s and 5 min give a
    ' flush at 20 s, and FlushTimer_Elapsed then repeats it every 300,000 ms.
    If ActiveSettings.FlushSecondsAfterStart > 0 Then
      StartFlushTimer(ActiveSettings.FlushSecondsAfterStart * 1000)
    ElseIf ActiveSettings.FlushEveryMinutes > 0 Then
      StartFlushTimer(ActiveSettings.FlushEveryMinutes * 60000)
    Else
      ' With both flush settings at 0 the timer is disposed, and Flush then only runs when called
      ' directly.
      FlushTimer.Dispose()
    End If
  End Sub
#End Region

  ''' <summary>
  ''' Trims and null-guards the text, then either queues and event-logs it right away or passes it
  ''' through the mute filter first. The latest-message history always receives the unmuted text,
  ''' even when mail is suppressed.
  ''' </summary>
  Public Sub Log(MessageType As MessageTypeEnum, Subject As String, Body As String, Optional EventLogEntryType As EventLogEntryType = EventLogEntryType.Information, Optional EventID As UShort = 22)
    If Subject Is Nothing Then Subject = String.Empty
    If Body Is Nothing Then Body = String.Empty
    Subject = Subject.Trim
    Body = Body.Trim
    ' A zero mute time sends every repeat, and SeenBefore is not called at all.
    If ActiveSettings.MuteAlarmFor_s <= 0 Then
      ' If no muting.
      Queue(MessageType, String.Empty, String.Empty, Subject, Body, EventLogEntryType, EventID)
      ToEventLog(Subject & vbCrLf & Body, EventLogEntryType, EventID)
    Else
      ' If muting.
      Dim Message As New MessageClass With {
        .Type = MessageType,
        .EventLogEntryType = EventLogEntryType,
        .Subject = Subject,
        .Body = Body
      }
      ' Within MuteAlarmFor_s of the first sighting, identical messages get First, then Second,
      ' then Third for every further repeat.
      Dim SeenBeforeValue As SeenBeforeEnum = SeenBefore(Message)
      ' The note is added to the queued copy only. The event log and the latest-message history
      ' get the original Body.
      If SeenBeforeValue = SeenBeforeEnum.Second Then Message.Body = Message.Body & vbCrLf & " (This message will be muted for " & ActiveSettings.MuteAlarmFor_s.ToString & "s)"
      ' For example, with MuteAlarmFor_s = 300, three identical alarms in five minutes send the
      ' first, send the second with the note, and drop the third and any later ones until the
      ' first entry expires.
      If SeenBeforeValue = SeenBeforeEnum.First OrElse SeenBeforeValue = SeenBeforeEnum.Second Then      ' Do not send same if send in last MuteAlarmFor_s.
        Queue(Message.Type, String.Empty, String.Empty, Message.Subject, Message.Body, EventLogEntryType, EventID)
        ToEventLog(Subject & vbCrLf & Body, EventLogEntryType, EventID)
      End If
    End If
    ' Runs for muted messages too, so a status page still shows every occurrence.
    PutLatestMessage(MessageType, Subject, Body)
  End Sub
  ''' <summary>
  ''' Keeps a per-instance history of recent messages and compares them by ToString text. The
  ''' returned value advances the stored entry's state, so each call on a repeat moves that entry
  ''' forward once.
  ''' </summary>
  Private Function SeenBefore(Message As MessageClass) As SeenBeforeEnum
    Static History As New List(Of MessageClass)
    Static Locker As New Object
    SyncLock Locker
      ' Entries expire by the TimeStamp of their first sighting, not by the latest repeat. After
      ' the window ends a repeat counts as First again and is sent.
      Dim Cutoff As Date = UtcNow - TimeSpan.FromSeconds(ActiveSettings.MuteAlarmFor_s)
      Dim I As Integer = 0
      While I < History.Count
        If History(I).TimeStamp < Cutoff Then
          History.RemoveAt(I)
        Else
          I += 1
        End If
      End While

      ' Only the first matching entry is used, which works because a message is added to the
      ' history only when nothing matched.
      For Each Item In History
        If Item.ToString = Message.ToString Then
          Select Case Item.SeenBefore
            Case SeenBeforeEnum.First
              Item.SeenBefore = SeenBeforeEnum.Second
              Return SeenBeforeEnum.Second
            Case SeenBeforeEnum.Second
              Item.SeenBefore = SeenBeforeEnum.Third
              Return SeenBeforeEnum.Third
            Case SeenBeforeEnum.Third
              Return SeenBeforeEnum.Third
          End Select
        End If
      Next

      ' A copy is stored so that later changes to the caller's Message, such as the appended mute
      ' note, cannot alter the history key.
      History.Add(DeepCopy(Message))
      Return SeenBeforeEnum.First
    End SyncLock

  End Function

  ''' <summary>
  ''' Round-trips through XmlSerializer, so only public, serializable, non-XmlIgnore members survive
  ''' the copy. For example, a MessageClass copy always comes back with SeenBefore = First.
  ''' </summary>
  Private Shared Function DeepCopy(Obj As Object) As Object
    Dim Serializer As New XmlSerializer(Obj.GetType)
    Dim MemoryStream As New MemoryStream
    Serializer.Serialize(MemoryStream, Obj)
    MemoryStream.Position = 0
    Return Serializer.Deserialize(MemoryStream)
  End Function
#Region "TryToLog"
  ''' <summary>
  ''' Logs and then ends the whole process with ExitCode, so nothing queued after this call is sent.
  ''' </summary>
  Public Shared Sub TryToLogAndExit(Subject As String, Message As String, ExitCode As Integer, ByRef OGM As OutgoingMessagesClass)
    TryToLog(Subject, Message, OGM)
    Environment.Exit(ExitCode)
  End Sub
  ' If no OGM in edgecases like startup.
  Public Shared Sub TryToLog(Subject As String, Message As String, ByRef OGM As OutgoingMessagesClass)
    Static Locker As New Object
    SyncLock Locker
      Console.WriteLine(Message)
      ' With an instance, the entry is logged as an Administrative error and flushed at once,
      ' because the process may exit right after.
      If OGM IsNot Nothing Then
        OGM.Log(MessageTypeEnum.Administrative, Subject, Message, Diagnostics.EventLogEntryType.Error)
        OGM.Flush()
      Else
        Try
          ' Without an instance, each call writes a separate text file named by a new GUID into a
          ' temp subfolder named after the executable. Any failure there is ignored.
          Dim AppName As String = String.Empty
          Try
            AppName = New FileInfo(Environment.GetCommandLineArgs(0)).Name
          Catch ex As Exception
            AppName = "OutgoingMessagesTryToLogAndExit"
          End Try
          Dim TempPath As String = My.Computer.FileSystem.SpecialDirectories.Temp.TrimEnd("\"c) & "\" & AppName & "\"
          IO.Directory.CreateDirectory(TempPath)
          Using SW As New StreamWriter(TempPath & hString.NewCleanGUID & ".txt", False)
            ' The UTC time is formatted with the fixed da-DK culture, not with the settings
            ' culture, because no settings exist on this path.
            SW.WriteLine(UtcNow.ToString(New CultureInfo("da-DK")))
            SW.WriteLine(Subject)
            SW.WriteLine(Message)
          End Using
        Catch ex As Exception

        End Try
      End If

    End SyncLock
  End Sub
#End Region
  ''' <summary>
  ''' Records the message for GetLatestMessages and prunes entries older than
  ''' KeepMessagesInMemoryForSeconds. SkipFactor lets the first ten calls of each instance store a
  ''' message even when keeping is off.
  ''' </summary>
  Private Sub PutLatestMessage(MessageType As MessageTypeEnum, Subject As String, Body As String)
    ' Rydder op, så der højst er en besked der er X 1/10 eller mindre gammel.
    Static SkipFactor As Integer = 10
    ' Once SkipFactor reaches 0, a zero keep time stops all further storing, so with keeping off
    ' only those first ten messages stay in memory.
    If SkipFactor > 0 Then
      SkipFactor -= 1
    ElseIf ActiveSettings.KeepMessagesInMemoryForSeconds = 0 Then
      Exit Sub
    End If

    Dim NewOne As New LatestMessageClass With {
      .MessageType = MessageType,
      .Subject = Subject,
      .Body = Body
    }
    ' The list is shared with GetLatestMessages on other threads.
    SyncLock LatestMessagesListLock
      LatestMessagesList.Add(NewOne)
    End SyncLock

    ' Pruning runs on every 11th stored message, because SkipDelete counts 10 down to -1 before it
    ' resets, which saves walking the list on every call.
    Static SkipDelete As Integer = 10
    SkipDelete -= 1
    If SkipDelete < 0 Then
      SkipDelete = 10
      Dim Cutoff As Date = UtcNow - TimeSpan.FromSeconds(ActiveSettings.KeepMessagesInMemoryForSeconds)
      SyncLock LatestMessagesListLock
        ' The list cannot be empty on the first pass, because an entry was just added. Removal
        ' stops at the first entry newer than Cutoff, which relies on the list being in arrival
        ' order.
        Do
          If LatestMessagesList(0).TimeStampUTC >= Cutoff Then Exit Do
          LatestMessagesList.RemoveAt(0)
        Loop While LatestMessagesList.Count > 0
      End SyncLock
    End If
  End Sub

  ''' <summary>
  ''' Returns a deep copy made under the lock, so callers can read or change the result while new
  ''' messages keep arriving.
  ''' </summary>
  Public Function GetLatestMessages(MessageType As MessageTypeEnum) As List(Of LatestMessageClass)
    Dim Result As List(Of LatestMessageClass)
    SyncLock LatestMessagesListLock
      If MessageType = MessageTypeEnum.Default Then
        ' Default selects every message type. Any other value filters to that type only.
        Result = DeepCopy(LatestMessagesList)
      Else
        Dim Subset As New List(Of LatestMessageClass)
        For Each Item In LatestMessagesList
          If Item.MessageType = MessageType Then Subset.Add(Item)
        Next
        Result = DeepCopy(Subset)
      End If
    End SyncLock
    Return Result
  End Function

#Region "EventLog"
  ' Log locally, using the product name as event source.
  Private Sub ToEventLog(Message As String, EventLogEntryType As EventLogEntryType, ID As UShort)
    ' EventLogging and AppName are Static, so they persist for this instance across calls.
    Static Locker As New Object
    SyncLock Locker
      Static EventLogging As Boolean = True
      ' Once a write has failed, event logging stays off for the lifetime of the instance.
      If EventLogging = False OrElse ActiveSettings.UseLocalEventLog = False Then Exit Sub

      ' An empty message is replaced with the word Nothing before writing.
      If Message Is Nothing OrElse Message.Length = 0 Then Message = "Nothing"

      ' The product name is looked up once and reused as the event source name. If the lookup
      ' throws, the error text becomes the source name.
      Static AppName As String = String.Empty
      If AppName = String.Empty Then
        Try
          AppName = My.Application.Info.ProductName
        Catch ex As Exception
          AppName = "Unknown: " & ex.Message
        End Try
      End If

      Try
        ' WriteEntry needs the event source to exist already. Creating it requires administrator
        ' rights, which the logged hint explains.
        Diagnostics.EventLog.WriteEntry(AppName, Message, EventLogEntryType, ID)
      Catch ex As Exception
        ' Cleared before Log runs, because Log calls back into this method on the same thread. The
        ' lock is re-entrant, and the flag makes that inner call return at once instead of failing
        ' again.
        EventLogging = False
        Log(MessageTypeEnum.Administrative, "Cannot write local eventlog. (You may need to run ""eventcreate.exe /l APPLICATION /so " & AppName & " /t INFORMATION /d ""Create event source"" /id " & ID.ToString & """ once as administrator.)", ex.Message, EventLogEntryType.Error)
      End Try

    End SyncLock

  End Sub
#End Region
#Region "Queue messages"
  ''' <summary>
  ''' Overloads for no attachment and for one attachment. They build the list and forward to the
  ''' full Queue.
  ''' </summary>
  Public Function Queue(Type As MessageTypeEnum, Recipient As String, Sender As String, Subject As String, Body As String, Optional EventLogEntryType As EventLogEntryType = EventLogEntryType.Information, Optional EventID As UShort = 22) As String
    Return Queue(Type, Recipient, Sender, Subject, Body, New List(Of AttachmentClass), False, EventLogEntryType, EventID)
  End Function
  Public Function Queue(Type As MessageTypeEnum, Recipient As String, Sender As String, Subject As String, Body As String, Attachment As AttachmentClass, AsOneZIP As Boolean, Optional EventLogEntryType As EventLogEntryType = EventLogEntryType.Information, Optional EventID As UShort = 22) As String
    Dim Attachments As New List(Of AttachmentClass)
    If Attachment IsNot Nothing Then Attachments.Add(Attachment)
    Return Queue(Type, Recipient, Sender, Subject, Body, Attachments, AsOneZIP, EventLogEntryType, EventID)
  End Function
  ''' <summary>
  ''' Writes one message into its group's buffer folder and returns an empty string on success or a
  ''' short reason otherwise. Sending happens later in SendPendingMessages, and the Static Locker
  ''' makes queuing one-at-a-time per instance.
  ''' </summary>
  Public Function Queue(Type As MessageTypeEnum, Recipient As String, Sender As String, Subject As String, Body As String, Attachments As List(Of AttachmentClass), AsOneZIP As Boolean, Optional EventLogEntryType As EventLogEntryType = EventLogEntryType.Information, Optional EventID As UShort = 22) As String
    Static Locker As New Object
    SyncLock Locker
      If Subject Is Nothing Then Subject = String.Empty
      If Body Is Nothing Then Body = String.Empty
      Subject = Subject.Trim
      Body = Body.Trim

      ' Administrative and OnlyLogFile always reach the admin log file. Alerts reach it only when
      ' LogAlerts is on, and Report and Direct never do.
      If Type = MessageTypeEnum.OnlyLogFile OrElse Type = MessageTypeEnum.Administrative OrElse (Type = MessageTypeEnum.Alert AndAlso ActiveSettings.LogAlerts) Then
        ' Log to file.
        SyncLock AdminLogFilesLock
          LogToFile(Subject, Body, UtcNow, EventLogEntryType)
        End SyncLock
      End If

      ' OnlyLogFile ends here and is never mailed.
      If Type = MessageTypeEnum.OnlyLogFile Then Return String.Empty

      ' The address properties are joined strings, so Count here is the character count, and 0
      ' means no addresses are configured for the group.
      If ActiveSettings.SMTPServerName.Length = 0 Then Return "No SMTPServerName."
      If Type = MessageTypeEnum.Administrative AndAlso ActiveSettings.eMailAdmins.Count = 0 Then Return "No eMailAdmins."
      If Type = MessageTypeEnum.Alert AndAlso ActiveSettings.eMailAlerts.Count = 0 Then Return "No eMailAlerts."
      If Type = MessageTypeEnum.Report AndAlso ActiveSettings.eMailReports.Count = 0 Then Return "No eMailReports."

      ' Direct must be alone.
      Dim MessageFolder As String
      ' For example, a Direct message to one recipient lands in eMailBuffer\Direct-<recipient>\,
      ' while an alert lands in eMailBuffer\Alert\.
      If Type = MessageTypeEnum.Direct Then
        MessageFolder = eMailBufferFolder() & DirectFolderPrefix & Recipient.ToString & "\"
      Else
        MessageFolder = eMailBufferFolder() & Type.ToString & "\"
      End If
      Try
        ' A failure is only logged. The write below then fails as well, and its exception text is
        ' what Queue returns.
        Directory.CreateDirectory(MessageFolder)
      Catch ex As Exception
        Log(MessageTypeEnum.OnlyLogFile, "Queue. Could not create folder '" & MessageFolder & "'", ex.Message, EventLogEntryType.Error)
      End Try

      Try
        Dim Message As New MessageClass With {
          .Type = Type,
          .EventLogEntryType = EventLogEntryType,
          .EventID = EventID
        }

        ' Empty strings are kept as Nothing, which SendeMails treats as no recipient and no
        ' sender.
        If Recipient <> String.Empty Then Message.Recipient = Recipient
        If Sender <> String.Empty Then Message.Sender = Sender
        ' Direct mail is sent to and from these addresses, so one that MailAddress refuses is
        ' returned as the reason here instead of stopping every later send.
        If Type = MessageTypeEnum.Direct AndAlso Message.Recipient IsNot Nothing Then Dim Checked As New MailAddress(Message.Recipient)
        If Type = MessageTypeEnum.Direct AndAlso Message.Sender IsNot Nothing Then Dim Checked As New MailAddress(Message.Sender)
        Message.Subject = Subject
        Message.Body = Body
        ' With ZipAttachments on, which is the default, every call zips its attachments even when
        ' AsOneZIP is False.
        If AsOneZIP OrElse ActiveSettings.ZipAttachments Then Message.Attachments = AttachmentsToOneZIPAttachment(Attachments) Else Message.Attachments = Attachments

        ' Must run before the message file exists. SetFirstReceived only restarts the clock when
        ' the folder holds no pending .mail files.
        SetFirstReceived(New DirectoryInfo(MessageFolder))

        ' Created once per instance and reused, because building an XmlSerializer for a type is
        ' costly.
        Static XS As New XmlSerializer(GetType(MessageClass))
        ' Names combine the message time to the second with an increasing counter, so two messages
        ' in the same second never collide.
        Dim FN As String = MessageFolder & BufferFileName(Message.TimeStamp)
        Using FS As New FileStream(FN, FileMode.Create, FileAccess.ReadWrite)
          XS.Serialize(FS, Message)
        End Using
        ' The file becomes visible to the "*.mail" scans only after it is fully written and
        ' renamed, so a sender never reads a half-written message.
        File.Move(FN, FN & MessageClass.FileEnd)
      Catch ex As Exception
        ' The failure is logged as OnlyLogFile, which cannot recurse into another queued mail.
        Log(MessageTypeEnum.OnlyLogFile, "Error queing message.", ex.ToString, eventlogentrytype:=EventLogEntryType.Error)
        Return ex.Message
      End Try
      Return String.Empty
    End SyncLock
  End Function

  ''' <summary>
  ''' Packs every attachment into one in-memory zip archive and returns a one-item list. Each entry
  ''' keeps the attachment's name and UTC timestamp.
  ''' </summary>
  Private Function AttachmentsToOneZIPAttachment(Attachments As List(Of AttachmentClass)) As List(Of AttachmentClass)
    ' An empty list is returned unchanged, so no empty zip is attached.
    If Attachments.Count = 0 Then Return Attachments
    Using MS As New IO.MemoryStream
      ' The archive must be disposed before MS.ToArray, because disposing writes the zip's central
      ' directory. Leaving leaveOpen False is fine, since MemoryStream.ToArray still works on a
      ' closed stream.
      Using ZipArchive As New IO.Compression.ZipArchive(MS, ZipArchiveMode.Create, False)
        For Each Item In Attachments
          Dim ZipEntry As ZipArchiveEntry = ZipArchive.CreateEntry(Item.Name, CompressionLevel.Optimal)
          ZipEntry.LastWriteTime = Item.TimeStampUTC
          Using writer = ZipEntry.Open()
            writer.Write(Item.Data, 0, Item.Data.Length)
          End Using
        Next
      End Using

      ' For example, three files give MultipleFiles(3).zip, and a single report.csv gives
      ' report.csv.zip.
      Dim Name As String
      If Attachments.Count > 1 Then
        Name = "MultipleFiles(" & Attachments.Count.ToString & ").zip"
      Else
        Name = Attachments(0).Name & ".zip"
      End If

      Dim OneFile As New AttachmentClass(Name, MS.ToArray)
      Return New List(Of AttachmentClass)({OneFile})
    End Using

  End Function
#End Region
#Region "Administrative log"
#Region "Write"
  ''' <summary>
  ''' Appends one entry to today's file. The file name uses the UTC day of the write, while the
  ''' entry shows the TimeStamp passed in, formatted with the settings culture.
  ''' </summary>
  Private Sub LogToFile(Subject As String, Message As String, TimeStamp As Date, EventLogEntryType As EventLogEntryType)
    Try
      Directory.CreateDirectory(AdminLogFolder)
      ' Opened in append mode with UTF-8 and closed after each entry, so AdminLog can read the
      ' file between writes.
      Using SW As New StreamWriter(AdminLogFolder & TimeStringDay(UtcNow) & ".log", True, Encoding.UTF8)
        ' Each entry sits between a "¤\" line and a "¤/" line. The first line holds time, |type|
        ' and subject separated by tabs, and the body follows when it is not empty.
        SW.WriteLine("¤\")
        SW.Write(TimeStamp.ToString(ActiveSettings.Culture))
        SW.Write(vbTab)
        SW.Write("|")
        SW.Write(EventLogEntryType.ToString)
        SW.Write("|")
        SW.Write(vbTab)
        SW.WriteLine(CleanMessageForLog(Subject, True))
        Dim CleanMessage As String = CleanMessageForLog(Message, False)
        If CleanMessage.Length > 0 Then
          SW.WriteLine(CleanMessage)
        End If
        SW.WriteLine("¤/")
      End Using
    Catch ex As Exception
      ' If the admin log cannot be written, the process beeps and exits with code 100.
      Console.Beep()
      Environment.Exit(100)
    End Try
  End Sub
  ''' <summary>
  ''' Breaks up "¤\" and "¤/" inside the text by inserting a space, so no message can fake an entry
  ''' boundary. Subject mode also folds CR, LF and tabs, which keeps the header on one line.
  ''' </summary>
  Private Function CleanMessageForLog(Message As String, Subject As Boolean) As String
    Dim SB As New StringBuilder(Message, Message.Length)
    SB.Replace("¤\", "¤ \")
    SB.Replace("¤/", "¤ /")
    If Subject Then
      SB.Replace(vbCr, " ")
      SB.Replace(vbLf, " ")
      SB.Replace(vbTab, "  ")
    End If
    Return SB.ToString
  End Function
#End Region
#Region "Read"
  ''' <summary>
  ''' Lists day names without the .log extension, newest first, because yyyy-MM-dd names sort by
  ''' date as plain strings.
  ''' </summary>
  Public Function AdminLogList() As List(Of String)
    Dim Result As New List(Of String)
    For Each FI As FileInfo In New DirectoryInfo(AdminLogFolder).GetFiles("*.log", SearchOption.TopDirectoryOnly)
      Result.Add(FI.Name.Substring(0, FI.Name.Length - FI.Extension.Length))
    Next
    Result.Sort()
    Result.Reverse()
    Return Result
  End Function

  ''' <summary>
  ''' Name is a value returned by AdminLogList. A missing file makes the StreamReader throw to the
  ''' caller.
  ''' </summary>
  Public Function AdminLog(Name As String) As String
    ' Uses the same lock as the writer in Queue, so a read never sees a partly written entry.
    SyncLock AdminLogFilesLock
      Using SR As New StreamReader(AdminLogFolder() & Name & ".log", Encoding.UTF8, False)
        Return SR.ReadToEnd
      End Using
    End SyncLock
  End Function
#End Region
#End Region
#Region "Private utility"
  ''' <summary>
  ''' Backslash escapes keep the '-' separators literal whatever the current culture.
  ''' </summary>
  Private Function TimeStringDay(TimeStamp As Date) As String
    Return TimeStamp.ToString("yyyy\-MM\-dd")
  End Function

  ''' <summary>
  ''' The counter is Static per instance and is bumped with Interlocked, so the suffixes run 0, 1, 2
  ''' and so on, and names stay unique even across threads and within one second.
  ''' </summary>
  Private Function BufferFileName(TimeStamp As Date) As String
    Static Counter As Long = -1
    Return TimeStamp.ToString("yyyy\-MM\-dd\_HH\-mm\-ss") & "_" & Interlocked.Increment(Counter).ToString
  End Function
#End Region
#Region "Mail pending"

  ''' <summary>
  ''' Pausing stops rescheduling. Once a pass finds PauseSendingMail set, the timer stays stopped
  ''' until something restarts it, and queued files simply wait on disk.
  ''' </summary>
  Private Sub StartPendingMessages(Interval As Integer)
    If ActiveSettings.PauseSendingMail Then Exit Sub
    PendingMessages.AutoReset = False
    PendingMessages.Interval = Interval
    PendingMessages.Start()
  End Sub

  ''' <summary>
  ''' The timer is restarted inside the lock after the pass, so the next check comes 2.5 s after
  ''' this one ends, not after it starts.
  ''' </summary>
  Private Sub PendingMessages_Elapsed(sender As Object, e As Timers.ElapsedEventArgs) Handles PendingMessages.Elapsed
    SyncLock eMailsPendingLock
      SendPendingMessages()
      StartPendingMessages(2500)
    End SyncLock
  End Sub

  ''' <summary>
  ''' The first problem it finds is logged once and then sticks for this instance, so mail checks
  ''' stay off until the process restarts, even if the settings are corrected later.
  ''' </summary>
  Private Function IsSMTPConfigured() As Boolean
    Static ErrorLogged As Boolean = False
    If ErrorLogged Then Return False

    Static Message As String = String.Empty
    If ActiveSettings.SMTPServerName.Length = 0 Then
      ErrorLogged = True
      Message = "No SMTPServerName."
    End If
    ' A user name without a password is treated as incomplete. A password without a user name
    ' still passes, and credentials are then sent with an empty user name.
    If ActiveSettings.SMTPUserName.Length <> 0 AndAlso ActiveSettings.SMTPPassword.Length = 0 Then
      ErrorLogged = True
      Message &= " No SMTPPassword."
    End If
    If ErrorLogged Then
      Log(MessageTypeEnum.OnlyLogFile, Message.Trim, String.Empty, Diagnostics.EventLogEntryType.Warning)
      Return False
    End If
    Return True
  End Function

  ''' <summary>
  ''' Walks every buffer subfolder and sends a folder's pending files once its delays allow it. A
  ''' failed send ends the whole pass, so the next tick retries only after the back-off written by
  ''' SetLastSent.
  ''' </summary>
  Private Sub SendPendingMessages()
    If IsSMTPConfigured() = False OrElse ActiveSettings.PauseSendingMail Then Exit Sub
    Try
      Directory.CreateDirectory(eMailBufferFolder)
      ' SearchOption.AllDirectories is used, but each folder's file scan also searches its
      ' subfolders.
      For Each DirectoryInfo In New DirectoryInfo(eMailBufferFolder).GetDirectories("*.*", SearchOption.AllDirectories)
        ' On this branch, direct folders skip the TimeToDelayFirstEMail_s wait and then always
        ' leave the loop iteration, either by Continue For or by Exit Sub. They never reach the
        ' normal check below.
        If ActiveSettings.SendDirectImmediately AndAlso DirectoryInfo.Name.StartsWith(DirectFolderPrefix) Then
          ' A sent batch leaves no marker here, so a recent one is a back-off and the folder waits.
          If LastSent(DirectoryInfo) >= UtcNow - TimeSpan.FromSeconds(ActiveSettings.TimeBetweenEMails_s) OrElse
             SendeMails(DirectoryInfo.GetFiles("*" & MessageClass.FileEnd, SearchOption.AllDirectories)) Then
            Continue For
          Else
            Exit Sub
          End If
        End If
        ' A folder sends when its last send is older than TimeBetweenEMails_s and its first
        ' pending message is older than TimeToDelayFirstEMail_s. With the defaults of 100 s and 10
        ' s, a new alert waits about 10 s, and a follow-up waits until 100 s after the previous
        ' send.
        If LastSent(DirectoryInfo) < UtcNow - TimeSpan.FromSeconds(ActiveSettings.TimeBetweenEMails_s) AndAlso
           FirstReceived(DirectoryInfo) < UtcNow - TimeSpan.FromSeconds(ActiveSettings.TimeToDelayFirstEMail_s) AndAlso
           SendeMails(DirectoryInfo.GetFiles("*" & MessageClass.FileEnd, SearchOption.AllDirectories)) = False Then Exit Sub
      Next
    Catch ex As Exception
      ' A listing or IO failure only logs, and the timer still retries on the next tick.
      Log(MessageTypeEnum.OnlyLogFile, "SendPendingMessages", ex.ToString, eventlogentrytype:=EventLogEntryType.Error)
    End Try
  End Sub

  ''' <summary>
  ''' Sends everything waiting now. Clearing the markers makes both time checks pass, and the SMS
  ''' pass runs outside the mail lock.
  ''' </summary>
  Public Sub Flush()
    SyncLock eMailsPendingLock
      ClearFirstRecievedLastSent() ' Jobs will send immediatedly when checking how long since first received.
      SendPendingMessages()
    End SyncLock
    ' Flushing makes the SMS pass stop at the first gateway error.
    SendSMSs(True)
  End Sub

  Private Sub StartFlushTimer(Interval As Integer)
    FlushTimer.AutoReset = False
    FlushTimer.Interval = Interval
    FlushTimer.Start()
  End Sub

  ''' <summary>
  ''' Repeats only when FlushEveryMinutes is set. Otherwise the flush after start happens once.
  ''' </summary>
  Private Sub FlushTimer_Elapsed(sender As Object, e As Timers.ElapsedEventArgs) Handles FlushTimer.Elapsed
    Flush()
    ' Interval is in milliseconds, for example 5 minutes becomes 300,000.
    If ActiveSettings.FlushEveryMinutes > 0 Then StartFlushTimer(ActiveSettings.FlushEveryMinutes * 60000)
  End Sub

  Private Sub StartPendingSMS(Interval As Integer)
    If ActiveSettings.PauseStoringSMS Then Exit Sub
    PendingSMS.AutoReset = False
    PendingSMS.Interval = Interval
    PendingSMS.Start()
  End Sub

  ''' <summary>
  ''' The Static lock is in addition to the lock inside SendSMSs. The SMS pass restarts the timer
  ''' itself through StartPendingSMS.
  ''' </summary>
  Private Sub PendingSMS_Elapsed(sender As Object, e As Timers.ElapsedEventArgs) Handles PendingSMS.Elapsed
    Static Locker As New Object
    SyncLock Locker
      SendSMSs(False)
    End SyncLock
  End Sub

#Region "LastSent FirstReceived"
  ''' <summary>
  ''' Returns the stored time, or Date(1) when the marker is missing or unreadable, so a folder with
  ''' no marker is always ready to send.
  ''' </summary>
  Private Function LastSent(Folder As DirectoryInfo) As Date
    SyncLock LastSentLock
      Dim FN As String = Folder.FullName & "\" & FileNameLastSent
      If File.Exists(FN) Then
        Try
          Static Serializer As New XmlSerializer(GetType(Date))
          Using FS As New FileStream(FN, FileMode.Open, FileAccess.Read)
            Return Serializer.Deserialize(FS)
          End Using
        Catch ex As Exception
          ' Date(1) is one tick after DateTime.MinValue, which is earlier than any cutoff.
          Return New Date(1)
        End Try
      End If
      Return New Date(1)
    End SyncLock
  End Function

  ''' <summary>
  ''' Writes the time that LastSent should report. DelaySeconds of 0 stores now, so the folder waits
  ''' TimeBetweenEMails_s before its next send.
  ''' </summary>
  Private Sub SetLastSent(Folder As DirectoryInfo, DelaySeconds As Integer)
    SyncLock LastSentLock
      Dim FN As String = Folder.FullName.TrimEnd("\"c) & "\" & FileNameLastSent
      Try
        File.Delete(FN)
        Static Serializer As New XmlSerializer(GetType(Date))
        Using FS As New FileStream(FN, FileMode.Create, FileAccess.ReadWrite)
          ' Any other delay is stored shifted back by TimeBetweenEMails_s, so the folder waits
          ' exactly DelaySeconds. For example, 3600 with TimeBetweenEMails_s = 100 stores now +
          ' 3500, and the time check passes 3600 s from now.
          If DelaySeconds = 0 Then
            Serializer.Serialize(FS, UtcNow + TimeSpan.FromSeconds(DelaySeconds))
          Else
            Serializer.Serialize(FS, UtcNow + TimeSpan.FromSeconds(DelaySeconds - ActiveSettings.TimeBetweenEMails_s)) ' -TimeBetweenEMails_s because there is random jitter to avoid alignedness. Ensure minimum delay.
          End If
        End Using
      Catch ex As Exception
        Log(MessageTypeEnum.Administrative, "WritingLastSent.", ex.Message, eventlogentrytype:=EventLogEntryType.Error)
      End Try
    End SyncLock
  End Sub

  ''' <summary>
  ''' Missing or unreadable markers read as Date(1), so a folder without one does not hold back its
  ''' mail.
  ''' </summary>
  Private Function FirstReceived(Folder As DirectoryInfo) As Date
    SyncLock FirstReceivedLock
      Dim FN As String = Folder.FullName & "\" & FileNameFirstReceived
      If File.Exists(FN) Then
        Try
          Static Serializer As New XmlSerializer(GetType(Date))
          Using FS As New FileStream(FN, FileMode.Open, FileAccess.Read)
            Return Serializer.Deserialize(FS)
          End Using
        Catch ex As Exception
          Return New Date(1)
        End Try
      End If
      Return New Date(1)
    End SyncLock
  End Function
  ' Only used for first.
  Private Sub SetFirstReceived(Folder As DirectoryInfo)
    ' The clock only restarts when no pending mail remains, which makes TimeToDelayFirstEMail_s
    ' count from the oldest unsent message in the folder.
    SyncLock FirstReceivedLock
      Dim FN As String = Folder.FullName.TrimEnd("\"c) & "\" & FileNameFirstReceived
      Try
        ' Only set once, else messages would never send.
        If File.Exists(FN) AndAlso Folder.GetFiles("*" & MessageClass.FileEnd, SearchOption.TopDirectoryOnly).Length > 0 Then Exit Sub
        File.Delete(FN)
        Static Serializer As New XmlSerializer(GetType(Date))
        Using FS As New FileStream(FN, FileMode.Create, FileAccess.ReadWrite)
          Serializer.Serialize(FS, UtcNow)
        End Using
      Catch ex As Exception
        Log(MessageTypeEnum.Administrative, "WritingFirstReceived.", ex.Message, eventlogentrytype:=EventLogEntryType.Error)
      End Try
    End SyncLock
  End Sub
  ''' <summary>
  ''' Deletes both markers in every top-level buffer folder, so both time checks in
  ''' SendPendingMessages pass for all folders on the next pass.
  ''' </summary>
  Private Sub ClearFirstRecievedLastSent()
    Try
      SyncLock FirstReceivedLock ' Remove all.
        ' Only top-level folders are scanned, which matches where Queue creates them.
        For Each FirstReceivedDir In New DirectoryInfo(eMailBufferFolder()).GetDirectories("*.*", SearchOption.TopDirectoryOnly)
          For Each LS In FirstReceivedDir.GetFiles(FileNameFirstReceived, SearchOption.TopDirectoryOnly)
            LS.Delete()
          Next
        Next
      End SyncLock
      SyncLock LastSentLock ' Remove all.
        For Each LastSentDir In New DirectoryInfo(eMailBufferFolder()).GetDirectories("*.*", SearchOption.TopDirectoryOnly)
          For Each LS In LastSentDir.GetFiles(FileNameLastSent, SearchOption.TopDirectoryOnly)
            LS.Delete()
          Next
        Next
      End SyncLock
    Catch ex As Exception
      Log(MessageTypeEnum.Administrative, "ClearFirstRecievedLastSent", ex.Message, eventlogentrytype:=EventLogEntryType.Error)
    End Try
  End Sub
#End Region
#Region "SendeMails"
  ''' <summary>
  ''' Picks the most severe type by the lowest numeric value. Error (1) beats Warning (2), which
  ''' beats Information (4), and the start value means a batch of audit-only entries still reports
  ''' Information.
  ''' </summary>
  Private Function GetHighestEventType(Messages As List(Of MessageClass)) As EventLogEntryType
    Dim Highest As EventLogEntryType = EventLogEntryType.Information
    For Each Message In Messages
      ' Lower numbers mean more severe here, so the comparison keeps the smaller value.
      If Highest > Message.EventLogEntryType Then Highest = Message.EventLogEntryType
    Next
    Return Highest
  End Function
  ''' <summary>
  ''' Keeps the first-seen order and drops repeats. IDs 22, 5, 22 give 22 and 5, and each becomes
  ''' its own header line.
  ''' </summary>
  Private Function GetUniqueEventIDs(Messages As List(Of MessageClass)) As List(Of UShort)
    Dim Result As New List(Of UShort)
    For Each Message In Messages
      If Result.IndexOf(Message.EventID) = -1 Then Result.Add(Message.EventID)
    Next
    Return Result
  End Function

  ''' <summary>
  ''' Sends one mail for all files of one folder and deletes them on success. True means the caller
  ''' may continue to the next folder, and False means the send failed and a back-off was written.
  ''' </summary>
  Private Function SendeMails(Files As FileInfo()) As Boolean
    ' An empty folder counts as success, so the pass moves on.
    If Files.Length = 0 Then Return True

    Dim Folder As DirectoryInfo = Files(0).Directory
    Dim Recipients As List(Of MailAddress)
    Dim Direct As Boolean = False
    ' The recipient group comes from the folder name, which Queue built from the enum names.
    If Folder.Name = MessageTypeEnum.Administrative.ToString Then
      Recipients = ActiveSettings.heMailAdmins
    ElseIf Folder.Name = MessageTypeEnum.Alert.ToString Then
      Recipients = ActiveSettings.heMailAlerts
    ElseIf Folder.Name = MessageTypeEnum.Report.ToString Then
      Recipients = ActiveSettings.heMailReports
    ElseIf Folder.Name.StartsWith(MessageTypeEnum.Direct.ToString) Then
      Recipients = New List(Of MailAddress)
      Direct = True
    Else
      Log(MessageTypeEnum.OnlyLogFile, "SendeMails.", Folder.FullName & " is not mapped to recipientgroup.", Diagnostics.EventLogEntryType.Warning)
      Return True
    End If

    Dim Messages As New List(Of MessageClass)

    Static XS As New XmlSerializer(GetType(MessageClass))
    ' A file that cannot be read is renamed to end in .error, which keeps it out of later "*.mail"
    ' scans while the other messages still go out.
    For Each F As FileInfo In Files
      Try
        Using FS As New FileStream(F.FullName, FileMode.Open, FileAccess.Read)
          Messages.Add(XS.Deserialize(FS))
        End Using
      Catch ex As Exception
        Log(MessageTypeEnum.OnlyLogFile, "SendeMails, read message from disk.", ex.Message, Diagnostics.EventLogEntryType.Error)
        Try
          File.Move(F.FullName, F.FullName & ".error")
        Catch ex2 As Exception
          Log(MessageTypeEnum.OnlyLogFile, "SendeMails, read message from disk, rename error.", ex2.Message, Diagnostics.EventLogEntryType.Error)
        End Try
      End Try
    Next
    ' CompareTo sorts newest first, so Messages(0) is the latest message. The subject and the
    ' direct sender are taken from it.
    Messages.Sort()
    ' A direct folder holds one recipient, so the first message that names a recipient is enough.
    If Direct Then
      For Each Message In Messages
        If Message.Recipient IsNot Nothing Then
          Recipients.Add(New MailAddress(Message.Recipient))
          Exit For ' Only 1 possible.
        End If
      Next
    End If
    ' With no recipients, the files are deleted instead of retried, and the marker keeps this
    ' folder from being picked up again at once.
    If Recipients.Count = 0 Then
      SetLastSent(Folder, 0) ' Keeps SendPendingMessages() from error looping.
      For Each F As FileInfo In Files
        F.Delete()
      Next
      Log(MessageTypeEnum.OnlyLogFile, "No mail recipients.", String.Empty, Diagnostics.EventLogEntryType.Warning)
      Return True
    End If

    ' Disposing MailMessage also disposes the attachment MemoryStreams added below.
    Using MailMessage As New Net.Mail.MailMessage
      MailMessage.DeliveryNotificationOptions = DeliveryNotificationOptions.Never
      ' Fresh random GUIDs are used on every send.
      MailMessage.Headers.Add("In-Reply-To", Guid.NewGuid.ToString)
      MailMessage.Headers.Add("References", Guid.NewGuid.ToString)
      MailMessage.Headers.Add("Auto-Submitted", "auto-forwarded")
      ' The custom headers carry the most severe event type, every distinct event ID, the
      ' executable name and the machine name.
      MailMessage.Headers.Add("X-SolreVex-EventType", GetHighestEventType(Messages).ToString)
      For Each EventID In GetUniqueEventIDs(Messages)
        MailMessage.Headers.Add("X-SolreVex-EventID", EventID.ToString)
      Next
      MailMessage.Headers.Add("X-SolreVex-ApplicationName", hFileSystem.ApplicationName)
      MailMessage.Headers.Add("X-SolreVex-MachineName", My.Computer.Name)

      ' A direct message's own sender is used when set. Otherwise the configured sender is used,
      ' which falls back to ExampleAddress when invalid.
      If Direct AndAlso Messages(0).Sender IsNot Nothing AndAlso Messages(0).Sender.Length > 0 Then
        MailMessage.Sender = New MailAddress(Messages(0).Sender)
        MailMessage.From = New MailAddress(Messages(0).Sender)
      Else
        MailMessage.Sender = ActiveSettings.heMailSender
        MailMessage.From = ActiveSettings.heMailSender
      End If

      For Each Item As MailAddress In Recipients
        MailMessage.To.Add(Item)
      Next

      ' The body lists messages newest first. Each one has a local-time stamp in the settings
      ' culture, |type|, the subject, the body and a blank line.
      Dim SB As New StringBuilder(2048)
      For Each Message In Messages
        SB.Append(Message.TimeStamp.ToLocalTime.ToString(ActiveSettings.Culture))
        SB.Append(" |")
        SB.Append(Message.EventLogEntryType.ToString)
        SB.Append("| ")
        SB.AppendLine(Message.Subject)
        SB.AppendLine(Message.Body)
        SB.AppendLine()
      Next
      ' The executable name and folder are worked out once per instance and then reused in every
      ' signature.
      Static AppName As String = String.Empty
      If AppName = String.Empty Then
        Try
          Dim CmdFI As New FileInfo(Environment.GetCommandLineArgs(0))
          AppName = CmdFI.Name & " in " & CmdFI.DirectoryName
        Catch ex As Exception
          AppName = ex.Message
        End Try
      End If
      SB.AppendLine()

      ' "-- " followed by a newline is the usual mail signature separator, which lets mail clients
      ' recognise and trim the signature.
      SB.AppendLine("-- ")
      If ActiveSettings.Signature.Length Then SB.AppendLine(ActiveSettings.Signature)
      SB.Append(AppName)
      SB.Append(" run by ")
      Try
        ' When the current user name is empty, it is filled from the Windows user before the
        ' footer reads it. A failure is only logged.
        If My.User.Name.Length = 0 Then My.User.InitializeWithWindowsUser()
      Catch ex As Exception
        Log(MessageTypeEnum.OnlyLogFile, "Username.", ex.ToString, EventLogEntryType.Error)
      End Try
      SB.Append(My.User.Name)
      SB.Append(" on ")
      SB.Append(My.Computer.Name)
      SB.AppendLine(", enjoy.")

      MailMessage.BodyEncoding = Encoding.UTF8
      MailMessage.Body = SB.ToString

      For Each Message In Messages
        If Message.Attachments IsNot Nothing Then
          For Each Item In Message.Attachments
            Dim MemoryStream As New MemoryStream(Item.Data)
            MailMessage.Attachments.Add(New Attachment(MemoryStream, Item.Name))
          Next
        End If
      Next

      ' The zero-message case happens when every file in the folder failed to deserialize.
      If Messages.Count = 1 Then
        MailMessage.Subject = hString.OnlyOneLine(Messages(0).Subject)
      ElseIf Messages.Count > 1 Then
        MailMessage.Subject = "Multiple messages, latest: " & hString.OnlyOneLine(Messages(0).Subject)
      Else
        MailMessage.Subject = "Häh?"
      End If

      ' The SMTP timeout in milliseconds grows with the size of the batch. For example, 6,000
      ' bytes of files plus a body of 4,000 characters gives 14,000, which is raised to the 20,000
      ' ms minimum.
      Dim ExpectedLenght As Long = 0
      For Each F As FileInfo In Files
        ExpectedLenght += F.Length
      Next
      ExpectedLenght += MailMessage.Body.Length * 2
      If ExpectedLenght < 20000 Then ExpectedLenght = 20000 ' Minimum.
      Try
        Using SmtpMailClient As New SmtpClient(ActiveSettings.SMTPServerName, ActiveSettings.SMTPServerPort)
          SmtpMailClient.Timeout = ExpectedLenght
          ' Credentials are attached only if a user name or a password is set. Otherwise the
          ' client sends anonymously.
          If ActiveSettings.SMTPUserName <> "" OrElse ActiveSettings.SMTPPassword <> "" Then
            SmtpMailClient.Credentials = New System.Net.NetworkCredential(ActiveSettings.SMTPUserName, ActiveSettings.SMTPPassword)
          End If
          SmtpMailClient.EnableSsl = ActiveSettings.SMTPPSSL
          ' Send blocks until the server accepts the message or the timeout expires.
          SmtpMailClient.Send(MailMessage)
        End Using
        ' The mark is written before the files are deleted, so the next send to this group waits
        ' TimeBetweenEMails_s. Direct mail sent immediately gets none and goes at once.
        If Not (Direct AndAlso ActiveSettings.SendDirectImmediately) Then SetLastSent(Folder, 0)
        For Each F As FileInfo In Files
          F.Delete()
        Next
        Return True
      Catch exSmtp As SmtpException
        ' Status codes 530 to 539 are treated as authentication failures and back off for an hour.
        ' Any other SMTP error waits 100 s, and the files stay queued either way.
        If 530 <= exSmtp.StatusCode AndAlso exSmtp.StatusCode <= 539 Then
          Log(MessageTypeEnum.OnlyLogFile, "SendeMails. Authentication failed. Waiting 1h.", exSmtp.Message, Diagnostics.EventLogEntryType.Error)
          SetLastSent(Folder, 3600)
        Else
          Log(MessageTypeEnum.OnlyLogFile, "SendeMails. Waiting 100s.", exSmtp.Message, Diagnostics.EventLogEntryType.Error)
          SetLastSent(Folder, 100)
        End If
        ' False makes SendPendingMessages end the current pass, so other folders wait for the next
        ' tick.
        Return False

      Catch ex As Exception
        Log(MessageTypeEnum.OnlyLogFile, "SendeMails. Waiting 100s.", ex.Message, Diagnostics.EventLogEntryType.Error)
        SetLastSent(Folder, 100)
        Return False
      End Try
    End Using

  End Function
#End Region
#End Region
#Region "SMS"

  ''' <summary>
  ''' Stores one SMS as a file for the timer to send. It returns an empty string on success, or the
  ''' reason it was refused or could not be written.
  ''' </summary>
  Public Function QueueSMS(Recipients As List(Of String), Sender As String, Message As String, Flash As Boolean, AtTime As Date) As String
    If ActiveSettings.PauseStoringSMS Then Return "SMS storing and sending paused."
    If ActiveSettings.SMSGatewayType = MessageSettingsClass.SMSGatewayTypeEnum.None Then Return "No SMS gateway configured."
    If Recipients.Count = 0 Then Return "No recipients."
    ' Nothing values become empty strings here. SendSMSsInMobile later fills in a default sender
    ' and replaces empty text.
    If Sender Is Nothing Then Sender = String.Empty
    If Message Is Nothing Then Message = String.Empty

    ' The signature is appended before trimming, so the message ends with two line breaks and the
    ' signature.
    If ActiveSettings.Signature.Length Then Message = Message.TrimEnd & vbCrLf & vbCrLf & ActiveSettings.Signature

    Sender = Sender.Trim
    Message = Message.Trim

    Try
      Directory.CreateDirectory(SMSBufferFolder)
      Static Serializer As New XmlSerializer(GetType(SMSClass))
      Dim SMS As New SMSClass With {
        .Recipients = Recipients,
        .Sender = Sender,
        .Message = Message,
        .Flash = Flash,
        .AtTime = AtTime
      }

      ' Reuses the mail file naming, so names stay unique within this instance across both
      ' buffers.
      Dim FN As String = SMSBufferFolder() & BufferFileName(UtcNow)
      Using FS As New FileStream(FN, FileMode.Create, FileAccess.ReadWrite)
        Serializer.Serialize(FS, SMS)
      End Using
      ' Renamed only after writing, so the SMS pass never picks up a partial file.
      File.Move(FN, FN & SMSClass.FileEnd)
      Return String.Empty
    Catch ex As Exception
      Log(MessageTypeEnum.OnlyLogFile, "QueueSMS.", ex.Message, eventlogentrytype:=EventLogEntryType.Error)
      Return ex.Message
    End Try
  End Function

  ''' <summary>
  ''' Selects the send routine by gateway type. Types that exist in the enum but have no routine log
  ''' an Administrative error on every call.
  ''' </summary>
  Private Sub SendSMSs(Flushing As Boolean)
    Static Locker As New Object
    SyncLock Locker
      ' This gateway branch is also the only path that restarts the PendingSMS timer, so with None
      ' the timer stops after its first tick.
      If ActiveSettings.SMSGatewayType = MessageSettingsClass.SMSGatewayTypeEnum.InMobileDK Then
        SendSMSsInMobile(Flushing)
      ElseIf ActiveSettings.SMSGatewayType <> MessageSettingsClass.SMSGatewayTypeEnum.None Then
        Log(MessageTypeEnum.Administrative, "SendSMS error.", "Chosen SMS gateway type not yet implemented.", EventLogEntryType.Error)
      End If
    End SyncLock
  End Sub

  ''' <summary>
  ''' Reads every pending SMS file and sends each one as an HTTP GET to the gateway. Files are
  ''' deleted only after the gateway accepts them, and the sent count is updated.
  ''' </summary>
  Private Sub SendSMSsInMobile(Flushing As Boolean)
    Dim SMSList As List(Of SMSClass) = Nothing
    Try
      Directory.CreateDirectory(SMSBufferFolder)

      ' Only top-level files ending in .SMS are read, which leaves SMSCount.xml and .error files
      ' alone.
      For Each FI In New DirectoryInfo(SMSBufferFolder).GetFiles("*" & SMSClass.FileEnd, SearchOption.TopDirectoryOnly)
        Static Serializer As New XmlSerializer(GetType(SMSClass))
        Try
          Dim SMS As New SMSClass
          Using FS As New FileStream(FI.FullName, FileMode.Open, FileAccess.Read)
            SMS = Serializer.Deserialize(FS)
          End Using
          SMS.FileName = FI.FullName
          ' The list stays Nothing when there are no files, which skips the send loop.
          If SMSList Is Nothing Then SMSList = New List(Of SMSClass)
          SMSList.Add(SMS)
        Catch ex As Exception
          Log(MessageTypeEnum.OnlyLogFile, "SendSMS, read SMS from disk.", ex.Message, Diagnostics.EventLogEntryType.Error)
          Try
            FI.MoveTo(FI.FullName & ".error")
          Catch ex2 As Exception
            Log(MessageTypeEnum.OnlyLogFile, "SendSMS, read SMS from disk, rename error.", ex2.Message, Diagnostics.EventLogEntryType.Error)
          End Try
        End Try
      Next
    Catch ex As Exception
      Log(MessageTypeEnum.Administrative, "SendSMS, list SMS on disk.", ex.Message, Diagnostics.EventLogEntryType.Error)
    End Try

    ' Any failure outside flushing lengthens the next wait from 2.5 s to 100 s.
    Dim ErrorLogged As Boolean = False
    If SMSList IsNot Nothing Then
      ' The list passes through hList.Randomize before sending.
      hList.Randomize(SMSList)
      For Each SMS In SMSList
        ' The API key is appended as it is stored. The sender, recipients, time and text go
        ' through UrlEncode.
        Dim URL As New StringBuilder("https://mm.inmobile.dk/Api/V2/Get/SendMessages?&apiKey=", 2048)
        URL.Append(ActiveSettings.SMSAPIKey)
        Dim Sender As String = SMS.Sender
        If Sender.Trim.Length = 0 Then Sender = ActiveSettings.SMSSender.Trim
        ' For example, a sender "AB" becomes "AB-". An empty sender with an empty SMSSender
        ' becomes "---".
        Sender = Sender.PadRight(3, "-"c) ' Shortest allowed is 3 chars.
        URL.Append("&sendername=")
        URL.Append(HttpUtility.UrlEncode(Sender))
        URL.Append("&recipients=")
        ' A leading '+' is stripped from each number, and the numbers are joined with commas.
        For R As Integer = 0 To SMS.Recipients.Count - 1
          URL.Append(HttpUtility.UrlEncode(SMS.Recipients(R).TrimStart("+"c)))
          If R < SMS.Recipients.Count - 1 Then URL.Append(",")
        Next
        If SMS.Flash Then URL.Append("&flash=true")
        URL.Append("&sendtime=")
        URL.Append(HttpUtility.UrlEncode(SMS.AtTime.ToString("yyyy-MM-dd HH:mm:ss")))
        ' Empty text is replaced before sending.
        If SMS.Message.Trim.Length = 0 Then SMS.Message = "NoMessage"
        URL.Append("&text=")
        URL.Append(HttpUtility.UrlEncode(SMS.Message))
        Try
          ' ServicePointManager.SecurityProtocol is process-wide, so this also affects other web
          ' requests made in the same process.
          Net.ServicePointManager.SecurityProtocol = ActiveSettings.SMSEncryptionProtocol
          Dim Request As Net.WebRequest = Net.WebRequest.Create(URL.ToString)
          Request.Method = "GET"
          Request.Timeout = 10000 'ms
          ' The proxy is used only when a host name is configured, together with SMSProxyPort.
          If ActiveSettings.SMSProxy.Length > 0 Then
            Request.Proxy = New System.Net.WebProxy(ActiveSettings.SMSProxy, ActiveSettings.SMSProxyPort)
          End If
          Using response As Net.HttpWebResponse = Request.GetResponse
            ' Both a non-OK status and a body starting with "error" are thrown, so they share the
            ' catch below and the file stays queued.
            If response.StatusCode <> System.Net.HttpStatusCode.OK Then Throw New IndexOutOfRangeException("HTTP status from InMobile: " & response.StatusCode.ToString & " " & response.StatusDescription)
            Using SR As New IO.StreamReader(response.GetResponseStream, Encoding.UTF8)
              Dim Res As String = SR.ReadToEnd.Trim
              If Res.StartsWith("error", StringComparison.OrdinalIgnoreCase) Then Throw New IndexOutOfRangeException("Result from InMobile: " & Res)
            End Using
          End Using
          ' The file is deleted only after the gateway confirms, and only then is the count
          ' raised.
          File.Delete(SMS.FileName)
          SMSCount(SMS.Recipients.Count)
        Catch ex As Exception
          Log(MessageTypeEnum.Administrative, "SendSMS error.", ex.ToString, Diagnostics.EventLogEntryType.Error)
          ' When flushing, the first error ends the pass without restarting the timer. Otherwise
          ' the rest of the list is still tried.
          If Flushing Then Exit Sub Else ErrorLogged = True
        End Try
      Next
    End If

    If Not ErrorLogged Then
      StartPendingSMS(2500)
    Else
      StartPendingSMS(100000)
    End If
  End Sub

  ''' <summary>
  ''' Keeps a running total of sent SMS recipients in SMSCount.xml. It returns the count from before
  ''' Add, or -1 on error, and Add of 0 just reads the total.
  ''' </summary>
  Public Function SMSCount(Add As Integer) As Integer
    Static Locker As New Object
    SyncLock Locker
      ' The path is fixed on the first call for this instance.
      Static FN As String = SMSBufferFolder() & "SMSCount.xml"
      Try
        Directory.CreateDirectory(SMSBufferFolder)
        Dim Result As Integer = 0
        Static Serializer As New System.Xml.Serialization.XmlSerializer(GetType(Integer))
        ' A missing file reads as 0.
        If File.Exists(FN) Then
          Using FS As New FileStream(FN, FileMode.OpenOrCreate, FileAccess.Read)
            Result = Serializer.Deserialize(FS)
          End Using
        End If
        ' The file is rewritten with the new total only when something was added.
        If Add > 0 Then
          Using FS As New FileStream(FN, FileMode.OpenOrCreate, FileAccess.Write)
            Serializer.Serialize(FS, Result + Add)
          End Using
          ' AdminNextSMS starts at 0, so the first report comes once the stored count is above 0,
          ' and the next comes 1000 later. For example, a count of 1 logs "SMS sent: 1" and sets
          ' the next report at 1001.
          Static AdminNextSMS As Integer
          If AdminNextSMS < Result Then
            Log(MessageTypeEnum.Administrative, "SMS sent: " & Result.ToString, String.Empty)
            AdminNextSMS = Result + 1000
          End If
        End If
        Return Result
      Catch ex As Exception
        Log(MessageTypeEnum.Administrative, "SMSCount.", ex.ToString, eventlogentrytype:=EventLogEntryType.Error)
        Return -1
      End Try
    End SyncLock
  End Function
#End Region
#Region "Settings classes"
  ''' <summary>
  ''' Settings grouped with Category and Description attributes for a property grid, and serialized
  ''' with XmlSerializer. Secret values are stored only in encrypted form, and parsed address lists
  ''' are kept beside their string forms.
  ''' </summary>
  Public Class MessageSettingsClass

    Public Sub New()

    End Sub

    ''' <summary>
    ''' Fills every address with ExampleAddress, which gives a template that parses cleanly.
    ''' </summary>
    Public Shared Function GetDummy() As MessageSettingsClass
      Dim Result As New MessageSettingsClass With {
      .eMailAdmins = ExampleAddress,
      .eMailAlerts = ExampleAddress,
      .eMailReports = ExampleAddress,
      .eMailSender = ExampleAddress
      }
      Return Result
    End Function

    ''' <summary>
    ''' Defaults to True, so direct mail skips both delays unless the setting is turned off.
    ''' </summary>
    Private hSendDirectImmediately As Boolean = True
    <Category("Mail.")>
    <Description("Skip DelayFirst and TimeBetween for directly adressed eMail.")>
    Public Property SendDirectImmediately As Boolean
      Get
        Return hSendDirectImmediately
      End Get
      Set(value As Boolean)
        hSendDirectImmediately = value
      End Set
    End Property

    Private hTimeToDelayFirstEMail_s As Integer = 10
    <Category("Mail.")>
    <Description("When no eMail is pending, wait this long before sending." & vbCrLf & "Often events happens in groups, and this setting helps keeping messages together.")>
    Public Property TimeToDelayFirstEMail_s As Integer
      Get
        Return hTimeToDelayFirstEMail_s
      End Get
      Set(value As Integer)
        ' Negative values are ignored and keep the previous value.
        If value >= 0 Then hTimeToDelayFirstEMail_s = value
      End Set
    End Property

    Private hTimeBetweenEMails_s As Integer = 100
    <Category("Mail.")>
    <Description("Wait at least this long between mails.")>
    Public Property TimeBetweenEMails_s As Integer
      Get
        Return hTimeBetweenEMails_s
      End Get
      Set(value As Integer)
        If value >= 0 Then hTimeBetweenEMails_s = value
      End Set
    End Property



    ''' <summary>
    ''' Negative values are clamped to 0, which disables the flush after start.
    ''' </summary>
    Private hFlushSecondsAfterStart As Integer = 20
    <Category("Mail.")>
    <Description("Flush seconds after startup. 0 means no.")>
    Public Property FlushSecondsAfterStart As Integer
      Get
        Return hFlushSecondsAfterStart
      End Get
      Set(value As Integer)
        hFlushSecondsAfterStart = value
        If hFlushSecondsAfterStart < 0 Then hFlushSecondsAfterStart = 0
      End Set
    End Property

    ''' <summary>
    ''' 0 disables periodic flushing. Mail then still goes out on the normal timer.
    ''' </summary>
    Private hFlushEveryMinutes As Integer = 0
    <Category("Mail.")>
    <Description("Flush every minutes. 0 Means no. If TimeBetweenEMails_s is set to a longer period than FlushEveryMinutes, mail is only sent at this period.")>
    Public Property FlushEveryMinutes As Integer
      Get
        Return hFlushEveryMinutes
      End Get
      Set(value As Integer)
        hFlushEveryMinutes = value
        If hFlushEveryMinutes < 0 Then hFlushEveryMinutes = 0
      End Set
    End Property

    ''' <summary>
    ''' Only sending stops. Queue still writes files, which wait until sending resumes.
    ''' </summary>
    Private hPauseSendingMail As Boolean = False
    <Category("Mail.")>
    <Description("Still store for later.")>
    Public Property PauseSendingMail As Boolean
      Get
        Return hPauseSendingMail
      End Get
      Set(value As Boolean)
        hPauseSendingMail = value
      End Set
    End Property

    ''' <summary>
    ''' Default 300 s, used as the mute window in Log.
    ''' </summary>
    Private hMuteAlarmFor_s As Integer = 5 * 60 ' Fælles med DC og M3-PowerPanel, derfor kan opkoblingsskift ikke undertrykkes.
    <Category("Alarms.")>
    <Description("Mute a repeating alarm for seconds. It is logged when muting starts, and for how long.")>
    Public Property MuteAlarmFor_s As Integer
      Get
        Return hMuteAlarmFor_s
      End Get
      Set(value As Integer)
        If value >= 0 Then hMuteAlarmFor_s = value
      End Set
    End Property

    ''' <summary>
    ''' An invalid address is swapped for ExampleAddress instead of throwing, so XML loading never
    ''' fails on this field.
    ''' </summary>
    <Category("Mail server.")>
    <Description("Sender address for all mail.")>
    Public Property eMailSender As String
      Get
        If heMailSender Is Nothing Then Return String.Empty Else Return heMailSender.Address
      End Get
      Set(value As String)
        Try
          heMailSender = New MailAddress(value)
        Catch ex As Exception
          heMailSender = New MailAddress(ExampleAddress)
        End Try
      End Set
    End Property
    ''' <summary>
    ''' The parsed form is what SendeMails uses. XmlIgnore leaves only the string property in the
    ''' file.
    ''' </summary>
    <XmlIgnore>
    Public heMailSender As New MailAddress(ExampleAddress)

    Private hSMTPServerName As String = String.Empty
    <Category("Mail server.")>
    <Description("Hostname or IP. If blank no eMail are stored." & vbCrLf & "smtp-mail.outlook.com")>
    Public Property SMTPServerName As String
      Get
        Return hSMTPServerName
      End Get
      Set(value As String)
        hSMTPServerName = value.Trim
      End Set
    End Property
    ''' <summary>
    ''' Values outside 1 to 65535 are ignored.
    ''' </summary>
    Private hSMTPServerPort As Integer = 25 ' Retries on next, so do not slow down by trying 4 TCP ports.
    <Category("Mail server.")>
    <Description("Port number." & vbCrLf & "587")>
    Public Property SMTPServerPort As Integer
      Get
        Return hSMTPServerPort
      End Get
      Set(value As Integer)
        If value > 0 AndAlso value < 65536 Then hSMTPServerPort = value
      End Set
    End Property
    Private hSMTPSSL As Boolean = False
    <Category("Mail server.")>
    <Description("Force use of encryption.")>
    Public Property SMTPPSSL As Boolean
      Get
        Return hSMTPSSL
      End Get
      Set(value As Boolean)
        hSMTPSSL = value
      End Set
    End Property
    Private hSMTPUserName As String = String.Empty
    <Category("Mail server.")>
    <Description("Can be blank.")>
    Public Property SMTPUserName As String
      Get
        Return hSMTPUserName
      End Get
      Set(value As String)
        hSMTPUserName = value.Trim
      End Set
    End Property
    ''' <summary>
    ''' Only the encrypted form is serialized, through SMTPPasswordCrypted. The plain value is
    ''' XmlIgnore.
    ''' </summary>
    Private hSMTPPasswordCrypted As String = String.Empty
    <Category("Mail server.")>
    <Description("Can be blank. Stored encrypted.")>
    <XmlIgnore>
    <PasswordPropertyText(True)>
    Public Property SMTPPassword As String
      Get
        ' Encryption and decryption use ApplicationPassword, so it must be set before SMTPPassword
        ' is set or read. A value that fails to decrypt reads as empty.
        If hSMTPPasswordCrypted.Length = 0 Then Return String.Empty
        Try
          Return hCrypt.DecryptStringFromBase64(hSMTPPasswordCrypted, ApplicationPassword, "SALT_PLACEHOLDER", 1000)
        Catch ex As Exception
          Return String.Empty
        End Try
      End Get
      Set(value As String)
        ' Value is trimmed before encrypting, and Nothing throws on Trim.
        hSMTPPasswordCrypted = hCrypt.EncryptStringToBase64(value.Trim, ApplicationPassword, "SALT_PLACEHOLDER", 1000)
      End Set
    End Property

    ''' <summary>
    ''' Hidden from the grid but serialized, which is how the password survives a save and load.
    ''' </summary>
    <Browsable(False)>
    Public Property SMTPPasswordCrypted As String
      Get
        Return hSMTPPasswordCrypted
      End Get
      Set(value As String)
        hSMTPPasswordCrypted = value
      End Set
    End Property

    ''' <summary>
    ''' XmlIgnore keeps this key out of the settings file, so the host must supply it each run.
    ''' </summary>
    Private hApplicationPassword As String = String.Empty
    <XmlIgnore>
    <Browsable(False)>
    Public Property ApplicationPassword As String
      Get
        Return hApplicationPassword
      End Get
      Set(value As String)
        hApplicationPassword = value
      End Set
    End Property

    ''' <summary>
    ''' The setter of the matching string property replaces the whole list. An invalid entry throws
    ''' ArgumentException and leaves the old list in place.
    ''' </summary>
    <XmlIgnore>
    Public heMailAdmins As New List(Of MailAddress)
    <Category("Mail.")>
    <Description("System messages for admins. Can include settings and passwords!")>
    Public Property eMailAdmins As String
      Get
        Return eMailAddressesToString(heMailAdmins)
      End Get
      Set(value As String)
        heMailAdmins = StringToeMailAddresses(value)
      End Set
    End Property
    <XmlIgnore>
    Public heMailAlerts As New List(Of MailAddress)
    <Category("Mail.")>
    <Description("Application messages for users.")>
    Public Property eMailAlerts As String
      Get
        Return eMailAddressesToString(heMailAlerts)
      End Get
      Set(value As String)
        heMailAlerts = StringToeMailAddresses(value)
      End Set
    End Property

    <XmlIgnore>
    Public heMailReports As New List(Of MailAddress)
    <Category("Mail.")>
    <Description("Reports for users.")>
    Public Property eMailReports As String
      Get
        Return eMailAddressesToString(heMailReports)
      End Get
      Set(value As String)
        heMailReports = StringToeMailAddresses(value)
      End Set
    End Property

    Private hZipAttachments As Boolean = True
    <Category("Mail.")>
    <Description("Send attachments as one zip.")>
    Public Property ZipAttachments As Boolean
      Get
        Return hZipAttachments
      End Get
      Set(value As Boolean)
        hZipAttachments = value
      End Set
    End Property

    ''' <summary>
    ''' 0 turns off storing in PutLatestMessage after its first ten calls.
    ''' </summary>
    Private hKeepMessagesInMemoryForSeconds As Integer = 0
    <Category("Web status.")>
    <Description("Only used if the application provides status other than eMail or SMS.")>
    Public Property KeepMessagesInMemoryForSeconds As Integer
      Get
        Return hKeepMessagesInMemoryForSeconds
      End Get
      Set(value As Integer)
        If value >= 0 Then hKeepMessagesInMemoryForSeconds = value
      End Set
    End Property

    Private hSignature As String = String.Empty
    <Category("Mail and SMS.")>
    <Description("Append to SMS and top of mail signature." & vbCrLf & "Could be link to your applications web server or for SharedBattery a link to provider status https://provider.example/driftsstatus .")>
    Public Property Signature As String
      Get
        Return hSignature
      End Get
      Set(value As String)
        hSignature = value
      End Set
    End Property

    ''' <summary>
    ''' None makes QueueSMS refuse new SMSs.
    ''' </summary>
    Private hSMSGatewayType As SMSGatewayTypeEnum = SMSGatewayTypeEnum.None
    <Category("SMS gateway.")>
    <Description("SMS gateway type. If None no SMSs are stored.")>
    Public Property SMSGatewayType As SMSGatewayTypeEnum
      Get
        Return hSMSGatewayType
      End Get
      Set(value As SMSGatewayTypeEnum)
        hSMSGatewayType = value
      End Set
    End Property

    ''' <summary>
    ''' Uses the same encrypt and decrypt pattern as SMTPPassword, and also depends on
    ''' ApplicationPassword being set first.
    ''' </summary>
    Private hSMSAPIKeyCrypted As String = String.Empty
    <Category("SMS gateway.")>
    <Description("Used with internet gateways fex InMobileDK. Stored encrypted.")>
    <XmlIgnore>
    <PasswordPropertyText(True)>
    Public Property SMSAPIKey As String
      Get
        If hSMSAPIKeyCrypted.Length = 0 Then Return String.Empty
        Try
          Return hCrypt.DecryptStringFromBase64(hSMSAPIKeyCrypted, ApplicationPassword, "SALT_PLACEHOLDER", 1000)
        Catch ex As Exception
          Return String.Empty
        End Try
      End Get
      Set(value As String)
        hSMSAPIKeyCrypted = hCrypt.EncryptStringToBase64(value.Trim, ApplicationPassword, "SALT_PLACEHOLDER", 1000)
      End Set
    End Property

    <Browsable(False)>
    Public Property SMSAPIKeyCrypted As String
      Get
        Return hSMSAPIKeyCrypted
      End Get
      Set(value As String)
        hSMSAPIKeyCrypted = value
      End Set
    End Property

    Private hSMSProxy As String = String.Empty
    <Category("SMS gateway.")>
    <Description("Optional proxy for internet gateway.")>
    Public Property SMSProxy As String
      Get
        Return hSMSProxy
      End Get
      Set(value As String)
        hSMSProxy = value
      End Set
    End Property

    Private hSMSProxyPort As Integer = 80
    <Category("SMS gateway.")>
    <Description("Optional proxy for internet gateway.")>
    Public Property SMSProxyPort As Integer
      Get
        Return hSMSProxyPort
      End Get
      Set(value As Integer)
        If value > 0 AndAlso value < 65536 Then hSMSProxyPort = value
      End Set
    End Property

    ''' <summary>
    ''' The default "---" already meets the three-character minimum used when sending.
    ''' </summary>
    Private hSMSSender As String = "---"
    <Category("SMS.")>
    <Description("Sender number or name.")>
    Public Property SMSSender As String
      Get
        Return hSMSSender
      End Get
      Set(value As String)
        hSMSSender = value
      End Set
    End Property

    ''' <summary>
    ''' Applied process-wide just before each SMS request.
    ''' </summary>
    Private hSMSEncryptionProtocol As System.Net.SecurityProtocolType = Net.SecurityProtocolType.Tls12
    <Category("SMS gateway.")>
    <Description("Force use of this protocol for internet gateway.")>
    Public Property SMSEncryptionProtocol As System.Net.SecurityProtocolType
      Get
        Return hSMSEncryptionProtocol
      End Get
      Set(value As System.Net.SecurityProtocolType)
        hSMSEncryptionProtocol = value
      End Set
    End Property

    ''' <summary>
    ''' Also stops the SMS timer from being started by SetSettings.
    ''' </summary>
    Private hPauseStoringSMS As Boolean = False
    <Category("SMS.")>
    <Description("Do not store or send.")>
    Public Property PauseStoringSMS As Boolean
      Get
        Return hPauseStoringSMS
      End Get
      Set(value As Boolean)
        hPauseStoringSMS = value
      End Set
    End Property
    Private hAlarmServerName As String = String.Empty
    <Category("Eventlog.")>
    <Description("Name or IP")>
    Public Property AlarmServerName As String
      Get
        Return hAlarmServerName
      End Get
      Set(value As String)
        hAlarmServerName = value.Trim
      End Set
    End Property
    Private hAlarmServerPort As Integer = 24000
    <Category("Eventlog.")>
    <Description("Port number." & vbCrLf & "24000")>
    Public Property AlarmServerPort As Integer
      Get
        Return hAlarmServerPort
      End Get
      Set(value As Integer)
        If value > 0 AndAlso value < 65536 Then hAlarmServerPort = value
      End Set
    End Property

    Private hUseLocalEventLog As Boolean = False
    <Category("Eventlog.")>
    <Description("Log to Windows-Application. If nothing gets logged, check Admin log for details on first setup.")>
    Public Property UseLocalEventLog As Boolean
      Get
        Return hUseLocalEventLog
      End Get
      Set(value As Boolean)
        hUseLocalEventLog = value
      End Set
    End Property

    ''' <summary>
    ''' Controls whether Queue writes alerts to the admin log file.
    ''' </summary>
    Private hLogAlerts As Boolean = True
    <Category("Eventlog.")>
    <Description("Log Alerts as Administrative.")>
    Public Property LogAlerts As Boolean
      Get
        Return hLogAlerts
      End Get
      Set(value As Boolean)
        hLogAlerts = value
      End Set
    End Property


    ''' <summary>
    ''' Normalized through CultureInfo. An unknown name falls back to da-DK.
    ''' </summary>
    Private hCultureString As String = "da-DK" ' Short limited form.
    <Category("Lingo.")>
    <Description("See CultureStrings for options.")>
    Public Property CultureString As String
      Get
        Return hCultureString
      End Get
      Set(value As String)
        Try
          hCultureString = New CultureInfo(value).ToString
        Catch ex As Exception
          hCultureString = New CultureInfo("da-DK").ToString
        End Try

      End Set
    End Property

    ''' <summary>
    ''' Built once on first read from every culture known to the platform, comma separated.
    ''' </summary>
    Public ReadOnly Property CultureStrings As String
      Get
        Static Result As String = String.Empty
        If Result.Length = 0 Then
          Dim SB As New StringBuilder(2048)
          For Each Item In CultureInfo.GetCultures(CultureTypes.AllCultures)
            SB.Append(Item.Name)
            SB.Append(",")
          Next
          Result = SB.ToString.TrimEnd(","c)
        End If
        Return Result
      End Get
    End Property

    ''' <summary>
    ''' A new CultureInfo is built on every read. Browsable(False) hides it from the grid.
    ''' </summary>
    <Browsable(False)>
    Public ReadOnly Property Culture As CultureInfo
      Get
        Try
          Return New CultureInfo(hCultureString)
        Catch ex As Exception
          Return New CultureInfo("da-DK")
        End Try
      End Get
    End Property

    ''' <summary>
    ''' Only None and InMobileDK are handled by SendSMSs.
    ''' </summary>
    Public Enum SMSGatewayTypeEnum
      None
      InMobileDK
      ModemCOM_PendingImplementation
      ModemNetwork_PendingImplementation
    End Enum
    Public Overrides Function ToString() As String
      Return "Message Settings"
    End Function
  End Class

  ''' <summary>
  ''' Attachment content is held fully in memory and serialized inside the .mail file. The
  ''' parameterless constructor exists for XmlSerializer.
  ''' </summary>
  <Serializable>
  Public Class AttachmentClass
    Public Name As String
    Public Data() As Byte
    Public TimeStampUTC As Date = UtcNow

    ''' <summary>
    ''' Reads the whole file into Data and keeps its last write time in UTC for the zip entry. The
    ''' cast to Integer limits the size to Int32 range.
    ''' </summary>
    Public Sub New(AttachmentName As String, FileInfo As FileInfo)
      SetName(AttachmentName)
      ' The array gets one element per byte of the file.
      ReDim Preserve Data(CInt(FileInfo.Length) - 1)
      Using fs As New FileStream(FileInfo.FullName, FileMode.Open, FileAccess.Read)
        fs.Read(Data, 0, Data.Length)
      End Using
      TimeStampUTC = FileInfo.LastWriteTime.ToUniversalTime
    End Sub
    ''' <summary>
    ''' Nothing becomes a short ASCII placeholder, so Data is never Nothing.
    ''' </summary>
    Public Sub New(AttachmentName As String, Attachment As Byte())
      SetName(AttachmentName)
      Data = Attachment
      If Data Is Nothing Then Data = Encoding.ASCII.GetBytes("Empty attachment")
    End Sub
    ''' <summary>
    ''' StreamWriter's default encoding is UTF-8 without a byte order mark. The capacity is only an
    ''' initial size, and Attachment must not be Nothing.
    ''' </summary>
    Public Sub New(AttachmentName As String, Attachment As String)
      SetName(AttachmentName)
      Using MS As New MemoryStream(CInt(Attachment.Length * 1.1))
        Using SW As New StreamWriter(MS)
          SW.Write(Attachment)
        End Using
        Data = MS.ToArray
      End Using
    End Sub
    Public Sub New()
    End Sub
    ''' <summary>
    ''' Empty names become "NoName". ':', '\' and '/' become '-', so "C:\a/b" becomes "C--a-b" and
    ''' cannot act as a path in the zip or the mail.
    ''' </summary>
    Private Sub SetName(ByVal Name As String)
      If Name Is Nothing OrElse Name.Length = 0 Then Name = "NoName"
      Me.Name = Name.Replace(":", "-").Replace("\", "-").Replace("/", "-")
    End Sub
  End Class

  ''' <summary>
  ''' One queued mail as stored on disk. TimeStamp drives the sort order, and ToString is the mute
  ''' key used by SeenBefore.
  ''' </summary>
  <Serializable>
  Public Class MessageClass
    Implements IComparable
    ''' <summary>
    ''' Used both as the rename suffix in Queue and as the scan pattern in SendPendingMessages.
    ''' </summary>
    Public Const FileEnd As String = ".mail" ' Public due to usage.

#Region "Properties"
    Public Type As MessageTypeEnum = MessageTypeEnum.Default
    Public EventLogEntryType As Diagnostics.EventLogEntryType
    Public EventID As UShort
    Public Subject As String = String.Empty
    Public Body As String = String.Empty
    ''' <summary>
    ''' Set when the object is created, which also fixes the buffer file name in Queue.
    ''' </summary>
    Public TimeStamp As Date = UtcNow
    Public Attachments As List(Of AttachmentClass)
    Public Recipient As String
    Public Sender As String
    ''' <summary>
    ''' Not serialized, so every file read or DeepCopy starts at First.
    ''' </summary>
    <XmlIgnore>
    Public SeenBefore As SeenBeforeEnum = SeenBeforeEnum.First
#End Region

    ''' <summary>
    ''' The operands are reversed to sort newest first, so a message at 10:05 sorts before one at
    ''' 10:00. The other object is read late-bound, so it must be a MessageClass.
    ''' </summary>
    Public Function CompareTo(OtherObject As Object) As Integer Implements IComparable.CompareTo
      Return OtherObject.TimeStamp.CompareTo(TimeStamp)
    End Function

    ''' <summary>
    ''' The key is built once per instance on the first call, so later changes to Subject, Body or
    ''' Type do not change it.
    ''' </summary>
    Public Overrides Function ToString() As String
      Static LocalCache As String = Nothing
      If LocalCache Is Nothing Then LocalCache = Subject & "_" & Body & "_" & Type.ToString
      Return LocalCache
    End Function
  End Class

  ''' <summary>
  ''' A timestamped copy of a logged message, kept in memory for GetLatestMessages.
  ''' </summary>
  <Serializable>
  Public Class LatestMessageClass
    Public MessageType As MessageTypeEnum
    Public Subject As String
    Public Body As String
    Public TimeStampUTC As Date = UtcNow
  End Class

  ''' <summary>
  ''' One queued SMS as stored on disk. FileName is filled after reading, so the sender knows which
  ''' file to delete.
  ''' </summary>
  <Serializable>
  Public Class SMSClass
    Public Const FileEnd As String = ".SMS" ' Public due to usage.
    Public Recipients As List(Of String)
    Public Sender As String
    Public Message As String
    Public Flash As Boolean
    Public AtTime As Date
    ''' <summary>
    ''' Serialized as well, but overwritten with the real path each time the file is read.
    ''' </summary>
    Public FileName As String
  End Class

  ''' <summary>
  ''' The mute states used by SeenBefore. Only First and Second are sent.
  ''' </summary>
  Public Enum SeenBeforeEnum
    First
    Second
    Third
  End Enum

  ''' <summary>
  ''' Folder names come from these names, and Default means all types in GetLatestMessages.
  ''' </summary>
  Public Enum MessageTypeEnum
    [Default]
    OnlyLogFile
    Administrative
    Alert
    Report
    Direct
  End Enum
#End Region

End Class
