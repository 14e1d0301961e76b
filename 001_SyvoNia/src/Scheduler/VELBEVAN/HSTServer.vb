' Runs a TCP server that accepts client connections on a configurable port, keeps each connection
' in a synchronized table keyed by an increasing number, and hands every received line to the
' command handler. A separate worker thread drains queued events so callers are not blocked. The
' constructor reads settings from velbeVan.ini, creating a default file if it is missing, then
' starts the listener thread, camera discovery and the event thread in that order. Accepting is
' asynchronous: each DoAcceptClient call re-arms BeginAcceptTcpClient to keep the accept chain
' going. Shutdown raises ShutdownInProgress so the listener is not restarted, tells clients to
' close, stops the listener and aborts both threads.
Option Strict Off
Option Explicit On

Imports System.Data.SqlClient
Imports System.Management
Imports System.Reflection.Emit
Imports Newtonsoft.Json
Imports System.Collections.Generic

Imports Scheduler
Imports System.Threading
Imports HomeSeerAPI
Imports System.Net.Sockets

Namespace Scheduler.VELBEVAN
<System.Reflection.Obfuscation(Exclude:=True, ApplyToMembers:=True)> _
Partial Public Class HSTServer

    ''' <summary>
    ''' Items are Object arrays. EventQueueAddEvent enqueues an item and signals AREV_EVentQueue,
    ''' and EventThreadProc dequeues one item per pass.
    ''' </summary>
    Public EventQueue As Queue = Queue.Synchronized(New Queue) ' a synchronized queue to hold events that the plugin wants to process
    Protected EventThread As Thread ' worker thread which processes the events

    Public Const MAX_CONNECTIONS As Integer = 5
    ''' <summary>
    ''' Keys are the integer ConnectionKey values and values are ClientConnection objects. Scans and
    ''' compound add/remove steps lock SyncRoot, because the synchronized wrapper makes only single
    ''' calls atomic, not enumeration.
    ''' </summary>
    Public ClientTable As Hashtable = Hashtable.Synchronized(New Hashtable) ' Used to track client programs that are currently
    ' getting status updates.

    Protected Listener As TcpListener ' Listens for incoming TCP connection requests.
    Protected ListenerThread As Thread
    ''' <summary>
    ''' Shutdown sets this so that any thread waiting on it is released.
    ''' </summary>
    Protected RcvCommandTrigger As New AutoResetEvent(False)

    Public FoscamAccess As FoscamFinder
    Public ManualCameraAccess As ManualCamera

    ''' <summary>
    ''' Used when the PortNumber setting is missing, unreadable or zero.
    ''' </summary>
    Protected Const PORT_NUM = 10200
    ''' <summary>
    ''' 120000 ms is two minutes.
    ''' </summary>
    Public Const THERM_UPDATE_TIME = 120000  ' how long to wait for therm to check back in before updating status to unknown

    ''' <summary>
    ''' True only while Shutdown runs, so the exception handler in ConnectionListener does not
    ''' restart the listener; Shutdown resets it to False when it finishes.
    ''' </summary>
    Private ShutdownInProgress As Boolean
    ''' <summary>
    ''' Auto-reset, so one Set releases one wait. The 200 ms timeout in EventThreadProc bounds the
    ''' delay if a signal is consumed while the queue still holds items.
    ''' </summary>
    Private AREV_EVentQueue As New AutoResetEvent(False)
    Dim fnum As Integer
    Private last_speech_text As String = ""
    Public last_speech_file As String = ""
    Dim client_tag As Integer = 1
    Dim image_num As Integer

    Private ThermCommandLock As New Object

    Private LastDeviceChangeData As String = ""

    Sub New()
        Try
            ' The default file holds Debug, DebugToFile and an empty weatherapikey. A failed write
            ' is ignored, and the reads below then fall back to their defaults.
            If Not System.IO.File.Exists(Scheduler.Global_Utils.FixPath(Global_Vars2.gExePath & "\Config\velbeVan.ini")) Then
                Dim s As String = "[Settings]" & vbCrLf & "Debug=False" & vbCrLf & "DebugToFile=False" & vbCrLf & "weatherapikey=" & vbCrLf
                Try
                    System.IO.File.WriteAllText(Scheduler.Global_Utils.FixPath(Global_Vars2.gExePath & "\Config\velbeVan.ini"), s)
                Catch e As Exception

                End Try
            End If
            SyvoNia.Global_Vars.gHSTouchPlug = New Scheduler.PluginHolder
            SyvoNia.Global_Vars.gHSTouchPlug.obj_ref = New HSTouchHSPI

            SyvoNia.Global_Vars.gHSTouchEnabled = Trim(SyvoNia.Global_Utils.GetSettingWithFile("", "Settings", "gHSTouchEnabled", "True", "velbeVan.ini"))
            SyvoNia.Global_Vars.gDebugHSTouch = Trim(SyvoNia.Global_Utils.GetSettingWithFile("", "Settings", "gDebugHSTouch", "False", "velbeVan.ini"))
            SyvoNia.Global_Vars.weatherapikey = SyvoNia.Global_Utils.GetSettingWithFile("", "Settings", "weatherapikey", "", "velbeVan.ini")
            ' Speaker credentials come through GetConfigSetting rather than from velbeVan.ini.
            SyvoNia.Global_Vars.speakeruser = SyvoNia.Global_Utils.GetConfigSetting("", "Settings", "speakeruser", "default")
            SyvoNia.Global_Vars.speakerpass = SyvoNia.Global_Utils.GetConfigSetting("", "Settings", "speakerpass", "default")
            ' The stored password is hex-encoded ciphertext. If decoding or decryption yields an
            ' empty string, the raw stored value is kept.
            If SyvoNia.Global_Vars.speakerpass <> "" Then
                Dim q As String = SyvoNia.Global_Utils.DecodeHex(SyvoNia.Global_Vars.speakerpass, Nothing)
                If q <> "" Then
                    q = CryptoAPI.DecryptData(q, SyvoNia.Global_Vars.CRYPTO_PW, "", "")
                    If q <> "" Then SyvoNia.Global_Vars.speakerpass = q
                End If
            End If
            SyvoNia.Global_Vars.screenpasscode = SyvoNia.Global_Utils.GetSettingWithFile("", "Settings", "screenpasscode", "", "velbeVan.ini")
            SyvoNia.Global_Vars.hres = SyvoNia.Global_Utils.GetSettingWithFile("", "Settings", "hres", "320", "velbeVan.ini")
            SyvoNia.Global_Vars.vres = SyvoNia.Global_Utils.GetSettingWithFile("", "Settings", "vres", "240", "velbeVan.ini")
            SyvoNia.Global_Vars.gFoscamDiscover = SyvoNia.Global_Utils.GetSettingWithFile("", "Settings", "gFoscamDiscover", "True", "velbeVan.ini")
            ' Convert.ToInt32 throws on non-numeric text. That jumps to the handler at the end of
            ' the constructor and skips the rest of startup, including the event thread.
            SyvoNia.Global_Vars.gFrameRate = Convert.ToInt32(SyvoNia.Global_Utils.GetSettingWithFile("", "Settings", "gFrameRate", "10", "velbeVan.ini"))
            ' Values above 30 and exactly 0 fall back to 10. For example, 45 gives 10 and 0 gives
            ' 10, while 25 is kept. Negative values pass through unchanged.
            If SyvoNia.Global_Vars.gFrameRate > 30 Or SyvoNia.Global_Vars.gFrameRate = 0 Then SyvoNia.Global_Vars.gFrameRate = 10

            ' The listener starts only when the server is enabled; cameras below are set up either
            ' way.
            If SyvoNia.Global_Vars.gHSTouchEnabled Then
                ListenerThread = New Thread(AddressOf ConnectionListener)
                ListenerThread.Name = "Connection Listener Thread"
                ListenerThread.Start()
            End If
            FoscamAccess = New FoscamFinder
            If SyvoNia.Global_Vars.gFoscamDiscover Then FoscamAccess.init()
            ManualCameraAccess = New ManualCamera
            ManualCameraAccess.LoadCameras()
            If SyvoNia.Global_Vars.gHSTouchEnabled Then
                Get_Music_Plugs()
                SyvoNia.Global_Utils.WriteMon("Startup", "HStouch server started, waiting for clients to connect.", "", 0, "HomeSeer", 0, True, 0, 0)
            Else
                SyvoNia.Global_Utils.WriteMon("Startup", "HStouch server not started since it is disabled in setup.", "", 0, "HomeSeer", 0, True, 0, 0)
            End If

            ' Started whether or not the server is enabled, but only if nothing above threw.
            EventThread = New Thread(New ThreadStart(AddressOf EventThreadProc))
            EventThread.Name = "HSTouch Event Handler"
            EventThread.Start()

        Catch ex As Exception
            SyvoNia.Global_Utils.WriteMon("HSTouch", "Error initializing: " & ex.Message, "", 0, "HomeSeer", 0, True, 0, 0)
        End Try

    End Sub
   
    Public Sub EventQueueAddEvent(ByVal parms() As Object)
        EventQueue.Enqueue(parms)
        ' Signalling wakes the worker at once instead of at its next 200 ms timeout.
        AREV_EVentQueue.Set()
    End Sub

    Private Sub EventThreadProc()
        ' this routine handles queued up events for the HSPI so that HS is not blocked

        Dim parms() As Object = Nothing
        Try
            Do While 1
                ' One event is handled per pass. The shutdown flag is checked after each event or
                ' wait, so exit may lag by up to 200 ms or one event.
                If EventQueue.Count > 0 Then
                    parms = EventQueue.Dequeue
                    ' Each event has its own handler, so one failing event does not stop the loop.
                    Try
                        HSEventReal(parms)
                    Catch evEx As Exception
                        WriteDebug("Error processing Event: " & evEx.Message)
                    End Try
                Else
                    AREV_EVentQueue.WaitOne(200)
                End If
                If SyvoNia.Global_Vars2.gInShutDown Then
                    Exit Sub
                End If
            Loop
        Catch ex As Exception
            ' An exception here ends the thread, and no later queued event is handled.
            WriteDebug("Error processing Event, thread exiting: " & ex.Message)
        End Try
    End Sub

    Protected Sub ConnectionListener()
        Dim port_num As Integer
        ' The loop body normally runs once and leaves through Exit Do, which ends the thread. On
        ' an exception outside shutdown, GoTo Restart jumps to Loop and retries at once.
        Do While 1
            Try
                Try
                    port_num = SyvoNia.Global_Utils.GetSettingWithFile("", "Settings", "PortNumber", HSTServer.PORT_NUM.ToString, "velbeVan.ini")

                Catch
                End Try
                If port_num = 0 Then port_num = HSTServer.PORT_NUM
                Listener = New TcpListener(Net.IPAddress.Any, port_num)
                ' Lets the port be shared instead of reserved exclusively for this socket.
                Listener.ExclusiveAddressUse = False
                Listener.Start()
                Listener.BeginAcceptTcpClient(AddressOf DoAcceptClient, Nothing)
                SyvoNia.Global_Utils.WriteMon("HSTouch Server", "Server started on port " & port_num.ToString, "", 0, "HomeSeer", 0, True, 0, 0)
            Catch ex As Exception
                If Not SyvoNia.Global_Vars2.gInShutDown And Not ShutdownInProgress Then
                    SyvoNia.Global_Utils.WriteMon("HSTouch Server Error", "Exception in client listener: " & ex.Message & " restarting...", "", 0, "HomeSeer", 0, True, 0, 0)
                    GoTo Restart
                End If
            End Try
            Exit Do
