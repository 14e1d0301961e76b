' The serial ports that scripts and plugins open through the application object (OpenComPort, SendToComPort, ...).
Imports System.IO.Ports

Namespace SyvoNia
''' <summary>
''' Keeps one open serial port per port number; callers address ports only by number, and every
''' public method looks the number up first, so calls on a port that is not open do nothing or
''' return empty values.
''' </summary>
Public Class clsComPorts

    ''' <summary>
    ''' Per-port state: the SerialPort, the text received but not yet handed out, and the callback
    ''' settings fixed at open time.
    ''' </summary>
    Private Class ComPortInfo
        Public sp As SerialPort
        ''' <summary>
        ''' buf is also the lock for its own contents, since DataIn runs on the serial port's event
        ''' thread while scripts read the buffer.
        ''' </summary>
        Public buf As New System.Text.StringBuilder
        Public mode As Integer
        Public script As String = ""
        Public func As String = ""
        Public term As String = ""
    End Class

    ''' <summary>
    ''' Every lookup, add and remove takes SyncLock Ports.
    ''' </summary>
    Private Ports As New Dictionary(Of Integer, ComPortInfo)

    ''' <summary>COM1 is /dev/ttyS0 off Windows.</summary>
    Private Shared Function PortName(ByVal port As Integer) As String
        If Environment.OSVersion.Platform = PlatformID.Win32NT Then Return "COM" & port.ToString
        ' For example, port 3 gives "COM3" on Windows and "/dev/ttyS2" elsewhere.
        Return "/dev/ttyS" & (port - 1).ToString
    End Function

    ''' <summary>
    ''' Config is "baud,parity,data bits,stop bits" (e.g. "9600,n,8,1"). Mode 0 keeps what arrives for GetComPortData;
    ''' otherwise each piece ended by term (or each piece, when term is blank) goes to cb_func of cb_script.
    ''' Returns "" or the error.
    ''' </summary>
    Public Function OpenComPort(ByVal port As Integer, ByVal Config As String, ByVal mode As Integer, ByVal cb_script As String, ByVal cb_func As String, ByVal term As String) As String
        Try
            ' Closing first means reopening a number replaces the earlier port rather than leaving
            ' it open.
            CloseComPort(port)
            ' Three commas are appended so cfg always has at least four fields; "9600" alone
            ' becomes "9600,,," and gives baud 9600, no parity, default data bits and one stop
            ' bit.
            Dim cfg() As String = (Config & ",,,").Split(","c)
            Dim p As New ComPortInfo With {.mode = mode, .script = If(cb_script, ""), .func = If(cb_func, ""), .term = If(term, "")}
            p.sp = New SerialPort(PortName(port))
            ' A blank baud or data bits value keeps the SerialPort default; non-numeric text
            ' throws into the Catch.
            If cfg(0).Trim <> "" Then p.sp.BaudRate = CInt(cfg(0))
            Select Case cfg(1).Trim.ToLower
                Case "e" : p.sp.Parity = Parity.Even
                Case "o" : p.sp.Parity = Parity.Odd
                Case "m" : p.sp.Parity = Parity.Mark
                Case "s" : p.sp.Parity = Parity.Space
                ' Anything other than e, o, m or s, including "n" or blank, means no parity.
                Case Else : p.sp.Parity = Parity.None
            End Select
            If cfg(2).Trim <> "" Then p.sp.DataBits = CInt(cfg(2))
            ' Only "2" selects two stop bits; "1", "1.5" or blank all give one.
            If cfg(3).Trim = "2" Then p.sp.StopBits = StopBits.Two Else p.sp.StopBits = StopBits.One
            ' The handler captures p, so incoming data goes to this port's state object directly.
            AddHandler p.sp.DataReceived, Sub(s, e) DataIn(p)
            p.sp.Open()
            SyncLock Ports
                ' The port is stored only after Open succeeds, so a failed open leaves no entry
                ' for the number.
                Ports(port) = p
            End SyncLock
        Catch ex As Exception
            WriteMon("Error", "Opening COM port " & port.ToString & ": " & ex.Message)
            Return ex.Message
        End Try
        Return ""
    End Function

    Private Sub DataIn(ByVal p As ComPortInfo)
        Dim s As String
        Try
            ' A failed read, such as on a port closed meanwhile, drops this event silently.
            s = p.sp.ReadExisting
        Catch ex As Exception
            Exit Sub
        End Try
        Dim pieces As New List(Of String)
        SyncLock p.buf
            p.buf.Append(s)
            ' In mode 0, or with no script, data only accumulates for GetComPortData and
            ' GetComPortCount.
            If p.mode = 0 OrElse p.script = "" Then Exit Sub
            Dim all As String = p.buf.ToString
            If p.term = "" Then
                pieces.Add(all)
                p.buf.Clear()
            Else
                ' With term vbCrLf, a buffer of "A\r\nB\r\nC" yields the pieces "A" and "B" and
                ' keeps "C" for the next event.
                Dim i As Integer = all.IndexOf(p.term)
                Do While i >= 0
                    pieces.Add(all.Substring(0, i))
                    all = all.Substring(i + p.term.Length)
                    i = all.IndexOf(p.term)
                Loop
                p.buf.Clear()
                p.buf.Append(all)
            End If
        End SyncLock
        ' Callbacks run after the lock is released, so a slow script does not block readers of the
        ' buffer; each failure is logged and the remaining pieces still run.
        For Each piece As String In pieces
            Try
                ' A blank function name calls Main, with the piece as the argument.
                Global_Vars2.hsiface.RunScriptFunc(p.script, If(p.func = "", "Main", p.func), piece, False, False)
            Catch ex As Exception
                WriteMon("Error", "COM port callback " & p.script & ": " & ex.Message)
            End Try
        Next
    End Sub

    Private Function GetPort(ByVal port As Integer) As ComPortInfo
        SyncLock Ports
            If Ports.ContainsKey(port) Then Return Ports(port)
        End SyncLock
        Return Nothing
    End Function

    Public Sub CloseComPort(ByVal port As Integer)
        Dim p As ComPortInfo = GetPort(port)
        If p Is Nothing Then Exit Sub
        SyncLock Ports
            Ports.Remove(port)
        End SyncLock
        Try
            ' The entry is removed before closing, so other calls stop finding the port; close
            ' errors are ignored.
            p.sp.Close()
        Catch ex As Exception
        End Try
    End Sub

    Public Function GetComPortCount(ByVal port As Integer) As Integer
        Dim p As ComPortInfo = GetPort(port)
        If p Is Nothing Then Return 0
        SyncLock p.buf
            ' In callback mode this is 0 once pieces are handed out, except for an unterminated
            ' tail kept when term is set.
            Return p.buf.Length
        End SyncLock
    End Function

    ''' <summary>What has arrived since the last call; the buffer is emptied.</summary>
    Public Function GetComPortData(ByVal port As Integer) As Object
        Dim p As ComPortInfo = GetPort(port)
        ' An unknown port gives "" rather than Nothing.
        If p Is Nothing Then Return ""
        SyncLock p.buf
            Dim s As String = p.buf.ToString
            p.buf.Clear()
            Return s
        End SyncLock
    End Function

    Public Sub SendToComPort(ByVal port As Integer, ByVal str1 As String)
        Dim p As ComPortInfo = GetPort(port)
        ' Sent as text through the SerialPort's encoding; unknown ports are skipped.
        If p IsNot Nothing Then p.sp.Write(str1)
    End Sub

    Public Sub SendToComPortBytes(ByVal port As Integer, ByVal Data() As Byte)
        Dim p As ComPortInfo = GetPort(port)
        If p IsNot Nothing Then p.sp.Write(Data, 0, Data.Length)
    End Sub

    Public Sub SetComPortRTSDTR(ByVal port As Integer, ByVal rtsval As Boolean, ByVal dtrval As Boolean)
        Dim p As ComPortInfo = GetPort(port)
        ' RTS and DTR are always set together, so changing one needs the current value of the
        ' other.
        If p Is Nothing Then Exit Sub
        p.sp.RtsEnable = rtsval
        p.sp.DtrEnable = dtrval
    End Sub
End Class
End Namespace
