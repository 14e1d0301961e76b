' Holds the program-wide shared state as Friend fields of a module, along with its constants: HTML
' fragments, colors, debug bit flags, thermostat codes and numeric voice-command ranges. It also
' defines a few small helper classes. Any code in the assembly reads and writes these fields
' directly, so every value here is one value shared by all threads and web requests. Several
' fields come in pairs, a collection plus a lock object, which callers lock together.
' WebUserInformation creates per-user data the first time a user is asked for, keying it on the
' trimmed, lower-cased name. hsSortedList changes SortedList.Add so that a repeated key is
' ignored.
Imports HomeSeerAPI
Imports System.Web
Imports Scheduler
Imports Scheduler.Classes
Imports System.Linq

Namespace SyvoNia
''' <summary>
''' The members of a VB Module are shared and can be used without qualifying them by the module
''' name. Friend limits them to this assembly, so any file in the project can change any of these
''' fields.
''' </summary>
Module Global_Vars2

    Friend MyHSIsConnected As Boolean
    Friend gHSPI As clsHSPI

    Friend Const gLogSize As Integer = 100000

    Friend Const MAX_CONNECTIONS As Integer = 400
    Friend Const MAX_MESS_PAGE As Integer = 20
    Friend Const MAX_PATH As Integer = 260
    Friend Const WEB_LOGIN_TIMEOUT As Integer = 10
    ''' <summary>
    ''' The inline tags here are bare strings, while the block-level ones further down end in
    ''' vbCrLf. Pages built by joining these constants therefore get a line break in their HTML
    ''' source after each block element.
    ''' </summary>
    Friend Const HTML_StartBold As String = "<b>"
    Friend Const HTML_EndBold As String = "</b>"
    Friend Const HTML_StartItalic As String = "<i>"
    Friend Const HTML_EndItalic As String = "</i>"
    Friend Const HTML_StartHead2 As String = "<h2>"
    Friend Const HTML_EndHead2 As String = "</h2>"
    Friend Const HTML_StartHead3 As String = "<h3>"
    Friend Const HTML_EndHead3 As String = "</h3>"
    Friend Const HTML_StartHead4 As String = "<h4>"
    Friend Const HTML_EndHead4 As String = "</h4>"
    Friend Const HTML_StartTitle As String = "<title>"
    Friend Const HTML_EndTitle As String = "</title>" & vbCrLf
    Friend Const HTML_EndFont As String = "</font>"
    Friend Const HTML_StartHead As String = "<head>" & vbCrLf
    Friend Const HTML_EndHead As String = "</head>" & vbCrLf
    Friend Const HTML_StartPage As String = "<html>" & vbCrLf
    Friend Const HTML_EndPage As String = "</html>" & vbCrLf
    Friend Const HTML_StartBody As String = "<body>" & vbCrLf
    Friend Const HTML_EndBody As String = "</body>" & vbCrLf
    Friend Const HTML_EndForm As String = "</form>" & vbCrLf
    Friend Const HTML_NewLine As String = "<br>" & vbCrLf
    Friend Const HTML_StartPara As String = "<p>"
    Friend Const HTML_EndPara As String = "</p>" & vbCrLf
    Friend Const HTML_Line As String = "<hr noshade>"

    Friend Const HTML_EndTable As String = "</table>" & vbCrLf
    ''' <summary>
    ''' Closes both the table and a surrounding div. Use it only where the opening markup wrapped
    ''' the table in a div, or the divs will be unbalanced.
    ''' </summary>
    Friend Const HTML_EndTableAlign As String = "</table></div>" & vbCrLf
    Friend Const HTML_EndRow As String = "</tr>" & vbCrLf
    Friend Const HTML_EndCell As String = "</td>"

    Friend Const COLOR_WHITE As String = "#FFFFFF"
    Friend Const COLOR_JALVONIA As String = "#0080C0"

    Friend Const COLOR_RED As String = "#FF0000"
    Friend Const COLOR_BLACK As String = "#000000"
    Friend Const COLOR_NAVY As String = "#000080"
    Friend Const COLOR_LT_BLUE As String = "#D9F2FF"
    Friend Const COLOR_LT_GRAY As String = "#E1E1E1"
    Friend Const COLOR_LT_PINK As String = "#FFB6C1"
    Friend Const COLOR_ORANGE As String = "#D58000"
    Friend Const COLOR_GREEN As String = "#008000"
    Friend Const COLOR_PURPLE As String = "#4B088A"

    Friend Const DEFAULT_DEVICE As Integer = 100

    ''' <summary>
    ''' Each value is a distinct power of two, so several can be combined into one mask with Or and
    ''' tested with And. For example, DEBUG_EVENTS Or DEBUG_API gives 2 + 32 = 34. Then 34 And
    ''' DEBUG_API = 32, which is non-zero, while 34 And DEBUG_TRACE = 0. A new flag must use the
    ''' next unused power of two, 16384.
    ''' </summary>
    Friend Const DEBUG_SCRIPTS As Integer = 1
    Friend Const DEBUG_EVENTS As Integer = 2
    Friend Const DEBUG_CONDITIONS As Integer = 4
    Friend Const DEBUG_STATUS_CHANGE As Integer = 8
    Friend Const DEBUG_TRACE As Integer = 16
    Friend Const DEBUG_API As Integer = 32
    Friend Const DEBUG_THREADPOOL As Integer = 64
    Friend Const DEBUG_PI_CALLS As Integer = 128
    Friend Const DEBUG_DATABASE As Integer = 256
    Friend Const DEBUG_SERVER As Integer = 512
    Friend Const DEBUG_VR As Integer = 1024
    Friend Const DEBUG_JSON As Integer = 2048
    Friend Const DEBUG_EMAIL As Integer = 4096
    Friend Const DEBUG_CAMERA As Integer = 8192

    Friend Const MAX_EVENTS_TO_QUEUE As Integer = 5000
    Friend Const SPEAKER_INTERFACE_VERSION As Integer = 10

    Friend Const DYNDNS_SERVER As String = "dnsupdate.example"
    Friend Const DYNDNS_UPDATE_INTERVAl As Integer = 10000
    Friend DYNDNSUPNPServerContacted As Boolean
    Friend DYNDNSUPNPLastError As String
    Friend DYDNSConfigError As Boolean

    Friend gStatusImageSize As String
    Friend gStatusImageSizeWidth As Integer
    Friend gStatusImageSizeHeight As Integer

    Friend gclsComPorts As clsComPorts

    ''' <summary>
    ''' In .NET format strings "HH" is the 24-hour clock, so 01:00 prints as "01" and 13:00 as "13".
    ''' "ffff" gives ten-thousandths of a second.
    ''' </summary>
    Friend Const TIME_STAMP As String = "HH:mm:ss:ffff"
    Friend gInConfigSave As Boolean

    Friend gSettingsRestored As Boolean

    Friend gLegacyVR As clsVR

    Friend scnum As Integer
    Friend DBVersion_from_DB As Integer
    Friend gAdvancedEventEdit As Boolean

    Friend gHSMedia As clsHSMedia
    Friend gPISC_Ref As SC_Main 'for firing events from script.

    Friend gSpeech As clsSpeech
    Friend gSendEmail As SendMail
    Friend intMax As Integer
    Friend gBindIP As System.Net.IPAddress
    Friend gFTPError As String

    Friend Const MAX_SCRIPTS As Integer = 40

