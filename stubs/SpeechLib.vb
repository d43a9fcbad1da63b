' Stand-in for SAPI's COM library SpeechLib (Windows only): only the types and members that
' Genera calls. The voices and the speech come from Debian's espeak-ng.
Imports System.Collections.Generic
Imports System.Diagnostics
Imports System.Text

Namespace Global.SpeechLib

    Public Enum SpeechVoiceSpeakFlags
        SVSFlagsAsync = 1
    End Enum

    Public Enum SpeechStreamFileMode
        SSFMCreateForWrite = 3
    End Enum

    ''' <summary>One espeak-ng voice: its name for -v and its description.</summary>
    Public Class SpObjectToken
        Friend Id As String
        Friend Description As String

        Public Function GetDescription(ByVal Locale As Integer) As String
            Return Description
        End Function
    End Class

    Public Class ISpeechObjectTokens
        Inherits List(Of SpObjectToken)
    End Class

    Public Class SpFileStream
        Friend FileName As String

        Public Sub Open(ByVal FileName As String, ByVal FileMode As SpeechStreamFileMode, ByVal DoEvents As Boolean)
            Me.FileName = FileName
        End Sub

        Public Sub Close()
            FileName = Nothing
        End Sub
    End Class

    Public Class SpVoice
        Public Voice As SpObjectToken
        Public AudioOutputStream As SpFileStream
        Private Speaking As Process

        Private Shared Function EspeakNg(ByVal Arguments As String) As Process
            Dim Info As New ProcessStartInfo("espeak-ng", Arguments)
            Info.UseShellExecute = False
            Info.RedirectStandardInput = True
            Info.RedirectStandardOutput = True
            Return Process.Start(Info)
        End Function

        ''' <summary>The voices of `espeak-ng --voices`, in its order.</summary>
        Public Function GetVoices(ByVal RequiredAttributes As String, ByVal OptionalAttributes As String) As ISpeechObjectTokens
            Dim Voices As New ISpeechObjectTokens
            Dim Listing As Process = EspeakNg("--voices")
            Listing.StandardOutput.ReadLine()
            Dim Line As String = Listing.StandardOutput.ReadLine()
            Do While Line IsNot Nothing
                ' Pty, Language, Age/Gender, VoiceName, File, Other Languages
                Dim Fields() As String = Line.Split(New Char() {" "c}, StringSplitOptions.RemoveEmptyEntries)
                Dim Token As New SpObjectToken
                Token.Id = Fields(4)
                Token.Description = Fields(3).Replace("_", " ") & " (" & Fields(1) & ")"
                Voices.Add(Token)
                Line = Listing.StandardOutput.ReadLine()
            Loop
            Listing.WaitForExit()
            Return Voices
        End Function

        ''' <summary>Starts espeak-ng writing Text into the output stream's file; the text goes on standard input.</summary>
        Public Function Speak(ByVal Text As String, ByVal Flags As SpeechVoiceSpeakFlags) As Integer
            Dim Arguments As String = "--stdin -w """ & AudioOutputStream.FileName & """"
            If Voice IsNot Nothing Then Arguments &= " -v " & Voice.Id
            Speaking = EspeakNg(Arguments)
            Dim Bytes() As Byte = New UTF8Encoding(False).GetBytes(Text)
            Speaking.StandardInput.BaseStream.Write(Bytes, 0, Bytes.Length)
            Speaking.StandardInput.Close()
            Return 1
        End Function

        Public Function WaitUntilDone(ByVal msTimeout As Integer) As Boolean
            Return Speaking Is Nothing OrElse Speaking.WaitForExit(msTimeout)
        End Function
    End Class

End Namespace
