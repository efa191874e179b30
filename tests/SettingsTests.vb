Imports SharedBatteryGUI.OutgoingMessagesClass

Public Class SettingsTests

    <Fact>
    Public Sub SecretsRoundTripEncryptedThroughXMLFile()
        ' The application password is set first, so the secrets assigned next are encrypted with
        ' it.
        Dim Settings As New MessageSettingsClass With {.ApplicationPassword = "app secret"}
        Settings.SMTPPassword = " mail pass "
        Settings.SMSAPIKey = "api-key"
        ' The setter trims the value.
        Assert.Equal("mail pass", Settings.SMTPPassword)
        ' The Crypted properties hold no plain text.
        Assert.DoesNotContain("mail pass", Settings.SMTPPasswordCrypted)
        Assert.DoesNotContain("api-key", Settings.SMSAPIKeyCrypted)

        Dim FileName = Path.Combine(Path.GetTempPath, Guid.NewGuid.ToString("N") & ".xml")
        Dim Saved As Object = Settings
        hSerialization.ObjectToXMLFile(Saved, FileName)
        ' The application password itself is not written to the file.
        Assert.DoesNotContain("app secret", File.ReadAllText(FileName))
        Dim Loaded As Object = New MessageSettingsClass
        hSerialization.ObjectFromXMLFile(Loaded, FileName)
        ' A loaded copy without the right application password returns String.Empty, with no
        ' exception. This holds for a wrong password too.
        Assert.Equal(String.Empty, Loaded.SMTPPassword)
        Loaded.ApplicationPassword = "wrong"
        Assert.Equal(String.Empty, Loaded.SMTPPassword)
        Assert.Equal(String.Empty, Loaded.SMSAPIKey)
        Loaded.ApplicationPassword = "app secret"
        Assert.Equal("mail pass", Loaded.SMTPPassword)
        Assert.Equal("api-key", Loaded.SMSAPIKey)
    End Sub

    <Fact>
    Public Sub ChecksKeepValidValues()
        ' GetDummy ends each address in eMailAdmins with ";".
        Dim Settings = MessageSettingsClass.GetDummy
        Assert.Equal(ExampleAddress & ";", Settings.eMailAdmins)
        ' Out-of-range values read back as fixed ones: negative seconds give 100, a negative flush
        ' interval gives 0 and port 70000 gives 25. The host name is trimmed, a malformed sender
        ' reads as ExampleAddress and an unknown culture gives da-DK.
        Settings.TimeBetweenEMails_s = -5
        Settings.FlushEveryMinutes = -5
        Settings.SMTPServerPort = 70000
        Settings.SMTPServerName = " host "
        Settings.eMailSender = "not an address"
        Settings.CultureString = "xx-nonsense-culture"
        Assert.Equal(100, Settings.TimeBetweenEMails_s)
        Assert.Equal(0, Settings.FlushEveryMinutes)
        Assert.Equal(25, Settings.SMTPServerPort)
        Assert.Equal("host", Settings.SMTPServerName)
        Assert.Equal(ExampleAddress, Settings.eMailSender)
        Assert.Equal("da-DK", Settings.Culture.Name)
        Settings.CultureString = "en-GB"
        Assert.Equal("en-GB", Settings.Culture.Name)
        Assert.Contains("en-US", Settings.CultureStrings.Split(","c))
        ' One bad entry makes the whole alert list throw ArgumentException.
        Assert.Throws(Of ArgumentException)(Sub() Settings.eMailAlerts = "ok@example.com;bad address")
    End Sub

End Class