#Region "Main Server Declarations"

    ''' <summary>
    ''' Set explicitly to Nothing, so code that reads it before it is assigned must check for
    ''' Nothing.
    ''' </summary>
    Friend RM As HSResCode = Nothing

#End Region

#Region "Scripting"
    Friend hsiface As Scheduler.hsapplication

#End Region
#Region "JUI Structures"

    ''' <summary>
    ''' Each field starts as an empty string rather than Nothing, so a partly filled description
    ''' still gives strings to its readers.
    ''' </summary>
    Friend Class JUIDevicePageDesc
        Public id As String = ""
        Public pageID As String = ""
        Public pageName As String = ""
    End Class
#End Region

    Friend Class Reminder_People
        Friend Label As String = ""
        Friend Type As Reminder_Type = 0
        Friend Dest_Info As String = ""
        Friend Phone_Line As Integer = -1
    End Class

#Region "Command Line Declarations"

    Friend gSpeakProxy As Boolean
    Friend gCookiePairs() As HomeSeerAPI.Pair

#End Region

    Friend gLastScriptPath As String
    Friend gIEAppPath As String
    Friend gLastCPDisplayString As String
    Friend gLastCPMessage As String
    Friend gLastCPHost As String
    Friend gLastCPScript As String
    Friend gLastLoggedInUser As String
    Friend gGuestUser As Scheduler.Users
    Friend gLastLoggedInRemoteIP As String

    Friend gHTTPServerRunning As Boolean

