' The server's globals that are declared nowhere else, the INI settings layer over the files in
' R/Config, and small core helpers (thread names, processes, hex, sizes).
Imports System.IO
Imports System.Globalization
Imports System.Threading
Imports Scheduler

Namespace SyvoNia

Partial Public Module Global_Vars
    Friend EXEVersion As String = ""
    ''' <summary>
    ''' The key pieces are hidden by the code (hex in CRYPTO_PW, plug-in key in s1..s9); their values
    ''' are absent here.
    ''' </summary>
    Friend CRYPTO_PW As String = ""
    Friend s1 As String = "", s2 As String = "", s3 As String = "", s4 As String = "", s5 As String = "", s6 As String = "", s7 As String = "", s8 As String = "", s9 As String = ""
    Friend regserver As String = ""
    Friend en_US As New CultureInfo("en-US")
    Friend HE2 As HSCompWebTable
    Friend gInHomeSeer As List(Of String)
    Friend gSettingsINI As CiniFile
    Friend RunStatus As Web_Server.run_status_values
    Friend TechAddress As Hashtable
    Friend TechAddress_Real As Hashtable
    Friend gUserListScriptAccess As Boolean = True
    Friend gSecurityMode As Boolean
    Friend gSecurityOffset As Integer
    Friend gStartWithCustom As Boolean
    Friend gTimeVarUS_EN As Boolean = True
    Friend gDateVarUS_EN As Boolean = True
    Friend bLocationFirst As Boolean
    Friend bUseLocation2 As Boolean
    Friend gPauseSystem As Boolean
    Friend gIsHomeTroller As Boolean
    Friend gParentChildFixEnable As Boolean
    Friend gTimeLastDeviceAdded As Date
    Friend gTimeLastDeviceRemoved As Date
    Friend GlobalSysVariables As SortedList
    Friend GlobalSysVariables_Sync As SortedList
    Friend gCurrentUserObj As Scheduler.Users
End Module

Partial Module Global_Vars2
    Friend HST_Server As VELBEVAN.HSTServer
    Friend PluginDebug As Boolean
End Module

Partial Friend Module Global_Lists
    ''' <summary>
    ''' The users by name (users.cfg).
    ''' </summary>
    Friend UserList As New SortedList
End Module

''' <summary>
''' The log page's filter and paging, shared by the log store (clsLogging) and the log page.
''' </summary>
Public Module Web_UI_Log_Globals
    Public Log_Date_Start As Date = Date.MinValue
    Public Log_Date_End As Date = Date.MaxValue
    Public Log_Time_Start_HR As Integer
    Public Log_Time_Start_MN As Integer
    Public Log_Time_End_HR As Integer = 23
    Public Log_Time_End_MN As Integer = 59
    Public Log_Priority As Integer
    Public Log_Show_NoPri As Boolean = True
    Public Log_Type As String = ""
    Public Log_From As String = ""
    Public Log_ErrorCode As Integer
    Public Log_ErrorCode_ShowAll As Boolean
    Public Log_Entry_Text As String = ""
    Public Log_Entry_Regex As Boolean
    Public Log_Show_From As Boolean = True
    Public Log_Hide_FE As Boolean
    Public Log_Page_Index As Integer
    Public Log_Page_Filtered_Start_Index As Integer
    Public Log_Page_Filtered_Last_Index As Integer
    Public Log_Page_Start_Col As New SortedList
    Public GetLogHTML_LastID As Long
    Public Log_Page_Previous_Page_Start_Index As Integer
    Public Log_Auto_Update As Boolean
    Public Log_Filter_SLider_Is_Open As Boolean
End Module

