Imports System.Collections.Generic
Imports BravoBexAPI
Imports Scheduler
Imports SyvoNia
Imports System.IO
Imports HSCF.Communication.ScsServices.Service
Namespace Scheduler.VELBEVAN
Partial Public Class HSTServer


    ''' <summary>
    ''' Sends strMessage as-is to every authenticated client on the Windows or CE5 platform that is
    ''' not marked ReadyToRemove. Other platforms, unauthenticated clients and clients being removed
    ''' are skipped. No framing is added, so the caller must supply the trailing Chr(2).
    ''' </summary>
    Sub SendToWindowsWindowsCEClients(ByVal strMessage As String)

        ' Every sender in this class locks ClientTable.SyncRoot before walking the table. This
        ' keeps clients from being added or removed mid-enumeration. A slow SendData therefore
        ' delays every other thread that needs the table.
        SyncLock ClientTable.SyncRoot
            Dim enumera As IDictionaryEnumerator = ClientTable.GetEnumerator
            While enumera.MoveNext
                Dim item As DictionaryEntry = enumera.Current
                Dim client As ClientConnection = item.Value
                Try
                    If Not (client Is Nothing) Then
                        If client.IsAuthenticated = True And Not client.ReadyToRemove Then
                            ' A failed send to one client is swallowed so the loop still reaches
                            ' the remaining clients. Nothing is logged and nothing is returned to
                            ' the caller.
                            Try
                                If client.Client_Platform = ClientConnection.Client_Platforms.Client_Platform_Windows Or client.Client_Platform = ClientConnection.Client_Platforms.Client_Platform_CE5 Then
                                    client.SendData(strMessage)
                                End If
                            Catch ex As Exception
                            End Try
                        End If
                    End If
                Catch ex As Exception
                End Try
            End While
        End SyncLock

    End Sub

    ''' <summary>
    ''' Sends strMessage to every authenticated, not-yet-removed client except designer clients.
    ''' SendToDesignerClients covers exactly the designer clients left out here, so calling both
    ''' reaches every live authenticated client once.
    ''' </summary>
    Public Sub SendToClients(ByVal strMessage As String)
        SyncLock ClientTable.SyncRoot
            ' This outer Try catches failures from the enumerator itself. When one fires, the rest
            ' of the table is silently skipped for this message.
            Try
                Dim enumera As IDictionaryEnumerator = ClientTable.GetEnumerator
                While enumera.MoveNext
                    Dim item As DictionaryEntry = enumera.Current
                    Dim client As ClientConnection
                    client = item.Value
                    Try
                        If Not (client Is Nothing) Then
                            If client.ReadyToRemove = False And _
                               client.IsAuthenticated = True And _
                               Not (client.Client_Type = ClientConnection.Client_Types.Client_Type_HST_Designer) Then
                                Try
                                    ' With HSTouch debugging on, control characters are replaced
                                    ' by bracketed markers only in the logged copy, not in the
                                    ' message sent. For example, "A" & Chr(3) & "B" & Chr(2) is
                                    ' logged as "A[3]B[2]".
                                    If SyvoNia.Global_Vars.gDebugHSTouch Then
                                        Dim tmsg As String = strMessage
                                        tmsg = tmsg.Replace(Chr(3), "[3]")
                                        tmsg = tmsg.Replace(Chr(4), "[4]")
                                        tmsg = tmsg.Replace(Chr(2), "[2]")
                                        tmsg = tmsg.Replace(Chr(6), "[6]")
                                        tmsg = tmsg.Replace(Chr(5), "[5]")
                                        WriteDebug("SendToClient " & client.Name & " Data:" & tmsg)
                                    End If

                                    ' Per-client failures are swallowed here, as in the other
                                    ' broadcast helpers.
                                    client.SendData(strMessage)
                                Catch ex As Exception
                                End Try
                            End If
                        End If
                    Catch ex As Exception
                    End Try
                End While
            Catch ex As Exception
            End Try
        End SyncLock
    End Sub

    ''' <summary>
    ''' Sends strMessage only to authenticated, non-removed clients whose type is designer. It is
    ''' the mirror of SendToClients, but logs the raw message without marking the control
    ''' characters.
    ''' </summary>
    Sub SendToDesignerClients(ByVal strMessage As String)
        SyncLock ClientTable.SyncRoot
            Dim enumera As IDictionaryEnumerator = ClientTable.GetEnumerator
            While enumera.MoveNext
                Dim item As DictionaryEntry = enumera.Current
                Dim client As ClientConnection
                client = item.Value
                Try
                    If Not (client Is Nothing) Then
                        If client.ReadyToRemove = False And _
                           client.IsAuthenticated = True And _
                           client.Client_Type = ClientConnection.Client_Types.Client_Type_HST_Designer Then
                            Try
                                If SyvoNia.Global_Vars.gDebugHSTouch Then
                                    WriteDebug("SendToDesignerClient " & client.Name & " Data:" & strMessage)
                                End If
                                client.SendData(strMessage)
                            Catch ex As Exception
                            End Try
                        End If
                    End If
                Catch ex As Exception
                End Try
            End While
        End SyncLock
    End Sub

    ''' <summary>
    ''' Sends "CLIENTACTION|&lt;action name&gt;|parm1|parm2" plus Chr(2) to clients by name.
    ''' strDestination may list several names separated by "|". A blank name, or an empty or null
    ''' destination, targets every non-removed client. The check is on ReadyToRemove only, so
    ''' unauthenticated clients are included. It returns False at the first send that throws and
    ''' True otherwise.
    ''' </summary>
    Function ClientAction(ByVal ActionNum As Integer, ByVal strDestination As String, Optional ByVal parm1 As String = "", Optional ByVal parm2 As String = "") As Boolean
        If strDestination Is Nothing Then strDestination = ""
        Dim strArray(0) As String
        Dim strData As String = ""
        Dim enumera As IDictionaryEnumerator
        Dim item As DictionaryEntry
        Dim client As ClientConnection

        ' The action number is turned into its Actions enum member name for the wire text. A
        ' number with no matching member gives Nothing, which VB concatenates as an empty string.
        Dim sActionName As String = [Enum].GetName(GetType(Actions), ActionNum)

        ' "Den|Patio" becomes two names, each sent separately. "Den|" yields "Den" and an empty
        ' name, and the empty name triggers a send to all clients as well as the one to Den. A
        ' repeated name is sent twice.
        If strDestination.Contains("|") Then
            strArray = strDestination.Split("|")
        Else
            strArray(0) = strDestination
        End If

        ' The lock is taken and released once per name rather than held across the whole list.
        For Each strName As String In strArray
            If Not strName Is Nothing Then
                SyncLock ClientTable.SyncRoot
                    enumera = ClientTable.GetEnumerator
                    While enumera.MoveNext
                        item = enumera.Current
                        client = item.Value
                        If Not (client Is Nothing) Then
                            If client.ReadyToRemove = False Then
                                Try
                                    If strName.Trim = "" Then
                                        strData = "CLIENTACTION|" & sActionName & "|" & parm1 & "|" & parm2 & Chr(2)
                                        WriteDebug("Client action to single client from ALL: " & strData)
                                        client.SendData(strData)
                                    Else
                                        ' Name matching ignores case and surrounding spaces on
                                        ' both sides. For example, " den " matches a client named
                                        ' "Den".
                                        If strName.ToLower.Trim = client.Name.ToLower.Trim Then
                                            strData = "CLIENTACTION|" & sActionName & "|" & parm1 & "|" & parm2 & Chr(2)
                                            WriteDebug("Client action to single client from SINGLE: " & strData)
                                            client.SendData(strData)
                                        End If
                                    End If
                                Catch ex As Exception
                                    WriteMon("HSTouch Server Error", "Sending ClienAction to " & strDestination & ", exception on " & client.Name & ", :" & ex.Message, "", 0, "BravoBex", 0, True, 0, 0)
                                    ' Returning inside the SyncLock still releases the lock. Any
                                    ' names and clients not yet visited receive nothing.
                                    Return False
                                End Try
                            End If
                        End If
                    End While
                End SyncLock
            End If
        Next

        Return True
    End Function

    ''' <summary>
    ''' Sends "RESTARTCLIENT|" plus Chr(2) to the one client whose trimmed name matches
    ''' case-insensitively. A blank or null destination sends it to every client not marked
    ''' ReadyToRemove. It returns False if any send throws.
    ''' </summary>
    Function RestartClientFromAPI(ByVal strDestination As String) As Boolean
        If strDestination Is Nothing Then strDestination = ""
        Dim enumera As IDictionaryEnumerator
        Dim item As DictionaryEntry
        Dim client As ClientConnection

        SyncLock ClientTable.SyncRoot
            enumera = ClientTable.GetEnumerator
            While enumera.MoveNext
                item = enumera.Current
                client = item.Value
                If Not (client Is Nothing) Then
                    If client.ReadyToRemove = False Then
                        Try
                            ' Unlike ClientAction, the destination is a single name; a "|" in it
                            ' is not treated as a separator.
                            If strDestination.Trim = "" Then
                                client.SendData("RESTARTCLIENT|" & Chr(2))
                            Else
                                If strDestination.ToLower.Trim = client.Name.ToLower.Trim Then
                                    client.SendData("RESTARTCLIENT|" & Chr(2))
                                End If
                            End If
                        Catch ex As Exception
                            WriteMon("HSTouch Server Error", "Sending RestartClient command to " & strDestination & ", exception on " & client.Name & ", :" & ex.Message, "", 0, "BravoBex", 0, True, 0, 0)
                            Return False
                        End Try
                    End If
                End If
            End While
        End SyncLock

        Return True
    End Function


    ''' <summary>
    ''' Sends "BROADCAST|&lt;message&gt;|&lt;duration&gt;" plus Chr(2) to one named client, or to
    ''' all non-removed clients when strDestination is blank or null. It returns False without
    ''' sending when the message is null or empty or the duration is null, and also when any send
    ''' throws.
    ''' </summary>
    Function Broadcast(ByVal strMessage As String, ByVal strDuration As String, ByVal strDestination As String) As Boolean
        If strDestination Is Nothing Then strDestination = ""
        If strMessage Is Nothing Then Return False
        If strMessage = "" Then Return False
        If strDuration Is Nothing Then Return False
        ' A blank duration is sent as "0". A non-blank duration is passed through unchecked, so
        ' for example "abc" reaches the client unchanged.
        If strDuration.Trim = "" Then
            strDuration = "0"
        End If
        Dim enumera As IDictionaryEnumerator
        Dim item As DictionaryEntry
        Dim client As ClientConnection

        SyncLock ClientTable.SyncRoot
            enumera = ClientTable.GetEnumerator
            While enumera.MoveNext
                item = enumera.Current
                client = item.Value
                If Not (client Is Nothing) Then
                    If client.ReadyToRemove = False Then
                        Try
                            If strDestination.Trim = "" Then
                                client.SendData("BROADCAST|" & strMessage & "|" & strDuration & Chr(2))
                            Else
                                If strDestination.ToLower.Trim = client.Name.ToLower.Trim Then
                                    client.SendData("BROADCAST|" & strMessage & "|" & strDuration & Chr(2))
                                End If
                            End If
                        Catch ex As Exception
                            WriteMon("HSTouch Server Error", "Sending broadcast to " & strDestination & ", exception on " & client.Name & ", :" & ex.Message, "", 0, "BravoBex", 0, True, 0, 0)
                            Return False
                        End Try
                    End If
                End If
            End While
        End SyncLock

        Return True
    End Function

    ''' <summary>
    ''' Resolves a sound file, either the path after a "FILE:" prefix or a freshly synthesised
    ''' speech file for txt. It sends the bytes as "PLAYWAV|&lt;base64&gt;" plus Chr(2) to the
    ''' destination client, or to all non-removed clients when the destination is blank. Outer
    ''' errors are logged and still give True; only a per-client send failure gives False.
    ''' </summary>
    Function Speak(ByVal txt As String, ByVal strDestination As String)
        If strDestination Is Nothing Then strDestination = ""
        Try
            WriteDebug("Speak start, txt: " & txt & " Dest: " & strDestination)
            Dim enumera As IDictionaryEnumerator
            Dim item As DictionaryEntry
            Dim client As ClientConnection
            Dim fname As String

            ' Repeating the last spoken text reuses last_speech_file instead of synthesising
            ' again. These two fields are set only after a file was found non-empty, so a failed
            ' attempt never becomes the cached result.
            If last_speech_text = txt And txt <> "" And last_speech_file <> "" Then
                WriteDebug("Speaking cached voice file: " & last_speech_file)
                fname = last_speech_file
                ' If the cached file has since been deleted, control jumps into the Else branch so
                ' the text is regenerated exactly as on a cache miss.
                If Not File.Exists(fname) Then GoTo regenerate
            Else
regenerate:
                ' "FILE:" makes the rest of txt a path to play instead of text to speak. For
                ' example, "FILE:chime.wav" becomes "chime.wav".
                If txt.StartsWith("FILE:") Then
                    fname = txt.Replace("FILE:", "")
                    fname = FixPath(fname)
                    If Not File.Exists(fname) Then
                        ' A missing relative file is looked up in this order: under gExePath, then
                        ' gExePath\Media, then gExePath\wave_files. The first existing path wins.
                        ' If none exists, fname keeps its original value and the File.Exists check
                        ' below logs the warning.
                        If Not (fname.StartsWith(gExePath)) Then
                            If Not (File.Exists(FixPath(gExePath & "\" & fname))) Then
                                If Not (File.Exists(FixPath(gExePath & "\Media\" & fname))) Then
                                    If Not (File.Exists(FixPath(gExePath & "\wave_files\" & fname))) Then
                                        WriteMon("HSTouch Server", "Unable to play file, cannot find file in Media or wave_files dir: " & fname, "", 0, "BravoBex", 0, True, 0, 0)
                                    Else
                                        fname = FixPath(gExePath & "\wave_files\" & fname)
                                    End If
                                Else
                                    fname = FixPath(gExePath & "\Media\" & fname)
                                End If
                            Else
                                fname = FixPath(gExePath & "\" & fname)
                            End If
                        End If
                    End If
                Else
                    ' Synthesised speech goes into one of forty rotating files under the app's
                    ' wave_files folder. fnum = 7 gives "7speak_temphst.wav", so a file still
                    ' being sent is not overwritten by the next call right away.
                    fname = hsiface.GetAppPath & "\wave_files\speak_temphst.wav"
                    fname = fname.Replace("speak", fnum.ToString & "speak")
                    fname = FixPath(fname)
                    ' fnum counts 0 to 39 and wraps; it is shared state that persists between
                    ' calls.
                    fnum += 1
                    If fnum = 40 Then fnum = 0
                    ' The old file is deleted first so that, if synthesis fails to write a new
                    ' one, the File.Exists check below fails. This prevents stale audio from an
                    ' earlier phrase being sent.
                    If File.Exists(fname) Then
                        Try
                            File.Delete(fname)
                        Catch ex As Exception

                        End Try
                    End If
                    SpeakToFilelocal(txt, "", fname)
                End If
            End If
            ' The whole file is read once here and reused for every non-CE client. An empty file
            ' is neither sent nor cached.
            If File.Exists(fname) Then
                Dim ar As Byte() = File.ReadAllBytes(fname)
                If ar.Length > 0 Then
                    last_speech_text = txt
                    last_speech_file = fname
                    Dim strData As String

                    SyncLock ClientTable.SyncRoot
                        enumera = ClientTable.GetEnumerator
                        While enumera.MoveNext
                            item = enumera.Current
                            client = item.Value
                            If Not (client Is Nothing) Then
                                If client.ReadyToRemove = False Then
                                    Try
                                        If strDestination.Trim = "" Or strDestination.ToLower.Trim = client.Name.ToLower.Trim Then
                                            ' CE5 and PPC clients are sent the ".wav" sibling of
                                            ' the file rather than the file itself. For example,
                                            ' "chime.mp3" is sent as "chime.wav". If that sibling
                                            ' cannot be read, a warning is logged and only that
                                            ' client is skipped.
                                            If client.Client_Platform = ClientConnection.Client_Platforms.Client_Platform_CE5 Or client.Client_Platform = ClientConnection.Client_Platforms.Client_Platform_PPC Then
                                                Try
                                                    strData = "PLAYWAV|" & Convert.ToBase64String(File.ReadAllBytes(fname.Replace(".mp3", ".wav"))) & Chr(2)
                                                Catch ex As Exception
                                                    WriteMon("Warning", "Wave file not found when speaking to CE client, file: " & fname.Replace(".mp3", ".wav"), "", 0, "BravoBex", 0, True, 0, 0)
                                                    ' A Nothing strData marks the client as skipped; the
                                                    ' other clients are still served.
                                                    strData = Nothing
                                                End Try
                                            Else
                                                strData = "PLAYWAV|" & Convert.ToBase64String(ar) & Chr(2)

                                            End If
                                            If Not strData Is Nothing Then
                                                WriteDebug("Sending TTS to client " & client.Name & " Size=" & strData.Length.ToString)
                                                client.SendData(strData)
                                            End If
                                        End If
                                    Catch ex As Exception
                                        WriteMon("HSTouch Server Error", "Speaking to " & strDestination & ", exception on " & client.Name & ", :" & ex.Message, "", 0, "BravoBex", 0, True, 0, 0)
                                        ' The lock is released on return, and clients after the
                                        ' failing one receive nothing.
                                        Return False
                                    End Try
                                End If
                            End If
                        End While
                    End SyncLock
                End If
            Else
                WriteMon("Warning", "Wave file not found when speaking, file: " & fname, "", 0, "BravoBex", 0, True, 0, 0)
            End If
        Catch ex As Exception
            WriteMon("Error", "In Speak: " & ex.Message & "->" & ex.StackTrace & " If playing an audio file to a CE device, the file MUST be a .wav file", "", 0, "BravoBex", 0, True, 0, 0)
        End Try

        Return True
    End Function

    ''' <summary>
    ''' Returns a SortedList of the names of clients not marked ReadyToRemove, with designer clients
    ''' and unnamed clients left out when ExcludeDesigner is True. An empty table returns an empty
    ''' list.
    ''' </summary>
    Function ClientList(ByVal ExcludeDesigner As Boolean) As SortedList
        Dim rcliststring As New SortedList
        Dim enumera As IDictionaryEnumerator
        Dim item As DictionaryEntry
        Dim client As ClientConnection
        SyncLock ClientTable.SyncRoot
            If ClientTable.Count = 0 Then
                Return rcliststring
            End If
            enumera = ClientTable.GetEnumerator
            While enumera.MoveNext
                item = enumera.Current
                client = item.Value
                If Not client.ReadyToRemove Then
                    If ExcludeDesigner Then
                        If Not (client.Client_Type = ClientConnection.Client_Types.Client_Type_HST_Designer) Then
                            If Not (client.Name = "") Then
                                ' The key is the name with the shared client_tag counter appended,
                                ' so two clients both named "Den" at tags 5 and 6 get keys "Den5"
                                ' and "Den6". Without the suffix, SortedList.Add would throw on
                                ' the duplicate name. Sorting is by this string key.
                                rcliststring.Add(client.Name & client_tag.ToString, client.Name)
                            End If
                        End If
                    Else
                        rcliststring.Add(client.Name & client_tag.ToString, client.Name)
                    End If
                    ' client_tag advances for every non-removed client, including ones filtered
                    ' out. It is never reset, so keys differ between calls.
                    client_tag += 1
                End If
            End While
        End SyncLock
        Return rcliststring
    End Function


    ''' <summary>
    ''' Passes the first "|"-separated field of the parameters to the sending client's Speaker as a
    ''' recognised phrase. Clients without a Speaker are ignored. A success reply is sent in every
    ''' case, including when processing throws.
    ''' </summary>
    Protected Sub RecognitionPhrase(ByVal Command_Args As Command_Data)
        Try
            Command_Args.dataArray = Split(Command_Args.parms, "|")
        Catch
            Command_Args.dataArray = Nothing
        End Try
        If Command_Args.dataArray IsNot Nothing Then
            Try
                Console.WriteLine("Recognized phrase from device: " & Command_Args.dataArray(0))

                If Not Command_Args.sender.Speaker Is Nothing Then
                    Dim locid As String = ""
                    ' The location id is whatever follows the first ":" in the client name. For
                    ' example, "Kitchen:3" gives "3"; a name without a colon gives an empty id.
                    If Command_Args.sender.Name.Contains(":") Then
                        locid = Command_Args.sender.Name.Substring(Command_Args.sender.Name.IndexOf(":") + 1)
                    End If
                    Command_Args.sender.Speaker.Recognize(Command_Args.dataArray(0), locid)
                End If
            Catch ex As Exception
                Console.WriteLine("Error processing voice recognition phrase: " & ex.Message)
            End Try
        End If
        ReplySuccess(Command_Args)
    End Sub

    ''' <summary>
    ''' Validates a button request with three "|"-separated fields: device reference, button name
    ''' and button data. Each failed check logs an error and replies to the sender with the request
    ''' id and a numbered message, then stops. Requests that pass validation are logged as
    ''' unsupported and answered with success.
    ''' </summary>
    Protected Sub DeviceCommand_CAPIHandleButton(ByVal Command_Args As Command_Data)

        Dim bName As String = ""
        Dim bData As String = ""
        Dim dvInt As Integer = Nothing
        Try
            Command_Args.dataArray = Split(Command_Args.parms, "|")
        Catch ex As Exception
            Command_Args.dataArray = Nothing
        End Try
        If Command_Args.dataArray IsNot Nothing Then
            ' UBound below 2 means fewer than three fields. For example, "5|Play" has UBound 1 and
            ' is rejected with error (1).
            If UBound(Command_Args.dataArray) < 2 Then
                WriteMon("HSTouch Server Error", "(1) CAPIHandleButton was not provided with a complete set of parameters.", "", 0, "BravoBex", 0, True, 0, 0)
                Command_Args.sender.SendData(Command_Args.id & "|" & "(1) CAPIHandleButton was not provided with a complete set of parameters." & Chr(2))
                Exit Sub
            End If
        Else
            WriteMon("HSTouch Server Error", "(2) CAPIHandleButton was not provided with a complete set of parameters.", "", 0, "BravoBex", 0, True, 0, 0)
            Command_Args.sender.SendData(Command_Args.id & "|" & "(2) CAPIHandleButton was not provided with a complete set of parameters." & Chr(2))
            Exit Sub

        End If

        ' Val reads only a leading number. "12abc" gives 12, while "abc" or "" gives 0, which the
        ' check below rejects as error (3).
        dvInt = Val(Command_Args.dataArray(0).Trim)
        If dvInt < 1 Then
            WriteMon("HSTouch Server Error", "(3) CAPIHandleButton was passed an invalid device reference Command_Args.id.", "", 0, "BravoBex", 0, True, 0, 0)
            Command_Args.sender.SendData(Command_Args.id & "|" & "(3) CAPIHandleButton was passed an invalid device reference Command_Args.id." & Chr(2))
            Exit Sub
        End If
        bName = Command_Args.dataArray(1)
        If bName Is Nothing Then
            bName = ""
        End If
        If bName.Trim = "" Then
            WriteMon("HSTouch Server Error", "(4) CAPIHandleButton was passed an invalid button name.", "", 0, "BravoBex", 0, True, 0, 0)
            Command_Args.sender.SendData(Command_Args.id & "|" & "(4) CAPIHandleButton was passed an invalid button name." & Chr(2))
            Exit Sub
        End If
        bData = Command_Args.dataArray(2)
        If bData Is Nothing Then
            bData = ""
        End If
        If bData.Trim = "" Then
            WriteMon("HSTouch Server Error", "(5) CAPIHandleButton was passed invalid button data.", "", 0, "BravoBex", 0, True, 0, 0)
            Command_Args.sender.SendData(Command_Args.id & "|" & "(5) CAPIHandleButton was passed invalid button data." & Chr(2))
            Exit Sub
        End If
        Dim resultmsg As String = ""
        Try


            ' The only work done for a valid request is this log entry. resultmsg becomes
            ' non-empty only if the logging call itself throws.
            WriteMon("HSTouch Server", "capihandlebutton requested, currently not supported.", "", 0, "BravoBex", 0, True, 0, 0)
        Catch ex As Exception
            resultmsg = ex.Message
        End Try
        If resultmsg Is Nothing Then
            resultmsg = ""
        End If
        ' A non-blank resultmsg is reported as error (6) and suppresses the success reply.
        ' Otherwise the sender receives the standard success reply.
        If resultmsg.Trim <> "" Then
            WriteMon("HSTouch Server Error", "(6) CAPIHandleButton failed with reason: " & resultmsg, "", 0, "BravoBex", 0, True, 0, 0)
            Command_Args.sender.SendData(Command_Args.id & "|" & "(6) CAPIHandleButton failed with reason: " & resultmsg & Chr(2))
            Exit Sub
        End If
        ReplySuccess(Command_Args)
    End Sub
End Class
End Namespace
