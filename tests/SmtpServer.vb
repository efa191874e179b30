Imports System.Net
Imports System.Net.Sockets
Imports System.Text
Imports System.Threading

''' <summary>
''' Starts Debian's aiosmtpd on a free loopback port; every mail it receives lands in a Maildir.
''' </summary>
Public Class SmtpServer
    Implements IDisposable

    ''' <summary>
    ''' Chosen once in the constructor and passed to the SMTP process.
    ''' </summary>
    Public ReadOnly Port As Integer
    ''' <summary>
    ''' A unique path per instance, handed to the aiosmtpd Mailbox handler as its argument.
    ''' </summary>
    Public ReadOnly MailDir As String = Path.Combine(Path.GetTempPath, "maildir-" & Guid.NewGuid.ToString("N"))
    Private ReadOnly Server As Process

    Public Sub New()
        Port = FreePort()
        ' Runs the aiosmtpd module listening on loopback at Port, with the Mailbox handler writing
        ' into MailDir.
        Server = Process.Start(New ProcessStartInfo("/usr/bin/python3",
            $"-m aiosmtpd -n -l 127.0.0.1:{Port} -c aiosmtpd.handlers.Mailbox {MailDir}") With {.UseShellExecute = False})
        ' Waits for the listener. Each refused connect sleeps 100 ms, and after 20 s the last
        ' SocketException is rethrown.
        Dim Until = DateTime.UtcNow.AddSeconds(20)
        Do
            Try
                ' The connection only probes readiness and is closed at once by Using.
                Using Client As New TcpClient("127.0.0.1", Port)
                    Exit Do
                End Using
            Catch ex As SocketException
                If DateTime.UtcNow > Until Then Throw
                Thread.Sleep(100)
            End Try
        Loop
    End Sub

    ''' <summary>
    ''' Binding to port 0 lets the OS pick a free port, which is read and then released for the
    ''' server.
    ''' </summary>
    Public Shared Function FreePort() As Integer
        Dim Listener As New TcpListener(IPAddress.Loopback, 0)
        Listener.Start()
        FreePort = CType(Listener.LocalEndpoint, IPEndPoint).Port
        Listener.Stop()
    End Function

    ''' <summary>
    ''' Delivered mail sits in the Maildir "new" subfolder, which does not exist before the first
    ''' delivery. Mails match when their Subject contains the text.
    ''' </summary>
    Public Function Mails(Subject As String) As List(Of Mail)
        Dim Folder = Path.Combine(MailDir, "new")
        If Not Directory.Exists(Folder) Then Return New List(Of Mail)
        Return Directory.GetFiles(Folder).Select(Function(F) New Mail(File.ReadAllText(F))).Where(Function(M) M.Header("Subject").Contains(Subject)).ToList
    End Function

    ''' <summary>
    ''' Returns the first matching mail or throws TimeoutException after Seconds.
    ''' </summary>
    Public Function WaitFor(Subject As String, Optional Seconds As Integer = 15) As Mail
        Return Poll(Function() Mails(Subject).FirstOrDefault, "No mail with " & Subject, Seconds)
    End Function

    ''' <summary>Calls Probe until it returns something, for at most Seconds.</summary>
    Public Shared Function Poll(Of T As Class)(Probe As Func(Of T), Failure As String, Seconds As Integer) As T
        ' The probe runs before the deadline is checked, so it runs at least once even when
        ' Seconds is 0.
        Dim Until = DateTime.UtcNow.AddSeconds(Seconds)
        Do
            Dim Found = Probe()
            If Found IsNot Nothing Then Return Found
            If DateTime.UtcNow > Until Then Throw New TimeoutException(Failure)
            Thread.Sleep(100)
        Loop
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Kills the process only while it is still running.
        If Not Server.HasExited Then Server.Kill()
    End Sub

    ''' <summary>A received mail: its headers, decoded text and attachments by name.</summary>
    Public Class Mail
        ''' <summary>
        ''' Header names match regardless of case, so "content-type" finds "Content-Type".
        ''' </summary>
        Public ReadOnly Headers As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
        Public ReadOnly Text As String
        Public ReadOnly Attachments As New Dictionary(Of String, Byte())

        Public Sub New(Raw As String)
            ' Line endings are normalized to LF, then the text is split at the first blank line
            ' into the header block and the body.
            Dim Parts = Raw.Replace(vbCrLf, vbLf).Split({vbLf & vbLf}, 2, StringSplitOptions.None)
            For Each Line In Parts(0).Split(CChar(vbLf))
                Dim Colon = Line.IndexOf(":"c)
                ' Only the first occurrence of a header is kept. Lines without a colon after their
                ' first character are ignored.
                If Colon > 0 AndAlso Not Headers.ContainsKey(Line.Substring(0, Colon)) Then Headers(Line.Substring(0, Colon)) = Line.Substring(Colon + 1).Trim
            Next
            Dim Type = Header("Content-Type")
            If Not Type.StartsWith("multipart") Then
                Text = Decode(Header("Content-Transfer-Encoding"), Parts(1))
                Return
            End If
            ' The boundary is taken from the boundary= parameter with quotes stripped and "--"
            ' prefixed, e.g. boundary="b1" gives "--b1".
            Dim Boundary = "--" & Type.Substring(Type.IndexOf("boundary=") + 9).Trim(""""c)
            ' Skip(1) drops the text before the first boundary. A closing "--" part has no blank
            ' line and is skipped below.
            For Each Part In Parts(1).Split({Boundary}, StringSplitOptions.None).Skip(1)
                Dim Section = Part.Trim(CChar(vbLf)).Split({vbLf & vbLf}, 2, StringSplitOptions.None)
                If Section.Length < 2 Then Continue For
                ' A part whose headers carry name= is stored as a Base64-decoded attachment.
                ' Otherwise it is text decoded with its own header block, and a later text part
                ' overwrites an earlier one.
                Dim Name = ParameterValue(Section(0), "name=")
                If Name Is Nothing Then
                    Text = Decode(Section(0), Section(1))
                Else
                    Attachments(Name) = Convert.FromBase64String(Section(1))
                End If
            Next
        End Sub

        Public Function Header(Name As String) As String
            ' A missing header yields String.Empty, so callers can use Contains and StartsWith
            ' without a Nothing check.
            Return If(Headers.ContainsKey(Name), Headers(Name), String.Empty)
        End Function

        Private Shared Function ParameterValue(Headers As String, Key As String) As String
            Dim At = Headers.IndexOf(Key)
            If At < 0 Then Return Nothing
            ' Takes the text after Key up to ';' or the line end and trims quotes and spaces, e.g.
            ' name="a.txt"; x gives a.txt.
            Return Headers.Substring(At + Key.Length).Split(CChar(vbLf), ";"c)(0).Trim(""""c, " "c)
        End Function

        Private Shared Function Decode(TransferEncoding As String, Body As String) As String
            ' Only base64 bodies are decoded, as UTF-8. Any other encoding is returned as raw
            ' text.
            If TransferEncoding.Contains("base64") Then Return Encoding.UTF8.GetString(Convert.FromBase64String(Body))
            Return Body
        End Function
    End Class

End Class
