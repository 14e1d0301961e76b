' Supports the web server by tracking client IP addresses for temporary blocking, starting or
' restarting the listener thread, and announcing the machine on the local network through
' UPnP/SSDP. Add_Check_IP finds or creates an IPAddressTrack per address. When a tracker raises
' Blocked, IPAddress_Blocked queues it on IPBlock_Timer and makes sure a background thread is
' running to release it after IPBlock_BlockTimeMinutes. StartHTTPServer resolves gHostIP, starts
' ListenThread and, when discovery is enabled, UPNPThreadProc, which binds port 1900 and
' DESC_PORT, answers M-SEARCH queries through a chained async receive, serves desc.xml and
' multicasts alive notices about every 15 seconds. CheckHTTPConnections requests the server's own
' /ctrl page to spot blocked connections.
Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Text
Imports System.Threading
Imports System.Net.NetworkInformation
Imports System.Web
Imports Scheduler
Imports ASPHost
Imports HomeSeerAPI
Imports System.Web.Script.Serialization

Namespace SyvoNia
<System.Reflection.Obfuscation(Exclude:=True, ApplyToMembers:=True)>
Partial Class Web_Server

    Private tempfilenumber As Integer = 1

    Private gForceLoginPrompt As Boolean
    ''' <summary>
    ''' Encodes the SSDP messages, and its WebName fills the charset value in their Content-Type
    ''' headers.
    ''' </summary>
    Public Shared WebEncoding As Encoding = Encoding.UTF8
    Friend Shared gRegLinks As New List(Of RegLinks)
    Friend Shared gRegDeviceIncLinks As New Dictionary(Of String, HomeSeerAPI.WebPageDesc)
    Friend Shared confPage As New confPageBuilder("confpage")
    ''' <summary>
    ''' Only written by HandleUPNPDescription, which stores each decoded chunk of a description
    ''' request here. Being Shared, it is one field for every instance and thread.
    ''' </summary>
    Public Shared data As String = Nothing
    Public Shared allDone As New ManualResetEvent(False)
    Public Shared allDoneSSL As New ManualResetEvent(False)

    ''' <summary>
    ''' Maps an address string to its IPAddressTrack. Add_Check_IP inserts new trackers here, and
    ''' the timer thread removes them once their block expires.
    ''' </summary>
    Public IPBlock_Temp As New Hashtable
    ''' <summary>
    ''' Only read in the code shown. An address found here is tagged Permanent and is never queued
    ''' for release.
    ''' </summary>
    Public IPBlock_Perm As New Hashtable

    ''' <summary>
    ''' Trackers whose block is being timed. IPAddress_Blocked appends to it, the timer thread reads
    ''' and removes from it, and both do so under IPBlock_Lock.
    ''' </summary>
    Private IPBlock_Timer As New List(Of IPAddressTrack)
    Private IPBlock_Lock As New Object
    'Background thread used to decrment the IP address block timer.
    Public IPBlock_Thread As Thread
    ''' <summary>
    ''' Checked only at the top of the outer loop, so a pass over the queue finishes before the
    ''' thread exits.
    ''' </summary>
    Public IPBlock_Thread_Shutdown As Boolean = False

    Private host1 As ASPRuntimeHost
    Private ASPNetStarted As Boolean
    Private postbackLock As Object = New Object
    Private errorPages As New List(Of String)
    Private TCPFileLock As Object = New Object
    Private templateLock As Object = New Object

    ''' <summary>
    ''' Handler for a tracker's Blocked event, wired up in Add_Check_IP. Only trackers still held in
    ''' IPBlock_Temp are queued for timed release; a permanent-table tracker is logged and left as
    ''' is.
    ''' </summary>
    Friend Sub IPAddress_Blocked(ByRef Sender As IPAddressTrack)

        Dim IPAddressStr As String = ""
        Dim TempAddress As IPAddressTrack

        If Sender Is Nothing Then Exit Sub
        If IPBlock_Enabled = False Then Exit Sub

        WriteMon("Web Server", "IP Address " & Sender.IPAddress & " has been blocked from further access to the system.")
        IPAddressStr = ""
        TempAddress = Nothing

        IPAddressStr = Sender.IPAddress

        ' The table lookup runs outside the lock, but the append and the thread check below share
        ' one lock. Two blocks handled here at the same moment therefore cannot both start a timer
        ' thread.
        If IPBlock_Temp.ContainsKey(IPAddressStr) Then
            Try
                TempAddress = DirectCast(IPBlock_Temp.Item(IPAddressStr), IPAddressTrack)
            Catch ex As Exception
                TempAddress = Nothing
            End Try

            If TempAddress IsNot Nothing Then
                SyncLock IPBlock_Lock
                    IPBlock_Timer.Add(TempAddress)
                    ' The timer thread is created lazily on the first block. It is recreated if it
                    ' has ended, for example after an exception in its loop.
                    If IPBlock_Thread Is Nothing Then
                        IPBlock_Thread_Start()
                    Else
                        If Not IPBlock_Thread.IsAlive Then
                            IPBlock_Thread_Start()
                        End If
                    End If
                End SyncLock
            End If
        End If

    End Sub

    ''' <summary>
    ''' Failures are logged, not thrown, so IPAddress_Blocked finishes its locked section even if no
    ''' thread starts.
    ''' </summary>
    Private Sub IPBlock_Thread_Start()
        Try
            If IPBlock_Enabled = False Then Exit Sub

            IPBlock_Thread = New Thread(AddressOf IPBlock_Thread_Proc)
            'Name registration
            IPBlock_Thread.Name = "(System)_" & ThreadDate() & "_IP-Block-Timer"
            IPBlock_Thread.Start()

        Catch ex As Exception
            WriteMon("Error", "Starting IP Block Timer Thread, exception is: " & ex.Message)
        End Try
    End Sub

    Private Sub IPBlock_Thread_Proc()

        Dim TrackEntry As IPAddressTrack
        Dim index As Integer

        ' Both blocks give the thread a name only if it has none or has a blank one. A thread's
        ' name can be set only once, so a failed assignment is swallowed.
        Try
            'name thread
            If Thread.CurrentThread.Name Is Nothing Then
                Try
                    Thread.CurrentThread.Name = "(System)_" & ThreadDate() & "_IP-Block-Timer"
                Catch
                End Try
            End If
        Catch
        End Try
        Try
            If Thread.CurrentThread.Name.Trim = "" Then
                Try
                    Thread.CurrentThread.Name = "(System)_" & ThreadDate() & "_IP-Block-Timer"
                Catch
                End Try
            End If
        Catch
        End Try
        Try

            Do 'Main thread loop
                If IPBlock_Thread_Shutdown Then
                    Exit Do
                End If

                ' With nothing queued, the loop only polls every 50 ms.
                If IPBlock_Timer.Count = 0 Then
                    Application.DoEvents()
                    Thread.Sleep(50) 'No IP address.  Sleep 1/20 second.....sleep used to throttle down the loop
                Else
                    ' Starts at -1 so the first increment visits entry 0. When the index runs past
                    ' the end, the inner loop ends and the outer loop rescans from the start.
                    index = -1
                    Do 'Process all timers.....
                        index = index + 1
                        ' Bounds check and read happen under the lock because IPAddress_Blocked
                        ' may append at any time.
                        SyncLock IPBlock_Lock
                            If index > IPBlock_Timer.Count - 1 Then Exit Do
                            TrackEntry = IPBlock_Timer.Item(index)
                        End SyncLock
                        If TrackEntry IsNot Nothing Then
                            ' The first visit only starts the stopwatch. Continue Do moves to the
                            ' next entry without the 10 ms pause.
                            If TrackEntry.Block_Time Is Nothing Then
                                TrackEntry.Block_Time = New Stopwatch
                                TrackEntry.Block_Time.Start()
                                Continue Do
                            Else
                                If TrackEntry.Block_Time.IsRunning Then
                                    ' Example: with IPBlock_BlockTimeMinutes = 5, an entry is
                                    ' released on the first visit after 5:00 has elapsed. Each
                                    ' visited entry costs at least 10 ms, so with 100 queued
                                    ' entries the check comes round roughly once a second.
                                    If TrackEntry.Block_Time.Elapsed > New TimeSpan(0, IPBlock_BlockTimeMinutes, 0) Then

                                        'reset the error counter....the block time has expired.
                                        TrackEntry.Reset()

                                        'Remove the blocked entry from the block temp list ....again, the block time has expired.
                                        SyncLock IPBlock_Lock
                                            Try
                                                ' Once removed, the next Add_Check_IP for this
                                                ' address builds a fresh tracker with its own event
                                                ' handlers.
                                                IPBlock_Temp.Remove(TrackEntry.IPAddress)
                                            Catch ex As Exception

                                            End Try

                                            Try
                                                IPBlock_Timer.RemoveAt(index)
                                            Catch ex As Exception

                                            End Try
                                        End SyncLock

                                        Application.DoEvents()
                                        TrackEntry = Nothing
                                    End If
                                End If
                            End If
                        End If
                        ' The 10 ms pause after each entry throttles the scan so it does not spin
                        ' the CPU.
                        Application.DoEvents()
                        Thread.Sleep(10)
                    Loop
                End If
            Loop

        Catch thread_abort As ThreadAbortException
        Catch ex As Exception
            ' An abort ends the thread quietly. Any other error is logged and also ends it, and
            ' the next block restarts it through IPAddress_Blocked.
            WriteMon("Error", "Exception in IP Address Block timing thread: " & ex.Message)
        End Try

    End Sub

    ''' <summary>
    ''' Handler for a tracker's UnBlocked event. It only logs and changes neither table.
    ''' </summary>
    Friend Sub IPAddress_Allowed(ByRef sender As IPAddressTrack)
        If sender Is Nothing Then Exit Sub

        WriteMon("Web Server", "IP Address " & sender.IPAddress & " has been re-enabled for access to the system.")

    End Sub

    ''' <summary>
    ''' Returns the tracker for an address, or Nothing for a null address. IPBlock_Temp is checked
    ''' before IPBlock_Perm, and IPBlock_Type is stamped according to which table held it. A new
    ''' tracker is stored in IPBlock_Temp as Temporary and gets its Blocked/UnBlocked handlers only
    ''' at creation. If Hashtable.Add throws on a duplicate key, the error is ignored and the new
    ''' tracker is still returned.
    ''' </summary>
    Private Function Add_Check_IP(ByVal IPAdd As System.Net.IPAddress) As IPAddressTrack
        Dim IPAddressStr As String
        Dim TempAddress As IPAddressTrack

        If IPAdd Is Nothing Then Return Nothing

        IPAddressStr = ""
        TempAddress = Nothing

        IPAddressStr = IPAdd.ToString

        If IPBlock_Temp.ContainsKey(IPAddressStr) Then
            Try
                TempAddress = DirectCast(IPBlock_Temp.Item(IPAddressStr), IPAddressTrack)
            Catch ex As Exception
                TempAddress = Nothing
            End Try
            If TempAddress IsNot Nothing Then TempAddress.IPBlock_Type = IPAddressTrack.BType.Temporary
        End If

        If TempAddress Is Nothing Then
            If IPBlock_Perm.ContainsKey(IPAddressStr) Then
                Try
                    TempAddress = DirectCast(IPBlock_Perm.Item(IPAddressStr), IPAddressTrack)
                Catch ex As Exception
                    TempAddress = Nothing
                End Try
                If TempAddress IsNot Nothing Then TempAddress.IPBlock_Type = IPAddressTrack.BType.Permanent
            End If
        End If

        If TempAddress Is Nothing Then
            TempAddress = New IPAddressTrack(IPAddressStr)
            TempAddress.IPBlock_Type = IPAddressTrack.BType.Temporary

            AddHandler TempAddress.Blocked, AddressOf IPAddress_Blocked
            AddHandler TempAddress.UnBlocked, AddressOf IPAddress_Allowed

            SyncLock IPBlock_Lock
                Try
                    IPBlock_Temp.Add(IPAddressStr, TempAddress)
                Catch ex As Exception

                End Try
            End SyncLock

        End If

        Return TempAddress

    End Function

    Friend Sub Server_Restart()
        ' Runs on its own thread so the caller returns at once.
        Dim newThread As New Thread(New ThreadStart(AddressOf server_restart_proc))

        'Name registration and background
        newThread.Name = "(System)_" & ThreadDate() & "_HTTP Server Restart"
        newThread.Start()
    End Sub
    Friend Sub server_restart_proc()
        ' Waits three seconds, then stops and starts the server in that order on this same thread.
        Thread.Sleep(3000)
        StopHTTPServer()
        StartHTTPServer()
    End Sub

    ''' <summary>
    ''' Resets intMax and sets gCookiePairs to a one-slot array. It then resolves the host address,
    ''' starts the listener thread and optionally starts UPnP discovery.
    ''' </summary>
    Public Sub StartHTTPServer()

        Dim sb As New StringBuilder

        intMax = 0
        gCookiePairs = New Pair(0) {}

        gThisHostName = ""
        gThisHostName = System.Net.Dns.GetHostName
        ' This lookup sits outside the Try, so a name-resolution failure propagates to the caller
        ' before anything starts.
        Dim IPE As IPHostEntry = System.Net.Dns.GetHostEntry(gThisHostName)
        Try
            ' gHostIP is the address the UPnP replies advertise in LOCATION and presentationURL.
            gHostIP = Global_Utils.GetIPv4_6(IPE, Sockets.AddressFamily.InterNetwork).ToString
            WriteMon("Web Server", "Local IP address is: " & gHostIP)

            gServerAddressBind = SyvoNia.Global_Utils.GetConfigSetting("HomeSeer", "Settings", "gServerAddressBind", "(No Binding)").Trim
            ' A bind address containing "." replaces the resolved IPv4 address (the servers that listen on gHostIP follow it).
            If gServerAddressBind.Contains(".") Then gHostIP = gServerAddressBind

            'start thread to listen for connections from a browser
            HTTPServerThread = New Thread(AddressOf ListenThread)

            ' name registration and priority change because it's really important that this thread runs
            HTTPServerThread.Name = "(System)_" & ThreadDate() & "_Server Listener"
            HTTPServerThread.Priority = ThreadPriority.AboveNormal

            HTTPServerThread.Start()

            ' An empty user list only produces a warning; the server still starts.
            If UserList.Count = 0 Then
                WriteMon("Warning", "No users are defined for web access, anyone has guest access to system!")
            End If
            gHTTPServerRunning = True
        Catch ex As Exception
            WriteMon("Error", "Error starting web server: " & ex.Message)
        End Try

        'start thread to announce as a device to router 
        If gUPNPDiscoverEnabled Then
            Try
                ' On a restart, the previous discovery listener, sockets and thread are torn down
                ' first so the new thread can bind port 1900 and DESC_PORT again. udc is replaced
                ' because a closed UdpClient cannot be reused.
                If UPNPThread IsNot Nothing Then
                    If ListenerTCP IsNot Nothing Then ListenerTCP.Stop()
                    If server IsNot Nothing Then server.Close()
                    udc.Close()
                    UPNPThread.Abort()
                    udc = Nothing
                    udc = New UdpClient
                    UPNPThread = Nothing
                End If
                UPNPThread = New Thread(AddressOf UPNPThreadProc)
                'name registration
                UPNPThread.Name = "(System)_" & ThreadDate() & "_UPNP Announcements"
                UPNPThread.Start()
                WriteMon("Web Server", "UPNP Discovery started")
            Catch ex As Exception
                WriteMon("Error", "Error starting UPnP: " & ex.Message)
            End Try
        End If
    End Sub

#Region "UPNP"
    Private ListenerTCP As TcpListener
    ''' <summary>
    ''' TCP port that serves desc.xml; the LOCATION header of every announcement and reply points at
    ''' it.
    ''' </summary>
    Private Const DESC_PORT As Integer = 16683
    Private m_GroupAddress As IPAddress
    Private m_RemoteEP As IPEndPoint
    Private ProbeListener As Socket
    Private OurMacAddr As String

    Private server As UdpClient
    ''' <summary>
    ''' Its address and port only feed RemoteEndPoint in UDPThreadProc. Replies are actually sent to
    ''' the querier captured in epsender.
    ''' </summary>
    Private sender As IPEndPoint = New IPEndPoint(IPAddress.Any, 1900)
    ''' <summary>
    ''' The standard SSDP multicast group, joined by server so it receives M-SEARCH queries.
    ''' </summary>
    Private multicastIpAddress As IPAddress = IPAddress.Parse("239.255.255.250")
    ''' <summary>
    ''' Supplies the random delays before replies and between notices.
    ''' </summary>
    Private rnd As Random

    ''' <summary>
    ''' Used as an array upper bound, so VB allocates buffers of 1025 bytes.
    ''' </summary>
    Private Const UPNP_BUF_SIZE As Int32 = 1024

    ''' <summary>
    ''' Sends the NOTIFY multicasts. It is bound to port 1900 alongside server, which ReuseAddress
    ''' allows.
    ''' </summary>
    Private udc As New UdpClient

    Dim UserMissingMessageDisplayed As Boolean

    ''' <summary>
    ''' Async receive callback. Each call completes one datagram, may answer it, then re-arms
    ''' BeginReceive, so reception runs as a chain of callbacks. Returning early when discovery is
    ''' disabled stops the chain.
    ''' </summary>
    Private Sub UDPThreadProc(ByVal res As IAsyncResult)
        Dim epsender As New IPEndPoint(IPAddress.Any, 1900)
        Dim receiveBytes As Byte()
        Dim receiveString As String

        If Not gUPNPDiscoverEnabled Then Return

        Try
            ' EndReceive overwrites epsender with the querier's address and port, which receive
            ' the unicast reply.
            receiveBytes = server.EndReceive(res, epsender)
            receiveString = WebEncoding.GetString(receiveBytes, 0, receiveBytes.Length)
            ' Any datagram containing M-SEARCH in any letter case gets the rootdevice reply,
            ' whatever search target it asked for.
            If receiveString.ToUpper.Contains("M-SEARCH") Then
                Dim HdrString As String
                HdrString = "HTTP/1.1 200 OK" & vbCrLf
                HdrString += "CACHE-CONTROL:max-age=1800" & vbCrLf
                HdrString += "Content-Type: text/html; charset=" & WebEncoding.WebName & vbCrLf
                HdrString += "EXT:" & vbCrLf
                HdrString += "LOCATION:http://" & gHostIP & ":" & DESC_PORT.ToString & "/desc.xml" & vbCrLf
                HdrString += "SERVER:HomeSeer/1.0 UPnP/1.0 Basic/1.0" & vbCrLf
                HdrString += "ST:upnp:rootdevice" & vbCrLf
                HdrString += "USN:uuid:" & OurMacAddr.ToLower & "::upnp:rootdevice" & vbCrLf
                HdrString += vbCrLf

                Dim sendbuf As Byte()
                Dim RemoteEndPoint As EndPoint = New IPEndPoint(sender.Address, sender.Port)
                sendbuf = WebEncoding.GetBytes(HdrString)
                ' Random.Next excludes its upper bound, so the reply waits 50 to 199 ms, spreading
                ' answers from many responders.
                Thread.Sleep(rnd.Next(50, 200))
                server.Send(sendbuf, sendbuf.Length, epsender)
            End If
        Catch

        End Try

        ' Re-arming sits in its own Try so a failed parse or send does not stop reception. If
        ' server has been closed, BeginReceive throws and the chain ends.
        Try
            server.BeginReceive(AddressOf UDPThreadProc, Nothing)
        Catch

        End Try
    End Sub
    ''' <summary>
    ''' Retries socket setup every 30 seconds until every bind succeeds. It then starts the receive
    ''' chain and polls every 100 ms, serving description requests each time and sending notices at
    ''' most every 15 seconds.
    ''' </summary>
    Private Sub UPNPThreadProc()

        ' Starts at Date's default value, so the first DateDiff is far above 15 and notices go out
        ' on the first pass.
        Dim LastDisplayedError As Date

        If Not gUPNPDiscoverEnabled Then Return

        Do While True
            Try
                'this may not be the best way to do this, but it gets an unique ID for this installation
                OurMacAddr = GetFirstMACAddress()

                m_GroupAddress = IPAddress.Parse("239.255.255.250")
                m_RemoteEP = New IPEndPoint(m_GroupAddress, 1900)

                udc.Client.SetSocketOption(SocketOptionLevel.Socket, SocketOptionName.ReuseAddress, 1)
                udc.Client.Bind(New IPEndPoint(IPAddress.Any, 1900))

                server = New UdpClient
                server.Client.SetSocketOption(SocketOptionLevel.Socket, SocketOptionName.ReuseAddress, 1)
                server.Client.Bind(New IPEndPoint(IPAddress.Any, 1900))

                ' A multicast TTL of 1, matching Ttl below, keeps the traffic on the local subnet.
                server.JoinMulticastGroup(multicastIpAddress, 1)

                server.Ttl = 1

                ' This constructor listens on all local addresses.
                ListenerTCP = New TcpListener(DESC_PORT)
                ListenerTCP.Start()
                Exit Do
            Catch ex As Exception
                WriteMon("Warning", "UPNP Discovery is not running, most likely your PC does not have a valid IP address, will try to enable later: " & ex.Message)
                WriteMon("Warning", "If this system is not on a network, disable UPNP in Setup. If HS2 is also running, disable UPNP on that system.")
                ' Both UDP clients are discarded so the next attempt binds on fresh sockets.
                If server IsNot Nothing Then server.Close()
                udc.Close()
                udc = New UdpClient
                Thread.Sleep(30000)
            End Try
        Loop

        ' A failed Random construction is retried once after 10 ms.
        Try
            rnd = New Random
        Catch
            Thread.Sleep(10)
            rnd = New Random
        End Try

        server.BeginReceive(AddressOf UDPThreadProc, Nothing)

        Do While True

            If gInShutDown Then Exit Sub

            Thread.Sleep(100)

            Try
                HandleUPNPDescription()

                ' Because the timestamp is taken after HandleUPNPProbe returns, the time spent in
                ' its delays adds to the 15-second spacing.
                If DateAndTime.DateDiff(DateInterval.Second, LastDisplayedError, Date.Now) > 15 Then
                    HandleUPNPProbe()
                    LastDisplayedError = DateTime.Now
                End If

            Catch

            End Try
        Loop
    End Sub
    ''' <summary>
    ''' Formats each adapter's physical address as colon-separated hex pairs and stops at the first
    ''' adapter whose description is not exactly "lo". For example, bytes 00 1A 2B 3C 4D 5E give
    ''' "00:1A:2B:3C:4D:5E", which callers lower-case for USN and UDN. No adapters gives "", and an
    ''' adapter with no physical address also yields "".
    ''' </summary>
    Public Function GetFirstMACAddress() As String
        Dim sMacAddress As String = ""
        Dim adapter As NetworkInterface
        Dim computerProperties As IPGlobalProperties = IPGlobalProperties.GetIPGlobalProperties()
        Dim nics As NetworkInterface() = NetworkInterface.GetAllNetworkInterfaces()

        If nics Is Nothing OrElse nics.Length < 1 Then
            Return ""
        End If
        For Each adapter In nics
            sMacAddress = ""
            Dim properties As PhysicalAddress = adapter.GetPhysicalAddress()
            Dim addressBytes() As Byte = properties.GetAddressBytes()

            For i As Integer = 0 To addressBytes.Length - 1
                sMacAddress += addressBytes(i).ToString("X2")
                If i <> addressBytes.Length - 1 Then
                    sMacAddress += ":"
                End If
            Next i

            If adapter.Description.ToLower <> "lo" Then Exit For

        Next adapter
        Return sMacAddress
    End Function
    ''' <summary>
    ''' Pending makes this non-blocking, so the 100 ms poll never waits for a client, and at most
    ''' one connection is served per call. Only requests that mention desc.xml anywhere get the XML
    ''' document; any other request is closed without a reply.
    ''' </summary>
    Private Sub HandleUPNPDescription()
        Try
            If ListenerTCP.Pending Then
                Dim client As TcpClient = Nothing
                Dim endPoint As IPEndPoint
                Dim stream As NetworkStream

                Try
                    client = ListenerTCP.AcceptTcpClient ' If a connection exists, the server will accept it
                    endPoint = client.Client.RemoteEndPoint

                    stream = client.GetStream 'Retrieve a stream from the TCP connection

                    Dim bytes(UPNP_BUF_SIZE) As Byte ' Buffer for reading data
                    Dim i As Integer

                    Dim req As String = ""

                    ' The first Read blocks until data arrives. After that, reading continues only
                    ' while bytes are already buffered, so only what has arrived by then becomes
                    ' req.
                    i = stream.Read(bytes, 0, Convert.ToInt32(bytes.Length))

                    ' Note - we must not leave the loop until the browser has stopped sending data.
                    Do While (i <> 0)
                        data = System.Text.Encoding.ASCII.GetString(bytes, 0, i)
                        req &= data

                        If client.Available > 0 Then
                            i = stream.Read(bytes, 0, bytes.Length)
                        Else
                            i = 0
                        End If

                    Loop

                    If req.ToLower.Contains("desc.xml") Then
                        Dim DescBody As String = "<?xml version=""1.0""?> " & vbCrLf
                        DescBody &= "<root xmlns=""urn:schemas-upnp-org:device-1-0"">" & vbCrLf
                        DescBody &= "<specVersion>" & vbCrLf
                        DescBody &= "<major>1</major>" & vbCrLf
                        DescBody &= "<minor>0</minor>" & vbCrLf
                        DescBody &= "</specVersion>" & vbCrLf
                        DescBody &= "<device>" & vbCrLf
                        DescBody &= "<deviceType>urn:schemas-upnp-org:device:HomeSeer:1</deviceType>" & vbCrLf
                        DescBody &= "<friendlyName>HomeSeerHS3(" & gThisHostName & ")</friendlyName>" & vbCrLf
                        DescBody &= "<manufacturer>Sample Automation Co</manufacturer>" & vbCrLf
                        DescBody &= "<manufacturerURL>http://www.vendor.example</manufacturerURL>" & vbCrLf
                        DescBody &= "<modelName>" & clsRegister.GetHSEditionString() & "</modelName>" & vbCrLf
                        DescBody &= "<modelDescription>HomeSeer HS3 Home Automation System</modelDescription> " & vbCrLf
                        DescBody &= "<modelNumber>(null)</modelNumber>" & vbCrLf
                        DescBody &= "<UDN>uuid:" & OurMacAddr.ToLower & "</UDN>" & vbCrLf
                        DescBody &= "<serviceList>" & vbCrLf
                        DescBody &= "<service>" & vbCrLf
                        DescBody &= "<serviceType>(null)</serviceType>" & vbCrLf
                        DescBody &= "<controlURL>(null)</controlURL>" & vbCrLf
                        DescBody &= "<eventSubURL>(null)</eventSubURL>" & vbCrLf
                        DescBody &= "<serviceId>(null)</serviceId>" & vbCrLf
                        DescBody &= "<SCPDURL>(null)</SCPDURL>" & vbCrLf
                        DescBody &= "</service>" & vbCrLf
                        DescBody &= "</serviceList>" & vbCrLf
                        DescBody &= "<presentationURL>http://" & gHostIP & ":" & gWebSvrPort.ToString & "/devices.html</presentationURL>" & vbCrLf
                        DescBody &= "</device>" & vbCrLf
                        DescBody &= "</root>" & vbCrLf

                        Dim HdrString As String = "HTTP/1.1 200 OK" & vbCrLf
                        ' ASCII encoding turns every character into exactly one byte, with
                        ' non-ASCII characters in the host name becoming '?'. The character count
                        ' therefore equals the byte count of the body.
                        HdrString &= "CONTENT-LENGTH: " & DescBody.Length.ToString & vbCrLf
                        HdrString &= "CONNECTION: CLOSE" & vbCrLf
                        HdrString &= "CONTENT-TYPE: text/xml" & vbCrLf
                        HdrString &= "EXT: HomeSeer, UPnP/1.0, HS/1.0" & vbCrLf
                        HdrString &= "Last-Modified: Sun, 13 Sep 2037 13:21:25 GMT" & vbCrLf & vbCrLf
                        Dim tmp As Byte() = System.Text.Encoding.ASCII.GetBytes(HdrString & DescBody)
                        stream.Write(tmp, 0, tmp.Length)
                        stream.Flush()
                    End If

                    client.Close()

                Catch ex As Exception
                    WriteMon("Warning", "Error handling UPNP request: " & ex.Message)
                Finally
                    If client IsNot Nothing Then client.Close()
                End Try

            End If
        Catch

        End Try

    End Sub
    ''' <summary>
    ''' Multicasts three ssdp:alive notices through udc: one for the uuid, one for the device type
    ''' and one for upnp:rootdevice. Each is followed by a 50 to 799 ms pause, so one call takes
    ''' about 0.15 to 2.4 seconds. Nothing is sent until OurMacAddr has been set.
    ''' </summary>
    Private Sub HandleUPNPProbe()
        Dim bytes(UPNP_BUF_SIZE) As Byte ' Buffer for reading data
        Dim writtenbytes() As Byte

        Try

            Dim reply As String = ""
            If OurMacAddr Is Nothing Then Return

            reply = "NOTIFY * HTTP/1.1" & vbCrLf
            reply &= "HOST:239.255.255.250:1900" & vbCrLf
            reply &= "CACHE-CONTROL: max-age=1800" & vbCrLf
            reply &= "Content-Type: text/html; charset=" & WebEncoding.WebName & vbCrLf
            reply &= "LOCATION:http://" & gHostIP & ":" & DESC_PORT.ToString & "/desc.xml" & vbCrLf
            reply &= "NT:uuid:" & OurMacAddr.ToLower & vbCrLf
            reply &= "NTS:ssdp:alive" & vbCrLf
            reply &= "SERVER:HomeSeer/1.0 UPnP/1.0 Basic/1.0" & vbCrLf
            reply &= "USN:uuid:" & OurMacAddr.ToLower & vbCrLf
            reply &= vbCrLf

            writtenbytes = WebEncoding.GetBytes(reply)
            udc.Send(writtenbytes, writtenbytes.Length, m_RemoteEP)
            Thread.Sleep(rnd.Next(50, 800))

            reply = "NOTIFY * HTTP/1.1" & vbCrLf
            reply &= "HOST:239.255.255.250:1900" & vbCrLf
            reply &= "CACHE-CONTROL: max-age=1800" & vbCrLf
            reply &= "Content-Type: text/html; charset=" & WebEncoding.WebName & vbCrLf
            reply &= "LOCATION:http://" & gHostIP & ":" & DESC_PORT.ToString & "/desc.xml" & vbCrLf
            reply &= "NT:schemas-upnp-org:device:HomeSeer:1" & vbCrLf
            reply &= "NTS:ssdp:alive" & vbCrLf
            reply &= "SERVER:HomeSeer/1.0 UPnP/1.0 Basic/1.0" & vbCrLf
            reply &= "USN:uuid:" & OurMacAddr.ToLower & vbCrLf
            reply &= vbCrLf

            writtenbytes = WebEncoding.GetBytes(reply)
            udc.Send(writtenbytes, writtenbytes.Length, m_RemoteEP)
            Thread.Sleep(rnd.Next(50, 800))

            reply = "NOTIFY * HTTP/1.1" & vbCrLf
            reply &= "HOST:239.255.255.250:1900" & vbCrLf
            reply &= "CACHE-CONTROL: max-age=1800" & vbCrLf
            reply &= "Content-Type: text/html; charset=" & WebEncoding.WebName & vbCrLf
            reply &= "LOCATION:http://" & gHostIP & ":" & DESC_PORT.ToString & "/desc.xml" & vbCrLf
            reply &= "NT:upnp:rootdevice" & vbCrLf
            reply &= "NTS:ssdp:alive" & vbCrLf
            reply &= "SERVER:HomeSeer/1.0 UPnP/1.0 Basic/1.0" & vbCrLf
            reply &= "USN:uuid:" & OurMacAddr.ToLower & "::upnp:rootdevice" & vbCrLf
            reply &= vbCrLf

            writtenbytes = WebEncoding.GetBytes(reply)
            udc.Send(writtenbytes, writtenbytes.Length, m_RemoteEP)
            Thread.Sleep(rnd.Next(50, 800))

        Catch ex As SocketException
            ' Socket errors are caught separately so the error code can choose the message. Any
            ' failure only logs, and the next attempt comes about 15 seconds later.
            If ex.ErrorCode = 10065 Then
                WriteMon("warning", "Error Sending UPNP announcement: Network not available")
            Else
                WriteMon("Warning", "Error sending UPNP announcement: Socket Exception " & ex.Message)
            End If
        Catch ex As Exception
            WriteMon("Warning", "Error sending UPNP announcement: " & ex.Message)
        End Try

    End Sub
