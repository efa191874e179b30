''' <summary>
''' Makes the certificate and starts the InMobile stand-in from stubs/InMobile on a free loopback
''' port; collects the SMS lines it writes.
''' </summary>
Public Class InMobileGateway
    Implements IDisposable

    Public Const ApiKey As String = "test-api-key"
    ''' <summary>
    ''' The port is picked once per instance and handed to the gateway on its command line.
    ''' </summary>
    Public ReadOnly Port As Integer = SmtpServer.FreePort
    Private ReadOnly Lines As New List(Of String)
    Private ReadOnly Gateway As Process

    Public Sub New()
        ' Climbs four folders from the test binaries to the root that holds the stub's script and
        ' build output.
        Dim Root = Path.GetFullPath(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "..", "..", "..", ".."))
        ' Each instance gets its own certificate folder under the temp path.
        Dim CertFolder = Path.Combine(Path.GetTempPath, "inmobile-" & Guid.NewGuid.ToString("N"))
        ' make-cert.sh has to finish first, because the gateway loads cert.pfx as soon as it
        ' starts.
        Process.Start("bash", $"{Root}/stubs/InMobile/make-cert.sh {CertFolder}").WaitForExit()
        Gateway = Process.Start(New ProcessStartInfo("mono",
            $"{Root}/stubs/InMobile/bin/Debug/net48/InMobile.exe {Port} {ApiKey} {CertFolder}/cert.pfx") With {
            .UseShellExecute = False, .RedirectStandardOutput = True})
        ' Output lines arrive on another thread, so Lines is locked here and in WaitFor; a null
        ' Data marks the end of the stream and is skipped.
        AddHandler Gateway.OutputDataReceived, Sub(Sender, E)
                                                   If E.Data IsNot Nothing Then SyncLock Lines : Lines.Add(E.Data) : End SyncLock
                                               End Sub
        Gateway.BeginOutputReadLine()
        ' The gateway prints Listening only after its listener has started, so connections are
        ' accepted once this returns.
        WaitFor("Listening", 1)
    End Sub

    ''' <summary>Waits for Count output lines that contain Text, and returns them split by tab.</summary>
    Public Function WaitFor(Text As String, Count As Integer) As List(Of String())
        ' The function gives Nothing until at least Count matching lines exist; every matching
        ' line seen so far is returned, which can be more than Count.
        Return SmtpServer.Poll(Function()
                                   SyncLock Lines
                                       Dim Found = Lines.Where(Function(L) L.Contains(Text)).Select(Function(L) L.Split(CChar(vbTab))).ToList
                                       Return If(Found.Count >= Count, Found, Nothing)
                                   End SyncLock
                               End Function, "Gateway did not write " & Text, 20)
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Killing a process that has already exited would throw, hence the check.
        If Not Gateway.HasExited Then Gateway.Kill()
    End Sub

End Class
