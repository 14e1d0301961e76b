Imports HomeSeerAPI
Imports System.Threading
Imports HSCF.Communication.ScsServices.Service
Imports HSCF.Communication.Scs.Communication.EndPoints.Tcp
Imports Scheduler
Imports System.Diagnostics
Imports System.IO
Imports System.Net

Namespace SyvoNia
''' <summary>
''' Acts as the service endpoint that speaker hosts connect to, either in process through
''' ConnectLocal or over the network through Connect. It keeps the shared RemoteHostsList table of
''' connected hosts and turns each public API call into one or more ClientQueueItem requests. A
''' single worker thread carries those requests out against the client proxies, one at a time.
''' </summary>
Public Class clsREMSpeech
    Inherits ScsService
    Implements ISpeechAPI

    ''' <summary>
    ''' The table starts with 101 slots (0 to 100) and is shared by every instance. A slot is in use
    ''' only while its valid flag is True. Connect and ConnectLocal reuse the first invalid slot and
    ''' grow the array by one when every slot is taken. Each call to New refills every slot with a
    ''' fresh RemoteHost, which wipes any hosts registered before.
    ''' </summary>
    Public Shared RemoteHostsList(100) As RemoteHost
    Dim ClientThread As System.Threading.Thread
    ''' <summary>
    ''' Producers Set this event right after they enqueue an item, which wakes the worker at once.
    ''' The worker also wakes on a 500 ms timeout, so a signal that arrives while it is busy delays
    ''' a queued item by at most half a second.
    ''' </summary>
    Dim AREV_ClientCommand As New AutoResetEvent(False)
    ''' <summary>
    ''' Each code matches exactly one client call in the Select Case of ClientThreadProc. A new code
    ''' only has an effect once a Case branch exists for it there.
    ''' </summary>
    Private Enum ClientCommands As Integer
        cmd_speak = 1
        cmd_wave = 2
        cmd_vr_changed = 3
        cmd_set_speaker = 4
        cmd_pause_audio = 5
        cmd_unpause_audio = 6
        cmd_mute_audio = 7
        cmd_unmute_audio = 8
        cmd_set_vr_state = 9
        cmd_send_message = 10
        cmd_is_busy = 11
        cmd_media_play = 12
        cmd_media_function = 13
        cmd_stop_speaking = 14
        cmd_get_volume = 15
        cmd_get_mute_status = 16
        cmd_get_listen_status = 17
        cmd_get_pause_status = 18
        cmd_get_voice_name = 19
        cmd_set_volume = 20
        cmd_start_listening = 21
        cmd_stop_listening = 22
        cmd_set_voice = 23
        cmd_set_listen_mode = 24
        cmd_get_listen_mode = 25
        cmd_set_speaking_speed = 26
    End Enum

    ''' <summary>
    ''' Carries one request to the worker thread and its answer back. The i_ fields are inputs and
    ''' the result_ fields are outputs; which of them matter depends on i_cmd. The caller enqueues
    ''' the item, signals AREV_ClientCommand, then waits on MREV_CommandCompleted before it reads a
    ''' result field.
    ''' </summary>
    Private Class ClientQueueItem
        ''' <summary>
        ''' A ManualResetEvent stays signaled once Set. So a caller that only starts waiting after
        ''' the worker has finished still returns at once instead of waiting for its timeout.
        ''' </summary>
        Public MREV_CommandCompleted As New System.Threading.ManualResetEvent(False)
        Public i_rh As RemoteHost
        Public i_cmd As ClientCommands
        Public i_txt As String = ""
        Public i_integer As Integer
        Public i_boolean As Boolean
        Public result_string As String = ""
        Public result_boolean As Boolean
        Public result_integer As Integer
    End Class
    ''' <summary>
    ''' ClientQueue_real is the backing store only. All enqueue and dequeue calls go through the
    ''' synchronized wrapper in ClientQueue, because many API threads produce items while the worker
    ''' thread consumes them.
    ''' </summary>
    Private ClientQueue_real As New Queue
    Private ClientQueue As Queue
    ''' <summary>
    ''' The wait, in milliseconds, that most API methods allow per command: 20000 ms is 20 seconds.
    ''' Speak uses its own 60000 ms (60 s) wait when asked to wait.
    ''' </summary>
    Private Const SPEAKER_CLIENT_CALL_TIMEOUT = 20000
    ''' <summary>
    ''' Id source for in-process clients. ConnectLocal hands out the current value and then
    ''' increments it, so the first call gets 10000 and the next gets 10001. Network clients get
    ''' their id from the communication layer instead.
    ''' </summary>
    Private local_clientid As Long = 10000
    ''' <summary>
    ''' Connect and ConnectLocal both lock on this object. Without it, two hosts connecting at once
    ''' could claim the same free slot or both grow the array.
    ''' </summary>
    Private ConnectLock As New Object

    Public Sub New()
        ' The wrapper has to exist before the worker thread starts, since the worker reads
        ' ClientQueue.Count as soon as it runs.
        ClientQueue = Queue.Synchronized(ClientQueue_real)

        Dim i As Integer
        For i = 0 To UBound(RemoteHostsList)
            RemoteHostsList(i) = New RemoteHost ' initialized here and invalid
        Next
        ' One thread serves every host, so commands reach clients strictly in queue order, and a
        ' client that is slow to answer holds up the commands meant for all other hosts.
        ClientThread = New Thread(AddressOf ClientThreadProc)
        ' The thread name carries the construction time, so threads from several instances can be
        ' told apart in a debugger.
        ClientThread.Name = "(System)_" & Format(Now, "dd-MMM-yyyy HH:mm:ss.ffff") & "_Speech Queue"
        ClientThread.Start()
    End Sub

    ''' <summary>
    ''' The only consumer of ClientQueue; it never returns. Each pass waits for a signal or the
    ''' timeout, then drains the queue completely and dispatches each item to its host's client
    ''' proxy. Every exception is caught inside the loop, so the thread survives a failed or
    ''' vanished client.
    ''' </summary>
    Private Sub ClientThreadProc()

        While (True)

            ' The return value is ignored: a signal and a timeout are treated the same, and both
            ' simply lead into a drain of the queue.
            AREV_ClientCommand.WaitOne(500, False)
            ' The loop re-checks Count after each item, so items enqueued during a slow client
            ' call are handled in the same pass without a new signal.
            Do
                If ClientQueue.Count > 0 Then
                    Dim item As ClientQueueItem
                    item = CType(ClientQueue.Dequeue, ClientQueueItem)

                    Try
                        ' A slot whose proxy is Nothing is dropped from the table. The completion
                        ' event is not Set in this branch, so a caller waiting on this item
                        ' returns only when its timeout runs out.
                        If item.i_rh.client Is Nothing Then
                            Call RemoveHostByClientID(item.i_rh.clientID)
                        Else
                            Try
                                Select Case item.i_cmd
                                    Case ClientCommands.cmd_speak
                                        ' Speak sends WAVE_TYPE requests through this code, which
                                        ' calls SpeakText; it does not play a file.
                                        item.i_rh.client.SpeakText(item.i_txt, False)
                                    Case ClientCommands.cmd_wave
                                        ' i_integer carries the fsize value from Speak for
                                        ' WAVE_AUDIO, and i_txt the path relative to the server
                                        ' folder.
                                        item.i_rh.client.PlayWaveFile(item.i_txt, item.i_integer)
                                    Case ClientCommands.cmd_vr_changed
                                        item.i_rh.client.VRChanged()
                                    Case ClientCommands.cmd_set_speaker
                                        item.i_rh.client.SetSpeaker(item.i_txt)
                                    Case ClientCommands.cmd_pause_audio
                                        item.i_rh.client.PauseAudio()
                                    Case ClientCommands.cmd_unpause_audio
                                        item.i_rh.client.UnPauseAudio()
                                    Case ClientCommands.cmd_mute_audio
                                        item.i_rh.client.MuteAudio()
                                    Case ClientCommands.cmd_unmute_audio
                                        item.i_rh.client.UnMuteAudio()
                                    Case ClientCommands.cmd_set_vr_state
                                        item.i_rh.client.SetVRState(item.i_txt)
                                    Case ClientCommands.cmd_send_message
                                        ' Speak sends SPEAK_TYPE requests through this code, with
                                        ' i_boolean taken from its showballoon argument.
                                        item.i_rh.client.SendMessage(item.i_txt, item.i_boolean)
                                    Case ClientCommands.cmd_is_busy
                                        ' Result fields are written here on the worker thread and
                                        ' read by the caller only after MREV_CommandCompleted is
                                        ' signaled.
                                        item.result_boolean = item.i_rh.client.IsBusy
                                    Case ClientCommands.cmd_media_play
                                        item.i_rh.client.MEDIAPlay(item.i_txt, item.i_integer)
                                    Case ClientCommands.cmd_media_function
                                        Dim s As String = ""
                                        ' i_integer holds the media_operation_values value from
                                        ' MEDIAFunction, and i_txt holds its optional parameter.
                                        s = item.i_rh.client.MEDIAFunction(item.i_integer, item.i_txt)
                                        item.result_string = s
                                    Case ClientCommands.cmd_stop_speaking
                                        item.i_rh.client.StopSpeaking()
                                    Case ClientCommands.cmd_get_volume
                                        item.result_integer = item.i_rh.client.GetVolume()
                                    Case ClientCommands.cmd_get_mute_status
                                        item.result_boolean = item.i_rh.client.GetMuteStatus()
                                    Case ClientCommands.cmd_get_listen_status
                                        item.result_boolean = item.i_rh.client.GetListenStatus()
                                    Case ClientCommands.cmd_get_pause_status
                                        item.result_integer = item.i_rh.client.GetPauseStatus()
                                    Case ClientCommands.cmd_get_voice_name
                                        item.result_string = item.i_rh.client.GetVoiceName()
                                    Case ClientCommands.cmd_set_volume
                                        item.i_rh.client.SetVolume(item.i_integer)
                                    Case ClientCommands.cmd_start_listening
                                        item.i_rh.client.StartListen()
                                    Case ClientCommands.cmd_stop_listening
                                        item.i_rh.client.StopListen()
                                    Case ClientCommands.cmd_set_voice
                                        ' The client's return value is stored, although SetVoice
                                        ' does not read it.
                                        item.result_integer = item.i_rh.client.SetVoice(item.i_txt)
                                    Case ClientCommands.cmd_set_listen_mode
                                        item.i_rh.client.SetListenMode(item.i_integer)
                                    Case ClientCommands.cmd_get_listen_mode
                                        item.result_integer = item.i_rh.client.GetListenMode()
                                    Case ClientCommands.cmd_set_speaking_speed
                                        item.result_integer = item.i_rh.client.SetSpeakingSpeed(item.i_integer)
                                End Select
                                ' Signals the waiting caller only after the result field has been
                                ' written, so the caller never reads a half-set result.
                                item.MREV_CommandCompleted.Set()

                            Catch e As Exception
                                Try
                                    ' client is not there!
                                    Call RemoveHostByClientID(item.i_rh.clientID)
                                Catch
                                End Try
                                item.MREV_CommandCompleted.Set()
                            End Try
                        End If
                    Catch
                    End Try

                End If
            Loop While ClientQueue.Count > 0


        End While

    End Sub

    Public Shared clientProxy As IFromSpeaker

    Function GetTestNumber() As Integer
        GetTestNumber = 1971
    End Function

    Function version() As Integer
        version = 10
    End Function

    ''' <summary>
    ''' Counts the slots whose valid flag is True. The implicit return variable starts at 0, so a
    ''' table with slots 0 and 3 valid returns 2, and an empty table returns 0.
    ''' </summary>
    Public Function RemoteHostsListCount() As Integer

        Dim i As Integer
        For i = 0 To UBound(RemoteHostsList)
            If RemoteHostsList(i).valid = True Then RemoteHostsListCount = RemoteHostsListCount + 1
        Next i

    End Function

    ''' <summary>
    ''' Tears down the first valid slot that has this client id. It marks the slot invalid,
    ''' disconnects the proxy, drops it, shuts down the voice-recognition object, raises the speaker
    ''' event with state 0 and refreshes the client list. Invalid slots are skipped, so a stale id
    ''' left in a reused slot cannot match. All errors are swallowed.
    ''' </summary>
    Public Sub RemoveHostByClientID(ByVal id As Long)

        Try
            Dim i As Integer
            For i = 0 To UBound(RemoteHostsList)

                If RemoteHostsList(i).clientID = id And RemoteHostsList(i).valid Then
                    ' Clearing valid first makes GetRemoteHost and the other lookups stop
                    ' returning this slot before its proxy and VR object are torn down.
                    RemoteHostsList(i).valid = False
                    Try
                        ' Errors are ignored here, since the peer may already have dropped the
                        ' connection.
                        RemoteHostsList(i).client.Disconnect
                    Catch ex As Exception
                    End Try
                    WriteMon("Speaker", "Speaker host disconnected, Name: " & RemoteHostsList(i).hostname & " IP address: " & RemoteHostsList(i).ipaddr)
                    RemoteHostsList(i).client = Nothing
                    Dim vr2 As clsVR = RemoteHostsList(i).vr
                    If vr2 IsNot Nothing Then
                        vr2.Shutdown()
                    End If
                    RemoteHostsList(i).vr = Nothing
                    Try
                        ' State 0 reports a disconnect; Connect and ConnectLocal report state 1
                        ' for a new connection.
                        SetSpeakerConnectEvent(RemoteHostsList(i).hostname, RemoteHostsList(i).instance, 0, RemoteHostsList(i).ipaddr)
                    Catch
                    End Try
                    ' Only one slot is torn down per call; ids are unique per connection, so at
                    ' most one valid slot should match.
                    Exit For
                End If

            Next i
            ' Runs even when no slot matched, so the client list is refreshed on every call.
            GetSpeakerClientList()
        Catch
        End Try

    End Sub

    ''' <summary>
    ''' Invalidates every slot whose hostname and instance match without regard to case, and does
    ''' not stop at the first match. It does not check valid and does not shut down the VR object;
    ''' Connect and ConnectLocal call vr.Shutdown themselves before calling this. A speaker event
    ''' with state 0 is raised for each match.
    ''' </summary>
    Public Sub RemoveHost(ByVal host As String, ByVal instance As String)
        Try
            Dim i As Integer
            For i = 0 To UBound(RemoteHostsList)

                If RemoteHostsList(i).hostname.ToUpper = host.ToUpper And RemoteHostsList(i).instance.ToUpper = instance.ToUpper Then
                    RemoteHostsList(i).valid = False
                    RemoteHostsList(i).client = Nothing
                    ' notify
                    Try
                        SetSpeakerConnectEvent(host, instance, 0, RemoteHostsList(i).ipaddr)
                    Catch ex As Exception
                    End Try


                End If

            Next i
            Call GetSpeakerClientList() ' update UI
        Catch
        End Try

    End Sub
     
    ''' <summary>
    ''' In-process connection path: the client's callback interface arrives directly as hostapi
    ''' instead of through the network layer. On success it returns the new client id as a string;
    ''' on failure it returns "" or a message. Callers tell the two apart by the content of the
    ''' string, because no exception ever leaves this method.
    ''' </summary>
    Public Function ConnectLocal(hostname As String, instance As String, ipaddr As String, user As String, pw As String, hostapi As IFromSpeaker) As String Implements ISpeechAPI.ConnectLocal

        SyncLock ConnectLock

            Try ' there should never be an error raised out of here!

                ' Without a callback interface nothing can be sent to the host, so it returns ""
                ' and no slot is taken.
                If hostapi Is Nothing Then
                    ConnectLocal = ""
                    Exit Function
                End If


                ' connect this host to the server

                Dim l As DictionaryEntry
                Dim u As Users

                Dim sp_entry As HomeSeerAPI.RemoteHost

                Dim enumer As IDictionaryEnumerator

                Dim valid_user As Boolean = False
                ' An empty user name is refused here, before the subnet check below, so it is
                ' refused even when gNoPW192 would let the address in.
                If String.IsNullOrEmpty(user) Then
                    WriteMon("Error", "A speaker client connection was attempted from address " & ipaddr & " with an empty/null user name specified.")
                    ConnectLocal = "A speaker client connection was attempted from address " & ipaddr & " with an empty/null user name specified."
                    Exit Function
                End If
                ' A user matches only when both the name and the password are equal and the user's
                ' rights include either the normal or the admin bit. A user with only other rights
                ' bits is refused even with the right password.
                enumer = SyvoNia.Global_Lists.UserList.GetEnumerator

                While enumer.MoveNext
                    l = enumer.Current
                    u = l.Value
                    If u.username = user And u.password = pw And ((u.Rights And USER_RIGHTS_NORMAL) = USER_RIGHTS_NORMAL Or (u.Rights And USER_RIGHTS_ADMIN) = USER_RIGHTS_ADMIN) Then valid_user = True : Exit While
                End While

                ' When gNoPW192 is set, a caller whose reported ipaddr lies in the server's own
                ' subnet is accepted whatever its credentials. This path trusts the address given
                ' as an argument; Connect uses the transport's address instead.
                If gNoPW192 Then
                    If Global_Utils.SameSubnet(gHostIP, Global_Utils.NetMask2IPPrefix(gHostSubnetMask), ipaddr) Then
                        valid_user = True
                    End If
                End If


                If valid_user = False Then
                    WriteMon("Warning", "Speaker host connection refused from " & ipaddr & " User: " & user & " User does not exist, does not have adequate rights, or the password is incorrect.")
                    Return "Not Authorized"
                End If

                sp_entry = New HomeSeerAPI.RemoteHost
                sp_entry.client = hostapi
                ' The id is taken before the increment, and ConnectLock keeps two callers from
                ' getting the same value.
                sp_entry.clientID = local_clientid : local_clientid += 1
                sp_entry.ipaddr = ipaddr
                Dim i As Integer
                ' Names are stored in upper case because the lookup methods compare the stored
                ' name with host.ToUpper and instance.ToUpper.
                sp_entry.hostname = hostname.ToUpper
                sp_entry.instance = instance.ToUpper

                ' if there is already an entry then delete it

                For i = 0 To UBound(RemoteHostsList)

                    ' A valid slot with the same hostname, instance and IP address is shut down
                    ' and invalidated before the new slot is added, so a host that reconnects does
                    ' not appear twice. Connect matches on hostname and instance only.
                    If RemoteHostsList(i).valid Then
                        If RemoteHostsList(i).hostname.ToUpper = sp_entry.hostname.ToUpper And RemoteHostsList(i).instance.ToUpper = sp_entry.instance.ToUpper And RemoteHostsList(i).ipaddr = sp_entry.ipaddr Then
                            RemoteHostsList(i).vr.Shutdown()
                            RemoveHost(RemoteHostsList(i).hostname, RemoteHostsList(i).instance)
                        End If

                    End If
                Next i

                Dim added As Boolean

                ' The first pass takes the first invalid slot. If none is free, the array grows by
                ' one fresh slot and the loop runs again; the second pass then finds the new slot.
                ' For example, with 101 slots all valid, the array becomes 102 long and slot 101
                ' is filled.
                While True
                    added = False
                    For i = 0 To UBound(RemoteHostsList)
                        If Not RemoteHostsList(i).valid Then
                            RemoteHostsList(i).client = sp_entry.client
                            RemoteHostsList(i).clientID = sp_entry.clientID
                            RemoteHostsList(i).hostname = sp_entry.hostname.Trim.ToUpper
                            RemoteHostsList(i).ipaddr = sp_entry.ipaddr.Trim
                            RemoteHostsList(i).instance = sp_entry.instance
                            ' The VR object is named with the hostname and instance as passed in,
                            ' in their original case, while the slot stores them in upper case.
                            Dim vr As New clsVR(hostname & ":" & instance)
                            RemoteHostsList(i).vr = vr
                            RemoteHostsList(i).vr.InitVoiceRec(hostname & ":" & instance)
                            ' valid is set only after the proxy, the names and the started VR
                            ' object are in place, so lookups that test valid never see a
                            ' half-filled slot.
                            RemoteHostsList(i).valid = True
                            added = True
                            Exit For
                        End If
                    Next i
                    If added Then Exit While
                    i = UBound(RemoteHostsList)
                    ReDim Preserve RemoteHostsList(i + 1)
                    RemoteHostsList(i + 1) = New RemoteHost

                End While

                ' Stops a pending SpeakFromClient drain; the timer is a field created with New, so
                ' it is never Nothing here.
                ClientSpeechTimer.Enabled = False

                WriteMon("Speaker", "Speaker host added (L), Name: " & hostname & " Instance: " & instance & " IP address: " & sp_entry.ipaddr)
                ' State 1 reports the new connection, the counterpart of state 0 in the removal
                ' methods.
                SetSpeakerConnectEvent(sp_entry.hostname, sp_entry.instance, 1, sp_entry.ipaddr)

                Call GetSpeakerClientList() ' update UI

                Return sp_entry.clientID.ToString


            Catch ex As Exception
                WriteMon("Error", "Speaker host attempted to connect: " & ex.Message)
                Return ex.Message
            End Try

        End SyncLock

    End Function

    ''' <summary>
    ''' Removal goes by the id returned from ConnectLocal; unknown ids change nothing.
    ''' </summary>
    Public Sub DisconnectLocal(ByVal client_id As Long) Implements ISpeechAPI.DisconnectLocal

        Try
            RemoveHostByClientID(client_id)
        Catch
        End Try

    End Sub

    ''' <summary>
    ''' Network connection path. The callback proxy and client id come from CurrentClient, the
    ''' session that made this service call, and a Disconnected handler is attached so the slot is
    ''' freed when the session drops. It returns "" on success and a message on any refusal or
    ''' error.
    ''' </summary>
    Public Function [Connect](ByVal hostname As String, ByVal instance As String, ByVal ipaddr As String, user As String, pw As String) As String Implements ISpeechAPI.Connect

        SyncLock ConnectLock

            Try ' there should never be an error raised out of here!


                ' connect this host to the server

                Dim l As DictionaryEntry
                Dim u As Users

                Dim sp_entry As HomeSeerAPI.RemoteHost

                Dim enumer As IDictionaryEnumerator

                Dim valid_user As Boolean = False

                Dim haddr As IPAddress = Nothing
                ' A Nothing address becomes "", which TryParse rejects, so a missing address is
                ' refused with a message rather than causing an exception.
                If (ipaddr Is Nothing) Then ipaddr = ""
                ' Only a numeric IPv4 or IPv6 literal passes; a hostname in this argument is
                ' refused.
                If Not IPAddress.TryParse(ipaddr, haddr) Then
                    WriteMon("Error", "A speaker client connection was attempted from an invalid IP address: " & ipaddr)
                    Return "A speaker client connection was attempted from an invalid IP address: " & ipaddr
                End If

                If String.IsNullOrEmpty(user) Then
                    WriteMon("Error", "A speaker client connection was attempted from address " & ipaddr & " with an empty/null user name specified.")
                    Return "A speaker client connection was attempted from address " & ipaddr & " with an empty/null user name specified."
                End If
                enumer = SyvoNia.Global_Lists.UserList.GetEnumerator

                While enumer.MoveNext
                    l = enumer.Current
                    u = l.Value
                    If u.username = user And u.password = pw And ((u.Rights And USER_RIGHTS_NORMAL) = USER_RIGHTS_NORMAL Or (u.Rights And USER_RIGHTS_ADMIN) = USER_RIGHTS_ADMIN) Then valid_user = True : Exit While
                End While

                ' The subnet test uses the address the transport reports, not the ipaddr argument.
                ' Everything from the first colon on is cut off to drop the port, so
                ' "address:port" becomes "address".
                Dim realaddr As String = CurrentClient.ipaddress
                If realaddr.Contains(":") Then realaddr = realaddr.Substring(0, realaddr.IndexOf(":"))
                ' When gNoPW192 is set, a session from the server's own subnet, or from any entry
                ' of the comma-separated gWebSubnets list, jumps to Validated and skips the
                ' valid_user check below.
                If gNoPW192 AndAlso Not String.IsNullOrEmpty(realaddr) Then
                    Try
                        Dim k As Int16 = 0
                        If Global_Utils.SameSubnet(gHostIP, Global_Utils.NetMask2IPPrefix(gHostSubnetMask), realaddr) Then
                            GoTo Validated
                        End If
                        If gWebSubnets IsNot Nothing AndAlso gWebSubnets.Trim <> "" Then
                            ' FixSubnet turns each list entry into an array, indexed by
                            ' cFixSubnetEnums, that holds the subnet and its prefix length.
                            Dim allowableSubnets() As String = Split(gWebSubnets, ",")
                            For k = 0 To UBound(allowableSubnets)
                                Dim sa As Array = Global_Utils.FixSubnet(allowableSubnets(k))
                                If SameSubnet(sa(cFixSubnetEnums.cSubNet_const), sa(cFixSubnetEnums.cNetworkPrefix_const), realaddr) Then
                                    GoTo Validated
                                End If
                            Next
                        End If
                    Catch ex As Exception
                        WriteMon("Error", "Error determining local subnet status of " & ipaddr & " in Speaker Connect, " & ex.Message)
                        Return "Error determining local subnet status of " & ipaddr & " in Speaker Connect, " & ex.Message
                    End Try

                End If
                If valid_user = False Then
                    WriteMon("Warning", "Speaker host connection refused from " & ipaddr & " User: " & user & " User does not exist, does not have adequate rights, or the password is incorrect.")
                    Return "Not Authorized"
                End If
