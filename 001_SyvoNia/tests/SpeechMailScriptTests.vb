Imports System.Collections.Concurrent
Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Threading
Imports HomeSeerAPI
Imports HSCF.Communication.Scs.Communication.EndPoints.Tcp
Imports HSCF.Communication.ScsServices.Client
Imports Scheduler.Classes
Imports Xunit

' Speech, voice commands, mail and scripts through the server's own code: the speech service on a
' free port with a speaker client in the test connected over HSCF, events run by the event engine,
' mail against local SMTP/POP3 stand-ins (ServicesStandIns.vb), and scripts from the
' scripts folder of a fresh install root.

''' <summary>A speaker client in the test: keeps what it is asked to speak.</summary>
Public Class RecordingSpeaker
    Implements IFromSpeaker
    ''' <summary>
    ''' Tests poll this queue from their own thread while HSCF callbacks fill it, so it is a
    ''' concurrent queue rather than a list.
    ''' </summary>
    Public ReadOnly Spoken As New ConcurrentQueue(Of String)
    ''' <summary>
    ''' Only the text is kept; the wait flag is ignored, because the tests check only what was
    ''' spoken.
    ''' </summary>
    Public Sub SpeakText(speaktxt As String, wait As Boolean) Implements IFromSpeaker.SpeakText
        Spoken.Enqueue(speaktxt)
    End Sub
    ''' <summary>
    ''' The remaining members do nothing and return fixed values, except SetListenMode and
    ''' SetSpeakingSpeed, which echo their argument.
    ''' </summary>
    Public Function Disconnect() As Boolean Implements IFromSpeaker.Disconnect
        Return True
    End Function
    Public Function GetListenMode() As Integer Implements IFromSpeaker.GetListenMode
        Return 0
    End Function
    Public Function GetListenStatus() As Boolean Implements IFromSpeaker.GetListenStatus
        Return False
    End Function
    Public Function GetMuteStatus() As Boolean Implements IFromSpeaker.GetMuteStatus
        Return False
    End Function
    Public Function GetPauseStatus() As Short Implements IFromSpeaker.GetPauseStatus
        Return 0
    End Function
    Public Function GetVoiceName() As String Implements IFromSpeaker.GetVoiceName
        Return ""
    End Function
    Public Function GetVolume() As Integer Implements IFromSpeaker.GetVolume
        Return 100
    End Function
    Public Function IsBusy() As Boolean Implements IFromSpeaker.IsBusy
        Return False
    End Function
    Public Function MEDIAFunction(operation As media_operation_values, p As String) As String Implements IFromSpeaker.MEDIAFunction
        Return ""
    End Function
    Public Function MEDIAPlay(filename As String, fsize As Integer) As Integer Implements IFromSpeaker.MEDIAPlay
        Return 0
    End Function
    Public Sub MuteAudio() Implements IFromSpeaker.MuteAudio
    End Sub
    Public Sub PauseAudio() Implements IFromSpeaker.PauseAudio
    End Sub
    Public Sub PlayWaveFile(fname As String, fsize As Integer) Implements IFromSpeaker.PlayWaveFile
    End Sub
    Public Function SendMessage(message As String, showballoon As Boolean) As Integer Implements IFromSpeaker.SendMessage
        Return 0
    End Function
    Public Function SetListenMode(mode As Integer) As Integer Implements IFromSpeaker.SetListenMode
        Return mode
    End Function
    Public Sub SetSpeaker(speaker_name As String) Implements IFromSpeaker.SetSpeaker
    End Sub
    Public Function SetSpeakingSpeed(speed As Integer) As Integer Implements IFromSpeaker.SetSpeakingSpeed
        Return speed
    End Function
    Public Function SetVoice(voice As String) As Short Implements IFromSpeaker.SetVoice
        Return 0
    End Function
    Public Sub SetVolume(vol As Integer) Implements IFromSpeaker.SetVolume
    End Sub
    Public Sub SetVRState(state As String) Implements IFromSpeaker.SetVRState
    End Sub
    Public Sub SpeakToFile(txt As String, fname As String, Optional voice As String = "") Implements IFromSpeaker.SpeakToFile
    End Sub
    Public Sub StartListen() Implements IFromSpeaker.StartListen
    End Sub
    Public Sub StopListen() Implements IFromSpeaker.StopListen
    End Sub
    Public Sub StopSpeaking() Implements IFromSpeaker.StopSpeaking
    End Sub
    Public Sub UnMuteAudio() Implements IFromSpeaker.UnMuteAudio
    End Sub
    Public Sub UnPauseAudio() Implements IFromSpeaker.UnPauseAudio
    End Sub
    Public Sub VRChanged() Implements IFromSpeaker.VRChanged
    End Sub
End Class

''' <summary>
''' A fresh install root with a user, the speech service on a free port, the local voice recognition,
''' the event engine, the mail sender, and one speaker client (TESTBOX:Default) connected.
''' </summary>
Public Class SpeechFixture
    Implements IDisposable

    ''' <summary>
    ''' The GUID in "N" form gives each fixture its own temporary folder, so fixtures never share
    ''' settings or scripts.
    ''' </summary>
    Public ReadOnly Root As String = Path.Combine(Path.GetTempPath(), "spk" & Guid.NewGuid.ToString("N"))
    Public ReadOnly Speaker As New RecordingSpeaker
    ''' <summary>
    ''' The client is created and connected in the constructor, with Speaker as its callback object,
    ''' so the speech service's speak calls land in Speaker.Spoken.
    ''' </summary>
    Public ReadOnly Client As IScsServiceClient(Of ISpeechAPI)

    Public Sub New()
        ' The scripts folder is where the script test writes calc.vb and calc.cs for
        ' TriggerRunScript to find under the install root.
        For Each d In {"Config", "Data", "Logs", "scripts"}
            Directory.CreateDirectory(Path.Combine(Root, d))
        Next
        ' The settings file holds only an empty [Settings] section, so the settings reader finds a
        ' file and every setting takes its default.
        File.WriteAllText(Path.Combine(Root, "Config", "settings.ini"), "[Settings]" & vbLf)
        ' The install root and the settings file are set before any service below is created.
        Scheduler.Global_Vars2.gExePath = Root
        SyvoNia.Global_Vars.gSettingsINI = New SyvoNia.CiniFile With {.INIFile = Path.Combine(Root, "Config", "settings.ini")}
        ' The event manager is a process-wide global that other fixtures also use, so one is
        ' created only when none exists yet.
        If Scheduler.Global_Vars2.EventManager Is Nothing Then Scheduler.Global_Vars2.EventManager = New clsEventManager
        SyvoNia.Global_Vars2.hsiface = New Scheduler.hsapplication
        ' The speech client logs in as this user when the constructor ends, with the same name and
        ' password.
        SyvoNia.Global_Lists.UserList("speaker") = New Scheduler.Users With {.username = "speaker", .password = "pw", .Rights = 2}

        ' Binding to port 0 makes the system pick a free port; reading it back and stopping the
        ' listener frees that port for the speech service.
        Dim l As New TcpListener(IPAddress.Loopback, 0)
        l.Start()
        SyvoNia.Global_Vars.gSpeechPort = CType(l.LocalEndpoint, IPEndPoint).Port
        l.Stop()
        SyvoNia.Global_Vars2.gHostIP = "127.0.0.1"
        ' gSpeechPort is set before the speech service is created and started, and the client
        ' later connects to that same port.
        SyvoNia.Global_Vars2.gSpeech = New SyvoNia.clsSpeech
        SyvoNia.Global_Vars2.gSpeech.InitSpeechSystem()
        SyvoNia.Global_Vars2.gLegacyVR = New SyvoNia.clsVR("Local")
        SyvoNia.Global_Vars2.gSendEmail = New SyvoNia.SendMail
        ' The event threads must run, because the tests only enqueue events and then wait for
        ' their actions to be carried out.
        SyvoNia.Trigger.StartEventThreads()
        ' The JSON page is kept if it already exists; the voice-command test reads its SpeakPhrase
        ' after recognition.
        If SyvoNia.Global_Vars.WebUIJSONPage Is Nothing Then SyvoNia.Global_Vars.WebUIJSONPage = New SyvoNia.Web_UI_JSON("json")

        Client = ScsServiceClientBuilder.CreateClient(Of ISpeechAPI)(New ScsTcpEndPoint("127.0.0.1", SyvoNia.Global_Vars.gSpeechPort), Speaker)
        Client.Connect()
        ' An empty string from Connect means the login was accepted; the "TESTBOX" and "Default"
        ' pair is passed again when the grammar is requested.
        Assert.Equal("", Client.ServiceProxy.Connect("TESTBOX", "Default", "127.0.0.1", "speaker", "pw"))
    End Sub

    ''' <summary>Adds an event with one trigger (in place of the new event's default one) and one action.</summary>
    Public Function AddEvent(name As String, trig As EvTrig_BASE, act As EvAct_BASE) As EventClass
        Dim hs = SyvoNia.Global_Vars2.hsiface
        ' NewEventGetRef creates the event in the "Tests" group and returns its reference; the
        ' EventClass is then fetched from the event manager by that reference.
        Dim ev As EventClass = Scheduler.Global_Vars2.EventManager.GetEvent(hs.NewEventGetRef(name, "Tests", ""))
        ' Group 0 is emptied first so that only the given trigger can fire the event, not the
        ' default trigger the new event starts with.
        While ev.Triggers.CountInGroup(0) > 0
            ev.Triggers.RemoveAt(0, 0)
        End While
        ev.Triggers.Add(trig, 0)
        ' The action is given the event's reference before it is added to the first conditional
        ' action set.
        act.evRef = ev.evRef
        ev.ConditionalActions(0).Add(act)
        Return ev
    End Function

    ''' <summary>
    ''' Disconnecting, closing every remote speech connection and deleting the root all share one
    ''' Try, so a failure during cleanup never fails the test run.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        Try
            Client.Disconnect()
            SyvoNia.clsREMSpeechService.DisconnectAll()
            Directory.Delete(Root, True)
        Catch
        End Try
    End Sub
End Class

''' <summary>
''' One SpeechFixture serves every test in this class, so events and devices build up across tests;
''' each test therefore uses its own event names.
''' </summary>
Public Class SpeechMailScriptTests
    Implements IClassFixture(Of SpeechFixture)

    Private ReadOnly F As SpeechFixture

    Public Sub New(fixture As SpeechFixture)
        F = fixture
    End Sub

    <Fact>
    Public Sub EventSpeakActionReachesTheSpeakerClient()
        Dim ev = F.AddEvent("Dinner", New EvTrig_MANUAL, New EvACT_SPEAK With {.speak_string = "Dinner is ready"})
        ' The manual trigger is never fired; the event is queued directly to the event threads.
        ' WaitFor then polls until the speaker client receives the phrase.
        SyvoNia.Trigger.EventEnqueue(ev, "test", Now, "", 0, "", True)
        ServicesRoot.WaitFor(Function() F.Speaker.Spoken.Contains("Dinner is ready"))
    End Sub

    <Fact>
    Public Sub VoiceCommandRunsItsEventAndGivesTheSpokenReply()
        ' Alternatives in VoiceCommand are separated by "|"; the recognized phrase "Light the
        ' porch" differs only in case from the second alternative, and the test expects it to
        ' match.
        Dim vr As New EvTrig_VOICE_REC With {.VoiceCommand = "porch lights on|light the porch", .TriggerSubType = 1}
        Dim ev = F.AddEvent("Porch", vr, New EvACT_SPEAK With {.speak_string = "Porch lit"})
        SyvoNia.Global_Vars2.gLegacyVR.RecognizeRaw("Light the porch", "json", "", "speaker", "", "")
        ' The JSON source is given to RecognizeRaw, so the reply text is expected on
        ' WebUIJSONPage.SpeakPhrase, and it names the event.
        Assert.Contains("Porch", SyvoNia.Global_Vars.WebUIJSONPage.SpeakPhrase)
        ServicesRoot.WaitFor(Function() F.Speaker.Spoken.Contains("Porch lit"))
    End Sub

    <Fact>
    Public Sub GrammarIsBuiltFromDevicesAndEvents()
        Dim hs = SyvoNia.Global_Vars2.hsiface
        ' Devices are keyed by "K" followed by their reference in DeviceListSL.
        Dim dv As DeviceClass = Scheduler.Global_Lists.DeviceListSL("K" & hs.NewDeviceRef("Reading Lamp"))
        ' Or sets the AUTO_VOICE_COMMAND bit while keeping the device's other Misc bits.
        dv.Misc = dv.Misc Or Enums.dvMISC.AUTO_VOICE_COMMAND
        F.AddEvent("Movie", New EvTrig_VOICE_REC With {.VoiceCommand = "movie time", .TriggerSubType = 1}, New EvACT_SPEAK With {.speak_string = "Enjoy"})
        ' as the device and event pages do after a change
        SyvoNia.Global_Vars2.gSpeech.CreateVoiceCommands()
        ' "computer" is passed as an argument and must appear in the grammar; the device name is
        ' checked in lower case so its casing in the grammar does not matter.
        Dim grammar As String = F.Client.ServiceProxy.CreateGrammar("TESTBOX", "Default", "computer", "", "", "")
        Assert.Contains("<GRAMMAR", grammar)
        Assert.Contains("computer", grammar)
        Assert.Contains("reading lamp", grammar.ToLower)
        Assert.Contains("movie time", grammar)
    End Sub

    <Fact>
    Public Sub EmailActionReachesTheSmtpServerWithItsVariablesFilled()
        Dim received As New List(Of ([To] As List(Of String), Data As String))
        Using smtp = LocalServer.Smtp(received)
            SyvoNia.Global_Vars.gSMTPServer = "127.0.0.1"
            SyvoNia.Global_Vars.gSMTPPortNumber = smtp.Port
            SyvoNia.Global_Vars.gSMTPFrom = "server@example.test"
            Dim hs = SyvoNia.Global_Vars2.hsiface
            Dim dvRef = hs.NewDeviceRef("Garage Door")
            ' With the device value at 42, the subject "Garage at $$DVR:<ref>:" is expected to
            ' arrive as "Garage at 42".
            CType(Scheduler.Global_Lists.DeviceListSL("K" & dvRef), DeviceClass).HSdevValue = 42
            Dim ev = F.AddEvent("Mail garage", New EvTrig_MANUAL,
                New EvACT_SEND_EMAIL With {.email_to = "bob@example.test", .email_subject = "Garage at $$DVR:" & dvRef & ":", .email_body = "Sent $date"})
            SyvoNia.Trigger.EventEnqueue(ev, "test", Now, "", 0, "", True)
            ServicesRoot.WaitFor(Function() received.Count > 0)
        End Using
        Assert.Equal("bob@example.test", received(0).[To].Single)
        Assert.Contains("Subject: Garage at 42", received(0).Data)
        ' $date in the body is expected to become today's long date string.
        Assert.Contains("Sent " & Now.ToLongDateString, received(0).Data)
    End Sub

    <Fact>
    Public Sub ReceivedMailFiresItsMailTrigger()
        Dim box As New List(Of (Uid As String, Raw As String))
        Using pop = LocalServer.Pop3(box)
            ' The POP server is given as a single "host:port" string.
            SyvoNia.Global_Vars.gPOPServer = "127.0.0.1:" & pop.Port
            SyvoNia.Global_Vars.gPOPUsername = "me"
            SyvoNia.Global_Vars.gPOPPassword = "pw"
            ' A check time of 1 gives checks a minute apart, which is why the wait for the trigger
            ' below allows 90 seconds.
            SyvoNia.Global_Vars.gPOPCheckTime = 1
            SyvoNia.Global_Vars.gPOPCheckForMail = True
            ' The trigger's subject "garage" is only part of the mail's subject "garage open", and
            ' the test expects it to match.
            Dim ev = F.AddEvent("Mail in", New EvTrig_eMail With {.EmailFrom = "alice@example.test", .EmailSubject = "garage"},
                                New EvACT_SPEAK With {.speak_string = "Mail from Alice"})
            Dim pm As New SyvoNia.clsPOPMail
            pm.InitPOPClient()
            ' the first check only notes the mail already there (none); the next, a minute later, finds the new one
            Thread.Sleep(3000)
            box.Add(("u1", "From: alice@example.test" & vbCrLf & "To: me@example.test" & vbCrLf & "Subject: garage open" & vbCrLf & vbCrLf & "The garage is open." & vbCrLf))
            ServicesRoot.WaitFor(Function() F.Speaker.Spoken.Contains("Mail from Alice"), 90)
            SyvoNia.Global_Vars.gPOPCheckForMail = False
        End Using
    End Sub

    <Fact>
    Public Sub VBAndCSharpScriptsRunWithParametersAndGiveTheirResults()
        ' The VB script's Twice returns parm & parm, so "ab" gives "abab"; the C# script's Shout
        ' upper-cases, so "hi" gives "HI".
        File.WriteAllText(Path.Combine(F.Root, "scripts", "calc.vb"),
            "Function Twice(parm As Object) As Object" & vbLf & "    hs.WriteLog(""Script"", ""vb ran"")" & vbLf & "    Return parm & parm" & vbLf & "End Function" & vbLf)
        File.WriteAllText(Path.Combine(F.Root, "scripts", "calc.cs"),
            "public object Shout(object parm) { hs.WriteLog(""Script"", ""cs ran""); return parm.ToString().ToUpper(); }" & vbLf)
        ' The call takes the form file("function","parameter"), and the script file is looked up
        ' in the scripts folder of the install root.
        Assert.Equal("abab", SyvoNia.Trigger.TriggerRunScript("calc.vb(""Twice"",""ab"")", False, 0, "", True))
        Assert.Equal("HI", SyvoNia.Trigger.TriggerRunScript("calc.cs(""Shout"",""hi"")", False, 0, "", True))
        ' an immediate expression may be given with the "&N" prefix
        Assert.Equal(3, CInt(SyvoNia.Trigger.TriggerRunScript("&N1+2", False, 0, "", True)))
    End Sub

    <Fact>
    Public Sub DateVoiceCommandSchedulesTheEventOnTheSpokenDateAndTime()
        Dim ev = F.AddEvent("Sprinkler", New EvTrig_MANUAL, New EvACT_SPEAK With {.speak_string = "Watering"})
        ' The command ends in "EVREF:" plus the event reference, which names the event to delay;
        ' "7:30 p.m." on December 31 is expected as 19:30 of the current year.
        SyvoNia.VR_Utilities.VoiceCommandEventComplex("december 31 at 7:30 p.m. EVREF:" & ev.evRef, 92003, "", "", 0)
        Assert.Equal(New Date(Now.Year, 12, 31, 19, 30, 0), DelayedAt("Sprinkler (Delayed Event)"))
        ' a delay spoken before a device command counts from now
        Dim lamp As DeviceClass = Scheduler.Global_Lists.DeviceListSL("K" & SyvoNia.Global_Vars2.hsiface.NewDeviceRef("Porch Light"))
        lamp.HSLocation = "porch"
        lamp.dvMISC_Set(Enums.dvMISC.SHOW_GENERATE_VOICE_COMMAND)
        ' Off at 0 and On at 100 give the lamp a control that "turn on" can use.
        For Each v In {0, 100}
            SyvoNia.Global_Vars2.hsiface.DeviceVSP_AddPair(lamp.HSRef, New VSVGPairs.VSPair(ePairStatusControl.Both) With {.PairType = VSVGPairs.VSVGPairType.SingleValue, .Value = v, .Status = If(v = 0, "Off", "On")})
        Next
        SyvoNia.Global_Vars2.gLegacyVR.RecognizeRaw("in ten minutes turn on all the porch lights", "json", "", "speaker", "", "")
        ' "in ten minutes" is expected about ten minutes from now; the range from 9 to 11 minutes
        ' allows for the time the test itself takes.
        Assert.InRange(DelayedAt("porch Porch Light (Delayed Action)"), Now.AddMinutes(9), Now.AddMinutes(11))
        ' a day or time spoken before the command, or after "until", is the day and time scheduled
        Dim nextMonday As Date = Now.Date.AddDays((DayOfWeek.Monday - Now.DayOfWeek + 6) Mod 7 + 1)
        ' At 7 p.m. "this evening" is expected today, or tomorrow once 19:00 has passed; in the
        ' last case the "until" time, tomorrow at 23:00, is expected rather than the time 24 hours
        ' from now.
        For Each c In {("next monday at 7 p.m. turn on all the porch lights", nextMonday.AddHours(19)),
                       ("at 7 p.m. this evening turn on all the porch lights", If(Now.Date.AddHours(19) < Now, Now.Date.AddDays(1), Now.Date).AddHours(19)),
                       ("tomorrow turn on all the porch lights", Now.Date.AddDays(1)),
                       ("on december thirtieth at 7 p.m. turn on all the porch lights", New Date(Now.Year, 12, 30, 19, 0, 0)),
                       ("on the thirtieth of december at 7 p.m. turn on all the porch lights", New Date(Now.Year, 12, 30, 19, 0, 0)),
                       ("on the thirty first of december at 7 p.m. turn on all the porch lights", New Date(Now.Year, 12, 31, 19, 0, 0)),
                       ("on the fifteenth turn on all the porch lights", New Date(Now.Year, Now.Month, 15)),
                       ("in 24 hours turn on all the porch lights until tomorrow at 11 p.m.", Now.Date.AddDays(1).AddHours(23))}
            ' Delayed actions left by earlier cases are deleted first, so each case checks only
            ' the times its own phrase produced.
            For Each old In Scheduler.Global_Vars2.EventManager.GetEvents().Where(Function(e) e.Name.StartsWith("porch Porch Light (Delayed Action)")).ToList
                SyvoNia.Global_Vars2.hsiface.DeleteEventByRef(old.evRef)
            Next
            SyvoNia.Global_Vars2.gLegacyVR.RecognizeRaw(c.Item1, "json", "", "speaker", "", "")
            Assert.Contains(c.Item2, Scheduler.Global_Vars2.EventManager.GetEvents().Where(Function(e) e.Name.StartsWith("porch Porch Light (Delayed Action)")).
                Select(Function(e) CType(e.Triggers.GetAllMains.Single(Function(t) TypeOf t Is EvTrig_TIME), EvTrig_TIME).ev_time))
        Next
    End Sub

    <Fact>
    Public Sub ReminderTextSayingIAmKeepsTheSpokenEveningTime()
        SyvoNia.VR_Utilities.VoiceCommandReminder("at 7 p.m. remind me that I am home", 91000, "", "")
        Assert.Equal(19, DelayedAt("Reminder (Delayed Event)").Hour)
    End Sub

    ''' <summary>The time of the delayed event that a voice command added.</summary>
    Private Function DelayedAt(name As String) As Date
        ' Single throws unless exactly one event has the name, and exactly one time trigger among
        ' its main triggers.
        Dim ev = Scheduler.Global_Vars2.EventManager.GetEvents().Single(Function(e) e.Name = name)
        Return CType(ev.Triggers.GetAllMains.Single(Function(t) TypeOf t Is EvTrig_TIME), EvTrig_TIME).ev_time
    End Function
End Class
