Imports System.IO
Imports System.IO.Compression
Imports System.Net.Http
Imports System.Text
Imports System.Threading
Imports HomeSeer.PluginSdk
Imports HomeSeerAPI
Imports Newtonsoft
Imports Scheduler

Namespace SyvoNia
''' <summary>
''' Creates, lists, prunes and prepares restores of zipped configuration backups, which are kept in
''' a local folder or sent to the MyHS cloud. Init loads the settings. CheckTimeToBackup uses them
''' on each call to decide whether a local or cloud run is due, and then calls BackupConfigStart,
''' which runs BackupConfigProc on a new thread. That worker zips the Data, Config, scripts and
''' Media folders into a work folder, packs them into one dated zip with a JSON descriptor and, for
''' cloud runs, moves both to an uploads folder. On the restore side, the listing methods read those
''' descriptors or the cloud file list, and RestorePrep or RestorePrepCloud unpacks a chosen zip
''' into RestoreConfig on a worker thread, reporting progress and errors through shared properties
''' rather than return values.
''' </summary>
Public Class BackupManager
    ''' <summary>
    ''' Carries the local flag into BackupConfigProc, because Thread.Start passes the worker a
    ''' single object argument.
    ''' </summary>
    Private Structure thread_parms
        Dim local As Boolean
    End Structure
    ''' <summary>
    ''' Each setting is parsed in its own Try, so a value that fails CDate, CBool or CInt leaves
    ''' only that global at its previous value while the others still load.
    ''' </summary>
    Public Shared Sub Init()
        Try
            ' Only the hour and minute of this value are used later, in CheckTimeToBackup and
            ' auto_backup_time.
            gAutoBackupStartTime = CDate(GetConfigSetting("HomeSeer", "Settings", "gAutoBackupStartTime", "3:00").Trim)
        Catch ex As Exception
        End Try
        Try
            gAutoBackup = CBool(GetConfigSetting("HomeSeer", "Settings", "gAutoBackup", "True").Trim)
        Catch ex As Exception
        End Try
        Try
            gAutoCloudBackup = CBool(GetConfigSetting("HomeSeer", "Settings", "gAutoCloudBackup", "False").Trim)
        Catch ex As Exception
        End Try
        Try
            gAutoBackupDays = CInt(GetConfigSetting("HomeSeer", "Settings", "gAutoBackupDays", "127").Trim)
        Catch ex As Exception
        End Try
        Try
            gAutoBackupFolder = GetConfigSetting("HomeSeer", "Settings", "gAutoBackupFolder", "default").Trim
        Catch ex As Exception
        End Try
        Try
            gAutoBackupMaxToKeep = CInt(GetConfigSetting("HomeSeer", "Settings", "gAutoBackupMaxToKeep", "3").Trim)
        Catch ex As Exception
        End Try
    End Sub
    ''' <summary>
    ''' Returns the folder with a trailing separator, so callers can append a bare file name.
    ''' force_default, or a setting of "default" in any letter case, selects the html\backups folder
    ''' under gExePath.
    ''' </summary>
    Public Shared Function BackupFolder(Optional ByVal force_default As Boolean = False) As String
        If force_default = True Or gAutoBackupFolder.ToLower = "default" Then
            Return FixPath(gExePath & "\html\backups\")
        Else
            Dim auto_folder As String = gAutoBackupFolder
            ' A user folder such as D:\bk becomes D:\bk\ here. Without this, BackupFolder & name
            ' would run the folder and the file name together.
            If auto_folder.EndsWith("\") = False And auto_folder.EndsWith("/") = False Then
                auto_folder = auto_folder & "\"
            End If
            Return FixPath(auto_folder)
        End If
    End Function
    ''' <summary>
    ''' The parameter is ignored: the result is always the default html\backups path.
    ''' </summary>
    Public Shared Function BackupFolderDefault(Optional ByVal force_default As Boolean = False) As String
        Return FixPath(gExePath & "\html\backups\")
    End Function
    ''' <summary>
    ''' These shared properties are set by the worker threads in this class: backup_status moves
    ''' from "Ready" to "Running" and then to "Completed OK" or a failure text, and backup_progress
    ''' steps from 0 to 100.
    ''' </summary>
    Public Shared Property backup_status() As String = "Ready"
    Public Shared Property restore_error() As String = ""
    Public Shared Property backup_progress() As Integer
    Public Shared Property backup_is_running() As Boolean
    ''' <summary>
    ''' The "t" format gives the current culture's short time pattern, so only the hour and minute
    ''' are shown.
    ''' </summary>
    Public Shared Function auto_backup_time() As String
        Return gAutoBackupStartTime.ToString("t")
    End Function
    ''' <summary>
    ''' Scans only the currently selected backup folder and returns the newest zip creation time,
    ''' converted implicitly to a string.
    ''' </summary>
    Public Shared Function last_local_backup() As String
        Try
            ' check if the folder exists
            If Directory.Exists(BackupFolder) = False Then
                WriteMon(Logging.ELogType.Warning, "HomeSeer", "The selected backup folder does not exist or is offline")
                Return "Error accessing backup folder"
            End If
            Dim fileEntries As IEnumerable(Of String) = Directory.EnumerateFiles(BackupFolder, "*.zip")
            ' This starts at DateTime's default value, so any real file is newer. With no zips at
            ' all, that default value is what gets returned.
            Dim last_backup As DateTime
            ' check each file in backup folder and if it is newer than the current last backup time add it
            For Each backup_file As String In fileEntries
                Dim file_time As DateTime
                file_time = File.GetCreationTime(backup_file)
                If file_time > last_backup Then
                    last_backup = file_time
                End If
            Next
            ' return the last backup time
            Return last_backup
        Catch ex As Exception
            WriteMon(Logging.ELogType.Error, "HomeSeer", "Unable to access the backup files to determine the last backup time: " & ex.Message)
            Return "Error accessing backup folder"
        End Try
    End Function
    ''' <summary>
    ''' Also stores the fetched list in CloudBackupFilesList, which GetCloudRestoreList reads
    ''' afterwards. The cloud dates must therefore be requested before the times for one day.
    ''' </summary>
    Public Shared Function available_cloud_restore_dates() As String
        ' this returns a string suitable to be handed back to the HS4 web control functions.
        ' it is a list of the dates for which there are backup files to restore, {[yyyy,m,d],[yyyy,m,d],...}
        ' we only support getting really recent backups from the cloud as how else would there be anything on the cloud?
        Try
            Dim date_collection As New Dictionary(Of String, String)
            ' Without a MyHS connection, the empty form is returned, the same result the outer
            ' Catch falls through to.
            If MyHSIsConnected = False Or myhs Is Nothing Then
                Return "disable: []"
            End If
            ' This is a request to the MyHS connection, and its result replaces the shared list
            ' used by GetCloudRestoreList.
            CloudBackupFilesList = myhs.MyHSConnection.BackupFilesListRequest
            For Each bkupfile As ConnectionInfo.BackupFilesListItem In CloudBackupFilesList.files
                ' build and add item to collection if not already in it
                Try
                    ' The month is written zero-based: a March file gives "[year,2,day]". The
                    ' Dictionary keeps one entry per calendar day, however many files share it.
                    Dim date_entry As String = "[" & bkupfile.filedate.Year.ToString & "," & bkupfile.filedate.Month - 1.ToString & "," & bkupfile.filedate.Day.ToString & "]"
                    If date_collection.ContainsKey(date_entry) = False Then
                        date_collection.Add(date_entry, date_entry)
                    End If
                Catch ex As Exception

                End Try
            Next
            ' Produces "disable: [true," followed by the comma-joined day entries and a closing
            ' bracket.
            Return "disable: [true," + String.Join(",", date_collection.Select(Function(x) x.Key)) + "]"
        Catch ex As Exception
        End Try
        Return "disable: []"
    End Function
    ''' <summary>
    ''' Reads JSON descriptors rather than zip names. The selected folder is scanned first, then the
    ''' default folder when that is a different path, and both feed one de-duplicated set of days.
    ''' </summary>
    Public Shared Function available_restore_dates() As String
        ' this returns a string suitable to be handed back to the HS4 web control functions.
        ' it is a list of the dates for which there are backup files to restore, {[yyyy,m,d],[yyyy,m,d],...}
        Try

            Dim date_collection As New Dictionary(Of String, String)

            ' Only descriptor files are enumerated. A zip without a matching .json never shows up
            ' as a restore date.
            Dim fileEntries As IEnumerable(Of String) = Directory.EnumerateFiles(BackupFolder, "*.json")
            Dim backupstr As String
            Dim json_data As VELBEVAN.FoscamFinder.FileDesc
            ' These settings match the ones GetRestoreList uses, so both methods read the same
            ' descriptors the same way.
            Dim JsonSerializerSettingsX As New Newtonsoft.Json.JsonSerializerSettings
            JsonSerializerSettingsX.TypeNameHandling = Newtonsoft.Json.TypeNameHandling.Auto
            JsonSerializerSettingsX.NullValueHandling =
                               Newtonsoft.Json.NullValueHandling.Ignore
            JsonSerializerSettingsX.DefaultValueHandling =
                                            Newtonsoft.Json.DefaultValueHandling.Ignore

            For Each backup_file As String In fileEntries
                Try
                    ' load the associated file descriptor 
                    backupstr = File.ReadAllText(backup_file)
                    json_data = Newtonsoft.Json.JsonConvert.DeserializeObject(Of VELBEVAN.FoscamFinder.FileDesc)(backupstr, JsonSerializerSettingsX)
                    ' A descriptor whose zip has been deleted, for example by PruneBackups, is
                    ' skipped, so only days that can still be restored are offered.
                    If File.Exists(BackupFolder() & json_data.Filename) = False Then
                        Continue For
                    End If
                    ' The day is built in the same zero-based month form as the cloud list.
                    Try
                        ' build and add item to collection if not already in it
                        Dim date_entry As String = "[" & json_data.BackupDate.Year.ToString & "," & json_data.BackupDate.Month - 1.ToString & "," & json_data.BackupDate.Day.ToString & "]"
                        If date_collection.ContainsKey(date_entry) = False Then
                            date_collection.Add(date_entry, date_entry)
                        End If
                    Catch ex As Exception

                    End Try

                Catch ex As Exception

                End Try
            Next
            ' out HS4 backup folder if are not using the HS4 default folder
            If BackupFolder() <> BackupFolder(True) Then
                ' The same scan is repeated for the default folder. Uploaded and cloud-downloaded
                ' files land there even when a custom folder is configured.
                fileEntries = Directory.EnumerateFiles(BackupFolder(True), "*.json")
                For Each backup_file As String In fileEntries
                    Try
                        ' load the associated file descriptor 
                        backupstr = File.ReadAllText(backup_file)
                        json_data = Newtonsoft.Json.JsonConvert.DeserializeObject(Of VELBEVAN.FoscamFinder.FileDesc)(backupstr, JsonSerializerSettingsX)
                        If File.Exists(BackupFolder(True) & json_data.Filename) = False Then
                            Continue For
                        End If
                        Try
                            ' build and add item to collection if not already in it
                            Dim date_entry As String = "[" & json_data.BackupDate.Year.ToString & "," & json_data.BackupDate.Month - 1.ToString & "," & json_data.BackupDate.Day.ToString & "]"
                            If date_collection.ContainsKey(date_entry) = False Then
                                date_collection.Add(date_entry, date_entry)
                            End If
                        Catch ex As Exception

                        End Try
                    Catch ex As Exception

                    End Try
                Next
            End If
            ' Any failure of the whole scan, such as a missing folder, is caught below and yields
            ' "disable: []".
            Return "disable: [true," + String.Join(",", date_collection.Select(Function(x) x.Key)) + "]"
        Catch ex As Exception

        End Try
        Return "disable: []"
    End Function
    ''' <summary>
    ''' One selectable restore: restore_time is the short time shown to the user and restore_file is
    ''' the bare zip name passed to RestorePrep or RestorePrepCloud.
    ''' </summary>
    Public Class restore_item
        Public restore_time As String = ""
        Public restore_file As String = ""
        Public Sub New(rtime As String, rfile As String)
            restore_time = rtime
            restore_file = rfile
        End Sub
    End Class

    ''' <summary>
    ''' This field is filled only by available_cloud_restore_dates. Until then it is Nothing.
    ''' </summary>
    Private Shared CloudBackupFilesList As ConnectionInfo.BackupFilesList
    ''' <summary>
    ''' Matches cloud files on the calendar day of restore_date. If the cloud list was never
    ''' fetched, the Nothing reference throws inside the Try and an empty list is returned.
    ''' </summary>
    Public Shared Function GetCloudRestoreList(restore_date As Date) As List(Of restore_item)
        Dim restore_list As New List(Of restore_item)()
        Try
            For Each backupfile In CloudBackupFilesList.files
                Try
                    ' This compares the real month number, unlike the zero-based form in the date
                    ' strings. A date picked back from the calendar is expected as a normal Date.
                    If restore_date.Year = backupfile.filedate.Year And
                restore_date.Month = backupfile.filedate.Month And
                    restore_date.Day = backupfile.filedate.Day Then
                        restore_list.Add(New restore_item(backupfile.filedate.ToString("t"), backupfile.filename))
                    End If
                Catch ex As Exception

                End Try


            Next

        Catch ex As Exception

        End Try
        Return restore_list

    End Function
    ''' <summary>
    ''' Collects the times and file names of local backups taken on restore_date's calendar day,
    ''' from the selected folder and then from the default folder. A descriptor that fails to read
    ''' or parse is skipped on its own.
    ''' </summary>
    Public Shared Function GetRestoreList(restore_date As Date) As List(Of restore_item)
        Dim restore_list As New List(Of restore_item)()
        Try


            ' get all descriptor files from selected backup directory
            Dim backupstr As String
            Dim json_data As VELBEVAN.FoscamFinder.FileDesc
            Dim fileEntries As IEnumerable(Of String) = Directory.EnumerateFiles(BackupFolder, "*.json")
            Dim JsonSerializerSettingsX As New Newtonsoft.Json.JsonSerializerSettings
            JsonSerializerSettingsX.TypeNameHandling = Newtonsoft.Json.TypeNameHandling.Auto
            JsonSerializerSettingsX.NullValueHandling =
                               Newtonsoft.Json.NullValueHandling.Ignore
            JsonSerializerSettingsX.DefaultValueHandling =
                                            Newtonsoft.Json.DefaultValueHandling.Ignore


            For Each backup_file As String In fileEntries
                Try
                    ' load the associated file descriptor 
                    backupstr = File.ReadAllText(backup_file)
                    json_data = Newtonsoft.Json.JsonConvert.DeserializeObject(Of VELBEVAN.FoscamFinder.FileDesc)(backupstr, JsonSerializerSettingsX)
                    ' The zip named in the descriptor must still sit in the same folder as the
                    ' descriptor, or the entry is left out.
                    If File.Exists(BackupFolder() & json_data.Filename) = False Then
                        Continue For
                    End If
                    Try
                        ' Only year, month and day are compared, so a backup at 23:59 and one at
                        ' 00:01 land on different days.
                        If restore_date.Year = json_data.BackupDate.Year And
                    restore_date.Month = json_data.BackupDate.Month And
                        restore_date.Day = json_data.BackupDate.Day Then
                            restore_list.Add(New restore_item(json_data.BackupDate.ToString("t"), json_data.Filename))
                        End If
                    Catch ex As Exception

                    End Try

                Catch ex As Exception

                End Try
            Next
            ' out HS4 backup folder if are not using the HS4 default folder
            If BackupFolder() <> BackupFolder(True) Then
                ' Entries found here are appended after those from the selected folder. A file
                ' present in both folders appears twice.
                fileEntries = Directory.EnumerateFiles(BackupFolder(True), "*.json")
                For Each backup_file As String In fileEntries
                    Try
                        ' load the associated file descriptor 
                        backupstr = File.ReadAllText(backup_file)
                        json_data = Newtonsoft.Json.JsonConvert.DeserializeObject(Of VELBEVAN.FoscamFinder.FileDesc)(backupstr, JsonSerializerSettingsX)
                        If File.Exists(BackupFolder(True) & json_data.Filename) = False Then
                            Continue For
                        End If
                        Try
                            If restore_date.Year = json_data.BackupDate.Year And
                    restore_date.Month = json_data.BackupDate.Month And
                        restore_date.Day = json_data.BackupDate.Day Then
                                restore_list.Add(New restore_item(json_data.BackupDate.ToString("t"), json_data.Filename))
                            End If
                        Catch ex As Exception

                        End Try
                    Catch ex As Exception

                    End Try
                Next
            End If
        Catch ex As Exception

        End Try
        Return restore_list
    End Function
    ''' <summary>
    ''' Returns an empty string when a worker thread was started or when setup threw. A non-empty
    ''' message comes back only when backup_is_running is already set. local False means a cloud
    ''' backup.
    ''' </summary>
    Public Shared Function BackupConfigStart(ByVal local As Boolean) As String
        Try
            WriteMon(Logging.ELogType.Info, "HomeSeer", "Data backup has started, events will not run while backup is running")
            ' backup_is_running is set by BackupConfigProc itself once it passes the disk space
            ' check, not here.
            If backup_is_running = True Then
                WriteMon(Logging.ELogType.Info, "HomeSeer", "A data backup is already running, backup not started.")
                Return "A back up is already in progress"
            End If
            Dim th_parms As thread_parms
            th_parms.local = local
            ' The backup runs on its own thread, so this call returns at once and the caller
            ' follows backup_status and backup_progress.
            Dim BackupThread = New Thread(AddressOf BackupConfigProc)
            BackupThread.Start(th_parms)
        Catch ex As Exception
            WriteMon(Logging.ELogType.Error, "HomeSeer", "Error in setting up for backup: " & ex.Message)
        End Try
        Return ""
    End Function
    ''' <summary>
    ''' Set when a cloud backup was due but subscription data could not be read. While it is set,
    ''' the next call on a day the interval allows starts the cloud backup at any time of day.
    ''' </summary>
    Private Shared CloudBackupPending As Boolean
    ''' <summary>
    ''' Starts a backup only when TimeCheck's hour and minute equal the configured time, so a check
    ''' that skips that minute misses that day's run. A local backup due in the same minute takes
    ''' precedence, and no cloud check is made then.
    ''' </summary>
    Public Shared Sub CheckTimeToBackup(ByVal TimeCheck As Date)
        Dim is_local_backup As Boolean
        Try
            Dim do_backup As Boolean = False
            ' first check for local backup
            If gAutoBackup = False And gAutoCloudBackup = False Then Exit Sub
            ' check for local backup settings
            If gAutoBackup Then
                ' DayOfWeek selects which BACK_DAYS flag is tested against the gAutoBackupDays bit
                ' mask.
                Select Case TimeCheck.DayOfWeek
                    Case DayOfWeek.Monday
                        ' The And here is bitwise. Any nonzero result converts to True, so the
                        ' backup is allowed whenever this day's bit is set in the mask.
                        If gAutoBackupDays And BACK_DAYS.BACKUP_DAY_MON Then
                            do_backup = True
                        End If

                    Case DayOfWeek.Tuesday
                        If gAutoBackupDays And BACK_DAYS.BACKUP_DAY_TUE Then
                            do_backup = True
                        End If

                    Case DayOfWeek.Wednesday
                        If gAutoBackupDays And BACK_DAYS.BACKUP_DAY_WED Then
                            do_backup = True
                        End If

                    Case DayOfWeek.Thursday
                        If gAutoBackupDays And BACK_DAYS.BACKUP_DAY_THU Then
                            do_backup = True
                        End If

                    Case DayOfWeek.Friday
                        If gAutoBackupDays And BACK_DAYS.BACKUP_DAY_FRI Then
                            do_backup = True
                        End If

                    Case DayOfWeek.Saturday
                        If gAutoBackupDays And BACK_DAYS.BACKUP_DAY_SAT Then
                            do_backup = True
                        End If

                    Case DayOfWeek.Sunday
                        If gAutoBackupDays And BACK_DAYS.BACKUP_DAY_SUN Then
                            do_backup = True
                        End If
                End Select
                If do_backup Then
                    ' The day matched but the minute did not, so do_backup is cleared here to keep
                    ' it from falling through to the final start.
                    If gAutoBackupStartTime.Hour = TimeCheck.Hour And gAutoBackupStartTime.Minute = TimeCheck.Minute Then
                        is_local_backup = True
                        WriteMon(Logging.ELogType.Info, "HomeSeer", "Scheduled local backup has started.")
                    Else
                        do_backup = False
                    End If
                End If

            End If
            ' check for cloud backup settings
            If gAutoCloudBackup And is_local_backup = False And gMyHomeSeerEnabled = True Then
                ' Without a MyHS connection, only a warning is logged. CloudBackupPending is not
                ' set on this path.
                If MyHSIsConnected And myhs IsNot Nothing Then
                    ' One forced subscription request is made before giving up for this call.
                    If myhs.MyHSConnection.SubscriptionReturn Is Nothing Then
                        ' retry getting subscripton information
                        myhs.MyHSConnection.SubscriptionRequest(True)
                        ' if still nothing, abort backup
                        If myhs.MyHSConnection.SubscriptionReturn Is Nothing Then
                            WriteMon(Logging.ELogType.Warning, "HomeSeer", "Unable to perform cloud backup as subscription information is not available, check your MyHS account, will try again later.")
                            ' The flag makes a later call on an allowed day run the cloud backup
                            ' straight away, without waiting for the configured minute.
                            CloudBackupPending = True
                            Exit Sub
                        End If
                    End If
                    Dim backup_interval As ConnectionInfo.eBackupInterval
                    Dim backup_interval_time As String = ""
                    Try
                        backup_interval = myhs.MyHSConnection.SubscriptionReturn.BackupInterval
                    Catch ex As Exception
                        WriteMon(Logging.ELogType.Warning, "HomeSeer", "Unable to perform cloud backup as subscription information for the backup interval is not available, check your MyHS account")
                        Exit Sub
                    End Try
                    Try
                        backup_interval_time = myhs.MyHSConnection.SubscriptionReturn.BackupIntervalTime
                    Catch ex As Exception
                        WriteMon(Logging.ELogType.Warning, "HomeSeer", "Unable to perform cloud backup as subscription information for the backup interval time is not available, check your MyHS account")
                        Exit Sub
                    End Try

                    ' see if we should run a cloud backup today based on the backup interval
                    Select Case backup_interval
                        ' For a daily interval, any day qualifies and only the time check below
                        ' still applies.
                        Case ConnectionInfo.eBackupInterval.Daily
                            do_backup = True
                        Case ConnectionInfo.eBackupInterval.Monthly
                            ' BackupIntervalValue is compared with the day of the month, so a
                            ' value of 15 runs only on the 15th.
                            If TimeCheck.Day = myhs.MyHSConnection.SubscriptionReturn.BackupIntervalValue Then
                                ' do backup if right day of month
                            Else
                                Exit Sub
                            End If
                        Case ConnectionInfo.eBackupInterval.Weekly
                            ' DayOfWeek is numbered from Sunday as 0, so a BackupIntervalValue of
                            ' 1 selects Mondays.
                            If TimeCheck.DayOfWeek = myhs.MyHSConnection.SubscriptionReturn.BackupIntervalValue Then
                                ' do backup if right day of week
                            Else
                                Exit Sub
                            End If
                    End Select
                    ' see if we've already backed up today and we're just waiting for a successful connection, run the cloud backup
                    If CloudBackupPending Then
                        ' The pending flag is cleared before the start, so it triggers at most one
                        ' catch-up run.
                        CloudBackupPending = False
                        do_backup = True
                    Else
                        ' see if it is the right time to run the cloud backup'
                        Dim BackupIntervalTime As DateTime
                        ' The subscription time string must parse as a DateTime. Only its hour and
                        ' minute are compared with TimeCheck.
                        If DateTime.TryParse(backup_interval_time, BackupIntervalTime) Then
                            If TimeCheck.Hour = BackupIntervalTime.Hour And TimeCheck.Minute = BackupIntervalTime.Minute Then
                                ' do backup if the right time of day
                                WriteMon(Logging.ELogType.Info, "HomeSeer", "Scheduled cloud backup has started.")
                                do_backup = True
                            Else
                                Exit Sub
                            End If
                        Else
                            WriteMon(Logging.ELogType.Warning, "HomeSeer", "Unable to perform cloud backup as subscription information for the backup interval time is not valid, check your MyHS account.")
                            Exit Sub
                        End If
                    End If
                Else
                    ' do_backup stays False here, because the local branch either did not run or
                    ' cleared it.
                    WriteMon(Logging.ELogType.Warning, "HomeSeer", "MyHS is not available, maybe not connected, not attempting check if a cloud backup should be performed, will try again later.")
                End If
            End If

            ' is_local_backup is True only for a scheduled local run. Otherwise this is a cloud
            ' run, and BackupConfigProc then aims for the uploads folder.
            If do_backup = True Then
                Dim startmsg As String = BackupConfigStart(is_local_backup)
                If startmsg <> "" Then
                    WriteMon(Logging.ELogType.Warning, "HomeSeer", "Scheduled backup did not run, see log for errors")
                End If
            End If
        Catch ex As Exception
            WriteMon(Logging.ELogType.Error, "HomeSeer", "Scheduled backup did not run: " & ex.Message)
        End Try
    End Sub
    ''' <summary>
    ''' Restore state is shared across threads: restore_File holds the requested name, and
    ''' restore_prep_progress runs from 10 to 100, dropping to 0 when restore_error is set.
    ''' </summary>
    Public Shared Property restore_File() As String = ""
    Public Shared Property restore_prep_progress() As Integer
    Public Shared Property upload_file_complete() As Boolean
    ''' <summary>
    ''' Starts the cloud download and unpack on a worker thread. Unlike RestorePrep, it leaves
    ''' restore_prep_progress unchanged until RestorePrepProc runs.
    ''' </summary>
    Public Shared Sub RestorePrepCloud(BackupFile As String)
        restore_error = ""
        restore_File = BackupFile
        Dim RestoreThread = New Thread(AddressOf RestorePrepCloudProc)
        RestoreThread.Start()
    End Sub
    ''' <summary>
    ''' Kept at class level so other code can read the state of the running download.
    ''' </summary>
    Friend Shared DownloadProcess As WebDownloadFileWithProgress
    ''' <summary>
    ''' Asks MyHS to prepare the file, downloads it into the default backups folder, then runs
    ''' RestorePrepProc on this same thread. If the prep response is not OK, the method ends without
    ''' setting restore_error.
    ''' </summary>
    Private Shared Sub RestorePrepCloudProc()
        Try
            Dim ok As ConnectionInfo.eBackupFilePrepResponse

            ' The bare cloud file name is sent. It is reused below for the download URL and the
            ' local target name.
            ok = myhs.MyHSConnection.BackupFilePrepRequest(restore_File)
            If ok = ConnectionInfo.eBackupFilePrepResponse.OK Then
                DownloadProcess = New WebDownloadFileWithProgress
                ' get tunnel server location from subscription info
                Dim tunnelserver As String
                If myhs.MyHSConnection.SubscriptionReturn Is Nothing Then
                    WriteMon(Logging.ELogType.Error, "HomeSeer", "Unable to download backup file, subscription info not available.")
                    Exit Sub
                End If
                tunnelserver = myhs.MyHSConnection.SubscriptionReturn.TunnelServer
                ' The target is gExePath\html\backups, the same folder BackupFolder(True) returns.
                ' That lets RestorePrepProc find the file by its bare name.
                DownloadProcess.DownloadData("https://" & tunnelserver & "/files/" & restore_File & "?backupfilerequest=" & restore_File, "", "", gExePath & "\html\backups\" & restore_File)
                ' Waits by polling the busy flag every 10 ms. This blocks only the worker thread,
                ' not the caller of RestorePrepCloud.
                Do
                    System.Threading.Thread.Sleep(10)
                Loop While DownloadProcess.busy = True
                ' download is complete, do same thing as if user had just uploaded this file from their system
                RestorePrepProc()
            End If

        Catch ex As Exception
            restore_error = "Error downloading backup file: " & ex.Message
            WriteMon(Logging.ELogType.Error, "HomeSeer", "Downloading backup file: " & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Starts unpacking a local or uploaded backup on a worker thread. Setting progress to 10 first
    ''' shows the request was accepted before the thread runs.
    ''' </summary>
    Public Shared Sub RestorePrep(ByVal BackupFile As String)
        restore_error = ""
        restore_File = BackupFile
        ' A progress of 0 together with a non-empty restore_error signals failure to whoever polls
        ' these properties.
        restore_prep_progress = 10
        Dim RestoreThread = New Thread(AddressOf RestorePrepProc)
        RestoreThread.Start()
    End Sub
    ''' <summary>
    ''' Copies the chosen zip into RestoreConfig and expands it and its inner Data, Config, scripts
    ''' and Media zips into subfolders. Each failure sets restore_error and resets progress to 0.
    ''' </summary>
    Public Shared Sub RestorePrepProc()
        Dim backup_file As String = restore_File
        ' delete the working directory if it exists
        Try
            ' ExtractToDirectory throws when a target file already exists. Clearing the folder
            ' first is what lets a second restore prep succeed.
            Directory.Delete(FixPath(gExePath & "\RestoreConfig"), True)
        Catch ex As Exception
        End Try

        ' if not a full path (no drive letter or root backslash) then the file is in our default backup folder
        If backup_file.Contains("\") = False And backup_file.Contains("/") = False Then
            ' A bare name such as a backup zip name is looked up in the selected folder first. If
            ' it is not there, the next step retries it in the default folder.
            backup_file = BackupFolder(False) & restore_File
        End If
        If File.Exists(backup_file) Then
            ' if it exists continue
        Else
            ' maybe the file is in the HS4 default backup directory, so check there
            backup_file = BackupFolder(True) & restore_File
        End If

        ' The file was not found in the selected folder or in the default one.
        If File.Exists(backup_file) = False Then
            restore_error = "Cannot find file: " & backup_file
            restore_prep_progress = 0
            Exit Sub
        End If

        ' make the Restore directory if it does not exist
        If Directory.Exists(FixPath(gExePath & "\RestoreConfig")) = False Then
            Try
                Directory.CreateDirectory(FixPath(gExePath & "\RestoreConfig"))
            Catch ex As Exception
                restore_error = "Error creating directory: " & ex.Message
                restore_prep_progress = 0
                Exit Sub
            End Try
        End If

        ' copy the backup file to our RestoreConfig folder
        Try
            ' The copy keeps only the file name, so the outer zip sits at RestoreConfig\<name> and
            ' overwrites any earlier copy.
            File.Copy(backup_file, FixPath(gExePath & "\RestoreConfig\" & Path.GetFileName(backup_file)), True)
        Catch ex As Exception
            WriteMon("Error", "Copying restore file to its destination: " & ex.Message, "", 0, "HomeSeer", 0, True, 0, 0)
            restore_error = "Copying restore file to its destination: " & ex.Message
            restore_prep_progress = 0
            Exit Sub
        End Try
        restore_prep_progress = 20

        ' unzip the restore file to the Restore directory
        Try
            ' The outer zip holds the inner archives that BackupConfigProc packed: Data.zip,
            ' Config.zip, scripts.zip and, when present, Media.zip.
            System.IO.Compression.ZipFile.ExtractToDirectory(FixPath(gExePath & "\RestoreConfig\" & Path.GetFileName(backup_file)), FixPath(gExePath & "\RestoreConfig\"))
            restore_prep_progress = 30
            ' unzip the Data,Config, Media and scripts folders that were in the main backup
            System.IO.Compression.ZipFile.ExtractToDirectory(FixPath(gExePath & "\RestoreConfig\Data.zip"), FixPath(gExePath & "\RestoreConfig\Data"))
            restore_prep_progress = 50
            ' Data, Config and scripts zips are required. If any is missing, the exception aborts
            ' the prep with an unzip error.
            System.IO.Compression.ZipFile.ExtractToDirectory(FixPath(gExePath & "\RestoreConfig\Config.zip"), FixPath(gExePath & "\RestoreConfig\Config"))
            restore_prep_progress = 70
            System.IO.Compression.ZipFile.ExtractToDirectory(FixPath(gExePath & "\RestoreConfig\scripts.zip"), FixPath(gExePath & "\RestoreConfig\scripts"))
            ' BackupConfigProc may produce no Media.zip, so it is extracted only when it exists.
            If File.Exists(FixPath(gExePath & "\RestoreConfig\Media.zip")) Then
                ' do not try to extract empty Media folder, if no files in media folder then the folder won't exist
                System.IO.Compression.ZipFile.ExtractToDirectory(FixPath(gExePath & "\RestoreConfig\Media.zip"), FixPath(gExePath & "\RestoreConfig\Media"))
            End If
            restore_prep_progress = 80
            ' we leave the zip files on the directory as they are picked up by the restore running from the next reboot
            restore_prep_progress = 100
        Catch ex As Exception
            restore_error = "Error unzipping backup file: " & ex.Message
            WriteMon(Logging.ELogType.Error, "HomeSeer", "Error unzipping backup file: " & ex.Message)
            restore_prep_progress = 0
            Exit Sub
        End Try
        ' This is reached only on success, because every failure path above exits first.
        restore_prep_progress = 100
    End Sub
    ''' <summary>
    ''' Writes a descriptor beside a zip that arrived without one, so the restore listings can find
    ''' it. The date is the moment this runs, not when the zip was made, and md5sum and FileSize are
    ''' left empty.
    ''' </summary>
    Public Shared Sub CreateUploadfileJson(sDestFile As String, force_default_location As Boolean)
        Dim backup_file As String = BackupFolder(force_default_location) & sDestFile
        ' Replace acts on the whole path, so every ".zip" in it, including one inside a folder
        ' name, becomes ".json".
        backup_file = backup_file.Replace(".zip", ".json")
        Dim json_data As New VELBEVAN.FoscamFinder.FileDesc
        json_data.BackupDate = Date.Now()
        json_data.BackupType = VELBEVAN.FoscamFinder.BackupTypes.DATA
        json_data.Filename = sDestFile
        json_data.FileType = VELBEVAN.FoscamFinder.FileTypes.BACKUP
        json_data.LicenseID = clsRegister.GetLicenseID("hs4")
        json_data.md5sum = ""
        json_data.FileSize = 0
        Dim jsettings As New Newtonsoft.Json.JsonSerializerSettings
        jsettings.DateFormatHandling = Newtonsoft.Json.DateFormatHandling.IsoDateFormat
        Dim json_string = Newtonsoft.Json.JsonConvert.SerializeObject(json_data, jsettings)
        Try
            File.WriteAllText(backup_file, json_string)
        Catch ex As Exception

        End Try
    End Sub
    ''' <summary>
    ''' Deletes the oldest zips in the selected folder, by creation time, with their descriptors,
    ''' until no more than gAutoBackupMaxToKeep remain. At most ten files are removed per call.
    ''' </summary>
    Private Shared Sub PruneBackups()
        Dim prune_count As Integer
        Try
            While True
                Dim fileEntries As IEnumerable(Of String) = Directory.EnumerateFiles(BackupFolder, "*.zip")
                ' With a limit of 3 and 5 zips, two passes delete the two oldest, and the third
                ' pass finds 3 and stops.
                If fileEntries.Count <= gAutoBackupMaxToKeep Then
                    Exit While
                End If
                ' go to next oldest file, remove that one, repeat until we get down to max files backup files
                ' sanity check so we don't loop forever
                prune_count += 1
                ' The counter is raised before each deletion, so the eleventh pass exits and ten
                ' is the most removed in one call.
                If prune_count > 10 Then Exit While
                ' first get oldest file date
                Dim oldest_file_time As DateTime = DateTime.Now
                Dim oldest_file_name As String = ""
                For Each backup_file As String In fileEntries
                    Dim file_time As DateTime
                    file_time = File.GetCreationTime(backup_file)
                    If file_time < oldest_file_time Then
                        oldest_file_time = file_time
                        oldest_file_name = backup_file
                    End If
                Next
                ' now remove oldest file
                If oldest_file_name <> "" Then
                    ' A failed zip delete ends pruning entirely, so the next pass does not try the
                    ' same file again.
                    Try
                        File.Delete(oldest_file_name)
                    Catch ex As Exception
                        WriteMon(Logging.ELogType.Error, "HomeSeer", "Pruning backup files: " & ex.Message)
                        Exit While
                    End Try
                    ' try to delete the associated json file
                    Try
                        ' The descriptor shares the zip's base name. If it is missing, the failure
                        ' is ignored.
                        File.Delete(oldest_file_name.Replace(".zip", ".json"))
                    Catch ex As Exception

                    End Try

                End If
            End While
        Catch ex As Exception
            WriteMon(Logging.ELogType.Error, "HomeSeer", "Pruning backup files: " & ex.Message)
        End Try
    End Sub
    ''' <summary>
    ''' Runs one full backup on its own thread. th_parms.local True means a local backup that may be
    ''' pruned afterwards, and False means a cloud backup placed in the uploads folder. The started
    ''' and ended events are raised only once the disk check passes.
    ''' </summary>
    Private Shared Sub BackupConfigProc(th_parms As thread_parms)
        Try
            ' A result of -1 skips the space check. Anything else below 1000000000 stops the
            ' backup before any state is changed or any event is raised.
            Dim freedisk_space = GetFreeDiskSpace()
            Dim local As Boolean = False
            ' local here is the force_default argument for BackupFolder. A cloud run
            ' (th_parms.local False) writes to the default html\backups folder, whose path
            ' contains "backups" for the uploads rename further down.
            If th_parms.local = False Then local = True
            If freedisk_space < 1000000000 And freedisk_space <> -1 Then
                WriteMon(Logging.ELogType.Warning, "HomeSeer", "Cannot backup, not enough free space on drive")
                backup_status = "Cannot run, not enough drive space"
                Exit Sub
            End If
            backup_progress = 0
            ' Pauses the system for the whole backup. Both the success path and the Catch clear it
            ' again.
            gPauseSystem = True
            backup_status = "Running"
            backup_is_running = True

            ' capture how long the backup takes
            Dim mySW = New Stopwatch
            mySW.Start()

            ' Announces the start, then waits for hsiface.cbqueue to empty, checking every 10 ms
            ' and giving up after 30 seconds by the stopwatch, so queued callbacks can finish
            ' before files are read.
            BackupChangeEvent(Enums.eBackupChangeEvent.started)
            Do
                System.Threading.Thread.Sleep(10)
            Loop While hsiface.cbqueue.Count > 0 And mySW.ElapsedMilliseconds < 30000
            ' ConfigBackup is a work folder. All of its contents get packed into the final zip,
            ' which is why leftovers from earlier runs are deleted first.
            If Directory.Exists(FixPath(gExePath & "\ConfigBackup")) = False Then
                Try
                    Directory.CreateDirectory(FixPath(gExePath & "\ConfigBackup"))
                Catch ex As Exception
                End Try
            End If
            ' clean up files that may be left from previous backups
            If File.Exists(FixPath(gExePath & "\ConfigBackup\Data.zip")) Then
                Try
                    File.Delete(FixPath(gExePath & "\ConfigBackup\Data.zip"))
                Catch ex As Exception
                End Try
            End If
            If File.Exists(FixPath(gExePath & "\ConfigBackup\Config.zip")) Then
                Try
                    File.Delete(FixPath(gExePath & "\ConfigBackup\Config.zip"))
                Catch ex As Exception
                End Try
            End If


            If File.Exists(FixPath(gExePath & "\ConfigBackup\scripts.zip")) Then
                Try
                    File.Delete(FixPath(gExePath & "\ConfigBackup\scripts.zip"))
                Catch ex As Exception
                End Try
            End If
            If File.Exists(FixPath(gExePath & "\ConfigBackup\Media.zip")) Then
                Try
                    File.Delete(FixPath(gExePath & "\ConfigBackup\Media.zip"))
                Catch ex As Exception
                End Try
            End If
            If File.Exists(FixPath(gExePath & "\ConfigBackup\html.zip")) Then
                Try
                    File.Delete(FixPath(gExePath & "\ConfigBackup\html.zip"))
                Catch ex As Exception
                End Try
            End If
            backup_progress = 10
            ' zip the Data folder into a single files located in the work direcory
            Try
                ' The Data archive leaves out any name containing ".log" or ".jsonl" and the file
                ' log.txt.
                CreateFromDirectoryLocal(FixPath(gExePath & "\Data"), FixPath(gExePath & "\ConfigBackup\Data.zip"), CompressionLevel.Fastest, False, System.Text.Encoding.UTF8, Function(fileName) Not fileName.Contains(".log") And Not fileName.Contains(".jsonl") And fileName <> "log.txt")
            Catch ex As Exception
                WriteMon(Logging.ELogType.Error, "HomeSeer", "Unable to backup Data folder: " & ex.Message)
            End Try
            backup_progress = 30

            ' zip the Config folder into a single files located in the work direcory
            Try
                CreateFromDirectoryLocal(FixPath(gExePath & "\Config"), FixPath(gExePath & "\ConfigBackup\Config.zip"), CompressionLevel.Fastest, False, System.Text.Encoding.UTF8, Function(fileName) True)
            Catch ex As Exception
                WriteMon(Logging.ELogType.Error, "HomeSeer", "Unable to backup Config folder: " & ex.Message)
            End Try
            backup_progress = 60

            ' zip the script folder into a single files located in the work direcory
            Try
                CreateFromDirectoryLocal(FixPath(gExePath & "\scripts"), FixPath(gExePath & "\ConfigBackup\scripts.zip"), CompressionLevel.Fastest, False, System.Text.Encoding.UTF8, Function(fileName) True)
            Catch ex As Exception
                WriteMon(Logging.ELogType.Error, "HomeSeer", "Unable to backup scripts folder: " & ex.Message)
            End Try
            Try
                ' Each folder is zipped in its own Try, so a failure here logs an error and the
                ' backup continues without that archive.
                CreateFromDirectoryLocal(FixPath(gExePath & "\Media"), FixPath(gExePath & "\ConfigBackup\Media.zip"), CompressionLevel.Fastest, False, System.Text.Encoding.UTF8, Function(fileName) True)
            Catch ex As Exception
                WriteMon(Logging.ELogType.Error, "HomeSeer", "Unable to backup media folder: " & ex.Message)
            End Try
            backup_progress = 80

            ' next we pack the zipped folders in the ConfigBackup folder into a single dated zip file
            Dim zip_name As String = Date.Now.Month.ToString & "_" & Date.Now.Day.ToString & "_" & Date.Now.Year.ToString & "-" & Date.Now.Hour.ToString & "_" & Date.Now.Minute.ToString & "_" & Date.Now.Second.ToString & ".zip"
            backup_progress = 90
            ' For a local backup this honours the configured folder. For a cloud backup it is
            ' always the default folder.
            Dim dest_file As String = BackupFolder(local) & zip_name
            ' Packs everything currently in ConfigBackup into the dated zip.
            ZipFile.CreateFromDirectory(FixPath(gExePath & "\ConfigBackup"), dest_file)
            backup_progress = 95
            ' we now write out the metadata with the file
            Dim json_file As String = (BackupFolder(local) & zip_name).Replace(".zip", ".json")
            Dim json_data As New VELBEVAN.FoscamFinder.FileDesc
            json_data.BackupDate = Date.Now()
            json_data.BackupType = VELBEVAN.FoscamFinder.BackupTypes.DATA
            json_data.Filename = zip_name
            json_data.FileType = VELBEVAN.FoscamFinder.FileTypes.BACKUP
            json_data.LicenseID = clsRegister.GetLicenseID("hs4")
            ' Unlike CreateUploadfileJson, a completed backup records the zip's checksum and size.
            json_data.md5sum = MD5Gen(dest_file)
            json_data.FileSize = GetFileSize(dest_file)
            Dim jsettings As New Newtonsoft.Json.JsonSerializerSettings
            jsettings.DateFormatHandling = Newtonsoft.Json.DateFormatHandling.IsoDateFormat
            Dim json_string = Newtonsoft.Json.JsonConvert.SerializeObject(json_data, jsettings)
            Try
                File.WriteAllText(json_file, json_string)
            Catch
            End Try

            ' Only cloud runs with cloud backup enabled and subscription data present are moved.
            ' Otherwise the cloud-run files stay in the backups folder.
            If th_parms.local = False AndAlso gAutoCloudBackup AndAlso (gMyHomeSeerEnabled AndAlso myhs.MyHSConnection.SubscriptionReturn IsNot Nothing) Then
                Try
                    File.Copy(dest_file, (BackupFolder(local) & zip_name).Replace("backups", "uploads"))
                    File.Copy(json_file, (BackupFolder(local) & zip_name).Replace(".zip", ".json").Replace("backups", "uploads"))
                    ' remove backup files from backups directory'
                    File.Delete(dest_file)
                    File.Delete(json_file)
                Catch ex As Exception
                    WriteMon(Logging.ELogType.Error, "HomeSeer", "Error copying backup file to uploads folder: " & ex.Message)
                End Try

            End If

            ' now delete everything in the work directory to save space
            Try
                ' Only these three are removed now. Media.zip is left until the cleanup at the
                ' start of the next run.
                File.Delete(FixPath(gExePath & "\ConfigBackup\Config.zip"))
                File.Delete(FixPath(gExePath & "\ConfigBackup\scripts.zip"))
                File.Delete(FixPath(gExePath & "\ConfigBackup\Data.zip"))
            Catch ex As Exception
            End Try
            backup_progress = 100
            ' Status is reset before pruning, so a slow prune does not keep the system paused.
            gPauseSystem = False
            backup_status = "Completed OK"
            backup_is_running = False
            mySW.Stop()
            ' Pruning covers only the selected folder and runs only after local backups.
            If th_parms.local = True Then
                ' clean up files if we are doing a local backup
                PruneBackups()
            End If
        Catch ex As Exception
            ' On failure, the pause and running flags are cleared here, so a later
            ' BackupConfigStart is not refused.
            gPauseSystem = False
            WriteMon(Logging.ELogType.Error, "HomeSeer", "Executing backup: " & ex.Message)
            backup_status = "Failed with error: " & ex.Message
            backup_is_running = False
        End Try
        ' Reached after both success and a caught failure, so every run that raised started also
        ' raises ended.
        BackupChangeEvent(Enums.eBackupChangeEvent.ended)
        WriteMon(Logging.ELogType.Info, "HomeSeer", "Data backup has completed.")
    End Sub
End Class
End Namespace
