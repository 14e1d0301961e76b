Imports HomeSeerAPI
Imports SyvoNia
Imports System.Collections.Generic
Imports System.Threading

Namespace Scheduler.VELBEVAN
    Partial Public Class HSTServer

        ' Processes all client commands coming into the server
        Protected Sub HandleRcvCommandQ(ByVal Command_Args As Command_Data, ByRef sender As ClientConnection)
            ' Any exception that escapes the branches below is caught at the end and logged with
            ' its stack trace. Apart from what a branch had already sent, the client gets no reply
            ' after that.
            Try
                ' Check for a retransmit by tracking the last successful command
                If (Command_Args.sender.Last_OK_Trans_ID = Command_Args.id) Then
                    ' We've done this already, ignore
                    ' Apparently, if we don't reply, Designer thinks something went wrong and rebooted.  Even though 
                    ' the command already went through.  Since Retransmits only happen after a timeout, we should respond with OK
                    ' if we get that far.
                    ReplySuccess(Command_Args)
                    ' The retry is logged only after the OK reply has gone out, so the client is
                    ' answered even if logging fails.
                    Global_Utils.WriteMon("HSTouch Server Warning", "Client command retry")
                Else
                    ' The type is trimmed and upper-cased, so "connect " and "Connect" both match
                    ' CONNECT. A type that matches no case reaches the empty Case Else and is
                    ' dropped with no reply and no log.
                    Select Case Command_Args.cmd_type.Trim.ToUpper
                        Case "CONNECT"
                            ' cmd is upper-cased but not trimmed, so only an exact "authenticate"
                            ' in any letter case matches. That path replies "id|ok" with vbStx,
                            ' which is Chr(2), the same terminator the other replies use. It
                            ' returns before any naming, Speaker setup or duplicate-connection
                            ' scan.
                            If Command_Args.cmd.ToUpper = "AUTHENTICATE" Then
                                Command_Args.sender.SendData(Command_Args.id & "|ok" & vbStx)
                                Exit Sub
                            End If

                            ' A Nothing parms becomes "" so that the Trim calls below cannot
                            ' throw.
                            If Command_Args.parms Is Nothing Then
                                Command_Args.parms = ""
                            End If
                            WriteDebug("CONNECT from client: " & Command_Args.parms.Trim())
                            ' The console line takes the IP from the sender parameter, while the
                            ' rest of this branch uses Command_Args.sender.
                            Console.WriteLine("CONNECT from client: " & Command_Args.parms.Trim() & " IP:" & sender.RemoteIPAddress.ToString())

                            ' Exit Try skips both the OK reply and the duplicate scan, so a client
                            ' that sends no name gets no reply at all.
                            If Command_Args.parms.Trim = "" Then
                                Global_Utils.WriteMon("HSTouch Server Warning", "Client connect request without a client name.")
                                Exit Try
                            ElseIf Command_Args.parms.Trim.Contains(":") Then

                                Dim ClientInfo() As String
                                ' For example, "Kitchen:Panel:2:3.0:1:HS4" gives Name
                                ' "Kitchen:Panel", type 2, version "3.0", platform 1 and the
                                ' marker "HS4" in index 5. A plain "A:B" sets only the name.
                                ClientInfo = Split(Command_Args.parms.Trim(), ":")
                                Command_Args.sender.Name = ClientInfo(0).Trim() & ":" & ClientInfo(1).Trim()
                                ' This log line shows the two name parts separately, with the IP
                                ' and port in between.
                                Global_Utils.WriteMon("HSTouch Server", "Client " & ClientInfo(0).Trim() & " (" & Command_Args.sender.RemoteIPAddress.ToString & "/" & Command_Args.sender.RemotePort.ToString & ")" & " named " & ClientInfo(1).Trim() & " has CONNECTED.")

                                ' UBound > 3 means at least five parts, which keeps ClientInfo(4)
                                ' in range. Index 5 is not guaranteed, so it is guarded by the Try
                                ' below. A non-numeric type or platform makes CInt throw. The
                                ' outer Catch then logs it, and the OK reply is never sent.
                                If UBound(ClientInfo) > 3 Then
                                    Command_Args.sender.Client_Type = CInt(ClientInfo(2).Trim())
                                    Command_Args.sender.Client_Version = ClientInfo(3).Trim()
                                    Command_Args.sender.Client_Platform = CInt(ClientInfo(4).Trim())

                                    ' If the client is a Designer we handle differently.
                                    If Command_Args.sender.Client_Type = ClientConnection.Client_Types.Client_Type_HST_Designer Then
                                        ' With exactly five parts, ClientInfo(5) is out of range.
                                        ' That throws into the Catch, which logs and disconnects
                                        ' the same way as a wrong marker.
                                        Try
                                            ' Only an exact, case-sensitive "HS3" or "HS4" is
                                            ' accepted. The Then branch is empty on purpose:
                                            ' acceptance needs no action.
                                            If ClientInfo(5) = "HS3" Or ClientInfo(5) = "HS4" Then
                                            Else
                                                Global_Utils.WriteMon("HSTouch Server", "ERROR: The version of HSTouch Designer you are using to connect is not supported, please update your Designer.")
                                                Command_Args.sender.Disconnect()
                                            End If
                                        Catch ex As Exception
                                            Global_Utils.WriteMon("HSTouch Server", "ERROR: The version of HSTouch Designer you are using to connect is not supported, please update your Designer.")
                                            Command_Args.sender.Disconnect()
                                        End Try
                                    Else
                                        ' Create a Speaker Client and associate it with this connection
                                        Command_Args.sender.Speaker = New SpeakerClient
                                        ' A Speaker is created only for clients that are not
                                        ' Designer clients and that sent at least five parts. Init
                                        ' gets the raw second name part, while client_name gets
                                        ' the combined Name.
                                        If Command_Args.sender.Speaker IsNot Nothing Then
                                            ' Information needed to support and Server_Event
                                            Command_Args.sender.Speaker.client_ip = Command_Args.sender.RemoteIPAddress.ToString
                                            Command_Args.sender.Speaker.Init(ClientInfo(1).Trim)
                                            Command_Args.sender.Speaker.client_name = Command_Args.sender.Name
                                        End If
                                    End If
                                End If
                            Else
                                ' Without a colon, the whole trimmed parms becomes the name. No
                                ' type, version or platform is read, and no Speaker is created.
                                Command_Args.sender.Name = Command_Args.parms.Trim
                                Global_Utils.WriteMon("HSTouch Server", "Client " & Command_Args.parms.Trim() & " (" & Command_Args.sender.RemoteIPAddress.ToString & "/" & Command_Args.sender.RemotePort.ToString & ")" & " has CONNECTED.")
                            End If
                            ' The OK reply is sent before the duplicate scan. The client therefore
                            ' sees success even when an older connection is removed right after.
                            Command_Args.sender.SendData(Command_Args.id & "|ok" & vbStx)

                            Dim Connection As ClientConnection = Nothing
                            Dim Item As DictionaryEntry
                            ' The lock keeps other threads from changing ClientTable during the
                            ' scan. Exit For follows the Remove straight away, so the enumeration
                            ' never continues over the changed table. At most one older entry is
                            ' removed per CONNECT.
                            SyncLock ClientTable.SyncRoot
                                For Each Item In ClientTable
                                    Connection = CType(Item.Value, ClientConnection)
                                    ' An entry is removed only when the name and IP match and the
                                    ' ConnectionKey differs, so the current connection is never
                                    ' removed. The older entry is only taken out of the table;
                                    ' Disconnect is not called on it here.
                                    If (Connection.Name = Command_Args.sender.Name) And (Connection.RemoteIPAddress.ToString = Command_Args.sender.RemoteIPAddress.ToString) And (Connection.ConnectionKey <> Command_Args.sender.ConnectionKey) Then
                                        Global_Utils.WriteMon("HSTouch Server", "This client was already connected, removing old connection.")
                                        ClientTable.Remove(Connection.ConnectionKey)
                                        Exit For
                                    End If
                                Next
                            End SyncLock
                        ' COMMAND_NOACK runs through exactly the same dispatch as COMMAND. Nothing
                        ' in this method treats the two differently.
                        Case "COMMAND", "COMMAND_NOACK"
                            Command_Args.sRet = ""
                            ' sRet is cleared so each handler starts with an empty reply buffer.
                            ' The tab-split fields are stored on Command_Args, so the handler
                            ' called below gets them with it. parts(0) is the verb.
                            Command_Args.parts = Split(Command_Args.cmd, vbTab)

                            WriteDebug("Client command: (" & Command_Args.sender.Name & ") REQ:" & Command_Args.parts(0).ToLower.Trim)
                            ' Every verb in this first list runs without an authentication check,
                            ' including the authenticate commands themselves. Any other verb falls
                            ' to Case Else, which requires IsAuthenticated.
                            Select Case Command_Args.parts(0).ToLower.Trim
                                Case "recognize"
                                    RecognitionPhrase(Command_Args)

                                        '****************************************************
                                        '*REMEMBER to add new commands to the list of others
                                        '****************************************************
                                Case "getcameras"
                                    OtherCommand_CamerasGetList(Command_Args)
                                Case "getinisetting"
                                    OtherCommand_GetINISetting(Command_Args)
                                Case "loadconfig"
                                    OtherCommand_LoadConfig(Command_Args)
                                Case "sendfile"
                                    OtherCommand_SendFile(Command_Args)
                                Case "message"
                                    OtherCommand_SendMessage(Command_Args)
                                Case "restartclient"
                                    OtherCommand_RestartClient(Command_Args)
                                Case "clients"
                                    OtherCommand_Clients(Command_Args)
                                Case "authenticate"
                                    OtherCommand_Authenticate(Command_Args)
                                Case "authenticateenc"
                                    OtherCommand_AuthenticateENC(Command_Args)
                                Case "debugcomm"
                                    OtherCommand_DebugComm(Command_Args)
                                Case "null"
                                    OtherCommand_Null(Command_Args)
                                Case "versions"
                                    OtherCommand_Versions(Command_Args)

                                ' An unauthenticated client that sends any verb outside the first
                                ' list is refused. An authenticated client that sends a verb
                                ' matching no inner case gets no reply.
                                Case Else
                                    ' See if another command is being requested
                                    If (Command_Args.sender.IsAuthenticated) Then
                                        Select Case Command_Args.parts(0).ToLower.Trim
                                            ' cameracontrol is accepted but does nothing here, so
                                            ' no reply is sent for it.
                                            Case "cameracontrol"

                                            Case "energygetgraph"
                                                EnergyCommand_GetGraph(Command_Args)

                                            Case "energygetgraphs"
                                                EnergyCommand_GetGraphTypes(Command_Args)

                                            Case "energygetavailabledevices"
                                                EnergyCommand_GetAvailableEnergyDevices(Command_Args)

                                            Case "energygetall"
                                                EnergyCommand_GetAll(Command_Args)

                                            Case "rssdata"
                                                OtherCommand_RSSData(Command_Args)

                                            Case "gethswebsite"
                                                OtherCommand_GetHSWebSite(Command_Args)

                                            Case "thermostatcommand"
                                                ThermCommand_ThermostatCommand(Command_Args)

                                            Case "getthermostatinfo"
                                                ThermCommand_GetThermostatInfo(Command_Args)

                                            Case "getallthermostats"
                                                ThermCommand_GetAllThermostats(Command_Args)

                                            Case "getalldevices"
                                                DeviceCommand_GetAllDevices(Command_Args)

                                            Case "getdeviceinfo"
                                                DeviceCommand_GetDeviceInfo(Command_Args)

                                            Case "getdevicevalue"
                                                DeviceCommand_GetDeviceValue(Command_Args)

                                            Case "getdevicecapistatus"
                                                DeviceCommand_GetDeviceCAPIStatus(Command_Args)

                                            Case "getdevicecapistatusall"
                                                DeviceCommand_GetDeviceCAPIStatusAll(Command_Args)

                                            Case "getdevicecontrol"
                                                DeviceCommand_GetDeviceControl(Command_Args)

                                            Case "getdevicecontrolall"
                                                DeviceCommand_GetDeviceControlAll(Command_Args)

                                            Case "getimage"
                                                OtherCommand_GetImage(Command_Args)

                                            Case "getfile"
                                                OtherCommand_GetFile(Command_Args)

                                            Case "getallevents"
                                                EventCommand_GetAllEvents(Command_Args)

                                            Case "geteventinfo"
                                                ' geteventinfo, capihandleircommand, execx10 and
                                                ' devicestatus only write a log line. The client
                                                ' receives no reply for any of them.
                                                Global_Utils.WriteMon("HSTouch Server", "geteventinfo requested, currently not supported")

                                            Case "setdevicevalue"
                                                DeviceCommand_SetDeviceValue(Command_Args)

                                            Case "setdevicestring"
                                                DeviceCommand_SetDeviceString(Command_Args)

                                            Case "capihandlestatus"
                                                DeviceCommand_CAPIHandleStatus(Command_Args)

                                            Case "cameracommand"
                                                CameraCommand(Command_Args)

                                            Case "capihandlebutton"
                                                DeviceCommand_CAPIHandleButton(Command_Args)

                                            Case "capihandleircommand"
                                                Global_Utils.WriteMon("HSTouch Server", "ERROR, capihandleircommand not implemented")

                                            Case "runscript"
                                                OtherCommand_RunScript(Command_Args)

                                            Case "getallscripts"
                                                ' getallscripts builds its reply inline: the id,
                                                ' "|", the GetScripts text, then the terminator.
                                                Command_Args.sender.SendData(Command_Args.id & "|" & GetScripts() & vbStx)

                                            Case "triggerevent"
                                                EventCommand_TriggerEvent(Command_Args)

                                            Case "execx10"
                                                Global_Utils.WriteMon("HSTouch Server", "ERROR, execx10 not implemented")
                                                Try
                                                Catch ex As Exception
                                                    Global_Utils.WriteMon("HSTouch Server Warning", "Could not execute remote command ExecX10: " & ex.Message)
                                                End Try

                                            Case "devicestatus"
                                                Global_Utils.WriteMon("HSTouch Server", "devicestatus requested, unsupported command")
                                                Try
                                                Catch ex As Exception
                                                    Global_Utils.WriteMon("HSTouch Server Warning", "Could not execute remote command DeviceStatus: " & ex.Message)
                                                End Try

                                            Case "musiccount"
                                                MusicCommand_MusicCount(Command_Args)

                                            Case "musiczonecount"
                                                MusicCommand_MusicZoneCount(Command_Args)

                                            Case "playerstatus"
                                                MusicCommand_PlayerStatus(Command_Args)

                                            Case "playercommand"
                                                MusicCommand_PlayerCommand(Command_Args)

                                            Case "playerplay"
                                                MusicCommand_PlayerPlay(Command_Args)

                                            Case "playerplaylist"
                                                MusicCommand_PlayerPlayList(Command_Args)

                                            Case "playergetlist"
                                                ' Only playergetlist has its own Catch that answers
                                                ' "id|Error". An exception in any other handler goes
                                                ' to the outer Catch, which logs it without
                                                ' replying.
                                                Try
                                                    MusicCommand_PlayerGetList(Command_Args)
                                                Catch ex As Exception
                                                    Command_Args.sender.SendData(Command_Args.id & "|" & "Error" & Chr(2))
                                                End Try

                                        End Select
                                    Else
                                        ' The refusal still carries the request id, so the client
                                        ' can match it to its request.
                                        Command_Args.sender.SendData(Command_Args.id & "|" & "Unauthorized" & Chr(2))
                                        Global_Utils.WriteMon("HSTouch Server ERROR", Command_Args.sender.Name & " command refused.  Client is not logged in.")
                                    End If
                            End Select

                        ' A disconnect request gets no reply; the connection is simply closed.
                        Case "DISCONNECT"
                            WriteDebug(Command_Args.sender.Name & " Client Requested Disconnect.")
                            Command_Args.sender.Disconnect()

                        Case Else

                    End Select
                End If
            Catch ex As Exception
                ' The message and stack trace are logged together so the failing handler can be
                ' traced.
                Global_Utils.WriteMon("HSTouch Server ERROR", "Exception in HandleRcvCommandQ(1):" & ex.Message & ":" & ex.StackTrace)
            End Try
        End Sub

        ''' <summary>
        ''' Every connected client in ClientTable that is not already flagged ReadyToRemove is
        ''' disconnected while the table lock is held. Entries are left in the table. Any exception,
        ''' including one from the enumeration itself, is swallowed without a log.
        ''' </summary>
        Protected Sub DisconnectAllClients()
            Try
                Dim Connection As ClientConnection
                Dim Item As DictionaryEntry
                SyncLock ClientTable.SyncRoot
                    For Each Item In ClientTable
                        If Not Item.Value Is Nothing Then
                            Connection = Item.Value
                            ' Connections that are already disconnected or flagged ReadyToRemove
                            ' are skipped, so Disconnect is not called on them a second time.
                            If ((Not Connection Is Nothing) AndAlso Connection.Connected) And Not Connection.ReadyToRemove Then
                                Try
                                    ' A failure on one connection is swallowed here so the loop
                                    ' goes on to the remaining clients.
                                    Connection.Disconnect()
                                Catch ex As Exception

                                End Try
                            End If
                        End If
                    Next
                End SyncLock
            Catch
            End Try
        End Sub

    End Class
End Namespace