Restart:
        Loop

    End Sub

    ''' <summary>
    ''' Runs on a pool thread for each completed accept.
    ''' </summary>
    Private Sub DoAcceptClient(ByVal result As IAsyncResult)
        Dim newClient As TcpClient
        Dim CloseConn As ClientConnection = Nothing

        Try
            ' Shutdown sets Listener to Nothing, so a callback arriving afterwards returns without
            ' re-arming the accept.
            If Listener Is Nothing Then
                Exit Sub
            End If
            ' Fails after Listener.Stop; newClient then stays Nothing and the method does nothing
            ' more.
            newClient = Listener.EndAcceptTcpClient(result)
        Catch e As Exception

        End Try
        If newClient Is Nothing = False Then
' Before a new client is added, any entry with the same remote IP and port is marked for removal,
' and every marked entry is removed. Each removal restarts the scan, because the enumerator is
' invalid after the table changes. Example: with keys 3 (marked) and 4 present, the first pass
' removes 3, and the second pass finds nothing and falls through.
Restart:
            SyncLock ClientTable.SyncRoot
                Try
                    For Each de As DictionaryEntry In ClientTable
                        Dim ClientConn As ClientConnection = de.Value
                        Dim ipaddress As Net.IPAddress = CType(newClient.Client.RemoteEndPoint, System.Net.IPEndPoint).Address
                        Dim port As Integer = CType(newClient.Client.RemoteEndPoint, System.Net.IPEndPoint).Port
                        If ClientConn.RemoteIPAddress.ToString = ipaddress.ToString And ClientConn.RemotePort = port Then
                            ClientConn.ReadyToRemove = True
                        End If

                        If ClientConn.ReadyToRemove Then
                            Try
                                WriteDebug("Removing dead connection: " & ClientConn.ConnectionKey.ToString)
                                ClientTable.Remove(ClientConn.ConnectionKey)
                            Catch ex As Exception
                                Exit For  ' collection was modified
                            End Try
                            GoTo Restart
                        End If


                    Next
                Catch ex As Exception

                End Try

            End SyncLock
            'Only add one new client per loop through
            Try
                CloseConn = New ClientConnection(newClient)
                SyvoNia.Global_Utils.WriteMon("HSTouch Server", "Opening connection from:" & CloseConn.RemoteIPAddress.ToString & "/" & CloseConn.RemotePort.ToString, "", 0, "HomeSeer", 0, True, 0, 0)
                SyncLock ClientTable.SyncRoot
                    Try
                        ' Keys come from ConnectionKeyNum and are assigned under the table lock,
                        ' so two accepts cannot take the same number.
                        CloseConn.ConnectionKey = ConnectionKeyNum
                        ConnectionKeyNum = ConnectionKeyNum + 1
                        WriteDebug("Adding client " & CloseConn.RemoteIPAddress.ToString & " to client table with key " & CloseConn.ConnectionKey.ToString)
                        ClientTable.Add(CloseConn.ConnectionKey, CloseConn)
                    Catch ex As Exception

                        WriteDebug("Error adding client to client table: " & ex.Message)
                        Try
                            ClientTable.Remove(CloseConn.ConnectionKey)
                        Catch
                        End Try

                        ' If the first Add fails, for example because the key already exists, the
                        ' client is retried once under the next number.
                        Try
                            CloseConn.ConnectionKey = ConnectionKeyNum
                            ConnectionKeyNum = ConnectionKeyNum + 1
                            ClientTable.Add(CloseConn.ConnectionKey, CloseConn)
                        Catch ex2 As Exception
                            SyvoNia.Global_Utils.WriteMon("HSTouch Server Error", "Client at " & CloseConn.RemoteIPAddress.ToString & "/" & CloseConn.RemotePort.ToString & " could not be added: " & ex2.Message, "", 0, "HomeSeer", 0, True, 0, 0)
                        End Try
                    End Try
                End SyncLock

                ' Handlers are attached after insertion, so a line can arrive only once the client
                ' is in the table.
                AddHandler CloseConn.LineReceived, AddressOf OnLineReceived
                AddHandler CloseConn.LineDisconnected, AddressOf OnLineDisconnected
            Catch ex As Exception

            End Try
            Try
                ' The next accept is re-armed before ReadData, so further clients can connect
                ' while this one starts reading. CloseConn is passed as state but is not read back
                ' here.
                Listener.BeginAcceptTcpClient(AddressOf DoAcceptClient, CloseConn)

                CloseConn.ReadData()
            Catch

            End Try


        Else

        End If

    End Sub

    ''' <summary>
    ''' Each step has its own Try, so a failure in one does not skip the later ones.
    ''' </summary>
    Public Sub Shutdown()


        SyvoNia.Global_Utils.WriteMon("HSTouch Server", "HSTouch is shutting down", "", 0, "HomeSeer", 0, True, 0, 0)
        ShutdownInProgress = True
        Try
            ' Uses Chr(2) as the message terminator, the same one ReplySuccess uses.
            SendToClients("CLOSE|" & Chr(2))
        Catch

        End Try
        Try
            DisconnectAllClients()
        Catch
        End Try
        Try
            Listener.Stop()
        Catch

        End Try

        Try
            ' Clearing Listener makes any pending DoAcceptClient callback exit early.
            Listener = Nothing
            RcvCommandTrigger.Set()
        Catch

        End Try
        Try
            If Not ListenerThread Is Nothing Then
                ListenerThread.Abort()
                ListenerThread = Nothing
            End If
        Catch

        End Try
        Try
            If Not EventThread Is Nothing Then
                EventThread.Abort()
                EventThread = Nothing
            End If
        Catch


        End Try
        Try
            If Not FoscamAccess Is Nothing Then FoscamAccess.Shutdown()
        Catch
        End Try


        ShutdownInProgress = False
        SyvoNia.Global_Utils.WriteMon("HSTouch Server", "HSTouch is shutdown down", "", 0, "HomeSeer", 0, True, 0, 0)

    End Sub

    ''' <summary>
    ''' Removal is deferred: the connection is only marked ReadyToRemove here, and the next
    ''' DoAcceptClient scan drops it from ClientTable.
    ''' </summary>
    Protected Sub OnLineDisconnected(ByRef UserConn As ClientConnection)

        Console.WriteLine("Client disconnected IP: " & UserConn.RemoteIPAddress.ToString)
        Try
            If Not UserConn.Speaker Is Nothing Then
                UserConn.Speaker.Disconnect()
                UserConn.Speaker = Nothing
            End If
        Catch
        End Try
        Try
            RemoveHandler UserConn.LineReceived, AddressOf OnLineReceived
            RemoveHandler UserConn.LineDisconnected, AddressOf OnLineDisconnected

            Dim my_ip_address As String
            my_ip_address = UserConn.ConnectionID.Address.ToString

            UserConn.ReadyToRemove = True


            ' Disconnect messages are logged only outside global shutdown.
            If Not SyvoNia.Global_Vars2.gInShutDown Then
                ' Names of the form "a:b" are normalized by trimming each side, so " Kitchen :
                ' Tablet " becomes "Kitchen:Tablet". Segments after the second are dropped, so
                ' "a:b:c" becomes "a:b".
                If UserConn.Name.Trim.Contains(":") Then
                    Dim parts() As String
                    parts = Split(UserConn.Name.Trim, ":")
                    UserConn.Name = parts(0).Trim & ":" & parts(1).Trim

                    SyvoNia.Global_Utils.WriteMon("HSTouch Server", "Client " & parts(0).Trim & " named " & parts(1).Trim & " has DISCONNECTED.", "", 0, "HomeSeer", 0, True, 0, 0)

                Else
                    SyvoNia.Global_Utils.WriteMon("HSTouch Server", "Client " & UserConn.Name.Trim & " has DISCONNECTED.", "", 0, "HomeSeer", 0, True, 0, 0)
                End If
            End If

        Catch
        End Try



    End Sub

    ''' <summary>
    ''' Records the id as the last acknowledged transaction, then replies with the id, "|OK" and
    ''' Chr(2); for example, id 17 sends "17|OK" followed by character 2.
    ''' </summary>
    Protected Sub ReplySuccess(ByVal Command_Args As Command_Data)
        Command_Args.sender.Last_OK_Trans_ID = Command_Args.id
        Command_Args.sender.SendData(Command_Args.id & "|OK" & Chr(2))

    End Sub

    ''' <summary>
    ''' Passes the command straight to HandleRcvCommandQ, with the argument order reversed.
    ''' </summary>
    Protected Sub OnLineReceived(ByRef sender As ClientConnection, ByVal Command_Args As Command_Data)
        HandleRcvCommandQ(Command_Args, sender)

    End Sub


End Class
End Namespace
