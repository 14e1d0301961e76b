' Trigger reports queued for the trigger evaluator (Trigger.TriggerEvalEnqueue), the queued event runs (EventItem)
' and the kinds of global variable (Scheduler.Classes).
Imports HomeSeerAPI

Namespace Scheduler.Classes

    ''' <summary>
    ''' What happened, when, and where from; EventTriggerEvalType picks the events ProcessEventTriggerEvalItem examines.
    ''' </summary>
    Public MustInherit Class clsEventTriggerEval_BASE
        Public EventTriggerEvalType As TRIGGER_TYPE
        Public TimeVal As Date = Now
        Public Host As String = ""
        Public Phone_Line As Integer
        Public Voice_CMD As String = ""

        Protected Sub New(t As TRIGGER_TYPE)
            EventTriggerEvalType = t
        End Sub
    End Class

    Public Class clsEventTriggerEval_TIME
        Inherits clsEventTriggerEval_BASE
        Public Sub New()
            MyBase.New(TRIGGER_TYPE.trigTIME)
        End Sub
    End Class

    Public Class clsEventTriggerEval_DATE_DAY
        Inherits clsEventTriggerEval_BASE
        Public Sub New()
            MyBase.New(TRIGGER_TYPE.trigDateDay)
        End Sub
    End Class

    Public Class clsEventTriggerEval_TIMER
        Inherits clsEventTriggerEval_BASE
        Public TimerName As String = ""
        Public Sub New()
            MyBase.New(TRIGGER_TYPE.trigTimer)
        End Sub
    End Class

    Public Class clsEventTriggerEval_COUNTER
        Inherits clsEventTriggerEval_BASE
        Public CounterName As String = ""
        Public Sub New()
            MyBase.New(TRIGGER_TYPE.trigCount)
        End Sub
    End Class

    Public Class clsEventTriggerEval_DEVICE
        Inherits clsEventTriggerEval_BASE
        Public dvRef As Integer
        Public Old_Value As Double
        Public New_Value As Double
        Public Old_String As String = ""
        Public New_String As String = ""
        Public Old_InvalidValue As Boolean
        Public New_InvalidValue As Boolean
        Public Sub New()
            MyBase.New(TRIGGER_TYPE.trigDevice)
        End Sub
    End Class

    Public Class clsEventTriggerEval_EMAIL
        Inherits clsEventTriggerEval_BASE
        Public mEntry As eMailEntry
        Public Sub New()
            MyBase.New(TRIGGER_TYPE.trigPOP_MAIL)
        End Sub
    End Class

    Public Class clsEventTriggerEval_MANUAL
        Inherits clsEventTriggerEval_BASE
        Public evRef As Integer
        Public Sub New()
            MyBase.New(TRIGGER_TYPE.trigMANUAL)
        End Sub
    End Class

    Public Class clsEventTriggerEval_PLUGIN
        Inherits clsEventTriggerEval_BASE
        Public PlugName As String = ""
        Public PlugTrigger As IPlugInAPI.strTrigActInfo
        Public Sub New()
            MyBase.New(TRIGGER_TYPE.trigPLUGIN)
        End Sub
    End Class

    Public Class clsEventTriggerEval_VOICEREC
        Inherits clsEventTriggerEval_BASE
        Public Enum enumFrom As Integer
            VR_Speach = 0
        End Enum
        Public Phrase As String = ""
        Public RecID As Integer
        Public VRFrom As enumFrom
        Public Sub New()
            MyBase.New(TRIGGER_TYPE.trigVoice_Recognized)
        End Sub
    End Class

    Public Class clsEventTriggerEval_NOTIFICATION
        Inherits clsEventTriggerEval_BASE
        Public NotificationType As Integer
        Public Sub New()
            MyBase.New(TRIGGER_TYPE.trigNotification)
        End Sub
    End Class

    ''' <summary>
    ''' One queued run of an event (EventEnqueue to ProcessEventItem).
    ''' </summary>
    Public Class EventItem
        Public evref As Integer
        Public t_time As Date
        Public host As String = ""
        Public voice_command As String = ""
        Public Phone_Line As Integer
        Public msg As String = ""
        Public force_retrigger As Boolean
        Public event_name As String = ""

        Public Sub New(evref As Integer, t_time As Date, host As String, voice_command As String, Phone_Line As Integer)
            Me.evref = evref
            Me.t_time = t_time
            Me.host = If(host, "")
            Me.voice_command = If(voice_command, "")
            Me.Phone_Line = Phone_Line
        End Sub
    End Class

    ''' <summary>
    ''' The types a global variable may hold (the page's type drop list posts the number).
    ''' </summary>
    Public Enum GlobalVariableTypes As Integer
        Invalid = 0
        System_Boolean = 1
        System_DateTime = 2
        System_Object = 3
        System_String = 4
        System_SByte = 5
        System_Byte = 6
        System_Short = 7
        System_UShort = 8
        System_Integer = 9
        System_UInteger = 10
        System_Long = 11
        System_ULong = 12
        System_Single = 13
        System_Double = 14
        System_Decimal = 15
    End Enum

    ''' <summary>
    ''' The gDebug bits the engine tests before writing event debug lines.
    ''' </summary>
    Public Enum DMess As Integer
        DebugEventsGen = Global.Scheduler.DebugFlags.DF_EVENTS
    End Enum

    Public Enum EventDebug As Integer
        fStatus_Changes = Global.Scheduler.DebugFlags.DF_STATUS_CHANGES
    End Enum

    ''' <summary>
    ''' A thread whose log lines are held back (gcolNoLog, keyed "K" and the thread id) and since when.
    ''' </summary>
    Public Class clsNoLog
        Public bNoLog As Boolean = True
        Public dteDate As Date = Now
    End Class

    ''' <summary>
    ''' Sub-types of the time (time_of_day) and recurring triggers (the others), as the events page tests them.
    ''' </summary>
    Public Enum time_type As Integer
        time_of_day = 1
        timer_repeat = 1
        periodic_time = 2
        date_time = 3
        timer_simple = 4
    End Enum

End Namespace
