' Implements the setter, trigger, speech, zip, logging and web-user entry points that plug-ins and
' scripts call on the application, mostly by handing work to shared global objects such as the
' device list, speech engine, COM ports and event manager. Device setters look a device up in
' DeviceListSync under the key "K" plus its reference, treat a failed lookup as no device, and
' then either write device fields and commit or pass the value to SetDevValue.
' SendEventCallBackReal delivers one event to each registered callback whose type mask matches,
' while holding a lock on the callback list. Zip and unzip calls start a background task and block
' the caller until it ends or a time limit passes.
Imports Scheduler
Imports HomeSeerAPI
Imports Scheduler.Classes
Imports Newtonsoft.Json
Imports HomeSeer.PluginSdk
Imports HomeSeer.PluginSdk.Logging
Imports HomeSeer.PluginSdk.Scripts
Imports HSCF.Communication.ScsServices.Service
Imports Scriban
Imports Scriban.Runtime
Imports SyvoNia

Namespace Scheduler
Partial Public Class hsapplication
    Inherits ScsService
    Implements HomeSeer.PluginSdk.IHsController, IHSApplication 'Ensure new interface functions stubbed below!

	''' <summary>
	''' Delivers one event to every matching entry in CBObjList. Each entry is one of three kinds,
	''' checked in order: an in-process object method, a plug-in reached through gHSPI.HSEvent, or a
	''' script run through TriggerRunScript. Failed plug-in and script deliveries call AddStrike on
	''' the entry. Any exception outside the per-entry handlers is swallowed, so the caller never
	''' sees an error.
	''' </summary>
	Protected Friend Sub SendEventCallBackReal(ByRef EventType As Integer, ByVal Parms As Object)
		' used to send events in a new thread context
		Try

#Region "Web UI Event Notifications"
			' The touch-server queue is fed first and in its own Try, so a failure there never
			' stops the callback loop below.
			Try
				If SyvoNia.Global_Vars2.HST_Server IsNot Nothing AndAlso gHSTouchEnabled = True Then
					SyvoNia.Global_Vars2.HST_Server.EventQueueAddEvent(Parms)
				End If
			Catch ex As Exception

			End Try
#End Region

			Dim event_cb As objcb
			Dim key As Object
			Dim kvp As DictionaryEntry
            ' The whole walk runs under CBObjList.SyncRoot, so code that also locks SyncRoot
            ' cannot change the list mid-loop. Every callback runs while the lock is held, so a
            ' slow callback delays anyone else waiting on that lock.
            SyncLock SyvoNia.Global_Vars2.CBObjList.SyncRoot
                For Each kvp In SyvoNia.Global_Vars2.CBObjList
                    key = kvp.Key
                    event_cb = CType(kvp.Value, objcb)
                    If event_cb IsNot Nothing Then
                        ' A Nothing script is replaced with an empty string so the Script.Trim
                        ' calls below cannot throw.
                        If event_cb.Script Is Nothing Then event_cb.Script = ""
                    End If
                    ' evtype is a bit mask of the event types the entry wants, tested with And.
                    ' For example, evtype 3 with EventType 2 gives 3 And 2 = 2, which is non-zero,
                    ' so the entry is called. With EventType 4 the result is 0 and the entry is
                    ' skipped.
                    If event_cb IsNot Nothing AndAlso CBool(event_cb.evtype And EventType) Then
                        ' An in-process callback is invoked by name with Parms as an object array.
                        ' It has its own Try, so an exception here is logged and the remaining
                        ' entries are still called for this event.
                        If event_cb.LocalFunction <> "" Then
                            Try
                                ' Parms must be an object array for this cast. Any other type
                                ' throws InvalidCastException, which the Catch below logs.
                                CallByNameLocal(event_cb.LocalObject, event_cb.LocalObject.GetType(), event_cb.LocalFunction, Microsoft.VisualBasic.CallType.Method, CType(Parms, Object()))
                            Catch ex As Exception
                                WriteMon("Warning", "In event " & evName(EventType) & " callback for local function " & event_cb.LocalFunction & ", error:  " & ex.Message & " Source: " & ex.Source, "", 0, "", 0, False)
                            End Try
                        Else
                            ' An entry with neither a local function nor a script is treated as a
                            ' plug-in callback.
                            If String.IsNullOrEmpty(event_cb.Script.Trim) Then
                                Try
                                    ' Bit 2 of gDebug switches on timing: the plug-in call is
                                    ' wrapped in a Stopwatch and logged before and after.
                                    ' Otherwise the same call is made without logging.
                                    If (gDebug And 2) = 2 Then
                                        Dim stp As New Stopwatch
                                        stp.Start()
                                        fDEBUG_EVENTS("Calling event " & evName(EventType) & " callback for plug-in " & event_cb.PIName)
                                        gHSPI.HSEvent(event_cb.PIName, event_cb.PIInstance, event_cb.ID, EventType, CType(Parms, Object()))
                                        stp.Stop()
                                        fDEBUG_EVENTS("Calling event " & evName(EventType) & " callback for plug-in " & event_cb.PIName & " Complete, time: " & stp.ElapsedMilliseconds.ToString & " ms")
                                    Else
                                        gHSPI.HSEvent(event_cb.PIName, event_cb.PIInstance, event_cb.ID, EventType, CType(Parms, Object()))
                                    End If
                                Catch ex As NullReferenceException
                                    WriteMon("Warning", "Plug-in " & event_cb.PIName & " not responding, " & evName(EventType) & " callbacks cancelled.", "", 0, "", 0, False)
                                    event_cb.AddStrike()
                                Catch ex As Exception
                                    WriteMon("Warning", "In event " & evName(EventType) & " callback for plug-in " & event_cb.PIName & ", object not removed, error:  " & ex.Message & " Source: " & ex.Source, "", 0, "", 0, False)
                                    event_cb.AddStrike()
                                End Try
                            Else
                                If Not String.IsNullOrEmpty(event_cb.Script.Trim) Then
                                    Try
                                        fDEBUG_EVENTS("Calling script " & evName(EventType) & " callback for script " & event_cb.Script)
                                        ' Parms is passed to the script unchanged, together with
                                        ' the event name and the entry's ScriptProc.
                                        TriggerRunScript(event_cb.Script, False, 1, "", False, evName(EventType), "", -1, event_cb.ScriptProc, Parms)
                                    Catch ex As NullReferenceException
                                        WriteMon("Warning", "Script " & event_cb.Script & " failed to be run, " & evName(EventType) & " callbacks cancelled.", "", 0, "", 0, False)
                                        event_cb.AddStrike()

                                    Catch ex As Exception
                                        WriteMon("Warning", "In event " & evName(EventType) & " callback for script " & event_cb.Script & ", object not removed, error:  " & ex.Message & " Source: " & ex.Source, "", 0, "", 0, False)
                                        event_cb.AddStrike()
                                    End Try
                                Else
                                    event_cb.AddStrike()
                                End If
                            End If
                        End If
                    End If
                Next
            End SyncLock
        Catch ex As Exception

		End Try
	End Sub

	''' <summary>
	''' Gives a readable name for log messages. A value defined in Enums.HSEvent returns its member
	''' name, and any other value, such as a mask that combines two members, returns "(Unknown
	''' Type)".
	''' </summary>
	Private Function evName(ByVal event_type As Integer) As String
		Dim result As String = "(Unknown Type)"

		If [Enum].IsDefined(GetType(Enums.HSEvent), event_type) Then
			result = CType(event_type, Enums.HSEvent).ToString
		End If

		Return result
	End Function

	Public Function SendMessage(ByVal message As String, ByVal host As String, ByVal showballoon As Boolean) As Integer Implements IHSApplication.SendMessage
		Return gSpeech.SendMessage(message, host, showballoon)
	End Function

	Public Sub SendToComPort(ByVal port As Integer, ByVal str1 As String) Implements IHSApplication.SendToComPort
		gclsComPorts.SendToComPort(port, str1)
	End Sub

	Public Sub SendToComPortBytes(ByVal port As Integer, ByVal Data() As Byte) Implements IHSApplication.SendToComPortBytes
		gclsComPorts.SendToComPortBytes(port, Data)
	End Sub

	Public Sub SetComPortRTSDTR(ByVal port As Integer, ByVal rtsval As Boolean, ByVal dtrval As Boolean) Implements IHSApplication.SetComPortRTSDTR
		gclsComPorts.SetComPortRTSDTR(port, rtsval, dtrval)
	End Sub

	''' <summary>
	''' Only the last-change time is written. Nothing is committed or triggered. References below 1
	''' are ignored.
	''' </summary>
	Public Sub SetDeviceLastChange(ByVal dvRef As Integer, ByVal change_time As Date) Implements IHSApplication.SetDeviceLastChange

		If dvRef < 1 Then Return
		Dim dv As DeviceClass = Nothing
		Try
			Try

                ' Devices are keyed by "K" plus the reference, so reference 42 is looked up as
                ' "K42". A lookup that throws is treated the same as a missing device.
                dv = DeviceListSync.Item("K" & dvRef.ToString)
            Catch ex As Exception
				dv = Nothing
			End Try


			If dv IsNot Nothing Then
				dv.HSLast_Change = change_time
			End If
		Catch ex As Exception

		End Try

	End Sub

    ''' <summary>
    ''' Stores the new string on the device and commits it at once through CommitDeviceStatusNow.
    ''' When reset is True, the device is also flagged as changed before the commit.
    ''' </summary>
    Public Sub SetDeviceString(ByVal dvRef As Integer, ByVal st As String, ByVal reset As Boolean) Implements IHSApplication.SetDeviceString
        fDEBUG_PI_CALLS("Calling SetDeviceString: Name: " & dvRef.ToString & " String: " & st)

        Dim dv As DeviceClass = Nothing
        Try
            Try
                dv = DeviceListSync.Item("K" & dvRef.ToString)
            Catch ex As Exception
                dv = Nothing
            End Try

            If dv IsNot Nothing Then
                dv.NewDevString = st
                If reset = True Then
                    dv.ChangedValueORString = True
                End If

                CommitDeviceStatusNow()
            End If
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' The two branches update the device differently. With reset_lastchange, the string goes
    ''' through the changed flag and CommitDeviceStatusNow. Without it, NewDevString and HSdevString
    ''' are both written directly and nothing is committed.
    ''' </summary>
    Public Sub SetDeviceStringByName(ByVal devname As String, ByVal strval As String, ByVal reset_lastchange As Boolean) Implements IHSApplication.SetDeviceStringByName
		fDEBUG_PI_CALLS("Calling SetDeviceStringByName: Name: " & devname & " String: " & strval)
		Dim dv As DeviceClass = Nothing
		Try

            dv = GetDeviceRefUsingName(devname)
            If dv IsNot Nothing Then
                If reset_lastchange Then
                    dv.NewDevString = strval
                    dv.ChangedValueORString = True
                    CommitDeviceStatusNow()
                Else
                    dv.NewDevString = strval
                    dv.HSdevString = strval
                End If
            End If
        Catch ex As Exception

		End Try
	End Sub

	''' <summary>
	''' The address is first turned into a reference with GetDeviceRef. A result below 1 means no
	''' device, and the call does nothing. SetDevValue is always called with trigger True here.
	''' </summary>
	Public Sub SetDeviceValue(ByVal Address As String, ByVal Value As Double) Implements IHSApplication.SetDeviceValue
		fDEBUG_PI_CALLS("Calling SetDeviceValue: Address: " & Address & " Value: " & Value.ToString)

		Dim dvRef As Integer = 0
		dvRef = GetDeviceRef(Address)

		If dvRef < 1 Then Return

		Dim dv As DeviceClass = Nothing
		Try
			dv = DeviceListSync.Item("K" & dvRef.ToString)
		Catch ex As Exception
			dv = Nothing
		End Try

		If dv Is Nothing Then Return
        SetDevValue(dv, Value, True)
    End Sub

    ''' <summary>
    ''' Unlike SetDeviceValue, the name lookup and the set share one Try, so any exception from
    ''' SetDevValue is also swallowed.
    ''' </summary>
    Public Sub SetDeviceValueByName(ByVal devname As String, ByVal Value As Double) Implements IHSApplication.SetDeviceValueByName
        fDEBUG_PI_CALLS("Calling SetDeviceValueByName: Name: " & devname & " Value: " & Value.ToString)

        Dim dv As DeviceClass = Nothing
        Try
            dv = GetDeviceRefUsingName(devname)
            If dv IsNot Nothing Then
                SetDevValue(dv, Value, True)
            End If
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' This is the only value setter that lets the caller choose the trigger flag passed to
    ''' SetDevValue.
    ''' </summary>
    Public Sub SetDeviceValueByRef(ByVal dvRef As Integer, ByVal Valuenum As Double, ByVal trigger As Boolean) Implements IHSApplication.SetDeviceValueByRef
        fDEBUG_PI_CALLS("Calling SetDeviceValueByRef: Ref: " & dvRef.ToString & " Value: " & Valuenum.ToString)
        If dvRef < 1 Then Return

        Dim dv As DeviceClass = Nothing
        Try
            dv = DeviceListSync.Item("K" & dvRef.ToString)
        Catch ex As Exception
            dv = Nothing
        End Try

        If dv Is Nothing Then Return

        SetDevValue(dv, Valuenum, trigger)
    End Sub
    Public Sub SetRemoteTimeout(ByVal timeout_seconds As Integer) Implements IHSApplication.SetRemoteTimeout
        gRemoteTimeout = timeout_seconds
    End Sub

    Public Function GetRemoteTimeout() As Integer
        Try
            Return gRemoteTimeout
        Catch
            ' 2 ^ 15 - 1 is 32767.
            Return 2 ^ 15 - 1
        End Try
    End Function

    Public Sub SetSecurityMode(ByVal mode As Boolean) Implements IHSApplication.SetSecurityMode
		gSecurityMode = mode
	End Sub

	Public Sub SetSpeaker(ByVal speaker_name As String, ByVal host As String) Implements IHSApplication.SetSpeaker
		Try
			gSpeech.REMSpeech.SetSpeaker(speaker_name, host)
		Catch ex As Exception
			WriteMon("Error", "Setting voice recognition speaker: " & ex.Message)
		End Try
	End Sub

	Public Function SetSpeakingSpeed(ByVal Speed As Integer, Optional ByVal Host As String = "") As Integer Implements IHSApplication.SetSpeakingSpeed
		' The speed must be in -10..10. For example, 11 or -11 returns 99 without calling the
		' speech engine.
		If Speed < -10 Or Speed > 10 Then Return 99


		Try
			Return gSpeech.REMSpeech.SetSpeakingSpeed(Speed, Host)
		Catch ex As Exception
			WriteMon("Error", "In SetSpeakingSpeed script function: " & ex.Message)
		End Try
    End Function

    Public Function SetVoice(ByVal VoiceName As String, Optional ByVal Host As String = "") As Integer Implements IHSApplication.SetVoice
        Return gSpeech.SetVoice(VoiceName, Host)
    End Function

    Public Sub SetVolume(ByVal level As Integer, Optional ByVal Host As String = "") Implements IHSApplication.SetVolume
        ' The volume must be in 0..100. A value outside that range is logged as an error and
        ' nothing is sent to the speech engine.
        If level < 0 Or level > 100 Then
            WriteMon("Error", "A script or external program called SetVolume with an invalid volume value: " & level.ToString)
            Return
        End If

        gSpeech.SetVolume(level, Host)
    End Sub

	Public Sub SetVRThreshold(ByVal Level As Integer) Implements IHSApplication.SetVRThreshold

    End Sub

	Public Sub ShutDown() Implements IHSApplication.ShutDown
		' The log entry adds GetSource() so the requester of the shutdown is recorded before
		' gPISC_Ref.ShutDown is called.
		WriteMon("System", "Application shutdown request from external interface." & GetSource())
        gPISC_Ref.ShutDown(False, False)
    End Sub

	Public ReadOnly Property ShuttingDown As Boolean Implements IHSApplication.ShuttingDown
		Get
			Return gInShutDown
		End Get
	End Property

	Public Overloads Sub Speak(ByVal Text As String, Optional ByVal Wait As Boolean = False, Optional ByVal Host As String = "") Implements IHSApplication.Speak
        Dim tstr As String = ""
        ' With On Error Resume Next, any error while speaking is ignored, and the caller gets no
        ' error.
        On Error Resume Next
        tstr = Text
        ' Text is always spoken with the fixed device number 100.
        gSpeech.speakdev(CShort(100), tstr, Wait, Host, True, False)
	End Sub

	Public Sub SpeakEx(ByVal Device As Integer, ByVal Text As String, ByVal Wait As Boolean, Optional ByVal Host As String = "") Implements IHSApplication.SpeakEx
        ' A Device above 32767 makes CShort throw. On Error Resume Next then skips the whole speak
        ' statement, so nothing is spoken.
        On Error Resume Next
        If Text Is Nothing Then Text = ""
        gSpeech.speakdev(CShort(Device), Text, Wait, Host, True, False)
	End Sub
    ''' <summary>
    ''' Same argument handling as SpeakEx, but the text goes to speakdevnoproxy.
    ''' </summary>
    Public Sub SpeakProxy(ByVal Device As Integer, ByVal Text As String, ByVal Wait As Boolean, Optional ByVal Host As String = "") Implements IHSApplication.SpeakProxy
        On Error Resume Next
        If Text Is Nothing Then Text = ""
        gSpeech.speakdevnoproxy(CShort(Device), Text, Wait, Host)

    End Sub
    Public Sub SpeakToFile(ByVal Text As String, ByVal Voice As String, ByVal FileName As String) Implements IHSApplication.SpeakToFile
	    ' FixPath is applied only to a non-Nothing file name. A Nothing name is passed on
	    ' unchanged.
	    If FileName IsNot Nothing Then FileName = FixPath(FileName)
        SpeakToFilelocal(Text, Voice, FileName)
	End Sub

	Public Sub StartListen(ByVal Host As String) Implements IHSApplication.StartListen
	    gSpeech.StartListening(Host)
	End Sub

	Public Sub StopListen(ByVal Host As String) Implements IHSApplication.StopListen
        gSpeech.StopListening(Host)
	End Sub

	Public Sub StopSpeaking(Optional ByVal Host As String = "") Implements IHSApplication.StopSpeaking
        gSpeech.StopSpeaking(Host)
	End Sub

	Public Function SystemUpTime() As String Implements IHSApplication.SystemUpTime
		Return GetSystemUpTime()
	End Function

    Public Function SystemUpTimeTS() As System.TimeSpan
        ' The uptime is measured from gProgStartTime to the current local time.
        Return Now.Subtract(gProgStartTime)
    End Function
	Public Sub testcall(ByVal p1 As String, Optional ByVal p2 As String = "")

		Dim i As Integer = 0
	End Sub
	''' <summary>
	''' Looks the event up by name, then runs it with the wait flag True. Returns 1 when
	''' TriggerEvent_local reports True, and 0 otherwise. It also returns 0 when the name is unknown
	''' or the call throws, because Exit Function returns the Integer default.
	''' </summary>
	Public Function TriggerEventAndWait(ByVal Name As String) As Integer Implements IHSApplication.TriggerEventAndWait
		Dim ev As EventClass = Nothing
		Try
		    ev = EventManager.GetEvent(Name)
        Catch ex As Exception
			ev = Nothing
		End Try

		If ev Is Nothing Then Return 0

        Try
            ' TriggerEvent differs from this method only in the last argument, which is False
            ' there and True here.
            Return IIf(TriggerEvent_local(ev.evRef, "", 0, "", True), 1, 0)
        Catch ex As Exception
            Exit Function
        End Try
    End Function

	Public Function TriggerEvent(ByVal Name As String) As Integer Implements IHSApplication.TriggerEvent
		' handles events from code
		' returns 1 if trigger occured
		' returns 0 if trigger not enabled or another error
		Dim ev As EventClass = Nothing
		Try
		    ev = EventManager.GetEvent(Name)
        Catch ex As Exception
			ev = Nothing
		End Try

		If ev Is Nothing Then Return 0

        Try
            Return IIf(TriggerEvent_local(ev.evRef, "", 0, "", False), 1, 0)
        Catch ex As Exception
            Exit Function
        End Try
    End Function

    ''' <summary>
    ''' Unlike the name-based versions, this returns the Boolean from TriggerEvent_local directly
    ''' and passes "By TriggerEventByRef" as the second argument. An exception returns False.
    ''' </summary>
    Public Function TriggerEventByRef(ByVal evRef As Integer) As Boolean Implements IHSApplication.TriggerEventByRef, IHsController.TriggerEventByRef
        ' same as triggerevent but by ref
        Try
            Return TriggerEvent_local(evRef, "By TriggerEventByRef", 0, "", False)
        Catch ex As Exception
            Exit Function
        End Try
    End Function
    ''' <summary>
    ''' line is narrowed with CShort. A value outside the Short range throws, which the Catch turns
    ''' into a return of 0. voice_command is passed through unchanged.
    ''' </summary>
    Public Function TriggerEventEx(ByVal line As Integer, ByVal Name As String, ByVal voice_command As String) As Integer Implements IHSApplication.TriggerEventEx
        ' A Nothing name is replaced with an empty string before the lookup.
        If StringIsNullOrEmpty(Name) Then Name = ""
        Dim ev As EventClass = Nothing

        Try
            ev = EventManager.GetEvent(Name)
        Catch ex As Exception
            ev = Nothing
        End Try

        If ev Is Nothing Then Return 0

        Try
            Return IIf(TriggerEvent_local(ev.evRef, "", CShort(line), voice_command, False), 1, 0)
        Catch ex As Exception
            Exit Function
        End Try
    End Function
    Public Sub UnMuteAudio(Optional ByVal Host As String = "") Implements IHSApplication.UnMuteAudio
        gSpeech.UnMuteAudio(Host)
    End Sub

    Public Sub UnPauseAudio(Optional ByVal Host As String = "") Implements IHSApplication.UnPauseAudio
        gSpeech.UnPauseAudio(Host)
    End Sub
    ''' <summary>
    ''' Removes every registration whose trimmed script name matches, ignoring case. It also drops
    ''' entries whose script is Nothing or blank. Blank or Nothing input does nothing.
    ''' </summary>
    Public Sub UnRegisterStatusChangeCB(ByVal script As String) Implements IHSApplication.UnRegisterStatusChangeCB

        If script Is Nothing Then Exit Sub
        If String.IsNullOrEmpty(script.Trim) Then Exit Sub

        Try
            If gStatusChangeCBScript Is Nothing Then Exit Sub
' After each RemoveAt, the indexes shift and the For bound is out of date, so the scan starts
' again from the top. The scan ends once a full pass removes nothing, or the list is empty.
Again:
            If gStatusChangeCBScript.Count < 1 Then Exit Sub

            Dim o As SyvoNia.Global_Vars2.StatusChangeItem
            For i2 As Integer = 0 To gStatusChangeCBScript.Count - 1
                o = gStatusChangeCBScript.Item(i2)
                If o.script Is Nothing Then
                    gStatusChangeCBScript.RemoveAt(i2)
                    GoTo Again
                End If
                If String.IsNullOrEmpty(o.script.Trim) Then
                    gStatusChangeCBScript.RemoveAt(i2)
                    GoTo Again
                End If
                If o.script.Trim.ToLower = script.Trim.ToLower Then
                    gStatusChangeCBScript.RemoveAt(i2)
                    GoTo Again
                End If
            Next
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Uses compression level 6, no password, RemoveBase True and Flatten False.
    ''' </summary>
    Public Function Zip(ByVal WhatToZip As String, ByVal zipFileName As String) As String Implements IHSApplication.Zip
        Return ZipEx(WhatToZip, zipFileName, 6, "", True, False)
    End Function
	Public Function ZipPass(ByVal WhatToZip As String, ByVal zipFileName As String, ByVal pass As String) As String Implements IHSApplication.ZipPass
        Return ZipEx(WhatToZip, zipFileName, 6, pass, True, False)
    End Function
    Public Function ZipLevel(ByVal WhatToZip As String, ByVal zipFileName As String, ByVal level As Integer, ByVal pass As String) As String Implements IHSApplication.ZipLevel
        Return ZipEx(WhatToZip, zipFileName, level, pass, True, False)
    End Function
	''' <summary>
	''' Runs the zip on the task's own thread and blocks this caller until the task ends. The
	''' returned text is the task's ZipError, with Nothing turned into an empty string.
	''' </summary>
	Public Function ZipEx(ByVal WhatToZip As String, ByVal zipFileName As String, ByVal level As Integer, ByVal pass As String, ByVal RemoveBase As Boolean, ByVal Flatten As Boolean) As String Implements IHSApplication.ZipEx
		Dim ziptask As New clsZipAction

		ziptask.ToZip = WhatToZip
		ziptask.ZipFileName = zipFileName
		ziptask.Level = CShort(level)
		ziptask.Pass = pass
		ziptask.RemoveBase = RemoveBase
		ziptask.Flatten = Flatten
		ziptask.Start_ZipFile()
		Dim t As Threading.Thread = CType(ziptask.ThreadObject, System.Threading.Thread)
		Dim theOldestItem As Date = Date.Now
		' Polls once per wait(1) until the thread is absent or dead, Finished is set, or about
		' five minutes pass. For example, after 300 seconds TotalMinutes is 5, which is above
		' 4.999, so the loop exits.
		Do
			If t Is Nothing Then Exit Do
			If Not t.IsAlive Then Exit Do
			If ziptask.Finished Then Exit Do
			If Now.Subtract(theOldestItem).TotalMinutes > 4.999 Then Exit Do
			wait(1)
		Loop


		Dim ze As String = ziptask.ZipError
		If ze Is Nothing Then ze = ""

		' A task that stopped without Finished and without its own error gets a generic error
		' text. A timeout therefore never comes back looking like success.
		If ziptask.Finished = False AndAlso String.IsNullOrEmpty(ze.Trim) Then ze = "Error, Zip done without Finished flag set - outcome unknown."

		Return ze
	End Function

	''' <summary>
	''' The UnZip overloads call UnZipEx with an empty destination and password, and OverWrite
	''' False. Only UnZipDestIgnore lets the caller set IgnoreZipDirs.
	''' </summary>
	Public Function UnZip(ByVal filename As String) As String Implements IHSApplication.UnZip
		Return UnZipEx(filename, "", False, False, "")
	End Function

	Public Function UnZipDest(ByVal filename As String, ByVal destination As String) As String Implements IHSApplication.UnZipDest
		Return UnZipEx(filename, destination, False, False, "")
	End Function
	Public Function UnZipDestIgnore(ByVal filename As String, ByVal destination As String, ByVal IgnoreZipDirs As Boolean) As String Implements IHSApplication.UnZipDestIgnore
		Return UnZipEx(filename, destination, IgnoreZipDirs, False, "")

	End Function
	''' <summary>
	''' Same pattern as ZipEx: start the task, wait for its thread, then return ZipError. The wait
	''' here pumps messages with DoEvents and has a 10-minute limit.
	''' </summary>
	Public Function UnZipEx(ByVal filename As String, ByVal destination As String, ByVal IgnoreZipDirs As Boolean, ByVal OverWrite As Boolean, ByVal password As String) As String Implements IHSApplication.UnZipEx
		Dim UnZipTask As New clsZipAction

		UnZipTask.Filename = filename
		UnZipTask.Destination = destination
		UnZipTask.IgnoreZipDirs = IgnoreZipDirs
		UnZipTask.OverWrite = OverWrite
		UnZipTask.Password = password
		UnZipTask.Start_UnZipFile()

		Dim t As Threading.Thread = CType(UnZipTask.ThreadObject, System.Threading.Thread)

		Dim theOldestItem As Date = Date.Now

		Do

			If t Is Nothing Then Exit Do
			If Not t.IsAlive Then Exit Do
			If UnZipTask.Finished Then Exit Do


			' Once the loop reaches this line, Finished is False, so the wait goes on until the
			' thread ends, Finished is set, or more than 10 minutes pass. DoEvents keeps the
			' calling thread pumping messages while it waits.
			If (t.ThreadState = Threading.ThreadState.Running Or t.ThreadState = Threading.ThreadState.WaitSleepJoin Or Not UnZipTask.Finished) AndAlso Math.Abs(DateDiff(DateInterval.Minute, theOldestItem, Date.Now)) <= 10 Then
				Application.DoEvents()
            Else
                Exit Do
            End If


        Loop

        Dim ze As String = UnZipTask.ZipError

        If ze Is Nothing Then ze = ""


        ' As in ZipEx, a task that stopped without Finished and without an error is reported with
        ' a generic error text.
        If UnZipTask.Finished = False AndAlso String.IsNullOrEmpty(ze.Trim) Then ze = "Error, UnZip done without Finished flag set - outcome unknown."

        Return ze
    End Function

    ''' <summary>
    ''' A new hswebrequest is made for each call, and its last argument is always False.
    ''' </summary>
    Public Function URLAction(ByVal url As String, ByVal action As String, ByVal data As String, ByVal headers As String) As String Implements IHSApplication.URLAction
        Dim hs1 As New hswebrequest
        Return hs1.URLAction(url, action, data, headers, False)
    End Function

    Public Function ValidateScriptLicense(ByVal LicenseID As String, ByVal ProductID As String) As Integer Implements IHSApplication.ValidateScriptLicense
        Dim bL As Boolean = True
        ' The license check here always asks for display.
        Return ValidateScriptLicenseReal(LicenseID, ProductID, bL)
    End Function

    ''' <summary>
    ''' Lets the caller choose whether the license check displays, instead of always True.
    ''' </summary>
    Public Function ValidateScriptLicenseDisplay(ByVal LicenseID As String, ByVal ProductID As String, ByVal bDisplay As Boolean) As Integer
        Return ValidateScriptLicenseReal(LicenseID, ProductID, bDisplay)
    End Function

    Public Overloads Function Version() As String Implements IHSApplication.Version, IHsController.Version
        Return EXEVersion
    End Function

    ''' <summary>
    ''' Pumps pending messages on the calling thread. Any error is ignored.
    ''' </summary>
    Public Sub WaitEvents() Implements IHSApplication.WaitEvents
        On Error Resume Next
        Application.DoEvents()
    End Sub

    Public Sub WaitSecs(ByVal secs As Double) Implements IHSApplication.WaitSecs

        wait(secs)

    End Sub

	Public Function WEBCheckUserRights(ByVal rights As Integer) As Boolean Implements IHSApplication.WEBCheckUserRights
        If CheckUserAccess(rights) Then Return True
        Return False

    End Function
    Public Function WEBLoggedInUser() As String Implements IHSApplication.WEBLoggedInUser
		Return gCurrentUserObj.username
	End Function

    Public Property WEBStatsPageViews As Integer Implements IHSApplication.WEBStatsPageViews
        Get
            Return gPageViews
        End Get

        Set(value As Integer)
            gPageViews = value
        End Set
    End Property

    Public Function WEBValidateUser(ByVal username As String, ByVal password As String) As Boolean Implements IHSApplication.WEBValidateUser
		If CheckUser(username, password) Then
			Return True
		Else
			Return False
		End If

	End Function

    Public Sub WindowsLockSystem() Implements IHSApplication.WindowsLockSystem

    End Sub

    Public Sub WindowsLogoffSystem() Implements IHSApplication.WindowsLogoffSystem

    End Sub

    Public Sub WindowsShutdownSystem() Implements IHSApplication.WindowsShutdownSystem

    End Sub

    Public Sub WindowsRebootSystem() Implements IHSApplication.WindowsRebootSystem

    End Sub

    ''' <summary>
    ''' The log source is "Legacy-Plugin", or "Script" when the calling thread's name starts with
    ''' "Script". A thread can suppress its messages through gcolNoLog.
    ''' </summary>
    Public Sub WriteLog(ByVal mtype As String, ByVal message As String) Implements IHSApplication.WriteLog

        Dim NoLogItem As New clsNoLog
        Dim Source As String = "Legacy-Plugin"
        Try
            Dim ThreadID As Integer = Threading.Thread.CurrentThread.ManagedThreadId
            If Threading.Thread.CurrentThread IsNot Nothing Then
                If Threading.Thread.CurrentThread.Name IsNot Nothing Then
                    If Threading.Thread.CurrentThread.Name.StartsWith("Script") Then
                        Source = "Script"
                    End If
                End If
            End If

            ' Suppression is per managed thread, keyed "K" plus the thread ID, so thread 17 checks
            ' "K17". A message is dropped only when that entry exists and its bNoLog is True.
            If gcolNoLog.ContainsKey("K" & ThreadID.ToString) Then
                NoLogItem = CType(gcolNoLog.Item("K" & ThreadID.ToString), clsNoLog)
                If Not (NoLogItem.bNoLog) Then
                    WriteMon(mtype, message, "", 0, Source)
                End If
            Else
                WriteMon(mtype, message, "", 0, Source)
            End If
        Catch ex As Exception
            WriteMon("Error", "Application WriteLog ThreadID: " & ex.Message, , , Source)
            WriteMon(mtype, message, , , Source)
            ' continue
        End Try

    End Sub

    ''' <summary>
    ''' Same per-thread suppression as WriteLog, but the source is always "Legacy-Plugin/Script" and
    ''' the caller's color is passed on.
    ''' </summary>
    Public Sub WriteLogEx(ByVal mtype As String, ByVal message As String, ByVal Color As String) Implements IHSApplication.WriteLogEx
        Dim NoLogItem As New clsNoLog

        Try
            Dim ThreadID As Integer = Threading.Thread.CurrentThread.ManagedThreadId
            If gcolNoLog.ContainsKey("K" & ThreadID.ToString) Then
                NoLogItem = CType(gcolNoLog.Item("K" & ThreadID.ToString), clsNoLog)

                If Not (NoLogItem.bNoLog) Then
                    WriteMon(mtype, message, Color, , "Legacy-Plugin/Script")
                End If
            Else
                WriteMon(mtype, message, Color, , "Legacy-Plugin/Script")
            End If
        Catch ex As Exception
            WriteMon("Error", "Application WriteLogEX ThreadID: " & ex.Message, , , "Legacy-Plugin/script")
            WriteMon(mtype, message, Color, , "Legacy-Plugin")
        End Try

    End Sub
End Class
End Namespace
