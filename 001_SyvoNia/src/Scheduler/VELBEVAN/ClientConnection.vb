Imports System.IO
Imports System.Net.Sockets
Imports System.Net
Imports System.Text
Imports System.Threading
Imports SyvoNia

Namespace Scheduler.VELBEVAN


    ''' <summary>
    ''' Provides a nicer interface on top of raw TcpClient instances
    ''' </summary>
    ''' <remarks>
    ''' netStream.WriteTimeout is broken, and does not work as it should
    ''' </remarks>
    <System.Reflection.Obfuscation(Exclude:=True, ApplyToMembers:=True)> Public Class ClientConnection
        Implements IDisposable

        ''' <summary>
        ''' Wraps an accepted TcpClient so that a server can read and write text lines framed by the
        ''' Chr(2) character. Receiving is a chain: ReadData starts an asynchronous read,
        ''' StreamReceiver finishes it, decodes the bytes and hands them to ProcessReceivedMessage,
        ''' then calls ReadData again, so only one read is outstanding at a time.
        ''' ProcessReceivedMessage keeps partial lines in StrBuffer between reads and raises
        ''' LineReceived once per complete line. SendData writes whole strings under a lock.
        ''' Disconnect closes the socket, clears MyTCPClient and raises LineDisconnected.
        ''' </summary>
        Protected Const READ_BUFFER_SIZE As Integer = 16000

        ''' <summary>
        ''' The numbers are set explicitly rather than by position; 2 and 3 are not used.
        ''' </summary>
        Friend Enum Client_Platforms
            Client_Platform_Unknown = 0
            Client_Platform_Windows = 1
            Client_Platform_PPC = 4
            Client_Platform_CE5 = 5
            Client_Platform_iPhone = 6
            Client_Platform_Android = 7
        End Enum

        Friend Enum Client_Types
            Client_Type_Unknown = 0
            Client_Type_HST_Designer = 1
            Client_Type_HST_Client = 2
            Client_Type_MCE_Client = 3
        End Enum

        ''' <summary>
        ''' This is a prefix test on the trimmed version string, so " 3.0.5 " matches; "3.10" would
        ''' match IsVer3_1 rather than this one.
        ''' </summary>
        Friend Function IsVer3_0() As Boolean
            If Client_Version.Trim.StartsWith("3.0") = True Then Return True
            Return False
        End Function

        Friend Function IsVer3_1() As Boolean
            If Client_Version.Trim.StartsWith("3.1") = True Then Return True
            Return False
        End Function

        ''' <summary>
        ''' This falls back to IPAddress.None when the client was cleared by Disconnect or when
        ''' reading the endpoint throws, for example on a closed socket, so log messages can always
        ''' call ToString on it.
        ''' </summary>
        Friend ReadOnly Property RemoteIPAddress As IPAddress
            Get
                Try
                    If MyTCPClient IsNot Nothing Then Return CType(MyTCPClient.Client.RemoteEndPoint, IPEndPoint).Address
                Catch ex As Exception
                End Try

                Return IPAddress.None
            End Get
        End Property

        Friend ReadOnly Property RemotePort As Integer
            Get
                Try
                    If MyTCPClient IsNot Nothing Then Return CType(MyTCPClient.Client.RemoteEndPoint, IPEndPoint).Port
                Catch ex As Exception
                End Try

                Return 0
            End Get
        End Property

        ''' <summary>
        ''' This returns the remote endpoint itself, or the placeholder None:0 when it is
        ''' unavailable, so several closed connections can all report the same ID.
        ''' </summary>
        Friend ReadOnly Property ConnectionID() As IPEndPoint
            Get
                Try
                    If MyTCPClient IsNot Nothing Then Return CType(MyTCPClient.Client.RemoteEndPoint, IPEndPoint)
                Catch ex As Exception
                End Try

                Return New IPEndPoint(IPAddress.None, 0)
            End Get
        End Property

        Friend ReadOnly Property Connected() As Boolean
            Get
                Try
                    ' After Disconnect, MyTCPClient is Nothing, so this throws and the catch
                    ' reports False.
                    Return MyTCPClient.Connected
                Catch ex As Exception
                    Return False
                End Try
            End Get
        End Property


        Friend Event LineReceived(ByRef sender As ClientConnection, Command_args As HSTServer.Command_Data)
        Friend Event LineDisconnected(ByRef sender As ClientConnection)

        ''' <summary>
        ''' SendData, StreamReceiver and outside callers can all call this, and each call raises
        ''' LineDisconnected again, even when the client is already closed. Handlers must tolerate
        ''' repeats. A second call's Close fails on Nothing, and that failure is swallowed.
        ''' </summary>
        Friend Sub Disconnect()
            Try
                hsiface.WriteLog("HSTouch Server", "Client " & Me.Name.Trim & " (" & Me.RemoteIPAddress.ToString & "/" & Me.RemotePort.ToString & ") has raised LineDisconnected or was forced closed.")
            Catch ex As Exception
            End Try

            Try
                MyTCPClient.Close()
            Catch ex As Exception
            End Try
            MyTCPClient = Nothing

            RaiseEvent LineDisconnected(Me)
        End Sub

        ''' <summary>
        ''' If GetStream fails, the error is swallowed and _Stream stays Nothing, which later
        ''' surfaces as exceptions caught in SendData or ReadData.
        ''' </summary>
        Friend Sub New(ByVal TheClient As TcpClient)

            Try
                MyTCPClient = TheClient
                ' Send timeout is 60000 ms.
                MyTCPClient.SendTimeout = 60000
                _Stream = MyTCPClient.GetStream()
            Catch ex As Exception
            End Try
        End Sub

        ''' <summary>
        ''' Must be called once after construction to start receiving; after that, StreamReceiver
        ''' re-arms it after each chunk. The connection itself is passed as the async state.
        ''' </summary>
        Public Sub ReadData()
            If MyTCPClient IsNot Nothing Then
                Try
                    _Stream.BeginRead(readBuffer, 0, readBuffer.Length, AddressOf StreamReceiver, Me)
                Catch ex As Exception
                End Try
            End If
        End Sub


        ''' <summary>
        ''' SendLock serialises whole sends, so concurrent callers cannot interleave their bytes. An
        ''' empty or Nothing string returns False without touching the socket.
        ''' </summary>
        Friend Function SendData(ByRef Data As String) As Boolean
            SyncLock (SendLock)
                If String.IsNullOrEmpty(Data) Then
                    Return False
                End If

                Dim Total_Sleep_Time As Integer
                Do
                    Try
                        If MyTCPClient IsNot Nothing Then
                            If MyTCPClient.Connected Then
                                ' The stream lock is shared with EndRead in StreamReceiver.
                                SyncLock _Stream
                                    Dim DataBytes() As Byte = SyvoNia.Global_Utils.StringToBytes(Data)
                                    _Stream.Write(DataBytes, 0, DataBytes.Length)
                                    _Stream.Flush()
                                End SyncLock
                            Else
                                hsiface.WriteLog("HSTouch Server ERROR", "Unable to send data to client.  The client " & Me.RemoteIPAddress.ToString & "/" & Me.RemotePort.ToString & " is disconnected.")
                                Me.Disconnect()
                                Return False
                            End If
                        Else
                            Return False
                        End If
                        Exit Do
                    Catch SocketEx As SocketException
                        ' The code treats error code 10035 as the would-block case, as its log
                        ' text says, and retries every 100 ms. The counter reaches 20000 after 200
                        ' retries, about 20 seconds, and the send then gives up with False.
                        If SocketEx.ErrorCode = 10035 Then
                            Thread.Sleep(100)
                            Total_Sleep_Time += 100
                            If Total_Sleep_Time >= 20000 Then
                                hsiface.WriteLog("IFACE_NAME", "Error sending data to client, timeout with WouldBlock error")
                                Return False
                            End If
                        Else
                            Exit Do
                        End If
                    Catch ex As Exception
                        WriteDebug("Exception in SendData line  : " & ex.Message)
                        Me.Disconnect()
                        Return False
                    End Try
                Loop
                Return True
            End SyncLock

        End Function

        ''' <summary>
        ''' Async callback for BeginRead. Any failure in EndRead is swallowed and leaves bytesRead
        ''' at 0, so it is handled exactly like the peer closing the connection.
        ''' </summary>
        Protected Sub StreamReceiver(ByVal ar As IAsyncResult)
            Try
                Dim bytesRead As Integer
                Dim data As String = ""

                If MyTCPClient Is Nothing Then Exit Sub
                If MyTCPClient.Connected = False Then Exit Sub

                Try
                    SyncLock _Stream
                        Try
                            bytesRead = _Stream.EndRead(ar)
                        Catch
                        End Try
                    End SyncLock
                Catch ex As Exception
                    Exit Sub
                End Try

                ' A zero-byte read is the stream's end-of-connection signal.
                If bytesRead = 0 Then
                    'The connection has been closed.
                    SyvoNia.Global_Utils.WriteMon("HSTouch Server Warning", "Client dropped connection " & Me.RemoteIPAddress.ToString & "/" & RemotePort, "", 0, "HomeSeer", 0, True, 0, 0)

                    'now cleanup
                    Try
                        Me.Disconnect()
                    Catch
                    End Try

                    Exit Sub
                End If

                ' Decoding uses the system default code page. The whole receive buffer is passed
                ' as RawData, and only its first bytesRead bytes come from this read.
                data = Encoding.Default.GetString(readBuffer, 0, bytesRead)
                ProcessReceivedMessage(data, readBuffer)
                ' The next read is issued only after processing, so the chunks of one connection
                ' are handled in order, one at a time.
                ReadData()
                Me.LastTimeStamp = Now
            Catch eIO As IOException
                WriteDebug("Client dropped connection unexpectedly " & Me.RemoteIPAddress.ToString & "/" & RemotePort & " " & eIO.Message)
                Me.Disconnect()
            Catch ex As Exception
                ' While gInShutDown is set, this failure is not written to the monitor.
                If gInShutDown = False Then SyvoNia.Global_Utils.WriteMon("HSTouch Server ERROR", "Error receiving data from client " & Me.RemoteIPAddress.ToString & "/" & RemotePort & " " & ex.Message, "", 0, "HomeSeer", 0, True, 0, 0)
            End Try
        End Sub

        ''' <summary>
        ''' The single Command_args object is refilled and raised for every line in this chunk. A
        ''' handler that keeps a reference will see it overwritten by later lines.
        ''' </summary>
        Protected Sub ProcessReceivedMessage(ByVal data As String, ByVal RawData() As Byte)
            Dim Command_args As New HSTServer.Command_Data
            Command_args.sender = Me
            Command_args.data = data
            Command_args.RawData = RawData
            Command_args.cmd_type = ""
            Command_args.cmd = ""
            Command_args.id = ""
            Command_args.parms = ""
            Command_args.ldata = ""

            Try
                'add incoming data to buffer
                Command_args.sender.StrBuffer.Append(data)


                ' Only the new chunk is checked for the separator, because any separator in older
                ' data would already have been consumed.
                If InStr(data, Chr(2)) = 0 Then
                    Exit Sub
                End If

                Command_args.ldata = Command_args.sender.StrBuffer.ToString()
                'empty buffer
                Command_args.sender.StrBuffer.Length = 0

                ' Example: StrBuffer holds "A|1|x", then "|p" & Chr(2) & "B|2" arrives. ldata is
                ' "A|1|x|p" & Chr(2) & "B|2", which splits to {"A|1|x|p", "B|2"}. "B|2" goes back
                ' into StrBuffer, and one line is raised.
                Dim Lines() As String = Command_args.ldata.Split(Chr(2))
                If Command_args.ldata.EndsWith(Chr(2)) = False Then
                    'this last line is incomplete and not ending with the separator, add it to the Command_args.sender.strbuffer
                    Command_args.sender.StrBuffer.Append(Lines(Lines.Length - 1))
                End If
                ' The last element is either the empty text after a trailing separator or the
                ' partial line just re-buffered, so it is never raised.
                For l As Integer = 0 To Lines.Length - 2
                    Command_args.dataArray = Lines(l).Split("|"c)
                    Try
                        ' Split always returns at least one element, so index 0 cannot fail. A
                        ' line with fewer than three fields is skipped at index 1 or 2.
                        Command_args.cmd_type = Command_args.dataArray(0)
                    Catch ex As Exception
                        Continue For
                    End Try
                    Try
                        Command_args.id = Command_args.dataArray(1)
                    Catch ex As Exception
                        Continue For
                    End Try
                    Try
                        Command_args.cmd = Command_args.dataArray(2)
                    Catch
                        Continue For
                    End Try

                    Dim j As Integer
                    Command_args.parms = ""
                    Try
                        ' Example: "T|7|set|a|b" has an upper bound of 4, so parms becomes "a|b",
                        ' with the separators restored. "T|7|set" has an upper bound of 2, so
                        ' index 3 throws and parms stays "".
                        If UBound(Command_args.dataArray) > 3 Then
                            Command_args.parms = ""
                            For j = 3 To UBound(Command_args.dataArray)
                                If j > 3 Then
                                    Command_args.parms &= "|"
                                End If
                                Command_args.parms &= Command_args.dataArray(j)
                            Next
                        Else
                            Command_args.parms = Command_args.dataArray(3)
                        End If
                    Catch ex As Exception
                        'no parms
                    End Try
                    RaiseEvent LineReceived(Me, Command_args)
                Next
            Catch ex As Exception
                hsiface.WriteLog("HSTouch Server ERROR", "Exception in OnLineReceived line  : " & ex.Message)
            End Try

        End Sub

