' Holds shared helpers and program-wide state. StringLogicalComparer orders strings "naturally":
' it walks both strings side by side, comparing letters without regard to case, other characters
' by code, and whole digit runs by numeric value through CompareNum and ScanNumEnd.
' WebDownloadFileWithProgress wraps one WebClient whose events update public busy, percent and
' done fields that callers poll after starting a download. Global_Vars is a module of settings
' fields with their starting defaults, together with a web hook list that WebHooksLoad and
' WebHookSave move to and from a JSON file.
Imports System.Data.SqlClient
Imports System.Data.OleDb
Imports System.IO
Imports System.Environment
Imports System.Reflection
Imports HomeSeerAPI
Imports Scheduler
Imports System.Net
Imports System.Web
Imports System.Security.Cryptography
Imports Newtonsoft.Json
Imports System.Dynamic
Imports CSScriptLibrary
Imports System.Runtime.Serialization.Formatters.Binary
Imports System.Data.SQLite
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Web.UI.HtmlControls
Imports System.Management
Imports System.Web.Script.Serialization
Imports System.Windows.Forms
Imports System.ComponentModel
Imports System.Data.Common
Imports System.Net.Security
Imports System.Drawing.Imaging
Imports HomeSeerUtil
Imports HomeSeerUtil.DashboardManager
Imports System.Security.Cryptography.X509Certificates
Imports System.Net.Mail
Imports HomeSeerUtil.NotificationManager
Imports HomeSeer.PluginSdk.Logging

Namespace SyvoNia


