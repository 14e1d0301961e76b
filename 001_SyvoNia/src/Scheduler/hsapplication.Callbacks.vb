' Exposes host services to scripts and plugins: pinging, sound playback, script runs, settings,
' network and log queries, callback registration, and calls passed to plugins found by name and
' instance. Plugin calls search PluginUtil.IOobjs, but a name of "hstouch server" (any case) goes
' to gHSTouchPlug first. Event callbacks are queued: SendEventCallBack adds an objCallback to
' cbqueue, starts the single worker cbthread the first time, and signals cbev. The worker drains
' the queue. Status-change events run the scripts saved by RegisterStatusChangeCB, guarded by
' StatusChangeCBLock, and every other event goes to SendEventCallBackReal.
Option Explicit On
Imports System.Text
Imports System.Threading
Imports HomeSeer.ControlUtility
Imports HomeSeer.PluginSdk
Imports HomeSeer.PluginSdk.Logging
Imports HomeSeer.Web
Imports Microsoft.Win32
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq

Imports HomeSeerAPI
Imports Scheduler.Classes
Imports System.Collections.Concurrent
Imports HSCF.Communication.ScsServices.Service
Imports Scheduler.ScheduleAPI
Imports Scheduler.SchedulerTriggerStructures

Imports HomeSeer.ePathType
Imports HomeSeer.WebPageDesc
Imports Scheduler.Enums
Imports Scheduler.Objects
Imports SyvoNia
Imports SyvoNia.AlvoTra

