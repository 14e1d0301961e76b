' Runs the web server's TCP listener and tracks logged-in sessions and per-address login failures.
' ListenThread picks the bind address, opens an IPv4 listening socket, and then loops with no exit
' condition. Each pass starts one asynchronous accept and blocks on the shared allDone event until
' AcceptCallback signals. AcceptCallback wraps each accepted socket in a StateObject and starts a
' receive. ReadCallback decodes each chunk, hands it to ServerRead and posts the next receive
' until the peer closes. Both Send overloads route a reply to the remote-access proxy, an SSL
' stream or the raw socket, and use the connection's disconnect counter to decide when to close
' it.
Imports Scheduler
Imports System.Threading
Imports System.Net
Imports System.Net.Sockets

Namespace SyvoNia
Partial Friend Class Web_Server

    ''' <summary>
    ''' Meant for its own thread. When the socket cannot be bound or cannot listen, control falls to
    ''' the closing lines, which log the stop and leave RunStatus at RUN_STATUS_START_ERROR.
    ''' </summary>
    Private Shared Sub ListenThread()
        ' The host entry is used only to compare the bind address with the IPv4 address that
        ' GetIPv4_6 picks from it.
        Dim hostinfo As IPHostEntry = Dns.GetHostEntry(gThisHostName)      ' get the local ip address on the machine

        ' determine the ip address to bind to
        Dim bindEP As System.Net.IPEndPoint
        ' Nothing means no specific address was configured, so the server listens on every
        ' interface.
        If gServerAddressBind Is Nothing Then
            gBindIP = System.Net.IPAddress.Any ' IP address of 0.0.0.0.
        Else
            Dim strBindIP As String = gServerAddressBind
            Try ' see if it's valid
                ' "(No Binding)" is treated like no setting, and an address that fails to parse is
                ' logged and also falls back to every interface.
                If strBindIP = "(No Binding)" Then strBindIP = "0.0.0.0"
                gBindIP = System.Net.IPAddress.Parse(strBindIP)
            Catch
                WriteMon("Error", "The web server could not bind to IP address """ & strBindIP & """.  The address format is invalid")
                gBindIP = System.Net.IPAddress.Any ' IP address of 0.0.0.0.
            End Try
            If Not gBindIP.Equals(System.Net.IPAddress.Any) Then
                WriteMon("Web Server", "The web server has been bound specifically to IP address " + gBindIP.ToString)
            End If
        End If
        ' Only logs a notice; the bind address is used as it is either way.
        If gBindIP.Equals(GetIPv4_6(hostinfo, System.Net.Sockets.AddressFamily.InterNetwork)) Then
            WriteMon("Web Server", "Web server remote access is disabled.  It can only be accessed from this computer")
        End If
        bindEP = Nothing
        Try
            ' If this throws (for example, the port is outside 0 to 65535), bindEP stays Nothing
            ' and the Bind call below throws into the generic handler.
            bindEP = New System.Net.IPEndPoint(gBindIP, gWebSvrPort)

        Catch ex As Exception
            WriteMon("Warning", "Port number " & gWebSvrPort.ToString & " is invalid, trying " & (gWebSvrPort + 1).ToString)
        End Try
        Dim s As Socket = Nothing
        Try
            ' IPv4 TCP only, so an IPv6 bind address would fail at Bind.
            s = New Socket(AddressFamily.InterNetwork, SocketType.Stream, ProtocolType.Tcp)
            s.ReceiveBufferSize = 10000
        Catch ex As Exception
            WriteMon("Warning", "Could not create a socket using port " & gWebSvrPort.ToString & ", trying " & (gWebSvrPort + 1).ToString)
        End Try
        ' These start messages are written before Bind and Listen run.
        If gBindIP.Equals(System.Net.IPAddress.Any) Then
            WriteMon("Web Server", "Web Server started on port " & gWebSvrPort.ToString)
        Else
            If gBindIP.Equals(GetIPv4_6(hostinfo, System.Net.Sockets.AddressFamily.InterNetwork)) Then
                WriteMon("Web Server", "Web Server started on localhost, port " & gWebSvrPort.ToString)
            Else
                WriteMon("Web Server", "Web Server started on IP Address " + gBindIP.ToString + ", port " & gWebSvrPort.ToString)
            End If
        End If
        Try
            s.Bind(bindEP)
            ' Up to 400 pending connections may queue before accepts are issued.
            s.Listen(400)

            ' Set only after Bind and Listen have both succeeded.
            RunStatus = Web_Server.run_status_values.RUN_STATUS_RUNNING   ' now running
            ' the self-check of the connections, now that the server listens (its request waits for the accepts below)
            ThreadPool.QueueUserWorkItem(Sub(o) gWebServer.CheckHTTPConnections())
            ' save the port in the config file in case it changed
            Dim cf = SyvoNia.Global_Utils.GetConfigSetting("HomeSeer", "Settings", "gWebSvrPort", "")
            ' Writes the setting only when the stored text differs; for example, a stored "80"
            ' with port 8080 is overwritten with 8080.
            If cf <> gWebSvrPort.ToString Then SyvoNia.Global_Utils.SaveConfigSetting("HomeSeer", "Settings", "gWebSvrPort", gWebSvrPort)
            ' The event is reset before each BeginAccept, so a Set left over from the previous
            ' accept cannot release WaitOne early. Only one accept is outstanding at a time.
            Do
                ' Set the event to nonsignaled state.
                allDone.Reset()
                ' Start an asynchronous socket to listen for connections.
                Try
                    s.BeginAccept(New AsyncCallback(AddressOf AcceptCallback), s)
                Catch ex As Exception
                End Try
                ' Wait until a connection is made before continuing.

                allDone.WaitOne()
            Loop

        Catch ts As ThreadAbortException
            ' we're closing down
            Try
                ' On abort the listening socket is shut down and closed; errors here are ignored.
                s.Shutdown(SocketShutdown.Both)
                s.Close()
            Catch ex As Exception
                Exit Try ' we're probably shutting down already
            End Try
            Exit Try
        Catch e As Sockets.SocketException
            ' Keeps the socket's error code in ServerErrorCode along with the logged hint.
            ServerErrorCode = e.ErrorCode
            WriteMon("Warning", "Error starting web server, port in use? Are you running a web server on the designated port? Edit settings.ini in the Config folder and change gWebSvrPort=## to a different port #. " & e.Message)

        Catch ex As Exception
            WriteMon("Error", "Web Server could not start: " & ex.Message)
            RunStatus = Web_Server.run_status_values.RUN_STATUS_START_ERROR
        End Try
        WriteMon("Warning", "Web Server Stopped")
        RunStatus = Web_Server.run_status_values.RUN_STATUS_START_ERROR
    End Sub

    ''' <summary>
    ''' A user name has at most one session. A repeat login only refreshes login_time. Exit Sub
    ''' inside SyncLock still releases the lock.
    ''' </summary>
    Public Sub LoginUser(ByVal user As String, ByVal realm As Integer)

        Dim entry As session_entry
        Dim d As DictionaryEntry
        SyncLock gSessions.SyncRoot
            For Each d In gSessions
                entry = DirectCast(d.Value, session_entry)
                If entry.user = user Then 'update existing entry
                    entry.login_time = Date.Now
                    Exit Sub
                End If
            Next
        End SyncLock
        ' create a new entry
        entry = New session_entry
        entry.user = user
        entry.login_time = Date.Now
        ' The lock is dropped between the scan and the add, so ContainsKey is checked again. This
        ' keeps a concurrent login for the same name from adding a duplicate key. New entries are
        ' keyed by the user name.
        Try
            SyncLock gSessions.SyncRoot
                If Not gSessions.ContainsKey(user) Then gSessions.Add(user, entry)
            End SyncLock
        Catch ex As Exception
        End Try

    End Sub


    ' removes a user from the sessions list
    Friend Sub LogoutUser(ByVal user As String)
        Dim entry As session_entry
        Dim d As DictionaryEntry
        SyncLock gSessions.SyncRoot
            For Each d In gSessions
                entry = DirectCast(d.Value, session_entry)
                If entry.user = user Then 'found it, remove it
                    ' Exit For follows the Remove at once, so the enumerator is never advanced
                    ' over the changed collection. glastiplogin is cleared only when a session was
                    ' actually found.
                    gSessions.Remove(user)
                    glastiplogin = ""
                    Exit For
                End If
            Next
        End SyncLock
    End Sub


    ''' <summary>
    ''' Runs when an accept completes. Every path ends with allDone.Set, including EndAccept
    ''' failures, so the listen loop always goes on to issue the next accept.
    ''' </summary>
    Private Shared Sub AcceptCallback(ByVal ar As IAsyncResult)
        ' Get the socket that handles the client request.
        Dim s As Socket = CType(ar.AsyncState, Socket)
        Dim handler As Socket
        Try
            handler = s.EndAccept(ar)
        Catch ex As Exception
            WriteMon("Error", "AcceptCallback: " & ex.Message)
            allDone.Set()
            Exit Sub
        End Try

        ' Create the state object.
        Dim state As New StateObject
        state.workSocket = handler
        ' Indexes rotate from 0 to 399 and tag the debug dumps. After index 399, intMax reaches
        ' 400 and resets to 0, so the next connection gets index 0 again. This bounds the index
        ' value only, not the number of open sockets.
        state.index = intMax
        intMax += 1
        If intMax = 400 Then intMax = 0 ' we use modulus 400 to limit the number of connections
        ' now begin receiving data from the client
        Try
            ' Receives up to 8192 bytes into state.buffer at offset 0, with ReadCallback as the
            ' completion.
            If state.workSocket.Connected = True Then handler.BeginReceive(state.buffer, 0, 8192, SocketFlags.None, New AsyncCallback(AddressOf ReadCallback), state)
        Catch ex As Exception
            WriteMon("Warning", "Webserver accept callback: " & ex.Message)
        End Try
        allDone.Set() ' signal main thread to loop around to accept the next request

    End Sub

    '----------------------------------------------------------------------------------
    Private Shared Sub ReadCallback(ByVal ar As IAsyncResult)
        Dim content As String = ""
        Dim earlyweb As String = ""
        Dim state As StateObject = Nothing
        Dim handler As Socket = Nothing
        Try
            state = CType(ar.AsyncState, StateObject)
            handler = state.workSocket
        Catch ex As Exception
            WriteMon("Error", "In ReadCallback:" & ex.Message)
        End Try
        Try
            If handler Is Nothing Then
                Exit Sub
            Else
                If handler.Connected = False Then Exit Sub
            End If
        Catch
            Exit Sub
        End Try
        ' Read data from the client socket. 
        Try
            Dim bytesRead As Integer = handler.EndReceive(ar)

            If bytesRead > 0 Then
                ' There  might be more data, so store the data received so far.
                content = System.Text.Encoding.UTF8.GetString(state.buffer, 0, bytesRead)
                state.bytesRead = bytesRead

                ' Bit 512 of gDebug turns on raw dumps. tb(bytesRead) has bytesRead + 1 elements;
                ' for example, 100 bytes read gives a 101-byte array whose last byte stays zero.
                If (gDebug And 512) <> 0 Then
                    Try
                        Dim tb(bytesRead) As Byte
                        Array.Copy(state.buffer, tb, bytesRead)
                        WriteServerData(state.index, tb)
                    Catch
                    End Try
                End If

                Try
                    ' Errors from ServerRead are swallowed so the next receive is still posted.
                    gWebServer.ServerRead(content, state)
                Catch
                End Try


                Try
                    ' The next receive is posted only after ServerRead returns, so state.buffer is
                    ' not refilled while the current chunk is in use. The Connected check skips it
                    ' if a Send already closed the socket.
                    If state.workSocket.Connected = True Then handler.BeginReceive(state.buffer, 0, 8192, SocketFlags.None, New AsyncCallback(AddressOf ReadCallback), state)
                Catch
                End Try
            Else
                ' the connection has closed
                state.workSocket.Shutdown(SocketShutdown.Both)
                state.workSocket.Close()

            End If
        Catch ex As Net.Sockets.SocketException When ex.ErrorCode = 10054
            fDEBUG_SERVER("Web Server ex0 Exception: " & ex.Message)

        Catch ex As System.Net.Sockets.SocketException
            fDEBUG_SERVER("Web Server ex1 Exception: " & ex.Message)
        Catch ex As Exception
            fDEBUG_SERVER("Web Server ex2 Exception: " & ex.Message)
        End Try
        Return
    End Sub

    ''' <summary>
    ''' Every exception is swallowed, so a failed send never reaches the caller. Each successful
    ''' route decrements state.disconnect and closes the connection once it drops below zero. For
    ''' example, disconnect = 0 closes after this send, and disconnect = 2 closes after the third.
    ''' </summary>
    Friend Shared Sub Send(ByRef state As StateObject, ByRef byteData() As Byte, ByVal length As Integer)
        Try
            If state.MYHSClientID <> 0 Then ' this web connection is being proxied by the remote access service
                ' The proxied route passes the whole array and ignores length.
                myhs.SendToMYHSFromWebServer(state.MYHSClientID, byteData)
                state.disconnect -= 1
                If state.disconnect < 0 Then
                    myhs.DisconnectFromWebServer(state.MYHSClientID)
                End If
                Exit Sub
            End If

            If state._IsSSL = True Then
                ' On a closed SSL client, nothing is written, but the counter is still
                ' decremented.
                If state._tcpclientssl.Connected = True Then
                    state._SSLStream.Write(byteData, 0, length)
                End If
                state.disconnect -= 1
                If state.disconnect < 0 Then
                    state._SSLStream.Flush()
                    state._SSLStream.Close()
                    state._tcpclientssl.Close()
                End If
            Else
                ' Begin sending the data to the remote device.
                If state.workSocket.Connected = True Then
                    Dim sent As Integer = 0
                    Do
                        ' Socket.Send may accept fewer bytes than asked, so the offset advances by
                        ' each result. For example, with length 10000 and a first return of 6000,
                        ' the next call sends the remaining 4000 from offset 6000.
                        sent = sent + state.workSocket.Send(byteData, sent, length - sent, SocketFlags.None)
                    Loop While sent < length
                    state.disconnect -= 1
                    If state.disconnect < 0 Then
                        state.workSocket.Shutdown(SocketShutdown.Both)
                        state.workSocket.Close()
                    End If
                End If
            End If
        Catch
        End Try
    End Sub
    ''' <summary>
    ''' Same routing and disconnect counting as the byte overload, after WebEncoding turns the text
    ''' into bytes. bytessent starts at zero as an uninitialized local.
    ''' </summary>
    Friend Shared Sub Send(ByRef state As StateObject, ByRef data As String)
        Dim byteData() As Byte
        Dim bytes2send As Integer
        Dim bytessent As Integer
        Try
            byteData = WebEncoding.GetBytes(data)

            bytes2send = byteData.Length
            If state.MYHSClientID <> 0 Then ' this web connection is being proxied by the remote access service
                myhs.SendToMYHSFromWebServer(state.MYHSClientID, byteData)
                state.disconnect -= 1
                If state.disconnect < 0 Then
                    myhs.DisconnectFromWebServer(state.MYHSClientID)
                End If
                Exit Sub
            End If

            If state._IsSSL = True Then
                If state._tcpclientssl.Connected = True Then
                    state._SSLStream.Write(byteData, 0, bytes2send)
                End If
                state.disconnect -= 1
                If state.disconnect < 0 Then
                    state._SSLStream.Flush()
                    state._SSLStream.Close()
                    state._tcpclientssl.Close()
                End If
            Else
                ' Begin sending the data to the remote device.
                If state.workSocket.Connected = True Then

                    Do
                        ' Repeats partial sends until every encoded byte has gone out.
                        bytessent = bytessent + state.workSocket.Send(byteData, bytessent, bytes2send - bytessent, SocketFlags.None)
                    Loop While bytessent < bytes2send

                    state.disconnect -= 1
                    If state.disconnect < 0 Then
                        state.workSocket.Shutdown(SocketShutdown.Both)
                        state.workSocket.Close()
                    End If
                Else
                    ' On a closed plain socket nothing is sent and the counter is not decremented.
                    If (gDebug And 512) = 512 Then fDEBUG_SERVER("In web server Send-2, cannot send - connection is CLOSED")
                End If
            End If
        Catch
        End Try
    End Sub
    Public Class RegLinks
        Public wpdObj As HomeSeerAPI.WebPageDesc
    End Class

    Private Class session_entry
        Public user As String
        Public login_time As Date
    End Class

    ''' <summary>
    ''' Per-address failure tracker. Hit records failure times and raises Blocked when recent
    ''' failures come close enough together. Block and Reset force the status and raise their
    ''' events.
    ''' </summary>
    Friend Class IPAddressTrack
        Private IP As String = ""
        Private Stat As IPAT_Status = IPAT_Status.Unknown
        Private Initialized As Boolean = False
        Public IPBlock_Type As BType

        Public Event Blocked(ByRef Sender As IPAddressTrack)
        Public Event UnBlocked(ByRef Sender As IPAddressTrack)
        ''' <summary>
        ''' A null or blank address leaves the tracker uninitialized, with Status Unknown and an
        ''' empty IP.
        ''' </summary>
        Sub New(ByVal Address As String)
            If Address Is Nothing Then Exit Sub
            If Address.Trim = "" Then Exit Sub
            IP = Address
            Initialized = True
            Stat = IPAT_Status.OK
        End Sub
        ReadOnly Property Status() As IPAT_Status
            Get
                Return Stat
            End Get
        End Property

        ReadOnly Property IPAddress() As String
            Get
                Return IP
            End Get
        End Property

        Enum IPAT_Status
            Unknown = 0
            OK = 1
            Block = 2
        End Enum

        Enum BType
            [Not_Set] = 0
            Temporary = 1
            Permanent = 2
        End Enum
        Public Block_Time As Stopwatch
        Dim HitCol As List(Of DateTime)
        Public Sub Hit()
            ' Hits are ignored while blocked or when marked Permanent. The first counted hit marks
            ' the tracker Temporary.
            If Stat = IPAT_Status.Block Then Exit Sub
            If IPBlock_Type = BType.Permanent Then Exit Sub 'If there is an IP Block Permanent entry in tracking, don't try to block it again

            If IPBlock_Type = BType.Not_Set Then IPBlock_Type = BType.Temporary
            Dim TrimedHits As Boolean = False
            If HitCol Is Nothing Then
                HitCol = New List(Of DateTime)
                If (gDebug And 512) = 512 Then fDEBUG_SERVER("IPBlocking: HIT created a new time collection for address: " & IP)
            End If
            Dim NewTime As DateTime = Date.Now
            Dim CheckTime As DateTime
            HitCol.Add(NewTime) 'add the new time to the list
            ' Keeps only the newest IPBlock_Failures + 1 times, and the check runs only when a hit
            ' pushes the count past that. With IPBlock_Failures = 3 and a 10-second interval, hits
            ' at 0, 2, 4, 6 and 8 seconds trim to 2, 4, 6, 8 on the fifth hit. All gaps are 2
            ' seconds, so the address is blocked.
            If HitCol.Count > IPBlock_Failures + 1 Then 'Count is above the allowed # of failures, check to find if they happened in the time window
                If (gDebug And 512) = 512 Then fDEBUG_SERVER("IPBlocking: HIT has " & HitCol.Count.ToString & " entries - removing until it is down to " & (IPBlock_Failures + 1).ToString() & " for address: " & IP)
                Do Until HitCol.Count = IPBlock_Failures + 1
                    HitCol.RemoveAt(0) 'Entry count is greater than the needed number to detemine if blocking, so remove old entries until it is the same number 
                Loop
            Else 'there are not enough entries to check
                Exit Sub
            End If
            For x As Integer = 0 To (HitCol.Count - 2) 'start with first entry (x=0) and check up to one minus count because we look at current entry and that entry +1
                NewTime = HitCol.Item(x)
                CheckTime = HitCol.Item(x + 1)
                ' Only a gap strictly longer than the interval prevents blocking; a gap exactly
                ' equal to it still counts as frequent.
                If CheckTime.Subtract(NewTime) > New TimeSpan(0, 0, 0, IPBlock_Fail_IntervalSeconds) Then
                    'the difference between the two times is greater than the allowed interval, so don't block the address ie the failures aren't frequent enough
                    Exit Sub
                End If
            Next
            ' if we get here then everything is within the interval time (group failures are frequent)
            If (gDebug And 512) = 512 Then fDEBUG_SERVER("IPBlocking: HIT has " & (HitCol.Count - 2).ToString & " entries less than " & IPBlock_Fail_IntervalSeconds.ToString & " apart (failure interval) for address: " & IP & " Hit times are: ")
            For x As Integer = 0 To (HitCol.Count - 2)
                NewTime = HitCol.Item(x)
                CheckTime = HitCol.Item(x + 1)
                If (gDebug And 512) = 512 Then fDEBUG_SERVER("IPBlocking: HIT times: " & NewTime.ToLongTimeString & "/" & CheckTime.ToLongTimeString & " which is an interval of " & CheckTime.Subtract(NewTime).ToString & " for address: " & IP)
            Next
            If (gDebug And 512) = 512 Then fDEBUG_SERVER("IPBlocking: HIT is BLOCKING " & IP)
            ' The hit list is kept, so after Reset a single new hit trims back to the same recent
            ' times and can block again at once if it falls within the interval.
            Stat = IPAT_Status.Block
            RaiseEvent Blocked(Me)
        End Sub
        ''' <summary>
        ''' Blocks regardless of hit history or block type.
        ''' </summary>
        Public Sub Block()
            Stat = IPAT_Status.Block
            RaiseEvent Blocked(Me)
        End Sub
        ''' <summary>
        ''' Clears the block but leaves IPBlock_Type and the recorded hits as they were.
        ''' </summary>
        Public Sub Reset()
            Stat = IPAT_Status.OK
            RaiseEvent UnBlocked(Me)
        End Sub

    End Class
    ''' <summary>
    ''' Buffer(1024) declares 1025 bytes, one more than BufferSize.
    ''' </summary>
    Private Class StateObject1
        Public workSocket As Socket
        Public Shared BufferSize As Integer = 1024
        Public Buffer(1024) As Byte
    End Class

    ''' <summary>
    ''' Both overrides pass straight through to the base page builder, unchanged.
    ''' </summary>
    Public Class confPageBuilder
        Inherits PageBuilderAndMenu.clsPageBuilder

        Public Sub New(ByVal pagename As String)
            MyBase.New(pagename)
        End Sub

        Public Overrides Function postBackProc(ByRef state As StateObject, ByVal Data As String) As String
            Return MyBase.postBackProc(state, Data)
        End Function

        Public Overrides Function GetPage(ByRef state As StateObject, ByVal queryString As String) As String
            Return MyBase.GetPage(state, queryString)
        End Function
    End Class

    Private Class RDC
        Public dvRef As Integer = 0
        Public key As String = ""
    End Class

    ''' <summary>
    ''' Values ListenThread assigns to RunStatus.
    ''' </summary>
    Public Enum run_status_values
        RUN_STATUS_RUNNING = 1
        RUN_STATUS_START_ERROR = 2
        RUN_STATUS_NOT_STARTED = 3
    End Enum
End Class
End Namespace
