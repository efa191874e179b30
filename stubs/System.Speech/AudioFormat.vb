' Stand-in for System.Speech.AudioFormat (not in Mono): the wave format that
' SpeechSynthesizer.SetOutputToWaveFile writes, handed on to sox.
Namespace System.Speech.AudioFormat

    Public Enum AudioBitsPerSample
        Sixteen = 16
    End Enum

    Public Enum AudioChannel
        Mono = 1
    End Enum

    Public Class SpeechAudioFormatInfo
        Friend ReadOnly SamplesPerSecond As Integer
        Friend ReadOnly BitsPerSample As AudioBitsPerSample
        Friend ReadOnly Channel As AudioChannel

        Public Sub New(SamplesPerSecond As Integer, BitsPerSample As AudioBitsPerSample, Channel As AudioChannel)
            Me.SamplesPerSecond = SamplesPerSecond
            Me.BitsPerSample = BitsPerSample
            Me.Channel = Channel
        End Sub
    End Class

End Namespace
