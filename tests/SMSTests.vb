Imports SharedBatteryGUI.OutgoingMessagesClass

''' <summary>
''' xUnit builds one gateway fixture for the whole class and hands it to each test instance through
''' the constructor.
''' </summary>
Public Class SMSTests
    Implements IClassFixture(Of InMobileGateway)

    Private ReadOnly Gateway As InMobileGateway

    Public Sub New(Gateway As InMobileGateway)
        Me.Gateway = Gateway
    End Sub

    ''' <summary>
    ''' Builds settings aimed at the fixture on loopback with a signature of "Sig". The API key is
    ''' assigned after the initializer.
    ''' </summary>
    Private Function Settings(ApiKey As String) As MessageSettingsClass
        Dim Result As New MessageSettingsClass With {
            .SMSGatewayType = MessageSettingsClass.SMSGatewayTypeEnum.InMobileDK,
            .SMSProxy = "127.0.0.1", .SMSProxyPort = Gateway.Port, .FlushSecondsAfterStart = 0, .Signature = "Sig"}
        Result.SMSAPIKey = ApiKey
        Return Result
    End Function

    ''' <summary>
    ''' Returns a unique, not yet created folder, so buffered files from different tests never mix.
    ''' </summary>
    Private Shared Function NewFolder() As String
        Return Path.Combine(Path.GetTempPath, "sms-" & Guid.NewGuid.ToString("N"))
    End Function

    <Fact>
    Public Sub QueuedSMSReachesTheGatewayOnFlush()
        ' The unique token lets WaitFor pick out this test's messages on the shared gateway.
        Dim Folder = NewFolder(), Token = Guid.NewGuid.ToString("N")
        Dim Messages As New OutgoingMessagesClass(Folder, Settings(InMobileGateway.ApiKey))
        ' An empty return means queued. One recipient has a leading '+' and one does not, the
        ' sender is padded and the text ends in CRLF.
        Assert.Equal("", Messages.QueueSMS(New List(Of String) From {"+4512345678", "4587654321"}, " AB ", "Battery low " & Token & vbCrLf, True, New Date(2026, 12, 24, 18, 30, 0)))
        ' Both recipients share a single buffered .SMS file.
        Assert.Single(Directory.GetFiles(Path.Combine(Folder, "SMSBuffer"), "*.SMS"))
        Messages.Flush()
        Dim Sent = Gateway.WaitFor(Token, 2)
        ' Column 3 of each received line holds the number with the '+' removed.
        Assert.Equal({"4512345678", "4587654321"}, Sent.Select(Function(L) L(3)))
        For Each Line In Sent
            ' Expected: the sender trimmed and suffixed with "-", the send time in sortable form,
            ' "flash" from the True argument, and the text's trailing CRLF turned into escaped \n
            ' sequences before the signature.
            Assert.Equal({"AB-", "2026-12-24 18:30:00", "flash", "Battery low " & Token & "\n\nSig"}, {Line(2), Line(4), Line(5), Line(6)})
        Next
        ' A successful flush deletes the buffer file.
        Assert.Empty(Directory.GetFiles(Path.Combine(Folder, "SMSBuffer"), "*.SMS"))
        ' The count reads as 2, SMSCount(3) still returns 2, and the next read gives 5. The
        ' argument is added after the current value is returned: 2 + 3 = 5.
        Assert.Equal(2, Messages.SMSCount(0))
        Assert.Equal(2, Messages.SMSCount(3))
        Assert.Equal(5, Messages.SMSCount(0))
    End Sub

    <Fact>
    Public Sub WrongApiKeyKeepsTheSMSQueued()
        Dim Folder = NewFolder()
        Dim Messages As New OutgoingMessagesClass(Folder, Settings("wrong-key"))
        ' With a rejected key the buffer file stays, the first admin log records the error and
        ' nothing is counted.
        Messages.QueueSMS(New List(Of String) From {"4512345678"}, "", "Hello", False, Date.Now)
        Messages.Flush()
        Assert.Single(Directory.GetFiles(Path.Combine(Folder, "SMSBuffer"), "*.SMS"))
        Dim Log = Messages.AdminLog(Messages.AdminLogList()(0))
        Assert.Contains("|Error|" & vbTab & "SendSMS error.", Log)
        Assert.Contains("Result from InMobile: error: invalid apiKey", Log)
        Assert.Equal(0, Messages.SMSCount(0))
    End Sub

    <Fact>
    Public Sub QueueSMSReturnsItsReasons()
        Dim Recipients As New List(Of String) From {"4512345678"}
        Dim Paused = Settings("k")
        Paused.PauseStoringSMS = True
        ' Each refusal returns its own reason text. A constructor without settings has no gateway.
        Assert.Equal("SMS storing and sending paused.", New OutgoingMessagesClass(NewFolder(), Paused).QueueSMS(Recipients, "", "x", False, Date.Now))
        Assert.Equal("No SMS gateway configured.", New OutgoingMessagesClass(NewFolder()).QueueSMS(Recipients, "", "x", False, Date.Now))
        Assert.Equal("No recipients.", New OutgoingMessagesClass(NewFolder(), Settings("k")).QueueSMS(New List(Of String), "", "x", False, Date.Now))
    End Sub

End Class
