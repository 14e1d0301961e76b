' Provides shared helpers: text escaping, converting seconds into days/hours/minutes/seconds,
' locating audio files, FTP operations, version comparison and a platform check, plus event
' plumbing for the host. Callback registrations live in the shared CBObjList, keyed by strings
' built from plugin, instance, function and event type; every add, remove and scan locks on its
' SyncRoot except RemoveAllCallbacks. Device-change webhooks go through a producer/consumer path:
' SendEventWebbHookStatusValueChange pushes device refs onto whqueue and signals whev, and one
' lazily started thread drains the queue and posts JSON to each registered URL. Generic, backup,
' setup and config events are packed into an object array whose first element is the integer event
' type, then handed to hsiface.SendEventCallBack, which does nothing while hsiface is Nothing.
#Region "Imports"
Imports System.Data.SQLite
Imports System.IO
Imports System.Net
Imports System.Text
Imports System.Threading
Imports Newtonsoft.Json
Imports Scheduler
Imports Scheduler.Classes
Imports HomeSeer.PluginSdk.Logging
Imports HomeSeer.PluginSdk.Systems
Imports HomeSeerAPI
#End Region

Namespace SyvoNia
Partial Module Global_Utils
#Region "Private Variables"
    ''' <summary>
    ''' Guards the check-and-create of the webhook worker thread, so concurrent callers can start at
    ''' most one thread.
    ''' </summary>
    Private whthLock As New Object
#End Region

