' Exception carrying an integer error code that only the constructor sets, and which it also
' appends to the message: message "failed" with code 1 gives "failed (exit code: 1)".
Namespace SyvoNia
Public Class FFMpegException
    Inherits Exception
    Private m_ErrorCode As Integer
    Public Property ErrorCode As Integer
        Get
            Return m_ErrorCode
        End Get
        Private Set(value As Integer)
            m_ErrorCode = value
        End Set
    End Property
    Public Sub New(errCode As Integer, message As String)
        MyBase.New(String.Format("{0} (exit code: {1})", message, errCode))
        m_ErrorCode = errCode
    End Sub
End Class
End Namespace