#Region "IDisposable Support"
        ' To detect redundant calls
        Private disposedValue As Boolean

        ' IDisposable
        Protected Overridable Sub Dispose(ByVal disposing As Boolean)
            ' No resources are released here; the socket is closed only by Disconnect.
            If Not Me.disposedValue Then
                If disposing Then
                End If
            End If
            Me.disposedValue = True
        End Sub

        ' This code added by Visual Basic to correctly implement the disposable pattern.
        Public Sub Dispose() Implements IDisposable.Dispose
            ' Do not change this code. Put cleanup code in Dispose(ByVal disposing As Boolean) above.
            Try
                Dispose(True)
                GC.SuppressFinalize(Me)
            Catch ex As Exception

            End Try

        End Sub
#End Region


        ''' <summary>
        ''' Set at creation and again after each received chunk.
        ''' </summary>
        Friend LastTimeStamp As Date = Now
        Friend ConnectTime As Date = Now
        Friend Last_OK_Trans_ID As String = ""
        Friend IsAuthenticated As Boolean = False
        Friend Client_Platform As Client_Platforms = Client_Platforms.Client_Platform_Unknown
        Friend Client_Version As String = ""
        Friend Client_Type As Client_Types = Client_Types.Client_Type_Unknown
        Friend ConnectionKey As Integer
        Friend ReadyToRemove As Boolean = False

        Friend user As String = ""
        Friend Speaker As SpeakerClient

        ''' <summary>
        ''' Holds the text after the last Chr(2) between reads; only ProcessReceivedMessage changes
        ''' it.
        ''' </summary>
        Friend StrBuffer As New System.Text.StringBuilder

        Friend Name As String = ""
        ''' <summary>
        ''' VB array bounds are inclusive, so this buffer holds READ_BUFFER_SIZE + 1 bytes, and
        ''' BeginRead uses that full length.
        ''' </summary>
        Protected readBuffer(READ_BUFFER_SIZE) As Byte
        Protected readerThread As Thread

        Public MyTCPClient As TcpClient = Nothing
        Private _Stream As NetworkStream

        ''' <summary>
        ''' Used only by SendData.
        ''' </summary>
        Private SendLock As New Object

    End Class

End Namespace
