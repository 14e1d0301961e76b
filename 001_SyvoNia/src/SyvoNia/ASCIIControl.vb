Imports Scheduler
Imports Scheduler.Classes

Namespace SyvoNia
Class ASCIIControl

    ''' <summary>
    ''' Fallback port used when the settings file gives no value or a value of zero.
    ''' </summary>
    Const PORT_NUM As Integer = 11000
    Public ASCIIPortNumber As Integer

    Protected ListenerThread As System.Threading.Thread
    Protected Listener As System.Net.Sockets.TcpListener

    ''' <summary>
    ''' Holds one entry per authorized connection, keyed and valued by the "address:port" text from
    ''' ConnectionKey, so two connections from the same host are authorized separately. Always
    ''' accessed under SyncLock because commands and disconnects run on different callback threads.
    ''' </summary>
    Dim AuthorizedIPS As New SortedList

    ''' <summary>
    ''' TcpClient objects for every accepted connection; DeviceChange broadcasts to them. Guarded by
    ''' SyncLock because accept callbacks add to it while DeviceChange and ForgetConnection remove
    ''' from it.
    ''' </summary>
    Dim clients As New System.Collections.ArrayList

    ''' <summary>
    ''' Per-connection read state passed as the async state object: a 4096-byte receive buffer and
    ''' the text received so far that has not yet reached a carriage return.
    ''' </summary>
    Private Class ClientState
        Public Client As System.Net.Sockets.TcpClient
        Public Buffer() As Byte = New Byte(4095) {}
        Public Received As String = ""
    End Class

    ''' <summary>
    ''' Starts the listener on its own thread and returns straight away; the return value is always
    ''' an empty string. Once that thread has called BeginAcceptTcpClient, all further work runs in
    ''' async callbacks.
    ''' </summary>
    Function Init() As String

        ListenerThread = New System.Threading.Thread(AddressOf ConnectionListener)

        ListenerThread.Name = "Connection Listener Thread"

        ListenerThread.Start()

        Return ""

    End Function

    ''' <summary>
    ''' Stops accepting by stopping the listener and clearing the field, which DoAcceptClient checks
    ''' before re-arming. Any exception, such as Init never having run, is swallowed.
    ''' </summary>
    Sub Shutdown()
        Try
            ListenerThread.Abort()
            Listener.Stop()
            Listener = Nothing
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Runs once on the listener thread: it reads the port, starts listening on all interfaces and
    ''' arms the first asynchronous accept, after which the thread ends. Start failures, such as the
    ''' port being in use, are only logged.
    ''' </summary>
    Protected Sub ConnectionListener()

        Try

            Try
                ' If the setting is not numeric, the conversion throws and the port keeps its
                ' current value, which is 0 on first start, so the check below still falls back to
                ' 11000.
                ASCIIPortNumber = Convert.ToInt32(GetSettingWithFile("", "Settings", "gASCIIPort", PORT_NUM.ToString(), ""))
            Catch ex As Exception
            End Try

            If (ASCIIPortNumber = 0) Then
                ASCIIPortNumber = PORT_NUM ' set if not set in ini file
            End If

            Listener = New System.Net.Sockets.TcpListener(System.Net.IPAddress.Any, ASCIIPortNumber)
            ' With exclusive use off, another socket may bind the same port.
            Listener.ExclusiveAddressUse = False
            Listener.Start()
            Listener.BeginAcceptTcpClient(AddressOf DoAcceptClient, Nothing)
            WriteMon("Info", "ASCII listener started on port " & ASCIIPortNumber)

        Catch ex As Exception
            WriteMon("Error", "Exception in client listener: " & ex.Message)
        End Try

    End Sub

    ''' <summary>
    ''' Accept callback. It stores the new client, re-arms the accept so the next connection can
    ''' arrive, then starts the first read for this connection. Only one accept is pending at a
    ''' time.
    ''' </summary>
    Private Sub DoAcceptClient(result As IAsyncResult)
        Dim client As System.Net.Sockets.TcpClient
        Try
            ' Fails once the listener has been stopped, because the pending accept completes with
            ' an exception.
            client = Listener.EndAcceptTcpClient(result)
            SyncLock clients
                clients.Add(client)
            End SyncLock
        Catch ex As Exception
            Try
                ' keep accepting unless the listener has been stopped
                If Listener IsNot Nothing Then Listener.BeginAcceptTcpClient(AddressOf DoAcceptClient, Nothing)
            Catch ex2 As Exception
            End Try
            Exit Sub
        End Try

        Try
            ' Start accepting the next client
            Listener.BeginAcceptTcpClient(AddressOf DoAcceptClient, client)
        Catch ex As Exception
        End Try

        ' start reading data

        Try
            ' Each connection gets its own ClientState, so partial commands from different clients
            ' never mix.
            Dim state As New ClientState
            state.Client = client
            client.GetStream.BeginRead(state.Buffer, 0, state.Buffer.Length, AddressOf DoReadData, state)
        Catch ex As Exception
        End Try

    End Sub

    ''' <summary>
    ''' Read callback. It appends the new bytes, runs every complete CR-terminated command in order,
    ''' then re-arms the read, so each client has at most one read outstanding and its commands run
    ''' one after another.
    ''' </summary>
    Private Sub DoReadData(result As IAsyncResult)
        ' Event fires when data is read from a client

        Dim client As System.Net.Sockets.TcpClient = Nothing

        Try

            Dim state As ClientState = CType(result.AsyncState, ClientState)
            client = state.Client

            ' Checked before EndRead, so a connection already seen as closed is dropped without
            ' finishing the read.
            If Not client.Connected Then
                ForgetConnection(client)
                Exit Sub
            End If

            Dim bytesRead As Integer = client.GetStream.EndRead(result)

            If bytesRead > 0 Then
                ' Add the data to the received string
                state.Received += System.Text.Encoding.Default.GetString(state.Buffer, 0, bytesRead)

                ' Line feeds are stripped so CRLF and bare CR endings both work. For example,
                ' "GS\r\nCV,12,100\r" becomes "GS\rCV,12,100\r", which runs "GS" and then
                ' "CV,12,100" and leaves nothing buffered. A trailing "CV,1" with no CR stays in
                ' Received until a later read supplies the CR.
                state.Received = state.Received.Replace(Convert.ToChar(10), "")
                ' commands must end in carriage return char

                Dim idx As Integer = state.Received.IndexOf(Convert.ToChar(13))
                Do While idx >= 0
                    ' The substring still contains the CR; ProcessCommand removes it.
                    ProcessCommand(state.Received.Substring(0, idx + 1), client)
                    state.Received = state.Received.Substring(idx + 1)
                    idx = state.Received.IndexOf(Convert.ToChar(13))
                Loop

            Else
                ' If 0 bytes where read, the client has disconnected
                ForgetConnection(client)
                ' The extra Close is harmless, because ForgetConnection has already closed the
                ' client.
                client.Close()
                Exit Sub
            End If

            ' Continue reading
            client.GetStream.BeginRead(state.Buffer, 0, state.Buffer.Length, AddressOf DoReadData, state)

        Catch ex As Exception
            ForgetConnection(client)
        End Try

    End Sub

    Private Function ConnectionKey(client As System.Net.Sockets.TcpClient) As String
        ' identifies a single connection by its remote address and port
        Return client.Client.RemoteEndPoint.ToString
    End Function

    ''' <summary>
    ''' Drops both the authorization and the list entry for a connection and closes it. Each step
    ''' has its own Try, so if the key lookup fails on a disposed socket, the client is still
    ''' removed and closed. A Nothing client is ignored.
    ''' </summary>
    Private Sub ForgetConnection(client As System.Net.Sockets.TcpClient)
        Try
            If client IsNot Nothing Then
                SyncLock AuthorizedIPS
                    AuthorizedIPS.Remove(ConnectionKey(client))
                End SyncLock
            End If
        Catch ex As Exception
        End Try
        Try
            If client IsNot Nothing Then
                SyncLock clients
                    clients.Remove(client)
                End SyncLock
                client.Close()
            End If
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Builds "ref,relatedRef,status,name,location2,location", for example
    ''' "42,17,On,Lamp,Upstairs,Bedroom" for child device 42 whose first associated device is 17. It
    ''' returns "error" if any lookup throws.
    ''' </summary>
    Private Function GetDeviceStatusString(ByRef dv As DeviceClass) As String
        Dim s As String
        Dim relatedRef As String = "0"
        Dim st As HomeSeerAPI.CAPI.CAPIStatus
        Try

            ' Only child devices report a related reference, taken from their first associated
            ' device; all other devices report "0".
            If (dv.HSRelationship = HomeSeerAPI.Enums.eRelationship.Child) Then relatedRef = dv.HSAssociatedDevices(0).ToString

            st = CAPIGetStatus(dv.HSRef)

            s = dv.HSRef.ToString & "," & relatedRef & "," & EscapeChar(st.Status) & "," & EscapeChar(dv.HSName) & "," & EscapeChar(dv.HSLocation2) & "," & EscapeChar(dv.HSLocation)

            Return s

        Catch ex As Exception
        End Try
        Return "error"
    End Function

    ''' <summary>
    ''' Builds "ref,label=value,..." with a range shown as "start-&gt;end", for example
    ''' "42,Off=0,On=100,Dim=1-&gt;99". It returns "none" if the device has no control pairs or no
    ''' controls are returned, and "error" on an exception.
    ''' </summary>
    Private Function GetDeviceControl(ByRef dv As DeviceClass) As String

        ' returns deviceref, label=value,label=value..

        Try
            Dim sRet As String = ""
            If dv.VSPairs.CountControl > 0 Then

                Dim ctrlList As List(Of HomeSeerAPI.CAPI.CAPIControl) = CAPIGetAllControls(dv, True)

                sRet &= dv.HSRef.ToString

                If ctrlList.Count = 0 Then Return "none"

                For Each ctrl As HomeSeerAPI.CAPI.CAPIControl In ctrlList
                    If ctrl.Range Is Nothing Then
                        sRet &= "," & EscapeChar(ctrl.Label) & "=" & ctrl.ControlValue.ToString
                    Else
                        sRet &= "," & EscapeChar(ctrl.Label) & "=" & ctrl.Range.RangeStart.ToString & "->" & ctrl.Range.RangeEnd.ToString
                    End If

                Next

            Else
                Return "none"
            End If

            Return sRet

        Catch ex As Exception
        End Try

        Return "error"

    End Function

    ''' <summary>
    ''' Commas inside values are sent as "\," so clients can tell them from field separators. For
    ''' example, "Kitchen, Main" becomes "Kitchen\, Main". Backslashes and pipes are left as they
    ''' are.
    ''' </summary>
    Private Function EscapeChar(sIn As String) As String
        Return sIn.Replace(",", "\,")
    End Function

    ''' <summary>
    ''' Pushes a "DC,ref,new,old" line, for example "DC,42,100,0", to each connected client, then
    ''' prunes clients that are no longer connected.
    ''' </summary>
    Sub DeviceChange(ByRef dv As DeviceClass, newval As Double, oldval As Double)

        Dim client As System.Net.Sockets.TcpClient
        Dim i As Integer

        ' send changes to all connected clients

        Dim snapshot() As Object
        ' Copying the list under the lock lets the slow network writes happen without holding it,
        ' so accepts and disconnects are not blocked meanwhile.
        SyncLock clients
            snapshot = clients.ToArray()
        End SyncLock

        For Each client In snapshot

            If client IsNot Nothing AndAlso client.Connected Then
                SendToClient("DC," & dv.HSRef.ToString & "," & newval.ToString & "," & oldval.ToString, client)
            End If

        Next

        ' cleanup expired objects

        Try
            SyncLock clients
                ' The loop runs backwards so that RemoveAt does not shift entries that have not
                ' yet been visited.
                For i = clients.Count - 1 To 0 Step -1
                    client = CType(clients(i), System.Net.Sockets.TcpClient)
                    If client Is Nothing OrElse (client IsNot Nothing AndAlso Not client.Connected) Then
                        clients.RemoveAt(i)
                    End If
                Next
            End SyncLock
        Catch ex As Exception

        End Try

    End Sub

    ''' <summary>
    ''' Runs one command line. Every command except AU needs the connection's key in AuthorizedIPS.
    ''' The two-letter command is matched in any case, and replies go back through SendToClient.
    ''' </summary>
    Private Sub ProcessCommand(sCommand As String, ByRef client As System.Net.Sockets.TcpClient)
        ' Removes the terminating CR, so an empty line becomes "" and Substring(0, 2) throws,
        ' which the outer Catch answers with "error, bad format".
        sCommand = sCommand.Replace(Convert.ToChar(13), "")

        Dim dev As Classes.DeviceClass
        Dim ipe As System.Net.IPEndPoint = CType(client.Client.RemoteEndPoint, System.Net.IPEndPoint)
        Dim sIP As String = ipe.Address.ToString
        Dim sKey As String = ConnectionKey(client)

        Try

            ' command will be in form  CC,device,value
            ' other commands:
            ' AU,username,password (authorize a connection)
            ' LO (logoff)
            ' GC (get control) return list of all device control values
            ' GS get status of all devices
            ' VR return system version
            ' CV,devicenum,value (send control to device)

            Dim sCmd As String = sCommand.Substring(0, 2).ToUpper

            ' all commands except authorization require an authorized connection
            Dim bAuthorized As Boolean
            SyncLock AuthorizedIPS
                bAuthorized = AuthorizedIPS.ContainsKey(sKey)
            End SyncLock
            ' A rejected command is answered and logged, and the connection stays open.
            If sCmd <> "AU" AndAlso Not bAuthorized Then
                WriteMon("Warning", "ASCII command rejected, IP " & sIP & " not authorized")
                SendToClient("error, not authorized", client)
                Return
            End If

            Select Case sCmd

                ' Logoff only removes authorization; the socket stays open and can authorize again
                ' with AU.
                Case "LO"
                    Try
                        SyncLock AuthorizedIPS
                            AuthorizedIPS.Remove(sKey)
                        End SyncLock
                        SendToClient("ok", client)
                    Catch ex As Exception
                        SendToClient("error, no IP", client)
                    End Try
                    Exit Select

                Case "AU"
                    'AU,username,password. If username and password is valid
                    '(user exists and is an admin), anything else is ignored in selected connection from here on.
                    'Otherwise simply don't process command (return Error)
                    Try
                        ' With "AU,user" and no password, s(2) throws and the inner Catch swallows
                        ' it, so no reply is sent.
                        If sCommand.Contains(",") Then
                            Dim s() As String = sCommand.Split(",")
                            Dim user As String = s(1)
                            Dim pass As String = s(2)
                            If CheckUser(user, pass) Then

                                'Checks for rights level 2 (Admin) and for super admins (rights level = 8)
                                'All users start with Admin = True AND SuperAdmin = True... But this
                                'could be changed in the configuration program
                                If CheckUserAccess(2, user) Or CheckUserAccess(8, user) Then
                                    ' user passed checks
                                    Try
                                        ' Add throws on a key that is already present; that is
                                        ' swallowed, so a connection that authorizes twice still
                                        ' receives "ok".
                                        SyncLock AuthorizedIPS
                                            AuthorizedIPS.Add(sKey, sKey)
                                        End SyncLock
                                    Catch ex As Exception
                                    End Try

                                    WriteMon("Info", "ASCII connection authorization OK from IP: " & sIP & " for user " & user)
                                    SendToClient("ok", client)
                                Else
                                    WriteMon("Info", "ASCII connection authorization FAILED, wrong user rights from IP: " & sIP & " for user " & user)
                                    SendToClient("error, no rights", client)
                                End If

                            Else
                                WriteMon("Info", "ASCII connection authorization FAILED, no user or bad pass from IP: " & sIP & " for user " & user)
                                SendToClient("error, no user or bad pass", client)
                            End If
                        Else
                            SendToClient("error, format error", client)
                        End If
                    Catch ex As Exception
                    End Try

                    Exit Select

                Case "GC" ' get control list

                    ' With a device reference, an unknown device gets no reply at all, and a
                    ' non-numeric reference throws and leads to "error, bad format".
                    If sCommand.Contains(",") Then
                        Dim s() As String = sCommand.Split(",")
                        Dim sT As String = s(1)
                        dev = GetDeviceByRef(Convert.ToInt32(sT))
                        If dev IsNot Nothing Then
                            SendToClient(GetDeviceControl(dev), client)
                        End If
                    Else ' Device not supplied, list all devices
                        Dim cl As String = ""
                        Dim all As String = ""
                        Dim cde As DictionaryEntry

                        ' Each device's control string is joined with "|", for example
                        ' "42,On=100,Off=0|43,Off=0". Devices that return "none" or "error" are
                        ' left out, and no devices produces an empty reply line.
                        For Each cde In DeviceListSync

                            dev = CType(cde.Value, DeviceClass)
                            If dev IsNot Nothing Then
                                cl = GetDeviceControl(dev)
                                If cl <> "error" And cl <> "none" Then

                                    ' Don't put any characters in the beginning of the first list.
                                    If all = "" Then
                                        all = cl
                                    Else
                                        all &= "|" & cl  ' Devices will be separated by a single pipe
                                    End If

                                End If
                            End If

                        Next
                        SendToClient(all, client)
                    End If

                    Exit Select

                Case "VR" ' return system version
                    SendToClient(EXEVersion, client)
                    Exit Select

                Case "GS" ' device status
                    ' Unlike GC, a single unknown device here is answered with "error". The full
                    ' listing joins status strings with "|".
                    If sCommand.Contains(",") Then
                        Dim s() As String = sCommand.Split(",")
                        Dim sT As String = s(1)
                        dev = GetDeviceByRef(Convert.ToInt32(sT))
                        If Not (dev Is Nothing) Then
                            SendToClient(GetDeviceStatusString(dev), client)
                        Else
                            SendToClient("error", client)
                        End If
                    Else ' Device not supplied, list all devices
                        Dim cl As String = ""
                        Dim all As String = ""
                        Dim cde As DictionaryEntry

                        For Each cde In DeviceListSync

                            dev = CType(cde.Value, DeviceClass)
                            If dev IsNot Nothing Then
                                cl = GetDeviceStatusString(dev)
                                If cl <> "error" Then
                                    If all = "" Then
                                        all = cl
                                    Else
                                        all &= "|" & cl  ' Devices will be separated by a single pipe
                                    End If
                                End If
                            End If

                        Next
                        SendToClient(all, client)
                    End If

                ' Expects "CV,ref,value", for example "CV,42,100". The control is found by
                ' matching the value, and the value is written into it before the control handler
                ' runs.
                Case "CV" ' set control value. Only controls in control table. To move a dimmer, pair it as dimmer.
                    ' to change HSStatus, use special 3 pair of control.
                    Dim s() As String = sCommand.Split(",")
                    Dim sR As String = s(1)
                    Dim sT As String = s(2)
                    Dim dRef As Double = Convert.ToDouble(sT)
                    ' The device list is keyed by "K" followed by the reference, for example
                    ' "K42". A missing device or matching control gets no reply, and missing
                    ' fields or a non-numeric value end in "error, bad format".
                    dev = CType(DeviceListSync("K" & sR), DeviceClass)
                    If dev IsNot Nothing Then
                        Dim cc As HomeSeerAPI.CAPI.CAPIControl = GetDeviceCAPIControlMatch(dev, dRef)
                        If Not (cc Is Nothing) Then
                            cc.ControlValue = dRef

                            Dim con As HomeSeerAPI.CAPI.CAPIControlResponse = CAPIControlHandler(cc)

                            If (con <> HomeSeerAPI.CAPI.CAPIControlResponse.All_Success) Then
                                SendToClient("error", client)
                            Else
                                SendToClient("ok", client)
                            End If
                        End If
                    End If
                    Exit Select

                ' Same flow as CV, except the control is matched by the third field and
                ' ControlValue is not set before the handler is called.
                Case "CL"
                    ' CL,deviceref,"label"  control light - pair last label
                    Dim s() As String = sCommand.Split(",")
                    Dim sR As String = s(1)

                    dev = CType(DeviceListSync("K" & sR), DeviceClass)
                    If dev IsNot Nothing Then
                        Dim cc As HomeSeerAPI.CAPI.CAPIControl = GetDeviceCAPIControlMatch(dev, s(2))
                        If Not (cc Is Nothing) Then
                            Dim con As HomeSeerAPI.CAPI.CAPIControlResponse = CAPIControlHandler(cc)
                            If con <> HomeSeerAPI.CAPI.CAPIControlResponse.All_Success Then
                                SendToClient("error", client)
                            Else
                                SendToClient("ok", client)
                            End If
                        End If
                    End If
                    Exit Select

                Case Else

            End Select

        Catch ex As Exception
            ' Also reached from GC, CV and CL when a numeric conversion fails or a field is
            ' missing.
            SendToClient("error, bad format", client)
        End Try

    End Sub

    ''' <summary>
    ''' Appends CR LF and writes synchronously on the calling callback thread. Write errors, such as
    ''' a closed socket, are swallowed and left for the read path to detect.
    ''' </summary>
    Private Sub SendToClient(sData As String, ByRef client As System.Net.Sockets.TcpClient)
        Try
            ' Convert data to send into bytes
            Dim B() As Byte = StringToBytes(sData & Convert.ToChar(13) & Convert.ToChar(10))
            ' Send those bytes to the client

            client.GetStream.Write(B, 0, B.Length)
        Catch ex As Exception

        End Try

    End Sub

    ''' <summary>
    ''' Replies are UTF-8 encoded. An empty input returns Nothing, but SendToClient always appends
    ''' CR LF, so it always passes a non-empty string.
    ''' </summary>
    Private Function StringToBytes(inString As String) As Byte()
        ' Turns a string into a series of bytes
        If String.IsNullOrEmpty(inString) Then
            Return Nothing
        End If
        Dim B() As Byte = Nothing
        B = System.Text.Encoding.UTF8.GetBytes(inString)

        Return B

    End Function

End Class
End Namespace
