' Output settings plus a silent-audio flag, an optional seek and custom input arguments.
Namespace SyvoNia
Public Class ConvertSettings
    Inherits OutputSettings
    Public AppendSilentAudioStream As Boolean
    Public Seek As Single? = Nothing
    Public CustomInputArgs As String
End Class
End Namespace