Namespace Scheduler
Partial Public Class hsapplication : Inherits ScsService : Implements IHsController, IHSApplication

    ''' <summary>
    ''' Returns 1 when CPing.Ping reports -1, 0 for any other ping status, &amp;H6606 when the
    ''' socket cannot be opened, and -1 after logging a warning if anything throws.
    ''' </summary>
    Public Function ping(host As String, Optional timeout As Integer = Nothing) As Integer
        Try
            Dim p As New SyvoNia.ICMP_Packet.CPing
            p.HostName = host
            If p.Open() Then
                Dim pingstatus As Integer = p.Ping()
                If pingstatus = -1 Then
                    Return 1
                Else
                    Return 0
                End If
            End If
            ' Reached only when Open returned False, so this code tells an open failure apart from
            ' a ping result.
            Return &H6606
        Catch ex As Exception
            Call Global_Utils.WriteMon(ELogType.Warning, "HomeSeer", "Ping function returned an error:  " & ex.Message)
        End Try
        Return -1
    End Function

    ''' <summary>
    ''' Passes -1 for both volume arguments, where PlayWavFileVol passes the caller's values in the
    ''' same positions.
    ''' </summary>
    Public Sub PlayWavFile(ByVal FileName As String, Optional ByVal Host As String = "", Optional ByVal Wait As Boolean = False)
        gSpeech.PlayWavFile(FileName, Host, -1, -1, Wait)
    End Sub

    Public Sub PlayWavFileVol(ByVal FileName As String, ByVal vol_left As Integer, ByVal vol_right As Integer, Optional ByVal Host As String = "", Optional ByVal Wait As Boolean = False)
        gSpeech.PlayWavFile(FileName, Host, vol_left, vol_right, Wait)
    End Sub


    ''' <summary>
    ''' Builds one "name:instance" entry per running plugin holder, or "name:" when the instance is
    ''' Nothing or blank. Returns Nothing, not an empty array, when the global plugin reference or
    ''' the holder collection is missing or empty.
    ''' </summary>
    Public Function GetPluginsList() As String()
        Dim temp_list As New List(Of String)
        Dim IOObj As AbstractPluginHolder = Nothing
        Dim testname As String = ""

        'Get list of running plugins
        If SyvoNia.Global_Vars2.gHSPI Is Nothing Then Return Nothing
        If PluginUtil.IOobjs Is Nothing Then Return Nothing
        If PluginUtil.IOobjs.Count < 1 Then Return Nothing

        For i As Integer = 0 To (PluginUtil.IOobjs.Count - 1)

            Try
                IOObj = PluginUtil.IOobjs.Values(i)
                ' Holders without a usable name are skipped, and any exception for one holder only
                ' drops that entry, so the list holds the plugins that could be read.
                If IOObj Is Nothing Then Continue For
                testname = ""
                If IOObj.PluginName Is Nothing Then Continue For
                If String.IsNullOrEmpty(IOObj.PluginName.Trim) = True Then Continue For
                testname = IOObj.PluginName

                'check for plug instance (if used and check for a value)
                If Not IOObj.InstanceName Is Nothing Then
                    If String.IsNullOrEmpty(IOObj.InstanceName.Trim) = False Then
                        testname &= ":" & IOObj.InstanceName
                    Else
                        testname &= ":"
                    End If
                Else
                    testname &= ":"
                End If
                temp_list.Add(testname)
            Catch ex As Exception
                'just ignore it, keep loading.

            End Try
        Next

        Return temp_list.ToArray

    End Function
    ''' <summary>
    ''' plugname must not be Nothing, because ToLower runs on it before the Try. Returns Nothing
    ''' when no holder matches.
    ''' </summary>
    Public Function PluginFunction(ByVal plugname As String, ByVal pluginstance As String, ByVal func As String, ByVal parms() As Object) As Object Implements IHSApplication.PluginFunction
        Dim IOObj As AbstractPluginHolder
        Dim ret As Object = Nothing

        If plugname.ToLower = "hstouch server" Then
            Return gHSTouchPlug.PluginFunction(func, parms)
        End If

        Try
            'If more than 1 insteance of a plugin is running, this will only call the first one found
            For I As Integer = 0 To (PluginUtil.IOobjs.Count - 1)
                IOObj = PluginUtil.IOobjs.Values(I)

                If Not IOObj Is Nothing Then
                    ' Name and instance are compared in lower case. A Nothing pluginstance equals
                    ' an empty InstanceName, since VB string equality treats Nothing as "". Only
                    ' the first match is called.
                    If IOObj.PluginName.ToLower = plugname?.ToLower And IOObj.InstanceName.ToLower = pluginstance?.ToLower Then
                        ret = IOObj.PluginFunction(func, parms)
                        IOObj = Nothing
                        Exit For
                    End If
                End If
            Next
        Catch ex As Exception
            ' The error is logged under the plugin's name and then thrown again, wrapped, so the
            ' caller still sees the failure and the original exception stays as the inner one.
            WriteMon(ELogType.Error, plugname, $"Error while executing PluginFunction {func} with {If(parms?.Length, 0)} parameters - {ex.Message}")
            Throw New AggregateException($"Error while executing PluginFunction {func} with {If(parms?.Length, 0)} parameters - {ex.Message}", ex)
        End Try
        Return ret
    End Function

    Public Function PluginPropertyGet(ByVal plugname As String, ByVal pluginstance As String, ByVal prop As String, ByVal parms() As Object) As Object Implements IHSApplication.PluginPropertyGet
        Dim IOObj As AbstractPluginHolder
        Dim ret As Object = Nothing

        'If more than 1 instance of a plugin is running, this will call all of them, results will vary...
        If plugname.ToLower = "hstouch server" Then
            Return gHSTouchPlug.PluginPropertyGet(prop, parms)
        End If


        ' The loop does not stop at a match. When several holders match, each is queried and the
        ' last one's value is returned.
        For Each kvp As KeyValuePair(Of String, AbstractPluginHolder) In PluginUtil.IOobjs
            IOObj = kvp.Value
            If Not IOObj Is Nothing Then
                If IOObj.PluginName.ToLower = plugname.ToLower And IOObj.InstanceName.ToLower = pluginstance?.ToLower Then
                    ret = IOObj.PluginPropertyGet(prop, parms)
                End If
            End If
        Next
        Return ret
    End Function
    ''' <summary>
    ''' The HSTouch branch does not return, so a plugin holder whose name and instance also match
    ''' receives the same set afterwards.
    ''' </summary>
    Public Sub PluginPropertySet(ByVal plugname As String, ByVal pluginstance As String, ByVal prop As String, ByVal value As Object) Implements IHSApplication.PluginPropertySet, IHsController.LegacyPluginPropertySet
        If plugname.ToLower = "hstouch server" Then
            gHSTouchPlug.PluginPropertySet(prop, value)
        End If

        Dim IOObj As AbstractPluginHolder

        For Each kvp As KeyValuePair(Of String, AbstractPluginHolder) In PluginUtil.IOobjs
            IOObj = kvp.Value
            If Not IOObj Is Nothing Then
                If IOObj.PluginName.ToLower = plugname.ToLower And IOObj.InstanceName.ToLower = pluginstance?.ToLower Then
                    IOObj.PluginPropertySet(prop, value)
                End If
            End If
        Next

    End Sub

    Sub RemoveDelayedEvent(dvRef As Integer, event_name As String)
        SyvoNia.Global_Utils.RemoveDelayedTimer(dvRef, event_name)
    End Sub

    ''' <summary>
    ''' Reads the last event time saved in powerfail.ini, with the current time as the default. It
    ''' tries the HS date format, then Convert.ToDateTime, and falls back to Now. If the time is
    ''' older than the current time, it hands it to Trigger.CatchUp.
    ''' </summary>
    Sub PowerFailRecover() Implements IHSApplication.PowerFailRecover
        Dim LastEventTime As Date = Now
        Dim event_time As Date = Now
        Dim sevent_time As String = DateToStringHSFormat(Now)
        Dim vEventTime As String = ""
        Try
            vEventTime = GetSettingWithFile("HomeSeer", "Settings", "last_event_time", sevent_time, "powerfail.ini")
        Catch ex As Exception
            vEventTime = sevent_time
        End Try

        Try
            LastEventTime = DateFromStringHSFormat(vEventTime)
        Catch
            LastEventTime = Nothing
        End Try
        ' A failed parse leaves Date's default value, which compares equal to Nothing here, so the
        ' next parser gets a turn.
        If LastEventTime = Nothing Then
            Try
                LastEventTime = Convert.ToDateTime(vEventTime)
            Catch
                LastEventTime = Nothing
            End Try
            If LastEventTime = Nothing Then LastEventTime = Now
        End If

        ' A gap under 501 ms means nothing was missed, which is also the result when every parse
        ' failed and LastEventTime became Now. For example, a saved 10:00:00 read at 10:05:00
        ' gives 300000 ms, so catch-up runs from 10:00:00.
        If event_time.Subtract(LastEventTime).TotalMilliseconds < 501 Then Exit Sub
        SyvoNia.Trigger.CatchUp(LastEventTime)
    End Sub

    ''' <summary>
    ''' Returns an empty string while the log system has not been created.
    ''' </summary>
    Function LogGet() As String Implements IHSApplication.LogGet
        If gLogSystem IsNot Nothing Then Return gLogSystem.GetLog(False)
        Return ""
    End Function

    ''' <summary>
    ''' Joins the files found under SourceDir with commas. On Error Resume Next lets any failure
    ''' fall through to the following statement. An array with exactly one element, including the
    ''' unchanged one-slot seed, gives an empty string.
    ''' </summary>
    Function RecurseFiles(SourceDir As String) As String Implements IHSApplication.RecurseFiles
        Dim files(0) As String
        Dim str_files As StringBuilder = New StringBuilder
        Dim i As Integer
        On Error Resume Next
        SyvoNia.Zip.RecurseDirectories(SourceDir, files)
        If UBound(files) = 0 Then Return ""
        For i = 0 To UBound(files)
            If str_files.Length = 0 Then
                str_files.Append(files(i))
            Else
                str_files.Append("," & files(i))
            End If
        Next

        Return str_files.ToString

    End Function

    Function RecurseFilesEx(SourceDir As String) As String() Implements IHSApplication.RecurseFilesEx
        '// SourceDir - The source directory to start recursing files
        '// RecurseFilesEx - A string array of the files within SourceDir and its children
        '// if error or no files found this function will return Nothing

        Dim files As ArrayList = Nothing
        Dim file_names() As String = Nothing


        ' A Nothing or whitespace-only directory returns Nothing without searching.
        If SourceDir Is Nothing Then Return Nothing
        If String.IsNullOrEmpty(SourceDir.Trim) = True Then Return Nothing

        files = New ArrayList


        On Error Resume Next
        SyvoNia.Zip.RecurseDirectories(SourceDir, file_names)
        If UBound(file_names) = 0 Then Return Nothing

        ' Copies the names into an ArrayList and then converts them to a String() for the caller.
        For i As Integer = 0 To file_names.Length - 1
            files.Add(file_names(i))

        Next

        Return CType(files.ToArray(GetType(String)), String())

    End Function
    ''' <summary>
    ''' Ignores event types outside the HSEvent enum and blank script names. A missing or blank
    ''' procedure defaults to "Main", and names are trimmed before they are stored.
    ''' </summary>
    Public Sub RegisterEventCB(evtype As HomeSeerAPI.Enums.HSEvent, ScriptFile As String, ScriptProc As String) Implements IHSApplication.RegisterEventCB
        Dim cbo As objcb
        If Not [Enum].IsDefined(GetType(HomeSeerAPI.Enums.HSEvent), evtype) Then Exit Sub
        If ScriptFile Is Nothing Then Exit Sub
        If String.IsNullOrEmpty(ScriptFile.Trim) = True Then Exit Sub
        If ScriptProc Is Nothing Then ScriptProc = "Main"
        If String.IsNullOrEmpty(ScriptProc.Trim) = True Then ScriptProc = "Main"

        cbo = New objcb
        cbo.Script = ScriptFile.Trim
        cbo.ScriptProc = ScriptProc.Trim
        cbo.evtype = evtype

        SyncLock CBObjList.SyncRoot
            Try
                ' The key joins script and event name. For example, "a.vb" with VALUE_CHANGE gives
                ' "Ka.vb_VALUE_CHANGE". An ArgumentException from Add, such as one for an existing
                ' key, is ignored, so the first registration for that script and event stays.
                CBObjList.Add("K" & cbo.Script & "_" & evtype.ToString, cbo)
            Catch ex As ArgumentException

            End Try
        End SyncLock
    End Sub

    Public Sub RegisterHelpLink(ByVal cbo As WebPageDesc) Implements IHSApplication.RegisterHelpLink
        gWebServer.RegisterHelpLink(cbo)

    End Sub

    Public Sub UnRegisterHelpLinks(plugin_name As String, plugin_instance As String) Implements IHS.UnRegisterHelpLinks
        SyvoNia.gWebServer.UnRegisterHelpLinks(plugin_name, plugin_instance)
    End Sub
    Public Sub RegisterLinkEx(ByVal cbo As WebPageDesc) Implements IHSApplication.RegisterLinkEx
        gWebServer.RegisterLinkEx(cbo)

    End Sub

    Public Sub UnRegisterLinkEx(ByVal cbo As WebPageDesc) Implements IHSApplication.UnRegisterLinkEx
        gWebServer.UnRegisterLink(cbo)

    End Sub

    ''' <summary>
    ''' Guards gStatusChangeCBScript both when it is created and appended here and when cbthread
    ''' copies it.
    ''' </summary>
    Private Shared ReadOnly StatusChangeCBLock As New Object

    ''' <history>
    ''' 1/1/2011 - Added True/False return code
    ''' </history>

    Public Function RegisterStatusChangeCB(script As String, func As String) As Boolean Implements IHSApplication.RegisterStatusChangeCB


        Dim cbo As StatusChangeItem
        ' Returns False for a Nothing or blank script. Nothing is deduplicated, so registering one
        ' script twice runs it twice per status change. A Nothing func is stored as "".
        If script Is Nothing Then Return False
        If String.IsNullOrEmpty(script.Trim) = True Then Return False

        If func Is Nothing Then func = ""
        Try

            SyncLock StatusChangeCBLock
            ' The list is created lazily inside the lock, so concurrent first registrations cannot
            ' each make a list.
            If gStatusChangeCBScript Is Nothing Then
                gStatusChangeCBScript = New List(Of StatusChangeItem)
            End If

            cbo = New StatusChangeItem
            cbo.script = script
            cbo.func = func
            gStatusChangeCBScript.Add(cbo)
            End SyncLock
            Return True
        Catch ex As Exception
            Call WriteMon("Error", "Registering callback script: " & ex.Message, "", 0, "HomeSeer", 0, True, 0, 0)
        End Try
        Return False
    End Function

    Sub RestartSystem() Implements IHSApplication.RestartSystem
        ' Logs the reason before shutting down, so the restart is recorded in the log.
        WriteMon("Warning", "System is being restarted by external API. (script or plugin)", "", 0, "HomeSeer", 0, True, 0, 0)
        gPISC_Ref.ShutDown(True, False)
    End Sub

    Public Function RunScript(Script As String, Wait As Boolean, SingleInstance As Boolean) As Object Implements IHSApplication.RunScript
        If Script Is Nothing Then Return Nothing
        If String.IsNullOrEmpty(Script.Trim) = True Then Return Nothing

        ' Runs the script's "Main" with no parameters. A Nothing or blank script returns Nothing
        ' without running anything.
        Return Trigger.TriggerRunScript(Script, SingleInstance, 1, "", Wait, "", "", -1, "Main", Nothing, 0, True)
    End Function

    Public Function RunScriptFunc(Script As String, Proc As String, Params As Object, Wait As Boolean, SingleInstance As Boolean) As Object Implements IHSApplication.RunScriptFunc
        If Script Is Nothing Then Return Nothing
        If String.IsNullOrEmpty(Script.Trim) = True Then Return Nothing
        ' Like RunScript, but with a chosen procedure and parameters. A missing or blank procedure
        ' falls back to "Main".
        If Proc Is Nothing Then Proc = "Main"
        If String.IsNullOrEmpty(Proc.Trim) = True Then Proc = "Main"

        Return Trigger.TriggerRunScript(Script, SingleInstance, 1, "", Wait, "", "", -1, Proc, Params, 0, True)
    End Function

    Function LANIP() As String Implements IHSApplication.LANIP

        ' Gives the address and host name in the form "address (hostname)".
        Return gHostIP & " (" & gThisHostName & ")"


    End Function

    Function WANIP() As String Implements IHSApplication.WANIP
        Dim new_ip As String = ""
        Dim new_ip2 As String = ""
        Dim i As Short
        Dim host As System.Net.IPHostEntry = New System.Net.IPHostEntry

        Try
            new_ip = SyvoNia.Global_Utils.GetMyWANIP()
            ' An empty lookup result ends the Try at once and returns "Unknown".
            If Not new_ip.Trim.Length > 0 Then Exit Try
            new_ip2 = ""
            ' Keeps only '.' (46) and the digits '0'-'9' (48 to 57), which strips spaces, line
            ' breaks or markup around the reply.
            For i = 1 To Len(new_ip)
                Select Case Asc(Mid(new_ip, i, 1))
                    Case 46, 48 To 57
                        new_ip2 = new_ip2 & Mid(new_ip, i, 1)
                End Select
            Next

            ' The cleaned text must have exactly four dot-separated parts. For example, "1.2.3"
            ' splits to UBound 2 and is rejected.
            If UBound(Split(new_ip2, ".")) <> 3 Then Exit Try
            ' A reverse DNS failure throws into the empty Catch, so an address whose host name
            ' cannot be found also returns "Unknown".
            host = System.Net.Dns.GetHostEntry(new_ip2)
            Return new_ip2 & " (" & host.HostName & ")"

        Catch ex As Exception

        End Try

        Return "Unknown"

    End Function
    Public Function WebServerPort() As Integer Implements IHSApplication.WebServerPort
        Return gWebSvrPort
    End Function

    Public Function WebServerSSLPort() As Integer Implements IHSApplication.WebServerSSLPort
        Return gWebSvrSSLPort
    End Function

    Public Function HSMemoryUsed() As String Implements IHS.HSMemoryUsed

    End Function

    Public Function HSModules() As Integer Implements IHS.HSModules

    End Function

    Public Function HSThreads() As Integer Implements IHS.HSThreads

    End Function

    Public Sub SaveEventsDevices() Implements IHSApplication.SaveEventsDevices
        ' Voice commands are regenerated before the configuration is saved, so the saved data
        ' matches the current events and devices.
        gSpeech.CreateVoiceCommands()

        Database_Utils.DoDBConfigItem(DBDoWhat.eSave, gConfigFilename, 0)
    End Sub

    Public Sub SaveINISetting(section As String, key As String, Value As String, FileName As String) Implements IHSApplication.SaveINISetting, IHsController.SaveINISetting
        SyvoNia.Global_Utils.SaveSettingWithFile(section, key, Value, FileName)
    End Sub

    Public Property ScheduleFile As String Implements IHSApplication.ScheduleFile
        Get
        End Get
        Set(Value As String)
        End Set
    End Property

    ''' <summary>
    ''' Scans gScrActive slots 0 to 40, 41 in all, under gScrActiveLock. It joins file names without
    ''' their folders, so "C:\scripts\a.vb" appears as "a.vb", and empty slots are skipped.
    ''' </summary>
    Public Function ScriptsRunning() As String Implements IHSApplication.ScriptsLoaded
        Dim i As Integer
        Dim result As String = ""

        On Error Resume Next

        result = ""
        SyncLock gScrActiveLock
            For i = 0 To 40
                If gScrActive(i) <> "" Then
                    If result = "" Then
                        result = System.IO.Path.GetFileName(gScrActive(i))
                    Else
                        result = result & "," & System.IO.Path.GetFileName(gScrActive(i))
                    End If
                End If
            Next
        End SyncLock
        Return result
    End Function

#Region "Callbacks"
#Region "eventcb"

    ''' <summary>
    ''' Does nothing during shutdown. Above 2000 queued items the new event is dropped, and only the
    ''' first drop in a full spell is logged. Otherwise the event is queued, the worker is started
    ''' if needed, and cbev wakes it. Any exception is swallowed, so callers never fail on delivery.
    ''' </summary>
    Protected Friend Sub SendEventCallBack(ByRef EventType As HomeSeerAPI.Enums.HSEvent, Parms As Object)
        Try
            If gInShutDown Then
                Exit Sub
            End If

            ' The test is "greater than", so a queue of exactly 2000 still accepts one more item
            ' and can reach 2001.
            If cbqueue.Count > 2000 Then

                If Not CbQueueFullMessageDisplayed Then

                    If EventType = HomeSeerAPI.Enums.HSEvent.VALUE_CHANGE Or EventType = HomeSeerAPI.Enums.HSEvent.STRING_CHANGE Then
                        Dim iRef As Integer
                        Try
                            ' For value and string changes the device reference is read from
                            ' Parms(4). If it cannot be read, iRef stays 0 and the warning shows
                            ' 0.
                            iRef = CInt(Parms(4))

                        Catch
                        End Try
                        WriteMon("Warning", "Dropping event callbacks due to full queue (Type: " & EventType.ToString & " Device Ref: " & iRef.ToString & ") (2000 entries), system may be too busy, plugins and HSTouch may not receive all device updates", "", 0, "", 0, False, 0, 0)
                    ElseIf HomeSeerAPI.Enums.HSEvent.VALUE_CHANGE_BATCH = EventType Then
                        Dim iRef As Integer
                        Try
                            ' Batch value changes carry the device reference in Parms(3) instead.
                            iRef = CInt(Parms(3))

                        Catch
                        End Try
                        WriteMon("Warning", "Dropping event callbacks due to full queue (Type: " & EventType.ToString & " Device Ref: " & iRef.ToString & ") (2000 entries), system may be too busy, plugins and HSTouch may not receive all device updates", "", 0, "", 0, False, 0, 0)


                    Else
                        WriteMon("Warning", "Dropping event callbacks due to full queue (Type: " & EventType.ToString & ") (2000 entries), system may be too busy, plugins and HSTouch may not receive all device updates", "", 0, "", 0, False, 0, 0)
                    End If


                    CbQueueFullMessageDisplayed = True
                End If

                ' Leaves before cbev.Set, so a dropped event does not wake the worker.
                Exit Sub

            Else
                ' Clearing the flag once there is room again lets the next overflow write a fresh
                ' warning.
                If CbQueueFullMessageDisplayed Then CbQueueFullMessageDisplayed = False


                Dim tmp As New objCallback With {.Event_Type = EventType, .Parms = Parms}

                cbqueue.Enqueue(tmp)

                ' The worker thread is created once, on the first queued event, and then reused
                ' for the life of the process.
                If cbth Is Nothing Then
                    cbth = New Thread(AddressOf cbthread)
                    cbth.Start()
                End If
            End If

            cbev.Set()

        Catch ex As Exception

        End Try

    End Sub

    ''' <summary>
    ''' Runs until ShuttingDown. It wakes on cbev or after 100 ms, so shutdown is noticed within
    ''' about one wait. It then drains the whole queue before waiting again, keeping items in
    ''' enqueue order.
    ''' </summary>
    Private Sub cbthread()
        Try
            Do
                If ShuttingDown Then Exit Do
                cbev.WaitOne(100) ' we could always make this 10sec or whatever so this thread doesn't trigger a CPU interrupt when idle, we'll just need to account for a long wait for signal and we'd have to process everything to determine if we shutting down.  event based is nice, but that would be if we can pass a shutdown event to it
                If cbqueue.Count > 0 Then

                    Dim cbo As objCallback
                    Do
                        ' TryDequeue can fail when the queue is already empty. The count check
                        ' below then ends the drain.
                        If cbqueue.TryDequeue(cbo) Then
                            If Not cbo Is Nothing Then

                                Select Case cbo.Event_Type

                                    Case HomeSeerAPI.Enums.HSEvent.DEVICE_STATUS_CHANGE

                                        If Not gStatusChangeCBScript Is Nothing Then
                                            If gStatusChangeCBScript.Count > 0 Then

                                                Dim scItems As StatusChangeItem()
                                                ' The list is copied under the lock, so
                                                ' registrations made while scripts run do not change
                                                ' the list being walked.
                                                SyncLock StatusChangeCBLock
                                                    scItems = gStatusChangeCBScript.ToArray
                                                End SyncLock
                                                For Each cbitem As StatusChangeItem In scItems

                                                    If cbitem.script Is Nothing Then Continue For
                                                    If String.IsNullOrEmpty(cbitem.script.Trim) = True Then Continue For
                                                    Try
                                                        ' Runs each status-change script in turn with the
                                                        ' event's parameters, passing True where RunScript
                                                        ' passes its Wait flag. An exception from one script
                                                        ' is ignored so the rest still run.
                                                        TriggerRunScript(cbitem.script, False, 1, "", True, "", "", -1, cbitem.func, cbo.Parms, 0, True)
                                                    Catch ex As Exception

                                                    End Try

                                                Next
                                            End If
                                        End If

                                    Case Else 'orig call back
                                        ' Every event type other than DEVICE_STATUS_CHANGE goes to
                                        ' the regular callback path, with its parameters
                                        ' unchanged.
                                        SendEventCallBackReal(cbo.Event_Type, cbo.Parms)

                                End Select
                            End If
                        Else 'no item in queue

                            'note: If we are here, we do not need to break out since we should have received the Reset event from the AutoResetEvent.WaitOne above
                        End If
                        If cbqueue.Count <= 0 Then Exit Do
                    Loop

                Else
                    'If the timeout was met, just loop again to check if shutdown condition.  If above thread signaled thread object, we could have entered loop above for whatever reason.
                End If
            Loop
        Catch ex As Exception

        End Try

    End Sub

#End Region


#End Region

End Class
End Namespace
