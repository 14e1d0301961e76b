Imports System.IO
Imports System.IO.Compression
Imports System.Management
Imports System.Security.Cryptography
Imports System.Text
Imports System.Threading

Imports HomeSeer.PluginSdk.Logging

Imports HomeSeerUtil

Imports Scheduler

Namespace SyvoNia
Partial Module Global_Utils

#Region "Globals"

#End Region

#Region "Server"

    Friend Function CheckUpdateAvailable(ByRef error_message As String) As String
        Dim server_html As String = ""
        Dim HTML As String = ""
        Dim UpdateFileName As String = "hs4_zees2.txt"

        ' These fields are cleared first, so an early return below leaves no stale result from an
        ' earlier check.
        UpdateFile = ""
        UpdateAvailable = ""
        UpdateAvailableBeta = ""
        UpdateFileBeta = ""

        WriteMon("Info", "Checking for updates...")
        Try

            ' The control file name is appended straight onto the configured server base, so that
            ' setting must end with a slash.
            server_html = SyvoNia.Global_Utils.GetConfigSetting("HomeSeer", "Settings", "gUpdateServerURL", "https://updates.vendor.example/updates4/") & UpdateFileName

            Dim Hweb As New System.Net.WebClient()
            ' The license ID and the running EXEVersion go along as query parameters. Any download
            ' failure returns "" with error_message set.
            HTML = Hweb.DownloadString(server_html & "?license=" & clsRegister.GetLicenseID("hs4").ToString & "&ver=" & EXEVersion)
        Catch ex As Exception
            error_message = "Error downloading updates file"
            WriteMon("Error", "Downloading update control file")
            Return ""
        End Try

        Try
            ' The server signals a refusal with a body that starts with "ERROR" rather than with
            ' an HTTP failure, so that text is passed on as the error.
            If HTML.StartsWith("ERROR") Then
                error_message = "Error downloading updates file: " & HTML
                WriteMon("Error", "Downloading update control file: " & HTML)
                Return ""
            Else

                Try
                    ' A failed save is ignored. The INI reader below then reads whatever copy is
                    ' already on disk at this path, which may be from an earlier check.
                    IO.File.WriteAllText(FixPath(gExePath & "\Updates4\" & UpdateFileName), HTML)
                Catch
                End Try

                Dim INIPath As String = FixPath(gExePath & "\Updates4\" & UpdateFileName)

                Dim VersionStr As String = ""

                Dim INI As New CiniFile
                INI.INIFile = INIPath

                ' Every key below is read from this one section of the control file.
                Dim Sectionstr As String = "HS4LINUX"
                VersionStr = INI.GetFile(Sectionstr, "Version")
                UpdateFile = INI.GetFile(Sectionstr, "FilePath")
                UpdateFileURL = INI.GetFile(Sectionstr, "URL")
                ' The [APPDIR] placeholder in the file path is expanded to the install folder, so
                ' "[APPDIR]/update.zip" becomes "<exe path>/update.zip".
                UpdateFile = UpdateFile.Replace("[APPDIR]", FixPath(gExePath))
                UpdateFileMD5SUM = INI.GetFile(Sectionstr, "MD5SUM")
                ServerFileName = INI.GetFile(Sectionstr, "ServerFileName")
                ReleaseNotesURL = INI.GetFile(Sectionstr, "ReleaseNotesURL")

                UpdateFileBeta = INI.GetFile(Sectionstr, "FilePathBeta")
                UpdateFileURLBeta = INI.GetFile(Sectionstr, "URLBeta")
                ServerFileNameBeta = INI.GetFile(Sectionstr, "ServerFileNameBeta")
                ReleaseNotesURLBeta = INI.GetFile(Sectionstr, "ReleaseNotesURLBeta")

                WriteMon("Info", "Latest update available is: " & VersionStr)
                If VersionStr <> "" Then
                    ' UpdateAvailable is set only when CompareFileVersion returns a positive value
                    ' for the published version against EXEVersion. An equal or older version
                    ' leaves it "", and that "" is also the function's result.
                    If CompareFileVersion(VersionStr, EXEVersion) > 0 Then
                        UpdateAvailable = VersionStr
                        ' The notification is raised only when the file path and URL are also
                        ' present. Otherwise the version stays set, but error_message reports the
                        ' incomplete control file.
                        If UpdateAvailable = "" Or UpdateFile = "" Or UpdateFileURL = "" Then
                            error_message = "Error downloading updates file, version, URL or file specification missing in control file."
                            WriteMon("Error", "Error downloading updates file, version, URL or file specification missing in control file.")
                        Else
                            gNotificationManager.AddNotification(NotificationManager.NotificationCategory.Update, "An HS4 Update is Available", "HS4 version " & UpdateAvailable & " is available. See Setup.", False)
                        End If
                    End If
                End If

                ' The beta check reuses VersionStr, so the log line after this block reports the
                ' beta value, which is empty when the key is missing.
                VersionStr = INI.GetFile(Sectionstr, "VersionBeta")
                If VersionStr <> "" Then
                    If CompareFileVersion(VersionStr, EXEVersion) > 0 Then
                        gNotificationManager.AddNotification(NotificationManager.NotificationCategory.Update, "An HS4 Beta Update is Available", "HS4 version " & VersionStr & " is available. See Setup.", False)
                    End If
                    ' Unlike the stable version, UpdateAvailableBeta is recorded whenever the key
                    ' is present, even when it is not newer. Only the notification depends on the
                    ' comparison.
                    UpdateAvailableBeta = VersionStr
                End If
                WriteMon("Info", "Latest BETA update available is: " & VersionStr)
            End If
        Catch ex As Exception
            Dim st As New StackTrace(True)
            ' The trace is rebuilt from the exception, so frame 0 is where it was thrown.
            ' GetFileLineNumber yields 0 when no debug symbols are available.
            st = New StackTrace(ex, True)
            WriteMon("Error", "Error checking for updates, Line: " & st.GetFrame(0).GetFileLineNumber.ToString() & ":" & ex.Message & ex.StackTrace)
        End Try

        Return UpdateAvailable
    End Function

#End Region

#Region "Linux"

    ''' <summary>
    ''' Runs an external program and captures its output text in the two public fields, which hold
    ''' the results of the last Execute call.
    ''' </summary>
    Class LinuxCommand

        Public StandardOutput As String = ""
        Public StandardError As String = ""

        ''' <summary>
        ''' Returns the process exit code, or -1 with the exception message in StandardOutput when
        ''' the start fails. With wait_for_exit False, the streams are not redirected and 0 is
        ''' returned at once without waiting for the process.
        ''' </summary>
        Friend Function Execute(ByVal exe As String, ByVal args As String, Optional ByVal wait_for_exit As Boolean = True) As Integer
            Try
                Dim sti As New ProcessStartInfo(exe, args)
                sti.UseShellExecute = False
                sti.CreateNoWindow = True
                If wait_for_exit Then
                    sti.RedirectStandardOutput = True
                    sti.RedirectStandardError = True
                End If

                Dim strmOut As StreamReader = Nothing
                Dim strmErr As StreamReader = Nothing
                Dim proc As Process = Process.Start(sti)
                Dim exitcode As Integer
                If wait_for_exit Then
                    strmOut = proc.StandardOutput
                    strmErr = proc.StandardError
                    ' Standard error is drained asynchronously while standard output is read
                    ' synchronously. Reading the two one after the other could block forever once
                    ' the child fills the buffer of the pipe that is not being read.
                    Dim errRead As Task(Of String) = strmErr.ReadToEndAsync()
                    StandardOutput = strmOut.ReadToEnd()
                    StandardError = errRead.Result
                    ' WaitForExit comes after both streams have reached their end, so ExitCode is
                    ' valid when it is read.
                    proc.WaitForExit()
                    exitcode = proc.ExitCode
                    proc.Close()
                End If
                Return exitcode
            Catch ex As Exception
                StandardOutput = ex.Message
                Return -1
            End Try
        End Function

    End Class

    ''' <summary>
    ''' Runs a command line through the run_command_raw.sh script in the current working directory
    ''' and returns only its standard output. The exit code is discarded.
    ''' </summary>
    Public Function RunLinuxCommand(ByVal cmd As String) As String

        Dim lc As New LinuxCommand

        ' The whole command becomes one single-quoted shell word. Each embedded quote is closed,
        ' escaped and reopened, so it's becomes 'it'\''s'.
        cmd = "'" & cmd.Replace("'", "'\''") & "'"

        Dim rc As Integer = lc.Execute("./run_command_raw.sh", cmd)

        Return lc.StandardOutput

    End Function

#End Region

#Region "Utilities"

    ''' <summary>
    ''' Despite the name, this returns a string. Each digit or minus sign is kept, and every other
    ''' character becomes the current culture's decimal separator. With "," as the separator, "12.5"
    ''' gives "12,5", "1,234.5" gives "1,234,5" and "5 V" gives "5,,". Nothing or "" returns "".
    ''' </summary>
    Public Function ToDouble(ByVal aString As String) As String
        Dim result As String = ""
        Dim separator As String = ""
        Dim ci As New System.Globalization.CultureInfo(System.Globalization.CultureInfo.CurrentCulture.Name)
        If aString = Nothing Then
            Return result
        Else
            separator = ci.NumberFormat.NumberDecimalSeparator
            For Each c As Char In aString.ToCharArray()
                If Char.IsNumber(c) OrElse c = "-"c Then
                    result &= CStr(c)
                Else
                    result &= separator
                End If
            Next
            Return result
        End If
    End Function

    Public Function ToProper(ByVal aString As String) As String
        ' Capitalises the first letter of each word and lowercases the rest, so "LIVING room"
        ' becomes "Living Room".
        Return StrConv(aString, VbStrConv.ProperCase)
    End Function

    ''' <summary>
    ''' Reads the AssemblyFileVersion attribute of the running assembly, returning "" when the
    ''' attribute is absent.
    ''' </summary>
    Public Function GetAssemblyFileVersion() As String
        Dim asm As System.Reflection.Assembly = System.Reflection.Assembly.GetExecutingAssembly()
        Dim attrs As Object() = asm.GetCustomAttributes(False)
        For Each attr As Attribute In attrs
            If TypeOf attr Is System.Reflection.AssemblyFileVersionAttribute Then
                Dim fva As System.Reflection.AssemblyFileVersionAttribute = CType(attr, System.Reflection.AssemblyFileVersionAttribute)
                Return fva.Version
            End If
        Next
        Return ""
    End Function

    ''' <summary>
    ''' True when the referenced event has an action that makes it wait: a Wait action longer than 5
    ''' seconds, or a Speak action with audio_wait set. Scanning stops at the first match, and a
    ''' missing event or any exception gives False.
    ''' </summary>
    Public Function EventContainsWaitAction(ByRef ei As Scheduler.Classes.EventItem) As Boolean
        Dim act As Scheduler.Classes.EvAct_BASE
        Dim ev As Scheduler.Classes.EventClass
        Dim event_name As String = ei.event_name
        Dim has_wait As Boolean
        Dim has_global As Boolean
        Try
            ' If GetEvent throws, the event is treated as deleted: the case is logged and the
            ' function answers False.
            ev = Scheduler.Global_Vars2.EventManager.GetEvent(ei.evref)
        Catch ex As Exception
            ev = Nothing
            WriteMon("Warning", "In ProcessEventItem, Cannot process event " & ei.event_name & ", it was deleted")
        End Try
        If ev Is Nothing Then
            Return False
        End If
        has_wait = False
        has_global = False
        Try
            Dim wait_act As Scheduler.Classes.EvACT_WAIT
            Dim speak_act As Scheduler.Classes.EvACT_SPEAK
            For Each act In ev.GetEventActions()
                If act Is Nothing Then Continue For
                ' A global-actions entry only marks that the event's global action list must be
                ' scanned as well.
                If act.Action_Type = Scheduler.Classes.ACTION_TYPE.GLOBAL_ACTIONS Then has_global = True
                If act.Action_Type = Scheduler.Classes.ACTION_TYPE.WAIT Then
                    wait_act = Nothing
                    Try
                        wait_act = CType(act, Scheduler.Classes.EvACT_WAIT)
                    Catch ex As Exception
                        wait_act = Nothing
                    End Try
                    If wait_act Is Nothing Then Continue For
                    ' The test is strictly greater than 5: a 5-second wait does not count, but 5.5
                    ' seconds does.
                    If wait_act.WaitPeriod.TotalSeconds > 5 Then
                        has_wait = True
                        Exit For
                    End If
                End If
                If act.Action_Type = Scheduler.Classes.ACTION_TYPE.SPEAK Then
                    speak_act = Nothing
                    Try
                        speak_act = CType(act, Scheduler.Classes.EvACT_SPEAK)
                    Catch ex As Exception
                        speak_act = Nothing
                    End Try
                    If speak_act Is Nothing Then Continue For
                    If speak_act.audio_wait Then
                        has_wait = True
                        Exit For
                    End If
                End If
            Next
            ' Global actions are checked with the same two tests, and only when the event lists
            ' them and none of its own actions qualified.
            If has_global AndAlso Not has_wait Then
                For Each act In ev.GetEventGlobalActions()
                    If act Is Nothing Then Continue For
                    If act.Action_Type = Scheduler.Classes.ACTION_TYPE.WAIT Then
                        wait_act = Nothing
                        Try
                            wait_act = CType(act, Scheduler.Classes.EvACT_WAIT)
                        Catch ex As Exception
                            wait_act = Nothing
                        End Try
                        If wait_act Is Nothing Then Continue For
                        If wait_act.WaitPeriod.TotalSeconds > 5 Then
                            has_wait = True
                            Exit For
                        End If
                    End If
                    If act.Action_Type = Scheduler.Classes.ACTION_TYPE.SPEAK Then
                        speak_act = Nothing
                        Try
                            speak_act = CType(act, Scheduler.Classes.EvACT_SPEAK)
                        Catch ex As Exception
                            speak_act = Nothing
                        End Try
                        If speak_act Is Nothing Then Continue For
                        If speak_act.audio_wait Then
                            has_wait = True
                            Exit For
                        End If
                    End If
                Next
            End If
            Return has_wait
        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' True when the last baseboard reported by WMI has the fixed manufacturer string, compared in
    ''' lower case. Only ManagementException is caught, and it returns the value found so far.
    ''' </summary>
    Public Function DetectVirtualMachine() As Boolean
        Dim isVM As Boolean = False
        Dim searcher As ManagementObjectSearcher
        Try
            searcher = New ManagementObjectSearcher("root\CIMV2", "SELECT * FROM Win32_BaseBoard")
            For Each mo As ManagementObject In searcher.Get()
                Dim manufacturer As String = mo("Manufacturer").ToString().ToLower()
                isVM = (mo("Manufacturer").ToString().ToLower() = "microsoft corporation".ToLower())
            Next
            Return isVM
        Catch ex As ManagementException
            Return isVM
        End Try
    End Function

    ''' <summary>
    ''' Returns the lower-cased manufacturer of the last baseboard enumerated. It returns "" when
    ''' none is reported or when the query raises ManagementException.
    ''' </summary>
    Public Function MotherboardMFG() As String
        Dim manufacturer As String = ""
        Dim searcher As ManagementObjectSearcher
        Try
            searcher = New ManagementObjectSearcher("root\CIMV2", "SELECT * FROM Win32_BaseBoard")
            For Each mo As ManagementObject In searcher.Get()
                manufacturer = mo("Manufacturer").ToString().ToLower()
            Next
            Return manufacturer
        Catch ex As ManagementException
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' Scans the plug-in list by index, and the first entry whose ID equals id wins. Nothing is
    ''' returned when no entry matches or the list cannot be read.
    ''' </summary>
    Public Function GetPluginByID(ByVal id As String) As Scheduler.Classes.clsPlugInfo
        Try
            Dim pi As Scheduler.Classes.clsPlugInfo = Nothing
            For i As Integer = 0 To Global_Vars2.gHSPI.TifList.Count - 1
                pi = CType(Global_Vars2.gHSPI.TifList.GetByIndex(i), Scheduler.Classes.clsPlugInfo)
                If pi.ID = id Then Return pi
            Next
        Catch ex As Exception
        End Try
        Return Nothing
    End Function

    Public Sub SaveDevice(ByVal dv As Scheduler.Classes.DeviceClass)
        ' When bit value 512 is set in the device's Misc flags, the voice commands are rebuilt
        ' before the save is queued. The database update is only queued here, not written.
        If (dv.Misc And 512UI) = 512UI Then Global_Vars2.gSpeech.CreateVoiceCommands()
        Global_Vars2.HSDB.QueueDeviceSave(Scheduler.Classes.DBDoWhat.Update, dv)
    End Sub

    Public Sub AppendAllBytes(ByVal path As String, ByVal bytes As Byte())
        ' FileMode.Append creates the file when it is missing and positions the stream at its end.
        Using stream As New FileStream(path, FileMode.Append)
            stream.Write(bytes, 0, bytes.Length)
        End Using
    End Sub

    ''' <summary>
    ''' Zips every file under the source folder, recursively, into a new archive, overwriting any
    ''' existing file of that name. filter is called for each file and must not be Nothing, and
    ''' files it rejects are left out. A file that cannot be read is logged and skipped, so the
    ''' remaining files are still archived.
    ''' </summary>
    Public Sub CreateFromDirectoryLocal(ByVal sourceDirectoryName As String, ByVal destinationArchiveFileName As String, ByVal compressionLevel As CompressionLevel, ByVal includeBaseDirectory As Boolean, ByVal entryNameEncoding As Encoding, ByVal filter As Predicate(Of String))
        If String.IsNullOrEmpty(sourceDirectoryName) Then Throw New ArgumentNullException("sourceDirectoryName")
        If String.IsNullOrEmpty(destinationArchiveFileName) Then Throw New ArgumentNullException("destinationArchiveFileName")
        Dim files As String() = Directory.GetFiles(sourceDirectoryName, "*", SearchOption.AllDirectories)
        ' Entry names are built for the full file list in the same order, so index i of both
        ' arrays refers to the same file even when the filter skips some.
        Dim entryNames As String() = GetEntryNames(files, sourceDirectoryName, includeBaseDirectory)
        Using fs As New FileStream(destinationArchiveFileName, FileMode.Create)
            Using archive As New ZipArchive(fs, ZipArchiveMode.Create)
                For i As Integer = 0 To files.Length - 1
                    If Not filter(files(i)) Then Continue For
                    Try
                        ' Entry names are given forward slashes, so paths inside the archive look
                        ' the same whichever platform built it.
                        archive.CreateEntryFromFile(files(i), ForcePathLinux(entryNames(i)), compressionLevel)
                    Catch ex As Exception
                        WriteMon(ELogType.Warning, "HomeSeer", "A file cannot be accessed and will be skipped. If this is a plugin owned file the plugin author needs to implement the backup HSEvent: " & ex.Message)
                    End Try
                Next
            End Using
        End Using
    End Sub

    Private Function ForcePathLinux(ByVal fname As String) As String
        Try
            Return fname.Replace("\", "/")
        Catch ex As Exception
        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' Strips the source folder prefix plus one separator from each path. For "C:\data" and
    ''' "C:\data\a\b.txt", the length is 7 plus 1, leaving "a\b.txt". With includeBaseName, the
    ''' prefix is the parent "C:\", which already ends in a separator, leaving "data\a\b.txt".
    ''' </summary>
    Private Function GetEntryNames(ByVal names As String(), ByVal sourceFolder As String, ByVal includeBaseName As Boolean) As String()
        If names Is Nothing OrElse names.Length = 0 Then
            Return New String() {}
        Else
            If includeBaseName Then sourceFolder = Path.GetDirectoryName(sourceFolder)
            Dim length As Integer = If(String.IsNullOrEmpty(sourceFolder), 0, sourceFolder.Length)
            If length > 0 AndAlso sourceFolder IsNot Nothing AndAlso sourceFolder(length - 1) <> Path.DirectorySeparatorChar AndAlso Not (sourceFolder(length - 1) = Path.AltDirectorySeparatorChar) Then length += 1
            Dim result(names.Length - 1) As String
            For i As Integer = 0 To names.Length - 1
                result(i) = names(i).Substring(length)
            Next
            Return result
        End If
    End Function

    ''' <summary>
    ''' Returns the MD5 of the file's bytes as uppercase hex, or "" when the file cannot be opened
    ''' or read.
    ''' </summary>
    Public Function MD5Gen(ByVal filename As String) As String
        Try
            Dim hasher As MD5 = MD5.Create()
            Dim fs As FileStream = File.OpenRead(filename)
            Dim hash As Byte() = hasher.ComputeHash(fs)
            fs.Close()
            Return ByteArrayToHex(hash)
        Catch ex As Exception
        End Try
        Return ""
    End Function

    ''' <summary>
    ''' Compares the computed digest with the contents of a sibling file named filename &amp;
    ''' ".md5sum". Surrounding whitespace is ignored, so that file must hold only the digest. A
    ''' missing file gives False.
    ''' </summary>
    Public Function MD5CheckFile(ByVal filename As String) As Boolean
        Try
            Dim stored As String = File.ReadAllText(filename & ".md5sum")
            Dim computed As String = MD5Gen(filename)
            If stored.Trim() = computed.Trim() Then Return True
        Catch ex As Exception
        End Try
        Return False
    End Function

    ''' <summary>
    ''' Writes two hex digits per byte in upper case, so {10, 255} gives "0AFF". Nothing gives "".
    ''' </summary>
    Public Function ByteArrayToHex(ByVal barray As Byte()) As String
        Try
            Dim result As String = ""
            For i As Integer = 0 To barray.Length - 1
                result &= barray(i).ToString("x2").ToUpper()
            Next
            Return result
        Catch ex As Exception
        End Try
        Return ""
    End Function

    ''' <summary>
    ''' Builds one entry per ready drive, holding its name and free bytes. Drives that are not
    ''' ready, or that fail to report, are left out, so the list can be empty.
    ''' </summary>
    Public Function DriveFreeSpace() As List(Of DriveSpace)
        Dim drives As New List(Of DriveSpace)
        Try
            Dim allDrives As DriveInfo() = DriveInfo.GetDrives()
            For Each d As DriveInfo In allDrives
                Try
                    Dim ds As New DriveSpace
                    If d.IsReady Then
                        ds.drive = d.Name
                        ds.space = d.TotalFreeSpace
                        drives.Add(ds)
                    End If
                Catch ex As Exception
                End Try
            Next
            Return drives
        Catch ex As Exception
        End Try
        Return drives
    End Function

    ''' <summary>
    ''' Returns the free bytes on the drive whose name is a prefix of the install path. It returns
    ''' -1 when no drive was listed and 0 when none matches.
    ''' </summary>
    Public Function GetFreeDiskSpace() As Long
        Dim free_space As Long
        Dim drives As List(Of DriveSpace) = DriveFreeSpace()
        Dim app_path As String = FixPath(Scheduler.Global_Vars2.gExePath)
        Console.WriteLine("app_path: " & app_path)
        If drives.Count > 0 Then
            For Each ds As DriveSpace In drives
                Console.WriteLine("Drive: " & ds.drive & " Space: " & ds.space.ToString())
                ' Each matching drive overwrites the result, so the last match in list order wins.
                ' On Linux, "/" matches every path, so only a mount listed after it, such as
                ' "/opt/", can replace its value.
                If app_path.StartsWith(ds.drive) Then free_space = ds.space
            Next
        Else
            Return -1
        End If
        Return free_space
    End Function

    ''' <summary>
    ''' Replaces the file with the text as UTF-8 without a byte-order mark. WriteThrough asks the OS
    ''' to push writes past its cache, and Flush empties the stream buffer before the file is
    ''' closed.
    ''' </summary>
    Public Sub WriteAllTextWithWriteThrough(ByVal fpath As String, ByVal contents As String)
        Dim data As Byte() = Encoding.UTF8.GetBytes(contents)
        Using fs As FileStream = File.Create(fpath, 4096, FileOptions.WriteThrough)
            fs.Write(data, 0, data.Length)
            fs.Flush()
        End Using
    End Sub

#End Region

#Region "Classes"

    ''' <summary>
    ''' Holds what to start. LaunchAppThread reads these fields, so they must be set before it runs.
    ''' </summary>
    Public Class clsLaunchApp
        Public file As String
        Public params As String
        Public directory As String
        Public DefPri As ProcessPriorityClass = ProcessPriorityClass.BelowNormal

        <MTAThread()>
        Public Sub LaunchAppThread()
            Dim psi As New ProcessStartInfo
            Dim proc As Process
            Dim fname As String = ""
            Try
                fname = file
                If directory IsNot Nothing Then
                    ' A bare name is joined to directory. A name containing "\", "/" or ":" is
                    ' taken as a path and left as it is, and "mono" is never joined, so it is
                    ' started by name alone.
                    If fname <> "mono" Then
                        If InStr(fname, "\") > 0 Or InStr(fname, "/") > 0 Or InStr(fname, ":") > 0 Then
                        ElseIf directory.Trim.EndsWith("/") Then
                            ' A directory ending in "/" is concatenated directly. Otherwise a "/"
                            ' is inserted and the result goes through FixPath.
                            fname = directory & file
                        ElseIf directory <> "" Then
                            fname = FixPath(directory & "/" & file)
                        End If
                    End If
                End If
                psi.FileName = fname
                If params IsNot Nothing Then
                    psi.Arguments = params
                End If
                ' When no directory is given, the process runs in the scripts folder under the
                ' install path.
                If directory Is Nothing Then
                    psi.WorkingDirectory = FixPath(Scheduler.Global_Vars2.gExePath & "\scripts")
                Else
                    psi.WorkingDirectory = directory
                End If
                proc = Process.Start(psi)
                ' When the arguments mention HS4Sentry, the new process id is kept in
                ' HS4SentryProcessID.
                If params IsNot Nothing AndAlso params.Contains("HS4Sentry") Then HS4SentryProcessID = proc.Id
            Catch ex As Exception
                WriteMon("Warning", "Starting application " & file & " :" & ex.Message)
            End Try
        End Sub
    End Class

    ''' <summary>
    ''' Payload shape of a webhook post: a type string plus one device record.
    ''' </summary>
    Private Class webhookpostdata
        Public [type] As String = ""
        Public data As New webhookdevice
    End Class

    Private Class webhookdevice
        Public ref As Integer
        Public name As String = ""
        Public location As String = ""
        Public location2 As String = ""
        Public value As Double
        Public status As String
        Public last_change As DateTime
    End Class

    ''' <summary>
    ''' One flag per date part, set when that part matches any value.
    ''' </summary>
    Public Class DateWildcards
        Public AnyDay As Boolean
        Public AnyMonth As Boolean
        Public AnyYear As Boolean
    End Class

    ''' <summary>
    ''' Runs GetURLReal on its own thread. Callers set the public fields, call GetURL, then poll
    ''' done before reading rval. A Thread can be started only once, so each instance serves a
    ''' single request.
    ''' </summary>
    Public Class GetURLHelper
        Private urlthread As New Thread(AddressOf GetURLProc)
        Public host_str As String
        Public page As String
        Public strip_tags As Boolean
        Public port As Integer
        Public done As Boolean = False
        Public rval As String
        Public UTF8 As Boolean = False

        Public Sub GetURL()
            urlthread.Name = "GetURL Helper"
            urlthread.Start()
        End Sub

        Private Sub GetURLProc()
            rval = GetURLReal(host_str, page, strip_tags, port, UTF8)
            done = True
        End Sub
    End Class

    Public Class SearchResult
        Public WhereFrom As String = ""
        Public dv As Scheduler.Classes.DeviceClass = Nothing
        Public ev As Scheduler.Classes.EventClass = Nothing
    End Class

    Public Class Err
        Public Shared Number As Integer = 0
        Public Shared Erl As Integer = 0
        Public Shared Description As String = ""

        Public Shared Sub Clear()
        End Sub

        Public Shared Sub Raise(ByVal p1 As String, ByVal p2 As String, ByVal p3 As String)
        End Sub
    End Class

    Public Class Application
        Public Shared Sub DoEvents()
        End Sub
    End Class

    ''' <summary>
    ''' Downloads a URL asynchronously into data. busy is True from the start of DownloadData until
    ''' the download completes or fails to start, so callers poll busy.
    ''' </summary>
    Private Class MyWebDownloadFile
        Public data As Byte() = Nothing
        Public busy As Boolean = False
        Private WithEvents wc As System.Net.WebClient

        Public Sub Cancel()
            wc.CancelAsync()
        End Sub

        Public Sub DownloadData(ByVal url As String)
            Try
                busy = True
                Dim target As Uri
                Dim fullurl As String = url
                Dim pos As Integer
                Dim has_credentials As Boolean
                Dim hostpart As String
                Dim user As String = ""
                Dim pass As String = ""
                If InStr(UCase(fullurl), "HTTP") = 0 Then fullurl = "HTTP://" & fullurl
                pos = InStr(fullurl, "//")
                hostpart = Mid(fullurl, pos + 2)
                ' Credentials embedded before "@" are moved into a NetworkCredential and cut out
                ' of the URL. For user:pass@host/path, hostpart becomes "user:pass" and MidString
                ' reads fields 1 and 2 from it. The URL then keeps its scheme plus everything
                ' after the first "@".
                pos = InStr(hostpart, "@")
                If pos = 0 Then
                    has_credentials = False
                Else
                    has_credentials = True
                    hostpart = Mid(hostpart, 1, pos - 1)
                    user = MidString(hostpart, 1, ":")
                    pass = MidString(hostpart, 2, ":")
                    pos = InStr(fullurl, "@")
                    fullurl = Left(fullurl, InStr(fullurl, "//") + 1) & Mid(fullurl, pos + 1)
                End If
                If has_credentials Then wc.Credentials = New System.Net.NetworkCredential(user, pass, "")
                target = New Uri(fullurl)
                wc.DownloadDataAsync(target)
            Catch ex As Exception
                busy = False
            End Try
        End Sub

        Public Sub New()
            wc = New System.Net.WebClient()
            AddHandler wc.DownloadDataCompleted, AddressOf DownloadCompleted
        End Sub

        ''' <summary>
        ''' e.Result throws when the download failed or was cancelled. busy is cleared either way,
        ''' and on failure data keeps its previous value.
        ''' </summary>
        Private Sub DownloadCompleted(ByVal sender As Object, ByVal e As System.Net.DownloadDataCompletedEventArgs)
            Try
                data = e.Result
                busy = False
            Catch ex As Exception
                busy = False
            End Try
        End Sub
    End Class

    Public Class NumericComparer
        Implements IComparer

        ''' <summary>
        ''' Returns -1 when either argument is not a string. Two strings are ordered by
        ''' StringLogicalComparer.Compare.
        ''' </summary>
        Public Function Compare(ByVal x As Object, ByVal y As Object) As Integer Implements IComparer.Compare
            If Not (TypeOf x Is String) OrElse Not (TypeOf y Is String) Then
                Return -1
            End If
            Return StringLogicalComparer.Compare(CStr(x), CStr(y))
        End Function
    End Class

    Partial Public Class StringLogicalComparer
    End Class

#End Region

End Module
End Namespace
