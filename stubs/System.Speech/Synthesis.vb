' Stand-in for System.Speech.Synthesis (not in Mono). The speech engine is Debian's espeak-ng: its
' voices are the installed voices, speaking runs espeak-ng with the selected voice, the default
' audio device is espeak-ng's own playback, and wave-file output is converted by sox to the asked
' format. Only the members that the library calls are here.
Imports System.Collections.ObjectModel
Imports System.Globalization
Imports System.IO
Imports System.Speech.AudioFormat
Imports System.Threading

Namespace System.Speech.Synthesis

    Public Enum VoiceGender
        NotSet
        Male
        Female
    End Enum

    Public Enum VoiceAge
        NotSet
    End Enum

    Public Class VoiceInfo
        Public ReadOnly Property Name As String
        Public ReadOnly Property Culture As CultureInfo
        Public ReadOnly Property Gender As VoiceGender
        ''' <summary>espeak-ng's voice file, which selects the voice where a name can't.</summary>
        Friend ReadOnly File As String

        Friend Sub New(Name As String, File As String, Culture As CultureInfo, Gender As VoiceGender)
            Me.Name = Name
            Me.File = File
            Me.Culture = Culture
            Me.Gender = Gender
        End Sub
    End Class

    ''' <summary>What SpeakAsync queued.</summary>
    Public Class Prompt
    End Class

    Public Class InstalledVoice
        Public ReadOnly Property VoiceInfo As VoiceInfo

        Friend Sub New(VoiceInfo As VoiceInfo)
            Me.VoiceInfo = VoiceInfo
        End Sub
    End Class

    Public Class SpeechSynthesizer
        Implements IDisposable

        Private VoiceFile As String
        Private WavePath As String
        Private WaveFormat As SpeechAudioFormatInfo
        Private ReadOnly SpeakLock As New Object
        Private Generation As Integer
        Private Current As Process

        Public Property Volume As Integer = 100

        ''' <summary>espeak-ng's voices whose language is a known culture.</summary>
        Public Function GetInstalledVoices() As ReadOnlyCollection(Of InstalledVoice)
            Dim Voices As New List(Of InstalledVoice)
            ' Columns: Pty, Language, Age/Gender, VoiceName, File, other languages.
            For Each Line In Run({"--voices"}).Split({vbLf}, StringSplitOptions.RemoveEmptyEntries).Skip(1)
                Dim Columns = Line.Split({" "c}, StringSplitOptions.RemoveEmptyEntries)
                If Columns.Length < 5 Then Continue For
                Dim Culture As CultureInfo
                Try
                    Culture = New CultureInfo(Columns(1))
                Catch ex As CultureNotFoundException
                    Continue For
                End Try
                Dim Gender = VoiceGender.NotSet
                If Columns(2).EndsWith("/M") Then Gender = VoiceGender.Male
                If Columns(2).EndsWith("/F") Then Gender = VoiceGender.Female
                Voices.Add(New InstalledVoice(New VoiceInfo(Columns(3), Columns(4), Culture, Gender)))
            Next
            Return Voices.AsReadOnly
        End Function

        Public Sub SelectVoice(Name As String)
            Dim Voice = GetInstalledVoices().FirstOrDefault(Function(V) V.VoiceInfo.Name = Name)
            If Voice Is Nothing Then Throw New ArgumentException("No voice named " & Name)
            VoiceFile = Voice.VoiceInfo.File
        End Sub

        ''' <summary>The first voice of that gender and culture, else of that culture, else of that gender.</summary>
        Public Sub SelectVoiceByHints(Gender As VoiceGender, Age As VoiceAge, VoiceAlternate As Integer, Culture As CultureInfo)
            Dim Voices = GetInstalledVoices().Select(Function(V) V.VoiceInfo).ToList
            Dim Choice = If(Voices.FirstOrDefault(Function(V) V.Gender = Gender AndAlso V.Culture.Equals(Culture)),
                         If(Voices.FirstOrDefault(Function(V) V.Culture.Equals(Culture)),
                            Voices.FirstOrDefault(Function(V) V.Gender = Gender)))
            If Choice IsNot Nothing Then VoiceFile = Choice.File
        End Sub

        Public Sub SelectVoiceByHints(Gender As VoiceGender)
            SelectVoiceByHints(Gender, VoiceAge.NotSet, 0, CultureInfo.InvariantCulture)
        End Sub

        Public Sub SetOutputToDefaultAudioDevice()
            WavePath = Nothing
        End Sub

        ''' <summary>Speech goes into this wave file, each Speak appended, until the output changes.</summary>
        Public Sub SetOutputToWaveFile(Path As String, FormatInfo As SpeechAudioFormatInfo)
            WavePath = Path
            WaveFormat = FormatInfo
            File.Delete(Path)
        End Sub

        Public Sub Speak(TextToSpeak As String)
            Say(TextToSpeak, False, Generation)
        End Sub

        Public Sub SpeakSsml(TextToSpeak As String)
            Say(TextToSpeak, True, Generation)
        End Sub

        Public Function SpeakAsync(TextToSpeak As String) As Prompt
            Dim Queued = Generation
            ThreadPool.QueueUserWorkItem(Sub() SayQuietly(TextToSpeak, False, Queued))
            Return New Prompt
        End Function

        Public Function SpeakSsmlAsync(TextToSpeak As String) As Prompt
            Dim Queued = Generation
            ThreadPool.QueueUserWorkItem(Sub() SayQuietly(TextToSpeak, True, Queued))
            Return New Prompt
        End Function

        ''' <summary>Drops the queued speech and ends the one being spoken.</summary>
        Public Sub SpeakAsyncCancelAll()
            Interlocked.Increment(Generation)
            Try
                Current?.Kill()
            Catch ex As InvalidOperationException
            End Try
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            SpeakAsyncCancelAll()
        End Sub

        Private Sub SayQuietly(Text As String, Ssml As Boolean, Queued As Integer)
            Try
                Say(Text, Ssml, Queued)
            Catch ex As Exception
                ' An asynchronous failure has no caller to reach.
            End Try
        End Sub

        ''' <summary>One speech at a time, in order; speech queued before a cancel is dropped.</summary>
        Private Sub Say(Text As String, Ssml As Boolean, Queued As Integer)
            SyncLock SpeakLock
                If Queued <> Generation Then Return
                Dim Arguments As New List(Of String) From {"-a", Math.Max(0, Math.Min(100, Volume)).ToString}
                If VoiceFile IsNot Nothing Then Arguments.AddRange({"-v", VoiceFile})
                If Ssml Then Arguments.Add("-m")
                If WavePath Is Nothing Then
                    Run(Arguments.Concat({"--", Text}))
                    Return
                End If
                Dim Spoken = Path.GetTempFileName, Converted = Spoken & ".wav", Joined = Spoken & ".joined.wav"
                Try
                    Run(Arguments.Concat({"-w", Spoken, "--", Text}))
                    If Queued <> Generation Then Return
                    Dim Format = {"-r", WaveFormat.SamplesPerSecond.ToString, "-b", CInt(WaveFormat.BitsPerSample).ToString, "-c", CInt(WaveFormat.Channel).ToString}
                    Run({"-R", Spoken}.Concat(Format).Concat({Converted}), "sox")
                    ' sox joins only files of one rate, so the new speech is converted before it is appended.
                    If File.Exists(WavePath) Then
                        Run({"-R", WavePath, Converted, Joined}, "sox")
                        File.Copy(Joined, Converted, True)
                    End If
                    File.Copy(Converted, WavePath, True)
                Finally
                    File.Delete(Spoken)
                    File.Delete(Converted)
                    File.Delete(Joined)
                End Try
            End SyncLock
        End Sub

        ''' <summary>Runs the program and returns its output; an exit code or an "error" line throws.</summary>
        Private Function Run(Arguments As IEnumerable(Of String), Optional Program As String = "espeak-ng") As String
            Dim Info As New ProcessStartInfo(Program, String.Join(" ", Arguments.Select(AddressOf Quote))) With {
                .UseShellExecute = False, .RedirectStandardOutput = True, .RedirectStandardError = True}
            Using Started = Process.Start(Info)
                Current = Started
                Dim Errors = Started.StandardError.ReadToEndAsync
                Dim Output = Started.StandardOutput.ReadToEnd
                Started.WaitForExit()
                Current = Nothing
                Dim Problem = Errors.Result.Split(CChar(vbLf)).FirstOrDefault(Function(L) L.StartsWith("error", StringComparison.OrdinalIgnoreCase))
                If Started.ExitCode <> 0 OrElse Problem IsNot Nothing Then
                    Throw New InvalidOperationException(Program & " failed: " & If(Problem, Errors.Result.Trim))
                End If
                Return Output
            End Using
        End Function

        Private Shared Function Quote(Argument As String) As String
            Return """" & Argument.Replace("\", "\\").Replace("""", "\""") & """"
        End Function

    End Class

End Namespace
