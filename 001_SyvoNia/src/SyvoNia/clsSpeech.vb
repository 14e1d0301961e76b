' Routes speech, listening, volume and audio-playback requests to remote speaker clients, mostly
' by delegating to the REMSpeech object, with some methods also walking the shared
' clsREMSpeech.RemoteHostsList array. Host arguments take the form "host:instance", and a missing
' or blank part means the "*" wildcard. Text to be spoken goes through speakdev. It can first
' rewrite voice-recognition replies through GenerateOutgoingText and EditOutgoingText. It then
' hands the text to speak-proxy plug-ins, plays it as a wave file if it names an existing file, or
' sends it to REMSpeech.Speak, optionally polling until speaking ends. InitSpeechSystem starts the
' listener for remote speakers, and ShutdownSpeechRemoting disconnects them.
Imports System.Threading
Imports HomeSeerAPI
Imports HomeSeer.Speech
Imports System.IO
Imports System.Net.Sockets
Imports System.Web.HttpUtility
Imports HomeSeer.PluginSdk
Imports HomeSeer.PluginSdk.Logging
Imports HomeSeer.Jui.Views
Imports HomeSeer.Jui.Types
Imports Newtonsoft.Json
Imports Scheduler
Imports Scheduler.clsDeviceEnumeration
Imports System.Runtime.InteropServices

Namespace SyvoNia

    ''' <summary>
    ''' Holds no host state of its own. Every delegating method dereferences REMSpeech, so that
    ''' field has to be set before any of them is called.
    ''' </summary>
    Friend Class clsSpeech

#Region "Variable Declarations"

        ''' <summary>
        ''' Target of nearly every call in this class. Host-name resolution for the delegated calls
        ''' happens inside it, not here.
        ''' </summary>
        Public REMSpeech As clsREMSpeech

