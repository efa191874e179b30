Imports System.Globalization
Imports System.Threading

Public Class SpeechTests

    ''' <summary>
    ''' xUnit makes a new instance per test, so each test gets its own folder and constructor run.
    ''' </summary>
    Private ReadOnly Folder As String = Path.Combine(Path.GetTempPath, "speech-" & Guid.NewGuid.ToString("N"))

    ''' <summary>espeak-ng's own voices, plus one female British voice in a copy of its data folder.</summary>
    Public Sub New()
        Dim Data = Directory.CreateDirectory(Path.Combine(Folder, "espeak-ng-data")).FullName
        Dim Version = Process.Start(New ProcessStartInfo("espeak-ng", "--version") With {.UseShellExecute = False, .RedirectStandardOutput = True})
        ' Reads the installed data path from the "Data at: " line of the version output.
        Dim Installed = Version.StandardOutput.ReadToEnd.Split({"Data at: "}, StringSplitOptions.None)(1).Trim
        ' Links every data entry except "voices", so "voices" can be a real folder holding the
        ' test voice.
        For Each Item In Directory.GetFileSystemEntries(Installed).Where(Function(E) Path.GetFileName(E) <> "voices")
            Process.Start("ln", $"-s {Item} {Data}/").WaitForExit()
        Next
        Directory.CreateDirectory(Path.Combine(Data, "voices", "test"))
        ' The voice file gives the name, the language and the gender on separate lines.
        File.WriteAllText(Path.Combine(Data, "voices", "test", "female"), "name Test_Female_British" & vbLf & "language en-gb" & vbLf & "gender female" & vbLf)
        ' Set process-wide to the parent of espeak-ng-data, so every later synthesizer in this
        ' process reads this copy.
        Environment.SetEnvironmentVariable("ESPEAK_DATA_PATH", Folder)
    End Sub

    Private Function SpeakToFile(Text As String, Optional Language As String = Nothing, Optional VoiceName As String = Nothing, Optional Rate As Integer = 16384) As Byte()
        ' A fresh file per call, so earlier outputs are never overwritten.
        Dim FileName = Path.Combine(Folder, Guid.NewGuid.ToString("N") & ".wav")
        Speech.SpeechSynthesizerReset(Language, VoiceName, FileName, Rate)
        Speech.Speak(Text)
        Return File.ReadAllBytes(FileName)
    End Function

    ''' <summary>Channels, samples per second and bits per sample from the fmt chunk, and the data length.</summary>
    Private Shared Function WaveFormat(Wave As Byte()) As Integer()
        ' Chunks start after the 12-byte RIFF header. Each has a 4-byte id and a 4-byte
        ' little-endian size, so the loop hops 8 + size until "fmt ".
        Dim Fmt = 12
        While Text.Encoding.ASCII.GetString(Wave, Fmt, 4) <> "fmt "
            Fmt += 8 + BitConverter.ToInt32(Wave, Fmt + 4)
        End While
        ' Within the fmt chunk, channels sit at +10, samples per second at +12 and bits per sample
        ' at +22.
        Return {BitConverter.ToInt16(Wave, Fmt + 10), BitConverter.ToInt32(Wave, Fmt + 12), BitConverter.ToInt16(Wave, Fmt + 22)}
    End Function

    <Fact>
    Public Sub VoicesAreEspeakNgsFemaleFirst()
        Dim Names = Speech.ListVoices()
        ' The test voice is listed first. ListVoices uses "Name, culture", while voice ToString
        ' uses "Name culture".
        Assert.Equal("Test_Female_British, en-GB", Names(0))
        Assert.Contains("English_(Great_Britain), en-GB", Names)
        Assert.Contains("German, de", Names)
        Dim Voices = Speech.InstalledVoices()
        Assert.Equal(Names.Count, Voices.Count)
        Assert.Equal("Test_Female_British en-GB", Voices(0).ToString)
        Assert.Equal("de", Voices.First(Function(V) V.Name = "German").Culture.Name)
    End Sub

    <Fact>
    Public Sub SpeaksIntoWaveFileOfTheAskedRate()
        Dim Short_ = SpeakToFile("Hello", Rate:=11025)
        Dim Long_ = SpeakToFile("Hello, the battery is charged and the sun is shining", Rate:=8000)
        Assert.Equal({1, 11025, 16}, WaveFormat(Short_))
        Assert.Equal({1, 8000, 16}, WaveFormat(Long_))
        ' The short length is scaled by 8000/11025 to compare at equal rates. For a 22050-byte
        ' short file, the long one must exceed 32000 bytes.
        Assert.True(Long_.Length > 2 * Short_.Length * 8000 / 11025)
        Dim Plain = SpeakToFile("<speak>Hello</speak>")
        Dim FileName = Path.Combine(Folder, "ssml.wav")
        Speech.SpeechSynthesizerReset(PathName:=FileName)
        Speech.SpeakSSML("<speak>Hello</speak>")
        ' Speaking the markup as plain text adds to the audio, so the SSML rendering must be under
        ' half that size.
        Assert.True(File.ReadAllBytes(FileName).Length * 2 < Plain.Length)
    End Sub

    <Fact>
    Public Sub AsyncSpeechWritesUnlessStopped()
        Dim Stopped = Path.Combine(Folder, "stopped.wav"), Spoken = Path.Combine(Folder, "spoken.wav")
        Speech.SpeechSynthesizerReset(PathName:=Stopped)
        ' Stopping straight after SpeakAsync must keep the first file from ever appearing.
        Speech.SpeakAsync(String.Join(" ", Enumerable.Repeat("the battery is charged", 10)))
        Speech.Stop()
        Speech.SpeechSynthesizerReset(PathName:=Spoken)
        Speech.SpeakAsyncSSML("<speak>Hello <break time=""1s""/> again</speak>")
        ' The poll waits up to 20 s for the second file. The extra 1.5 s gives a wrongly unstopped
        ' first utterance time to show up.
        SmtpServer.Poll(Function() If(File.Exists(Spoken), Spoken, Nothing), "No speech in " & Spoken, 20)
        Thread.Sleep(1500)
        Assert.False(File.Exists(Stopped))
    End Sub

    <Fact>
    Public Sub VoiceIsChosenByNameThenLanguageThenCulture()
        ' A partial name "germ" picks German, and the language "DE" matches regardless of case. A
        ' different language changes the output, and an explicit name outranks the language.
        Dim German = SpeakToFile("Guten Tag", VoiceName:="germ")
        Assert.Equal(German, SpeakToFile("Guten Tag", Language:="DE"))
        Assert.NotEqual(German, SpeakToFile("Guten Tag", Language:="fr-fr"))
        Assert.Equal(German, SpeakToFile("Guten Tag", Language:="da", VoiceName:="German"))
        Dim Before = CultureInfo.CurrentCulture
        Try
            CultureInfo.CurrentCulture = New CultureInfo("de-AT")
            ' With neither name nor language, the current culture de-AT leads to the German voice.
            Assert.Equal(German, SpeakToFile("Guten Tag"))
        Finally
            ' Restored in Finally so the changed culture cannot leak into other tests.
            CultureInfo.CurrentCulture = Before
        End Try
        ' An unknown language gives the same output as the test voice.
        Assert.Equal(SpeakToFile("Guten Tag", VoiceName:="Test_Female_British"), SpeakToFile("Guten Tag", Language:="xx"))
    End Sub

End Class
