' Event data carrying log text, passed to the constructor, in Data.
Namespace SyvoNia
Public Class FFMpegLogEventArgs
    Inherits EventArgs

    Public Property Data As String

    Public Sub New(logData As String)
        Data = logData
    End Sub
End Class
End Namespace