#Region "Public Function Escape"
    ''' <summary>
    '''     Puts text in COM acceptable package; short, checks each char
    ''' </summary>
    ''' <param name="strInput">Data to put in form for web URL</param>
    ''' <returns>Data that is acceptable for a web URL</returns>
    Public Function Escape(strInput As String) As String
        ' The result is built one character at a time; if an exception occurs, the Catch only
        ' logs, so the partially escaped text built so far is returned.
        Dim strResult As New StringBuilder
        Dim Ref As Integer
        Dim Code As Integer

        Try
            For Ref = 0 To strInput.Length - 1
                ' Asc yields the character's code, and the Select keeps a small ASCII set
                ' unchanged while every other code becomes a percent escape.
                Code = Asc(strInput.Substring(Ref, 1))
                Select Case Code
                    ' Kept as-is: A-Z, a-z, 0-9, "@", "*" and "+", "-" "." and "/", and "_";
                    ' anything else, such as a space or ":", is escaped.
                    Case 65 To 90
                        strResult.Append(strInput.Substring(Ref, 1))
                    Case 97 To 122
                        strResult.Append(strInput.Substring(Ref, 1))
                    Case 48 To 57
                        strResult.Append(strInput.Substring(Ref, 1))
                    Case 64
                        strResult.Append(strInput.Substring(Ref, 1))
                    Case 42 To 43
                        strResult.Append(strInput.Substring(Ref, 1))
                    Case 45 To 47
                        strResult.Append(strInput.Substring(Ref, 1))
                    Case 95
                        strResult.Append(strInput.Substring(Ref, 1))
                    Case Else
                        ' A one-digit hex code gets a leading zero so escapes are at least two
                        ' digits, e.g. tab (9) becomes %09 while space (32) becomes %20.
                        If Code.ToString("X").Length = 1 Then
                            strResult.Append("%0" & Hex(Code).ToString)
                        Else
                            strResult.Append("%" & Hex(Code).ToString)
                        End If
                End Select
            Next

        Catch ex As Exception
            WriteMon("Error", "Error escaping text, " & ex.Message, "", 0, "HomeSeer", 0, True, 0, 0)
        End Try
        Return strResult.ToString

    End Function

#End Region

    ''' <summary>
    '''     Convert total seconds into days, hours, minutes, seconds
    ''' </summary>
    ''' <param name="inSeconds"></param>
    ''' <returns></returns>
    Public Function ConvertDHMS(inSeconds As Integer) As clsDHMS
        Dim days As Integer
        Dim hours As Integer
        Dim minutes As Integer
        Dim seconds As Integer
        Dim result As New clsDHMS
        On Error Resume Next
        ' Each stage carries into the next unit only when it overflows; e.g. 90061 gives 1501
        ' minutes and 1 second, then 25 hours and 1 minute, then 1 day and 1 hour, so the result
        ' is 1d 1h 1m 1s.
        seconds = inSeconds

        ' For zero or negative input none of these branches runs, so the whole value ends up in
        ' iSeconds and the other fields stay 0.
        If seconds > 59 Then
            minutes = seconds \ 60
            seconds = seconds Mod 60
        End If

        If minutes > 59 Then
            hours = minutes \ 60
            minutes = minutes Mod 60
        End If

        If hours > 23 Then
            days = hours \ 24
            hours = hours Mod 24
        End If

        result.iDays = days
        result.iHours = hours
        result.iMinutes = minutes
        result.iSeconds = seconds
        Return result
    End Function

    ''' <summary>
    ''' Empties the whole callback table in one call, without filtering by plugin or event type; it
    ''' returns quietly when the table was never created.
    ''' </summary>
    Public Sub RemoveAllCallbacks()

        On Error Resume Next
        If CBObjList Is Nothing Then Exit Sub
        If CBObjList.Count > 0 Then
            For Each de As DictionaryEntry In CBObjList
                de.Value = Nothing
            Next
            CBObjList.Clear()
        End If
    End Sub

    ''' <summary>
    ''' Removes registrations whose PIName equals the given name exactly, or whose Script matches it
    ''' after trimming and ignoring case; evType 0 removes every event type for that name, and a
    ''' nonzero evType removes only that type.
    ''' </summary>
    Public Sub RemoveCallbacks(PIorScriptName As String, Optional evType As Integer = 0)
        Dim de As DictionaryEntry
        Dim ocb As objcb
        Dim keysToDelete As New SortedList
        Dim de_to_delete As DictionaryEntry
        ' Colons are stripped before matching, so a name passed with a colon is compared without
        ' it.
        PIorScriptName = PIorScriptName.Replace(":", "")
        Try
            If CBObjList Is Nothing Then
                Exit Sub
            End If

            SyncLock CBObjList.SyncRoot
            If CBObjList.Count > 0 Then
                For Each de In CBObjList
                    ocb = DirectCast(de.Value, objcb)
                    If ocb.PIName = PIorScriptName Then
                        ' A nonzero evType counts as True here, which switches on the per-type
                        ' filter.
                        If evType Then
                            If ocb.evtype = evType Then
                                keysToDelete.Add(de.Key, de.Value)
                            End If
                        Else
                            keysToDelete.Add(de.Key, de.Value)
                        End If
                    ElseIf ocb.Script.Trim.ToLower = PIorScriptName.Trim.ToLower Then
                        If evType Then
                            If ocb.evtype = evType Then
                                keysToDelete.Add(de.Key, de.Value)
                            End If
                        Else
                            keysToDelete.Add(de.Key, de.Value)
                        End If
                    End If
                Next
            End If
            ' Deletion happens in a second pass over keysToDelete because changing CBObjList while
            ' For Each is enumerating it would throw; each removal is tried separately so one
            ' failure is logged without stopping the rest.
            For Each de_to_delete In keysToDelete
                Try
                    CBObjList.Remove(de_to_delete.Key)
                Catch ex As Exception
                    WriteMon("Error", "In Remove callbacks, could not remove callback " & de_to_delete.Key.ToString & ", error: " & ex.Message, "", 0, "HomeSeer", 0, True, 0, 0)
                End Try
            Next
            End SyncLock
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' Returns a full path to an existing file, or "" after logging an error when none is found. A
    ''' name containing ":\" or "\\", or starting with "/", is treated as absolute and only checked
    ''' for existence.
    ''' </summary>
    Public Function GetWaveFilePath(fname As String) As String
        Dim wfpath As String = ""
        'fix paths
        fname = FixPath(fname)
        ' InStr returns a position (0 when not found), so Or on these integers is true whenever
        ' either substring occurs anywhere in the name.
        If InStr(fname, ":\") Or InStr(fname, "\\") Or fname.StartsWith("/") Then
            wfpath = fname
            If Not File.Exists(fname) Then
                WriteMon("Error", "Cannot find wave file: " & wfpath, "", 0, "HomeSeer", 0, True, 0, 0)
                Return ""
            End If
        Else
            ' Plugin can send absolute path in file name, otherwise we check in the 
            ' default locations
            If File.Exists(FixPath(gExePath & "\") & fname) Then
                Return FixPath(gExePath & "\") & fname
            End If
            ' Relative names are searched in this order: the executable folder, then wave, scripts
            ' and Media, then the executable folder again; e.g. "chime.wav" found only in scripts
            ' resolves to gExePath plus "\scripts\chime.wav" after FixPath.
            wfpath = FixPath(gExePath & "\wave\" & fname)
            If Not File.Exists(wfpath) Then
                wfpath = FixPath(gExePath & "\scripts\" & fname)
                If Not File.Exists(wfpath) Then
                    wfpath = FixPath(gExePath & "\Media\" & fname)
                    If Not File.Exists(wfpath) Then
                        wfpath = FixPath(gExePath & "\" & fname)
                        If Not File.Exists(wfpath) Then
                            WriteMon("Error", "Cannot find audio file, tried Media, scripts, and wave folders: " & fname, "", 0, "HomeSeer", 0, True, 0, 0)
                            Return ""
                        End If
                    End If
                End If
            End If
        End If
        Return wfpath
    End Function

    ''' <summary>
    '''     Upload or download files with FTP
    ''' </summary>
    ''' <param name="host">FTP host</param>
    ''' <param name="username">FTP Login username</param>
    ''' <param name="password">FTP Login password</param>
    ''' <param name="command">Command to send to the device, in DIR DEL RENAME PUT GET</param>
    ''' <param name="Path">Path on host</param>
    ''' <param name="local_file">Path to local file</param>
    ''' <param name="remote_file">Path to remote file</param>
    ''' <returns>Results of the operation</returns>
    Public Function FTPFile(host As String, username As String, password As String, command As String, Path As String, local_file As String, remote_file As String) As String

        ' The result string is "" after a successful DEL or RENAME, the CRLF-joined listing for
        ' DIR, an error text on failure, and otherwise ftp.MessageString. The connection always
        ' uses port 21.
        Dim ftp As clsFTP = Nothing
        Dim retstr As String = ""
        Dim ret As Boolean
        Dim com As String = ""
        Dim retval As String = ""

        If String.IsNullOrEmpty(command) Then
            FTPFile = "No command given"
            Exit Function
        End If
        ' The command keyword is taken from command with MidString using a space delimiter; an
        ' empty keyword returns "No command given" before any connection is opened.
        com = MidString(command, 1, " ")
        If com = "" Then
            FTPFile = "No command given"
            Exit Function
        End If
        Try

            ftp = New clsFTP(host, Path, username, password, 21)
            ret = ftp.Login()
            ' When Login fails, no command runs and the function falls through to return
            ' ftp.MessageString, which carries the login failure text.
            If ret Then
                If Path <> "" Then
                    ret = ftp.ChangeDirectory(Path)
                    If ret = False Then
                        ftp.CloseConnection()
                        FTPFile = "ERROR: Unable to change to directory: " & Path & " " & ftp.MessageString
                        Exit Function
                    End If
                End If
                ' execute command
                Select Case UCase(com)
                    ' DIR lists with the "*" pattern and joins the entries with CRLF; any
                    ' exception here becomes a "DIR ERROR" string instead of reaching the outer
                    ' handler.
                    Case "DIR"
                        Try
                            Dim list() As String = ftp.GetFileList("*")

                            retstr = Join(list, vbCrLf)
                            ftp.CloseConnection()

                            FTPFile = retstr
                        Catch ex As Exception
                            retstr = "DIR ERROR: Unable to get directory: " & ftp.MessageString
                            ftp.CloseConnection()
                            FTPFile = retstr
                        End Try
                        Exit Function
                    Case "DEL"
                        ret = ftp.DeleteFile(remote_file)
                        If ret Then
                            ftp.CloseConnection()
                            FTPFile = ""
                        Else
                            FTPFile = "DEL ERROR: Unable to delete file: " & ftp.MessageString
                            ftp.CloseConnection()
                            Exit Function
                        End If
                        Exit Function
                    Case "RENAME"
                        ' local_file is passed as the first argument and is the name reported in
                        ' the error text; remote_file is passed second.
                        ret = ftp.RenameFile(local_file, remote_file)
                        If ret Then
                            ftp.CloseConnection()
                            FTPFile = ""
                        Else
                            FTPFile = "RENAME ERROR: Unable to rename file " & local_file & " : " & ftp.MessageString
                            ftp.CloseConnection()
                            Exit Function
                        End If
                        Exit Function
                    ' PUT and GET do not exit inside the Select, so after a successful transfer
                    ' control reaches the code after the Try, and the server's last message
                    ' becomes the result.
                    Case "PUT"
                        Try
                            ftp.SetBinaryMode(True)
                        Catch ex As Exception
                            FTPFile = "PUT (1) ERROR: " & ex.Message
                            Exit Function
                        End Try
                        ' With no remote_file, the one-argument UploadFile overload is used;
                        ' otherwise the file is uploaded under the given remote name.
                        If remote_file = "" Then
                            Try
                                ftp.UploadFile(local_file)
                            Catch ex As Exception
                                FTPFile = "PUT (2) ERROR: " & ex.Message
                                Exit Function
                            End Try
                        Else
                            Try
                                ftp.UploadFile(local_file, remote_file)
                            Catch ex As Exception
                                FTPFile = "PUT (3) ERROR: " & ex.Message
                                Exit Function
                            End Try
                        End If

                    Case "GET"
                        Try
                            ' Unlike PUT, a failure to switch GET to binary mode is ignored and
                            ' the download is still attempted.
                            ftp.SetBinaryMode(True)
                        Catch ex As Exception
                        End Try

                        Try
                            ftp.DownloadFile(remote_file, local_file)
                        Catch ex As Exception
                            FTPFile = "GET ERROR: " & ex.Message
                            Exit Function
                        End Try
                End Select
            End If
        Catch ex As Exception
            ' Unexpected errors are both logged and kept in retval, which makes them the
            ' function's result instead of ftp.MessageString.
            WriteMon("Error", "FTP Error(" & Erl().ToString & "): " & ex.Message, "", 0, "HomeSeer", 0, True, 0, 0)
            retval = "Error: FTP(" & Erl().ToString & "): " & ex.Message
        Finally
            ' The Finally runs even on the Exit Function paths above, and closes the connection
            ' only when ftp.flag_bool is set.
            If ftp.flag_bool Then
                ftp.CloseConnection()
            End If
        End Try

        ' An empty retval means no unexpected exception occurred, so the FTP object's last message
        ' is reported.
        If String.IsNullOrEmpty(retval) Then
            If ftp IsNot Nothing Then
                FTPFile = ftp.MessageString
                Exit Function
            End If
        End If
        FTPFile = retval
    End Function

    ''' <summary>
    ''' Compares two file specifications
    ''' </summary>
    ''' <param name="strFileVersion1">The version of the first file to compare</param>
    ''' <param name="strFileVersion2">The version of the second file to compare</param>
    ''' <returns>1 if version1 > version 2, 0 if version1 = version2, -1 if version 1 < version 2</returns>
    Public Function CompareFileVersion(ByRef strFileVersion1 As String, ByRef strFileVersion2 As String) As Short
        ' Segments are compared numerically with Val, which reads a non-numeric segment as 0. E.g.
        ' "1.2.10" vs "1.2.9" gives 1 because 10 > 9 at the third segment; the first differing
        ' segment decides the result.
        Dim sOutcome As Short = 0
        Dim strVersions1() As String = Split(strFileVersion1, ".")
        Dim strVersions2() As String = Split(strFileVersion2, ".")
        Dim iCtr As Short

        For iCtr = 0 To UBound(strVersions1)
            If Val(strVersions1(iCtr)) > Val(strVersions2(iCtr)) Then
                sOutcome = 1
            ElseIf Val(strVersions1(iCtr)) < Val(strVersions2(iCtr)) Then
                sOutcome = -1
            End If

            If sOutcome <> 0 Then Exit For
        Next iCtr

        ' When all shared segments are equal and version2 has more segments, only its last segment
        ' is checked; e.g. "1.2" vs "1.2.5" gives -1, and "1.2" vs "1.2.0" gives 0. The ByRef
        ' strings are only read.
        If sOutcome = 0 AndAlso UBound(strVersions2) > UBound(strVersions1) Then
            If Val(strVersions2(UBound(strVersions2))) <> 0 Then
                sOutcome = -1
            End If
        End If

        CompareFileVersion = sOutcome
    End Function
    Public Function IsNT() As Boolean
        ' This Function simplifies determining the platform ID
        ' making it easier to decipher this property from the
        ' PlatformID enumeration.
        Dim OSVer As OperatingSystem

        ' Get the .NET Platform version info.
        OSVer = Environment.OSVersion

        ' Return a True/False value for the platform type based
        ' the platform ID.

        Select Case OSVer.Platform
            ' Only Win32NT returns True; every other platform, including Unix and MacOSX values,
            ' ends in False.
            Case PlatformID.Win32NT
                Return True
            Case PlatformID.Win32S
                Return False
            Case PlatformID.Win32Windows
                Return False
            Case PlatformID.WinCE
                Return False
            Case Else
                Return False
        End Select
    End Function

    Public Sub SendEventWebbHookStatusValueChange(ref As Integer)
        ' Does nothing when no webhooks are registered; once 200 refs are pending, further changes
        ' are dropped without notice, and any exception is swallowed.
        Try
            If WebHookList.Count = 0 Then Exit Sub
            If whqueue.Count < 200 Then
                whqueue.Enqueue(ref)
                SyncLock whthLock
                    ' The worker thread is created only once, on first use; whev.Set then wakes it
                    ' at once instead of waiting for its 100 ms poll.
                    If whth Is Nothing Then
                        whth = New Thread(AddressOf WebHookThreadProc)
                        whth.Start()
                    End If
                End SyncLock
                whev.Set()
            End If
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Worker loop: it waits on whev for at most 100 ms, so it also notices new queue items and
    ''' gInShutDown without a signal, then drains the queue. Each dequeued ref is posted to every
    ''' webhook, and the thread ends only when gInShutDown is set.
    ''' </summary>
    Private Sub WebHookThreadProc()
        Dim lref As Integer
        Do
            If gInShutDown Then Exit Sub
            whev.WaitOne(100)
            If whqueue.Count > 0 Then
                Do While whqueue.Count > 0
                    If whqueue.TryDequeue(lref) Then
                        If WebHookList.Count > 0 Then
                            Dim url As String = ""
                            ' ToArray takes a snapshot, so webhooks added or removed during a slow
                            ' post do not break the enumeration.
                            For Each webhook In WebHookList.ToArray
                                Try
                                    url = webhook.url
                                    Dim post As New webhookpostdata
                                    post.type = "devicechange"
                                    Dim dv As DeviceClass = GetDeviceByRef(lref)
                                    ' If the ref no longer resolves to a device, nothing is posted
                                    ' for it, and the per-URL error flag is left unchanged.
                                    If dv IsNot Nothing Then
                                        post.data.ref = lref
                                        post.data.name = dv.HSName
                                        post.data.location = dv.HSLocation
                                        post.data.location2 = dv.HSLocation2
                                        post.data.value = dv.HSdevValue
                                        post.data.status = CAPIGetStatus(lref).Status
                                        post.data.last_change = dv.HSLast_Change
                                        Dim settings As New JsonSerializerSettings
                                        ' Dates such as last_change are serialized in the Json.NET
                                        ' Microsoft form "\/Date(...)\/" rather than ISO 8601.
                                        settings.DateFormatHandling = DateFormatHandling.MicrosoftDateFormat
                                        Dim postData As String = JsonConvert.SerializeObject(post, settings)
                                        Dim httpw As HttpWebRequest = CType(WebRequest.Create(webhook.url), HttpWebRequest)
                                        httpw.Method = "POST"
                                        Dim bytes As Byte() = System.Text.Encoding.UTF8.GetBytes(postData)
                                        httpw.ContentLength = bytes.Length
                                        httpw.ContentType = "application/json"
                                        ' The request stream is closed in Finally so the
                                        ' connection is released even if Write throws; GetResponse
                                        ' then sends the request and waits.
                                        Dim s = httpw.GetRequestStream()
                                        Try
                                            s.Write(bytes, 0, bytes.Length)
                                        Finally
                                            s.Close()
                                        End Try
                                        ' The response body is not read; closing it frees the
                                        ' connection for the next post.
                                        Dim response As WebResponse = httpw.GetResponse()
                                        response.Close()
                                        ' A successful post resets this URL's flag, so the next
                                        ' failure is logged again.
                                        WebHookErrorMessageDisplayed.Item(webhook.url) = False
                                    End If
                                Catch ex As Exception
                                    ' A WebException can carry an error response, which is closed
                                    ' here to release its connection.
                                    If TypeOf ex Is WebException AndAlso DirectCast(ex, WebException).Response IsNot Nothing Then DirectCast(ex, WebException).Response.Close()
                                    ' Only the first failure per URL is logged until a post to it
                                    ' succeeds, so a webhook that stays down does not flood the
                                    ' log with one warning per device change.
                                    If Not WebHookErrorMessageDisplayed.ContainsKey(webhook.url) OrElse Not WebHookErrorMessageDisplayed(webhook.url) Then
                                        WebHookErrorMessageDisplayed.Item(webhook.url) = True
                                        WriteMon(ELogType.Warning, "HomeSeer", "Posting to webhook failed: " & ex.Message & " URL: " & url)
                                    End If
                                End Try
                            Next
                        End If
                    End If
                Loop
            End If
        Loop
    End Sub
#Region "Register/UnRegister/Raise Generic and Local Event CB Routines"
    ''' <summary>
    ''' Event values not defined in HSEvent are ignored. The key is "K" + function name + "_" +
    ''' event name, e.g. "KOnEvt_GENERIC". It does not include the object, so a second registration
    ''' with the same function and event replaces the first.
    ''' </summary>
    Friend Sub RegisterLocalEventCB(evtype As HomeSeerAPI.Enums.HSEvent, ByRef CallbackObject As Object, CallBackFunction As String)
        Dim ocb As objcb

        If [Enum].IsDefined(GetType(HomeSeerAPI.Enums.HSEvent), CInt(evtype)) = False Then
            Exit Sub
        End If
        ocb = New objcb
        ocb.PIName = ""
        ocb.PIInstance = ""
        ocb.evtype = evtype
        ocb.Script = ""
        ocb.LocalObject = CallbackObject
        ocb.LocalFunction = CallBackFunction

        'NOTE: we will override any callback formerly registered for this function within this proc
        SyncLock CBObjList.SyncRoot
            Try
                ' A duplicate key makes Add throw ArgumentException; the old entry is then removed
                ' and the new one added, so the latest registration wins.
                CBObjList.Add("K" & CallBackFunction & "_" & evtype.ToString, ocb)
            Catch ex As ArgumentException
                Try
                    CBObjList.Remove("K" & CallBackFunction & "_" & evtype.ToString)
                Catch ex2 As Exception

                End Try

                Try
                    CBObjList.Add("K" & CallBackFunction & "_" & evtype.ToString, ocb)
                Catch

                End Try
            End Try
        End SyncLock
    End Sub


    ''' <summary>
    ''' Registers a plugin for a generic event type under the key "K" + PIName + ":" + PIInstance +
    ''' "-GENERIC-" + the trimmed lowercase type. E.g. PIName "PlugA", instance "" and type " Light
    ''' " give "KPlugA:-GENERIC-light".
    ''' </summary>
    Friend Sub RegisterGenericEventCB_Real(GenericType As String, PIName As String, PIInstance As String)
        Dim ocb As objcb = Nothing
        If String.IsNullOrEmpty(GenericType) Then Exit Sub
        If PIName Is Nothing Then Exit Sub
        If String.IsNullOrEmpty(PIName.Trim) Then Exit Sub

        ocb = New objcb
        ocb.PIName = PIName
        ocb.PIInstance = PIInstance
        ocb.evtype = HomeSeerAPI.Enums.HSEvent.GENERIC
        ocb.GenericType = GenericType.Trim.ToLower

        SyncLock CBObjList.SyncRoot
            Try
                ' Unlike local callbacks, a duplicate registration is ignored here, so the first
                ' one stays in place.
                CBObjList.Add("K" & ocb.PIName & ":" & ocb.PIInstance & "-" & HomeSeerAPI.Enums.HSEvent.GENERIC.ToString & "-" & ocb.GenericType, ocb)
            Catch ex As ArgumentException
            End Try
        End SyncLock

    End Sub

    Friend Sub UnRegisterGenericEventCB_Real(GenericType As String, PIName As String, PIInstance As String)
        If GenericType Is Nothing Then Exit Sub
        If PIName Is Nothing Then Exit Sub
        If String.IsNullOrEmpty(GenericType.Trim) Then Exit Sub
        If String.IsNullOrEmpty(PIName.Trim) Then Exit Sub

        ' The key is built exactly as at registration. PIName and PIInstance must match exactly,
        ' while the type is matched after trimming and lowercasing.
        Dim key As String = "K" & PIName & ":" & PIInstance & "-" & HomeSeerAPI.Enums.HSEvent.GENERIC.ToString & "-" & GenericType.Trim.ToLower

        If CBObjList Is Nothing Then Exit Sub
        If CBObjList.Count = 0 Then Exit Sub

        ' remove callback if it's in the queue currently
        SyncLock CBObjList.SyncRoot
            If CBObjList.ContainsKey(key) Then
                Try
                    CBObjList.Remove(key)
                Catch ex As Exception

                End Try
            End If
        End SyncLock

    End Sub
    ''' <summary>
    ''' Call when a device has some UI input, does not actually change the device value
    ''' </summary>
    ''' <param name="GenericType">Type identifier</param>
    ''' <param name="Parms">array of parameters--8 max</param>
    ''' <param name="PIName">Plugin name sender</param>
    ''' <remarks>Control Type is sent in as first parameter; Can be any string you like, but publish them in your doc</remarks>
    Friend Sub RaiseGenericEventCB_Real(GenericType As String, Parms() As Object, PIName As String)
        ' Builds newParms as [GenericType, PIName, Parms(0), Parms(1), ...]; e.g. three Parms give
        ' UBound 2, startPt 4 and five slots. Nothing or an empty array gives two slots, and the
        ' copy loop from 2 to 1 does not run.
        Dim tme As objcb = Nothing
        If GenericType Is Nothing Then Exit Sub
        If String.IsNullOrEmpty(GenericType.Trim) Then Exit Sub
        If PIName Is Nothing Then Exit Sub
        If String.IsNullOrEmpty(PIName.Trim) Then Exit Sub

        Dim newParms() As Object
        Dim startPt As Integer = 1
        Dim x As Integer
        Try
            If Parms Is Nothing Then
                ReDim newParms(1)
            ElseIf Parms.Length < 0 Then
                ReDim newParms(1)
            Else
                startPt = UBound(Parms) + 2
                ReDim newParms(startPt)
            End If
            newParms(0) = GenericType
            newParms(1) = PIName
            For x = 2 To UBound(newParms)
                newParms(x) = Parms(x - 2)
            Next

        Catch ex As Exception
            Exit Sub
        End Try

        If newParms Is Nothing Then Exit Sub
        If newParms.Length < 2 Then Exit Sub
        If newParms(0) Is Nothing Then Exit Sub
        If newParms(1) Is Nothing Then Exit Sub

        'iterate through reg events and update anyone who is watching
        SyncLock CBObjList.SyncRoot
            ' The scan looks for the first GENERIC registration whose type equals the raised type,
            ' or whose type is "*". Finding one sends the event once through SetGenericTypeEvent,
            ' and the host's callback mechanism then fans it out; if that call throws, the scan
            ' moves on to the next match.
            For i = 0 To CBObjList.Count - 1
                tme = CType(CBObjList.GetByIndex(i), objcb)
                If tme IsNot Nothing Then
                    If tme.evtype = CInt(HomeSeerAPI.Enums.HSEvent.GENERIC) Then
                        ' Stored types were already lowercased at registration, so lowercasing the
                        ' raised type makes the match case-insensitive.
                        If tme.GenericType = GenericType.Trim.ToLower Or tme.GenericType.Trim = "*" Then
                            Try
                                SetGenericTypeEvent(newParms)
                                Exit For    ' if we completed successfully, only process one send, will hurry things up
                            Catch ex As Exception
                            End Try
                        End If
                    End If
                End If
            Next
        End SyncLock
    End Sub
    ''' <summary>
    ''' Prepends the integer GENERIC code to the given parameters; e.g. ["light", "PlugA", 5]
    ''' becomes [GENERIC, "light", "PlugA", 5], so oParms always holds one element more than Parms.
    ''' </summary>
    Public Sub SetGenericTypeEvent(ByVal Parms As Object())
        Dim NumParms As Integer
        Dim oParms() As Object
        If Parms Is Nothing Then Exit Sub
        If Parms.Length < 0 Then Exit Sub
        If Parms(0) Is Nothing Then Exit Sub
        If Parms(0).ToString.Trim = "" Then Exit Sub
        NumParms = UBound(Parms) + 1
        ReDim oParms(NumParms)
        Try
            oParms(0) = CInt(HomeSeerAPI.Enums.HSEvent.GENERIC)
            For i = 1 To NumParms
                oParms(i) = Parms(i - 1)
            Next

            ' With no host interface nothing is sent, and errors are logged only while the program
            ' is not shutting down.
            If hsiface Is Nothing Then Exit Sub
            hsiface.SendEventCallBack(HomeSeerAPI.Enums.HSEvent.GENERIC, oParms)
        Catch ex As Exception
            If gInShutDown = False Then WriteMon("Error", "In SetGenericTypeEvent: " & ex.Message, "", 0, "", 0, False, 0, 0)
        End Try
    End Sub


#End Region


    ''' <summary>
    ''' The payload is [BACKUP_CHANGE, mode], both as integers, so receivers get plain numbers
    ''' rather than enum types.
    ''' </summary>
    Public Sub BackupChangeEvent(ByVal mode As HomeSeerAPI.Enums.eBackupChangeEvent)
        Dim oParms(1) As Object
        Try
            oParms(0) = CInt(HomeSeerAPI.Enums.HSEvent.BACKUP_CHANGE)
            oParms(1) = CInt(mode)
            If hsiface Is Nothing Then Exit Sub
            hsiface.SendEventCallBack(HomeSeerAPI.Enums.HSEvent.BACKUP_CHANGE, oParms)
        Catch ex As Exception
            If gInShutDown = False Then WriteMon("Error", "In BackupChangeEvent: " & ex.Message, "", 0, "", 0, False, 0, 0)
            Exit Sub
        End Try
    End Sub

    ''' <summary>
    ''' The payload is [SETUP_CHANGE, section, key, value]; the strings are passed on unchanged.
    ''' </summary>
    Public Sub SetSetupChangeEvent(ByVal section As String, ByVal key As String, ByVal value As String)
        Dim oParms(3) As Object
        Try
            oParms(0) = CInt(HomeSeerAPI.Enums.HSEvent.SETUP_CHANGE)
            oParms(1) = section
            oParms(2) = key
            oParms(3) = value
            If hsiface Is Nothing Then Exit Sub
            hsiface.SendEventCallBack(HomeSeerAPI.Enums.HSEvent.SETUP_CHANGE, oParms)
        Catch ex As Exception
            If gInShutDown = False Then WriteMon("Error", "In SetSetupChangeEvent: " & ex.Message, "", 0, "", 0, False, 0, 0)
            Exit Sub
        End Try
    End Sub


    ''' <summary>
    ''' Generate a config change event
    ''' </summary>
    ''' <param name="cond_type">condition type name</param>
    ''' <param name="id">condition id</param>
    ''' <param name="dev_or_ev_ref">device or event refernce number; 0 if category refers to entire system</param>
    ''' <param name="DAC">how changed</param>
    ''' <param name="WhatChanged">in plain english what changed</param>
    ''' <remarks></remarks>
    Public Sub SetConfigChangeEvent(ByVal cond_type As EConfigChangeTarget, ByVal id As Integer, ByVal dev_or_ev_ref As Integer, ByVal DAC As EConfigChangeAction, ByVal WhatChanged As String)
        ' The six-element payload keeps the order event code, target, id, ref, action, text, with
        ' enums cast to Integer; receivers rely on this position order.
        Dim oParms(5) As Object
        Try
            oParms(0) = CInt(HomeSeerAPI.Enums.HSEvent.CONFIG_CHANGE)
            oParms(1) = CInt(cond_type)
            oParms(2) = id
            oParms(3) = dev_or_ev_ref
            oParms(4) = CInt(DAC)
            oParms(5) = WhatChanged
            If hsiface Is Nothing Then Exit Sub
            hsiface.SendEventCallBack(HomeSeerAPI.Enums.HSEvent.CONFIG_CHANGE, oParms)
        Catch ex As Exception
            If gInShutDown = False Then WriteMon("Error", "In SetConfigChangeEvent: " & ex.Message, "", 0, "", 0, False, 0, 0)
            Exit Sub
        End Try
    End Sub

End Module
End Namespace
