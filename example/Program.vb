' Example host: logs one Alert through OutgoingMessagesClass and prints today's admin log.
' Usage: Example.exe WorkFolder Subject [Body]
Module Program

    Function Main(Args As String()) As Integer
        ' Folder and subject are required; a missing body becomes an empty string below.
        If Args.Length < 2 Then
            Console.WriteLine("Usage: Example.exe WorkFolder Subject [Body]")
            Return 1
        End If
        Dim WorkFolder As String = Args(0)
        Directory.CreateDirectory(WorkFolder)
        Dim SettingsFile As String = Path.Combine(WorkFolder, "Settings.xml")
        Dim Settings As Object = OutgoingMessagesClass.MessageSettingsClass.GetDummy
        ' A first run writes the GetDummy settings to Settings.xml, and every run then loads that
        ' file through ObjectFromXMLFile, so edits to the file take effect.
        If Not File.Exists(SettingsFile) Then hSerialization.ObjectToXMLFile(Settings, SettingsFile)
        hSerialization.ObjectFromXMLFile(Settings, SettingsFile)

        Dim Messages As New OutgoingMessagesClass(WorkFolder, Settings)
        Messages.Log(OutgoingMessagesClass.MessageTypeEnum.Alert, Args(1), If(Args.Length > 2, Args(2), String.Empty))
        Messages.Flush()
        ' Today's admin log is looked up by its UTC date in yyyy-MM-dd form; the escaped dashes
        ' are literal.
        Console.Write(Messages.AdminLog(DateTime.UtcNow.ToString("yyyy\-MM\-dd")))
        Return 0
    End Function

End Module
