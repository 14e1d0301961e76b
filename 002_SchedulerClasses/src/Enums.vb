' Enums of the event model. Every spelling the callers in 002 and 001 use is here; spellings of one
' meaning share one value.

Public Enum TRIGGER_TYPE As Integer
    ''' <summary>
    ''' Several names share one number, so a stored or compared value cannot tell which spelling was
    ''' used, and ToString on such a value may give any of its names.
    ''' </summary>
    TYPE_NONE = 0
    TRIG_NONE = 0
    NULL_Trigger = 0
    Deactivated_Trigger = 0
    TYPE_TIME = 1
    TIME = 1
    TRIGGER_TIME = 1
    trigTIME = 1
    time_of_day = 1
    Time_Of_Day_time = 1
    TYPE_DATE_DAY = 2
    DATE_DAY = 2
    TRIG_DATE_DAY = 2
    trigDateDay = 2
    Calendar_Rules = 2
    TYPE_COUNTER = 3
    COUNTER = 3
    trigCount = 3
    TYPE_TIMER = 4
    TIMER = 4
    trigTimer = 4
    TRIG_TIMER_SIMPLE = 4
    TYPE_MANUAL = 5
    manual = 5
    trigMANUAL = 5
    TRIGGER_CONTROL = 5
    TYPE_VALUE_CHANGE = 6
    DEVICE_VALUE = 6
    TRIG_DEVICE_VALUE = 6
    TRIGGER_DEVICE = 6
    trigDevice = 6
    trigDevice_Value_Changes = 6
    trigAny_Device_Change = 6
    value_triggers = 6
    TYPE_POP_MAIL = 7
    EMAIL = 7
    Received_email = 7
    trigPOP_MAIL = 7
    TYPE_RECURRING = 8
    RECURRING = 8
    TRIG_RECURRING = 8
    trigRecurring = 8
    trigRECURRING_TIME = 8
    Recurring_world = 8
    Repeat_Every_19 = 8
    periodic = 8
    TYPE_VOICE_REC = 9
    VOICE_REC = 9
    TRIG_VR = 9
    vr = 9
    trigVoiceRecognition = 9
    trigVoice_Recognized = 9
    device_voice_recognition = 9
    voice_command = 9
    TYPE_MOON_PHASE = 10
    trigMOON_PHASE = 10
    TYPE_NOTIFICATION = 11
    NOTIFICATION = 11
    trigNotification = 11
    ''' <summary>
    ''' Phone through ET_CONDOP each have a single name.
    ''' </summary>
    Phone = 12
    trigControlProgress = 13
    trigHSEvent = 14
    ET_CONDOP = 15
    ''' <summary>
    ''' No member has a value from 16 to 21, so a number in that range cast to TRIGGER_TYPE has no
    ''' name.
    ''' </summary>
    TYPE_PLUGIN = 22
    PlugIn = 22
    PLUGINTRIGGER_ID = 22
    TRIGGER_PLUGIN = 22
    TRIG_PLUGIN = 22
    trigPLUGIN = 22
    trig_plug = 22
    ''' <summary>
    ''' There is no member with the value 23. TRIGGER_VARIABLE shares 24 with the global-condition
    ''' names, so the two cannot be told apart.
    ''' </summary>
    TYPE_GLOBAL_CONDITIONS = 24
    ConditionGlobal = 24
    Global_Condition_Or_Action_Ref = 24
    trigGlobalCondition = 24
    tt_statcond = 24
    TRIGGER_VARIABLE = 24
End Enum

''' <summary>
''' Not a flags enum: an action has exactly one of these numbers.
''' </summary>
Public Enum ACTION_TYPE As Integer
    ACTION_NONE = 0
    NONE_ = 0
    NULL_Action = 0
    ACTION_DEVICE = 1
    DEVICE = 1
    DEVICE_ACT = 1
    Device_Action = 1
    eDevice_Action = 1
    ACTION_SCRIPT = 2
    SCRIPT = 2
    RUN_SCRIPT = 2
    eRunScript = 2
    HS_Script = 2
    hs3_script = 2
    ACTION_SPEAK = 3
    SPEAK = 3
    e_Speak = 3
    eSpeak_This = 3
    Text_To_Speech = 3
    ACTION_WAVE_FILE = 4
    PLAYAUDIOFILE = 4
    play_a_audiofile = 4
    PLAY_WAV_FILE = 4
    ePlay_WAV_File = 4
    ACTION_LAUNCH_APP = 5
    LAUNCH = 5
    LAUNCH_APPLICATION = 5
    eLaunchApp = 5
    ACTION_SEND_EMAIL = 6
    SEND_EMAIL = 6
    eSendEmail = 6
    ACTION_EMAIL_COMMAND = 7
    EMAIL_COMMAND = 7
    ACTION_CANCEL_EVENT = 8
    CANCEL_EVENT = 8
    eCancelEvent = 8
    ACTION_CHANGE_AUDIO = 9
    CHANGE_AUDIO = 9
    eChangeAudioPerc = 9
    ACTION_COUNTER = 10
    ''' <summary>
    ''' COUNTER and TIMER are also names in TRIGGER_TYPE, where they are 3 and 4, so an unqualified
    ''' use has to name its enum.
    ''' </summary>
    COUNTER = 10
    eControlCounter = 10
    ACTION_TIMER = 11
    TIMER = 11
    eControlTimer = 11
    ACTION_WAIT = 12
    WAIT = 12
    eWaitFor = 12
    action_Pause = 12
    ACTION_GLOBAL_ACTIONS = 13
    GLOBAL_ACTIONS = 13
    RUN_GLOBAL_ACTIONS = 13
    ComboGlobalAction = 13
    Global_Action_Or_Condition = 13
    ACTION_REMOVE_DELAYED_DV = 14
    REMOVE_DELAYED_DV = 14
    eREM_DEL_DEVICE = 14
    ACTION_REMOVE_DELAYED_EV = 15
    REMOVE_DELAYED_EV = 15
    REM_DEL_EVENT = 15
    ACTION_RUN_EVENT = 16
    RUN_EVENT = 16
    ACTION_RECORD_VIDEO = 17
    RECORD_VIDEO = 17
    ACTION_END_EVENT = 18
    END_EVENT = 18
    ACTION_NOTIFICATION = 19
    NOTIFICATION = 19
    ''' <summary>
    ''' The numbers 20 to 29 have no member; Comment begins a separate run of values from 30 to 40.
    ''' </summary>
    Comment = 30
    action_AI = 31
    AT_LAST_RUN = 32
    ADDON_ACTION_TYPE = 33
    eAdvancedThermSet = 34
    eHTTP = 35
    eMCIcmd = 36
    eSetVar = 37
    eSetVar_fromAdvStat = 38
    eShowMessage = 39
    EventLog = 40
    ''' <summary>
    ''' HS4_Command shares 99 with the plug-in action names, so it reads back as a plug-in action.
    ''' </summary>
    ACTION_PLUGIN = 99
    ACT_PLUGIN = 99
    PLUGINACTION_ID = 99
    ePlugIn = 99
    PlugIn = 99
    HS4_Command = 99
