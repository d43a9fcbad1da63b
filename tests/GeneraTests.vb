Imports System.IO
Imports System.Text
Imports Xunit

''' <summary>
''' xUnit builds a new instance for each test, so every test gets its own Genera writing into a
''' fresh random folder under the temp directory and never sees another test's files; several tests
''' start espeak-ng and need it installed.
''' </summary>
Public Class GeneraTests
    Private ReadOnly Tts As New TtsSwf.Genera

    Public Sub New()
        Tts.Path = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName()) & Path.DirectorySeparatorChar
        Directory.CreateDirectory(Tts.Path)
    End Sub

    <Fact>
    Public Sub VoicesListOneEntryPerEspeakVoiceNumberedFromZero()
        Dim Info As New ProcessStartInfo("espeak-ng", "--voices") With {.UseShellExecute = False, .RedirectStandardOutput = True}
        ' espeak-ng prints one header line before its voices, so the trimmed output's line count
        ' minus one is the voice count; for example, a header and three voices give 4 lines and so
        ' 3.
        Dim Voices As Integer = Process.Start(Info).StandardOutput.ReadToEnd().Trim().Split(vbLf).Length - 1
        Dim Voci() As String = Tts.LeggiVociInstallate()
        Assert.Equal(Voices, Voci.Length)
        For i As Integer = 0 To Voci.Length - 1
            ' Each entry must begin "N. i Voce: " and then a non-space, with i equal to its
            ' position in the list.
            Assert.Matches("^N\. " & i & " Voce: \S", Voci(i))
        Next
    End Sub

    <Fact>
    Public Sub WaveSpeaksTheTextIntoAWav()
        Assert.Equal("OK", Tts.Wave("Hello world", "w", 0))
        Dim Wav() As Byte = File.ReadAllBytes(Tts.Path & "w.wav")
        Assert.Equal("RIFF", Encoding.ASCII.GetString(Wav, 0, 4))
        Assert.Equal("WAVE", Encoding.ASCII.GetString(Wav, 8, 4))
        ' More than 10000 non-zero bytes after the 44-byte header show that speech was written,
        ' not just silence.
        Assert.True(Wav.Skip(44).Count(Function(b) b <> 0) > 10000)
    End Sub

    <Fact>
    Public Sub WaveReturnsBadVoiceAndNameAsText()
        ' A voice index out of range and a name with a path part are both reported as returned
        ' text rather than thrown, and the bad voice must leave no file behind.
        Assert.Contains("ArgumentOutOfRangeException", Tts.Wave("Hello", "x", 99999))
        Assert.False(File.Exists(Tts.Path & "x.wav"))
        Assert.StartsWith("System.ArgumentException", Tts.Wave("Hello", "../x", 0))
    End Sub

    <Fact>
    Public Sub Mp3EncodesTheWav()
        Tts.Wave("Hello world", "m", 0)
        Assert.Equal("OK", Tts.Mp3("m"))
        Dim Mp3() As Byte = File.ReadAllBytes(Tts.Path & "m.mp3")
        ' An ID3v2 tag stores its size as four 7-bit bytes, hence the multipliers 2^21, 2^14 and
        ' 2^7, and its 10-byte header is added to reach the first MPEG frame, whose first 11 bits
        ' must be set.
        Dim At As Integer = If(Encoding.ASCII.GetString(Mp3, 0, 3) = "ID3", 10 + (Mp3(6) * 2097152 + Mp3(7) * 16384 + Mp3(8) * 128 + Mp3(9)), 0)
        Assert.Equal(&HFF, CInt(Mp3(At)))
        Assert.Equal(&HE0, Mp3(At + 1) And &HE0)
    End Sub

    ''' <summary>Step writes the file FlashSwf reads: the WAV's length in ms, then ascending phones that ValutaPhoneme knows.</summary>
    Private Sub AssertWritesPhonemeTimings(ByVal Passo As Func(Of String, Object))
        Tts.Wave("Hello world", "a", 0)
        Assert.Equal("OK", Passo("a"))
        Dim Righe() As String = File.ReadAllLines(Tts.Path & "a.txt")
        ' This assumes a 44-byte header and 44100 bytes per second; for example, 88244 bytes gives
        ' 88200 * 1000 \ 44100 = 2000 ms, and the first line may differ by 5 ms either way.
        Dim Ms As Long = (New FileInfo(Tts.Path & "a.wav").Length - 44) * 1000 \ 44100
        Assert.InRange(CLng(Righe(0).Split(vbTab)(1)), Ms - 5, Ms + 5)
        Assert.True(Righe.Length > 3)
        Dim Fine As Integer = 0
        ' Each later line is a phone and its time: ValutaPhoneme must not give "0" for any phone,
        ' and the times must never decrease.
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

    <Fact>
    Public Sub FlashSwfMovesTheMouthByThePhones()
        Tts.Wave("Hello world", "f", 0)
        Tts.Mp3("f")
        ' A hand-written timing file (1000 ms in all, then p at 200 and ow at 500) makes the frame
        ' count and mouth changes fixed instead of depending on recognition.
        File.WriteAllText(Tts.Path & "f.txt", "f.wav" & vbTab & "1000" & vbLf & "p" & vbTab & "200" & vbLf & "ow" & vbTab & "500" & vbLf)
        Assert.Equal("OK", Tts.FlashSwf("f"))
        Dim Swf() As Byte = File.ReadAllBytes(Tts.Path & "f.swf")
        Assert.Equal("FWS", Encoding.ASCII.GetString(Swf, 0, 3))
        Assert.Equal(7, CInt(Swf(3)))
        ' The stage RECT's first 5 bits give its field width n, so 5 + 4n bits, rounded up to
        ' whole bytes, follow the 8-byte header; At then points at the frame rate's fractional
        ' byte, with the whole frames per second at At + 1 and the frame count at At + 2.
        Dim At As Integer = 8 + (5 + 4 * (Swf(8) >> 3) + 7) \ 8
        Assert.Equal(12, CInt(Swf(At + 1)))
        ' 1000 ms at 83.33 ms per frame is 12.0005, which CInt makes 12, plus one frame gives 13.
        Assert.Equal(CInt(1000 / 83.33) + 1, BitConverter.ToUInt16(Swf, At + 2))
        At += 4
        ' Each tag starts with 2 bytes holding its code in the top 10 bits and its length in the
        ' low 6, where 63 means a 4-byte length follows; the loop skips tags until the first
        ' DoAction, code 12.
        Do Until BitConverter.ToUInt16(Swf, At) >> 6 = 12
            Dim Length As Integer = BitConverter.ToUInt16(Swf, At) And 63
            At += 2 + If(Length = 63, 4 + BitConverter.ToInt32(Swf, At + 2), Length)
        Loop
        ' Push 2 (p's frame), push 1 (the argument count), push "_root", GetVariable, push "bocca",
        ' GetMember, push "gotoAndStop", CallMethod, Pop, end.
        Assert.Equal("96050007020000009605000701000000960700005F726F6F74001C96070000626F63636100" &
                     "4E960D0000676F746F416E6453746F7000521700",
                     BitConverter.ToString(Swf, At + 2, BitConverter.ToUInt16(Swf, At) And 63).Replace("-", ""))
    End Sub

    <Fact>
    Public Sub ValutaPhonemeMapsPhonesToMouthFrames()
        ' f and v each give the same frame as fv, and a phone the map lacks, such as SIL, gives 0.
        For Each Caso As String In {"_ 1", "b 2", "uw 3", "r 4", "fv 5", "th 6", "l 7", "n 8", "ch 9", "h 10", "eh 11", "er 12", "oy 13", "ow 14", "f 5", "v 5", "SIL 0"}
            Assert.Equal(Caso.Split(" "c)(1), Tts.ValutaPhoneme(Caso.Split(" "c)(0)))
        Next
    End Sub

    <Fact>
    Public Sub FineRemovesAllButTheSwf()
        For Each Estensione As String In {".wav", ".mp3", ".txt", ".swf"}
            File.WriteAllText(Tts.Path & "e" & Estensione, "x")
        Next
        Assert.Equal("OK", Tts.Fine("e"))
        ' After Fine only the .swf may remain in the folder.
        Assert.Equal({"e.swf"}, Directory.GetFiles(Tts.Path).Select(Function(f) Path.GetFileName(f)))
    End Sub
End Class