Partial Module Global_Utils
    Partial Public Class StringLogicalComparer

        ''' <summary>
        ''' Returns a negative value, zero or a positive value, like other comparers, so it can
        ''' drive a sort. Example: "file2" against "File10" matches "file" without regard to case,
        ''' then compares the digit runs 2 and 10 as numbers, so the result is -1.
        ''' </summary>
        Public Shared Function Compare(ByVal s1 As String, ByVal s2 As String) As Integer
            Dim thisMarker As Integer
            Dim thatMarker As Integer
            Dim result As Integer

            ' Nothing sorts before any string, including the empty string, and an empty string
            ' sorts before any non-empty one. This also keeps the index-0 reads below in range.
            If s1 Is Nothing AndAlso s2 Is Nothing Then
                Return 0
            ElseIf s1 Is Nothing Then
                Return -1
            ElseIf s2 Is Nothing Then
                Return 1
            ElseIf s1.Equals(String.Empty) AndAlso s2.Equals(String.Empty) Then
                Return 0
            ElseIf s1.Equals(String.Empty) Then
                Return -1
            ElseIf s2.Equals(String.Empty) Then
                Return 1
            End If

            ' The first character decides a coarse split: a string starting with punctuation or a
            ' space sorts before one starting with a letter or digit, so "_a" comes before "a"
            ' whatever follows.
            Dim thisLetter = Char.IsLetterOrDigit(s1, 0)
            Dim thatLetter = Char.IsLetterOrDigit(s2, 0)
            If thisLetter AndAlso Not thatLetter Then
                Return 1
            ElseIf Not thisLetter AndAlso thatLetter Then
                Return -1
            End If

            thisMarker = 0
            thatMarker = 0
            result = 0
            ' The two markers move separately because a digit run can have a different length in
            ' each string. The loop ends only through a Return.
            While True
                Dim thisDigit As Boolean = Char.IsDigit(s1, thisMarker)
                Dim thatDigit As Boolean = Char.IsDigit(s2, thatMarker)

                If Not thisDigit AndAlso Not thatDigit Then
                    Dim thisIsLetter As Boolean = Char.IsLetter(s1, thisMarker)
                    Dim thatIsLetter As Boolean = Char.IsLetter(s2, thatMarker)

                    ' Two letters compare without regard to case. Two characters that are neither
                    ' letters nor digits compare by character code. When only one side is a
                    ' letter, the non-letter sorts first.
                    If (thisIsLetter AndAlso thatIsLetter) OrElse (Not thisIsLetter AndAlso Not thatIsLetter) Then
                        If thisIsLetter AndAlso thatIsLetter Then
                            result = Char.ToLower(s1(thisMarker)).CompareTo(Char.ToLower(s2(thatMarker)))
                        Else
                            result = s1(thisMarker).CompareTo(s2(thatMarker))
                        End If
                        If result <> 0 Then Return result
                    Else
                        If Not thisIsLetter AndAlso thatIsLetter Then Return -1
                        If thisIsLetter AndAlso Not thatIsLetter Then Return 1
                    End If
                ElseIf thisDigit AndAlso thatDigit Then
                    ' CompareNum takes the markers ByRef and leaves each on the last digit of its
                    ' run, so the increments below step past the whole number.
                    result = CompareNum(s1, thisMarker, s2, thatMarker)
                    If result <> 0 Then Return result
                Else
                    ' A digit facing a non-digit sorts first, so "a1" comes before "ab".
                    If thisDigit Then Return -1
                    If thatDigit Then Return 1
                End If

                thisMarker += 1
                thatMarker += 1

                ' When one string runs out while everything so far is equal, the shorter one sorts
                ' first. Both running out together means the strings are equal.
                If thisMarker >= s1.Length AndAlso thatMarker >= s2.Length Then
                    Return 0
                End If
                If thisMarker >= s1.Length Then
                    Return -1
                End If
                If thatMarker >= s2.Length Then
                    Return 1
                End If
            End While
        End Function

        ' NumericChunk compares multi-digit numbers
        Private Shared Function CompareNum(ByVal s1 As String, ByRef i1 As Integer, ByVal s2 As String, ByRef i2 As Integer) As Integer
            ' Compares the digit runs that start at i1 and i2 by value, ignoring leading zeros. On
            ' return, i1 and i2 point at the last digit of each run.
            Dim nzStart1 As Integer = i1, nzStart2 As Integer = i2
            Dim [end1] As Integer = i1, end2 As Integer = i2

            ' Each scan gives the index just past its run (end) and the index of its first
            ' non-zero digit (nzStart). For "007x" starting at 0, nzStart is 2 and end is 3.
            ScanNumEnd(s1, i1, [end1], nzStart1)
            ScanNumEnd(s2, i2, end2, nzStart2)
            Dim start1 As Integer = i1
            i1 = [end1] - 1
            Dim start2 As Integer = i2
            i2 = end2 - 1

            ' These are counts of significant digits, so a shorter count means a smaller number: 9
            ' (one digit) sorts before 10 (two digits). A run of only zeros has a count of 0 and
            ' sorts before any non-zero run.
            Dim nz1 = [end1] - nzStart1
            Dim nz2 = end2 - nzStart2
            If nz1 < nz2 Then
                Return -1
            End If
            If nz1 > nz2 Then
                Return 1
            End If

            ' The counts are equal here, so j2 moves in step with j1 and stays inside the second
            ' run. The first differing digit decides the order.
            Dim j1 As Integer, j2 As Integer
            j1 = nzStart1
            j2 = nzStart2

            While j1 <= i1
                Dim [diff] = s1(j1).CompareTo(s2(j2))
                If [diff] <> 0 Then Return [diff]

                j1 += 1
                j2 += 1
            End While

            ' The values are equal, so the full run lengths, leading zeros included, break the
            ' tie. The longer run sorts first, which puts "007" before "07" and "07" before "7".
            Dim A As Integer = [end1] - start1
            Dim B As Integer = end2 - start2

            If A = B Then
                Return 0
            End If
            If A > B Then
                Return -1
            End If

            Return 1
        End Function

        ''' <summary>
        ''' Moves end forward over consecutive digits starting at start. While only zeros have been
        ''' seen, it also moves nzStart, so nzStart stops on the first non-zero digit, or equals end
        ''' if the run is all zeros. The caller makes sure s(start) is a digit.
        ''' </summary>
        Private Shared Sub ScanNumEnd(ByVal s As String, ByVal start As Integer, ByRef [end] As Integer, ByRef nzStart As Integer)
            nzStart = start
            [end] = start
            Dim countZeros As Boolean = True

            ' The length check at the bottom exits before end can index past the string, so a
            ' number at the very end of the text is handled.
            While Char.IsDigit(s, [end])
                If countZeros AndAlso s([end]).Equals("0"c) Then
                    nzStart += 1
                Else
                    countZeros = False
                End If
                [end] += 1

                If [end] >= s.Length Then
                    Exit While
                End If
            End While
        End Sub
    End Class
    ''' <summary>
    ''' Downloads one file in the background. Callers poll busy, percent and done from outside,
    ''' since the WebClient raises its events as the download moves forward.
    ''' </summary>
    Public Class WebDownloadFileWithProgress
        Dim WithEvents wc As Net.WebClient
        Public busy As Boolean = False
        Public percent As Integer
        Public done As Boolean
        ''' <summary>
        ''' Asks the WebClient to stop. The completed event still fires afterwards, which is what
        ''' clears busy and sets done.
        ''' </summary>
        Public Sub Cancel()
            wc.CancelAsync()
        End Sub
        ''' <summary>
        ''' Starts the download and returns at once. The file lands at filepath once
        ''' DownloadCompleted has run, and errors from starting the download go to the Catch below.
        ''' </summary>
        Public Sub DownloadData(ByVal url As String, ByVal user As String, ByVal pass As String, filepath As String)
            Try
                busy = True
                Dim downloadUri As Uri
                Dim bLogin As Boolean
                ' An empty user name means an anonymous request. Any other value sends a
                ' NetworkCredential with an empty domain.
                If user = "" Then
                    bLogin = False
                Else
                    bLogin = True
                End If
                If bLogin Then
                    wc.Credentials = New Net.NetworkCredential(user, pass, "")
                End If

                downloadUri = New Uri(url)
                ' Some servers reject requests that carry no User-Agent, so a browser-style value
                ' is sent.
                wc.Headers.Add(Net.HttpRequestHeader.UserAgent, "Mozilla/4.0 (compatible; MSIE 6.0; Windows NT 5.1)")
                wc.DownloadFileAsync(downloadUri, filepath)

            Catch ex As Exception
                ' A malformed URL, or a call made while another operation is still pending, lands
                ' here. The error is logged, busy is reset and done is set so pollers stop waiting.
                WriteMon(ELogType.Error, "HomeSeer", "Error downloading file: " & ex.Message)
                busy = False
                done = True
            End Try
        End Sub
        ''' <summary>
        ''' The handlers are wired once, here, so every download made through this instance reports
        ''' to the same fields.
        ''' </summary>
        Public Sub New()
            wc = New Net.WebClient

            AddHandler wc.DownloadFileCompleted, AddressOf DownloadCompleted
            AddHandler wc.DownloadProgressChanged, AddressOf DownloadProgress

        End Sub
        ''' <summary>
        ''' ProgressPercentage runs from 0 to 100. It is copied into percent for pollers and echoed
        ''' to the console.
        ''' </summary>
        Private Sub DownloadProgress(ByVal sender As Object, ByVal e As System.Net.DownloadProgressChangedEventArgs)

            ' Download progress changed 
            percent = e.ProgressPercentage
            Console.WriteLine("Download: " + percent.ToString())

        End Sub
        Private Sub DownloadCompleted(ByVal sender As Object, ByVal e As AsyncCompletedEventArgs)
            ' Download compete!
            Try
                ' The flags are set the same way whether the download finished, failed or was
                ' cancelled, since e.Error and e.Cancelled are not read. done means only that the
                ' operation has ended.
                busy = False
                done = True
            Catch ex As Exception
                WriteMon(ELogType.Error, "HomeSeer", "Error downloading file: " & ex.Message)
                busy = False

            End Try
        End Sub
    End Class
    ''' <summary>
    ''' Pairs a drive name with a space figure held as Int64, so values beyond the Integer range
    ''' fit.
    ''' </summary>
    Public Class DriveSpace
        Public drive As String
        Public space As Int64
    End Class
    Public Structure ImageDimensions
        Public Width As Integer
        Public Height As Integer
    End Structure
