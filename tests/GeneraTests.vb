Imports System.IO
Imports System.Text
Imports Xunit

Public Class GeneraTests
    Private ReadOnly Tts As New TtsSwf.Genera

    Public Sub New()
        Tts.Path = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName()) & Path.DirectorySeparatorChar
        Directory.CreateDirectory(Tts.Path)
    End Sub

    <Fact>
    Public Sub VoicesListOneEntryPerEspeakVoiceNumberedFromZero()
        Dim Info As New ProcessStartInfo("espeak-ng", "--voices") With {.UseShellExecute = False, .RedirectStandardOutput = True}
        Dim Voices As Integer = Process.Start(Info).StandardOutput.ReadToEnd().Trim().Split(vbLf).Length - 1
        Dim Voci() As String = Tts.LeggiVociInstallate()
        Assert.Equal(Voices, Voci.Length)
        For i As Integer = 0 To Voci.Length - 1
            Assert.Matches("^N\. " & i & " Voce: \S", Voci(i))
        Next
    End Sub

    <Fact>
    Public Sub WaveSpeaksTheTextIntoAWav()
        Assert.Equal("OK", Tts.Wave("Hello world", "w", 0))
        Dim Wav() As Byte = File.ReadAllBytes(Tts.Path & "w.wav")
        Assert.Equal("RIFF", Encoding.ASCII.GetString(Wav, 0, 4))
        Assert.Equal("WAVE", Encoding.ASCII.GetString(Wav, 8, 4))
        Assert.True(Wav.Skip(44).Count(Function(b) b <> 0) > 10000)
    End Sub

    <Fact>
    Public Sub WaveReturnsBadVoiceAndNameAsText()
        Assert.Contains("ArgumentOutOfRangeException", Tts.Wave("Hello", "x", 99999))
        Assert.False(File.Exists(Tts.Path & "x.wav"))
        Assert.StartsWith("System.ArgumentException", Tts.Wave("Hello", "../x", 0))
    End Sub
End Class
