' Stand-in for the Ming SWF library's COM wrapper MINGXLib (Windows only): a small writer of
' uncompressed SWF files, with only the members that Genera calls.
Imports System.Collections.Generic
Imports System.IO
Imports System.Text

Namespace Global.MINGXLib

    ''' <summary>A file read whole.</summary>
    Public Class input
        Friend Data() As Byte

        Public Sub Create(ByVal FileName As String)
            Data = File.ReadAllBytes(FileName)
        End Sub
    End Class

    ''' <summary>Compiles the statements `a.b.method(args);` and `stop();` into SWF action bytes.</summary>
    Public Class Action
        Friend Bytes As New MemoryStream

        ''' <summary>
        ''' Only `stop()` and dotted method calls such as `_root.bocca.gotoAndStop(2)` are compiled
        ''' here, each call's result is popped, and anything else fails or is misread, while Ming's
        ''' action compiler accepts full ActionScript.
        ''' </summary>
        Public Sub Create(ByVal Script As String)
            For Each Statement As String In Script.Split(";"c)
                Statement = Statement.Trim()
                If Statement = "stop()" Then
                    Bytes.WriteByte(&H7)
                ElseIf Statement <> "" Then
                    Dim Open As Integer = Statement.IndexOf("(")
                    Dim Names() As String = Statement.Substring(0, Open).Split("."c)
                    Dim Arguments() As String = Statement.Substring(Open + 1, Statement.LastIndexOf(")") - Open - 1).Split(New Char() {","c}, StringSplitOptions.RemoveEmptyEntries)
                    For i As Integer = Arguments.Length - 1 To 0 Step -1
                        Push(Arguments(i).Trim())
                    Next
                    Push(Arguments.Length.ToString())
                    Push("""" & Names(0) & """")
                    Bytes.WriteByte(&H1C) ' ActionGetVariable
                    For i As Integer = 1 To Names.Length - 2
                        Push("""" & Names(i) & """")
                        Bytes.WriteByte(&H4E) ' ActionGetMember
                    Next
                    Push("""" & Names(Names.Length - 1) & """")
                    Bytes.WriteByte(&H52) ' ActionCallMethod
                    Bytes.WriteByte(&H17) ' ActionPop
                End If
            Next
            Bytes.WriteByte(0)
        End Sub

        ''' <summary>ActionPush of one value: quoted text as a string, a whole number as an integer, any other as a float.</summary>
        Private Sub Push(ByVal Value As String)
            Dim Item As New MemoryStream
            Dim Whole As Integer
            If Value.StartsWith("""") Then
                Item.WriteByte(0)
                Dim Text() As Byte = Encoding.UTF8.GetBytes(Value.Trim(""""c) & Chr(0))
                Item.Write(Text, 0, Text.Length)
            ElseIf Integer.TryParse(Value, Whole) Then
                Item.WriteByte(7)
                Item.Write(BitConverter.GetBytes(Whole), 0, 4)
            Else
                Item.WriteByte(1)
                Item.Write(BitConverter.GetBytes(Single.Parse(Value, Globalization.CultureInfo.InvariantCulture)), 0, 4)
            End If
            Bytes.WriteByte(&H96)
            Bytes.Write(BitConverter.GetBytes(CUShort(Item.Length)), 0, 2)
            Item.WriteTo(Bytes)
        End Sub
    End Class

    Public Class Movie
        Private Version, Frames, FramesWritten As Integer
        Private Rate As Double
        Private Tags As New MemoryStream
        Private Sound() As Byte
        Private SoundAt, SoundSamples, SampleRate As Integer

        Public Sub Create(ByVal Version As Integer)
            Me.Version = Version + 1
        End Sub

        Public Sub SetRate(ByVal Rate As Double)
            Me.Rate = Rate
        End Sub

        Public Sub SetFrames(ByVal Frames As Integer)
            Me.Frames = Frames
        End Sub

        Private Sub Tag(ByVal Code As Integer, ByVal Body() As Byte)
            If Body.Length < 63 Then
                Tags.Write(BitConverter.GetBytes(CUShort(Code << 6 Or Body.Length)), 0, 2)
            Else
                Tags.Write(BitConverter.GetBytes(CUShort(Code << 6 Or 63)), 0, 2)
                Tags.Write(BitConverter.GetBytes(Body.Length), 0, 4)
            End If
            Tags.Write(Body, 0, Body.Length)
        End Sub

        ''' <summary>Length in bytes, samples and sample rate of the MP3 frame at Sound(At), or 0 where no frame header is.</summary>
        Private Function Mp3Frame(ByVal At As Integer, ByRef Samples As Integer, ByRef Rate As Integer) As Integer
            If At + 4 > Sound.Length OrElse Sound(At) <> &HFF OrElse (Sound(At + 1) And &HE0) <> &HE0 Then Return 0
            Dim Mpeg1 As Boolean = (Sound(At + 1) And &H18) = &H18
            Dim Kbps As Integer = If(Mpeg1, {0, 32, 40, 48, 56, 64, 80, 96, 112, 128, 160, 192, 224, 256, 320}, {0, 8, 16, 24, 32, 40, 48, 56, 64, 80, 96, 112, 128, 144, 160})(Sound(At + 2) >> 4)
            Rate = {44100, 48000, 32000}(Sound(At + 2) >> 2 And 3) >> If(Mpeg1, 0, If((Sound(At + 1) And &H18) = &H10, 1, 2))
            Samples = If(Mpeg1, 1152, 576)
            Return (Samples \ 8) * Kbps * 1000 \ Rate + (Sound(At + 2) >> 1 And 1)
        End Function

        ''' <summary>Streams the MP3 frames of Mp3 with the movie's frames, after any ID3v2 tag.</summary>
        Public Sub StreamMp3(ByVal Mp3 As input)
            Sound = Mp3.Data
            If Encoding.ASCII.GetString(Sound, 0, 3) = "ID3" Then
                SoundAt = 10 + (CInt(Sound(6)) << 21 Or CInt(Sound(7)) << 14 Or CInt(Sound(8)) << 7 Or Sound(9))
            End If
            Dim Samples As Integer
            Mp3Frame(SoundAt, Samples, SampleRate)
            Dim Stereo As Integer = If((Sound(SoundAt + 3) >> 6) = 3, 0, 1)
            Dim Code As Integer = If(SampleRate >= 44100, 3, If(SampleRate >= 22050, 2, If(SampleRate >= 11025, 1, 0)))
            Dim Format As Integer = Code << 2 Or 2 Or Stereo
            Dim Head As New MemoryStream
            Head.WriteByte(CByte(Format))
            Head.WriteByte(CByte(2 << 4 Or Format))
            Head.Write(BitConverter.GetBytes(CUShort(SampleRate / Rate)), 0, 2)
            Head.Write(BitConverter.GetBytes(0S), 0, 2)
            Tag(18, Head.ToArray())
        End Sub

        Public Sub Add(ByVal Script As Action)
            Tag(12, Script.Bytes.ToArray())
        End Sub

        ''' <summary>Closes the frame: its sound block, the MP3 frames that begin before its end, then ShowFrame.</summary>
        Public Sub NextFrame()
            FramesWritten += 1
            If Sound IsNot Nothing Then
                Dim Block As New MemoryStream
                Dim Start As Integer = SoundAt
                Dim Before As Integer = SoundSamples
                Dim Samples, Hz As Integer
                Dim Length As Integer = Mp3Frame(SoundAt, Samples, Hz)
                Do While Length > 0 AndAlso SoundSamples < FramesWritten * SampleRate / Rate
                    SoundAt += Length
                    SoundSamples += Samples
                    Length = Mp3Frame(SoundAt, Samples, Hz)
                Loop
                Block.Write(BitConverter.GetBytes(CUShort(SoundSamples - Before)), 0, 2)
                Block.Write(BitConverter.GetBytes(0S), 0, 2)
                Block.Write(Sound, Start, SoundAt - Start)
                Tag(19, Block.ToArray())
            End If
            Tag(1, New Byte() {})
        End Sub

        Public Sub Save(ByVal FileName As String)
            NextFrame()
            Tag(0, New Byte() {})
            Dim Swf As New BinaryWriter(File.Create(FileName))
            Swf.Write(Encoding.ASCII.GetBytes("FWS"))
            Swf.Write(CByte(Version))
            Swf.Write(CInt(20 + Tags.Length))
            ' Stage 0..320 x 0..240 pixels in twips: 5 bits of 14, four 14-bit fields, 3 bits of padding.
            Dim Stage As ULong = 14UL << 59 Or 6400UL << 31 Or 4800UL << 3
            For Shift As Integer = 56 To 0 Step -8
                Swf.Write(CByte(Stage >> Shift And 255UL))
            Next
            Swf.Write(CUShort(Rate * 256))
            Swf.Write(CUShort(Math.Max(Frames, FramesWritten)))
            Tags.WriteTo(Swf.BaseStream)
            Swf.Close()
        End Sub
    End Class

End Namespace
