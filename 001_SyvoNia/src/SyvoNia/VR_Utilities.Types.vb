Imports Scheduler
Imports Scheduler.Classes
Imports HomeSeerAPI

Namespace SyvoNia

Partial Module VR_Utilities

#Region "Voice Command Types"

    ''' <summary>
    ''' One grammar rule built from a voice command: the RULE element, the list rules it refers to,
    ''' and its bare body.
    ''' </summary>
    Public Class VRRule
        Public Rule As String = ""
        Public RuleList As String = ""
        Public RuleCommand As String = ""
    End Class

    ''' <summary>
    ''' A list rule built from a "(a|b|c)" group; RuleIteration is the placeholder left in the command.
    ''' </summary>
    Public Class VRList
        Inherits VRRule
        Public RuleIteration As String = ""
        Public ListNameTop As String = ""
    End Class

    ''' <summary>
    ''' The start and end times found in a spoken command, with the words that gave them.
    ''' </summary>
    Public Class DateTimeClass
        Public StartingPhrase As String = ""
        Public EndingPhrase As String = ""
        Public StartingValue As Date = Nothing
        Public EndingValue As Date = Nothing
        Public IsRecurring As Boolean
    End Class

    ''' <summary>
    ''' The kind of reply a voice command gives.
    ''' </summary>
    Public Enum eResponseType
        NO_RESULT = 0
        CUSTOM
        [ERROR]
        DEVICE_NOT_FOUND
        DEVICES_NOT_FOUND
        EVENT_NOT_FOUND
        EVENTS_NOT_FOUND
        COMMAND_NOT_FOUND
        NO_COMMAND_IN_PHRASE
        NO_LOCATION_FOUND
        NO_USER_FOR_REMINDER
        MULTIPLE_DEVICE_NAMES
        MULTIPLE_EVENT_NAMES
        MULTIPLE_CANCELLED_DEVICE_NAMES
        CANCELLED_DEVICE_NOT_FOUND
        CANCELLED_EVENT_NOT_FOUND
        EVENT_CANCELLED_SUCCESS
        EVENT_TRIGGER_SUCCESS
        DEVICE_TRIGGER_SUCCESS
        PHRASE_TRIGGER_SUCCESS
    End Enum

    ''' <summary>
    ''' How a spoken level applies: dim TO or BY an amount, in PERCENT or DEGREES.
    ''' </summary>
    Public Enum DEVICE_COMMAND_SETTING
        NONE = 0
        [TO]
        BY
        PERCENT
        DEGREES
    End Enum

    ''' <summary>
    ''' Spoken month names (as lower case words) and their numbers.
    ''' </summary>
    Public Enum eMonth
        january = 1
        february
        march
        april
        may
        june
        july
        august
        september
        october
        november
        december
    End Enum

    ''' <summary>
    ''' Spoken number words (as lower case words, ordinals with "th" taken off) and their values.
    ''' </summary>
    Public Enum eNumber
        zero = 0
        one
        two
        three
        four
        five
        six
        seven
        eight
        nine
        ten
        eleven
        twelve
        thirteen
        fourteen
        fifteen
        sixteen
        seventeen
        eighteen
        nineteen
        twenty
        twelf = 12
        twentie = 20
        thirty = 30
        thirtie = 30
        forty = 40
        fifty = 50
        sixty = 60
        seventy = 70
        eighty = 80
        ninety = 90
        hundred = 100
        thousand = 1000
    End Enum

#End Region

