' Turns text into a lip-synced Flash animation through a chain of files that share one base name
' in the cache folder held in Path. Wave speaks the text into a .wav, Mp3 encodes it with an
' external encoder, Asr runs an external tool that writes phoneme timings to a .txt, and FlashSwf
' combines the .txt and .mp3 into a .swf. Fine then deletes the .wav, .mp3 and .txt. Each step
' reads the previous step's output, so callers must run them in that order. Public steps return
' "OK" or the exception text instead of throwing, and every path goes through FileInCache.
Imports Microsoft.VisualBasic.CompilerServices
Imports System.Management
Imports System.IO
Imports System.Text
Imports System.Runtime.InteropServices
Imports System.Runtime.CompilerServices
Imports SpeechLib
Imports System.Xml.XPath
Imports System.Security.Permissions
Imports System.Security.Principal

Public Class Genera

    ''' <summary>
    ''' FileInCache appends names straight onto this value, so it must keep its trailing separator.
    ''' </summary>
    Public Path As String = "C:\Inetpub\wwwroot\ttscache\"
    ''' <summary>
    ''' Kept as a Const because an attribute argument such as the DllImport path must be a constant.
    ''' </summary>
    Const DllPath As String = "C:\InetPub\wwwroot\Bin\"

    ''' <summary>
    ''' Native entry point that takes a wav path; AnnosoftAsr ignores the string it returns.
    ''' </summary>
    <DllImport(DllPath & "waw2lipsyncdemo.dll", EntryPoint:="waw2lipsync")> _
    Public Shared Function waw2lipsync(ByVal FileNameWav As String) As String
    End Function

    ''' <summary>
    ''' The index written into each entry is the value Wave expects as its Voce argument.
    ''' </summary>
    Public Function LeggiVociInstallate() As String()
        Dim VociObj As ISpeechObjectTokens
        Dim Voce As New SpVoice
        Dim i As Integer

        VociObj = Voce.GetVoices("", "")

        ' With zero voices the upper bound is -1, which gives an empty array, and the loop body
        ' never runs.
        Dim vettoreStringhe(VociObj.Count - 1) As String
        For i = 0 To VociObj.Count - 1
            ' 1033 is the US English locale id, used to request the voice descriptions in English.
            vettoreStringhe(i) = "N. " & i & " Voce: " & VociObj.Item(i).GetDescription(1033)
        Next

        Return vettoreStringhe
    End Function


    ''' <summary>
    ''' An out-of-range Voce makes Item throw, and the caller gets that exception's text back.
    ''' </summary>
    Public Function Wave(ByVal Text As String, ByVal FileName As String, ByVal Voce As Integer)
        Try
            Dim Voice As New SpVoice
            Dim VociObj As ISpeechObjectTokens
            VociObj = Voice.GetVoices("", "")

            Voice.Voice = VociObj.Item(Voce)
            Dim Flags As SpeechVoiceSpeakFlags
            Flags = SpeechLib.SpeechVoiceSpeakFlags.SVSFlagsAsync
            Dim waveFile As New SpFileStream


            Dim FileWave As String = FileName & ".wav"


            waveFile.Open(FileInCache(FileWave), SpeechStreamFileMode.SSFMCreateForWrite, False)
            Voice.AudioOutputStream = waveFile
            ' The async flag makes Speak return at once, so the WaitUntilDone on the next step is
            ' what keeps Close from cutting the audio short.
            Voice.Speak(Text, Flags)

            Voice.WaitUntilDone(System.Threading.Timeout.Infinite)
            waveFile.Close()

            'Garbage
            If Marshal.IsComObject(Voice) Then System.Runtime.InteropServices.Marshal.ReleaseComObject(Voice)

            Return "OK"
        Catch e As Exception
            Return e.ToString
        End Try
    End Function


    ''' <summary>
    ''' Quote characters are removed from the name because the paths are wrapped in quotes on the
    ''' command line.
    ''' </summary>
    Public Function Mp3(ByVal FileName As String)
        Try


            Dim FileWave As String = Replace(FileName & ".wav", """", "")
            Dim FileMp3 As String = Replace(FileName & ".mp3", """", "")

            Dim myProcess As System.Diagnostics.Process
            myProcess = New System.Diagnostics.Process
            myProcess.StartInfo.FileName = "c:\Lame\Lame.exe"
            myProcess.StartInfo.UseShellExecute = False
            myProcess.StartInfo.RedirectStandardOutput = True
            myProcess.StartInfo.CreateNoWindow = True
            myProcess.StartInfo.WindowStyle = ProcessWindowStyle.Hidden
            ' The arguments ask for mono output at 128 kbps from 22.05 kHz input, the .wav written
            ' by Wave.
            myProcess.StartInfo.Arguments = " -f -m m -b 128 -s 22.05 """ & FileInCache(FileWave) & """ """ & FileInCache(FileMp3) & """"
            myProcess.EnableRaisingEvents = True
            myProcess.Start()
            ' This blocks until the encoder finishes, so the .mp3 exists on return; the exit code
            ' is not checked, so an encoder failure still returns "OK".
            myProcess.WaitForExit()
            myProcess.Close()
            ' garbage
            myProcess.Dispose()
            Return "OK"
        Catch ex As Exception
            Return ex.ToString
        End Try
    End Function

    ''' <summary>
    ''' Writes FileName.txt, which FlashSwf later parses as a duration line followed by phoneme and
    ''' time lines.
    ''' </summary>
    Public Function Asr(ByVal FileName As String)
        Try

            Dim FileWave As String = Replace(FileName & ".wav", """", "")


            Dim myProcess As System.Diagnostics.Process
            myProcess = New System.Diagnostics.Process
            myProcess.StartInfo.FileName = "c:\Phonemes\phonemes.exe"
            myProcess.StartInfo.UseShellExecute = False
            myProcess.StartInfo.WorkingDirectory = Path
            myProcess.StartInfo.RedirectStandardOutput = True
            myProcess.StartInfo.CreateNoWindow = True
            myProcess.StartInfo.WindowStyle = ProcessWindowStyle.Hidden
            myProcess.StartInfo.Arguments = "-q """ & FileInCache(FileWave) & """ -o """ & FileInCache(Replace(FileName & ".txt", """", "")) & """"
            myProcess.EnableRaisingEvents = True
            myProcess.Start()
            myProcess.WaitForExit()
            myProcess.Close()
            ' garbage
            myProcess.Dispose()
            Return "OK"
        Catch ex As Exception
            Return ex.ToString
        End Try
    End Function

    ''' <summary>
    ''' Unlike Mp3 and Asr, this method does not strip quote characters from the name.
    ''' </summary>
    Public Function AnnosoftAsr(ByVal FileName As String)
        Try
            Dim FileWave As String = FileName & ".wav"

            waw2lipsync(FileInCache(FileWave))

            Return "OK"
        Catch ex As Exception
            Return ex.ToString
        End Try
    End Function

    ''' <summary>
    ''' Builds a 12 fps movie that streams the .mp3 and, frame by frame, sends the mouth clip to the
    ''' shape of the phoneme active at that moment.
    ''' </summary>
    Public Function FlashSwf(ByVal FileName As String)
        Try
            Dim azione As MINGXLib.Action
            Dim PhonemeList As ArrayList
            Dim PauseList As ArrayList
            Dim ConteggiPause As ArrayList

            Dim i As Integer = 0
            Dim TimeCounter As Double
            Dim PhonemesArray() As String
            Dim PausesArray() As String
            Dim Phoneme As String
            Dim FileMp3 As String
            Dim Durata As Integer
            Dim FrameNumeros As Integer

            Dim sr As StreamReader
            Dim Riga As String
            Dim FramesCounter As Integer = 0

            Dim movie As MINGXLib.Movie

            Dim input1 As MINGXLib.input
            ' Lettura Mp3
            FileMp3 = FileName & ".mp3"

            ' Leggere file Phonemes
            sr = New StreamReader(FileInCache(FileName & ".txt"))
            PhonemeList = New ArrayList
            PauseList = New ArrayList
            ConteggiPause = New ArrayList
            i = 0
            Do
                Riga = sr.ReadLine
                ' At end of file ReadLine returns Nothing, which VB compares equal to "", so both
                ' end of file and the first blank line stop the loop.
                If Riga <> "" Then
                    If i = 0 Then
                        PhonemesArray = Riga.Split(vbTab)
                        ' The second tab field of the first line is the total duration; the loop
                        ' below steps it by 83.33, the length of one frame in milliseconds at 12
                        ' fps.
                        Durata = CInt(PhonemesArray(1))
                    End If
                    If i > 0 Then
                        PausesArray = Riga.Split(vbTab)
                        ' Each later line holds a phoneme and a time; only its mapped frame number
                        ' is kept.
                        Phoneme = ValutaPhoneme(PausesArray(0))
                        PhonemeList.Add(Phoneme)
                        PauseList.Add(PausesArray(1))
                    End If
                    i += 1
                End If
            Loop Until Riga = ""
            sr.Close()
            sr.Dispose()

            ' Contiamo i frame

            FrameNumeros = CInt(Durata / 83.33) + 1
            ' Creazione Movie
            movie = New MINGXLib.Movie
            movie.Create(6) '  6 = FLASH_VERSION_7
            ' 12 fps matches the 83.33 ms step used for TimeCounter.
            movie.SetRate(12)
            movie.SetFrames(FrameNumeros)

            input1 = New MINGXLib.input
            input1.Create(FileInCache(FileMp3))
            movie.StreamMp3(input1)

            ' Creazione del file Flash
            Dim j As Integer = 0
            FramesCounter = 0
            ' scorrere i frames
            TimeCounter = 0

            ' Each frame uses the first entry whose time is at or after the frame's time. With
            ' times 0 and 200, frames at 0, 83.33 and 166.66 pick entries 0, 1 and 1. A frame at
            ' 249.99 matches no entry, so no action is added and NextFrame is not called.
            For FramesCounter = 1 To FrameNumeros
                ' Scorrere le pouses
                For j = 0 To PauseList.Count - 1
                    If CInt(PauseList.Item(j)) >= TimeCounter Then
                        ' Creare le azioni

                        azione = New MINGXLib.Action
                        ' PhonemeList holds frame numbers from ValutaPhoneme, so this builds calls
                        ' such as gotoAndStop(8).
                        azione.Create("_root.bocca.gotoAndStop(" + PhonemeList.Item(j) + ");")
                        movie.Add(azione)
                        movie.NextFrame()
                        ' per uscire dal ciclo for appena trovato l'indice
                        Exit For
                    End If
                Next
                TimeCounter = TimeCounter + 83.33
            Next


            azione = New MINGXLib.Action
            ' Returns the mouth to frame 1, the shape that "_" maps to, and stops playback.
            azione.Create("_root.bocca.gotoAndStop(1); stop();")
            movie.Add(azione)


            movie.Save(FileInCache(FileName & ".swf"))

            'garbage
            If Marshal.IsComObject(movie) Then System.Runtime.InteropServices.Marshal.ReleaseComObject(movie)
            ' Only the last Action created is released here.
            If Marshal.IsComObject(azione) Then System.Runtime.InteropServices.Marshal.ReleaseComObject(azione)
            If Marshal.IsComObject(input1) Then System.Runtime.InteropServices.Marshal.ReleaseComObject(input1)

            Return "OK"
        Catch ex As Exception
            Return ex.ToString
        End Try
    End Function

    ''' <summary>
    ''' The .swf is deliberately left in place; only the intermediate files are removed.
    ''' </summary>
    Public Function Fine(ByVal FileName As String)
        ' Cancellare tutti i file di 
        Try
            Dim FileWav As String = FileInCache(FileName & ".wav")
            Dim FileMp3 As String = FileInCache(FileName & ".mp3")
            Dim FileTxt As String = FileInCache(FileName & ".txt")
            If File.Exists(FileWav) = True Then File.Delete(FileWav)
            If File.Exists(FileMp3) = True Then File.Delete(FileMp3)
            If File.Exists(FileTxt) = True Then File.Delete(FileTxt)
            Return "OK"
        Catch ex As Exception
            Return ex.ToString
        End Try
    End Function


    Private Function FileInCache(ByVal NomeFile As String) As String
        ' Adding "a" and then taking the directory name yields the fully resolved cache folder
        ' itself.
        Dim Cartella As String = System.IO.Path.GetDirectoryName(System.IO.Path.GetFullPath(Path & "a"))
        ' The trailing separator keeps a sibling folder, such as one named ttscache2, from passing
        ' the prefix check below.
        If Not Cartella.EndsWith(System.IO.Path.DirectorySeparatorChar.ToString()) Then
            Cartella &= System.IO.Path.DirectorySeparatorChar
        End If
        Dim Completo As String = System.IO.Path.GetFullPath(Path & NomeFile)
        ' A name such as "..\x" resolves outside the folder and throws here, and the calling step
        ' then returns the exception text.
        If Not Completo.StartsWith(Cartella, StringComparison.OrdinalIgnoreCase) Then
            Throw New ArgumentException("NomeFile")
        End If
        Return Completo
    End Function


    ''' <summary>
    ''' Maps a phoneme label to a mouth frame number from 1 to 14; matching is case-sensitive, and
    ''' any unlisted label returns "0" because NumFrame keeps its default value.
    ''' </summary>
    Function ValutaPhoneme(ByVal Phoneme As String) As String
        Dim NumFrame As Integer

        Select Case Phoneme
            Case "_"
                NumFrame = 1
            Case "p", "b", "m"
                NumFrame = 2
            Case "w", "uw"
                NumFrame = 3
            Case "r"
                NumFrame = 4
            Case "fv", "f", "v"
                NumFrame = 5
            Case "th", "dh"
                NumFrame = 6
            Case "l"
                NumFrame = 7
            Case "s", "z", "d", "t", "n"
                NumFrame = 8
            Case "sh", "ch", "jh", "zh"
                NumFrame = 9
            Case "aw", "y", "iy", "ih", "ix", "h", "k", "g", "ng"
                NumFrame = 10
            Case "ey", "eh", "uh"
                NumFrame = 11
            Case "ae", "ax", "ah", "aa", "ao", "er", "ay"
                NumFrame = 12
            Case "oy"
                NumFrame = 13
            Case "ow"
                NumFrame = 14
        End Select

        Return NumFrame.ToString
    End Function


End Class
