Imports System.Net.Sockets
Imports System.Threading
Imports System.Net
Imports System.IO
Imports Newtonsoft.Json

Namespace SyvoNia

''' <summary>
''' Holds one framed, encrypted tunnel connection to the remote service and relays traffic between
''' it and local sockets. Inbound frames go DoReadDataTunnel, then ProcessTunnelData, then a handler
''' chosen by command. Outbound traffic from every thread goes through StreamMessage. The request
''' methods and FileUpload send a message and then poll public fields that ProcessTunnelData fills
''' when the matching reply arrives, so a reply is only seen while its caller is still polling.
''' </summary>
Public Class ConnectionInfo
    ''' <summary>
    ''' Held by StreamMessage so frames written from different threads never interleave on the
    ''' shared stream; relay callbacks, uploads and request methods can all write at the same
    ''' moment.
    ''' </summary>
    Private _StreamLock = New Object
    ''' <summary>
    ''' Shared across all instances and keyed by the tunnel message ID, so one ID maps to one
    ''' relayed web-server session no matter which connection created it.
    ''' </summary>
    Public Shared _HSWebServerClients As New Concurrent.ConcurrentDictionary(Of Integer, WebServerConnectionInfo)
    ''' <summary>
    ''' Same keying as _HSWebServerClients, but each entry here owns a real local socket that
    ''' DoReadData reads from and ProcessTunnelData writes to.
    ''' </summary>
    Public Shared _HSTouchServerClients As New Concurrent.ConcurrentDictionary(Of Integer, WebServerConnectionInfo)
    Private _Client As TcpClient
    Public ReadOnly Property Client() As TcpClient
        Get
            Return _Client
        End Get
    End Property
    Private _Stream As NetworkStream
    Public ReadOnly Property Stream() As NetworkStream
        Get
            Return _Stream
        End Get
    End Property
    Private id As Integer
    ''' <summary>
    ''' True once a connect attempt has failed and also after Close. ConnectNow logs a failure only
    ''' while this is False, so a run of failed retries writes one log line. FileUploadProc does
    ''' nothing while it is True.
    ''' </summary>
    Private ErrorConnecting As Boolean
    ''' <summary>
    ''' VB array bounds are inclusive, so this receive buffer holds 64001 bytes. It is reused by
    ''' every BeginRead issued through AwaitData.
    ''' </summary>
    Private _Buffer(64000) As Byte
    Private _LastReadLength As Integer
    Public ReadOnly Property LastReadLength() As Integer
        Get
            Return _LastReadLength
        End Get
    End Property

    ''' <summary>
    ''' Payload length of the frame being assembled, read from its header. Zero means no header has
    ''' been parsed yet.
    ''' </summary>
    Private strlen As Integer = 0
    ''' <summary>
    ''' Received chunks not yet consumed as a whole frame. DoReadDataTunnel joins them on every pass
    ''' and puts back any bytes left after a frame.
    ''' </summary>
    Private BytesList As New List(Of Byte())
    Dim FileUploadThread As Thread = Nothing
    Dim JSONResponseBuffer As New Concurrent.ConcurrentDictionary(Of Integer, String)
    ''' <summary>
    ''' Refreshed by ProcessTunnelData for every message that decrypts, keep-alives included, so it
    ''' tracks the time since the last sign of life from the service.
    ''' </summary>
    Public LastReadTime As Date = Date.Now
    Public WaitingForAck As Boolean = False
    Public WaitingForAckStart As Date = Date.Now
    ''' <summary>
    ''' Set from the service's upload reply. FileUpload writes -1000 before each chunk to mean "no
    ''' reply yet" and compares this with the chunk number it sent.
    ''' </summary>
    Public LastChunkAck As Integer
    Public LastChunkStatus As file_status
    Public RegisteredLicenseOK As Boolean
    ''' <summary>
    ''' This field and the two below start as Nothing before each request and are filled by the
    ''' SV_JSON_RESPONSE handler. The request methods poll them until they are non-null or the wait
    ''' times out.
    ''' </summary>
    Public SubscriptionReturn As SubscriptionInfo = Nothing
    Public BackupFilesListReturn As BackupFilesList = Nothing
    Public BackupFilePrepReturn As BackupFilePrepResponse = Nothing
    ''' <summary>
    ''' Replaces any earlier client and starts the receive loop at once. Timeouts of 30 s apply to
    ''' synchronous socket calls such as the Write in StreamMessage, not to the BeginRead issued
    ''' here.
    ''' </summary>
    Public Sub ConnectNow(address As IPAddress, port As Integer)
        Try
            If _Client IsNot Nothing Then _Client.Close()
            _Client = New TcpClient()
            _Client.NoDelay = True
            _Client.ReceiveTimeout = 30000
            _Client.SendTimeout = 30000
            _Client.Connect(address, port)
            _Stream = _Client.GetStream()
            ' Starts the asynchronous receive chain. DoReadDataTunnel re-arms it after each read,
            ' so one call keeps reading until the peer closes or a read fails.
            AwaitData(Me)
            ' Cleared only after a full success, so the next failure is logged again.
            ErrorConnecting = False
        Catch ex As Exception
            If _Client IsNot Nothing Then _Client.Close()
            _Client = Nothing
            If ErrorConnecting = False Then
                ' Connection failed 
                Global_Utils.WriteMon("Error", "Creating connection to MyHS service, there may be a problem with the server or the Internet connection. The connection will be attempted again shortly.")
                ErrorConnecting = True
            End If
        End Try
    End Sub
    ''' <summary>
    ''' Restarts the background upload loop after a connection is set up. An earlier thread is
    ''' aborted first, and any error from Abort is swallowed so the new thread still starts.
    ''' </summary>
    Public Sub ConnectionComplete()
        Try
            If FileUploadThread IsNot Nothing Then
                Try
                    FileUploadThread.Abort()
                Catch ex As Exception
                End Try
            End If
            FileUploadThread = New Thread(AddressOf FileUploadProc)
            FileUploadThread.Start()
        Catch ex As Exception
        End Try
    End Sub
    ''' <summary>
    ''' Sends the REGISTER message as one pipe-delimited UTF-8 string: license ID | address:port |
    ''' server name | plugin list | edition and version | UTC offset hours, then an optional
    ''' settings field. It runs when REGISTER_OK arrives.
    ''' </summary>
    Public Sub RegisterHS()
        Try
            Dim message As New HomeSeerAPI.TunnelMessage
            message.Command = HomeSeerAPI.TunnelCommand.REGISTER
            Dim servername As String = Global_Vars.gWebPageTitle
            Dim serveraddress As String = ""
            Dim ipe As New System.Net.IPHostEntry
            ' Host lookup failures are ignored; the address then stays empty unless the bind
            ' setting below supplies one.
            Try
                ipe = System.Net.Dns.GetHostEntry(System.Net.Dns.GetHostName)
                ' Only the default page title, in any letter case, is swapped for the machine's
                ' host name; a custom title is sent as it is.
                If servername.ToLower = "homeseer web control" Then
                    servername = ipe.HostName
                End If
                serveraddress = Global_Utils.GetIPv4_6(ipe, Net.Sockets.AddressFamily.InterNetwork).ToString
            Catch
            End Try
            Dim tz = TimeZone.CurrentTimeZone
            Dim tspan = tz.GetUtcOffset(Now)

            Dim servers As String = SyvoNia.Global_Utils.GetConfigSetting("HomeSeer", "Settings", "gServerAddressBind", "(No Binding)").Trim()
            If servers.Contains(".") Then
                serveraddress = servers
            End If
            Dim registerdata As String = ""
            registerdata = registerdata & Scheduler.clsRegister.GetLicenseID("hs4").ToString
            registerdata = registerdata & "|" & serveraddress & ":" & gWebSvrPort.ToString
            registerdata = registerdata & "|" & servername
            registerdata = registerdata & "|" & Scheduler.PluginUtil.pluginSetting.GetList
            registerdata = registerdata & "|" & Scheduler.clsRegister.GetHSEditionString() & " Edition " & SyvoNia.Global_Vars.EXEVersion
            ' Only the whole-hour part of the offset is sent. A +05:30 zone gives "5", and -03:30
            ' gives "-3".
            registerdata = registerdata & "|" & tspan.Hours.ToString
            ' The comma-separated settings field is added only when at least one of these options
            ' differs from its default, so a default install sends exactly six fields.
            If Global_Vars.gHideFeaturesBar Or Global_Vars.gDetailedLog Or Global_Vars.gStartPluginsInBackground Or
               Global_Vars.gDisableFindService Or Global_Vars.gDisableWindowsUpdates Or Not gServerAddressBind = "" Or
               Global_Vars.gWebSvrSSLEnabled Then
                registerdata = registerdata & "|gHideFeaturesBar=" & Global_Vars.gHideFeaturesBar.ToString
                registerdata = registerdata & ",gDetailedLog=" & Global_Vars.gDetailedLog.ToString
                registerdata = registerdata & ",gStartPluginsInBackground=" & Global_Vars.gStartPluginsInBackground.ToString
                registerdata = registerdata & ",gDisableFindService=" & Global_Vars.gDisableFindService.ToString
                registerdata = registerdata & ",gDisableWindowsUpdates=" & Global_Vars.gDisableWindowsUpdates.ToString
                registerdata = registerdata & ",gServerAddressBind=" & Global_Vars.gServerAddressBind
                registerdata = registerdata & ",gWebSvrSSLEnabled=" & Global_Vars.gWebSvrSSLEnabled.ToString
            End If
            message.Data = System.Text.Encoding.UTF8.GetBytes(registerdata)
            ' Registration always uses ID 0, which is outside the range used for relay sessions
            ' and JSON requests.
            message.ID = 0
            StreamMessage(message)
        Catch ex As Exception
            Console.WriteLine("Error in RegisterHS: " & ex.Message)
        End Try
    End Sub
    ''' <summary>
    ''' Reads into this instance's _Buffer and passes Me as the async state, so the callback always
    ''' works on this object even though the stream comes from the argument. A BeginRead failure is
    ''' swallowed, and then nothing reads from the tunnel any more.
    ''' </summary>
    Public Function AwaitData(info As ConnectionInfo) As Boolean

        Try
            info._Stream.BeginRead(_Buffer, 0, _Buffer.Length, AddressOf DoReadDataTunnel, Me)
        Catch ex As Exception

        End Try
    End Function
    ''' <summary>
    ''' Reassembles frames from the byte stream. A frame is the bytes FD FE, then a 4-byte length in
    ''' BitConverter order, then that many payload bytes. One read may hold part of a frame, exactly
    ''' one frame, or a frame plus the start of the next, so the loop keeps slicing until it needs
    ''' more data.
    ''' </summary>
    Private Sub DoReadDataTunnel(result As System.IAsyncResult)
        Dim info As ConnectionInfo = result.AsyncState
        Dim length As Integer = 0
        Dim pos As Integer = 0
        Try
            ' During shutdown the callback stops without EndRead or re-arming, which ends the
            ' receive chain.
            If gInShutDown Then Return
            info._LastReadLength = info.Stream.EndRead(result)
            If info._LastReadLength > 0 Then
                Dim newdata() As Byte
                ' Copied out because _Buffer is reused by the next BeginRead, which AwaitData
                ' issues at the end of this callback.
                ReDim newdata(info._LastReadLength - 1)
                Array.Copy(info._Buffer, newdata, info._LastReadLength)
                info.BytesList.Add(newdata)
                ' Each pass rebuilds one contiguous array from every pending chunk, so the header
                ' and payload can be read at fixed offsets even when they arrived in separate
                ' reads.
                Do
                    length = 0
                    For Each b In info.BytesList
                        length = length + b.Length
                    Next
                    Dim entiredata() As Byte
                    ReDim entiredata(length - 1)
                    pos = 0
                    For Each b In info.BytesList
                        Array.Copy(b, 0, entiredata, pos, b.Length)
                        pos = pos + b.Length
                    Next
                    If strlen = 0 Then
                        ' Fewer than 6 bytes cannot hold the header yet. strlen stays 0 and the
                        ' loop exits below to wait for more.
                        If entiredata.Length >= 6 Then
                            If entiredata(0) = 253 AndAlso entiredata(1) = 254 Then
                                strlen = BitConverter.ToInt32(entiredata, 2)
                            Else
                                Console.WriteLine("Should have header, but header is actually: " & entiredata(0).ToString("x2") & "-" & entiredata(1).ToString("x2"))
                            End If
                        End If
                    End If
                    ' Example: strlen 100 needs 106 bytes in all. With exactly 106 the frame is
                    ' handled and the buffer emptied. With 150 the first 106 become a frame, the
                    ' 44 left over are kept, and the loop runs again to look for the next header.
                    If strlen > 0 Then
                        If entiredata.Length = 6 + strlen Then
                            ' have entire frame
                            Try
                                ' Cleared before the handler runs, so even if it throws, the
                                ' frame's bytes do not stay queued.
                                info.BytesList.Clear()
                                Dim newdata2() As Byte
                                ReDim newdata2(strlen - 1)
                                Array.Copy(entiredata, 6, newdata2, 0, strlen)
                                ProcessTunnelData(newdata2, info)
                            Catch ex As Exception
                                Console.WriteLine("Error in DoReadDataTunnel (1): " & ex.Message)
                            End Try
                            ' Reset so the next frame's header is parsed fresh.
                            strlen = 0
                            Exit Do
                        ElseIf entiredata.Length > 6 + strlen Then
                            Try
                                Dim newdata2() As Byte
                                ReDim newdata2(strlen - 1)
                                Array.Copy(entiredata, 6, newdata2, 0, strlen)
                                Dim remainingdata() As Byte
                                ReDim remainingdata(entiredata.Length - (6 + strlen) - 1)
                                Array.Copy(entiredata, 6 + strlen, remainingdata, 0, entiredata.Length - (6 + strlen))
                                info.BytesList.Clear()
                                ' The leftover bytes become the only pending chunk. They start at
                                ' the next frame's header, which the next pass of the loop reads.
                                info.BytesList.Add(remainingdata)
                                ProcessTunnelData(newdata2, info)
                            Catch ex As Exception
                                Console.WriteLine("Error in DoReadDataTunnel (2): " & ex.Message)
                            End Try
                            ' No Exit Do here: the loop goes on, because the leftover bytes may
                            ' already hold one or more whole frames.
                            strlen = 0
                        Else
                            ' more data needed
                            Exit Do
                        End If
                    Else
                        Exit Do
                    End If
                Loop
                ' Re-armed only after every complete frame in the buffer has been handled, so
                ' frames are processed in arrival order, one callback at a time.
                info.AwaitData(info)
            Else
                Try
                    ' A zero-length read means the peer closed the connection. The client is
                    ' closed and no new read is started.
                    info.Client.Close()
                Catch ex As Exception
                End Try
            End If
        Catch ex As Exception
            Console.WriteLine("Error in DoReadDataTunnel: " & ex.Message)
        End Try
    End Sub
    ''' <summary>
    ''' Wire shape of an upload chunk in both directions. Newtonsoft writes Data as a base64 string.
    ''' chunk is 0 for a file sent in one piece, counts up from 1 for pieces, and is -1 on the last
    ''' piece.
    ''' </summary>
    Private Class file_upload
        Public FileName As String = ""
        Public md5sum As String = ""
        Public chunk As Integer
        Public Status As file_status
        Public Data As Byte()
    End Class
    ' The tunnel's frames hold a TunnelMessage and its TunnelCommand only; no other type is built from them.
    Private Class TunnelMessageBinder
        Inherits System.Runtime.Serialization.SerializationBinder
        ''' <summary>
        ''' Types are matched on full type name only; the assembly name is not checked. Any other
        ''' name, including types nested inside the message's fields, throws, and ProcessTunnelData
        ''' then closes the connection.
        ''' </summary>
        Public Overrides Function BindToType(assemblyName As String, typeName As String) As Type
            If typeName = GetType(HomeSeerAPI.TunnelMessage).FullName Then Return GetType(HomeSeerAPI.TunnelMessage)
            If typeName = GetType(HomeSeerAPI.TunnelCommand).FullName Then Return GetType(HomeSeerAPI.TunnelCommand)
            Throw New System.Runtime.Serialization.SerializationException("Not a tunnel message type: " & typeName)
        End Function
    End Class
    Public Enum file_status
        NO_STATUS = 0
        OK = 1
        CHECKSUM_ERROR = 2
    End Enum
    ''' <summary>
    ''' Decodes one frame payload, decrypts its Data, and handles it by command. Any exception that
    ''' reaches the outer handler closes the tunnel client, so one bad frame drops the whole
    ''' connection.
    ''' </summary>
    Public Sub ProcessTunnelData(bytes As Byte(), info As ConnectionInfo)
        Dim message As New HomeSeerAPI.TunnelMessage

        Try
            Dim mstr As New MemoryStream(bytes)
            mstr.Position = 0
            Dim binform As New System.Runtime.Serialization.Formatters.Binary.BinaryFormatter
            binform.Binder = New TunnelMessageBinder
            message = binform.Deserialize(mstr)
            ' A protocol version other than 1 closes the connection before any command is handled.
            If message.version <> 1 Then
                Global_Utils.WriteMon("Error", "This version of HomeSeer is not compatible with the current version of MyHS, cannot connect. " &
                                      "Expected version 1, got version " & message.version.ToString)
                _Client.Close()
                Return
            End If
            If message IsNot Nothing Then
                If message.Data IsNot Nothing Then
                    Try
                        ' Data is decrypted only when present. Commands such as keep-alives carry
                        ' none and skip this step. A decrypt failure drops just this message and
                        ' leaves LastReadTime as it was.
                        Dim a As New AES("<tunnel-key>")
                        message.Data = a.DecryptToBytes(message.Data)
                    Catch ex As Exception
                        Console.WriteLine("Error decrypting tunnel data: " & ex.Message)
                        Return
                    End Try
                End If
                LastReadTime = Date.Now
                Select Case message.Command
                    ' Replies are matched to the waiting request method by the "request" name
                    ' inside the envelope; the message ID is not used. Each case fills one result
                    ' field, and the inner response_json is deserialized as a second step.
                    Case HomeSeerAPI.TunnelCommand.SV_JSON_RESPONSE
                        Try
                            Dim json As String = System.Text.Encoding.UTF8.GetString(message.Data)
                            Dim ssettings As New JsonSerializerSettings
                            ssettings.TypeNameHandling = TypeNameHandling.Auto
                            Dim response As jsonresponse = JsonConvert.DeserializeObject(Of jsonresponse)(json, ssettings)

                            Select Case response.request
                                Case "subscriptionrequest"
                                    json = response.response_json
                                    SubscriptionReturn = JsonConvert.DeserializeObject(Of SubscriptionInfo)(json, ssettings)
                                Case "backupfileslistrequest"
                                    json = response.response_json
                                    BackupFilesListReturn = JsonConvert.DeserializeObject(Of BackupFilesList)(json, ssettings)
                                Case "backupfilepreprequest"
                                    json = response.response_json
                                    BackupFilePrepReturn = JsonConvert.DeserializeObject(Of BackupFilePrepResponse)(json, ssettings)
                            End Select

                        Catch ex As Exception
                            Global_Utils.WriteMon(HomeSeer.PluginSdk.Logging.ELogType.Error, "HomeSeer", "Error handling JSON response from MyHS: " & ex.Message)
                        End Try
                    ' LastChunkAck is set before LastChunkStatus. FileUpload waits for the status
                    ' to leave NO_STATUS and then reads the ack, so this order makes the ack
                    ' visible first.
                    Case HomeSeerAPI.TunnelCommand.SV_FILE_UPLOAD_RESPONSE
                        Try
                            Dim json As String = System.Text.Encoding.UTF8.GetString(message.Data)
                            Dim ssettings As New JsonSerializerSettings
                            ssettings.TypeNameHandling = TypeNameHandling.Auto
                            Dim msg As file_upload = JsonConvert.DeserializeObject(Of file_upload)(json, ssettings)
                            LastChunkAck = msg.chunk
                            LastChunkStatus = msg.Status
                            Console.WriteLine("File saved ok: " & json)
                        Catch ex As Exception
                        End Try
                    ' Keep-alives need no handling beyond the LastReadTime refresh above.
                    Case HomeSeerAPI.TunnelCommand.CS_KEEP_ALIVE

                    Case HomeSeerAPI.TunnelCommand.SERVER_KEEPALIVE

                    ' The REGISTER_OK reply triggers the REGISTER message. RegisteredLicenseOK
                    ' then lets FileUploadProc start uploading.
                    Case HomeSeerAPI.TunnelCommand.REGISTER_OK
                        RegisterHS()
                        Global_Utils.WriteMon("Info", "System connected to MyHS Service successfully with license ID " & Scheduler.clsRegister.GetLicenseID("hs4").ToString & ".")
                        info.WaitingForAck = False
                        RegisteredLicenseOK = True

                    ' Data is "user:password". The user is the text before the first colon and the
                    ' password is everything after it, so "bob:a:b" gives user "bob" and password
                    ' "a:b". Text with no colon is ignored.
                    Case HomeSeerAPI.TunnelCommand.EXTERNAL_LOGIN
                        ' see if the user name exists in HomeSeer and add it if not
                        Dim luser As String = ""
                        Dim lpassword As String = ""
                        Dim s = System.Text.Encoding.UTF8.GetString(message.Data)
                        If s IsNot Nothing Then
                            If s.Contains(":") Then
                                luser = s.Split(":")(0)
                                lpassword = s.Split(New Char() {":"c}, 2)(1)
                                ' A missing user is created with normal rights only when
                                ' auto-creation is on. Otherwise the request is only logged as a
                                ' warning.
                                If gMyHSAutoCreateHSTouchUsers Then
                                    If Global_Utils.CheckUserExists(luser, lpassword) = False Then
                                        Dim newuser As New Scheduler.Users
                                        newuser.username = luser.Trim
                                        newuser.password = lpassword.Trim
                                        newuser.Rights = USER_RIGHTS_NORMAL
                                        Global_Utils.WriteMon("Info", "The user " & luser & ", was added to the system due to a login from HSTouch through MyHS. " &
                                                              "This feature may be disabled in setup.")
                                        Global_Utils.AddUser(newuser)
                                    End If
                                Else
                                    Global_Utils.WriteMon("Warning", "A request to create the HSTouch user " & luser & " was denied due to the auto creation of HSTouch users being disabled in setup.")
                                End If
                            End If
                        End If
                    ' The local socket is closed first, then the entry is removed, so DoReadData
                    ' sees a closed client and stops re-arming.
                    Case HomeSeerAPI.TunnelCommand.CS_END_HSTOUCH_CONNECTION
                        Try
                            If _HSTouchServerClients.ContainsKey(message.ID) Then
                                Dim w As WebServerConnectionInfo = _HSTouchServerClients(message.ID)
                                If w IsNot Nothing Then
                                    w.Client.Close()
                                    Try
                                        Dim x As WebServerConnectionInfo = Nothing
                                        _HSTouchServerClients.TryRemove(message.ID, x)
                                    Catch ex As Exception
                                    End Try
                                End If
                            End If
                        Catch ex As Exception
                        End Try
                    ' Opens a fresh local socket to port 10200 for this session ID and starts
                    ' DoReadData on it. From then on, bytes from that socket flow back through the
                    ' tunnel under the same ID.
                    Case HomeSeerAPI.TunnelCommand.CS_CONNECT_HSTOUCH
                        id = message.ID
                        Try
                            Dim c As New WebServerConnectionInfo
                            c.Client = New TcpClient(Global_Vars2.gHostIP, 10200)
                            c.Client.ReceiveTimeout = 120000
                            c.Client.SendTimeout = 60000
                            c.Client.NoDelay = True
                            Dim s As NetworkStream = c.Client.GetStream()
                            c.Stream = s
                            c.id = message.ID
                            c.info = Me
                            c.IsHSTouch = True
                            _HSTouchServerClients.TryAdd(message.ID, c)
                            s.BeginRead(c.Buffer, 0, c.Buffer.Length, AddressOf DoReadData, c)
                        Catch ex As Exception
                            Dim msg As New HomeSeerAPI.TunnelMessage
                            msg.Command = HomeSeerAPI.TunnelCommand.SV_ERROR
                            msg.Data = System.Text.Encoding.UTF8.GetBytes("Error connecting to HSTouch Server, is HSTouch enabled in HomeSeer?")
                            msg.ID = message.ID
                            StreamMessage(msg)
                        End Try
                    Case HomeSeerAPI.TunnelCommand.CS_HSTOUCH_DATA
                        Try
                            ' The indexer throws for an unknown ID, and that is reported back as
                            ' SV_ERROR like a failed connect.
                            Dim c As WebServerConnectionInfo = _HSTouchServerClients(message.ID)
                            If c IsNot Nothing Then
                                If c.Client IsNot Nothing Then
                                    Dim s As NetworkStream = c.Client.GetStream()
                                    ' Writes use the session's own StreamLock so they cannot
                                    ' interleave with other writes to the same local socket.
                                    SyncLock (c.StreamLock)
                                        s.Write(message.Data, 0, message.Data.Length)
                                    End SyncLock
                                End If
                            End If
                        Catch ex As Exception
                            Dim msg As New HomeSeerAPI.TunnelMessage
                            msg.Command = HomeSeerAPI.TunnelCommand.SV_ERROR
                            msg.Data = System.Text.Encoding.UTF8.GetBytes("Error connecting to HSTouch Server, is HSTouch enabled in HomeSeer?")
                            msg.ID = message.ID
                            StreamMessage(msg)
                        End Try

                    Case HomeSeerAPI.TunnelCommand.CS_END_HS_CONNECTION
                        Try
                            If _HSWebServerClients.ContainsKey(message.ID) Then
                                Dim w As WebServerConnectionInfo = _HSWebServerClients(message.ID)
                                If w IsNot Nothing Then
                                    w.Client.Close()
                                    Try
                                        Dim x As WebServerConnectionInfo = Nothing
                                        _HSWebServerClients.TryRemove(message.ID, x)
                                    Catch ex As Exception
                                    End Try
                                End If
                            End If
                        Catch ex As Exception
                        End Try
                    ' Unlike the socket-based sessions, no local connection is opened here. The
                    ' entry only records the ID in state.MYHSClientID, and CS_HS_DATA later passes
                    ' request text to the in-process web server with that state.
                    Case HomeSeerAPI.TunnelCommand.CS_CONNECT_HS
                        id = message.ID
                        Try
                            Dim c As New WebServerConnectionInfo
                            c.id = message.ID
                            c.state.MYHSClientID = message.ID
                            c.info = Me
                            If message.Data IsNot Nothing Then
                                Try
                                    Dim s = System.Text.Encoding.Default.GetString(message.Data)
                                    Dim luser As String = s.Split(":")(0)
                                    Dim lpassword As String = s.Split(":")(1)
                                    If Global_Utils.CheckUser(luser, lpassword) Then
                                    End If
                                Catch ex As Exception
                                End Try
                            End If
                            _HSWebServerClients.TryAdd(message.ID, c)
                        Catch ex As Exception
                            Console.WriteLine("Error connecting to HS Web Server:" & ex.Message)
                        End Try
                    ' Each payload is raw HTTP request text for session message.ID. Before it goes
                    ' to the web server, a registertriggerurl request is spotted so its device can
                    ' be flagged for DeviceChange.
                    Case HomeSeerAPI.TunnelCommand.CS_HS_DATA

                        Dim holdstring = System.Text.Encoding.UTF8.GetString(message.Data)
                        If holdstring.Contains("registertriggerurl") Then
                            Try
                                ' The first element is the request line. The path sits between its
                                ' first and second spaces: "GET
                                ' /JSON?request=registertriggerurl&devref=12 HTTP/1.1" becomes
                                ' "/JSON?request=registertriggerurl&devref=12", and
                                ' ParseQueryString then yields devref "12".
                                Dim parts() = holdstring.Split(ControlChars.CrLf)
                                holdstring = parts(0)
                                holdstring = holdstring.Substring(holdstring.IndexOf(" ")).Trim
                                holdstring = holdstring.Substring(0, holdstring.IndexOf(" "))
                                Dim urlparts As System.Collections.Specialized.NameValueCollection =
                                    System.Web.HttpUtility.ParseQueryString(holdstring)
                                If urlparts("devref") IsNot Nothing Then
                                    Dim dvref = urlparts("devref")
                                    Try
                                        Dim dv = Scheduler.Global_Utils.GetDeviceByRef(dvref)
                                        If dv IsNot Nothing Then
                                            ' This flag is what DeviceChange checks before it
                                            ' pushes value changes for the device through the
                                            ' tunnel.
                                            dv.dvMISC_Set(HomeSeerAPI.Enums.dvMISC.SHOW_URL_EVENTS)
                                            If (Scheduler.Global_Vars2.gDebug And 2048) = 2048 Then
                                                Global_Utils.WriteMon("JSON", "A URL callback has been registered through MyHS, dvref: " & dvref.ToString)
                                            End If
                                        Else
                                        End If
                                    Catch ex As Exception
                                    End Try
                                End If
                            Catch ex As Exception
                            End Try
                        End If

                        Try
                            ' Parsing is handed to the thread pool so a slow web request does not
                            ' hold up the tunnel read callback, which re-arms only after this
                            ' handler returns.
                            Dim c As WebServerConnectionInfo = _HSWebServerClients(message.ID)
                            If c IsNot Nothing Then
                                Dim s As String = Global_Utils.ByteArrayToString(message.Data, message.Data.Length)
                                ' bytesRead and content are set on the shared session object
                                ' before queueing, and ServerRead reads them from there.
                                c.state.bytesRead = message.Data.Length
                                c.content = s
                                fDEBUG_THREADPOOL("In MyHS Connection tunnel data launchning thread to process web data")
                                ThreadPool.QueueUserWorkItem(AddressOf ServerRead, c)
                            End If
                        Catch ex As Exception
                            Console.WriteLine("Error in Tunnel Command Data: " & ex.Message)
                        End Try
                    Case Else
                        Console.WriteLine("Unknown tunnel command: " & message.Command.ToString)
                End Select
            End If
        Catch ex As Exception
            Console.WriteLine("Error deserializing data:" & ex.Message)
            Try
                _Client.Close()
            Catch
            End Try
        End Try
    End Sub
    ''' <summary>
    ''' Thread-pool entry point. It unpacks the session's stored request text and state for the web
    ''' server.
    ''' </summary>
    Private Sub ServerRead(wsinfo As WebServerConnectionInfo)
        Global_Vars.gWebServer.ServerRead(wsinfo.content, wsinfo.state)
    End Sub
    ''' <summary>
    ''' Setting ErrorConnecting first stops FileUploadProc from starting new work. Clearing
    ''' RegisteredLicenseOK means uploads wait for a new REGISTER_OK after reconnecting.
    ''' </summary>
    Public Sub Close()
        Try
            ErrorConnecting = True
            RegisteredLicenseOK = False
            If FileUploadThread IsNot Nothing Then
                Try
                    FileUploadThread.Abort()
                Catch ex As Exception
                End Try
            End If
            If _Client IsNot Nothing Then _Client.Close()
            _Client = Nothing
            _Stream = Nothing
        Catch ex As Exception
        End Try
    End Sub
    ''' <summary>
    ''' Encrypts Data in place, serializes the message, and writes one frame: FD FE, a 4-byte
    ''' length, then the body. A 300-byte body goes out as 306 bytes. The whole step runs under
    ''' _StreamLock, and any failure closes the connection.
    ''' </summary>
    Public Sub StreamMessage(message As HomeSeerAPI.TunnelMessage)
        Dim bytes As Byte()

        SyncLock (_StreamLock)
            Try
                If message.Data IsNot Nothing Then
                    Dim a As New AES("<tunnel-key>")
                    Try
                        ' message.Data is overwritten with the ciphertext, so a caller that reuses
                        ' a message object must assign fresh plaintext before each send, as
                        ' FileUpload does.
                        message.Data = a.Encrypt(message.Data)
                    Catch ex As Exception
                        Console.WriteLine("Error encrypting tunnel data: " & ex.Message)
                    End Try
                End If

                Dim mstr As New MemoryStream
                Dim binform As New System.Runtime.Serialization.Formatters.Binary.BinaryFormatter
                binform.Serialize(mstr, message)

                bytes = mstr.ToArray
                Dim header() As Byte
                ReDim header(1)
                header(0) = 253
                header(1) = 254

                ' With no stream, after Close or before a connect, the frame is built but nothing
                ' is written.
                If _Stream IsNot Nothing Then
                    Dim msg2 As New MemoryStream
                    msg2.Write(header, 0, 2)
                    Dim len = BitConverter.GetBytes(bytes.Length)
                    msg2.Write(len, 0, 4)
                    msg2.Write(bytes, 0, bytes.Length)
                    ' Header, length and body are joined into one buffer and written with a single
                    ' call.
                    Dim bytes2() = msg2.ToArray
                    _Stream.Write(bytes2, 0, bytes2.Length)
                End If

            Catch ex As Exception
                Global_Utils.WriteMon("Warning", "Error serializing myhs data: " & ex.Message)
                ' Close does not take _StreamLock, so calling it here while holding the lock
                ' cannot deadlock.
                Close()
            End Try
        End SyncLock

    End Sub
    ''' <summary>
    ''' Queues a change only when the new value matches one of the device's value/graphic pairs: a
    ''' Range pair matches inclusively, so 1–99 accepts both 1 and 99, and other pairs need an exact
    ''' value. A match without a ControlUse is dropped. The first matching pair wins.
    ''' </summary>
    Private Sub QueueDeviceChange(ByRef dv As Scheduler.Classes.DeviceClass, ByVal newval As Double, ByVal oldval As Double)
        Try
            ' queue device change
            SyncLock (device_change_lock)
                Dim cu As HomeSeerAPI.ePairControlUse = HomeSeerAPI.ePairControlUse.Not_Specified
                For Each p In dv.VSPairs.GetAllPairs
                    If p.PairType = HomeSeerAPI.VSVGPairs.VSVGPairType.Range Then
                        If newval >= p.RangeStart And newval <= p.RangeEnd Then
                            cu = p.ControlUse
                            Exit For
                        End If
                    Else
                        If p.Value = newval Then
                            cu = p.ControlUse
                            Exit For
                        End If
                    End If
                Next
                If cu = HomeSeerAPI.ePairControlUse.Not_Specified Then Return
                Dim dcitem As New DeviceChangeListItem
                dcitem.ref = dv.HSRef
                dcitem.OldValue = oldval
                dcitem.NewValue = newval
                dcitem.ChangeTime = Now
                DC.Devices.Add(dcitem)
                ' The batching thread starts lazily on the first queued change and is never
                ' started twice, because the check and the start both run under
                ' device_change_lock.
                If DeviceChangeQueueTH Is Nothing Then
                    DeviceChangeQueueTH = New Thread(AddressOf DeviceChangeQueueProc)
                    DeviceChangeQueueTH.Name = "Device Change Thread"
                    DeviceChangeQueueTH.Start()
                End If
            End SyncLock

        Catch ex As Exception
            Console.WriteLine("Error in QueueDeviceChange: " & ex.Message)
        End Try
    End Sub
    Public Class DeviceChangeListItem
        Public ref As Integer
        Public OldValue As Double
        Public NewValue As Double
        Public ChangeTime As DateTime
        Public ControlUse As HomeSeerAPI.ePairControlUse = HomeSeerAPI.ePairControlUse.Not_Specified
    End Class

    ''' <summary>
    ''' Root object serialized by DeviceChangeQueueProc. Name and Version go out with every batch as
    ''' fixed values.
    ''' </summary>
    Public Class DeviceChangeList
        Public Name As String = "HomeSeer Device Change List"
        Public Version As String = "1.0"
        Property Devices As New List(Of DeviceChangeListItem)
    End Class

    ''' <summary>
    ''' Shared by QueueDeviceChange and DeviceChangeQueueProc; both touch Devices only while holding
    ''' device_change_lock.
    ''' </summary>
    Dim DC As New DeviceChangeList
    Dim device_change_lock As New Object
    Dim DeviceChangeQueueTH As Thread

    ''' <summary>
    ''' Every 15 seconds, takes the queued changes and clears the list under the lock. Changes that
    ''' arrive during a sleep wait for the next cycle, so a batch holds up to 15 s of changes.
    ''' </summary>
    Private Sub DeviceChangeQueueProc()
        Dim settings2 As New JsonSerializerSettings()
        ' Dates are written in the \/Date(ms)\/ form rather than ISO 8601.
        settings2.DateFormatHandling = DateFormatHandling.MicrosoftDateFormat
        Dim jstring As String = ""
        Do
            Thread.Sleep(15000)
            Try
                SyncLock (device_change_lock)
                    If DC.Devices.Count > 0 Then
                        jstring = JsonConvert.SerializeObject(DC, settings2)
                        DC.Devices.Clear()
                    End If
                End SyncLock
                If jstring <> "" Then
                    Dim message As New HomeSeerAPI.TunnelMessage
                    message.Command = HomeSeerAPI.TunnelCommand.SV_DEVICE_LIST
                    message.Data = System.Text.Encoding.UTF8.GetBytes(jstring)
                End If
            Catch ex As Exception
                Console.WriteLine("Error in DeviceChangeQueueTH: " & ex.Message)
            End Try
        Loop
    End Sub

    ''' <summary>
    ''' Pushes one change at once, only for devices flagged SHOW_URL_EVENTS by a registertriggerurl
    ''' request. The payload is "ref,new,old", so device 12 going from 0 to 100 sends "12,100,0".
    ''' </summary>
    Public Sub DeviceChange(ByRef dv As Scheduler.Classes.DeviceClass, ByVal newval As Double, ByVal oldval As Double)
        If dv.dvMISC_Check(HomeSeerAPI.Enums.dvMISC.SHOW_URL_EVENTS) = False Then Return
        Dim message As New HomeSeerAPI.TunnelMessage
        message.Command = HomeSeerAPI.TunnelCommand.SV_DEVICE_LIST
        message.Data = System.Text.Encoding.UTF8.GetBytes(dv.HSRef.ToString & "," & newval.ToString & "," & oldval.ToString)
        If (gDebug And 2048) = 2048 Then
            Global_Utils.WriteMon("DEBUG JSON", "Sending device change notification to MyHS for device: " & dv.HSRef.ToString & "," & newval.ToString & "," & oldval.ToString)
        End If
        Try
            StreamMessage(message)
        Catch ex As Exception
            Console.WriteLine("Error reporting DeviceChange to tunnel, StreamMessage: " & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Files larger than this are sent in numbered pieces of this size, with each piece
    ''' acknowledged before the next one is read.
    ''' </summary>
    Private Const CHUNK_SIZE As Integer = 100000

    ''' <summary>
    ''' Sends a file and blocks until each piece is acknowledged, waiting up to 10 s per piece. It
    ''' returns False on a timeout, a checksum error, or an ack for another chunk. The local file is
    ''' deleted only after full success.
    ''' </summary>
    Public Function FileUpload(fname As String, md5sum As String) As Boolean

        Try
            Dim stimer As New Stopwatch
            stimer.Start()
            Console.WriteLine("Start uploading file " & fname)
            Dim message As New HomeSeerAPI.TunnelMessage
            message.Command = HomeSeerAPI.TunnelCommand.SV_FILE_UPLOAD
            Dim settings2 As New JsonSerializerSettings()
            Dim up_file As New file_upload
            up_file.FileName = IO.Path.GetFileName(fname)
            ' The checksum is computed here from the file on disk.
            up_file.md5sum = Global_Utils.MD5Gen(fname)
            Dim finfo As New FileInfo(fname)
            Dim orig_length As Long = finfo.Length
            If orig_length > CHUNK_SIZE Then
                ' file is larger than one chunk
                up_file.chunk = 1
                Dim total_sent As Long = 0
                Dim data(CHUNK_SIZE - 1) As Byte
                Using fs As New FileStream(fname, FileMode.Open)
                    Dim l As Integer = 0
                    Do
                        l = fs.Read(data, 0, CHUNK_SIZE)
                        total_sent += l
                        ' Example with 250000 bytes: pieces 1 and 2 carry 100000 each, and the
                        ' third read gets 50000, so it is sent as chunk -1 trimmed to 50000. With
                        ' exactly 200000 bytes, total_sent reaches the length on piece 2, so that
                        ' piece becomes -1 and the loop ends.
                        If l < CHUNK_SIZE Or l = 0 Or total_sent = orig_length Then
                            up_file.chunk = -1
                            ReDim Preserve data(l - 1)
                        End If
                        ' send data now
                        up_file.Data = data
                        Dim json As String = JsonConvert.SerializeObject(up_file, settings2)
                        message.Data = System.Text.Encoding.UTF8.GetBytes(json)
                        ' Both reply fields are reset before sending, so a late reply to an
                        ' earlier piece cannot be mistaken for this one.
                        LastChunkAck = -1000
                        LastChunkStatus = file_status.NO_STATUS
                        StreamMessage(message)
                        Dim swtimer As New Stopwatch
                        swtimer.Start()
                        Do
                            If swtimer.ElapsedMilliseconds > 10000 Then
                                Console.WriteLine("Error, no ACK for file upload after waiting 10 seconds")
                                Return False
                            End If
                            Thread.Sleep(50)
                            ' Keep waiting until a status arrives. The ack is only compared after
                            ' the status is set, which the response handler does after it sets the
                            ' ack.
                            If LastChunkStatus = file_status.NO_STATUS Then Continue Do
                            If LastChunkStatus = file_status.CHECKSUM_ERROR Then
                                Console.WriteLine("Error uploading data chunk to myhs, checksum error, aborting")
                                Return False
                            End If
                            If LastChunkAck = up_file.chunk Then Exit Do
                            ' Any ack other than the sentinel or the expected chunk means the
                            ' service answered for a different piece, and the upload stops.
                            If LastChunkAck <> -1000 Then
                                Return False
                            End If
                        Loop
                        ' After a -1 piece this makes chunk 0, but the Until test ends the loop
                        ' first, so no further piece is sent.
                        up_file.chunk += 1
                    Loop Until total_sent = orig_length
                End Using
            Else
                ' A file that fits in one chunk goes out as chunk 0, and the wait checks only the
                ' ack number, not the status.
                up_file.chunk = 0
                up_file.Data = IO.File.ReadAllBytes(fname)
                Dim json As String = JsonConvert.SerializeObject(up_file, settings2)
                message.Data = System.Text.Encoding.UTF8.GetBytes(json)
                LastChunkAck = -1000
                StreamMessage(message)
                Dim swtimer As New Stopwatch
                swtimer.Start()
                Do
                    If swtimer.ElapsedMilliseconds > 10000 Then
                        Console.WriteLine("Error, no ACK for file upload after waiting 10 seconds")
                        Return False
                    End If
                    Thread.Sleep(100)
                    If LastChunkAck = up_file.chunk Then Exit Do
                    If LastChunkAck <> -1000 Then
                        Return False
                    End If
                Loop
            End If
            Try
                ' The local copy is removed once uploaded, so FileUploadProc does not find and
                ' send it again.
                File.Delete(fname)
            Catch
            End Try
            stimer.Stop()
            Console.WriteLine("Done uploading file " & fname & " Time: " & stimer.ElapsedMilliseconds & " MS")
            Return True
        Catch ex As Exception
            Console.WriteLine("Error uploading files to MyHS: " & ex.Message)
        End Try
        Return False
    End Function

    Public BackupUploadStatus As String = ""
    Private Sub FileUploadProc()
        Console.WriteLine("File upload thread started")
        Do
            Thread.Sleep(30000)
            ' A license ID of 0 means not registered, and the cycle is skipped.
            If Scheduler.clsRegister.GetLicenseID("hs4") = 0 Then
            ElseIf RegisteredLicenseOK And Not ErrorConnecting Then
                Dim pend As IEnumerable(Of String)
                Try
                    pend = IO.Directory.EnumerateFiles(Scheduler.Global_Utils.FixPath(Scheduler.Global_Vars2.gExePath & "\html\uploads\"), "*.json")
                    If pend.Count > 0 Then
                        BackupUploadStatus = "Syncing with Cloud"
                        For Each jsonname In pend
                            ' upload json
                            Try
                                Dim j = IO.File.ReadAllText(jsonname)
                                Dim ssettings As New JsonSerializerSettings
                                ssettings.TypeNameHandling = TypeNameHandling.Auto
                                Dim fdesc As Scheduler.VELBEVAN.FoscamFinder.FileDesc = JsonConvert.DeserializeObject(Of Scheduler.VELBEVAN.FoscamFinder.FileDesc)(j, ssettings)
                                Dim fname As String = Scheduler.Global_Utils.FixPath(Scheduler.Global_Vars2.gExePath & "\html\uploads\" & fdesc.Filename)
                                If IO.File.Exists(fname) Then
                                    If SyvoNia.Global_Vars2.PluginDebug Then Global_Utils.WriteMon(HomeSeer.PluginSdk.Logging.ELogType.Info, "HomeSeer", "Uploading file to MyHS: " & fname)
                                    ' The data file goes first and its descriptor second, with one
                                    ' retry for the descriptor. If the data upload fails, both
                                    ' files stay for the next cycle.
                                    If FileUpload(fname, fdesc.md5sum) = True Then
                                        If FileUpload(jsonname, fdesc.md5sum) = False Then
                                            FileUpload(jsonname, fdesc.md5sum)
                                        End If
                                    End If
                                End If
                            Catch ex As Exception
                                Global_Utils.WriteMon(HomeSeer.PluginSdk.Logging.ELogType.Error, "HomeSeer", "Unable to process json file for upload to myhs: " & ex.Message)
                            End Try
                        Next
                        ' Set after the pass whether or not every upload succeeded, since
                        ' single-file failures are only logged.
                        BackupUploadStatus = "Cloud Sync Complete"
                    End If
                Catch ex As Exception
                    Console.WriteLine("Error enumerating files for MyHS upload: " & ex.Message)
                End Try
            End If
        Loop Until gInShutDown
    End Sub

    ''' <summary>
    ''' Used as the result when a request gets no reply in time, so callers keep the last known
    ''' subscription rather than getting Nothing after a brief outage.
    ''' </summary>
    Private LastGoodSubscriptionReturn As SubscriptionInfo = Nothing

    ''' <summary>
    ''' Sends a subscription request and, when wait is True, polls for up to 15 s. With wait False
    ''' the reply has almost surely not arrived by the check below, so SubscriptionReturn is set to
    ''' the last good value, and the reply overwrites it later when it comes in.
    ''' </summary>
    Public Sub SubscriptionRequest(wait As Boolean)
        Try
            SubscriptionReturn = Nothing
            Dim message As New HomeSeerAPI.TunnelMessage
            message.Command = HomeSeerAPI.TunnelCommand.SV_JSON_REQUEST
            ' IDs count up from 7000, so the first request uses 7001. Replies are matched by
            ' request name, not by this ID.
            JSONRequestID += 1
            message.ID = JSONRequestID
            Dim settings As New JsonSerializerSettings
            Dim req As New jsonrequest
            req.request = "subscriptionrequest"
            Dim data As String = JsonConvert.SerializeObject(req, settings)
            message.Data = System.Text.Encoding.UTF8.GetBytes(data)

            StreamMessage(message)

            If wait Then
                Dim timer As New Stopwatch
                timer.Start()
                Do
                    Thread.Sleep(100)
                Loop While SubscriptionReturn Is Nothing And timer.ElapsedMilliseconds < 15000
            End If
            If SubscriptionReturn Is Nothing Then
                SubscriptionReturn = LastGoodSubscriptionReturn
            Else
                LastGoodSubscriptionReturn = SubscriptionReturn
            End If

        Catch ex As Exception
            Global_Utils.WriteMon(HomeSeer.PluginSdk.Logging.ELogType.Error, "HomeSeer", "Error retrieving subscription request(2): " & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Filled from the service's JSON by field name. Members whose names do not match the JSON keep
    ''' their defaults.
    ''' </summary>
    Public Class SubscriptionInfo
        Public sbs_id As Integer
        Public LoginID As Integer
        Public sbtID As String = ""
        Public Name As String = ""
        Public Systems As Integer
        Public Users As Integer
        Public Cameras As Integer
        Public TimeSpan As Integer
        Public CanManage As Integer
        Public CanFilter As Integer
        Public StoreageSize As Integer
        Public Bandwidth As Integer

        Public BackupInterval As eBackupInterval
        Public CostPer As String = ""

        Public CostInterval As eCostInterval

        Public Enabled As Integer
        Public DateSubscribed As String = ""
        Public DateRenewed As String = ""
        Public TunnelServer As String = ""
        Public BackupIntervalValue As Integer
        Public BackupIntervalTime As String = ""
    End Class

    ''' <summary>
    ''' Values must match the numbers the service sends for these fields.
    ''' </summary>
    Public Enum eBackupInterval
        NoBackup = 0
        Monthly = 1
        Weekly = 2
        Daily = 3
    End Enum
    Public Enum eCostInterval
        Monthly = 0
        Yearly = 1
    End Enum

    ''' <summary>
    ''' Request envelope. request names the operation, and request_json carries any arguments as a
    ''' nested JSON string.
    ''' </summary>
    Private Class jsonrequest
        Public request As String = ""
        Public request_json As String = ""
    End Class

    ''' <summary>
    ''' Reply envelope; response_json is deserialized again into the type that matches request.
    ''' </summary>
    Private Class jsonresponse
        Public request As String = ""
        Public response_json As String = ""
    End Class

    ''' <summary>
    ''' files is not initialized, so the empty list BackupFilesListRequest returns on timeout or
    ''' error has files set to Nothing. Callers must check it.
    ''' </summary>
    Public Class BackupFilesList
        Public files As List(Of BackupFilesListItem)
    End Class

    Public Class BackupFilesListItem
        Public filename As String
        Public filedate As DateTime
    End Class

    Public Class json_request_prep_file
        Public filename As String = ""
    End Class

    Public Class BackupFilePrepResponse
        Public response As eBackupFilePrepResponse
    End Class

    Public Enum eBackupFilePrepResponse
        OK = 1
        FILE_NOT_FOUND = 2
        OTHER_ERROR = 3
    End Enum

    Private JSONRequestID As Integer = 7000
    ''' <summary>
    ''' Blocks for up to 10 s. It returns the received list, or a new BackupFilesList with files set
    ''' to Nothing when no reply arrives or the send fails.
    ''' </summary>
    Public Function BackupFilesListRequest() As BackupFilesList
        Try
            BackupFilesListReturn = Nothing
            Dim message As New HomeSeerAPI.TunnelMessage
            message.Command = HomeSeerAPI.TunnelCommand.SV_JSON_REQUEST
            JSONRequestID += 1
            message.ID = JSONRequestID
            Dim settings As New JsonSerializerSettings
            Dim req As New jsonrequest
            req.request = "backupfileslistrequest"
            Dim data As String = JsonConvert.SerializeObject(req, settings)
            message.Data = System.Text.Encoding.UTF8.GetBytes(data)
            StreamMessage(message)
            Dim timer As New Stopwatch
            timer.Start()
            Do
                Thread.Sleep(100)
            Loop While BackupFilesListReturn Is Nothing And timer.ElapsedMilliseconds < 10000
            If BackupFilesListReturn IsNot Nothing Then
                Return BackupFilesListReturn
            End If
        Catch ex As Exception
            Global_Utils.WriteMon(HomeSeer.PluginSdk.Logging.ELogType.Error, "HomeSeer", "Error retrieving backup files list request(2): " & ex.Message)
        End Try
        Return New BackupFilesList
    End Function
    ''' <summary>
    ''' The file name is wrapped twice: first as {"filename":...}, then as a string inside
    ''' request_json of the envelope. Any exception while sending or reading the reply gives
    ''' OTHER_ERROR.
    ''' </summary>
    Public Function BackupFilePrepRequest(filename As String) As eBackupFilePrepResponse
        Try
            BackupFilePrepReturn = Nothing
            Dim message As New HomeSeerAPI.TunnelMessage
            message.Command = HomeSeerAPI.TunnelCommand.SV_JSON_REQUEST
            JSONRequestID += 1
            message.ID = JSONRequestID
            Dim settings As New JsonSerializerSettings
            Dim req As New jsonrequest
            req.request = "backupfilepreprequest"
            Dim reqfile As New json_request_prep_file
            reqfile.filename = filename
            req.request_json = JsonConvert.SerializeObject(reqfile, settings)
            Dim data As String = JsonConvert.SerializeObject(req, settings)
            message.Data = System.Text.Encoding.UTF8.GetBytes(data)
            StreamMessage(message)
            Dim timer As New Stopwatch
            timer.Start()
            Do
                Thread.Sleep(100)
            Loop While BackupFilePrepReturn Is Nothing And timer.ElapsedMilliseconds < 10000
            Return BackupFilePrepReturn.response
        Catch ex As Exception
            Global_Utils.WriteMon(HomeSeer.PluginSdk.Logging.ELogType.Error, "HomeSeer", "Error retrieving backup files list request(2): " & ex.Message)
        End Try
        Return eBackupFilePrepResponse.OTHER_ERROR
    End Function
    ''' <summary>
    ''' Callback for local relay sockets. Each read is forwarded through the owning tunnel as
    ''' HSTOUCH or HS data under the session's ID. A zero-length read closes the socket and tells
    ''' the service the session ended. The next read is started only while the client is still
    ''' connected.
    ''' </summary>
    Private Sub DoReadData(ByVal result As System.IAsyncResult)

        Try
            Dim info As WebServerConnectionInfo = result.AsyncState
            ' end Read
            If info Is Nothing Then Return
            If info.Client Is Nothing Then
                Return
            End If
            If info.Stream IsNot Nothing AndAlso info.Stream.CanRead Then
                info.LastReadLength = info.Stream.EndRead(result)
                ' Logged to the console with a millisecond timestamp for every read, including the
                ' final zero-length one.
                Console.WriteLine(Format(Now, "HH:mm:ss:fff") & ": Got data from web server, count: " & info.LastReadLength.ToString)
                If info.LastReadLength > 0 Then

                    Dim newdata() As Byte
                    ' Copied out because info.Buffer is reused by the next BeginRead.
                    ReDim newdata(info.LastReadLength - 1)
                    Array.Copy(info.Buffer, newdata, info.LastReadLength)
                    Dim message As New HomeSeerAPI.TunnelMessage
                    If info.IsHSTouch Then
                        message.Command = HomeSeerAPI.TunnelCommand.CS_HSTOUCH_DATA
                    Else
                        message.Command = HomeSeerAPI.TunnelCommand.CS_HS_DATA
                    End If
                    message.ID = info.id
                    message.Data = newdata
                    Try
                        ' info.info is the tunnel connection that opened this session, so the data
                        ' returns through the connection the request came in on.
                        info.info.StreamMessage(message)
                    Catch ex As Exception
                        Console.WriteLine("Error in DoReadData, StreamMessage: " & ex.Message)
                    End Try
                Else
                    info.Client.Close()
                    Dim message As New HomeSeerAPI.TunnelMessage
                    If info.IsHSTouch Then
                        message.Command = HomeSeerAPI.TunnelCommand.CS_END_HSTOUCH_CONNECTION
                    Else
                        message.Command = HomeSeerAPI.TunnelCommand.CS_END_HS_CONNECTION
                    End If
                    message.ID = info.id
                    Try
                        info.info.StreamMessage(message)
                    Catch ex As Exception
                        Console.WriteLine("Error in DoReadData, StreamMessage: " & ex.Message)
                    End Try
                    ' Returns without re-arming, which ends this session's read chain.
                    Return
                End If
                Try
                    If info.Client.Connected Then
                        info.Stream.BeginRead(info.Buffer, 0, info.Buffer.Length, AddressOf DoReadData, info)
                    End If
                Catch ex As Exception
                    Console.WriteLine("Error in DoReadData, BeginRead: " & ex.Message)
                End Try
            End If
        Catch ex As Exception
            Console.WriteLine("Error in DoReadData: " & ex.Message)
        End Try
    End Sub

End Class
End Namespace
