Namespace SyvoNia
' Globals and helpers of the web server that its files use and nothing declared.
Partial Module Global_Utils
    ' gDebug bits of the web server
    Friend Enum DebugMode As Integer
        SERVER = 512
        JSON = 4096
    End Enum
    Friend Const DBG_SERVER As Integer = DebugMode.SERVER
    ' socket error of the last failed listen
    Friend ServerErrorCode As Integer
    Friend SecCheckScript As Object
    ' first log entry of the log page (-1: the newest)
    Friend StartIndex As Integer

    ''' <summary>The bytes of a followed by the first iLen bytes of b.</summary>
    Public Function MergeByteBuffers(ByVal a As Byte(), ByVal b As Byte(), ByVal iLen As Integer) As Byte()
        If a Is Nothing Then a = New Byte() {}
        Dim r(a.Length + iLen - 1) As Byte
        Buffer.BlockCopy(a, 0, r, 0, a.Length)
        Buffer.BlockCopy(b, 0, r, a.Length, iLen)
        Return r
    End Function

    ''' <summary>"255.255.255.0" gives 24 (the network page's conversion); a mask that is not one gives 0.</summary>
    Public Function NetMask2IPPrefix(ByVal sMask As String) As Integer
        Return CInt(Val(LinuxNetwork.ConverMask(sMask).TrimStart("/"c)))
    End Function
End Module
End Namespace