' Reached either by falling through after the credential check or by a GoTo from the subnet
' bypass; both paths register the host the same way.
Validated:
                sp_entry = New HomeSeerAPI.RemoteHost
                Dim thisClient As IScsServiceClient = CurrentClient
                ' This proxy is how the worker thread later calls methods on the remote speaker
                ' host.
                sp_entry.client = thisClient.GetClientProxy(Of IFromSpeaker)()
                ' This transport id is what Client_Disconnected later passes to
                ' RemoveHostByClientID to find the slot.
                sp_entry.clientID = thisClient.ClientId
                ' track client when disconnects

                AddHandler thisClient.Disconnected, AddressOf Client_Disconnected

                sp_entry.ipaddr = ipaddr

                Dim i As Integer
                sp_entry.hostname = hostname.ToUpper
                sp_entry.instance = instance.ToUpper

                ' if there is already an entry then delete it

                For i = 0 To UBound(RemoteHostsList)

                    If RemoteHostsList(i).valid Then
                        ' Unlike ConnectLocal, the IP address is not compared here, so a host
                        ' reconnecting from a new address replaces its old slot.
                        If RemoteHostsList(i).hostname.ToUpper = sp_entry.hostname.ToUpper And RemoteHostsList(i).instance.ToUpper = sp_entry.instance.ToUpper Then
                            RemoteHostsList(i).vr.Shutdown()
                            RemoveHost(RemoteHostsList(i).hostname, RemoteHostsList(i).instance)
                        End If

                    End If
                Next i

                Dim added As Boolean

                While True
                    added = False
                    For i = 0 To UBound(RemoteHostsList)
                        If Not RemoteHostsList(i).valid Then
                            RemoteHostsList(i).client = sp_entry.client
                            RemoteHostsList(i).clientID = sp_entry.clientID
                            RemoteHostsList(i).hostname = sp_entry.hostname.Trim.ToUpper
                            RemoteHostsList(i).ipaddr = sp_entry.ipaddr.Trim
                            RemoteHostsList(i).instance = sp_entry.instance
                            Dim vr As New clsVR(hostname & ":" & instance)
                            RemoteHostsList(i).vr = vr
                            RemoteHostsList(i).vr.InitVoiceRec(hostname & ":" & instance)
                            RemoteHostsList(i).valid = True
                            added = True
                            Exit For
                        End If
                    Next i
                    If added Then Exit While
                    i = UBound(RemoteHostsList)
                    ReDim Preserve RemoteHostsList(i + 1)
                    RemoteHostsList(i + 1) = New RemoteHost

                End While

                ' Ensures the speech timer exists before it is disabled.
                If ClientSpeechTimer Is Nothing Then ClientSpeechTimer = New Timers.Timer
                ClientSpeechTimer.Enabled = False

                WriteMon("Speaker", "Speaker host added (R), Name: " & hostname & " Instance: " & instance & " IP address: " & sp_entry.ipaddr)
                SetSpeakerConnectEvent(sp_entry.hostname, sp_entry.instance, 1, sp_entry.ipaddr)

            Catch ex As Exception
                WriteMon("Error", "Speaker host attempted to connect: " & ex.Message)
                Return ex.Message
            End Try

        End SyncLock

        ' Success returns "", unlike ConnectLocal, which returns the client id.
        Return ""

    End Function

    ''' <summary>
    ''' Called by the transport when a session ends. It frees the host's slot by client id before it
    ''' disconnects the session, so no command is dispatched to that proxy afterwards. Errors are
    ''' logged as warnings only.
    ''' </summary>
    Private Sub Client_Disconnected(ByVal sender As Object, ByVal e As EventArgs)

        Try
            Dim client As IScsServiceClient = CType(sender, IScsServiceClient)
            RemoveHostByClientID(client.ClientId)
            client.Disconnect()
            client = Nothing
        Catch ex As Exception
            WriteMon("Warning", "In detection of speaker client disconnect: " & ex.Message)
            ' not sure that I care about any errors here
        End Try

    End Sub

    ''' <summary>
    ''' Compares the hostname and instance without regard to case, and only against valid slots.
    ''' </summary>
    Public Function IsHostConnected(ByVal host As String, ByVal instance As String) As Boolean Implements ISpeechAPI.IsHostConnected

        Dim i As Integer
        Try

            For i = 0 To UBound(RemoteHostsList)

                If RemoteHostsList(i).valid Then

                    If RemoteHostsList(i).hostname.ToLower = host.ToLower And RemoteHostsList(i).instance.ToLower = instance.ToLower Then
                        Return True
                    End If
                End If

            Next i
        Catch ex As Exception
            Return True ' for now return true so that old DLL's don't get zapped during an upgrade
        End Try

        Return False

    End Function

    ''' <summary>
    ''' Sends one notification to a single host and waits up to 20 seconds for it. A host whose slot
    ''' is no longer valid gets nothing, and errors are ignored.
    ''' </summary>
    Public Sub VRChanged(ByVal rh As HomeSeerAPI.RemoteHost)

        If rh.valid Then
            Try
                Dim item As New ClientQueueItem
                item.i_rh = rh
                item.i_cmd = ClientCommands.cmd_vr_changed
                ClientQueue.Enqueue(item)
                AREV_ClientCommand.Set()
                item.MREV_CommandCompleted.WaitOne(SPEAKER_CLIENT_CALL_TIMEOUT, False)

            Catch
            End Try
        End If

    End Sub

    ''' <summary>
    ''' Parses a comma-separated target list into HostItem entries. "name:instance" gives the name
    ''' trimmed and in upper case plus the instance as written. "name" alone gives instance "*". An
    ''' empty token gives "*" for both. For example "Kitchen:Main,Office" gives (KITCHEN, Main) and
    ''' (OFFICE, *). An empty string splits into one empty token, so it means every host.
    ''' </summary>
    Private Function GetHostsList(ByVal host_instance As String) As Collection Implements ISpeechAPI.GetHostsList

        '"hostname" = all instances, "hostname:instance" = a specific instance

        Dim rc As New Collection
        Dim hosts() As String
        Dim i As Integer
        Dim h As String = ""
        Dim hi As HostItem

        Try
            hosts = Split(host_instance, ",")
            For i = 0 To UBound(hosts)
                h = hosts(i)
                hi = New HostItem
                If h <> "" Then
                    If InStr(h, ":") Then
                        ' Only the first two parts are used, so "a:b:c" gives instance "b".
                        Dim s2() As String = h.Split(New Char() {CChar(":")})
                        hi.host = s2(0).Trim.ToUpper
                        ' The instance is neither trimmed nor upper-cased here; GetRemoteHost
                        ' upper-cases it when comparing, but surrounding spaces stay.
                        hi.instance = s2(1)
                        rc.Add(hi)
                    Else
                        hi.host = h.Trim.ToUpper
                        hi.instance = "*"
                        rc.Add(hi)
                    End If
                Else
                    hi.host = "*"
                    hi.instance = "*"
                    rc.Add(hi)
                End If

            Next

        Catch ex As Exception
            WriteMon("Error", "In GetHostList: " & ex.Message)
        End Try

        Return rc

    End Function

    ''' <summary>
    ''' Each HostItem is resolved to its matching slots, and one request per slot is queued and
    ''' waited for, one after another. Ten matched hosts that do not answer can therefore block the
    ''' caller for up to ten times 20 seconds. Errors per host are ignored, and most methods below
    ''' follow the same pattern.
    ''' </summary>
    Public Sub SetSpeaker(ByVal speaker_name As String, ByVal host_instance As String) Implements ISpeechAPI.SetSpeaker

        Dim sp_hosts As Collection = GetHostsList(host_instance)

        Dim sp_hl As Collection

        For Each h As HostItem In sp_hosts
            sp_hl = GetRemoteHost(h.host, h.instance)
            For Each sp_entry As HomeSeerAPI.RemoteHost In sp_hl
                Try
                    Dim item As New ClientQueueItem
                    item.i_rh = sp_entry
                    item.i_txt = speaker_name
                    item.i_cmd = ClientCommands.cmd_set_speaker
                    ClientQueue.Enqueue(item)
                    AREV_ClientCommand.Set()
                    item.MREV_CommandCompleted.WaitOne(SPEAKER_CLIENT_CALL_TIMEOUT, False)
                Catch ex As Exception
                End Try
            Next
        Next

    End Sub

    ''' <summary>
    ''' The return value is the client's answer from the last host processed. It is 0 when no host
    ''' matches, since the implicit return variable is never assigned then.
    ''' </summary>
    Public Function SetSpeakingSpeed(speed As Integer, ByVal host_instance As String) As Integer Implements ISpeechAPI.SetSpeakingSpeed

        Dim sp_hosts As Collection = GetHostsList(host_instance)

        Dim sp_hl As Collection

        For Each h As HostItem In sp_hosts
            sp_hl = GetRemoteHost(h.host, h.instance)
            For Each sp_entry As HomeSeerAPI.RemoteHost In sp_hl
                Try
                    Dim item As New ClientQueueItem
                    item.i_rh = sp_entry
                    item.i_integer = speed
                    item.i_cmd = ClientCommands.cmd_set_speaking_speed
                    ClientQueue.Enqueue(item)
                    AREV_ClientCommand.Set()
                    item.MREV_CommandCompleted.WaitOne(SPEAKER_CLIENT_CALL_TIMEOUT, False)
                    SetSpeakingSpeed = item.result_integer
                Catch ex As Exception
                End Try
            Next
        Next

    End Function

    ''' <summary>
    ''' Pauses every matching host in turn, waiting up to 20 seconds for each.
    ''' </summary>
    Public Sub PauseAudio(ByVal host_instance As String) Implements ISpeechAPI.PauseAudio

        Dim sp_hosts As Collection = GetHostsList(host_instance)
        Dim sp_hl As Collection

        For Each h As HostItem In sp_hosts
            sp_hl = GetRemoteHost(h.host, h.instance)
            For Each sp_entry As HomeSeerAPI.RemoteHost In sp_hl
                Try
                    Dim item As New ClientQueueItem
                    item.i_rh = sp_entry
                    item.i_cmd = ClientCommands.cmd_pause_audio
                    ClientQueue.Enqueue(item)
                    AREV_ClientCommand.Set()
                    item.MREV_CommandCompleted.WaitOne(SPEAKER_CLIENT_CALL_TIMEOUT, False)
                Catch ex As Exception
                End Try
            Next
        Next

    End Sub

    ''' <summary>
    ''' Resumes every matching host in turn, waiting up to 20 seconds for each.
    ''' </summary>
    Public Sub UnPauseAudio(ByVal host_instance As String) Implements ISpeechAPI.UnPauseAudio

        Dim sp_hosts As Collection = GetHostsList(host_instance)
        Dim sp_hl As Collection

        For Each h As HostItem In sp_hosts
            sp_hl = GetRemoteHost(h.host, h.instance)
            For Each sp_entry As HomeSeerAPI.RemoteHost In sp_hl
                Try
                    Dim item As New ClientQueueItem
                    item.i_rh = sp_entry
                    item.i_cmd = ClientCommands.cmd_unpause_audio
                    ClientQueue.Enqueue(item)
                    AREV_ClientCommand.Set()
                    item.MREV_CommandCompleted.WaitOne(SPEAKER_CLIENT_CALL_TIMEOUT, False)
                Catch ex As Exception
                End Try
            Next
        Next

    End Sub

    ''' <summary>
    ''' Mutes every matching host in turn; nothing is reported back to the caller.
    ''' </summary>
    Public Sub MuteAudio(ByVal host_instance As String) Implements ISpeechAPI.MuteAudio

        Dim sp_hosts As Collection = GetHostsList(host_instance)
        Dim sp_hl As Collection

        For Each h As HostItem In sp_hosts
            sp_hl = GetRemoteHost(h.host, h.instance)
            For Each sp_entry As HomeSeerAPI.RemoteHost In sp_hl
                Try
                    Dim item As New ClientQueueItem
                    item.i_rh = sp_entry
                    item.i_cmd = ClientCommands.cmd_mute_audio
                    ClientQueue.Enqueue(item)
                    AREV_ClientCommand.Set()
                    item.MREV_CommandCompleted.WaitOne(SPEAKER_CLIENT_CALL_TIMEOUT, False)
                Catch ex As Exception
                End Try
            Next
        Next

    End Sub

    ''' <summary>
    ''' Unmutes every matching host in turn; nothing is reported back to the caller.
    ''' </summary>
    Public Sub UnMuteAudio(ByVal host_instance As String) Implements ISpeechAPI.UnMuteAudio

        Dim sp_hosts As Collection = GetHostsList(host_instance)
        Dim sp_hl As Collection

        For Each h As HostItem In sp_hosts
            sp_hl = GetRemoteHost(h.host, h.instance)
            For Each sp_entry As HomeSeerAPI.RemoteHost In sp_hl
                Try
                    Dim item As New ClientQueueItem
                    item.i_rh = sp_entry
                    item.i_cmd = ClientCommands.cmd_unmute_audio
                    ClientQueue.Enqueue(item)
                    AREV_ClientCommand.Set()
                    item.MREV_CommandCompleted.WaitOne(SPEAKER_CLIENT_CALL_TIMEOUT, False)
                Catch ex As Exception
                End Try
            Next
        Next

    End Sub

    ''' <summary>
    ''' Sends the state string unchanged to each matching host's client, which interprets it.
    ''' </summary>
    Public Sub SetVRState(ByVal state As String, ByVal host_instance As String) Implements ISpeechAPI.SetVRState

        Dim sp_hosts As Collection = GetHostsList(host_instance)
        Dim sp_hl As Collection

        For Each h As HostItem In sp_hosts
            sp_hl = GetRemoteHost(h.host, h.instance)
            For Each sp_entry As HomeSeerAPI.RemoteHost In sp_hl
                Try
                    Dim item As New ClientQueueItem
                    item.i_rh = sp_entry
                    item.i_txt = state
                    item.i_cmd = ClientCommands.cmd_set_vr_state
                    ClientQueue.Enqueue(item)
                    AREV_ClientCommand.Set()
                    item.MREV_CommandCompleted.WaitOne(SPEAKER_CLIENT_CALL_TIMEOUT, False)
                Catch ex As Exception
                End Try
            Next
        Next

    End Sub

    ''' <summary>
    ''' Collects the valid slots matching one host and instance pattern, where "*" is a wildcard.
    ''' The host may be given as a name, compared in upper case, or as an exact IP address string,
    ''' and "localhost" maps to gThisHostName. For example ("*", "MAIN") returns every host's MAIN
    ''' instance. A slot that satisfies several rules is still added only once, because a single
    ''' match flag decides.
    ''' </summary>
    Public Function GetRemoteHost(ByVal host As String, ByVal instance As String) As Collection Implements ISpeechAPI.GetRemoteHost

        ' if instance is "*" that is the wildcard to get all instances
        ' if host is "*" that is the wildcard to get all instances on all hosts

        ' will return empty collect if there are no matches

        Dim rc As New Collection

        ' Only the literal "localhost", in any case, is mapped to this server's host name; other
        ' loopback forms are compared as given.
        If LCase(host) = "localhost" Then
            host = gThisHostName
        End If

        Dim sp_entry As HomeSeerAPI.RemoteHost
        Dim i As Integer
        Dim match As Boolean

        For i = 0 To UBound(RemoteHostsList)

            Try
                sp_entry = RemoteHostsList(i)
                If sp_entry.valid Then
                    match = False
                    ' check for all hosts, all instances
                    If host = "*" And instance = "*" Then
                        match = True
                    End If
                    ' The stored instance is already in upper case, so only the argument needs
                    ' ToUpper for a case-insensitive match.
                    If host = "*" And sp_entry.instance = instance.ToUpper Then
                        ' specific instance, all hosts, could have multiple returns
                        match = True
                    End If
                    ' check of specific host by name or IP, all instances
                    If (sp_entry.hostname = host.ToUpper Or sp_entry.ipaddr = host) And instance = "*" Then
                        match = True
                    End If
                    ' check of specific host by name or IP and instance
                    If (sp_entry.hostname = host.ToUpper Or sp_entry.ipaddr = host) And sp_entry.instance = instance.ToUpper Then
                        match = True
                    End If
                    ' The collection holds the same objects as the table, so callers that change
                    ' SpeakingCount or LastBusyCheck on an entry change the slot itself.
                    If match = True Then rc.Add(sp_entry)
                End If
            Catch
            End Try
        Next

        GetRemoteHost = rc

    End Function

    ''' <summary>
    ''' One speech request from a client, held until the timer replays it through hsiface.Speak.
    ''' </summary>
    Private Class ClientSpeechItem
        Public txt As String
        Public host As String
    End Class
    ''' <summary>
    ''' Synchronized, because SpeakFromClient enqueues on the caller's thread while the timer drains
    ''' on a thread-pool thread.
    ''' </summary>
    Private ClientSpeechQ As Queue = Queue.Synchronized(New Queue)
    Private WithEvents ClientSpeechTimer As New Timers.Timer

    ''' <summary>
    ''' Returns at once: the text is queued and the timer is armed to fire after 10 ms. Several
    ''' calls within those 10 ms are spoken in one Elapsed pass, in the order they arrived.
    ''' </summary>
    Public Sub SpeakFromClient(ByVal txt As String, ByVal host As String) ' created for client (mciSendString) calls

        Dim cq As New ClientSpeechItem
        cq.txt = txt
        cq.host = host
        ClientSpeechQ.Enqueue(cq)
        ClientSpeechTimer.Interval = 10
        ClientSpeechTimer.Enabled = True

    End Sub

    ''' <summary>
    ''' The timer is disabled before the queue is drained. An item enqueued during the drain is
    ''' either picked up by this loop or re-arms the timer through SpeakFromClient, so none is left
    ''' behind.
    ''' </summary>
    Private Sub ClientSpeechTimer_Elapsed(ByVal sender As Object, ByVal e As System.Timers.ElapsedEventArgs) Handles ClientSpeechTimer.Elapsed

        ClientSpeechTimer.Enabled = False
        Do While ClientSpeechQ.Count > 0
            Try
                Dim cq As ClientSpeechItem = CType(ClientSpeechQ.Dequeue, ClientSpeechItem)
                ' A failure on one item is ignored, so the rest of the queue is still spoken.
                hsiface.Speak(cq.txt, False, cq.host)
            Catch ex As Exception
            End Try
        Loop

    End Sub

    ''' <summary>
    ''' Resolves the target hosts from host_Specified, or from gDefaultSpeakerClients when that is
    ''' blank, and queues one request per matching slot by mtype. After the client loop it also runs
    ''' a local script with the text. It returns SP_OTHER on the first error. Otherwise the result
    ''' is SP_OK if any client got a request, or the default return value if none did.
    ''' </summary>
    Public Function Speak(ByVal txt As String, ByVal wait As Boolean, host_Specified As String, ByVal mtype As speak_type_values, showballoon As Boolean, ByVal fsize As Integer) As HomeSeerAPI.speak_error_values Implements HomeSeerAPI.ISpeechAPI.Speak

        ' fsize 09/08/05
        ' if fsize = 0 then it will play the entire file else it will play fsize bytes from the file.

        Dim sp_hosts As Collection = Nothing

        Try

            ' Speech and Wave use this call
            ' input param is  "hostname1,hostname2..." this is a list of configured hosts
            ' rules:
            '   if empty list then it applies to all hosts/instances (the ones connected)
            ' Speech:
            '   search client items for a matching hostname and instance the connected
            ' Wave:
            '   if hostname is "Server" then interface with the server sound device
            '   otherwise interface with remote host sound

            If gDefaultSpeakerClients Is Nothing Then gDefaultSpeakerClients = ""
            ' Nothing is treated as blank, which selects the default list; a blank default list
            ' then parses to the single wildcard entry.
            If host_Specified Is Nothing Then host_Specified = ""

            If host_Specified.Trim <> "" Then
                sp_hosts = GetHostsList(host_Specified)

            Else
                sp_hosts = GetHostsList(gDefaultSpeakerClients) ' they are configured to default

            End If

        Catch e As Exception
            WriteMon("Error", "In REMSpeech Speak, host list processing: " & e.Message)
            Return speak_error_values.SP_OTHER
        End Try

        Dim sp_h As HostItem
        Dim sp_hl As Collection
        Dim sp_entry As HomeSeerAPI.RemoteHost

        ' useparam1 is False only when the list is exactly one "*:*" entry, and then every host
        ' GetRemoteHost returns is used. Otherwise each entry is checked again against its
        ' HostItem without regard to case. Because that check compares hostnames only, a HostItem
        ' given as an IP address matches slots in GetRemoteHost but is skipped here.
        Dim useparam1 As Boolean = False

        Try
            useparam1 = True
            If sp_hosts.Count = 1 Then
                ' Collection indexes start at 1, so this reads the only entry.
                sp_h = sp_hosts(1)
                If sp_h.host.Trim = "*" And sp_h.instance.Trim = "*" Then
                    useparam1 = False
                End If
            End If
            For Each sp_h In sp_hosts
                sp_hl = GetRemoteHost(sp_h.host, sp_h.instance)
                For Each sp_entry In sp_hl

                    ' check to see if this client entry should be used

                    Dim status As Boolean = False

                    If useparam1 Then
                        If sp_h.host.Trim = "*" And sp_h.instance.Trim = "*" Then
                            status = True
                        Else
                            If sp_h.host.Trim = "*" Then
                                ' then check instance
                                If sp_h.instance.Trim.ToLower = sp_entry.instance.Trim.ToLower Then status = True
                            Else
                                If sp_h.instance.Trim = "*" Then
                                    ' wildcard instance
                                    If sp_h.host.Trim.ToLower = sp_entry.hostname.Trim.ToLower Then status = True
                                Else
                                    ' if we are here then there is a specfic host and instance in the parameter
                                    If sp_h.host.Trim.ToLower = sp_entry.hostname.Trim.ToLower And sp_h.instance.Trim.ToLower = sp_entry.instance.Trim.ToLower Then status = True
                                End If
                            End If
                        End If
                    Else
                        ' this is the case when none were specified in the parameter.
                        ' this is when there are no entries in the configuration list
                        ' or, the host config list equals the default hosts list
                        ' in this case, use what was passed in for the hosts list
                        ' not sure about this in the wave case, but it will not hurt
                        status = True ' make sure that the host is running and has a correct audio device else nothing will happen
                    End If


                    If Not status Then Continue For

                    Try
                        ' SPEAK_TYPE goes to the client as cmd_send_message, with the balloon
                        ' flag. WAVE_TYPE goes as cmd_speak, and WAVE_AUDIO goes as cmd_wave. Only
                        ' the two wave types count toward SpeakingCount.
                        If mtype = speak_type_values.SPEAK_TYPE Then
  
                            Dim item As New ClientQueueItem
                            item.i_rh = sp_entry
                            item.i_txt = txt
                            item.i_boolean = showballoon
                            item.i_cmd = ClientCommands.cmd_send_message
                            ClientQueue.Enqueue(item)
                            AREV_ClientCommand.Set()
                            ' Without wait the request is fire-and-forget, and the next host is
                            ' served at once. With wait, each host may take up to 60 seconds.
                            If wait Then item.MREV_CommandCompleted.WaitOne(60000, False)

                        Else
                            If mtype = speak_type_values.WAVE_TYPE Then
                                ' SpeakingCount is raised and LastBusyCheck stamped under the
                                ' slot's lock before the request is queued. SpeakDone, WaveDone
                                ' and IsSpeaking bring the count back down. Level 0 pairs with
                                ' SpeakDone's off event, and level 100 pairs with WaveDone's.
                                SyncLock sp_entry.Lock
                                    sp_entry.SpeakingCount += 1
                                    sp_entry.LastBusyCheck = Now
                                End SyncLock
                                Call SetAudioEvent(True, 0, sp_entry.hostname, sp_entry.instance)
                                Dim item As New ClientQueueItem
                                item.i_rh = sp_entry
                                item.i_cmd = ClientCommands.cmd_speak
                                item.i_txt = txt
                                ClientQueue.Enqueue(item)
                                AREV_ClientCommand.Set()
                                If wait Then item.MREV_CommandCompleted.WaitOne(60000, False)
                            Else
                                If mtype = speak_type_values.WAVE_AUDIO Then
                                    SyncLock sp_entry.Lock
                                        sp_entry.SpeakingCount += 1
                                        sp_entry.LastBusyCheck = Now
                                    End SyncLock
                                    Call SetAudioEvent(True, 100, sp_entry.hostname, sp_entry.instance)
                                    Dim item As New ClientQueueItem
                                    item.i_rh = sp_entry
                                    item.i_cmd = ClientCommands.cmd_wave
                                    Dim txt2 As String = txt
                                    ' A path under the server folder is sent relative to it.
                                    ' FixPath(gExePath) & "\wave\a.wav" becomes "\wave\a.wav"
                                    ' after Replace, and then "wave\a.wav" once the leading
                                    ' separator is removed.
                                    If txt2.StartsWith(FixPath(gExePath)) Then
                                        txt2 = txt2.Replace(FixPath(gExePath), "")
                                        If txt2.StartsWith("\") Or txt2.StartsWith("/") Then txt2 = txt2.Substring(1)
                                    End If
                                    item.i_txt = txt2
                                    item.i_integer = fsize
                                    ClientQueue.Enqueue(item)
                                    AREV_ClientCommand.Set()
                                    If wait Then item.MREV_CommandCompleted.WaitOne(60000, False)
                                End If
                            End If
                        End If


                    Catch ex As Exception
                        WriteMon("Error", "In REMSpeech Speak: " & ex.Message)
                        If mtype = speak_type_values.WAVE_TYPE Then
                            SyncLock sp_entry.Lock
                                sp_entry.SpeakingCount -= 1
                                Call SetAudioEvent(False, 0, sp_entry.hostname, sp_entry.instance)
                            End SyncLock
                        Else
                            If mtype = speak_type_values.WAVE_AUDIO Then
                                SyncLock sp_entry.Lock
                                    sp_entry.SpeakingCount -= 1
                                    Call SetAudioEvent(False, 100, sp_entry.hostname, sp_entry.instance)
                                End SyncLock
                            End If
                        End If
                        Return speak_error_values.SP_OTHER


                    End Try
                    ' Set for each host that got a request, which makes SP_OK the result whenever
                    ' at least one host was served.
                    Speak = speak_error_values.SP_OK
                Next
            Next

        Catch e As Exception
            WriteMon("Error", "In REMSpeech Speak, Client Processing: " & e.Message)
            Return speak_error_values.SP_OTHER
        End Try

        ' After the clients are served, the server also plays or speaks locally. Text starting
        ' with "/" is treated as an absolute file path and passed to play_audio.sh; any other text
        ' goes to speak.sh. Both scripts are looked up in the working directory. Single quotes are
        ' stripped from the text before it is wrapped in single quotes as one argument.
        If txt.StartsWith("/") Then
            Try
                Dim processStartInfo As New ProcessStartInfo("./play_audio.sh", "'" & txt.Replace("'", "") & "'") With {.UseShellExecute = False, .RedirectStandardOutput = True}
                Using CmdProcess As Diagnostics.Process = Process.Start(processStartInfo)
                    ' Standard output is read to the end before WaitForExit; otherwise a script
                    ' that fills the output pipe would block and WaitForExit would never return.
                    ' The call blocks until the script exits.
                    Dim output As String = CmdProcess.StandardOutput.ReadToEnd()
                    CmdProcess.WaitForExit()
                End Using
            Catch ex As Exception
                WriteMon(HomeSeer.PluginSdk.Logging.ELogType.Error, "HomeSeer", "Error playing audio using play_audio.sh: " & ex.Message)
                Return speak_error_values.SP_OTHER
            End Try
        Else
            ' testing speak wrapper, should move to a specific interface later but there is no way to be thread safe with the linux implementation
            ' as we need to wait on the external app to speak.
            Try

                Dim processStartInfo As New ProcessStartInfo("./speak.sh", "'" & txt.Replace("'", "") & "'") With {.UseShellExecute = False, .RedirectStandardOutput = True}
                Using CmdProcess As Diagnostics.Process = Process.Start(processStartInfo)
                    Dim output As String = CmdProcess.StandardOutput.ReadToEnd()
                    CmdProcess.WaitForExit()
                End Using

            Catch ex As Exception
                ' A failure of speak.sh is only logged, and the value set in the loop is still
                ' returned; a failure of play_audio.sh returns SP_OTHER.
                WriteMon(HomeSeer.PluginSdk.Logging.ELogType.Error, "HomeSeer", "Error speaking using speak.sh: " & ex.Message)
            End Try

        End If

    End Function

    ''' <summary>
    ''' Called by a host when a wave ends. It raises the level-100 off event and lowers the first
    ''' matching slot's count by one, never below zero.
    ''' </summary>
    Public Sub WaveDone(ByVal host As String, ByVal instance As String) Implements ISpeechAPI.WaveDone

        Dim sp_entry As HomeSeerAPI.RemoteHost
        Dim i As Integer

        For i = 0 To UBound(RemoteHostsList)
            Try
                sp_entry = RemoteHostsList(i)
                If sp_entry.valid Then
                    If (sp_entry.hostname.ToLower = host.ToLower And sp_entry.instance.ToLower = instance.ToLower) Then
                        SetAudioEvent(False, 100, sp_entry.hostname, sp_entry.instance)
                        SyncLock sp_entry.Lock
                            If sp_entry.SpeakingCount > 0 Then sp_entry.SpeakingCount -= 1
                        End SyncLock
                        Exit For
                    End If
                End If
            Catch
                ' no error reported because sp_entry could be blank
            End Try
        Next i

    End Sub

    ''' <summary>
    ''' Called by a host when speech ends. It drains the count to zero and raises one level-0 off
    ''' event per unit, so a count of 3 gives three events and leaves 0. A count of 0 gives no
    ''' event. The count is changed here without the slot's lock.
    ''' </summary>
    Public Sub SpeakDone(ByVal host As String, ByVal instance As String) Implements ISpeechAPI.SpeakDone

        Dim sp_entry As HomeSeerAPI.RemoteHost
        Dim i As Integer

        For i = 0 To UBound(RemoteHostsList)
            Try
                sp_entry = RemoteHostsList(i)
                If sp_entry.valid Then
                    If (sp_entry.hostname.ToLower = host.ToLower And sp_entry.instance.ToLower = instance.ToLower) Then
                        If sp_entry.SpeakingCount > 0 Then
                            Do
                                Call SetAudioEvent(False, 0, sp_entry.hostname, sp_entry.instance)
                                If sp_entry.SpeakingCount > 0 Then sp_entry.SpeakingCount -= 1
                            Loop While sp_entry.SpeakingCount > 0
                        End If

                        Exit For
                    End If
                End If
            Catch
                ' no error reported because sp_entry could be blank
            End Try
        Next i

    End Sub

    ''' <summary>
    ''' Returns True as soon as any matching host has a nonzero SpeakingCount. At most once every
    ''' two seconds per host it asks the client IsBusy. If the host says it is idle, the count is
    ''' drained with off events and False is returned at once, without checking the remaining hosts.
    ''' Errors return False.
    ''' </summary>
    Public Function IsSpeaking(ByVal host As String) As Boolean

        Try
            Dim sp_h As HostItem
            Dim sp_hl As Collection
            Dim sp_entry As HomeSeerAPI.RemoteHost
            Dim sp_hosts As Collection = GetHostsList(host)

            For Each sp_h In sp_hosts
                sp_hl = GetRemoteHost(sp_h.host, sp_h.instance)
                For Each sp_entry In sp_hl

                    ' An Integer in a condition is True when nonzero, so a negative count also
                    ' counts as speaking.
                    If sp_entry.SpeakingCount Then

                        ' this code was added because I think that some "bad" drivers are not decrementing the reference count properly.

                        If DateDiff(DateInterval.Second, sp_entry.LastBusyCheck, Now) > 2 Then
                            sp_entry.LastBusyCheck = Now
                            Dim item As New ClientQueueItem
                            item.i_rh = sp_entry
                            item.i_cmd = ClientCommands.cmd_is_busy
                            ClientQueue.Enqueue(item)
                            AREV_ClientCommand.Set()
                            item.MREV_CommandCompleted.WaitOne(SPEAKER_CLIENT_CALL_TIMEOUT, False)
                            ' If the worker removed the host or the wait timed out, result_boolean
                            ' keeps its default of False, and the count is reset as if the host
                            ' were idle.
                            Dim b As Boolean = item.result_boolean
                            If Not b Then
                                ' someone decrement our reference count, so restore it
                                Do
                                    Call SetAudioEvent(False, 0, sp_entry.hostname, sp_entry.instance)
                                    ' For a count of n, this makes n off events and leaves the
                                    ' count at 0.
                                    sp_entry.SpeakingCount -= 1
                                Loop While sp_entry.SpeakingCount > 0
                                Return False
                            Else
                                ' Backdating by 10 seconds makes the DateDiff test pass on the
                                ' very next call, so a busy host is polled again on each call
                                ' until it reports idle.
                                sp_entry.LastBusyCheck = Now.AddSeconds(-10)
                            End If
                        End If
                        Return True
                    End If

                Next
            Next

            Return False

        Catch ex As Exception
            WriteMon("Error", "In IsSpeaking: " & ex.Message)
            Return False
        End Try


    End Function

    ''' <summary>
    ''' Unlike the other commands, this queues the requests without waiting and returns at once.
    ''' </summary>
    Public Sub StopSpeaking(ByVal host_instance As String) Implements ISpeechAPI.StopSpeaking

        Dim sp_hosts As Collection = GetHostsList(host_instance)
        Dim sp_hl As Collection

        For Each h As HostItem In sp_hosts
            sp_hl = GetRemoteHost(h.host, h.instance)
            For Each sp_entry As HomeSeerAPI.RemoteHost In sp_hl
                Try
                    Dim item As New ClientQueueItem
                    item.i_rh = sp_entry
                    item.i_cmd = ClientCommands.cmd_stop_speaking
                    ClientQueue.Enqueue(item)
                    AREV_ClientCommand.Set()
                Catch ex As Exception
                End Try
            Next
        Next

    End Sub

    ''' <summary>
    ''' The stored hostname and instance are in upper case, so upper-casing the arguments makes the
    ''' match case-insensitive. It returns the menu of the first match, or "" when nothing matches
    ''' or the VR call fails.
    ''' </summary>
    Public Function GetAttentionMenu(ByVal host As String, ByVal instance As String) As String Implements ISpeechAPI.GetAttentionMenu

        Dim sp_entry As HomeSeerAPI.RemoteHost
        Dim i As Integer

        For i = 0 To UBound(RemoteHostsList)

            Try
                sp_entry = RemoteHostsList(i)
                If sp_entry.valid Then
                    If sp_entry.hostname = host.ToUpper And sp_entry.instance = instance.ToUpper Then
                        Return sp_entry.vr.BuildAttentionMenu
                    End If
                End If
            Catch
            End Try

        Next i

        Return "" ' none here, return blank

    End Function

    ''' <summary>
    ''' Only the first matching host's VR object builds the grammar; "" means no match or an error.
    ''' </summary>
    Public Function CreateGrammar(ByVal host As String, ByVal instance As String, ByVal AttentionWord As String, ByVal YesWord As String, ByVal NoWord As String, ByVal IgnoreWord As String) As String Implements ISpeechAPI.CreateGrammar

        Dim sp_entry As HomeSeerAPI.RemoteHost
        Dim i As Integer

        For i = 0 To UBound(RemoteHostsList)

            Try
                sp_entry = RemoteHostsList(i)
                If sp_entry.valid Then
                    If sp_entry.hostname = host.ToUpper And sp_entry.instance = instance.ToUpper Then
                        Return sp_entry.vr.CreateGrammar(AttentionWord, YesWord, NoWord, IgnoreWord)
                    End If
                End If
            Catch
            End Try

        Next i

        Return ""

    End Function

    ''' <summary>
    ''' It does not stop at the first match, so every valid slot with this host and instance is
    ''' reset.
    ''' </summary>
    Public Sub Reset_mDoIt(ByVal host As String, ByVal instance As String) Implements ISpeechAPI.Reset_mDoIt
        ' reset_mdoit = True: if we are doing something reset to not

        Dim sp_entry As HomeSeerAPI.RemoteHost
        Dim i As Integer

        For i = 0 To UBound(RemoteHostsList)

            Try
                sp_entry = RemoteHostsList(i)
                If sp_entry.valid Then
                    If sp_entry.hostname = host.ToUpper And sp_entry.instance = instance.ToUpper Then
                        sp_entry.vr.mDoIt = False
                    End If
                End If
            Catch
            End Try

        Next

    End Sub

    ''' <summary>
    ''' Returns "" when no slot matches or when the VR call throws, since errors are swallowed
    ''' inside the loop.
    ''' </summary>
    Public Function GetCommandMenu(ByVal host As String, ByVal instance As String) As String Implements ISpeechAPI.GetCommandMenu

        Dim sp_entry As HomeSeerAPI.RemoteHost
        Dim i As Integer

        Dim Result As String
        Result = ""
        For i = 0 To UBound(RemoteHostsList)

            Try
                sp_entry = RemoteHostsList(i)
                If sp_entry.valid Then
                    If sp_entry.hostname = host.ToUpper And sp_entry.instance = instance.ToUpper Then
                        Result = sp_entry.vr.GetCommandMenuData
                        Exit For
                    End If
                End If
            Catch
            End Try

        Next i

        GetCommandMenu = Result

    End Function

    ''' <summary>
    ''' Only the first matching slot gets the phrases; nothing happens when no host matches.
    ''' </summary>
    Public Sub SetAttentionPhrases(ByVal attstr As String, ByVal attackstr As String, ByVal ignorestr As String, ByVal ignoreackstr As String, ByVal host As String, ByVal instance As String) Implements ISpeechAPI.SetAttentionPhrases

        Dim sp_entry As HomeSeerAPI.RemoteHost
        Dim i As Integer

        For i = 0 To UBound(RemoteHostsList)

            Try
                sp_entry = RemoteHostsList(i)
                If sp_entry.valid Then
                    If sp_entry.hostname = host.ToUpper And sp_entry.instance = instance.ToUpper Then
                        sp_entry.vr.SetAttentionPhrases(attstr, attackstr, ignorestr, ignoreackstr)
                        Exit For
                    End If
                End If
            Catch
            End Try

        Next i

    End Sub

    ''' <summary>
    ''' The host and instance are passed on to the VR object unchanged, in the caller's case.
    ''' </summary>
    Public Sub SetLastVR(ByVal raw_phrase As String, ByVal parsed_phrase As String, ByVal id As Integer, ByVal host As String, ByVal instance As String) Implements ISpeechAPI.SetLastVR

        Dim sp_entry As HomeSeerAPI.RemoteHost
        Dim i As Integer

        For i = 0 To UBound(RemoteHostsList)

            Try
                sp_entry = RemoteHostsList(i)
                If sp_entry.valid Then
                    If sp_entry.hostname = host.ToUpper And sp_entry.instance = instance.ToUpper Then
                        sp_entry.vr.SetLastVR(raw_phrase, parsed_phrase, id, host, instance)
                        Exit For
                    End If
                End If
            Catch
            End Try

        Next i

    End Sub

    ''' <summary>
    ''' Passes "host:instance" in the caller's case as the source, and returns "" when no slot
    ''' matches or the VR call fails.
    ''' </summary>
    Public Function Recognize(ByVal raw_phrase As String, ByVal parsed_phrase As String, ByVal id As Integer, ByVal host As String, ByVal instance As String) As String Implements ISpeechAPI.Recognize

        Dim sp_entry As HomeSeerAPI.RemoteHost
        Dim i As Integer
        Dim s As String = ""

        For i = 0 To UBound(RemoteHostsList)

            Try
                sp_entry = RemoteHostsList(i)
                If sp_entry.valid Then
                    If sp_entry.hostname = host.ToUpper And sp_entry.instance = instance.ToUpper Then
                        s = sp_entry.vr.Recognize(raw_phrase, parsed_phrase, id, host & ":" & instance)
                        Exit For
                    End If
                End If
            Catch
            End Try

        Next i

        Return s

    End Function

    ''' <summary>
    ''' If the name, after FixPath, exists as a file, it is used as given; otherwise it is looked up
    ''' under gExePath &amp; "\wave\". Errors are ignored, and the default Date value is returned
    ''' then.
    ''' </summary>
    Public Function GetFileDate(ByVal fname As String) As Date Implements ISpeechAPI.GetFileDate

        Dim f As String = ""

        If System.IO.File.Exists(FixPath(fname.Trim)) Then
            f = fname
        Else
            f = gExePath & "\wave\" & fname
        End If
        Try
            GetFileDate = FileDateTime(f)
        Catch ex As Exception
            ' dont care about errors
        End Try

    End Function

    ''' <summary>
    ''' start is 1-based: start 1 with fsize 4 returns the first four bytes. The whole file is read
    ''' on every call. Code page 1252 maps each byte to exactly one character, so the string length
    ''' equals fsize. A missing file or a range past the end returns "".
    ''' </summary>
    Public Function GetFilePart(ByVal fname As String, ByVal start As Integer, ByVal fsize As Integer) As String Implements ISpeechAPI.GetFilePart

        ' returns fsize charaters starting at position start in the file fname for the remote host
        ' read as bytes
        Dim s As String 'could use binary reader here but this seems somewhat smaller for now.

        Dim f1 As Integer = FreeFile()

        Dim fullname As String = ""

        ' GetWaveFilePath decides where the name is looked up; the result is used without further
        ' checks.
        fullname = GetWaveFilePath(fname)
        Try
            Dim buf As Byte() = System.IO.File.ReadAllBytes(fullname)
            Dim buf2 As Byte() = New Byte(fsize - 1) {}
            Array.Copy(buf, start - 1, buf2, 0, fsize)
            s = System.Text.Encoding.GetEncoding(1252).GetString(buf2)
        Catch

            GoTo Bad

        End Try

        Return s
Bad:
        Return ""

    End Function

    ''' <summary>
    ''' The file must exist and be non-empty on the server. Its size in bytes goes to each matching
    ''' host along with the name. FileLen throws for a missing file, and CInt throws above Integer
    ''' range; the outer Try logs both.
    ''' </summary>
    Public Sub MEDIAPlay(ByVal filename As String, ByVal host_instance As String) Implements ISpeechAPI.MEDIAPlay

        Try
            Dim filesize As Integer

            filesize = CInt(FileLen(filename))
            If filesize = 0 Then
                WriteMon("Error", "File not found or file is 0 length in Media Play: " & filename)
                Exit Sub
            End If

            ' Checked after FileLen, so a missing file normally fails earlier, through FileLen's
            ' exception.
            If My.Computer.FileSystem.FileExists(filename) = False Then
                WriteMon("Error", "MEDIAPlay cannot find file " & filename)
                Exit Sub
            End If

            Dim sp_hosts As Collection = GetHostsList(host_instance)
            Dim sp_hl As Collection

            For Each h As HostItem In sp_hosts
                sp_hl = GetRemoteHost(h.host, h.instance)
                For Each sp_entry As HomeSeerAPI.RemoteHost In sp_hl
                    Try
                        Dim item As New ClientQueueItem
                        item.i_rh = sp_entry
                        item.i_txt = filename
                        item.i_integer = filesize
                        item.i_cmd = ClientCommands.cmd_media_play
                        ClientQueue.Enqueue(item)
                        AREV_ClientCommand.Set()
                        item.MREV_CommandCompleted.WaitOne(SPEAKER_CLIENT_CALL_TIMEOUT, False)
                    Catch ex As Exception
                    End Try
                Next
            Next
        Catch ex As Exception
            WriteMon("Error", "Playing media on Media Player, " & ex.Message)
        End Try

    End Sub

    ''' <summary>
    ''' Every matching host runs the operation, waited for one after another, and the string from
    ''' the last host processed is returned. No matching host gives "".
    ''' </summary>
    Function MEDIAFunction(ByVal operation As media_operation_values, Optional ByVal p As String = "", Optional ByVal host_instance As String = "") As String Implements ISpeechAPI.MEDIAFunction

        Try

            Dim sp_hosts As Collection = GetHostsList(host_instance)
            Dim sp_hl As Collection
            Dim s As String = ""

            For Each h As HostItem In sp_hosts
                sp_hl = GetRemoteHost(h.host, h.instance)
                For Each sp_entry As HomeSeerAPI.RemoteHost In sp_hl
                    Try
                        Dim item As New ClientQueueItem
                        item.i_rh = sp_entry
                        item.i_integer = operation
                        item.i_txt = p
                        item.i_cmd = ClientCommands.cmd_media_function
                        ClientQueue.Enqueue(item)
                        AREV_ClientCommand.Set()
                        item.MREV_CommandCompleted.WaitOne(SPEAKER_CLIENT_CALL_TIMEOUT, False)
                        s = item.result_string
                    Catch
                    End Try
                Next
            Next

            Return s

        Catch ex As Exception
            WriteMon("Error", "Executing Media Player function" & ex.Message)
            Return ""
        End Try

    End Function

    ''' <summary>
    ''' Returns the first matching host's volume without asking the rest. No match, or an error
    ''' before any request, gives 0.
    ''' </summary>
    Public Function GetVolume(ByVal host_instance As String) As Integer Implements ISpeechAPI.GetVolume

        Try

            Dim sp_hosts As Collection = GetHostsList(host_instance)
            Dim sp_hl As Collection

            For Each h As HostItem In sp_hosts
                sp_hl = GetRemoteHost(h.host, h.instance)
                For Each sp_entry As HomeSeerAPI.RemoteHost In sp_hl
                    Try
                        Dim item As New ClientQueueItem
                        item.i_rh = sp_entry
                        item.i_cmd = ClientCommands.cmd_get_volume
                        ClientQueue.Enqueue(item)
                        AREV_ClientCommand.Set()
                        item.MREV_CommandCompleted.WaitOne(SPEAKER_CLIENT_CALL_TIMEOUT, False)
                        Return item.result_integer
                    Catch
                    End Try

                Next
            Next
        Catch ex As Exception
            WriteMon("Error", "Executing GetVolume function" & ex.Message)
        End Try

    End Function

    ''' <summary>
    ''' Returns the first matching host's answer. It is False when no host matches or when the
    ''' worker failed to reach that host.
    ''' </summary>
    Public Function GetMuteStatus(ByVal host_instance As String) As Boolean Implements ISpeechAPI.GetMuteStatus

        Try

            Dim sp_hosts As Collection = GetHostsList(host_instance)
            Dim sp_hl As Collection

            For Each h As HostItem In sp_hosts
                sp_hl = GetRemoteHost(h.host, h.instance)
                For Each sp_entry As HomeSeerAPI.RemoteHost In sp_hl
                    Try
                        Dim item As New ClientQueueItem
                        item.i_rh = sp_entry
                        item.i_cmd = ClientCommands.cmd_get_mute_status
                        ClientQueue.Enqueue(item)
                        AREV_ClientCommand.Set()
                        item.MREV_CommandCompleted.WaitOne(SPEAKER_CLIENT_CALL_TIMEOUT, False)
                        Return item.result_boolean
                    Catch
                    End Try
                Next
            Next
        Catch ex As Exception
            WriteMon("Error", "Executing GetMuteStatus function" & ex.Message)
        End Try

    End Function

    ''' <summary>
    ''' Same pattern: only the first matching host is asked, and False is the fallback.
    ''' </summary>
    Public Function GetListenStatus(ByVal host_instance As String) As Boolean Implements ISpeechAPI.GetListenStatus

        Try

            Dim sp_hosts As Collection = GetHostsList(host_instance)
            Dim sp_hl As Collection

            For Each h As HostItem In sp_hosts
                sp_hl = GetRemoteHost(h.host, h.instance)
                For Each sp_entry As HomeSeerAPI.RemoteHost In sp_hl
                    Try
                        Dim item As New ClientQueueItem
                        item.i_rh = sp_entry
                        item.i_cmd = ClientCommands.cmd_get_listen_status
                        ClientQueue.Enqueue(item)
                        AREV_ClientCommand.Set()
                        item.MREV_CommandCompleted.WaitOne(SPEAKER_CLIENT_CALL_TIMEOUT, False)
                        Return item.result_boolean
                    Catch
                    End Try
                Next
            Next
        Catch ex As Exception
            WriteMon("Error", "Executing GetListenStatus function" & ex.Message)
        End Try

    End Function

    ''' <summary>
    ''' The pause status is an Integer from the client; it is 0 when no host matches.
    ''' </summary>
    Public Function GetPauseStatus(ByVal host_instance As String) As Integer Implements ISpeechAPI.GetPauseStatus

        Try

            Dim sp_hosts As Collection = GetHostsList(host_instance)
            Dim sp_hl As Collection

            For Each h As HostItem In sp_hosts
                sp_hl = GetRemoteHost(h.host, h.instance)
                For Each sp_entry As HomeSeerAPI.RemoteHost In sp_hl
                    Try
                        Dim item As New ClientQueueItem
                        item.i_rh = sp_entry
                        item.i_cmd = ClientCommands.cmd_get_pause_status
                        ClientQueue.Enqueue(item)
                        AREV_ClientCommand.Set()
                        item.MREV_CommandCompleted.WaitOne(SPEAKER_CLIENT_CALL_TIMEOUT, False)
                        Return item.result_integer
                    Catch
                    End Try
                Next
            Next
        Catch ex As Exception
            WriteMon("Error", "Executing GetPauseStatus function" & ex.Message)
        End Try

    End Function

    ''' <summary>
    ''' Returns the first matching host's voice name, or "" when nothing matches or an error occurs.
    ''' </summary>
    Public Function GetVoiceName(ByVal host_instance As String) As String Implements ISpeechAPI.GetVoiceName

        Try

            Dim sp_hosts As Collection = GetHostsList(host_instance)
            Dim sp_hl As Collection
            For Each h As HostItem In sp_hosts
                sp_hl = GetRemoteHost(h.host, h.instance)
                For Each sp_entry As HomeSeerAPI.RemoteHost In sp_hl
                    Try
                        Dim item As New ClientQueueItem
                        item.i_rh = sp_entry
                        item.i_cmd = ClientCommands.cmd_get_voice_name
                        ClientQueue.Enqueue(item)
                        AREV_ClientCommand.Set()
                        item.MREV_CommandCompleted.WaitOne(SPEAKER_CLIENT_CALL_TIMEOUT, False)
                        Return item.result_string
                    Catch
                    End Try
                Next
            Next
        Catch ex As Exception
            WriteMon("Error", "Executing GetVoiceName function" & ex.Message)
        End Try
        Return ""
    End Function

    ''' <summary>
    ''' Sets the same volume on every matching host in turn, waiting up to 20 seconds for each.
    ''' </summary>
    Public Sub SetVolume(ByVal vol As Integer, ByVal host_instance As String) Implements ISpeechAPI.SetVolume

        Try

            Dim sp_hosts As Collection = GetHostsList(host_instance)
            Dim sp_hl As Collection

            For Each h As HostItem In sp_hosts
                sp_hl = GetRemoteHost(h.host, h.instance)
                For Each sp_entry As HomeSeerAPI.RemoteHost In sp_hl
                    Try
                        Dim item As New ClientQueueItem
                        item.i_rh = sp_entry
                        item.i_cmd = ClientCommands.cmd_set_volume
                        item.i_integer = vol
                        ClientQueue.Enqueue(item)
                        AREV_ClientCommand.Set()
                        item.MREV_CommandCompleted.WaitOne(SPEAKER_CLIENT_CALL_TIMEOUT, False)
                    Catch
                    End Try
                Next
            Next
        Catch ex As Exception
            WriteMon("Error", "Executing SetVolume function" & ex.Message)
        End Try

    End Sub

    ''' <summary>
    ''' Starts listening on every matching host, one after another.
    ''' </summary>
    Public Sub StartListening(ByVal host_instance As String) Implements ISpeechAPI.StartListening

        Try

            Dim sp_hosts As Collection = GetHostsList(host_instance)
            Dim sp_hl As Collection

            For Each h As HostItem In sp_hosts
                sp_hl = GetRemoteHost(h.host, h.instance)
                For Each sp_entry As HomeSeerAPI.RemoteHost In sp_hl
                    Try
                        Dim item As New ClientQueueItem
                        item.i_rh = sp_entry
                        item.i_cmd = ClientCommands.cmd_start_listening
                        ClientQueue.Enqueue(item)
                        AREV_ClientCommand.Set()
                        item.MREV_CommandCompleted.WaitOne(SPEAKER_CLIENT_CALL_TIMEOUT, False)
                    Catch
                    End Try
                Next
            Next
        Catch ex As Exception
            WriteMon("Error", "Executing Startlistening function" & ex.Message)
        End Try

    End Sub

    ''' <summary>
    ''' Stops listening on every matching host, one after another.
    ''' </summary>
    Public Sub StopListening(ByVal host_instance As String) Implements ISpeechAPI.StopListening

        Try

            Dim sp_hosts As Collection = GetHostsList(host_instance)
            Dim sp_hl As Collection

            For Each h As HostItem In sp_hosts
                sp_hl = GetRemoteHost(h.host, h.instance)
                For Each sp_entry As HomeSeerAPI.RemoteHost In sp_hl
                    Try
                        Dim item As New ClientQueueItem
                        item.i_rh = sp_entry
                        item.i_cmd = ClientCommands.cmd_stop_listening
                        ClientQueue.Enqueue(item)
                        AREV_ClientCommand.Set()
                        item.MREV_CommandCompleted.WaitOne(SPEAKER_CLIENT_CALL_TIMEOUT, False)
                    Catch
                    End Try
                Next
            Next
        Catch ex As Exception
            WriteMon("Error", "Executing StopListening function" & ex.Message)
        End Try

    End Sub

    ''' <summary>
    ''' Returns 1 once the first matching host has been sent the request or its wait has timed out,
    ''' and the remaining hosts are not contacted. The client's own result is not used. No match
    ''' gives the default 0.
    ''' </summary>
    Public Function SetVoice(ByVal voice As String, ByVal host_instance As String) As Integer Implements ISpeechAPI.SetVoice

        Try

            Dim sp_hosts As Collection = GetHostsList(host_instance)
            Dim sp_hl As Collection

            For Each h As HostItem In sp_hosts
                sp_hl = GetRemoteHost(h.host, h.instance)
                For Each sp_entry As HomeSeerAPI.RemoteHost In sp_hl
                    Try
                        Dim item As New ClientQueueItem
                        item.i_rh = sp_entry
                        item.i_txt = voice
                        item.i_cmd = ClientCommands.cmd_set_voice
                        ClientQueue.Enqueue(item)
                        AREV_ClientCommand.Set()
                        item.MREV_CommandCompleted.WaitOne(SPEAKER_CLIENT_CALL_TIMEOUT, False)
                        Return 1
                    Catch
                    End Try
                Next
            Next
        Catch ex As Exception
            WriteMon("Error", "Executing SetVoice function" & ex.Message)
            Return 0
        End Try

    End Function

    ''' <summary>
    ''' Every matching host gets the mode, but the implicit return variable is never assigned, so
    ''' the result is always 0.
    ''' </summary>
    Public Function SetListenMode(ByVal mode As Integer, ByVal host_instance As String) As Integer Implements ISpeechAPI.SetListenMode

        Try

            Dim sp_hosts As Collection = GetHostsList(host_instance)
            Dim sp_hl As Collection

            For Each h As HostItem In sp_hosts
                sp_hl = GetRemoteHost(h.host, h.instance)
                For Each sp_entry As HomeSeerAPI.RemoteHost In sp_hl
                    Try
                        Dim item As New ClientQueueItem
                        item.i_rh = sp_entry
                        item.i_integer = mode
                        item.i_cmd = ClientCommands.cmd_set_listen_mode
                        ClientQueue.Enqueue(item)
                        AREV_ClientCommand.Set()
                        item.MREV_CommandCompleted.WaitOne(SPEAKER_CLIENT_CALL_TIMEOUT, False)
                    Catch
                    End Try
                Next
            Next
        Catch ex As Exception
            WriteMon("Error", "Executing SetListenMode function" & ex.Message)
        End Try

    End Function

    ''' <summary>
    ''' Returns the first matching host's listen mode, or 0 when no host matches.
    ''' </summary>
    Public Function GetListenMode(ByVal host_instance As String) As Integer Implements ISpeechAPI.GetListenMode

        Try

            Dim sp_hosts As Collection = GetHostsList(host_instance)
            Dim sp_hl As Collection

            For Each h As HostItem In sp_hosts
                sp_hl = GetRemoteHost(h.host, h.instance)
                For Each sp_entry As HomeSeerAPI.RemoteHost In sp_hl
                    Try
                        Dim item As New ClientQueueItem
                        item.i_rh = sp_entry
                        item.i_cmd = ClientCommands.cmd_get_listen_mode
                        ClientQueue.Enqueue(item)
                        AREV_ClientCommand.Set()
                        item.MREV_CommandCompleted.WaitOne(SPEAKER_CLIENT_CALL_TIMEOUT, False)
                        Return item.result_integer
                    Catch
                    End Try
                Next
            Next
        Catch ex As Exception
            WriteMon("Error", "Executing GetListenMode function" & ex.Message)
        End Try

    End Function

    ''' <summary>
    ''' Uses the first matching slot's VR object. The empty string s is passed to fill the call's
    ''' fifth argument, and the string "speaker" as the last one. It returns "" when no slot matches
    ''' or the call fails.
    ''' </summary>
    Public Function RecognizeRaw(ByVal phrase As String, ByVal host As String, ByVal instance As String) As String Implements ISpeechAPI.RecognizeRaw

        Dim sp_entry As HomeSeerAPI.RemoteHost
        Dim i As Integer
        Dim r As String = ""

        For i = 0 To UBound(RemoteHostsList)

            Try
                sp_entry = RemoteHostsList(i)
                If sp_entry.valid Then
                    If sp_entry.hostname = host.ToUpper And sp_entry.instance = instance.ToUpper Then
                        Dim s As String = ""
                        r = sp_entry.vr.RecognizeRaw(phrase, host, instance, s, "", "speaker")
                        Exit For
                    End If
                End If
            Catch
            End Try

        Next i

        RecognizeRaw = r

    End Function

End Class

End Namespace
