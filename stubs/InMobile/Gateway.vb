' Stand-in for the InMobile SMS web gateway (mm.inmobile.dk), which can't be reached here. It is an
' HTTP proxy on 127.0.0.1 that answers CONNECT for mm.inmobile.dk:443, takes the TLS connection with
' a certificate for that name and serves GET /Api/V2/Get/SendMessages: it checks the apiKey, the
' sender, the recipients, the send time and the text, answers "error: ..." when one is wrong, and
' otherwise writes each accepted SMS to standard output and answers with its id.
' Usage: mono InMobile.exe Port ApiKey CertificatePfx
Imports System.IO
Imports System.Net
Imports System.Net.Security
Imports System.Net.Sockets
Imports System.Security.Authentication
Imports System.Security.Cryptography.X509Certificates
Imports System.Text
Imports System.Threading

Public Class Gateway

    Private Const Host As String = "mm.inmobile.dk"
    Private Shared ApiKey As String
    Private Shared Certificate As X509Certificate2
    Private Shared NextId As Integer = 0

    Public Shared Sub Main(Args As String())
        ApiKey = Args(1)
        Certificate = New X509Certificate2(Args(2), "")
        Dim Listener As New TcpListener(IPAddress.Loopback, Integer.Parse(Args(0)))
        Listener.Start()
        Console.WriteLine("Listening on 127.0.0.1:" & Args(0))
        Do
            Dim Client = Listener.AcceptTcpClient
            Dim Worker As New Thread(Sub() Serve(Client)) With {.IsBackground = True}
            Worker.Start()
        Loop
    End Sub

    Private Shared Sub Serve(Client As TcpClient)
        Try
            Using Client
                Dim Network = Client.GetStream
                Dim Connect = ReadHead(Network)
                If Not Connect.StartsWith("CONNECT " & Host & ":443 ", StringComparison.OrdinalIgnoreCase) Then
                    Write(Network, "HTTP/1.1 502 Bad Gateway" & vbCrLf & "Content-Length: 0" & vbCrLf & vbCrLf)
                    Return
                End If
                Write(Network, "HTTP/1.1 200 Connection established" & vbCrLf & vbCrLf)
                Using Tls As New SslStream(Network)
                    Tls.AuthenticateAsServer(Certificate, False, SslProtocols.Tls12, False)
                    Dim Request = ReadHead(Tls).Split({vbCrLf}, StringSplitOptions.None)(0).Split(" "c)
                    Dim Answer As String
                    If Request.Length < 2 OrElse Request(0) <> "GET" OrElse Not Request(1).StartsWith("/Api/V2/Get/SendMessages?") Then
                        Answer = "error: unknown request"
                    Else
                        Answer = SendMessages(Web.HttpUtility.ParseQueryString(Request(1).Substring(Request(1).IndexOf("?"c) + 1)))
                    End If
                    Dim Body = Encoding.UTF8.GetBytes(Answer)
                    Write(Tls, "HTTP/1.1 200 OK" & vbCrLf & "Content-Type: text/plain; charset=utf-8" & vbCrLf &
                          "Content-Length: " & Body.Length & vbCrLf & "Connection: close" & vbCrLf & vbCrLf)
                    Tls.Write(Body, 0, Body.Length)
                End Using
            End Using
        Catch ex As Exception
            Console.Error.WriteLine("Connection failed: " & ex.Message)
        End Try
    End Sub

    ''' <summary>Checks the parameters; returns "error: ..." or the id of the accepted message.</summary>
    Private Shared Function SendMessages(Query As Specialized.NameValueCollection) As String
        If Query("apiKey") <> ApiKey Then Return "error: invalid apiKey"
        Dim Sender = If(Query("sendername"), "")
        If Sender.Length < 3 OrElse Sender.Length > 11 Then Return "error: sendername must be 3 to 11 characters"
        Dim Recipients = If(Query("recipients"), "").Split(","c)
        For Each Recipient In Recipients
            If Recipient.Length < 4 OrElse Recipient.Length > 15 OrElse Not Recipient.All(AddressOf Char.IsDigit) Then Return "error: invalid recipient '" & Recipient & "'"
        Next
        Dim SendTime As Date
        If Not Date.TryParseExact(Query("sendtime"), "yyyy-MM-dd HH:mm:ss", Globalization.CultureInfo.InvariantCulture, Globalization.DateTimeStyles.None, SendTime) Then Return "error: invalid sendtime"
        Dim Text = If(Query("text"), "")
        If Text.Length = 0 Then Return "error: no text"
        Dim Flash = String.Equals(Query("flash"), "true", StringComparison.OrdinalIgnoreCase)
        Dim Id = "msg-" & Interlocked.Increment(NextId).ToString
        ' Accepted messages are only printed here, one tab-separated line per recipient under a
        ' shared id with backslash, CR and LF escaped in the text, while the real gateway delivers
        ' them as SMS.
        SyncLock Console.Out
            For Each Recipient In Recipients
                Console.WriteLine(String.Join(vbTab, "SMS", Id, Sender, Recipient, SendTime.ToString("yyyy-MM-dd HH:mm:ss"),
                                              If(Flash, "flash", "normal"), Text.Replace("\", "\\").Replace(vbCr, "\r").Replace(vbLf, "\n")))
            Next
        End SyncLock
        Return Id
    End Function

    Private Shared Function ReadHead(Stream As Stream) As String
        Dim Head As New StringBuilder
        Do
            Dim Value = Stream.ReadByte
            If Value < 0 Then Exit Do
            Head.Append(ChrW(Value))
        Loop Until Head.Length >= 4 AndAlso Head.ToString(Head.Length - 4, 4) = vbCrLf & vbCrLf
        Return Head.ToString
    End Function

    Private Shared Sub Write(Stream As Stream, Text As String)
        Dim Bytes = Encoding.ASCII.GetBytes(Text)
        Stream.Write(Bytes, 0, Bytes.Length)
    End Sub

End Class
