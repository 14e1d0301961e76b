' Carries conversion progress as two TimeSpan values, processed time and total duration, both set
' by the constructor.
Namespace SyvoNia
Public Class ConvertProgressEventArgs
    Inherits EventArgs

    Public Property TotalDuration As TimeSpan
    Public Property Processed As TimeSpan

    Public Sub New(processed As TimeSpan, totalDuration As TimeSpan)
        Me.TotalDuration = totalDuration
        Me.Processed = processed
    End Sub
End Class
End Namespace