End Module

''' <summary>
''' A name and value pair, both defaulting to empty strings, set together through the constructor.
''' </summary>
Public Class dropPair
    Public name As String = ""
    Public value As String = ""
    Public Sub New(ByVal p_name As String, ByVal p_value As String)
        name = p_name
        value = p_value
    End Sub
End Class
''' <summary>
''' Describes one menu entry: the top-level group it belongs to, its display name, its link and an
''' index.
''' </summary>
Public Class UserMenu
    Public TopLevel As String
    Public Name As String
    Public Link As String
    Public index As Integer
End Class
''' <summary>
''' Program-wide settings stored as Friend fields. Fields with an initializer start at that default,
''' and the rest start at their type's default value (False, 0 or Nothing).
''' </summary>
<Obfuscation(Exclude:=True, ApplyToMembers:=True)>
Public Module Global_Vars
    Friend gUpdateCheckDelayMinutes As Integer
    Friend gDashboardsMenuFirst As Boolean
    Friend gLogDeviceStatusChanges As Boolean
    Friend gLogDeviceStatusSets As Boolean

    Friend NotificationsHidePromo As Boolean
    Friend NotificationsHideNews As Boolean
    Friend gDashboardManager As HomeSeerUtil.DashboardManager.DashboardManager
    Friend gNotificationManager As HomeSeerUtil.NotificationManager.NotificationManager

    Friend gEventlistDetail As Boolean
    Friend gWebServer As Web_Server
    Friend gIPAddress As String = ""
    Friend gIPSubnetMask As String = ""
    Friend gIPGateway As String = ""
    Friend gIPDNS As String = ""
    Friend gHSTouchTTSVoice As String
    Friend gAckLabsUsage As Boolean
    Friend gUpgradedTo42 As Boolean
    Friend gHideFeaturesBar As Boolean
    Friend gHideFeaturesWhenRootIsHidden As Boolean = True
    Friend gShowBetaPlugins As Boolean
    Friend gDisableWindowsUpdates As Boolean
    Friend gLinuxDiskSize As Int64

    ''' <summary>
    ''' Each day has its own bit, with Monday the highest at 64 and Sunday at 1, so several days can
    ''' be combined with Or. For example, Monday plus Friday is 64 + 4 = 68.
    ''' </summary>
    Enum BACK_DAYS As Integer
        BACKUP_DAY_MON = 64
        BACKUP_DAY_TUE = 32
        BACKUP_DAY_WED = 16
        BACKUP_DAY_THU = 8
        BACKUP_DAY_FRI = 4
        BACKUP_DAY_SAT = 2
        BACKUP_DAY_SUN = 1
    End Enum
    Friend gFirstTimeStartup As Boolean
    Friend gDetailedLog As Boolean
    ''' <summary>
    ''' Can hold a combination of BACK_DAYS bits rather than a single day.
    ''' </summary>
    Friend gAutoBackupDays As BACK_DAYS
    Friend gAutoBackupFolder As String = "default"
    Friend gAutoBackupMaxToKeep As Integer = 2
    Friend gAutoBackup As Boolean
    ''' <summary>
    ''' Starts as the time this module was first initialized.
    ''' </summary>
    Friend gAutoBackupStartTime As DateTime = DateTime.Now
    Friend gAutoCloudBackup As Boolean
    Friend gLogAutoUpdate As Boolean
    Friend gKeepRecordings As Boolean
    Friend gMaxDaysToKeepRecordings As Integer = 7
    Friend gUploadRecordings As Boolean
    Friend gDeviceViewFormat As DeviceViewFormatValues
    Friend gDisableFindService As Boolean
    Friend gEnableASCIIPort As Boolean
    Friend gAllowBrowserImageCaching As Boolean
    Friend WebUIEnergyPage As WebUIEnergyPageBuilder
    Friend WebUIJSONPage As Web_UI_JSON
    Friend WebUIBootstrapDefaultPage As Web_UI_BootstrapDefault
    Friend WebUIInterfacesPage As WebUIInterfaces
    Friend Web_UI_LinuxToolsPage As Web_UI_LinuxToolsPageBuilder
    Friend gWIFIDHCP As Boolean
    Friend gEthDHCP As Boolean
    Friend LogToConsole As Boolean
    Friend gLogSizeMB As Integer
    Friend gEnergySizeMB As Integer
    Friend gLogDaysToKeep As Integer
    Friend gUPNPDiscoverEnabled As Boolean
    Friend gGlobalTempScaleF As Boolean
    Friend LastWANIP As String
    Friend wanip As String = ""
    Friend gMaxDevicesForDisplay As Integer = 500
    Friend gUseOldWebUI As Boolean = False
    Friend gStartPluginsInBackground As Boolean = True
    Friend gEnableEventProcessing As Boolean = True
    Friend gEnableDeviceRefColumn As Boolean = False
    Friend gEnableDeviceStatusPage As Boolean = False
    Friend gEnableEnergy As Boolean = True
    Friend gNeedToLogIn As Boolean = False
    Friend gCheckForUpdates As Boolean = True
    Friend gIconSet As String = "contemporary"
    Friend gASCIIPort As Integer = 11000
    Friend sOEM As String = ""
    Friend sOEMProduct As String = "HS4"
    Friend gAllowJSONRequests As Boolean = True
    Friend gEnergyRatekwh As Double = 0.13
    Friend gDisplayRegistrationPage As Boolean = False
    Friend gMyHomeSeerEnabled As Boolean = True
    Friend gMyHSAutoCreateHSTouchUsers As Boolean = True
    Friend gLocationTimeZone As String = ""
    Friend gFirstTimeRun As Boolean
    Friend gLastRunVersion As String
    Friend groupPhysical As Boolean = True
    Friend gFlashSystem As Boolean = False
    Friend gNewEventDisabled As Boolean = False
    Friend gLastShutdownOK As Boolean = False
    Friend gConfigFilename As String
    Friend gSpeechPort As Integer
    Friend gHideDevices As Boolean
    Friend gWideScreen As Boolean
    Friend gStyleSheetFile As String = "style.css"
    Friend EnablePowerfail As Boolean
    Friend PowerfailHours As Integer
    Friend PowerfailDelay As Integer
    Friend PowerfailNoScripts As Boolean
    ''' <summary>
    ''' A time-only literal takes DateTime's earliest date, so this starts at DateTime.MinValue
    ''' until a save time is stored.
    ''' </summary>
    Friend gLastSaveConfigTime As DateTime = #12:00:00 AM#
    Friend gProgStartTime As DateTime

    Friend gWIFISSID As String = ""
    Friend gWIFISecurity As String = ""
    Friend gWIFIPhrase As String = ""
    Friend gWIFIIPAddress As String = ""
    Friend gWIFIIPSubnetMask As String = ""
    Friend gWIFIIPGateway As String = ""
    Friend gWIFIIPDNS As String = ""
    Friend gStartupScript As String = ""
    Friend gShutdownScript As String = ""

    Friend gDefaultSpeakerClients As String = ""
    Friend gSWWatchdogEnabled As Boolean
    Friend gIgnoreTimeoutSecs As Integer
    Friend gIgnoreTimeout As Integer
    Friend gCurrentVoice As String
    Friend gTTSDevice As String
    Friend gAlwaysListenForCommands As Integer
    Friend gSpeakCommands As Boolean
    Friend gVerifyAllCommands As Boolean
    Friend gVerifyDateTimeCommands As Boolean
    Friend gUseAtt As Boolean
    Friend gLogSpeech As Boolean
    Friend gWebTempCondRef As Integer
    Friend gWebPostOnly As Boolean
    Friend gWebAllowFileAccess As Integer
    Friend gWebPageTitle As String
    Friend gCustomPageFile1 As String
    Friend gCustomPageDesc1 As String
    Friend gCustomPageFile2 As String
    Friend gCustomPageDesc2 As String
    Friend gCustomPageFile3 As String
    Friend gCustomPageDesc3 As String
    Friend gCustomPageFile4 As String
    Friend gCustomPageDesc4 As String
    Friend gCustomPassword As Boolean
    Friend BODY_OnLoad As String
    Friend gColShowDeviceImage As Boolean
    Friend gColLastChange As Boolean
    Friend gColType As Boolean
    Friend gColCode As Boolean
    Friend gLocLabel As String
    Friend gLocLabel2 As String
    Friend gNoScriptTimeout As Boolean
    Friend gLaunchWebStartup As Boolean
    Friend gUseIEBrowser As Boolean
    Friend gWebPassword As String
    Friend gWebSvrPort As Integer
    Friend gWebSvrSSLPort As Integer
    Friend gWebSvrSSLEnabled As Boolean
    Friend gServerAddressBind As String
    Friend gWebVoiceEnabled As Boolean
    Friend gWebVoiceDisplayDevices As Boolean
    Friend gWebSvrLogErrorsEnabled As Boolean
    Friend gWebSvrLogLoginsEnabled As Boolean
    Friend gLogLocalLogins As Boolean
    Friend gInactivityLogin As Boolean
    Friend gCertPW As String
    Friend server_cert_file As String
    Friend gNoPW192 As Boolean
    Friend gWebSubnets As String
    Friend IPBlock_BlockTimeMinutes As Integer
    Friend IPBlock_Fail_IntervalSeconds As Integer
    Friend gSMTPUseSSL As Boolean
    Friend gSMTPUseTLS As Boolean
    Friend gEmailUseGmail As Boolean
    Friend gPOPCheckTime As Integer
    Friend gPOPCheckForMail As Boolean
    Friend gPOPUseSSL As Boolean
    Friend gAlwaysMinToTray As Boolean
    Friend gLogMemEnabled As Boolean
    Friend gLogOrderBottom As Boolean
    Friend gLogShortTime As Boolean

    Friend gLongitude As String
    Friend gLatitude As String

    Friend gLocationSelection As String
    Friend gStartSpeakerClient As Boolean
    Friend gPhoneEnabled As Boolean
    Friend gPageViews As Integer

    Friend bUseLocDrillDown As Boolean = True

    Friend screenpasscode As String = ""

    Friend IPBlock_Failures As Integer = 3
    Friend IPBlock_Enabled As Boolean = True

    Friend gTunnelServer As String = "Default"

    ''' <summary>
    ''' The Synchronized wrapper makes single calls from several threads run one at a time. Walking
    ''' through the list still needs a lock on its SyncRoot.
    ''' </summary>
    Friend UserMenus As SortedList = SortedList.Synchronized(New SortedList)

    Friend speakeruser As String = ""
    Friend speakerpass As String = ""
    Friend weatherapikey As String = ""
    Friend gDebugHSTouch As Boolean = False
    Friend gHSTouchEnabled As Boolean = True
    Friend gFoscamDiscover As Boolean = True

    Friend hres As String = ""
    Friend vres As String = ""
    Friend gFrameRate As Integer = 10
    Friend gSMTPServer As String = ""
    Friend gSMTPUserName As String = ""
    Friend gSMTPDomain As String = ""
    Friend gSMTPFrom As String = ""
    Friend gSMTPPassword As String = ""
    Friend gSMTPPortNumber As Integer = 25

    Friend gGmailUser As String = ""
    Friend gGmailPass As String = ""

    Friend gPOPServer As String = ""
    Friend gPOPUsername As String = ""
    Friend gPOPPassword As String = ""

    Friend gPOPPort As Integer = 110

    ''' <summary>
    ''' These response templates carry placeholders in braces, such as {phrase}, {device} and
    ''' {event}, which are filled in when the text is used.
    ''' </summary>
    Friend gDeviceVRInConfirm As String = "Do you want me to {phrase}"
    Friend gDeviceVRConfirm As String = "Please confirm {phrase}"
    Friend gEventInVRConfirm As String = "Please confirm {phrase}"
    Friend gEventVRConfirm As String = "Do you want me to {phrase}"
    Friend gEventInNameConfirm As String = "Please confirm {phrase}"
    Friend gEventNameConfirm As String = "Do you want me to {phrase}"
    Friend gRemindInVRConfirm As String = "Please confirm {phrase}"
    Friend gRemindVRConfirm As String = "Do you want me to {phrase}"
    Friend gRemoveDelayDeviceConfirm As String = "Do you want me to {phrase}"
    Friend gRemoveDelayEventConfirm As String = "Do you want me to {phrase}"
    Friend gRemoveDelayDeviceEx As String = "OK, removing delayed device action events for {device}"
    Friend gRemoveDelayEventEx As String = "OK, removing delayed action events for {event}"

    Friend gDeviceVRInEx As String = "OK"
    Friend gDeviceVREx As String = "OK"

    Friend gEventInVREx As String = "OK"
    Friend gEventVREx As String = "OK, running the event {event}"
    Friend gEventInNameEx As String = "OK, scheduling {event} to be run in the future."
    Friend gEventNameEx As String = "OK, running the event {event}"
    Friend gRemindEx As String = "OK, scheduling the reminder to"

    Friend gDialByMicrophone As Boolean = False
    Friend gLogEnabled As Boolean = True


    ''' <summary>
    ''' DeviceStatusValue is the only hook kind so far. It is stored as the integer 1 in the saved
    ''' JSON.
    ''' </summary>
    Public Enum WebHookType As Integer
        DeviceStatusValue = 1
    End Enum

    ''' <summary>
    ''' One registered hook: what kind of change it reacts to and the URL it targets.
    ''' </summary>
    Public Class WebHook
        Public HookType As WebHookType
        Public url As String = ""
    End Class

    ''' <summary>
    ''' Starts empty. WebHooksLoad replaces this list with a new object, so any code still holding
    ''' the old reference does not see the loaded entries.
    ''' </summary>
    Public WebHookList As New List(Of WebHook)

    ''' <summary>
    ''' Writes the whole list to Config\webhooks.json under gExePath, replacing the file's contents.
    ''' Failures are only written to the console, so the caller never learns that a save failed.
    ''' </summary>
    Public Sub WebHookSave()

        Try

            Dim fn As String = FixPath(gExePath & "\Config\webhooks.json")
            Dim json As String
            Dim jset As New JsonSerializerSettings

            ' With Auto, the serializer writes type names only for objects whose runtime type
            ' differs from the declared one. Loading uses the same setting so such entries come
            ' back as the same types.
            jset.TypeNameHandling = TypeNameHandling.Auto

            json = Newtonsoft.Json.JsonConvert.SerializeObject(WebHookList, jset)

            System.IO.File.WriteAllText(fn, json)

        Catch ex As Exception
            Console.WriteLine("error saving web hook data: " & ex.Message)
        End Try

    End Sub

    ''' <summary>
    ''' Loads the hooks saved by WebHookSave. If the file does not exist, the current list is kept.
    ''' If reading or parsing fails, the error goes to the console and the list also stays as it
    ''' was.
    ''' </summary>
    Public Sub WebHooksLoad()
        Try

            Dim fn As String = FixPath(gExePath & "\Config\webhooks.json")

            If IO.File.Exists(fn) Then

                Dim json As String
                Dim jset As New JsonSerializerSettings

                jset.TypeNameHandling = TypeNameHandling.Auto

                json = System.IO.File.ReadAllText(fn)
                ' Deserialization finishes before the assignment, so a parse error leaves the
                ' previous list untouched.
                WebHookList = Newtonsoft.Json.JsonConvert.DeserializeObject(Of List(Of WebHook))(json, jset)
            End If

        Catch ex As Exception
            Console.WriteLine("error loading web hook data: " & ex.Message)
        End Try


    End Sub


    Friend hs_legacy As Object = Nothing
    Friend hs_hs4 As Object = Nothing


End Module

End Namespace
