' Wraps System.Speech text-to-speech around one shared synthesizer that is created on first use.
' The speak and stop methods get that instance through SpeechSynthesizer, which builds it under a
' lock, picks a voice via SetVoice and sends audio either to the default device or to a mono
' 16-bit wave file. SpeechSynthesizerReset discards the instance so the next call rebuilds it with
' new settings. Voice listing uses a temporary synthesizer and the same female-first ordering that
' voice selection uses. Exceptions from speaking are swallowed, so callers get no failure signal.
Imports System.Globalization
Imports System.Speech.Synthesis

Class Speech

    ''' <summary>
    ''' Holds a voice's name and culture for display; ToString returns the pretty name, so a list or
    ''' combo box shows it directly.
    ''' </summary>
    Public Class VoiceClass
        Public Name As String
        Public NamePretty As String
        Public Culture As CultureInfo

        Public Sub New(Voice As InstalledVoice)
            Name = Voice.VoiceInfo.Name
            Culture = Voice.VoiceInfo.Culture
            ' The culture is appended with a space, for example a voice named "Microsoft Foo" with
            ' culture en-US becomes "Foo en-US".
            NamePretty = Name.Replace("Microsoft ", "") & " " & Culture.ToString
        End Sub

        Public Overrides Function ToString() As String
            Return NamePretty
        End Function
    End Class

    ''' <summary>
    ''' Holds the shared instance; while it is Nothing, the next call to SpeechSynthesizer builds a
    ''' new one.
    ''' </summary>
    Private Shared SpeechOut As SpeechSynthesizer = Nothing

    Public Shared Sub SpeakAsync(Text As String)
        Try
            ' Calling SpeechSynthesizer with no arguments creates the instance with default
            ' settings if none exists yet, so the first speak call fixes the voice and output
            ' unless SpeechSynthesizer or SpeechSynthesizerReset was called earlier.
            If SpeechSynthesizer IsNot Nothing Then SpeechSynthesizer.SpeakAsync(Text)
        Catch ex As Exception
            ' not much we can do about errors here
        End Try
    End Sub

    Public Shared Sub Speak(Text As String)
        Try
            If SpeechSynthesizer IsNot Nothing Then SpeechSynthesizer.Speak(Text)
        Catch ex As Exception
            ' not much we can do about errors here
        End Try
    End Sub

    Public Shared Sub SpeakAsyncSSML(Text As String)
        Try
            If SpeechSynthesizer IsNot Nothing Then SpeechSynthesizer.SpeakSsmlAsync(Text)
        Catch ex As Exception
            ' not much we can do about errors here
        End Try
    End Sub

    Public Shared Sub SpeakSSML(Text As String)
        Try
            If SpeechSynthesizer IsNot Nothing Then SpeechSynthesizer.SpeakSsml(Text)
        Catch ex As Exception
            ' not much we can do about errors here
        End Try
    End Sub

    Public Shared Sub [Stop]()
        Try
            If SpeechSynthesizer IsNot Nothing Then SpeechSynthesizer.SpeakAsyncCancelAll()
        Catch ex As Exception
            ' not much we can do about errors here
        End Try
    End Sub

    Public Shared Function ListVoices() As List(Of String)
        Dim Buffer As New List(Of String)
        Try
            Using Speech As SpeechSynthesizer = New System.Speech.Synthesis.SpeechSynthesizer()
                For Each Voice In InstalledVoicesSorted(Speech)
                    ' Each entry is "name, culture". If an exception occurs, one "Error: message"
                    ' entry follows any names already added.
                    Buffer.Add(Voice.VoiceInfo.Name & ", " & Voice.VoiceInfo.Culture.ToString)
                Next
            End Using
        Catch ex As Exception
            Buffer.Add("Error: " & ex.Message)
            Return Buffer
        End Try
        Return Buffer
    End Function

    'returns the installed voices
    Public Shared Function InstalledVoices() As List(Of VoiceClass)
        Dim Buffer As New List(Of VoiceClass)
        ' Unlike ListVoices, this method lets exceptions propagate to the caller.
        Using Speech As SpeechSynthesizer = New System.Speech.Synthesis.SpeechSynthesizer()
            For Each Voice In InstalledVoicesSorted(Speech)
                Buffer.Add(New VoiceClass(Voice))
            Next
        End Using
        Return Buffer
    End Function

    Private Shared Function InstalledVoicesSorted(ByRef Speech As SpeechSynthesizer) As List(Of InstalledVoice)
        Dim VoicesSorted As New List(Of InstalledVoice)
        VoicesSorted.AddRange(Speech.GetInstalledVoices())
        ' List.Sort is not stable, so voices that compare equal may come out in any order.
        VoicesSorted.Sort(AddressOf SortVoicesByGender)
        Return VoicesSorted
    End Function

    ''' <summary>
    ''' Female voices sort before every other gender, while any two non-female voices compare equal;
    ''' for example, Male against Neutral returns 0.
    ''' </summary>
    Private Shared Function SortVoicesByGender(First As InstalledVoice, Second As InstalledVoice) As Integer
        If First.VoiceInfo.Gender = Second.VoiceInfo.Gender Then
            Return 0
        ElseIf First.VoiceInfo.Gender = VoiceGender.Female Then
            Return -1
        ElseIf Second.VoiceInfo.Gender = VoiceGender.Female Then
            Return 1
        Else
            Return 0
        End If
    End Function

    Public Shared Function SpeechSynthesizerReset(Optional Language As String = Nothing, Optional VoiceName As String = Nothing, Optional PathName As String = Nothing, Optional SamplesPerSecond As Integer = 16384) As SpeechSynthesizer
        ' Clearing the field makes the next call construct a new instance with these arguments,
        ' because SpeechSynthesizer ignores its arguments once an instance exists.
        SpeechOut = Nothing
        Return SpeechSynthesizer(Language, VoiceName, PathName, SamplesPerSecond)
    End Function

    Public Shared Function SpeechSynthesizer(Optional Language As String = Nothing, Optional VoiceName As String = Nothing, Optional PathName As String = Nothing, Optional SamplesPerSecond As Integer = 16384) As SpeechSynthesizer
        ' A Static local is shared across all calls, so concurrent first calls still create only
        ' one synthesizer.
        Static SyncObj As New Object
        SyncLock SyncObj
            ' Language, voice, path and rate take effect only here; later calls return the
            ' existing instance unchanged.
            If SpeechOut Is Nothing Then
                SpeechOut = New System.Speech.Synthesis.SpeechSynthesizer
                SetVoice(Language, VoiceName)
                SpeechOut.Volume = 100
                If PathName Is Nothing Then
                    SpeechOut.SetOutputToDefaultAudioDevice()
                Else
                    ' With the default arguments, the wave file is written at 16384 samples per
                    ' second, 16-bit mono.
                    SpeechOut.SetOutputToWaveFile(PathName, New System.Speech.AudioFormat.SpeechAudioFormatInfo(SamplesPerSecond, System.Speech.AudioFormat.AudioBitsPerSample.Sixteen, System.Speech.AudioFormat.AudioChannel.Mono))
                End If
            End If
            Return SpeechOut
        End SyncLock
    End Function

    Private Shared Sub SetVoice(Language As String, VoiceName As String)
        ' SetVoice reads SpeechOut, so it must run after the assignment above; the female-first
        ' order decides which voice wins among several matches.
        Dim Voices = InstalledVoicesSorted(SpeechOut)

        ' preference 1: search the voices for text to speech engine name
        Try
            If Not String.IsNullOrEmpty(VoiceName) Then
                For Each Voice In Voices
                    ' The match is a case-insensitive substring test, so a partial name such as
                    ' "david" selects the first voice whose name contains it.
                    If Voice.VoiceInfo.Name.ToLowerInvariant.Contains(VoiceName.ToLowerInvariant) Then
                        SpeechOut.SelectVoice(Voice.VoiceInfo.Name)
                        Return
                    End If
                Next
            End If
        Catch ex As Exception
            ' search failed we try another method.
        End Try

        ' preference 2: search the voices for language specified via argument
        Try
            If Not String.IsNullOrEmpty(Language) Then
                For Each Voice In Voices
                    ' The match is a case-insensitive prefix test on the culture name, so "en"
                    ' accepts en-US or en-GB, whichever comes first in the sorted list.
                    If Voice.VoiceInfo.Culture.Name.StartsWith(Language, StringComparison.InvariantCultureIgnoreCase) Then
                        SpeechOut.SelectVoice(Voice.VoiceInfo.Name)
                        Return
                    End If
                Next
            End If
        Catch
            ' search failed we try another method.
        End Try

        ' preference 3: search voices for thread language
        Try
            For Each Voice In Voices
                ' Falls back to the first voice whose two-letter language code equals the current
                ' thread culture's.
                If Voice.VoiceInfo.Culture.TwoLetterISOLanguageName = Globalization.CultureInfo.CurrentCulture.TwoLetterISOLanguageName Then
                    SpeechOut.SelectVoice(Voice.VoiceInfo.Name)
                    Return
                End If
            Next
        Catch ex As Exception
            ' search failed we try another method.
        End Try

        ' preference 4: search voices for BritishEnglish
        Try
            ' Return is reached only if SelectVoiceByHints does not throw; otherwise control falls
            ' through to the gender-neutral hint below.
            SpeechOut.SelectVoiceByHints(VoiceGender.Female, VoiceAge.NotSet, 0, New CultureInfo("en-GB"))
            Return
        Catch
        End Try

        ' default voice
        Try
            ' This is the last resort, and any failure here is ignored, leaving the synthesizer's
            ' own default voice in place.
            SpeechOut.SelectVoiceByHints(VoiceGender.NotSet)
        Catch ex As Exception
        End Try
    End Sub

End Class