#Region "Voice Command Events"

    ''' <summary>
    ''' True when the spoken phrase equals one of a voice trigger's phrases (separated by "|"),
    ''' ignoring case and outer spaces.
    ''' </summary>
    Public Function MatchedVRPhrase(ByVal VoiceCommand As String, ByVal phrase As String, ByVal evRef As Integer) As Boolean
        If VoiceCommand Is Nothing OrElse phrase Is Nothing Then Return False
        Return VoiceCommand.Split("|"c).Any(Function(p) p.Trim.ToLower = phrase.Trim.ToLower)
    End Function

    ''' <summary>
    ''' The name of the event named by the command's evref: token, or Nothing.
    ''' </summary>
    Public Function VoiceCommandGetTimeEventName(ByVal VCommand As String, ByVal id As Integer, ByVal phrase As String) As String
        Dim ev As EventClass = VoiceCommandGetEvent(VCommand, id, phrase)
        If ev Is Nothing Then Return Nothing
        Return ev.Name
    End Function

    ''' <summary>
    ''' Returns the event named by the first evref: token, or Nothing (with a warning) when the token
    ''' is missing, below 1, or names no event.
    ''' </summary>
    Public Function VoiceCommandGetEvent(ByVal VCommand As String, ByVal id As Integer, ByVal phrase As String) As EventClass
        Dim EvRef As Integer
        Dim EV As EventClass = Nothing
        Try
            For Each sPart As String In Split(VCommand)
                If sPart Is Nothing OrElse Not sPart.Trim.ToLower.StartsWith("evref:") Then Continue For
                EvRef = Convert.ToInt32(Val(sPart.Trim.ToLower.Replace("evref:", "")))
                If EvRef < 1 Then
                    WriteMon("Warning", "Did not find event reference in voice command """ & VCommand & """", "", 0, "HomeSeer", 0, True, 0, 0)
                    Return Nothing
                End If
                EV = EventManager.GetEvent(EvRef)
                If EV Is Nothing Then WriteMon("Warning", "Event reference " & EvRef.ToString & " did not find event in voice command """ & VCommand & """", "", 0, "HomeSeer", 0, True, 0, 0)
                Exit For
            Next
        Catch ex As Exception
            WriteMon("Error", "Processing event voice command event reference: " & ex.Message, "", 0, "HomeSeer", 0, True, 0, 0)
            Return Nothing
        End Try
        Return EV
    End Function

    ''' <summary>
    ''' Schedules the device control whose label is given for RunAt; returns the delayed event's name.
    ''' </summary>
    Public Function CreateDelayedVoiceDeviceAction(ByVal dev As DeviceClass, ByVal RunAt As Date, ByVal ControlLabel As String) As String
        If dev Is Nothing Then Return ""
        Dim da As New EvACT_DEVICE.clsDevAction
        da.dvRef = dev.HSRef
        da.ControlLabel = ControlLabel
        Dim controls As List(Of CAPI.CAPIControl) = CAPICode.CAPIGetAllControls(dev, False)
        If controls IsNot Nothing Then
            For Each c As CAPI.CAPIControl In controls
                If c IsNot Nothing AndAlso String.Compare(c.Label, ControlLabel, True) = 0 Then da.ControlValue = c.ControlValue : Exit For
            Next
        End If
        Dim eva As New EvACT_DEVICE
        eva.DVAdd(da)
        Return AddDelayedVoiceEvent(RunAt, eva, DeviceName(dev, False, False, False) & " (Delayed Action)", "Delayed Actions")
    End Function

    ''' <summary>
    ''' Schedules event ref to run at RunAt; returns the delayed event's name.
    ''' </summary>
    Public Function CreateDelayedVoiceEventAction(ByVal RunAt As Date, ByVal ref As Integer) As String
        Dim ev As EventClass = EventManager.GetEvent(ref)
        If ev Is Nothing Then Return ""
        Dim eva As New EvACT_RUN_EVENT
        eva.run_event_ref = ref
        Return AddDelayedVoiceEvent(RunAt, eva, ev.Name & " (Delayed Event)", "Delayed Events")
    End Function

    ''' <summary>
    ''' Schedules the reminder text to be spoken at RunAt (to the person's speaker when it names
    ''' one); returns the delayed event's name.
    ''' </summary>
    Public Function CreateDelayedVoiceRemindAction(ByVal RunAt As Date, ByVal ReminderText As String, ByVal rp As Global_Vars2.Reminder_People) As String
        Dim eva As New EvACT_SPEAK
        eva.speak_string = ReminderText
        If rp IsNot Nothing AndAlso Not StringIsNullOrEmpty(rp.Dest_Info) Then eva.AddDestination(rp.Dest_Info)
        Return AddDelayedVoiceEvent(RunAt, eva, "Reminder (Delayed Event)", "Delayed Events")
    End Function

    ''' <summary>
    ''' Adds a delayed event holding one action, triggered at RunAt, in the named group, and saves it.
    ''' </summary>
    Private Function AddDelayedVoiceEvent(ByVal RunAt As Date, ByVal eva As EvAct_BASE, ByVal Name As String, ByVal GroupName As String) As String
        Dim eve As New EventClass
        eve.evRef = EventManager.GenEvRef
        Dim Ett As New EvTrig_TIME
        Ett.TriggerSubType = EvTrig_TIME.TIME_SUBTYPE.Time
        Ett.ev_time = RunAt
        eve.Triggers.Add(Ett, 0)
        If RunAt.Date <> Now.Date Then
            Dim Etd As EvTrig_DATE_DAY = EventManager.CreateTrigger(TRIGGER_TYPE.DATE_DAY)
            Etd.TriggerSubType = EvTrig_DATE_DAY.enumDATE_Subtrigger.DATE_IS
            Etd.Condition = True
            Etd.AddDateToList(RunAt.Date)
            eve.Triggers.Add(CType(Etd, EvTrig_BASE), 1)
        End If
        eve.Misc_Set(evMISC.evDelayedEvent)
        eve.Misc_Set(evMISC.Stay_Condition_Disabled)
        eva.evRef = eve.evRef
        eva.Action_Order = 0
        eve.ConditionalActions(0).Add(eva)
        Dim evgr As EventGroup = EventManager.GetEvGroup(GroupName)
        If evgr Is Nothing Then
            evgr = New EventGroup
            evgr.Group = GroupName
            EventManager.AddGroup(evgr)
        End If
        eve.SetEvGroup = evgr.Ref
        EventManager.EvGroupChangeCheck(eve, "")
        eve.Name = EventManager.MakeNameUnique(Name)
        EventManager.AddEvent(eve, True)
        AlvoTra.Database_Utils.DoDBConfigItem(DBDoWhat.dbConfigAdd, eve, 0)
        Return eve.Name & " at " & RunAt.ToString
    End Function

#End Region

End Module
End Namespace
