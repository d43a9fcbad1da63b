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

    <Fact>
    Public Sub Mp3EncodesTheWav()
        Tts.Wave("Hello world", "m", 0)
        Assert.Equal("OK", Tts.Mp3("m"))
        Dim Mp3() As Byte = File.ReadAllBytes(Tts.Path & "m.mp3")
        Dim At As Integer = If(Encoding.ASCII.GetString(Mp3, 0, 3) = "ID3", 10 + (Mp3(6) * 2097152 + Mp3(7) * 16384 + Mp3(8) * 128 + Mp3(9)), 0)
        Assert.Equal(&HFF, CInt(Mp3(At)))
        Assert.Equal(&HE0, Mp3(At + 1) And &HE0)
    End Sub

    ''' <summary>Step writes the file FlashSwf reads: the WAV's length in ms, then ascending phones that ValutaPhoneme knows.</summary>
    Private Sub AssertWritesPhonemeTimings(ByVal Passo As Func(Of String, Object))
        Tts.Wave("Hello world", "a", 0)
        Assert.Equal("OK", Passo("a"))
        Dim Righe() As String = File.ReadAllLines(Tts.Path & "a.txt")
        Dim Ms As Long = (New FileInfo(Tts.Path & "a.wav").Length - 44) * 1000 \ 44100
        Assert.InRange(CLng(Righe(0).Split(vbTab)(1)), Ms - 5, Ms + 5)
        Assert.True(Righe.Length > 3)
        Dim Fine As Integer = 0
        For Each Riga As String In Righe.Skip(1)
            Dim Campi() As String = Riga.Split(vbTab)
            Assert.NotEqual("0", Tts.ValutaPhoneme(Campi(0)))
            Assert.InRange(CInt(Campi(1)), Fine, Integer.MaxValue)
            Fine = CInt(Campi(1))
        Next
    End Sub

    <Fact>
    Public Sub AsrWritesThePhonemeTimings()
        AssertWritesPhonemeTimings(Function(Nome) Tts.Asr(Nome))
    End Sub

    <Fact>
    Public Sub AnnosoftAsrWritesThePhonemeTimings()
        AssertWritesPhonemeTimings(Function(Nome) Tts.AnnosoftAsr(Nome))
    End Sub
End Class