#End Region

    ''' <summary>
    ''' Runs only when gNoPW192 is set. It fetches /ctrl from this server and warns when the
    ''' response is empty or Nothing.
    ''' </summary>
    Public Sub CheckHTTPConnections()

        Dim servercheck As String = ""
        Dim ctrlport As String = ""

        Dim web As New HSWebRequest

        Try
            If Not gNoPW192 Then Exit Sub

            If Not (gWebSvrPort = 80) And gWebSvrPort > 0 Then
                ctrlport = ":" & gWebSvrPort.ToString
            End If

            ' An unbound server is reached through the loopback address; otherwise the bound
            ' address itself is tested.
            If gBindIP.Equals(IPAddress.Any) Then
                servercheck = "http://127.0.0.1" & ctrlport & "/ctrl"
            Else
                servercheck = "http://" & gBindIP.ToString & ctrlport & "/ctrl"
            End If

            Dim result As String = web.URLAction(servercheck, "GET", "", "", True)
            If result Is Nothing OrElse result = "" Then
                WriteMon("Warning", "Web Server connections appear blocked.  Check firewall and anti-spyware")
            End If
        Catch ex As Exception
            WriteMon("Error", "CheckHTTPConnections error , " & ex.Message)
        End Try
        web = Nothing
    End Sub

End Class
End Namespace