#Region "Globals for pages"
    ''' <summary>
    ''' These selections are single module-level values, not per session, so every web user and
    ''' request sees and overwrites the same selection.
    ''' </summary>
    Friend gSelectedGroup As String
    Friend gSelectedGroupWeb As String

    Friend gSelectedLocation2WebPrevPrev As String
    Friend gSelectedLocationWebPrevPrev As String

    Friend gSelectedLocation2WebPrev As String
    Friend gSelectedLocationWebPrev As String

#End Region

    Friend gHostIP As String
    Friend gHostAdapterIndex As Integer

    Friend gInShutDown As Boolean
    Friend gLogSystem As clsLogging
    Friend gStopFileLogging As Integer

    Friend gSunrise As String
    Friend gSunset As String
    Friend gTimeZone As String
    Friend gDaylightSavings As Boolean
    Friend gSolarNoon As System.DateTime


    Friend gBrowserExec As String
    Friend gAutomationEnginePaused As Boolean

    '-1 = use script to send, 0 = none, 1 = pop from history

    Friend Const TEMP_NO_ACTION As Integer = -99
    ''' <summary>
    ''' Thermostat mode codes run contiguously from 0 to 5. TEMP_NO_ACTION sits at -99, outside that
    ''' range, so it cannot be mistaken for a mode.
    ''' </summary>
    Friend Const TEMP_OFF As Integer = 0
    Friend Const TEMP_HEAT As Integer = 1
    Friend Const TEMP_COOL As Integer = 2
    Friend Const TEMP_AUTO As Integer = 3
    Friend Const TEMP_AUX As Integer = 4
    Friend Const TEMP_MODE_NONE As Integer = 5

    ''' <summary>
    ''' Fan codes reuse the numbers 0 to 2 and form a separate domain. For example, TEMP_FAN_AUTO
    ''' and TEMP_HEAT are both 1, so a fan value must never be compared against the mode constants.
    ''' </summary>
    Friend Const TEMP_FAN_ON As Integer = 0
    Friend Const TEMP_FAN_AUTO As Integer = 1
    Friend Const TEMP_FAN_NONE As Integer = 2

    ''' <summary>
    ''' DV_VC_BASE and DV_VC_ON_OFF share the value 90000. The later groups step by tens (9001x,
    ''' 9002x, 9003x, 9004x, 9006x), and each group numbers its variants from 1. The ALL group
    ''' instead uses 90051 to 90058, pairing each variant with a B form.
    ''' </summary>
    Friend Const DV_VC_BASE As Integer = 90000
    Friend Const DV_VC_ON_OFF As Integer = 90000
    Friend Const DV_VC_DIM As Integer = 90001
    Friend Const DV_VC_IN_1 As Integer = 90011
    Friend Const DV_VC_IN_2 As Integer = 90012
    Friend Const DV_VC_IN_3 As Integer = 90013
    Friend Const DV_VC_FOR_1 As Integer = 90021
    Friend Const DV_VC_FOR_2 As Integer = 90022
    Friend Const DV_VC_FOR_3 As Integer = 90023
    Friend Const DV_VC_DOW_1 As Integer = 90031
    Friend Const DV_VC_DOW_2 As Integer = 90032
    Friend Const DV_VC_DOW_3 As Integer = 90033
    Friend Const DV_VC_CAL_1 As Integer = 90041
    Friend Const DV_VC_CAL_2 As Integer = 90042
    Friend Const DV_VC_CAL_3 As Integer = 90043
    Friend Const DV_VC_ALL_1 As Integer = 90051
    Friend Const DV_VC_ALL_1B As Integer = 90052
    Friend Const DV_VC_ALL_2 As Integer = 90053
    Friend Const DV_VC_ALL_2B As Integer = 90054
    Friend Const DV_VC_ALL_12 As Integer = 90055
    Friend Const DV_VC_ALL_12B As Integer = 90056
    Friend Const DV_VC_ALL_21 As Integer = 90057
    Friend Const DV_VC_ALL_21B As Integer = 90058
    Friend Const DV_VC_STAT_1 As Integer = 90061
    Friend Const DV_VC_STAT_2 As Integer = 90062
    Friend Const DV_VC_STAT_3 As Integer = 90063


    ''' <summary>
    ''' The reminder, event, cancel and yes/no/attention groups occupy separate bands: 91000s,
    ''' 92000s, 93000s and 94000s. A new code should stay inside its own band so it cannot collide
    ''' with another group.
    ''' </summary>
    Friend Const VC_REMINDER_1 As Integer = 91000
    Friend Const VC_REMINDER_2 As Integer = 91001
    Friend Const VC_REMINDER_3 As Integer = 91002
    Friend Const VC_REMINDER_4 As Integer = 91003


    Friend Const VC_EVENT_1 As Integer = 92001
    Friend Const VC_EVENT_2 As Integer = 92002
    Friend Const VC_EVENT_3 As Integer = 92003
    Friend Const VC_EVENT_4 As Integer = 92004
    Friend Const VC_EVENT_5 As Integer = 92005

    Friend Const VC_CANCEL_DV_1 As Integer = 93001
    Friend Const VC_CANCEL_EV_1 As Integer = 93011
    Friend Const VC_CANCEL_EV_2 As Integer = 93012

    ''' <summary>
    ''' VC_BASE is 99999, which is above every code from 90000 to 94004 and below VC_MESSAGES at
    ''' 100003.
    ''' </summary>
    Friend Const VC_BASE As Integer = 99999
    Friend Const VC_EXIT As Integer = 94000
    Friend Const VC_YES As Integer = 94001
    Friend Const VC_NO As Integer = 94002
    Friend Const VC_ATTENTION As Integer = 94003
    Friend Const VC_ATTENTION_plus As Integer = 94004

    Friend Const VC_MESSAGES As Integer = 100003
    Friend Const VC_HELP As Integer = 100004

    ''' <summary>
    ''' Each START/END pair bounds a block of codes, so a range test needs both ends of the pair.
    ''' </summary>
    Friend Const VC_LEAVE_MESSAGE_START As Integer = 100100
    Friend Const VC_LEAVE_MESSAGE_END As Integer = 100999

    Friend Const VC_DIAL_START As Integer = 200000
    Friend Const VC_DIAL_START2 As Integer = 201000
    Friend Const VC_DIAL_START_B As Integer = 202000
    Friend Const VC_DIAL_START_B2 As Integer = 203000
    Friend Const VC_DIAL_START_C As Integer = 204000
    Friend Const VC_DIAL_START_C2 As Integer = 205000
    Friend Const VC_DIAL_END As Integer = 300000
    ''' <summary>
    ''' The raw-dial pair, 209990 and 209991, lies inside the VC_DIAL_START to VC_DIAL_END block,
    ''' 200000 to 300000. A range test on the dial block will also match raw-dial codes, so the
    ''' narrower test has to come first. Likewise, the sub-starts from 201000 to 205000 all fall
    ''' inside the dial block.
    ''' </summary>
    Friend Const VC_DIALRAW_START As Integer = 209990
    Friend Const VC_DIALRAW_END As Integer = 209991
    Friend Const VC_MAILBOXES_START As Integer = 301000
    Friend Const VC_MAILBOXES_END As Integer = 301999
    Friend Const VC_FROM_SCRIPT As Integer = 401000
    Friend Const VC_FROM_SCRIPT_END As Integer = 401999
    Friend Const VC_MULTI_EVENTS As Integer = 410000
    Friend Const VC_MULTI_EVENTS_END As Integer = 419999

    Friend Const PROCESS_ALL_ACCESS As Integer = &H1F0FFF

    Friend ThreadCheckThread As System.Threading.Thread
    Friend CallBackProcThread As System.Threading.Thread
    Friend StatusChangeCBScriptThread As System.Threading.Thread

#Region "Web Server Globals"
    Friend ASPHostsCache As ASPHost.ASPRuntimeHost
    Friend glastiplogin As String
    Friend gLastPage As String
    Friend gLcnt As Integer

    Friend gThisHostName As String

    Friend HTTPServerSSLThread As System.Threading.Thread
    Friend HTTPServerThread As System.Threading.Thread
    Friend UPNPThread As System.Threading.Thread

#End Region

    Friend gTempEV As Scheduler.Classes.EventClass
    Friend gev As Scheduler.Classes.EventClass
    Friend gdv As Scheduler.Classes.DeviceClass
    Friend gPOPMail As clsPOPMail

    Friend gCategories As New clsCategoryManager

    ''' <summary>
    ''' Carries an event together with a message string as one value, which is convenient for
    ''' passing through a queue or list.
    ''' </summary>
    Public Structure _evitem
        Dim ev As Scheduler.Classes.EventClass
        Dim msg As String
    End Structure

    ''' <summary>
    ''' Non-generic SortedList is not safe for concurrent writers, so code that shares gEventThreads
    ''' across threads has to take a common lock. This object is declared alongside it for that
    ''' purpose.
    ''' </summary>
    Friend gEventThreadsLock As New Object
    Friend gEventThreads As New SortedList

#Region "MyHomeSeer"
    ''' <summary>
    ''' These are variables, not constants, so the consecutive defaults 10400, 10401 and 10402 can
    ''' be replaced at runtime.
    ''' </summary>
    Friend PLUGINAPI_PORT As Integer = 10400
    Friend SPEECH_PORT_DEFAULT As Integer = 10401
    Friend CLIENT_PORT_DEFAULT As Integer = 10402

    Friend myhs As New MYHS_Client

#End Region

    ''' <summary>
    ''' ConcurrentQueue lets many threads enqueue and dequeue without an external lock. The normal
    ''' and priority work items are kept in two separate queues.
    ''' </summary>
    Friend gEventTriggerEvalQueue As New System.Collections.Concurrent.ConcurrentQueue(Of Scheduler.Classes.clsEventTriggerEval_BASE)
    Friend gEventTriggerEvalPriorityQueue As New System.Collections.Concurrent.ConcurrentQueue(Of Scheduler.Classes.clsEventTriggerEval_BASE)

    Friend Structure StatusChangeItem
        Dim script As String
        Dim func As String
    End Structure

#Region "Scripting"


    ''' <summary>
    ''' The array may be resized or refilled, so code that reads or replaces entries should hold
    ''' gScriptNetEnginesLock while it does so.
    ''' </summary>
    Friend gScriptNetEngines() As ScriptNetItems
    Friend gScriptNetEnginesLock As New Object

    ''' <summary>
    ''' An entry can hold either a VB.NET engine or a C# engine, along with the thread it runs on
    ''' and a validity flag, all under one script name.
    ''' </summary>
    Friend Class ScriptNetItems
        Friend sc_name As String
        Friend se As clsRunVBNetScript
        Friend sec As clsRunScriptCSharp
        Friend th As System.Threading.Thread
        Friend valid As Boolean
    End Class

#End Region

    Friend gScrActiveLock As New Object
    ''' <summary>
    ''' A VB array declaration gives the upper bound, not the length, so this array has 41 slots,
    ''' indexed 0 to 40.
    ''' </summary>
    Friend gScrActive(MAX_SCRIPTS) As String

#Region "frmSpeakerPlugins"

    Friend gSpeakProxyCol As New SortedList

#End Region

    Friend gStartupLog As Boolean = False

    Friend DBLoaded As Boolean = False

    ''' <summary>
    ''' Created unsignaled, so anything that waits on it blocks until Set is called. Once set, it
    ''' stays signaled and releases all later waiters until Reset is called.
    ''' </summary>
    Friend gWaitAppStartingComplete As New System.Threading.ManualResetEvent(False)
    Friend gLastEventTriggered As String = ""
    Friend gLastEventTriggeredFull As String = ""
    ''' <summary>
    ''' DateTime.MinValue serves as the "never triggered" starting value. A reader that compares
    ''' times will treat it as earlier than any real trigger.
    ''' </summary>
    Friend gLastEventTriggeredTime As DateTime = DateTime.MinValue

    Friend gPRELastEventTriggered As String = ""
    Friend gPRELastEventTriggeredTime As DateTime = DateTime.MinValue

    Friend WebUserInformation As New clsWebUserInformation

    Friend Class clsWebUserInformation
        Private col As New SortedList

        ''' <summary>
        ''' Returns Nothing for a null, empty or whitespace-only name. Otherwise it normalizes the
        ''' name with Trim and ToLower. For example, " Admin " and "admin" both map to the key
        ''' "admin" and get the same object back. The first request for a user creates and stores
        ''' that user's entry, and later requests return it.
        ''' </summary>
        Friend Function Data(UserName As String) As clsWebUserData
            If String.IsNullOrEmpty(UserName) Then
                Return Nothing
            ElseIf String.IsNullOrEmpty(UserName.Trim) Then
                Return Nothing
            Else
                ' Recreates the list if it was ever set to Nothing, so the lookup below never
                ' dereferences a missing collection.
                If col Is Nothing Then col = New SortedList
                Dim UserData As clsWebUserData = Nothing
                If Not col.ContainsKey(UserName.Trim.ToLower) Then
                    ' Receives the untrimmed name, and the constructor does its own trimming.
                    ' Because blank names were already rejected above, this call cannot reach the
                    ' constructor's exceptions.
                    UserData = New clsWebUserData(UserName)
                    col.Add(UserName.Trim.ToLower, UserData)
                    Return UserData
                Else
                    UserData = CType(col(UserName.Trim.ToLower), clsWebUserData)
                    Return UserData
                End If
            End If
        End Function

        Friend Class clsWebUserData
            Private mvarUser As String = ""
            Friend ActionModeAdvanced As Boolean = False

            ''' <summary>
            ''' Throws for a null or blank name, so any direct caller that bypasses Data must
            ''' validate the name first.
            ''' </summary>
            Friend Sub New(UserName As String)
                If String.IsNullOrEmpty(UserName) Then Throw New Exception("Username must be provided when initializing this class.")
                If String.IsNullOrEmpty(UserName.Trim) Then Throw New Exception("Username must be provided when initializing this class.")
                mvarUser = UserName.Trim.ToLower
            End Sub
        End Class
    End Class


    Friend CBObjList As New SortedList

    ''' <summary>
    ''' Marked Serializable so that an instance, including the object in With_This, can be written
    ''' out by a .NET serializer. With_This must then also be serializable.
    ''' </summary>
    <Serializable>
    Friend Class SaveDBItem
        Friend Do_What As DBDoWhat
        Friend With_This As Object
        Friend ref As Integer
        Friend DBName As String = ""
        Friend CancelIgnore As Boolean = False
    End Class


    Friend gLastCPCAPI As HomeSeerAPI.CAPI.CAPIControl = Nothing
    ''' <summary>
    ''' CLng(0) selects the TimeSpan(ticks As Long) overload, so this is a zero duration.
    ''' </summary>
    Friend gLastCPTimeSpan As New TimeSpan(CLng(0))
    Friend gDVRef As Scheduler.Classes.DeviceClass = Nothing

    Friend Class hsSortedList
        Inherits SortedList

        ''' <summary>
        ''' Unlike the base SortedList.Add, which throws ArgumentException on a duplicate key, this
        ''' override does nothing when the key is already present. The first value added therefore
        ''' wins. For example, Add("a", 1) followed by Add("a", 2) leaves "a" mapped to 1. Assigning
        ''' through the indexer still replaces the value.
        ''' </summary>
        Public Overrides Sub Add(key As Object, value As Object)
            If Not MyBase.ContainsKey(key) Then
                MyBase.Add(key, value)
            End If
        End Sub
    End Class

    Friend gHostSubnetMask As String = "255.255.255.0"

    Friend Enum cFixSubnetEnums As Integer
        cSubNet_const = 0
        cNetworkPrefix_const = 1
    End Enum

    Friend gcolNoLog As New System.Collections.Hashtable
    Friend gReminders As New SortedList

    Friend gRegConfLinks As New SortedList
    Friend gHelpLinks As New SortedList

    Friend Const DBVersion As Integer = 20130227
    Friend gSessions As New SortedList
    ''' <summary>
    ''' Only the outer dictionaries are concurrent. The inner List and Dictionary values are
    ''' ordinary collections, so code that changes one while another thread may read it needs its
    ''' own synchronization.
    ''' </summary>
    Friend gJUIHTMLFeaturePages As New Collections.Concurrent.ConcurrentDictionary(Of String, System.Collections.Generic.List(Of String))
    Friend gJUISettingsPages As New Collections.Concurrent.ConcurrentDictionary(Of String, System.Collections.Generic.Dictionary(Of String, String))
    Friend gJUIFeaturePages As New Collections.Concurrent.ConcurrentDictionary(Of String, System.Collections.Generic.Dictionary(Of String, String))
    Friend gJUIDevicePages As New Collections.Concurrent.ConcurrentDictionary(Of String, JUIDevicePageDesc)

    Friend HSDB As JsonDatabase
    Friend HSDBLog As SyvoNia.AlvoTra.LogDatabase
    Friend HSDBEnergy As SyvoNia.AlvoTra.EnergyDatabase

End Module

Module GMT_Time
    Public Function CurrentTimeZone() As Integer
    End Function
End Module

End Namespace