''' <summary>
''' The web server's table of compiled pages, made once at the start.
''' </summary>
Public Class HSCompWebTable
    Inherits Hashtable
End Class

Partial Module Global_Utils

#Region "INI settings"

    ''' <summary>
    ''' A file name without a folder is taken from R/Config; "" is settings.ini.
    ''' </summary>
    Private Function IniPath(ByVal FileName As String) As String
        If String.IsNullOrEmpty(FileName) OrElse FileName.Trim = "" Then FileName = "settings.ini"
        If FileName.Contains("\") OrElse FileName.Contains("/") Then Return FileName
        Return gExePath & "\Config\" & FileName
    End Function

    ''' <summary>
    ''' The value of key in section of settings.ini, or sDefault when it is not there (the
    ''' application name is not used: the settings live in one file).
    ''' </summary>
    Public Function GetConfigSetting(ByVal sApp As String, ByVal sSection As String, ByVal sKey As String, Optional ByVal sDefault As String = "") As String
        Return GetSettingWithFile(sApp, sSection, sKey, sDefault, "")
    End Function

    ''' <summary>
    ''' Writes the key; RaiseChangeEvent also tells the plug-ins of the setup change.
    ''' </summary>
    Public Sub SaveConfigSetting(ByVal sApp As String, ByVal sSection As String, ByVal sKey As String, ByVal sValue As String, Optional ByVal RaiseChangeEvent As Boolean = False, Optional ByVal FileName As String = "")
        SaveSettingWithFile(sApp, sSection, sKey, sValue, FileName)
        If RaiseChangeEvent Then SetSetupChangeEvent(sSection, sKey, sValue)
    End Sub

    Public Function GetSettingWithFile(ByVal sApp As String, ByVal sSection As String, ByVal sKey As String, ByVal sDefault As String, ByVal FileName As String) As String
        Dim ini As New CiniFile
        ini.INIFile = IniPath(FileName)
        Dim sValue As String = Nothing
        If ini.TryGetValue(sSection, sKey, sValue) Then Return sValue
        Return sDefault
    End Function

    Public Sub SaveSettingWithFile(ByVal sSection As String, ByVal sKey As String, ByVal sValue As String, ByVal FileName As String)
        SaveSettingWithFile("", sSection, sKey, sValue, FileName)
    End Sub

    Public Sub SaveSettingWithFile(ByVal sApp As String, ByVal sSection As String, ByVal sKey As String, ByVal sValue As String, ByVal FileName As String)
        Dim ini As New CiniFile
        ini.INIFile = IniPath(FileName)
        ini.WriteFile(sSection, sKey, sValue)
    End Sub

    ''' <summary>
    ''' Removes the key from the section (of settings.ini unless a file is named).
    ''' </summary>
    Public Sub DeleteSettingWithFile(ByVal sSection As String, ByVal sKey As String, Optional ByVal FileName As String = "")
        Dim ini As New CiniFile
        ini.INIFile = IniPath(FileName)
        ini.DeleteKey(sSection, sKey)
    End Sub

#End Region

    ''' <summary>
    ''' The date and time as it goes into thread names.
    ''' </summary>
    Public Function ThreadDate() As String
        Return Now.ToString("yyyyMMdd-HHmmss.fff", CultureInfo.InvariantCulture)
    End Function

    ''' <summary>
    ''' True when a process runs the program (its file name, with or without ".exe").
    ''' </summary>
    Public Function IsEXERunning(ByVal sExe As String) As Boolean
        If StringIsNullOrEmpty(sExe) Then Return False
        Dim sName As String = LinuxProcess.BareName(sExe)
        For Each p As LinuxProcess In LinuxProcess.GetProcesses
            If p.Id <> Process.GetCurrentProcess.Id AndAlso String.Equals(LinuxProcess.BareName(p.ProcessName), sName, StringComparison.OrdinalIgnoreCase) Then Return True
        Next
        Return False
    End Function

    Public Function FileExists(ByVal sFile As String) As Boolean
        Return Not StringIsNullOrEmpty(sFile) AndAlso File.Exists(FixPath(sFile))
    End Function

    Public Function HexToDec(ByVal sHex As String) As Integer
        Return Convert.ToInt32(sHex.Trim, 16)
    End Function

    ''' <summary>
    ''' 1536 gives "1.5 K", 3 * 1024 ^ 2 gives "3 M".
    ''' </summary>
    Public Function MakeKMG(ByVal lBytes As Long) As String
        Dim units() As String = {"", "K", "M", "G", "T"}
        Dim d As Double = lBytes
        Dim i As Integer = 0
        Do While d >= 1024 AndAlso i < units.Length - 1
            d /= 1024
            i += 1
        Loop
        Return Math.Round(d, 1).ToString(CultureInfo.InvariantCulture) & " " & units(i)
    End Function

    Public Function IPV4AppearsValid(ByVal sIP As String) As Boolean
        Dim ip As Net.IPAddress = Nothing
        If StringIsNullOrEmpty(sIP) OrElse sIP.Split("."c).Length <> 4 Then Return False
        Return Net.IPAddress.TryParse(sIP, ip) AndAlso ip.AddressFamily = Net.Sockets.AddressFamily.InterNetwork
    End Function

    Public Sub WriteErrorLog(ByVal sMsg As String)
        WriteMon("Error", sMsg)
    End Sub

    ''' <summary>
    ''' The seconds (0..gSecurityOffset minutes) that a security-mode event is moved by.
    ''' </summary>
    Public Function GenerateSecurityOffset() As Integer
        Static rnd As New Random
        SyncLock rnd
            Return rnd.Next(0, Math.Max(gSecurityOffset, 0) * 60 + 1)
        End SyncLock
    End Function

    ''' <summary>
    ''' Reads back what SerializeObject wrote; False (and ObjOut unchanged) when it can't.
    ''' </summary>
    Public Function DeSerializeObject(ByRef bteIn() As Byte, ByRef ObjOut As Object) As Boolean
        If bteIn Is Nothing OrElse bteIn.Length = 0 Then Return False
        Try
            Using ms As New MemoryStream(bteIn)
                ObjOut = New Runtime.Serialization.Formatters.Binary.BinaryFormatter().Deserialize(ms)
            End Using
            Return True
        Catch ex As Exception
            WriteMon("Error", "Deserializing object: " & ex.Message)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' A device of a plug-in (an interface) rather than a virtual one.
    ''' </summary>
    Public Function DeviceIsIO(ByVal dv As Classes.DeviceClass) As Boolean
        If dv Is Nothing Then Return False
        Return Not StringIsNullOrEmpty(dv.HSInterface)
    End Function

    ''' <summary>
    ''' The value of a global variable (CreateVar_Real), Nothing when there is none.
    ''' </summary>
    Public Function GetVar_Real(ByVal Name As String) As Object
        If StringIsNullOrEmpty(Name) OrElse GlobalSysVariables Is Nothing Then Return Nothing
        Return GlobalSysVariables(Name.Trim.ToLower)
    End Function

    ''' <summary>
    ''' Sets an existing global variable; "" on success, else the reason.
    ''' </summary>
    Public Function SaveVar_Real(ByVal Name As String, ByVal obj As Object) As String
        If StringIsNullOrEmpty(Name) Then Return "Empty Name Provided"
        If GlobalSysVariables Is Nothing OrElse Not GlobalSysVariables.ContainsKey(Name.Trim.ToLower) Then Return "Global variable (" & Name & ") does not exist."
        SyncLock GlobalSysVariables.SyncRoot
            GlobalSysVariables(Name.Trim.ToLower) = obj
        End SyncLock
        Return ""
    End Function

    ''' <summary>
    ''' Hands a log entry to the plug-ins and scripts that asked for log events.
    ''' </summary>
    Public Sub SetLogEvent(ByVal dt As Date, ByVal mtype As String, ByVal msg As String, ByVal color As String, ByVal Pri As Integer, ByVal sFrom As String, ByVal ErrorCode As Integer)
        Dim oParms(7) As Object
        Try
            oParms(0) = CInt(HomeSeerAPI.Enums.HSEvent.LOG)
            oParms(1) = dt
            oParms(2) = mtype
            oParms(3) = msg
            oParms(4) = color
            oParms(5) = Pri
            oParms(6) = sFrom
            oParms(7) = ErrorCode
            If hsiface Is Nothing Then Exit Sub
            hsiface.SendEventCallBack(HomeSeerAPI.Enums.HSEvent.LOG, oParms)
        Catch ex As Exception
            Console.WriteLine("In SetLogEvent: " & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' The date rounded to the interval (second, minute, hour or day): to the nearest one, or up with
    ''' bRoundUp.
    ''' </summary>
    Public Function DateTimeRound(ByVal dt As Date, ByVal Interval As DateInterval, Optional ByVal bRoundUp As Boolean = False) As Date
        Dim ticks As Long
        Select Case Interval
            Case DateInterval.Second : ticks = TimeSpan.TicksPerSecond
            Case DateInterval.Minute : ticks = TimeSpan.TicksPerMinute
            Case DateInterval.Hour : ticks = TimeSpan.TicksPerHour
            Case Else : ticks = TimeSpan.TicksPerDay
        End Select
        Dim r As Long = dt.Ticks Mod ticks
        If r = 0 Then Return dt
        If bRoundUp OrElse r * 2 >= ticks Then Return New Date(dt.Ticks - r + ticks, dt.Kind)
        Return New Date(dt.Ticks - r, dt.Kind)
    End Function


    ''' <summary>
    ''' The text encoding of raw web data (Windows-1252).
    ''' </summary>
    Friend ReadOnly Property WebEncoding As Text.Encoding
        Get
            Return Text.Encoding.GetEncoding(1252)
        End Get
    End Property

    ''' <summary>
    ''' Adds where a search found its text (e.g. "Name, ") to the result.
    ''' </summary>
    Public Sub SearchWhereFrom(ByVal SRRec As SearchResult, ByVal sWhere As String)
        If SRRec Is Nothing Then Exit Sub
        SRRec.WhereFrom &= sWhere
    End Sub

    ''' <summary>
    ''' The page at http://host:port/page (host may carry its own scheme), without its HTML tags when
    ''' asked; the error text when the request fails.
    ''' </summary>
    Public Function GetURLReal(ByVal host_str As String, ByVal page As String, ByVal strip_tags As Boolean, ByVal port As Integer, ByVal UTF8 As Boolean) As String
        Try
            Dim sHost As String = If(host_str, "").Trim
            If Not sHost.Contains("://") Then sHost = "http://" & sHost
            Dim ub As New UriBuilder(sHost)
            If port > 0 Then ub.Port = port
            If Not StringIsNullOrEmpty(page) Then ub.Path = If(page.StartsWith("/"), page, "/" & page).Split("?"c)(0)
            If Not StringIsNullOrEmpty(page) AndAlso page.Contains("?") Then ub.Query = page.Substring(page.IndexOf("?"c) + 1)
            Using wc As New Net.WebClient
                wc.Encoding = If(UTF8, Text.Encoding.UTF8, WebEncoding)
                Dim sPage As String = wc.DownloadString(ub.Uri)
                If strip_tags Then sPage = stripHTMLutil(sPage)
                Return sPage
            End Using
        Catch ex As Exception
            Return "ERROR: " & ex.Message
        End Try
    End Function

    Public Function CheckLogError(ByVal sLogType As String) As Boolean
        Return sLogType IsNot Nothing AndAlso sLogType.ToLower.Contains("error")
    End Function

    Public Function CheckLogWarning(ByVal sLogType As String) As Boolean
        Return sLogType IsNot Nothing AndAlso sLogType.ToLower.Contains("warning")
    End Function


    ''' <summary>
    ''' The devices (only dvOnly when given) whose name, locations, address or note hold the text,
    ''' keyed by location, name and reference, each with where the text was found.
    ''' </summary>
    Public Function SearchDevices(ByVal LookFor As String, Optional ByVal CaseSensitive As Boolean = False, Optional ByVal RegExpression As Boolean = False, Optional ByVal dvOnly As Classes.DeviceClass = Nothing) As SortedList
        Dim slFound As New SortedList
        If StringIsNullOrEmpty(LookFor) Then Return slFound
        Dim devices As New List(Of Classes.DeviceClass)
        If dvOnly IsNot Nothing Then
            devices.Add(dvOnly)
        Else
            SyncLock DeviceListSL.SyncRoot
                For Each dv As Classes.DeviceClass In DeviceListSL.Values
                    devices.Add(dv)
                Next
            End SyncLock
        End If
        For Each dv As Classes.DeviceClass In devices
            Dim SRRec As New SearchResult
            If SearchUtil(LookFor, dv.HSName, CaseSensitive, RegExpression) Then SearchWhereFrom(SRRec, "Name, ")
            If SearchUtil(LookFor, dv.HSLocation, CaseSensitive, RegExpression) Then SearchWhereFrom(SRRec, "Location, ")
            If SearchUtil(LookFor, dv.HSLocation2, CaseSensitive, RegExpression) Then SearchWhereFrom(SRRec, "Location2, ")
            If SearchUtil(LookFor, dv.HSAddress, CaseSensitive, RegExpression) Then SearchWhereFrom(SRRec, "Address, ")
            If SearchUtil(LookFor, dv.HSUserNote, CaseSensitive, RegExpression) Then SearchWhereFrom(SRRec, "Note, ")
            If SRRec.WhereFrom = "" Then Continue For
            SRRec.WhereFrom = SRRec.WhereFrom.Substring(0, SRRec.WhereFrom.Length - 2)
            SRRec.dv = dv
            slFound(dv.HSLocation2 & "_" & dv.HSLocation & "_" & dv.HSName & "_" & dv.HSRef.ToString) = SRRec
        Next
        Return slFound
    End Function


    Public Function DeviceExists(ByVal dvRef As Integer) As Boolean
        Return GetDeviceByRef(dvRef) IsNot Nothing
    End Function

    ''' <summary>
    ''' The date with "*" for its day, month or year where the wildcards say any (parts in the order of
    ''' the short date pattern); DateStringReplaceWildcards reads it back.
    ''' </summary>
    Public Function DateStringReplaceWithWildcards(ByVal sDate As String, ByVal wc As DateWildcards) As String
        If StringIsNullOrEmpty(sDate) OrElse wc Is Nothing Then Return sDate
        Dim sep As String = CultureInfo.CurrentCulture.DateTimeFormat.DateSeparator
        Dim order() As String = CultureInfo.CurrentCulture.DateTimeFormat.ShortDatePattern.Split(sep.ToCharArray, StringSplitOptions.RemoveEmptyEntries)
        Dim parts() As String = sDate.Split(sep.ToCharArray)
        For i As Integer = 0 To Math.Min(parts.Length, order.Length) - 1
            Select Case order(i).Trim.ToLower()(0)
                Case "d"c : If wc.AnyDay Then parts(i) = "*"
                Case "m"c : If wc.AnyMonth Then parts(i) = "*"
                Case "y"c : If wc.AnyYear Then parts(i) = "*"
            End Select
        Next
        Return String.Join(sep, parts)
    End Function

#Region "Device change events"

    ''' <summary>
    ''' Tells the plug-ins and scripts that asked for value changes.
    ''' </summary>
    Public Sub SetValueChange(ByVal dv As Classes.DeviceClass, ByVal NewValue As Double, ByVal OldValue As Double)
        SendDeviceEvent(HomeSeerAPI.Enums.HSEvent.VALUE_CHANGE, {DeviceAddress(dv), NewValue, OldValue, dv.HSRef})
    End Sub

    ''' <summary>
    ''' A set that left value and string as they were: the API has no event kind a plug-in or script
    ''' can ask for it by (HSEvent), so nobody is told.
    ''' </summary>
    Public Sub SetValueSet(ByVal dv As Classes.DeviceClass, ByVal NewValue As Double, ByVal OldValue As Double)
    End Sub

    ''' <summary>
    ''' The ref is element 4, as for a value change (element 3 stays empty).
    ''' </summary>
    Public Sub SetStringChangeEvent(ByVal dv As Classes.DeviceClass, ByVal NewString As String)
        SendDeviceEvent(HomeSeerAPI.Enums.HSEvent.STRING_CHANGE, {DeviceAddress(dv), NewString, Nothing, dv.HSRef})
    End Sub

    ''' <summary>
    ''' Runs the status-change scripts (they are called back on DEVICE_STATUS_CHANGE).
    ''' </summary>
    Public Sub SetValueStringChangeRunScript(ByVal dv As Classes.DeviceClass, ByVal NewValue As Double, ByVal OldValue As Double)
        SendDeviceEvent(HomeSeerAPI.Enums.HSEvent.DEVICE_STATUS_CHANGE, {DeviceAddress(dv), NewValue, OldValue, dv.HSRef})
    End Sub

    Private Sub SendDeviceEvent(ByVal evType As HomeSeerAPI.Enums.HSEvent, ByVal Parms() As Object)
        Dim oParms(Parms.Length) As Object
        Try
            oParms(0) = CInt(evType)
            Array.Copy(Parms, 0, oParms, 1, Parms.Length)
            If hsiface Is Nothing Then Exit Sub
            hsiface.SendEventCallBack(evType, oParms)
        Catch ex As Exception
            If gInShutDown = False Then WriteMon("Error", "In SendDeviceEvent: " & ex.Message, "", 0, "", 0, False, 0, 0)
        End Try
    End Sub

#End Region

End Module

''' <summary>
''' An INI file: [section] lines and key=value lines; names are matched without regard to case.
''' </summary>
Public Class CiniFile
    Private Shared ReadOnly FileLock As New Object
    Private mFile As String = ""

    Public Property INIFile As String
        Get
            Return mFile
        End Get
        Set(value As String)
            mFile = FixPath(value)
        End Set
    End Property

    Private Function ReadLines() As List(Of String)
        If Not File.Exists(mFile) Then Return New List(Of String)
        Return New List(Of String)(File.ReadAllLines(mFile))
    End Function

    ''' <summary>
    ''' The line index of [section], or -1.
    ''' </summary>
    Private Shared Function FindSection(ByVal lines As List(Of String), ByVal section As String) As Integer
        For i As Integer = 0 To lines.Count - 1
            Dim l As String = lines(i).Trim
            If l.StartsWith("[") AndAlso l.EndsWith("]") AndAlso String.Equals(l.Substring(1, l.Length - 2).Trim, section.Trim, StringComparison.OrdinalIgnoreCase) Then Return i
        Next
        Return -1
    End Function

    Private Shared Function IsSectionLine(ByVal l As String) As Boolean
        l = l.Trim
        Return l.StartsWith("[") AndAlso l.EndsWith("]")
    End Function

    ''' <summary>
    ''' The index of the key's line in the section starting at iSection, or -1.
    ''' </summary>
    Private Shared Function FindKey(ByVal lines As List(Of String), ByVal iSection As Integer, ByVal key As String) As Integer
        For i As Integer = iSection + 1 To lines.Count - 1
            If IsSectionLine(lines(i)) Then Exit For
            Dim p As Integer = lines(i).IndexOf("="c)
            If p > 0 AndAlso String.Equals(lines(i).Substring(0, p).Trim, key.Trim, StringComparison.OrdinalIgnoreCase) Then Return i
        Next
        Return -1
    End Function

    Public Function TryGetValue(ByVal section As String, ByVal key As String, ByRef value As String) As Boolean
        SyncLock FileLock
            Dim lines As List(Of String) = ReadLines()
            Dim iSec As Integer = FindSection(lines, section)
            If iSec < 0 Then Return False
            Dim iKey As Integer = FindKey(lines, iSec, key)
            If iKey < 0 Then Return False
            value = lines(iKey).Substring(lines(iKey).IndexOf("="c) + 1)
            Return True
        End SyncLock
    End Function

    ''' <summary>
    ''' The value, or "" when the key is not there.
    ''' </summary>
    Public Function GetFile(ByVal section As String, ByVal key As String) As String
        Dim value As String = ""
        If TryGetValue(section, key, value) Then Return value
        Return ""
    End Function

    Public Sub WriteFile(ByVal section As String, ByVal key As String, ByVal value As String)
        SyncLock FileLock
            Dim lines As List(Of String) = ReadLines()
            Dim iSec As Integer = FindSection(lines, section)
            Dim sLine As String = key & "=" & If(value, "")
            If iSec < 0 Then
                lines.Add("[" & section & "]")
                lines.Add(sLine)
            Else
                Dim iKey As Integer = FindKey(lines, iSec, key)
                If iKey >= 0 Then
                    lines(iKey) = sLine
                Else
                    ' after the section's last key line, before any blank lines
                    Dim iIns As Integer = iSec + 1
                    For i As Integer = iSec + 1 To lines.Count - 1
                        If IsSectionLine(lines(i)) Then Exit For
                        If lines(i).Trim <> "" Then iIns = i + 1
                    Next
                    lines.Insert(iIns, sLine)
                End If
            End If
            Dim sDir As String = Path.GetDirectoryName(mFile)
            If sDir <> "" AndAlso Not Directory.Exists(sDir) Then Directory.CreateDirectory(sDir)
            File.WriteAllLines(mFile, lines)
        End SyncLock
    End Sub

    Public Sub DeleteKey(ByVal section As String, ByVal key As String)
        SyncLock FileLock
            Dim lines As List(Of String) = ReadLines()
            Dim iSec As Integer = FindSection(lines, section)
            If iSec < 0 Then Exit Sub
            Dim iKey As Integer = FindKey(lines, iSec, key)
            If iKey < 0 Then Exit Sub
            lines.RemoveAt(iKey)
            File.WriteAllLines(mFile, lines)
        End SyncLock
    End Sub

    ''' <summary>
    ''' The section's "key=value" lines.
    ''' </summary>
    Public Function GetSection(ByVal section As String) As String()
        Dim res As New List(Of String)
        SyncLock FileLock
            Dim lines As List(Of String) = ReadLines()
            Dim iSec As Integer = FindSection(lines, section)
            If iSec < 0 Then Return res.ToArray
            For i As Integer = iSec + 1 To lines.Count - 1
                If IsSectionLine(lines(i)) Then Exit For
                If lines(i).IndexOf("="c) > 0 Then res.Add(lines(i).Trim)
            Next
        End SyncLock
        Return res.ToArray
    End Function

    Public Function GetSectionDict(ByVal section As String) As Dictionary(Of String, String)
        Dim d As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
        For Each l As String In GetSection(section)
            Dim p As Integer = l.IndexOf("="c)
            d(l.Substring(0, p).Trim) = l.Substring(p + 1)
        Next
        Return d
    End Function

    ''' <summary>
    ''' Removes the section's keys; the [section] line stays.
    ''' </summary>
    Public Sub ClearSection(ByVal section As String)
        SyncLock FileLock
            Dim lines As List(Of String) = ReadLines()
            Dim iSec As Integer = FindSection(lines, section)
            If iSec < 0 Then Exit Sub
            Do While iSec + 1 < lines.Count AndAlso Not IsSectionLine(lines(iSec + 1))
                lines.RemoveAt(iSec + 1)
            Loop
            File.WriteAllLines(mFile, lines)
        End SyncLock
    End Sub
End Class

''' <summary>
''' A running process as /proc shows it; ProcessName is the program's file name, also for a program
''' run by mono or dotnet.
''' </summary>
Public Class LinuxProcess
    Public Id As Integer
    Public ProcessName As String = ""

    ''' <summary>
    ''' The file name without folder and without ".exe"/".dll".
    ''' </summary>
    Public Shared Function BareName(ByVal s As String) As String
        s = Path.GetFileName(s.Trim)
        If s.EndsWith(".exe", StringComparison.OrdinalIgnoreCase) OrElse s.EndsWith(".dll", StringComparison.OrdinalIgnoreCase) Then s = s.Substring(0, s.Length - 4)
        Return s
    End Function

    Public Shared Function GetProcesses() As LinuxProcess()
        Dim res As New List(Of LinuxProcess)
        If Not Directory.Exists("/proc") Then
            For Each p As Process In Process.GetProcesses
                res.Add(New LinuxProcess With {.Id = p.Id, .ProcessName = p.ProcessName})
            Next
            Return res.ToArray
        End If
        For Each d As String In Directory.GetDirectories("/proc")
            Dim id As Integer
            If Not Integer.TryParse(Path.GetFileName(d), id) Then Continue For
            Try
                Dim args() As String = File.ReadAllText(d & "/cmdline").Split(ChrW(0))
                If args.Length = 0 OrElse args(0) = "" Then Continue For
                Dim sName As String = Path.GetFileName(args(0))
                Dim sHost As String = BareName(sName).ToLower
                If sHost.StartsWith("mono") OrElse sHost = "dotnet" OrElse sHost = "cli" Then
                    For i As Integer = 1 To args.Length - 1
                        If args(i).EndsWith(".exe", StringComparison.OrdinalIgnoreCase) OrElse args(i).EndsWith(".dll", StringComparison.OrdinalIgnoreCase) Then
                            sName = Path.GetFileName(args(i))
                            Exit For
                        End If
                    Next
                End If
                res.Add(New LinuxProcess With {.Id = id, .ProcessName = sName})
            Catch ex As Exception
                ' the process ended while it was read
            End Try
        Next
        Return res.ToArray
    End Function

    Public Sub Kill()
        Try
            Process.GetProcessById(Id).Kill()
        Catch ex As Exception
        End Try
    End Sub
End Class

End Namespace