#Region "Public Variables"
        ''' <summary>
        ''' Set to True by InitSpeechSystem, even if starting the listener fails, because
        ''' StartSpeechRemoting catches and logs its own errors.
        ''' </summary>
        Public gSpeechOK As Boolean

        ''' <summary>
        ''' Cleared by InitSpeechSystem.
        ''' </summary>
        Public gLastError As String ' last error message

        Public gMuteSpeech As Boolean ' true if all speech should be muted

        ''' <summary>
        ''' Passed to GenerateOutgoingText by speakdev. When it is Nothing, replies are rewritten by
        ''' EditOutgoingText rather than chosen by response type.
        ''' </summary>
        Public ResponseObject As SpeechResponse = Nothing

#End Region

#Region "Shared Variables"

        Public Shared colLastVR As New SortedList

#End Region

#End Region

        ''' <summary>
        ''' Notifies REMSpeech once for each valid host that has a vr object. Each host is wrapped
        ''' in its own Try, so one failing host does not stop the rest.
        ''' </summary>
        Public Sub VRChanged()
            For i As Integer = 0 To UBound(clsREMSpeech.RemoteHostsList)
                Try
                    Dim h As HomeSeerAPI.RemoteHost = clsREMSpeech.RemoteHostsList(i)
                    If h Is Nothing Then Continue For
                    If h.valid = False Then Continue For
                    If h.vr Is Nothing Then Continue For
                    ' Hosts whose vr has custom commands active are left alone.
                    If Not h.vr.gCustomCommandsActive Then
                        Try
                            REMSpeech.VRChanged(h)
                        Catch ex As Exception

                        End Try
                        Continue For
                    End If

                Catch ex As Exception

                End Try
            Next
        End Sub

        ''' <summary>
        ''' Rebuilds the command menu of every valid host that has a vr object, after blanking its
        ''' stored previous grammar. Per-host failures are swallowed so the loop continues.
        ''' </summary>
        Public Sub CreateVoiceCommands()
            For i As Integer = 0 To UBound(clsREMSpeech.RemoteHostsList)
                Try
                    Dim h As HomeSeerAPI.RemoteHost = clsREMSpeech.RemoteHostsList(i)
                    If h Is Nothing Then Continue For
                    If h.valid = False Then Continue For
                    If h.vr Is Nothing Then Continue For
                    h.vr.mPreviousGrammar = ""
                    h.vr.BuildCommandMenu(True, False)
                Catch ex As Exception

                End Try
            Next
        End Sub

        ''' <summary>
        ''' Splits at the first colon only, trimming both sides. For example, "Den : 2" gives "Den"
        ''' and "2", "Den" gives "Den" and "*", ":3" gives "*" and "3", "" gives "*" and "*", and
        ''' "a:b:c" gives "a" and "b:c". SpeakToFile repeats this logic inline.
        ''' </summary>
        Public Sub SplitHost(ByVal host As String, ByRef host_part As String, ByRef instance_part As String)
            If InStr(host, ":") > 0 Then
                host_part = Left(host, InStr(host, ":") - 1).Trim
                instance_part = Mid(host, InStr(host, ":") + 1).Trim
            Else
                host_part = host.Trim
                instance_part = "*"
            End If
            If host_part.Trim.Length = 0 Then
                host_part = "*"
            End If
        End Sub

        ''' <summary>
        ''' This and the following getters and setters pass the host string straight to REMSpeech
        ''' and add no checks of their own.
        ''' </summary>
        Public Sub StopSpeaking(ByVal host As String)

            REMSpeech.StopSpeaking(host)

        End Sub

        Public Function GetVolume(ByVal host As String) As Integer

            Return REMSpeech.GetVolume(host)

        End Function

        Public Function GetMuteStatus(ByVal host As String) As Boolean

            Return REMSpeech.GetMuteStatus(host)

        End Function

        Public Function GetListenStatus(ByVal host As String) As Boolean

            Return REMSpeech.GetListenStatus(host)

        End Function

        ''' <summary>
        ''' The narrowing conversion to Int16 throws if REMSpeech returns a value outside the Int16
        ''' range.
        ''' </summary>
        Public Function GetPauseStatus(ByVal host As String) As Int16

            Return CType(REMSpeech.GetPauseStatus(host), Int16)

        End Function

        Public Function GetVoiceName(ByVal host As String) As String

            Return REMSpeech.GetVoiceName(host)

        End Function

        ''' <summary>
        ''' Builds a comma-separated list of "hostname:instance" for valid hosts, such as
        ''' "DEN:1,KITCHEN:2". It returns an empty string when none are valid. A Nothing entry
        ''' throws on rh.valid and is skipped by the Catch.
        ''' </summary>
        Public Function GetInstanceList() As String
            Dim rh As HomeSeerAPI.RemoteHost
            Dim sRet As String = ""
            For i As Integer = 0 To UBound(clsREMSpeech.RemoteHostsList)
                Try
                    rh = clsREMSpeech.RemoteHostsList(i)
                    If rh.valid Then
                        If sRet = "" Then
                            sRet = rh.hostname & ":" & rh.instance
                        Else
                            sRet &= "," & rh.hostname & ":" & rh.instance
                        End If
                    End If
                Catch
                End Try
            Next
            Return sRet
        End Function


        Public Sub SetVolume(ByVal vol As Integer, ByVal host As String)

            REMSpeech.SetVolume(vol, host)
            Return

        End Sub

        Public Function IsBusy(ByVal host As String) As Boolean

            Return REMSpeech.IsSpeaking(host)

        End Function

        Public Sub StartListening(Optional ByVal Host As String = "")

            REMSpeech.StartListening(Host)
            Return

        End Sub

        Public Sub StopListening(Optional ByVal Host As String = "")
            REMSpeech.StopListening(Host)
            Return

        End Sub

        ''' <summary>
        ''' vname is passed ByRef, so REMSpeech may change the caller's voice name.
        ''' </summary>
        Public Function SetVoice(ByRef vname As String, Optional ByVal host As String = "") As Int16
            Return REMSpeech.SetVoice(vname, host)
        End Function

        ' Listen modes of the speaker clients.
        Public Const Listen_CaptureOff As Integer = 0
        Public Const Listen_CaptureAlways As Integer = 1
        Public Const Listen_CaptureOnce As Integer = 2

        ''' <summary>
        ''' Passes one of the Listen_ mode constants, for example Listen_CaptureAlways (1), through
        ''' to REMSpeech.
        ''' </summary>
        Public Function SetListenMode(ByVal mode As Integer, ByVal host As String) As Integer
            REMSpeech.SetListenMode(mode, host)
        End Function

        Public Function GetListenMode(ByVal host As String) As Integer
            Return REMSpeech.GetListenMode(host)
        End Function

        ''' <summary>
        ''' Writes the speech to a file on every matching client instead of playing it. Hostnames
        ''' and instances in the list are compared with upper-cased arguments, so an entry matches
        ''' only if it is stored in upper case.
        ''' </summary>
        Sub SpeakToFile(ByVal txt As String, ByVal fname As String, Optional ByVal voice As String = "", Optional ByVal host As String = "")
            Dim rh As RemoteHost
            Dim hsshost, hssinstance As String
            hsshost = ""
            hssinstance = ""

            If InStr(host, ":") > 0 Then
                hsshost = Left(host, InStr(host, ":") - 1).Trim
                hssinstance = Mid(host, InStr(host, ":") + 1).Trim
            Else
                hsshost = host.Trim
                hssinstance = "*"
            End If
            If hsshost.Trim.Length = 0 Then
                hsshost = "*"
            End If
            Dim SuccessOk As Boolean
            Dim SentToCol As New Collection
            Dim md As String = ""
            For i = 0 To UBound(clsREMSpeech.RemoteHostsList)
                Try
                    rh = clsREMSpeech.RemoteHostsList(i)
                    If rh.valid Then
                        SuccessOk = False
                        ' Four matching cases: both wildcards; any host with the given instance;
                        ' the given host with any instance; an exact host and instance.
                        If hsshost = "*" And hssinstance = "*" Then
                            SuccessOk = True
                        End If
                        If hsshost = "*" And rh.instance = hssinstance.ToUpper Then
                            SuccessOk = True
                        End If
                        If rh.hostname = hsshost.ToUpper And hssinstance = "*" Then
                            SuccessOk = True
                        End If
                        If rh.hostname = hsshost.ToUpper And rh.instance = hssinstance.ToUpper Then
                            SuccessOk = True
                        End If
                        ' With an instance wildcard, only the first instance of each hostname is
                        ' used. Looking up a missing key in the Collection throws, so reaching the
                        ' Catch means that host has not been sent to yet. For example, with DEN:1
                        ' and DEN:2 and a host of "DEN", only DEN:1 writes the file.
                        If hssinstance = "*" Then
                            md = ""
                            Try
                                md = SentToCol(rh.hostname)
                                SuccessOk = False
                            Catch
                            End Try
                        End If
                        If SuccessOk = True Then
                            WriteMon("TTS", "SpeakToFile Host:Instance is " & rh.hostname & ":" & rh.instance, "")
                            Try
                                ' A failing client is ignored so the remaining hosts are still
                                ' processed.
                                rh.client.SpeakToFile(txt, fname, voice)
                            Catch
                            End Try
                            ' Adding a hostname already present throws, and the outer Catch
                            ' absorbs this after the file has already been requested.
                            SentToCol.Add(rh.hostname, rh.hostname, , )
                        End If
                    End If
                Catch
                End Try
            Next
        End Sub

        Sub PauseAudio(ByVal host As String)

            REMSpeech.PauseAudio(host)

        End Sub

        Sub UnPauseAudio(ByVal host As String)

            REMSpeech.UnPauseAudio(host)

        End Sub

        Sub MuteAudio(ByVal host As String)

            REMSpeech.MuteAudio(host)

        End Sub

        Sub UnMuteAudio(ByVal host As String)

            REMSpeech.UnMuteAudio(host)

        End Sub

        ''' <summary>
        ''' Sends the message as SPEAK_TYPE without waiting, passing the balloon flag through.
        ''' </summary>
        Public Function SendMessage(ByVal message As String, ByVal host As String, ByVal showballoon As Boolean) As speak_error_values

            REMSpeech.Speak(message, False, host, speak_type_values.SPEAK_TYPE, showballoon, 0)

        End Function

        Private Function EditOutgoingText(ByVal CurrentText As String) As String
            ' This function modifies outgoing text from the way the VR code intended it to read to
            '   something that sounds better when spoken.
            ' For example, the VR code will say, 
            '   " The ground floor light brightness is now 56 percent"
            '   This function modified it to read
            '   "I have set the ground floor light brightness to 56 percent"
            Dim ModifiedText As String = ""
            Dim ddaything As String
            Dim words() As String
            Dim Ack As String = "I have "
            If CurrentText <> "" Then
                ' Any text containing "ok" anywhere, such as "book" or "okay", is returned
                ' unchanged, as is any question ending in "?".
                If CurrentText.ToLower = "cancelled" Or _
                    CurrentText.ToLower = "i don't understand" Or _
                    CurrentText.ToLower = "i could not find the device." Or _
                    Right(CurrentText.ToLower, 1) = "?" Or _
                    CurrentText.ToLower.Contains("okay") Or _
                    CurrentText.ToLower.Contains("ok") Then
                    ' Abort when we get simple returns
                    ModifiedText = CurrentText
                Else
                    ' Break it into words
                    words = CurrentText.Split(" "c)
                    If Not CurrentText.Contains("I will") Then
                        ' Create the default speech patterns
                        CurrentText.Replace("I have ", "")

                        ' Split always yields at least one element for non-empty text. A leading
                        ' space makes words(0) empty, and that empty word falls to Case Else.
                        Dim ackword As String = words(0).ToLower
                        Select Case ackword ' Choose the first word to look at
                            Case "set", "cet", "shut" ' already in the speech acknowledgement
                                ' Do nothing (reply should already be correct)
                            Case "in", "at", "on", "next" ' We know these don't start the sentence we are supposed to say "I-will"
                                Ack = "I will "
                            Case "dim" ' Needs to converted to past tense
                                words(0) = "dimmed"
                            Case "cancel"
                                words(0) = "cancelled"
                            Case "bright", "brighten", "increase", "decrease", "raise", "lower", "change", "turn", "lock", "unlock", "open", "close" ' Needs to changed to past tense
                                If Right(words(0), 1) = "e" Then
                                    words(0) += "d"
                                Else
                                    words(0) += "ed"
                                End If
                            Case Else
                                ' Trace: "Kitchen lights 56 percent" sets words(2) to "" and
                                ' words(3) to "is now at 56 percent". Joining and collapsing
                                ' spaces gives "Kitchen lights is now at 56 percent". The plural
                                ' check then changes "is" to "are", and the Ack yields "The
                                ' Kitchen lights are now at 56 percent".
                                If words.Count > 1 Then

                                    ' Reset the ack to start the sentence
                                    Ack = "The "
                                    ' the response was not in the list,
                                    ' so modify it to common speech
                                    ' Remove "percent" or "degrees"
                                    ddaything = words.Last
                                    Select Case ddaything ' Look at the last word
                                        Case "percent", "degrees"
                                            ddaything = "at " + words(words.GetUpperBound(0) - 1) + " " + words(words.GetUpperBound(0))
                                            words(words.GetUpperBound(0) - 1) = ""

                                        ' With no unit, the last word is kept. For example, "Porch
                                        ' light on" becomes "The Porch light is now on".
                                        Case Else
                                            ddaything = words.Last
                                    End Select
                                    ' Change "is now" into
                                    words(words.GetUpperBound(0)) = "is now " + ddaything
                                Else
                                    ' keep text as is, this is how we get answers to questions
                                    Ack = ""
                                End If
                                ' The join and re-split remove the word blanked above, so the
                                ' plural check looks at real neighbours.
                                CurrentText = String.Join(" ", words)
                                CurrentText = CurrentText.Replace("   ", " ")
                                CurrentText = CurrentText.Replace("  ", " ")
                                words = CurrentText.Split(" "c)
                                ' check to see if the last word is a plural, change "is" to "are" as required
                                ' this accounts for numerous devices "is now/are now"
                                Try
                                    ' An "is" at index 0 makes words(i - 1) throw. The empty Catch
                                    ' ends the scan, keeping any changes already made.
                                    For i As Integer = 0 To words.GetUpperBound(0) ' read every word in the sentence
                                        Select Case words(i)
                                            Case "is" ' found word is
                                                If Right(words(i - 1), 1) = "s" Then ' The last word is a pluaral, change "is" to "are"
                                                    words(i) = "are"
                                                End If
                                            Case Else
                                        End Select
                                    Next
                                Catch

                                End Try

                        End Select
                        ' Assemble the modified sentence
                        ModifiedText = Ack + String.Join(" ", words)
                    Else
                        ' pass the reply back unchanged, these have all matched already.
                        ModifiedText = CurrentText
                    End If
                End If
            End If

            ' Empty input, or any path that produces an empty string, yields this fallback.
            If ModifiedText = "" Then ModifiedText = "I didn't understand that."
            Return ModifiedText
        End Function

        ''' <summary>
        ''' Only the three success response types use CurrentText. Every other type speaks a fixed
        ''' sentence or the response's CustomResponse or DeviceName. Without a response object,
        ''' empty text becomes "Ok", which EditOutgoingText returns unchanged through its "ok"
        ''' check.
        ''' </summary>
        Private Function GenerateOutgoingText(ByVal CurrentText As String, Optional ByRef sro As SpeechResponse = Nothing) As String
            Dim sRet As String = ""
            If sro IsNot Nothing Then
                Select Case sro.ResponseType

                    Case eResponseType.EVENT_TRIGGER_SUCCESS, eResponseType.DEVICE_TRIGGER_SUCCESS

                        sRet = EditOutgoingText(CurrentText)

                    Case eResponseType.PHRASE_TRIGGER_SUCCESS

                        sRet = CurrentText

                    Case eResponseType.EVENTS_NOT_FOUND

                        sRet = "No events were found."
                    Case eResponseType.DEVICES_NOT_FOUND

                        sRet = "No voice activated devices were found."
                    Case eResponseType.COMMAND_NOT_FOUND

                        sRet = "That command was not found on the device."
                    Case eResponseType.NO_COMMAND_IN_PHRASE

                        sRet = "No command was found in the phrase."
                    Case eResponseType.EVENT_NOT_FOUND

                        sRet = "That event was not found."
                    Case eResponseType.DEVICE_NOT_FOUND

                        sRet = "That device was not found."
                    Case eResponseType.MULTIPLE_DEVICE_NAMES

                        sRet = "More than one device was found with that name combination."
                    Case eResponseType.MULTIPLE_EVENT_NAMES

                        sRet = "More than one event was found with that name."
                    Case eResponseType.NO_USER_FOR_REMINDER

                        sRet = "The person the reminder was for was not found in the reminder list."
                    Case eResponseType.EVENT_CANCELLED_SUCCESS

                        sRet = "The event for the " & sro.DeviceName & " has been cancelled."
                    Case eResponseType.CANCELLED_EVENT_NOT_FOUND
                        sRet = "The event to be cancelled was not found."
                    Case eResponseType.CANCELLED_DEVICE_NOT_FOUND

                        sRet = "The device for that event cancellation was not found."
                    Case eResponseType.NO_LOCATION_FOUND

                        sRet = "No location was found in the command."
                    Case eResponseType.CUSTOM

                        sRet = sro.CustomResponse

                    Case eResponseType.ERROR

                        ' The error reply appends CustomResponse directly after the fixed prefix.
                        sRet = "The Echo encountered an error " & sro.CustomResponse

                    Case Else

                        sRet = "I didn't understand the request."

                End Select

            Else
                If CurrentText = "" Then
                    CurrentText = "Ok"
                End If
                sRet = EditOutgoingText(CurrentText)
            End If
            ' Runs of two to four spaces shrink to one, and Trim then strips the ends.
            sRet = sRet.Replace("   ", " ")
            sRet = sRet.Replace("  ", " ")
            sRet = sRet.Trim
            Return sRet
        End Function

        ''' <summary>
        ''' Returns seTTSOK for the json, proxy, wave-file and ignored-device paths. It returns
        ''' seMuted when muted, and REMSpeech's result when speaking locally.
        ''' </summary>
        Function speakdev(ByRef device As Short, ByRef txt1 As String, ByRef w As Boolean, ByVal host As String, ByVal LogTTS As Boolean, ByVal IsVR As Boolean) As speak_error_values
            Dim txt As String = ""
            ' The "json:" host only stores the generated phrase for the web page and produces no
            ' audio. It returns before the gCatchingUp check, so the phrase is set even while
            ' catching up.
            If host = "json:" Then ' return speech as part of a webpage object
                WebUIJSONPage.SpeakPhrase = GenerateOutgoingText(txt1, ResponseObject)
                If gLogSpeech And LogTTS Then WriteMon("TTS", "Speak (" & host & "):" & txt1, "")
                Return speak_error_values.seTTSOK
            End If
            If IsVR Then
                ' txt1 is ByRef, so the caller also receives the rewritten reply.
                txt1 = GenerateOutgoingText(txt1, ResponseObject) ' Edit the outgoing Voice Recognition Text
            End If
            If gCatchingUp = True Then Return 0
            Try
                ' Device numbers above 100 are accepted but not spoken.
                If device > 100 Then Return speak_error_values.seTTSOK
                If host Is Nothing Then host = ""
                If txt1 Is Nothing Then txt1 = ""
                txt = txt1.Trim
                txt = ModifySpeak(txt)
                ' When speak proxies are enabled, every registered plug-in receives the text and
                ' local speech is skipped entirely. The result is seTTSOK whether or not the
                ' plug-ins succeeded.
                If gSpeakProxy Then
                    Try
                        For Each sh As DictionaryEntry In gSpeakProxyCol
                            Dim hspi As AbstractPluginHolder = sh.Value
                            If hspi Is Nothing Then Continue For
                            Try
                                ' If the holder's SpeakIn throws, the call is retried through the
                                ' interface from GetInterface, and only a second failure is
                                ' logged.
                                hspi.SpeakIn(device, txt, w, host)
                            Catch e As Exception
                                Try
                                    Dim hspix As IAllRemoteAPI = hspi.GetInterface
                                    Dim tstr As String = hspix.Name
                                    hspix.SpeakIn(device, txt, w, host)
                                Catch ex As Exception
                                    WriteMon("Error", "In SpeakDev calling a speak proxy plug-in, exception is " & ex.Message, "")
                                End Try
                            End Try
                        Next
                    Catch ex As Exception
                        WriteMon("Error", "In SpeakDev SpeakProxy: " & ex.Message)
                    End Try
                    'Global Objects based speech processing
                    Return speak_error_values.seTTSOK
                Else
                    'Asynchronous call based speech processing
                    If IO.File.Exists(FixPath(txt.Trim)) = True Then
                        'Calls procedure to play WAV file
                        PlayWavFile(txt, host, -1, -1, w)
                        Return speak_error_values.seTTSOK
                    Else
                        If gLogSpeech And LogTTS Then WriteMon("TTS", "Speak (" & host & "):" & txt, "")
                    End If
                    ' Mute is checked only after the wave-file branch and never on the proxy path,
                    ' so wave files and proxies still produce audio while muted.
                    If gMuteSpeech = True Then Return speak_error_values.seMuted ' don't let any audio go out

                    ' Assigning to the function name sets the return value to REMSpeech's result.
                    Speakdev = REMSpeech.Speak(txt, w, host, speak_type_values.stTTS, False, 0)
                    ' Polls every 10 ms for up to 60 seconds of wall-clock time. DoEvents keeps
                    ' the message loop running while waiting.
                    If w Then
                        Dim dt1 As Date = Now
                        Dim b As Boolean
                        Dim dt2 As Date
                        Dim myspan As TimeSpan
                        Do
                            Application.DoEvents()
                            System.Threading.Thread.Sleep(10)
                            b = REMSpeech.IsSpeaking(host)
                            dt2 = Now
                            myspan = dt2.Subtract(dt1)
                        Loop While b = True And myspan.TotalSeconds < 60
                    End If
                End If
            Catch ex As Exception
                ' Warnings are not logged during startup.
                If gStartingUp = False Then
                    WriteMon("Warning", "In SpeakDev: " & ex.Message)
                End If
            End Try
        End Function

        ''' <summary>
        ''' Same local path as speakdev, but with no proxy, json or VR rewriting, and it always logs
        ''' when gLogSpeech is set. A Nothing txt1 makes Trim throw, and the Catch logs it.
        ''' </summary>
        Sub speakdevnoproxy(ByRef [device] As Short, ByRef txt1 As String, Optional ByRef w As Boolean = False, Optional ByVal host As String = "")
            Dim txt As String = ""
            If gCatchingUp = True Then Exit Sub
            Try
                If [device] > 100 Then Exit Sub
                txt = txt1.Trim
                txt = ModifySpeak(txt)

                If System.IO.File.Exists(FixPath(txt.Trim)) = True Then
                    'Calls procedure to play WAV file
                    PlayWavFile(txt, host, -1, -1, w)
                    ' After a wave file plays, Exit Try skips the mute check and text speech.
                    Exit Try
                Else
                    If gLogSpeech Then WriteMon("TTS", "Speak: (" & host & "):" & txt, "")
                End If
                If gMuteSpeech = True Then Exit Sub ' don't let any audio go out

                REMSpeech.Speak(txt, w, host, speak_type_values.stTTS, False, 0)

                If w Then
                    Dim i As Integer
                    Do
                        Application.DoEvents()
                        System.Threading.Thread.Sleep(10)
                        ' i counts only the 10 ms sleeps, so the 60000 limit caps the wait at 6000
                        ' polls. Real elapsed time can be longer because of DoEvents.
                        i += 10
                    Loop While REMSpeech.IsSpeaking(host) = True And i < 60000
                End If
            Catch ex As Exception
                WriteMon("Warning", "Error in SpeakDevNoProxy: " & ex.Message)
            End Try
        End Sub

        ''' <summary>
        ''' The name is resolved through GetWaveFilePath. FileLen throws for a missing file, and the
        ''' Catch logs that. A zero-length file is logged but still sent, with its length as the
        ''' last Speak argument.
        ''' </summary>
        Sub PlayWavFile(ByVal fname As String, ByVal host As String, ByVal vol_left As Integer, ByVal vol_right As Integer, ByVal wait As Boolean)
            Dim fl As Integer
            Dim s As String = ""
            Try
                Console.WriteLine("PlayWavFile: " & fname)

                s = GetWaveFilePath(fname)
                fl = FileLen(s)
                If fl = 0 Then WriteMon("Error", "File not found or file is 0 length: " & s)
                ' A left volume of -1 leaves the host volume unchanged. The volume is set through
                ' gSpeech rather than through this instance.
                If vol_left <> -1 Then
                    gSpeech.SetVolume(vol_left, host)
                End If

                REMSpeech.Speak(s, wait, host, speak_type_values.stLastWav, False, fl)
                Dim tw As Integer = 0
                If wait Then
                    Do
                        System.Threading.Thread.Sleep(10)
                        Application.DoEvents()
                        tw += 10
                    Loop While REMSpeech.IsSpeaking(host) = True And tw < 60000
                End If
            Catch ex As Exception
                WriteMon("Error", "In PlayWavFile: " & ex.Message)
            End Try
        End Sub

#Region "Init And REMSpeech Methods"

        Public Sub InitSpeechSystem()

            gLastError = ""
            gSpeechOK = True

            StartSpeechRemoting()

        End Sub

        ''' <summary>
        ''' First disconnects each valid remote host's client, then all web clients. Each step
        ''' swallows its own errors so shutdown continues.
        ''' </summary>
        Public Sub ShutdownSpeechRemoting()

            Dim rh As HomeSeerAPI.RemoteHost

            ' disconnect all connected remote hosts
            For i As Integer = 0 To UBound(clsREMSpeech.RemoteHostsList)
                Try
                    rh = clsREMSpeech.RemoteHostsList(i)
                    If rh.valid Then
                        rh.client.Disconnect()
                    End If
                Catch
                End Try
            Next

            ' disconnect all web clients
            Try
                clsREMSpeechService.DisconnectAll()
            Catch
            End Try

        End Sub

        ''' <summary>
        ''' A failure to start the listener is logged, not rethrown.
        ''' </summary>
        Public Sub StartSpeechRemoting()

            ' starts listener for remote speech clients
            Try
                clsREMSpeechService.Init()
                WriteMon("Speech", "Listening for remote speaker connections on port " & gSpeechPort.ToString)
            Catch ex As Exception
                WriteMon("Error", "Starting Speech Remoting Interface: " & ex.Message)
            End Try

        End Sub

#End Region

    End Class

End Namespace
