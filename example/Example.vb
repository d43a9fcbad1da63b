' Does what the calling web page does: Example.exe <text> <name> <voice> [annosoft]
Imports System.IO

Module Example
    ''' <summary>Prints the step's name and result; True when the result is "OK".</summary>
    Function Passo(ByVal Nome As String, ByVal Risultato As String) As Boolean
        Console.WriteLine(Nome & ": " & Risultato)
        Return Risultato = "OK"
    End Function

    Function Main(ByVal Args() As String) As Integer
        Dim Tts As New TtsSwf.Genera
        Tts.Path = Path.Combine(Directory.GetCurrentDirectory(), "ttscache") & Path.DirectorySeparatorChar
        Directory.CreateDirectory(Tts.Path)
        For Each Voce As String In Tts.LeggiVociInstallate()
            Console.WriteLine(Voce)
        Next
        Dim Nome As String = Args(1)
        Dim Annosoft As Boolean = Args.Length > 3 AndAlso Args(3) = "annosoft"
        If Passo("Wave", Tts.Wave(Args(0), Nome, CInt(Args(2)))) AndAlso Passo("Mp3", Tts.Mp3(Nome)) AndAlso
            If(Annosoft, Passo("AnnosoftAsr", Tts.AnnosoftAsr(Nome)), Passo("Asr", Tts.Asr(Nome))) AndAlso
            Passo("FlashSwf", Tts.FlashSwf(Nome)) AndAlso Passo("Fine", Tts.Fine(Nome)) Then Return 0
        Return 1
    End Function
End Module
