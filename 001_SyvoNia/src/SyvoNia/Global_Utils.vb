' Shared server helpers. They create and delete entries in a process-wide global-variable list,
' which is a synchronized sorted list created on first use. They also format times, temperatures
' and bytes, map enum values to display labels, list config files, launch and end processes, and
' find which letter-plus-number device codes are free. CodesAvailable builds the 27-by-1000
' Boolean grid that CodesAvailableFormat checks for and renders. Global variable keys are trimmed
' and lower-cased, and adds and removes run under the list's SyncRoot. Most failures come back as
' returned text, a False result or a log line rather than an exception.
Option Strict Off
Option Explicit On

Imports System.Diagnostics
Imports System.Security
Imports System.Threading
Imports System.IO
Imports System.Reflection
Imports System.Runtime.Serialization.Formatters.Binary
Imports System.Web
Imports System.Collections.ObjectModel
Imports Scheduler
Imports Scheduler.Classes
Imports System.Text
Imports System.Runtime.InteropServices
Imports Microsoft.VisualBasic.FileIO
Imports System.Collections.Concurrent
Imports System.Web.UI
Imports Microsoft.Win32
Imports System.Text.RegularExpressions
Imports HSCF

Namespace SyvoNia
    <Obfuscation(Exclude:=True, ApplyToMembers:=True)>
    Partial Module Global_Utils
        ''' <summary>
        ''' Win32 call that writes 256 key-state bytes starting at the referenced byte. The argument
        ''' must be the first element of a buffer at least that large.
        ''' </summary>
        Public Declare Ansi Function GetKeyboardState Lib "user32" (ByRef pbKeyState As Byte) As Integer

        Public HS4SentryProcessID As Integer
        Public CommitBusy As Boolean

        Private whth As Thread
        Public DownloadTotalBytes, DownloadProgressBytes As Integer

        Private loglock As Object = New Object
        Private In_PruneHSLog As Boolean = False
        Friend LastLogPrune As Date = Date.MinValue
        Private In_PruneEnergyLog As Boolean = False
        Friend LastEnergyPrune As Date = Date.MinValue

        Private ServerDataWriteLock As New Object
        Private SaveUsersLock As New Object

        Public whqueue As New ConcurrentQueue(Of Integer)
        Private whev As New AutoResetEvent(False)
        Private WebHookErrorMessageDisplayed As New Dictionary(Of String, Boolean)

        Private wb As Object = Nothing

        Public ReleaseNotesURL As String = ""
        Public ReleaseNotesURLBeta As String = ""

        Public UpdateAvailable As String = ""
        Public UpdateAvailableBeta As String = ""

        Public UpdateFile As String = ""
        Public UpdateFileBeta As String = ""

        Public UpdateFileURL As String = ""
        Public UpdateFileURLBeta As String = ""

        Public UpdateFileMD5SUM As String = ""
        Public ServerFileName As String = ""
        Public ServerFileNameBeta As String = ""

        ''' <summary>
        ''' Returns an empty string on success or a message saying why the name was refused. The new
        ''' entry's value is Nothing.
        ''' </summary>
        Function CreateVar_Real(ByVal Name As String) As String

            If Name Is Nothing Then Return "No Name Provided"
            If String.IsNullOrEmpty(Name.Trim) Then Return "Empty Name Provided"

            ' Replace works in one left-to-right pass. So "a___b" becomes "a_b", but four
            ' underscores become two.
            If Name.Contains("___") Then
                Name = Replace(Name, "___", "_")
            End If

            ' The list is created on first use. Its synchronized wrapper is what other members
            ' read through GlobalSysVariables.
            If GlobalSysVariables Is Nothing Then
                GlobalSysVariables_Sync = New SortedList
                GlobalSysVariables = SortedList.Synchronized(GlobalSysVariables_Sync)
            End If

            If GlobalSysVariables.Count > 0 Then
                ' Names are compared by their trimmed lower-case form, so "Foo" and " foo "
                ' collide.
                If GlobalSysVariables.ContainsKey(Name.Trim.ToLower) Then
                    Return "Name (" & Name & ") Already In Use."
                End If
            End If

            Try
                Dim NewSysVar As Object = Nothing

                ' If the key appears between the check above and this lock, Add throws and the
                ' catch turns it into a returned message.
                SyncLock GlobalSysVariables.SyncRoot
                    GlobalSysVariables.Add(Name.Trim.ToLower, NewSysVar)
                End SyncLock

            Catch ex As Exception
                Return "Exception creating global variable: " & ex.Message
            End Try

            ' An empty string tells the caller the variable was created.
            Return ""

        End Function

        ''' <summary>
        ''' Removes a global variable by its trimmed lower-case key. Nothing or blank names are
        ''' logged, not thrown, and a name that is not present is ignored.
        ''' </summary>
        Sub DeleteVar_Real(ByVal Name As String)
            If Name Is Nothing Then
                WriteMon("Error", "A call was made to delete a global variable, but the name provided was NOTHING.")
                Exit Sub
            End If
            If String.IsNullOrEmpty(Name.Trim) Then
                WriteMon("Error", "A call was made to delete a global variable, but the name provided was EMPTY.")
                Exit Sub
            End If

            If (GlobalSysVariables IsNot Nothing) AndAlso (GlobalSysVariables.Count > 0) Then
                If GlobalSysVariables.ContainsKey(Name.Trim.ToLower) Then

                    SyncLock GlobalSysVariables.SyncRoot
                        Try
                            GlobalSysVariables.Remove(Name.Trim.ToLower)
                        Catch ex As Exception
                            WriteMon("Error", "A call was made to delete a global variable (" & Name & ") which generated an exception: " & ex.Message)
                        End Try
                    End SyncLock

                End If
            Else
                'no variables yet
            End If

        End Sub

        ''' <summary>
        ''' Gives whole seconds since local midnight. For example, 01:02:03.6 gives 3723.6, which
        ''' Convert.ToInt32 rounds to 3724. The fallback returns only the seconds field of the
        ''' current time.
        ''' </summary>
        Public Function VBTimer() As Integer
            Dim Result As Integer
            Try
                Result = Convert.ToInt32(Now.Subtract(New DateTime(Now.Year, Now.Month, Now.Day)).TotalSeconds)
                Return Result
            Catch ex As Exception
                Result = Now.Second
                Return Result
            End Try
        End Function

        ''' <summary>
        ''' Converts a timespan to a string formatted without milliseconds.
        ''' </summary>
        ''' <param name="TS">Timespan to format</param>
        ''' <returns>Timespan, formatted without milliseconds</returns>
        Public Function FormatTimeSpanNoMS(ByVal TS As TimeSpan) As String
            Dim Result As String
            Try
                ' For example, 1 day 2:03:04.5 gives "1.02:03:04". The day count is not padded and
                ' fractional seconds are dropped.
                Result = TS.ToString("d\.hh\:mm\:ss")
            Catch ex As Exception
                Result = ""
            End Try
            Return Result
        End Function


        ''' <summary>
        ''' Binary-serializes ObjIn into bteOut and returns True on success. A Nothing input returns
        ''' False without touching bteOut. A serialization error is written to both the monitor and
        ''' debug output, and the method returns False.
        ''' </summary>
        Friend Function SerializeObject(ByRef ObjIn As Object, ByRef bteOut() As Byte) As Boolean
            If ObjIn Is Nothing Then Return False

            Dim ms As New MemoryStream
            Dim Mybf As New BinaryFormatter

            Try
                Mybf.Serialize(ms, ObjIn)
                ReDim bteOut(ms.Length - 1)
                ' ToArray returns a new array exactly the stream's length, so the array sized by
                ' ReDim is replaced rather than filled.
                bteOut = ms.ToArray
                Return True
            Catch ex As Exception
                WriteMon("Error", " Serializing object " & ObjIn.ToString & " :" & ex.Message)
                fDebug_Server("Exception serializing object: " & ex.Message)
                Return False
            End Try
        End Function

        ''' <summary>
        ''' Maps a trigger type to its display label. Any value not listed returns an empty string.
        ''' </summary>
        Public Function trigger_type_name(ByVal trigger_type As Scheduler.Classes.TRIGGER_TYPE) As String
            Select Case trigger_type
                Case Scheduler.Classes.TRIGGER_TYPE.manual
                    Return "Manual"
                Case Scheduler.Classes.TRIGGER_TYPE.Phone
                    Return "Phone"
                Case Scheduler.Classes.TRIGGER_TYPE.Plugin
                    Return "Plug-In"
                Case Scheduler.Classes.TRIGGER_TYPE.Received_email
                    Return "Received email"
                Case Scheduler.Classes.TRIGGER_TYPE.Recurring_world
                    Return "Recurring"
                Case Scheduler.Classes.TRIGGER_TYPE.time_of_day
                    Return "Absolute Time"
                Case Scheduler.Classes.TRIGGER_TYPE.value_triggers
                    Return "Device Value Change"
            End Select
            Return ""

        End Function

        ''' <summary>
        ''' Display label for a device misc flag. Values not listed fall back to the enum's own
        ''' ToString text.
        ''' </summary>
        Friend Function dvMISCName(ByVal Misc As HomeSeerAPI.Enums.dvMISC) As String
            Select Case Misc
                Case HomeSeerAPI.Enums.dvMISC.SHOW_VALUES
                    Return "Show Values"
                Case HomeSeerAPI.Enums.dvMISC.STATUS_ONLY
                    Return "Status Only"
                Case HomeSeerAPI.Enums.dvMISC.SHOW_AS_SCENE
                    Return "Show As Scene"
                Case HomeSeerAPI.Enums.dvMISC.HIDDEN
                    Return "Hidden"
                Case HomeSeerAPI.Enums.dvMISC.NO_LOG
                    Return "Do Not Log"
                Case HomeSeerAPI.Enums.dvMISC.INCLUDE_IN_POWERFAIL_RECOVERY
                    Return "Include in Powerfail Recovery"
                Case HomeSeerAPI.Enums.dvMISC.NO_STATUS_TRIGGER
                    Return "No Status Trigger"
                Case HomeSeerAPI.Enums.dvMISC.NO_Graphic_Display
                    Return "No Graphics Display"
                Case HomeSeerAPI.Enums.dvMISC.CONTROL_POPUP
                    Return "Control Pop-Up"
                Case HomeSeerAPI.Enums.dvMISC.SHOW_CONFIRM_VOICE_COMMAND
                    Return "Confirm Voice Command"
                Case HomeSeerAPI.Enums.dvMISC.SHOW_GENERATE_VOICE_COMMAND
                    Return "Generate Voice Command"
            End Select
            Return Misc.ToString

        End Function
        ''' <summary>
        ''' ScaleText is an output naming the scale of the returned value. For example, 212 becomes
        ''' 180, then 20, then 100, with ScaleText set to "C". The catch path returns the input
        ''' unchanged with "F".
        ''' </summary>
        Public Function Convert_F_to_C(ByVal F As Double, ByRef ScaleText As String) As Double

            Dim Result As Double
            'http://en.wikipedia.org/wiki/Fahrenheit
            'Fahrenheit to Celsius: Subtract 32, then multiply by 5/9 or 0.556.
            Try
                Result = F - 32
                Result /= 9
                Result *= 5
                ScaleText = "C"
            Catch ex As Exception
                Result = F
                ScaleText = "F"
            End Try

            Return Result
        End Function

        ''' <summary>
        ''' For example, 100 becomes 180, then 212, with ScaleText set to "F". The catch path
        ''' returns the input with "C".
        ''' </summary>
        Public Function Convert_C_to_F(ByVal C As Double, ByRef ScaleText As String) As Double

            Dim Result As Double

            'Celsius to Fahrenheit: Multiply by 1.8 or 9/5, then add 32
            Try
                Result = 1.8 * C
                Result = Result + 32

                ScaleText = "F"

            Catch ex As Exception

                Result = C
                ScaleText = "C"

            End Try

            Return Result

        End Function

        Public Sub KillProcess(ByRef hwnd As Integer)

        End Sub
        ''' <summary>
        ''' Renders bytes as dash-separated two-digit hex, so &amp;H0A, &amp;HFF, &amp;H3 gives
        ''' "0A-FF-03". Nothing or an empty array gives an empty string.
        ''' </summary>
        Public Function BytesToDebugString(ByVal bte() As Byte) As String

            Dim Hexstr As String = ""
            Dim strTmp As String = ""

            If bte Is Nothing Then Return ""
            If bte.Length < 1 Then Return ""

            For i As Integer = 0 To bte.Length - 1

                strTmp = Hex(bte(i))
                ' Hex returns upper-case digits with no leading zero, so single-digit values are
                ' padded to keep every byte two characters wide.
                strTmp = strTmp.PadLeft(2, "0"c)

                ' Only the first byte finds Hexstr empty; every later byte is prefixed with a
                ' dash.
                If Hexstr.Trim = "" Then
                    Hexstr = strTmp
                Else
                    Hexstr = Hexstr & "-" & strTmp
                End If

            Next
            Return Hexstr

        End Function

        Public Sub ResetServer()
        End Sub


        ''' <summary>
        ''' Lists each *.ZWave file in the Config folder under gExePath, plus zwave_nodes.txt if
        ''' present. Each file becomes a pair of its file name and full path.
        ''' </summary>
        Friend Function Get_ZWave_Files() As HomeSeerAPI.Pair()

            Dim fi As FileInfo
            Dim curDir As DirectoryInfo
            Dim fis() As FileInfo
            Dim i As Integer
            Dim d As HomeSeerAPI.Pair()
            curDir = New DirectoryInfo(FixPath(gExePath & "\Config"))
            fis = curDir.GetFiles("*.ZWave")
            i = 0
            ' With no matching files, a single empty pair keeps the result non-empty.
            If fis.Length = 0 Then
                ReDim d(0)
                d(0).Name = ""
                d(0).Value = ""
            Else
                ReDim d(fis.Length - 1)
            End If
            For Each fi In fis
                d(i).Name = fi.Name
                d(i).Value = FixPath(gExePath & "\Config\" & fi.Name)
                i += 1
            Next

            fis = curDir.GetFiles("zwave_nodes.txt")
            If fis.Length > 0 Then
                ' Grows the array to one slot past the last filled entry. With no .ZWave files, i
                ' is still 0, so the empty placeholder slot is reused for zwave_nodes.txt.
                ReDim Preserve d(i)
                For Each fi In fis
                    d(i).Name = fi.Name
                    d(i).Value = FixPath(gExePath & "\Config\" & fi.Name)
                    i += 1
                Next
            End If

            Return d
        End Function

        Public Function IEPath() As String

        End Function

        ''' <summary>
        ''' Starts the program on a separate thread through clsLaunchApp, so the caller does not
        ''' wait on the launch. Set-up errors are logged with the file name.
        ''' </summary>
        Public Function LaunchApp(ByVal file As String, Optional ByVal params As String = "", Optional ByVal directory As String = "", Optional ByVal DefPri As ProcessPriorityClass = ProcessPriorityClass.BelowNormal) As Integer

            Try

                ' speaker.exe given no directory is run from gExePath.
                If (file.ToLower = "speaker.exe") AndAlso (directory Is Nothing OrElse directory = "") Then
                    directory = gExePath
                End If

                Dim oLApp As New clsLaunchApp
                Dim myThread As New Thread(AddressOf oLApp.LaunchAppThread)
                ' The options are set on the launcher object before Start, so the new thread sees
                ' complete values.
                oLApp.DefPri = DefPri
                oLApp.file = file
                oLApp.params = params
                oLApp.directory = directory

                myThread.Name = "Launch_" & GTS() & "_" & file
                myThread.Start()
                ' The running thread is recorded in gEventThreads under its name while holding
                ' gEventThreadsLock. The name combines GTS() output and the file name.
                SyncLock gEventThreadsLock

                    'add the thread to the list
                    gEventThreads.Add(myThread.Name, myThread)

                End SyncLock

            Catch ex As Exception
                WriteMon("Error", "Launching application: " & file & "->" & ex.Message)
            End Try

        End Function

        'this returns an array describing the codes available and in use currently
        Friend Function CodesAvailable() As Boolean(,)

            ' Index 0 in both dimensions is unused, so letters A to Z map to rows 1 to 26 and
            ' device numbers to 1 to 999. True means the code is free.
            Dim Codes(26, 999) As Boolean

            For i As Integer = 1 To 26
                For j As Integer = 1 To 999
                    Codes(i, j) = True
                Next
            Next

            'devices not yet loaded?
            If DeviceListSync Is Nothing Then Return Codes
            ' If no devices are loaded yet, every code is reported free.
            If DeviceListSync.Count < 1 Then Return Codes

            Dim d As clsDeviceEnumeration = Nothing
            Dim DV As DeviceClass = Nothing

            ' Walks every device and marks its code as taken.
            d = DV_Request(Scheduler.Classes.DeviceList_Request.All_Device_Types, "")
            If d Is Nothing Then Return Codes

            While Not d.Finished

                DV = d.GetNext
                If DV Is Nothing Then Continue While
                If DV.HSCode Is Nothing Then Continue While
                If String.IsNullOrEmpty(DV.HSCode.Trim) Then Continue While

                Dim DevCode As String = DV.HSCode.Trim.ToUpper

                ' The first character picks the row. For example, code A12 gives Asc("A") = 65,
                ' minus 64 gives row 1.
                Dim HouseCode As Integer = Asc(DevCode.Substring(0, 1))

                If HouseCode < Asc("A") Then Continue While
                If HouseCode > Asc("Z") Then Continue While

                'A - 65 (decimal)
                HouseCode -= 64

                Dim DeviceCode As Integer
                Try
                    ' Val reads the leading number after the letter, so A12 gives 12 and B7x gives
                    ' 7. An empty or non-numeric tail gives 0 and is skipped below, and a value
                    ' too large for Int32 throws and is skipped.
                    DeviceCode = Convert.ToInt32(Val(DevCode.Substring(1).Trim))
                Catch ex As Exception
                    Continue While
                End Try

                If DeviceCode < 1 Then Continue While
                If DeviceCode > 999 Then Continue While

                Try
                    Codes(HouseCode, DeviceCode) = False
                Catch ex As Exception

                End Try

            End While


            Return Codes

        End Function

        ''' <summary>
        ''' Renders the free-code grid as HTML, one line per letter: a bold letter, four
        ''' non-breaking spaces, then comma-separated free codes with consecutive runs shown as
        ''' first-last. For example, codes 1 to 5 free, 6 used and 7 to 999 free give "1-5, 7-999".
        ''' </summary>
        Friend Function CodesAvailableFormat(ByRef Codes(,) As Boolean) As String
            If Codes Is Nothing Then Return "Error, Codes passed to the format function were NOTHING"
            If UBound(Codes, 1) < 26 Then Return "Error, the letter code index to the codes array passed to the format function was < 26"
            If UBound(Codes, 2) < 999 Then Return "Error, the device code index to the codes array passed to the format function was < " & Device_Constants.device_code_count.ToString

            Dim sbFormat As New System.Text.StringBuilder

            Dim HText As String = ""

            Dim NewGroup As Boolean = False
            ' True means an open run still needs its closing "-LastCode". It is declared outside
            ' the letter loop; the LastCode = PreviousCode test when a letter's first group opens
            ' clears any value left from the previous letter.
            Dim InHouseCodeRange As Boolean = True

            For HouseCode As Integer = 1 To 26
                Dim LastCode As Integer = 1
                Dim LineLength As Integer = 0
                NewGroup = True
                Dim PreviousCode As Integer = 1

                sbFormat.Append("<b>" & Chr(HouseCode + 64) & "</b>")
                sbFormat.Append(AddNBSP(4))

                Dim Devices As Integer = 0

                For DeviceCode As Integer = 1 To 999
                    If DeviceCode = 1 Then NewGroup = True

                    ' Forcing a group at 999 is what closes a run that reaches the end, so an
                    ' all-free letter renders "1-999".
                    If DeviceCode = 999 Then NewGroup = True

                    If DeviceCode = 30 Then Devices += 1

                    If Codes(HouseCode, DeviceCode) = True Then

                        ' A free code after a used one, after a line wrap, or at 1 or 999 opens a
                        ' group. The previous run is closed with a dash and its last code, then a
                        ' separator, then this code.
                        If NewGroup = True Then

                            If Codes(HouseCode, DeviceCode) = True AndAlso DeviceCode <> 1 Then

                                ' LastCode equal to PreviousCode means the previous group held a
                                ' single code, so no range is written. For example, free 7, used
                                ' 8, free 9 gives "7, 9", not "7-7, 9".
                                If (InHouseCodeRange = True) AndAlso (LastCode = PreviousCode) Then
                                    InHouseCodeRange = False
                                End If

                                If (InHouseCodeRange = True) Then
                                    sbFormat.Append("-")
                                    LineLength += 1
                                    InHouseCodeRange = False
                                End If


                                ' At 999 only the dash is written, because 999 itself is appended
                                ' below as the run's end.
                                If (DeviceCode <> 999) Then
                                    If LastCode = PreviousCode Then
                                    Else
                                        sbFormat.Append(LastCode.ToString)
                                        LineLength += LastCode.ToString.Length
                                    End If
                                End If
                            End If

                            ' No comma goes before a letter's first group. The 999999 value makes
                            ' the next LastCode = PreviousCode test fail, so the first run can
                            ' still be closed as a range.
                            If PreviousCode = 1 OrElse DeviceCode = 999 Then
                                PreviousCode = 999999  'trick to stop the comma
                            Else
                                sbFormat.Append("," & AddNBSP(1))
                                LineLength += 2
                                PreviousCode = DeviceCode
                            End If

                            ' Once the line passes 100 characters, a break and four-space indent
                            ' go in before the code that starts the new group.
                            If LineLength > 100 Then
                                sbFormat.Append("<br>" & vbCrLf & AddNBSP(4))
                                LineLength = 0
                            End If

                            sbFormat.Append(DeviceCode.ToString)
                            LineLength += DeviceCode.ToString.Length

                            If DeviceCode <> 999 Then
                                InHouseCodeRange = True
                            End If

                            LastCode = DeviceCode
                            NewGroup = False

                        Else

                            ' Inside a run, only its latest free code is tracked; it becomes the
                            ' range end when the run closes.
                            LastCode = DeviceCode

                        End If

                    Else

                        ' A used code ends the current run. The run is written out when the next
                        ' free code opens a group.
                        NewGroup = True

                    End If

                    If LineLength > 100 Then
                        ' A long line forces a new group, so a run in progress is split and the
                        ' wrap above can be placed before its continuation.
                        NewGroup = True

                    End If

                Next

                sbFormat.Append("<br>" & vbCrLf)

            Next

            Return sbFormat.ToString

        End Function

        ''' <summary>
        ''' Kills each process from LinuxProcess.GetProcesses whose Id equals iProcID. Failures go
        ''' to the console, not the monitor log.
        ''' </summary>
        Public Function KillUnmanagedProcessByID(ByVal iProcID As Integer) As Boolean

            Try

                Dim pp() As LinuxProcess = LinuxProcess.GetProcesses
                If pp IsNot Nothing Then
                    For i As Integer = 0 To pp.Count - 1
                        If pp(i).Id = iProcID Then
                            pp(i).Kill()
                        End If
                    Next
                End If

            Catch ex As Exception
                Console.WriteLine("Error in KillUnmanagedProcess: " & ex.Message)
            End Try

        End Function

        ''' <summary>
        ''' A nonzero ID takes precedence: only the process with that Id is killed and sProcName is
        ''' ignored. Otherwise every process whose name matches sProcName, ignoring case, is killed.
        ''' </summary>
        Public Sub KillUnmanagedProcess(ByVal sProcName As String, Optional ByVal WaitMS As Integer = 0, Optional ByVal ID As Integer = 0)

            Try

                Dim pp() As LinuxProcess = LinuxProcess.GetProcesses
                If pp IsNot Nothing Then
                    For i As Integer = 0 To pp.Count - 1
                        If ID <> 0 Then
                            If pp(i).Id = ID Then
                                pp(i).Kill()
                            End If
                        Else
                            If pp(i).ProcessName.ToUpper = sProcName.ToUpper Then
                                pp(i).Kill()
                            End If
                        End If


                    Next
                End If

            Catch ex As Exception
                Console.WriteLine("Error in KillUnmanagedProcess: " & ex.Message)
            End Try

        End Sub

        ''' <summary>
        ''' Counts associated device references that resolve in DeviceListSync, whose keys are the
        ''' reference prefixed with "K". For example, associations 12, 0 and 40 with only device 12
        ''' present give 1. The 0 is skipped, and a missing or failing lookup adds nothing.
        ''' </summary>
        Friend Function Kid_Count(ByRef DV As DeviceClass) As Integer

            If DV Is Nothing Then Return 0

            Dim result As Integer = 0
            Dim Ref_Dev As DeviceClass = Nothing

            If DV.HSAssociatedDevices Is Nothing Then Return 0
            If DV.HSAssociatedDevices.Count < 1 Then Return 0

            For Each kid As Integer In DV.HSAssociatedDevices
                If kid < 1 Then Continue For
                Ref_Dev = Nothing
                Try
                    Ref_Dev = Scheduler.Global_Lists.DeviceListSync("K" & kid.ToString)
                Catch ex As Exception
                    Ref_Dev = Nothing
                End Try
                If Ref_Dev Is Nothing Then Continue For
                result += 1

            Next

            Return result

        End Function

        ''' <summary>
        ''' Ends plug-in processes tied to this installation. A process qualifies when its name
        ''' starts with HSPI_ or HSPI#, ignoring case, and a matching executable sits directly in
        ''' gExePath.
        ''' </summary>
        Public Sub KillPluginProcesses()


            Dim ps() As Process
            Dim pinstance As Integer
            Dim myprocessid As Integer = -1
            Dim HS4SentryProcessID As Integer = -1
            ' Only the top level of gExePath is searched, so executables in subfolders never
            ' match.
            Dim Plugins As ReadOnlyCollection(Of String) = My.Computer.FileSystem.GetFiles(gExePath, Microsoft.VisualBasic.FileIO.SearchOption.SearchTopLevelOnly, "*.exe")

            Try
                ps = Process.GetProcesses
                If UBound(ps) > 0 Then
                    For pinstance = 0 To UBound(ps)
                        ' Exceptions are caught per process, so one process that cannot be read or
                        ' ended does not stop the rest of the loop.
                        Try
                            If ps(pinstance).ProcessName.Length > 5 Then
                                If (ps(pinstance).ProcessName.Trim.ToUpper.StartsWith("HSPI_")) Or (ps(pinstance).ProcessName.Trim.ToUpper.StartsWith("HSPI#")) Then
                                    For Each file As String In Plugins
                                        ' Matching the process name plus ".exe" against each full
                                        ' path ties the running process to a file in that folder.
                                        If file.ToLower.Contains(ps(pinstance).ProcessName.ToLower & ".exe") Then
                                            WriteMon("System", "Ending plug-in process " & ps(pinstance).ProcessName)
                                            ps(pinstance).Kill()
                                            ps(pinstance).Dispose()
                                        End If
                                    Next
                                End If
                            End If
                        Catch ex As Exception When Err.Number <> 5
                            'err number 5 Is access denied
                        Catch ex2 As Exception When Err.Number = 5
                            'err number 5 Is access denied
                        End Try
                    Next
                End If
            Catch ex As Exception
            End Try

        End Sub



    End Module

End Namespace
