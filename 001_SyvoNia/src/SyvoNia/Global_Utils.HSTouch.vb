Namespace SyvoNia
Partial Module Global_Utils
    ''' <summary>
    ''' Speaks text into a wave file with the host's speech (the touch server plays it on its
    ''' clients). True when the file was written.
    ''' </summary>
    Public Function SpeakToFilelocal(ByVal Text As String, ByVal Voice As String, ByVal FileName As String) As Boolean
        Try
            If String.IsNullOrEmpty(FileName) OrElse gSpeech Is Nothing Then Return False
            If Voice Is Nothing Then Voice = ""
            gSpeech.SpeakToFile(Text, FileName, Voice)
            Return IO.File.Exists(FileName)
        Catch ex As Exception
            WriteMon("Speech", "Error speaking to file " & FileName & ": " & ex.Message, "", 0, "HomeSeer", 0, True, 0, 0)
            Return False
        End Try
    End Function
End Module
End Namespace