End Enum

' Flags of an event (EventClass.Misc).
<Flags>
Public Enum evMISC As UInteger
    ''' <summary>
    ''' Flags: every distinct meaning is its own bit, and the values combine with Or. For example,
    ''' DISABLED Or NoLog = 3.
    ''' </summary>
    DISABLED = 1
    IsDISABLED = 1
    bDisabled = 1
    DisableEvent = 1
    Event_Disabled = 1
    EV_MISC_DISABLED = 1
    NoLog = 2
    NO_LOG = 2
    DoNotLog = 2
    DONT_LOG = 2
    DontWriteToEventLog = 2
    NotLogged = 2
    DoesCatchup = 4
    INCLUDE_PF = 4
    IncludeInPowerFail = 4
    CanPowerFail = 4
    PowerFail = 4
    DeleteAfterTrigger = 8
    DeleteAtTrigger = 8
    KillTimer = 8
    PriorityEvent = &H10
    Priority = &H10
    IsPriority = &H10
    Security = &H20
    SecurityEvent = &H20
    RespectSecurity = &H20
    DelayedEvent = &H40
    evDelayedEvent = &H40
    CurrentlyExecuting = &H80
    Advanced = &H100
    EvMisc_AdvancedMode = &H100
    VoiceCommand = &H200
    VoiceCmd = &H200
    ExecVoiceCommand = &H200
    ''' <summary>
    ''' resp and evIsCommand share &amp;H200 with VoiceCommand, so setting any one of them sets them
    ''' all.
    ''' </summary>
    resp = &H200
    evIsCommand = &H200
    Cloud_Amazon = &H400
    AlexaSmartHomeDiscoveryEnabled = &H400
    sourc = &H400
    Cloud_Google = &H800
    GoogleSmartHomeDiscoveryEnabled = &H800
    ''' <summary>
    ''' jScript shares &amp;H800 with Cloud_Google, and sourc shares &amp;H400 with Cloud_Amazon.
    ''' </summary>
    jScript = &H800
    AllowOnce = &H1000
    ExecuteOnce = &H2000
    CatchUpTrigArrived = &H4000
    Stay_Condition_Disabled = &H8000
    Expanded = &H10000
    GroupIgnore = &H20000
    RunAtStartUP = &H40000
    StatusOnly = &H80000
    TrigGroupDisabled = &H100000
    DisableDelete = &H200000
    InsertRandomDelay = &H400000
    UI_DisplayTriggerTypeExamples = &H800000
    time_only_enabled = &H1000000
    isDevice = &H2000000
    isCancel = &H4000000
    bAutoAddMedia = &H8000000
    misc_keepondevicedelete = &H10000000
    CON = &H20000000
End Enum

' Flags of a trigger or condition (EvTrig_BASE.iTrigMisc).
<Flags>
Public Enum evTrigMISC As UInteger
    ''' <summary>
    ''' TRIGGER_CONFIGURED and Unconfigured are separate bits, so nothing in the enum stops both, or
    ''' neither, from being set at once. The same holds for And_If and Or_If.
    ''' </summary>
    TRIGGER_CONFIGURED = 1
    Unconfigured = 2
    Disabled = 4
    And_If = 8
    Or_If = &H10
    AddItemMode = &H20
    ForceEditToSelectNewTriggerAfterSaving = &H40
    EditTrigInEvent = &H80
    UserSelectedTriggerToEdit = &H100
    ET_SELECTED = &H200
    MISC_CHK_DeviceTrig_Action_Code = &H400
    MISC_CHK_DeviceTrig_Action_Code_Changed = &H800
    MISC_CHK_DeviceTrig_Action_Code_Saved = &H1000
    MISC_INCONDITION_EDITED = &H2000
    ShowingAdvancedTriggers = &H4000
    BUILD_WITH_CONFIRM = &H8000
    bControlsDevice = &H10000
    bGroupTrigger = &H20000
    trig_day_secref = &H40000
    trig_event_secref = &H80000
    TimeOfDayTrigger = &H100000
    WasBuiltFromCron = &H200000
    evStayTrue = &H400000
End Enum

' Flags of an action (EvAct_BASE.Misc).
<Flags>
Public Enum evActMISC As UInteger
    ''' <summary>
    ''' EvACT_CANCEL_EVENT.ActionConfigured sets or clears this bit each time it is read.
    ''' Unconfigured is a separate bit that it does not touch.
    ''' </summary>
    ACTION_CONFIGURED = 1
    Unconfigured = 2
    Incomplete = 4
    Disabled = 8
    ''' <summary>
    ''' Disabled, ActionDisabled and ACT_IGNORED are one bit.
    ''' </summary>
    ActionDisabled = 8
    ACT_IGNORED = 8
    ''' <summary>
    ''' The brackets let a VB keyword serve as a member name, as with [False] below.
    ''' </summary>
    [THEN] = &H10
    NEVER = &H20
    NeverDo = &H20
    ExecuteLast = &H40
    New_ = &H80
    IsComment = &H100
    IsHSAction = &H200
    IsLogAction = &H400
    IsClone = &H800
    EditActInEvent = &H1000
    EvActMisc_Then_Blank_Always_Display_Edit_Link = &H2000
    misc_extrigger_crontimer = &H4000
    misc_extrigger_timer = &H8000
    SL = &H10000
    TestOnly = &H20000
    [False] = &H40000
End Enum

' What the database save thread is asked to do. Every spelling maps to a task the thread acts on.
Public Enum DBDoWhat As Integer
    ''' <summary>
    ''' Not flags: the thread receives only the number, so every spelling at one value asks for the
    ''' same task. For example, UpdateConfig and SaveSingleEvent are both 5.
    ''' </summary>
    None = 0
    SaveOneItem = 1
    SaveDevice = 1
    DeviceUpdate = 1
    DeviceModified = 1
    dbSaveOrUpdate = 1
    DBDWSave = 1
    UPDATE_ = 1
    Update = 1
    Add = 1
    AddNewDevice = 1
    RemoveOneItem = 2
    DeviceDelete = 2
    SaveConfig = 3
    SaveAllEvents = 4
    SaveEvents = 4
    EventModified = 4
    SaveSingleEvent = 5
    SaveEvent = 5
    EventUpdate = 5
    DBSave_Event = 5
    DB_Update = 5
    SaveRecord = 5
    UpdateConfig = 5
    RemoveSingleEvent = 6
    DeleteEvent = 6
    EventDelete = 6
    RemoveEvent = 6
    DBDelete_Event = 6
    dbConfigDelete = 6
    Delete = 6
    AddSingleEvent = 7
    AddEvent = 7
    dbConfigAdd = 7
    SaveAllEventGroups = 8
    DeleteEventGroup = 8
    SaveSingleEventGroup = 9
    SaveEventGroup = 9
    UpdateEventGroup = 9
    SaveAllCounters = 10
    Load = 10
    SaveSingleCounter = 11
    SaveCounter = 11
    DeleteCounter = 11
    SaveAllTimers = 12
    SaveSingleTimer = 13
    SaveTimer = 13
    DeleteTimer = 13
    RemoveOneTimer = 13
    SaveEverything = 14
    Save = 14
    Write = 14
    eSave = 14
End Enum

''' <summary>
''' LAST is 6, not 5, so "fifth" and "last" stay distinct. No member is 0, so a field of this type
''' that was never assigned holds a value with no name.
''' </summary>
Public Enum enumDAY_IS_TYPE As Integer
    FIRST = 1
    SECOND = 2
    THIRD = 3
    FOURTH = 4
    FIFTH = 5
    LAST = 6
End Enum

''' <summary>
''' Even is 0, so an unset field of this type reads as Even.
''' </summary>
Public Enum enumDAY_EvenOdd As Integer
    Even = 0
    Odd = 1
End Enum

' Sub-triggers of EvTrig_DEVICE_VALUE, numbered 1 to SubTriggerCount.
Public Enum TriggerAction As Integer
    ''' <summary>
    ''' Numbering starts at 1, so the default value 0 names no sub-trigger.
    ''' </summary>
    DEVICE_CHANGES_VAL_TZ = 1
    DEVICE_HAS_BEEN_FOR_1 = 2
    DEVICE_HAS_BEEN_FOR_2 = 3
    DEVICE_EQUALS_VAL_2 = 4
    DEVICE_NOT_EQUAL_VAL_2 = 5
    DEVICE_IS_GREATER_VAL_2 = 6
    DEVICE_IS_LESS_VAL_2 = 7
    DEVICE_VALUE_JUST_CHANGED = 8
    DEVICE_VALUE_JUST_SET = 9
    DEVICE_VALUE_JUST_SET_INCHANGE = 10
End Enum
