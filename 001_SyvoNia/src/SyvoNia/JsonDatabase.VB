Imports Scheduler
Imports Scheduler.Classes
Imports Scheduler.Modules
Imports System.IO
Imports Newtonsoft.Json
Imports HomeSeer.PluginSdk.Logging

Namespace SyvoNia
Friend Class JsonDatabase
    Private Const DeviceFileName As String = "devices.json"
    Private Const EventFileName As String = "events.json"
    Private Const EventGroupFileName As String = "eventgroups.json"
    Private Const CounterFileName As String = "counters.json"
    Private Const TimerFileName As String = "timers.json"

    Private _dataEventTasks As Queue(Of DBDoWhat)
    Private _updatedDevices As Dictionary(Of Integer, DeviceClass)

    Private _dbFolderName As String = "" 'the folder that the conf files are in
    Private Property DbFolderPath As String
        Get
            Return FixPath($"{gExePath}\Data\{_dbFolderName}")
        End Get
        Set(value As String)
            _dbFolderName = value.Trim
        End Set
    End Property

    Private _inConfigSave As Boolean
    Private ForceImmediateSave As Boolean

    Private ShutDown As Boolean
    Private EventWriteLock As Object = New Object

    Friend Sub New()
        InitializeQueue
    End Sub

#Region "Database Management "
    Friend Sub UpdateFolderName(newName As String)
        DbFolderPath = newName
    End Sub

    Private Sub InitializeQueue()
        If _dataEventTasks Is Nothing Then _dataEventTasks = New Queue(Of DBDoWhat)
        If _updatedDevices Is Nothing Then _updatedDevices = New Dictionary (Of Integer, DeviceClass)
    End Sub

    Private Sub BackupConfigForUpdate(foldername As String)
        'Called when loading and an upgrade is detected
        'We backup config to ./data/(config_file_XXXX/file_before_4.2.20.12.json
        'if the folder file_before_4.2.20.12.json already exists, don' backup again
        Try
            Dim config_file As String = Path.GetFileNameWithoutExtension(foldername)
            Dim config_folder As String = Path.GetDirectoryName(foldername)
            Dim backupDir As String = FixPath($"{config_folder}/{config_file}_before_{GetAssemblyFileVersion()}.json")
            If Not Directory.Exists(backupDir) Then
                Directory.CreateDirectory(backupDir)
                'copy all files to this folder
                Dim filenamelist As String() = Directory.GetFiles(foldername)
                For Each f As String In filenamelist
                    File.Copy(f, FixPath($"{backupDir}/{Path.GetFileName(f)}"))
                Next
                WriteMon(ELogType.Info,"HomeSeer",$"Upgrade detected, configuration backed up to {backupDir}")
            End If
        Catch ex As Exception
            ' not a problem if backup fails
        End Try
    End Sub    

    Friend Function LoadConfig(ByVal folderName As String, ByVal clear As Boolean) As Boolean
        WriteMon(ELogType.Info,"HomeSeer",$"Loading configuration: {folderName}")
        BackupConfigForUpdate(folderName)
        gAutomationEnginePaused = True
        'reset all control events priority filters
        Global_UtilsHS4.functions.ResetAllEventFilters()


        If folderName.ToLower.EndsWith(".json") Then
            'remove the config file by resetting data
            If clear Then
                DV_Request(DeviceList_Request.Everything, "")
                Scheduler.Global_Vars2.EventManager.RemoveAllEventsIHopeYouKnowWhatYouAreDoing
            End If

            If Not Directory.Exists(folderName) Then
                Try
                    Directory.CreateDirectory(folderName)
                Catch ex As Exception

                End Try
            End If
        End If
        'determine type of config file
        If folderName.Contains("/") Or folderName.Contains("\") Then
            'if there is a path in the name, user is trying to load perhaps from another location (or migrating) full path is checking not the data dir
        Else
            folderName = FixPath(gExePath & "\Data\" & folderName)
        End If

        Dim result As Boolean
        If File.Exists(folderName) Then
            If Path.GetExtension(folderName).ToUpper = ".HSD" Then
                'we can't save in this format anymore
                If ImportHSD(folderName) Then
                    WriteMon("Info", "HSD file " & folderName & " has been imported successfully", "", 0, "HomeSeer", 0, True, 0, 0)
                    gConfigFilename = FixPath(gExePath & "\Data\" & Path.GetFileNameWithoutExtension(gConfigFilename) & ".json")
                    If Not Directory.Exists(gConfigFilename) Then
                        Try
                            Directory.CreateDirectory(gConfigFilename)
                            SaveConfigSetting("HomeSeer", "Settings", "gConfigFilename", Path.GetFileName(gConfigFilename), False, "")
                        Catch ex As Exception
                            WriteMon("Error", "Unable to create directory for configuration data: " & ex.Message, "", 0, "HomeSeer", 0, True, 0, 0)
                            Return False
                        End Try
                    Else
                        SaveConfigSetting("HomeSeer", "Settings", "gConfigFilename", Path.GetFileName(gConfigFilename), False, "")
                    End If
                    Dim folder = Path.GetFileName(gConfigFilename)
                    DbFolderPath = Path.GetFileName(gConfigFilename)
                    QueueTask(DBDoWhat.SaveEverything)

                    result = True
                Else
                    WriteMon("Error", "Unable to import HSD database file, see log for errors. File: " & folderName, "", 0, "HomeSeer", 0, True, 0, 0)
                    result = False
                End If


            Else
                WriteMon("Error", "Unable to load configuration data, unknown file: " & gConfigFilename, "", 0, "HomeSeer", 0, True, 0, 0)
                result = False

            End If
            gCategories.LoadCategories

            gAutomationEnginePaused = False
        Else
            'check for directory reference
            If Path.GetExtension(folderName).ToUpper = ".HSD" Then
                gConfigFilename = FixPath(gExePath & "\Data\" & Path.GetFileNameWithoutExtension(gConfigFilename) & ".json")
                If Not Directory.Exists(gConfigFilename) Then
                    Try
                        Directory.CreateDirectory(gConfigFilename)
                        SaveConfigSetting("HomeSeer", "Settings", "gConfigFilename", Path.GetFileName(gConfigFilename), False, "")
                    Catch ex As Exception
                        WriteMon("Error", "Unable to create directory for configuration data: " & ex.Message, "", 0, "HomeSeer", 0, True, 0, 0)
                        Return False
                    End Try
                Else
                    SaveConfigSetting("HomeSeer", "Settings", "gConfigFilename", Path.GetFileName(gConfigFilename), False, "")
                End If
                Dim folder = Path.GetFileName(gConfigFilename)
                DbFolderPath = Path.GetFileName(gConfigFilename)
                result = True

            Else
                folderName = Path.GetFileName(folderName)
                result = LoadConfig_JSON(folderName.Trim)
            End If

        End If
        gCategories.LoadCategories
        For Each dc As DictionaryEntry In DeviceListSL
            Dim dv As DeviceClass = CType(dc.Value, DeviceClass)
            DeviceExtensions.CheckInitDevicePriority(dv)
        Next
        gDashboardManager = New HomeSeerUtil.DashboardManager.DashboardManager(hsiface)
        gAutomationEnginePaused = False
        If Not gStartingUp Then Global_UtilsHS4.functions.DeviceInEventsCacheNeedsRebuild = True
        Return result
    End Function

    ''' <summary>
    ''' Imports an HSD database file
    ''' </summary>
    ''' <param name="filename"></param>
    ''' <returns>True if imported correctly, false otherwise</returns>
    ''' <remarks></remarks>
    Public Function ImportHSD(filename As String) As Boolean
        Try
            Dim oldDb As New AlvoTra.AlvoTrabaseOld
            If oldDb.LoadConfig(filename) Then
                Return True
            End If
        Catch ex As Exception

        End Try
    End Function


    ''' <summary>
    ''' Loads devices, event groups, events, counters, and timers from separate JSON files
    ''' </summary>
    ''' <param name="folderName">Name of the folder holding the configuration files</param>
    ''' <returns>True when loading has finished</returns>
    ''' <remarks></remarks>
    Private Function LoadConfig_JSON(folderName As String) As Boolean
        DbFolderPath = folderName
        Try
            DeviceListSync = New SortedList
            DeviceListSL = SortedList.Synchronized(DeviceListSync)
            'devices
            Dim sl As SortedList(Of String, DeviceClass) = ReadDevicesFromFile(False,GetDeviceFile(Nothing))
            If sl Is Nothing Then
                WriteMon(ELogType.Warning, "HomeSeer", "Unable to load devices config file, trying backup")
                sl = ReadDevicesFromFile(True,GetDeviceFile(Nothing))
            End If
            If sl IsNot Nothing Then
                SyncLock DeviceListSL
                    For Each kvp As KeyValuePair(Of String, DeviceClass) In sl
                        DeviceListSL.Add(kvp.Key, kvp.Value)
                    Next
                End SyncLock
                WriteMon(ELogType.Info, "HomeSeer", "Loaded " & DeviceListSL.Count.ToString & " Devices.")
            End If
        Catch ex As Exception
        End Try

        'events groups
        Scheduler.Global_Vars2.EventManager.RemoveAllEventsIHopeYouKnowWhatYouAreDoing
        Try
            Dim egs As List(Of EventGroup) = ReadEventGroupsFromFile(False,GetEventGroupFile(Nothing))
            If egs Is Nothing Then
                WriteMon(ELogType.Warning, "HomeSeer", "Unable to load event groups config file, trying backup")
                egs = ReadEventGroupsFromFile(True,GetEventGroupFile(Nothing))
            End If
            If egs IsNot Nothing Then
                Scheduler.Global_Vars2.EventManager.DBSetGroups(egs.ToArray)
            End If
        Catch ex As Exception
        End Try


        'events
        Try
            Dim evs As List(Of EventClass) = ReadEventsFromFile(GetEventFile(Nothing))
            If evs IsNot Nothing Then
                For Each ev As EventClass In evs
                    Scheduler.Global_Vars2.EventManager.AddEvent(ev, False)
                Next
                WriteMon(ELogType.Info, "HomeSeer", "Loaded " & evs.Count.ToString & " Events.")
            End If
        Catch ex As Exception
        End Try


        'counters
        Try
            Dim counters As List(Of clsCOUNTER) = ReadCountersFromFile(False,GetCounterFile(Nothing))
            If counters Is Nothing Then 
                counters = ReadCountersFromFile(True,GetCounterFile(Nothing))   
            End If
            If counters IsNot Nothing Then
                Scheduler.Global_Vars2.EventManager.DBSetCounters(counters.ToArray())
                WriteMon(ELogType.Info, "HomeSeer", "Loaded " & counters.Count.ToString & " Counters.")
            End If
        Catch ex As Exception

        End Try

        'timers
        Try
            Dim timers As List(Of clsTIMER) = ReadTimersFromFile(False, GetTimerFile(Nothing))
            If timers Is Nothing Then
                timers = ReadTimersFromFile(True, GetTimerFile(Nothing))
            End If
            If timers IsNot Nothing Then
                Scheduler.Global_Vars2.EventManager.DBSetTimers(timers.ToArray())
                WriteMon(ELogType.Info, "HomeSeer", "Loaded " & timers.Count.ToString & " Timers.")
            End If
        Catch ex As Exception

        End Try


        Return True
    End Function

#End Region

#Region "Data Save Process"
    Friend Sub SaveItemThreadInit(ByRef databaseThread As System.Threading.Thread)
        'instanciate thread and start monitoring for tasks
        Dim createThread As Boolean = False

        If databaseThread Is Nothing Then
            createThread = True
        ElseIf Not databaseThread.IsAlive Then
            createThread = True
        End If

        If createThread Then
            databaseThread = New System.Threading.Thread(AddressOf SaveItemThreadProc)
            databaseThread.Name = "(System)_" & Format(Now, "dd-MMM-yyyy HH:mm:ss.ffff") & "_Save Items"
            databaseThread.Start()
        End If
    End Sub

    Friend Sub StopSaveItemThread(ByRef databaseThread As System.Threading.Thread)
        'Wait until the save thread signals that it has finished, then make sure it is stopped.
        'This will ensure that all processing is complete before proceeding to shutdown.

        If databaseThread Is Nothing Then Exit Sub
        If Not databaseThread.IsAlive Then Exit Sub
        If _dataEventTasks Is Nothing Then Exit Sub

        Dim myStopWatch As New Stopwatch
        myStopWatch.Start()

        Do
            Application.DoEvents()
            Threading.Thread.Sleep(100)
        Loop Until ShutDown
        myStopWatch.Stop()

        If Not databaseThread Is Nothing AndAlso databaseThread.IsAlive Then
            Try
                databaseThread.Abort()
            Catch ex As Exception
            End Try
        End If
    End Sub

    ''most calls are just QueueTask calls with the proper DBDoWhat but specific overloads are defined an specific cases.
    Friend Sub QueueDeviceSave(ByVal whatToDo As DBDoWhat, ByVal device As DeviceClass)
        'throw an exception if the requested task doesn't apply to devices
        Select Case whatToDo
            Case DBDoWhat.SaveOneItem,
                 DBDoWhat.RemoveOneItem,
                 DBDoWhat.SaveConfig
                ' these tasks are always valid for this call
            Case Else
                Throw New Exception($"Cannot execute requested action {whatToDo.ToString} because it does not effect devices.")
        End Select
        AddSaveToQueue(whatToDo)
        SyncLock _dataEventTasks
            If Not _updatedDevices.ContainsKey(device.HSRef) Then
                ' If new unique task if not a requested save, immediately queue changed device states to update clients and plugins
                _updatedDevices.Add(device.HSRef, device)
            End If
        End SyncLock
    End Sub

    Friend Sub QueueTask(ByVal whatToDo As DBDoWhat)
        AddSaveToQueue(whatToDo)
    End Sub

    Friend Sub QueueEventSave(ByVal whatToDo As DBDoWhat, ByVal evref As Integer)
        'throw an exception if the requested task doesn't apply to events
        If evref <> 0 Then Global_UtilsHS4.functions.UpdateSingleEventCacheItem(evref)
        Select Case whatToDo
            Case DBDoWhat.SaveAllEvents,
                 DBDoWhat.SaveSingleEvent,
                 DBDoWhat.RemoveSingleEvent,
                 DBDoWhat.AddSingleEvent,
                 DBDoWhat.SaveAllEventGroups,
                 DBDoWhat.SaveSingleEventGroup
                ' these tasks are always valid for this call
            Case Else
                Throw New Exception($"Cannot execute requested action {whatToDo.ToString} because it does not effect events.")
        End Select
        'add the task to the queue
        AddSaveToQueue(whatToDo)
        ' Because event changes result from user actions, act on these changes more aggressively. 
        ForceImmediateSave = True
    End Sub

    Friend Sub QueueCounterSave(ByVal whatToDo As DBDoWhat)
        Select Case whatToDo
            Case DBDoWhat.SaveAllCounters,
                DBDoWhat.SaveSingleCounter
                ' these tasks are always valid for this call
            Case Else
                Throw New Exception($"Cannot execute requested action {whatToDo.ToString} because it does not effect counters.")
        End Select
        'add the task to the queue
        AddSaveToQueue(whatToDo)
    End Sub

    Friend Sub QueueTimerSave(ByVal whatToDo As DBDoWhat)
        Select Case whatToDo
            Case DBDoWhat.SaveSingleTimer,
                 DBDoWhat.RemoveOneTimer
                'Only valid options for now
            Case Else
                Throw New Exception($"Cannot execute requested action {whatToDo.ToString} because it does not effect timers.")
        End Select
        'add the task to the queue
        AddSaveToQueue(whatToDo)
    End Sub

    Private Sub AddSaveToQueue(ByVal whatToDo As DBDoWhat)
        SyncLock _dataEventTasks
            If Not _dataEventTasks.Contains(whatToDo) Then
                _dataEventTasks.Enqueue(whatToDo)
            End If
        End SyncLock
    End Sub

    Private Sub SaveItemThreadProc()
        'All the time SaveItemThreadProc is running    
        'Monitor the Tasks queue and perform any scheduled tasks
        Dim nextTask As DBDoWhat
        Dim swBusy As New System.Diagnostics.Stopwatch
        Dim processData As Boolean = False 'mark as processed
        Dim tasks As Queue(Of DBDoWhat)
        ' the queue is filled from other threads: copied and emptied under its lock
        SyncLock _dataEventTasks
            tasks = New Queue(Of DBDoWhat)(_dataEventTasks)
        End SyncLock

        Try
            While True
                If gPauseSystem Then
                    ' Halted. 
                    Threading.Thread.Sleep(5000)
                    Continue While
                End If
                If tasks.Count > 0 Then
                    Try
                        nextTask = tasks.Dequeue
                        processData = True

                        Select Case nextTask
                            Case DBDoWhat.SaveOneItem, DBDoWhat.RemoveOneItem, DBDoWhat.SaveConfig
                                processData = WriteDevicesToFile()
                            Case DBDoWhat.SaveAllEvents,
                                 DBDoWhat.SaveSingleEvent,
                                 DBDoWhat.RemoveSingleEvent,
                                 DBDoWhat.AddSingleEvent,
                                 DBDoWhat.SaveAllEventGroups,
                                 DBDoWhat.SaveSingleEventGroup
                                processData = WriteEventsToFile(False) And WriteEventGroupsToFile(gInShutDown)
                            Case DBDoWhat.SaveAllCounters,
                                 DBDoWhat.SaveSingleCounter
                                processData = WriteCountersToFile()
                            Case DBDoWhat.SaveAllTimers,
                                 DBDoWhat.SaveSingleTimer
                                processData = WriteTimersToFile()
                            Case DBDoWhat.SaveEverything
                                processData = SaveEverything()
                        End Select
                        If Not processData Then
                            WriteMon("Error","Unknown error while saving database", "", 0, "HomeSeer", 0, True, 0, 0)
                        End If
                    Catch ex As Exception
                        WriteMon("Error", "Saving database: " & ex.Message & " Task: " & nextTask.ToString, "", 0, "HomeSeer", 0, True, 0, 0)
                    End Try
                Else
                    'In order to prevent immediate event deletions during system operation, wait here for 
                    'a system shutdown event. we know that a device Save should occur when this happens so 
                    'we can simply exit the procedure.
                    If gInShutDown Then
                        ShutDown = True
                        Return
                    End If
                End If

                If tasks.Count = 0 Then
                    'Wait for the next save opportunity (300 seconds or a forced save), whichever occurs first.
                    'Do not establish a save period less than five minutes to prevent disk wear.
                    If swBusy Is Nothing Then swBusy = New Stopwatch
                    swBusy.Reset()
                    swBusy.Start()
                    Dim loops As Integer = 10
                    Do
                        If gInShutDown Then Exit Do
                        If swBusy.ElapsedMilliseconds > 300000 Or ForceImmediateSave Then
                            swBusy.Stop()
                            ForceImmediateSave = False
                            Exit Do
                        End If
                        ' Release execution. This thread could effectively go to sleep here.
                        Threading.Thread.Sleep(1000)
                        'signal device status to temp monitors, schedules, and clients every 10 seconds 
                        loops += 1
                        If loops < 10 Then Continue Do
                        loops = 0
                        Try
                            If _updatedDevices IsNot Nothing AndAlso _updatedDevices.Count > 0 Then
                                Dim updatedDevicesCopy As Dictionary(Of Integer, DeviceClass)
                                SyncLock _dataEventTasks
                                    updatedDevicesCopy = New Dictionary(Of Integer, DeviceClass)(_updatedDevices)
                                    _updatedDevices = New Dictionary(Of Integer, DeviceClass)
                                End SyncLock
                                For Each kvp as KeyValuePair(Of Integer, DeviceClass) In updatedDevicesCopy
                                    Try
                                        If Not DeviceListSL.ContainsKey($"K{kvp.Key}") Then
                                            Continue For
                                        End If
                                        Dim dc As DeviceClass = CType(DeviceListSL("K" & kvp.Key.ToString), DeviceClass)
                                        If dc Is Nothing Then
                                            Continue For
                                        End If
                                        If dc.ChangedSetting_Count > 0 Then
                                            If Now.Subtract(dc.SettingChanged_Time).TotalMilliseconds > 1999 Then
                                                Dim s As String = dc.ChangedSetting_Process
                                                AlvoTra.Database_Utils.DeviceSettingChanged(dc, s)
                                            Else
                                                QueueDeviceSave(DBDoWhat.SaveOneItem, dc) ' changed less than 2 seconds ago: told on the next pass
                                            End If
                                        End If
                                    Catch ex As Exception
                                        WriteMon("Error", $"Error while sending device update event for ref {kvp.Key} : {ex.Message}", "", 0, "HomeSeer", 0, True, 0, 0)
                                    End Try
                                Next
                            End If
                        Catch ex As Exception
                            WriteMon("Error", $"Error while sending device update events : {ex.Message}", "", 0, "HomeSeer", 0, True, 0, 0)
                            fDEBUG_DATABASE("Exception in DeviceSettingChanged of SaveItemThreadProc: " & ex.Message)
                        End Try
                    Loop

                    ' Copy tasks from data event queue to the processing queue.
                    SyncLock _dataEventTasks
                        tasks = New Queue(Of DBDoWhat)(_dataEventTasks)
                        _dataEventTasks.Clear
                    End SyncLock
                    If Not gInShutDown Then
                        AlvoTra.Database_Utils.DoDBConfigItem(DBDoWhat.SaveAllCounters, gConfigFilename, 0)
                        AlvoTra.Database_Utils.DoDBConfigItem(DBDoWhat.SaveAllTimers, gConfigFilename, 0)
                    End If
                End If
            End While
        Catch ex As Threading.ThreadAbortException
            'Don't report on threadabort
        Catch ex As Exception
            fDEBUG_DATABASE("Exception in SaveItemThreadProc: " & ex.Message)
            WriteMon("Error", "The database save item thread has experienced an exception and is shut down - it may be necessary to restart the program: " & ex.Message, "", 0, "HomeSeer", 0, True, 0, 0)
        End Try
    End Sub
#End Region

#Region "File helpers"
    Private Function CheckDatabaseIntegrity(dbPath As String) As Boolean
        Return True
    End Function

    Private Function InitializeNewDbFiles() As Boolean
    End Function

    Private Function CreateDataDirIfNotExist(folderName As String) As Boolean
        Try
            Directory.CreateDirectory(folderName)
            Return Directory.Exists(folderName)
        Catch ex As Exception
            WriteMon("Error", $"Error while creating database directory : {ex.Message}", "", 0, "HomeSeer", 0, True, 0, 0)
            Return False
        End Try
    End Function

    Private Function SaveEverything() As Boolean
        WriteDevicesToFile()
        WriteEventsToFile(False)
        WriteEventGroupsToFile(False)
        WriteCountersToFile()
        WriteTimersToFile()
        Return True
    End Function
#End Region

#Region "File operations"
    Friend Function CheckCreateDb(folderName As String, Optional checkIntegrity As Boolean = False) As Boolean
        Dim sanitizedFolder As String = folderName?.Trim
        If String.IsNullOrEmpty(sanitizedFolder) Then Return False
        Try
            Dim dataPath = FixPath($"{gExePath}\{sanitizedFolder}")
            If checkIntegrity Then
                If Not CheckDatabaseIntegrity(dataPath) Then
                    If Not CreateDataDirIfNotExist(dataPath) Then Return False
                End If
            End If
            DbFolderPath = sanitizedFolder
            Return True

        Catch ex As Exception
            fDEBUG_DATABASE("Exception in Check_Create_DB: " & ex.Message)
            Return False
        End Try
    End Function

    Private Function BackupDb(dbFullPath As String, appendText As String) As Boolean
        Try
            If Not Directory.Exists(dbFullPath) Then Return True
            Dim d As DirectoryInfo = Directory.GetParent(dbFullPath)
            File.Move(dbFullPath, "")
            Return True
        Catch ex As Exception
            fDEBUG_DATABASE($"Exception backing up database: {ex.Message}")
            Return False
        End Try
    End Function
#End Region

#Region "Device serialization operations"
    Private Function GetDeviceFile(Optional folderName As String = Nothing) As String
        If folderName Is Nothing Then folderName = DbFolderPath
        Return FixPath ($"{folderName}\{DeviceFileName}")
    End Function

    Private Function WriteDevicesToFile() As Boolean
        Dim sl As New SortedList(Of String, JsonDevice)
        'build devices collection
        Dim en As clsDeviceEnumeration = hsiface.GetDeviceEnumerator
        Do While Not en.Finished
            Dim dv As DeviceClass = en.GetNext
            sl.Add("K" & dv.HSRef.ToString, New JsonDevice(dv))
        Loop
        Return WriteDevicesToFile(sl)
    End Function

    Private Function WriteDevicesToFile(devices As SortedList(Of String, JsonDevice)) As Boolean
        If devices Is Nothing Then Return True
        If devices.Count = 0 Then Return True
        Try
            'throw any error right away
            If gInShutDown Then
                WriteMon(ELogType.Info, "HomeSeer", "Saving " & devices.Count.ToString & " devices...")
            End If

            Dim jsonString As String = SerializeToJsonObject(devices, "")
            If jsonString = "" Then Return True
            Dim tempfilename As String = $"{GetDeviceFile(Nothing)}.temp"
            WriteAllTextWithWriteThrough(tempfilename, jsonString)
            'let's test it before importing
            Dim sl As SortedList(Of String, DeviceClass) = ReadDevicesFromFile(False,tempfilename)
            If devices.Count <> sl.Count Then Return True 'invalid write, keep the current file
            Dim backfilename As String = $"{GetDeviceFile(Nothing)}.bak"

            Try
                File.Delete(backfilename)
            Catch ex As Exception
            End Try

            Try
                File.Move(GetDeviceFile(Nothing), backfilename)
            Catch ex As Exception
            End Try

            File.Move(tempfilename,GetDeviceFile(Nothing))

            Return True
        Catch ex As Exception
            WriteMon("Error", $"Error while writing devices.json : {ex.Message}", "", 0, "HomeSeer", 0, True, 0, 0)
            Return False
        End Try
    End Function

    Private Function ReadDevicesFromFile(ByVal UseBackup As Boolean, ByVal devices_file As String) As SortedList(Of String, DeviceClass)
        Dim f As String
        If UseBackup Then
            f = $"{devices_file}.bak"
        Else
            f = $"{devices_file}"
        End If

        If Not File.Exists(f) Then
            Return Nothing
        End If

        Try
            Dim sl As New SortedList(Of String, DeviceClass)
            Dim jsonString As String = File.ReadAllText(f)
            Dim slp As SortedList(Of String, JsonDevice) = DeserializeFromJsonString(Of SortedList(Of String, JsonDevice))(jsonString)
            For Each kvp As KeyValuePair(Of String, JsonDevice) In slp
                sl.Add(kvp.Key, kvp.Value.GetDeviceClass)
            Next
            Return sl
        Catch ex As Exception
            WriteMon("Error", $"Error while reading devices.json : {ex.Message}", "", 0, "HomeSeer", 0, True, 0, 0)
            Return Nothing
        End Try
    End Function
#End Region

#Region "Event serialization operations"
    Private Function GetEventFile(Optional folderName As String = Nothing) As String
        If folderName Is Nothing Then folderName = DbFolderPath
        Return FixPath($"{folderName}\{EventFileName}")
    End Function

    Private Function GetEventGroupFile(Optional folderName As String = Nothing) As String
        If folderName Is Nothing Then folderName = DbFolderPath
        Return FixPath($"{folderName}\{EventGroupFileName}")
    End Function

    Private Function WriteEventsToFile(
            Optional inShutdown as Boolean = False
    ) As Boolean
        Dim l As List(Of EventClass) = New List(Of EventClass) (Scheduler.Global_Vars2.EventManager.GetEvents("All Groups", "All Types"))
        If inShutdown Then
            'clear misc flags on all items
            For Each ev In l
                ev.Misc_Clear(evMISC.misc_keepondevicedelete)
                'To remove the 'trigger / activate' link when triggering the event this option is only enabled by an HS Mode trigger or a state trigger
                'The state trigger will ignore the option if not compatible
                'After 4.2.13.15, this flag is useless.
                'But in case someone move back to latest version
                If ev.Triggers Is Nothing OrElse ev.Triggers.Count = 0 Then
                    Dim manualTrigger As New EvTrig_MANUAL
                    manualTrigger.evRef = ev.evRef
                    manualTrigger.TriggerGroupID = 0
                    ev.Triggers.Add (manualTrigger, 0)
                Else
                    For Each betar As EvTrig_BASE In ev.Triggers.GetAll ()
                        If betar Is Nothing Then Continue For
                        betar.Misc_Clear(evTrigMISC.trig_day_secref)
                        betar.Misc_Clear (evTrigMISC.trig_event_secref)
                    Next
                End If
                'Check the EvAct for gps running timer(s) so we can clear these timers
                Dim evAct_BASEs() As EvAct_BASE = ev.GetEventActions()
                For eventActionIndex = 0 To evAct_BASEs.Length - 1  'noob proof never change action list
                    Dim ea As EvAct_BASE = evAct_BASEs (eventActionIndex)
                    If ea Is Nothing Then Continue For
                    ea.Misc_Clear(evActMISC.misc_extrigger_crontimer)
                    ea.Misc_Clear(evActMISC.misc_extrigger_timer)
                Next
                For Each conditions As EvTrig_BASE In ev.GetAllActionConditions
                    If conditions Is Nothing Then Continue For
                    'Clean all true previous states so all "if state change" conditions will be able to trigger again 
                    'in case HSCF is not closed properly (Windows crash / user closing program from the task manager)
                    conditions.Misc_Clear(evTrigMISC.trig_day_secref)
                    conditions.Misc_Clear(evTrigMISC.trig_event_secref)
                Next
            Next
        End If
        Return WriteEventsToFile(l)
    End Function

    Private Function WriteEventsToFile(eventList As List(Of EventClass)) As Boolean
        If eventList Is Nothing Then Return True
        If eventList.Count = 0 Then 
            WriteMon(ELogType.Warning,"HomeSeer", "Event list is empty, not saving an empty event list")
            Return True 
        End If
        SyncLock EventWriteLock

            Try
                'throw any error right away
                If gInShutDown Then
                    WriteMon(ELogType.Info, "HomeSeer", "Saving " & eventList.Count.ToString & " events...")
                End If

                Dim filename As String = GetEventFile(Nothing)
                SerializeToJsonObject(eventList, filename)
                Return True
            Catch ex As Exception
                WriteMon("Error", $"Error while writing events.json : {ex.Message}", "", 0, "HomeSeer", 0, True, 0, 0)
                Return False
            End Try
        End SyncLock
    End Function

    Public Function ImportEventsFromHS3File(json As String) As List(Of EventClass)
        Try
            Try
                Dim evs As List(Of EventClass) = DeserializeFromJsonString(Of List(Of EventClass))(json)
                Return evs
            Catch ex As Exception
                WriteMon("Error", $"Error while reading events.json : {ex.Message}", "", 0, "HomeSeer", 0, True, 0, 0)
                Return Nothing
            End Try
        Catch ex As Exception
        End Try
    End Function

    Private Function ReadEventsFromFile(event_file As String) As List(Of EventClass)
        Dim f As String = event_file
        If Not File.Exists(f) Then
            If Not File.Exists($"{f}.last") Then
                Return Nothing
            Else
                WriteMon(ELogType.Warning, "HomeSeer", "Event json file missing, using latest.")
                File.Copy($"{event_file}.last", event_file)
            End If
        Else
            File.Copy(event_file, event_file & ".last", True)
        End If

        Try
            Dim evs As New List(Of EventClass)
            Dim ev As EventClass = Nothing 
            Dim hsd As New JsonSerializer
            hsd.TypeNameHandling = TypeNameHandling.Auto
            ' read the json from a file into a JsonTextReader
            Using sr As StreamReader = New StreamReader(f)
                Using jtr As JsonTextReader = New JsonTextReader(sr)
                    While jtr.Read
                        If jtr.TokenType = JsonToken.StartArray Then
                            While jtr.Read
                                If jtr.TokenType = JsonToken.EndArray Then
                                    ' End of list
                                    Exit While
                                ElseIf jtr.TokenType = JsonToken.StartObject Then
                                    Try
                                        ev = hsd.Deserialize(Of EventClass)(jtr)
                                        'keep only the file name of scripts stored with a path
                                        Try
                                            For Each ea As EvAct_BASE In ev.GetEventActions
                                                If ea Is Nothing Then Continue For
                                                If ea.Action_Type = ACTION_TYPE.hs3_script Then
                                                    Dim evscript As EvACT_SCRIPT = CType(ea, EvACT_SCRIPT)
                                                    If evscript.mvarScript IsNot Nothing Then
                                                        If Not evscript.mvarScript.Trim.StartsWith("&") Then
                                                            If evscript.mvarScript.Contains("/") Or evscript.mvarScript.Contains("\") Then
                                                                evscript.mvarScript = Path.GetFileName(evscript.mvarScript)
                                                            End If
                                                        End If
                                                    End If
                                                End If
                                            Next
                                        Catch ex As Exception

                                        End Try
                                    Catch ex As Exception
                                        WriteMon("Error", $"Error while reading event from events.json : {ex.Message}", "", 0, "HomeSeer", 0, True, 0, 0)
                                        ev = Nothing
                                    End Try
                                    If ev IsNot Nothing Then
                                        evs.Add(ev)
                                    Else
                                        WriteMon("Error", "An event could not be read from events.json, skipping...", "", 0, "HomeSeer", 0, True, 0, 0)
                                    End If
                                End If
                            End While
                        End If
                    End While
                End Using
            End Using

            For Each ev In evs
                If ev.Triggers Is Nothing OrElse ev.Triggers.Count = 0 Then
                    Dim manualTrigger As New EvTrig_MANUAL
                    manualTrigger.evRef = ev.evRef
                    manualTrigger.TriggerGroupID = 0
                    ev.Triggers.Add (manualTrigger, 0)
                End If
            Next ev
            Return evs
        Catch ex As Exception
            WriteMon("Error", $"Error while reading events.json : {ex.Message}", "", 0, "HomeSeer", 0, True, 0, 0)
            Return Nothing
        End Try
    End Function


    Private Function WriteEventGroupsToFile(
            Optional inShutdown as Boolean = False
            ) As Boolean
        Dim egs As EventGroup () = Scheduler.Global_Vars2.EventManager.DBGetGroups
        If egs Is Nothing Then Return True 'nothing to write

        Dim l As List(Of EventGroup) = New List(Of EventGroup) (egs)
        If inShutdown Then
            If Scheduler.Global_Vars2.EventManager IsNot Nothing Then
                Scheduler.Global_Vars2.EventManager.RemoveOrphanGroups
            End If
            For Each eg In l
                If eg Is Nothing Then Continue For
                If eg.GlobalConditions IsNot Nothing Then
                    For Each gc As EvTrig_BASE In eg.GlobalConditions.GetAll
                        If gc is Nothing Then Continue For
                        gc.Misc_Clear(evTrigMISC.trig_event_secref)
                        gc.Misc_Clear(evTrigMISC.trig_day_secref)
                    Next
                End If
                If eg.GlobalActions IsNot Nothing Then
                    For Each ga As EvAct_BASE In eg.GlobalActions.GetAll
                        If ga is Nothing Then Continue For
                        ga.Misc_Clear(evActMISC.misc_extrigger_timer)
                        ga.Misc_Clear(evActMISC.misc_extrigger_crontimer)
                    Next
                End If
            Next
        End If
        Return WriteEventGroupsToFile(l)
    End Function


    Private Function WriteEventGroupsToFile(eventGroupList As List(Of EventGroup)) As Boolean
        If eventGroupList Is Nothing Then Return True
        Try
            Dim jsonString As String = SerializeToJsonObject(eventGroupList, "")
            If jsonString = "" Then Return True
            Dim tempfilename As String = $"{GetEventGroupFile(Nothing)}.temp"
            WriteAllTextWithWriteThrough(tempfilename, jsonString)

            'let's test it before importing
            Dim egs As List(Of EventGroup) = ReadEventGroupsFromFile(False,tempfilename)
            If egs.Count <> eventGroupList.Count Then Return True 'invalid write, keep the current file
            Dim backfilename As String = $"{GetEventGroupFile(Nothing)}.bak"

            Try
                File.Delete(backfilename)
            Catch ex As Exception
            End Try

            Try
                File.Move(GetEventGroupFile(Nothing), backfilename)
            Catch ex As Exception
            End Try
            File.Move(tempfilename,GetEventGroupFile(Nothing))
            Return True
        Catch ex As Exception
            WriteMon("Error", $"Error while writing eventgroups.bson : {ex.Message}", "", 0, "HomeSeer", 0, True, 0, 0)
            Return False
        End Try
    End Function

    Public Function ImportEventGroupsFromHS3(json As String) As List(Of EventGroup)
        Try
            Dim egs As List(Of EventGroup) = DeserializeFromJsonString(Of List(Of EventGroup))(json)
            Return egs
        Catch ex As Exception
        End Try
    End Function


    ''' <summary>
    ''' Read event groups from json file
    ''' </summary>
    ''' <param name="UseBackup">True to read the backup copy of the file</param>
    ''' <param name="groups_file">file name holding event group information</param>
    ''' <returns>The event groups, or Nothing if the file is missing or cannot be read</returns>
    ''' <remarks></remarks>
    Private Function ReadEventGroupsFromFile(ByVal UseBackup As Boolean, ByVal groups_file As String) As List(Of EventGroup)

        Dim f As String
        If UseBackup Then
            f = $"{groups_file}.bak"
        Else
            f = $"{groups_file}"
        End If


        If Not File.Exists(f) Then
            Return Nothing
        End If

        Try
            'Note: DeserializeObject doesn't work with Sync Lists.
            Dim jsonString As String = File.ReadAllText(f)
            Dim egs As List(Of EventGroup) = DeserializeFromJsonString(Of List(Of EventGroup))(jsonString)
            Return egs
        Catch ex As Exception
            WriteMon("Error", $"Error while reading eventgroups.bson : {ex.Message}", "", 0, "HomeSeer", 0, True, 0, 0)
            Return Nothing
        End Try
    End Function
#End Region

#Region "Counter serialization operations"
    Private Function GetCounterFile(Optional folderName As String = Nothing) As String
        If folderName Is Nothing Then folderName = DbFolderPath
        Return FixPath ($"{folderName}\{CounterFileName}")
    End Function

    Private Function WriteCountersToFile() As Boolean
        If gInShutDown Then
            If Scheduler.Global_Vars2.EventManager IsNot Nothing Then
                Scheduler.Global_Vars2.EventManager.CheckSpecialTriggers
            End If
        End If
        If Scheduler.Global_Vars2.EventManager.GetCounters Is Nothing then Return True
        Return WriteCountersToFile(new list(Of ClsCOUNTER) (Scheduler.Global_Vars2.EventManager.GetCounters))
    End Function

    Private Function WriteCountersToFile(counters As List(Of clsCOUNTER)) As Boolean
        If counters Is Nothing Then Return True
        Try
            'throw any error right away
            If gInShutDown Then
                WriteMon(ELogType.Info, "HomeSeer", "Saving " & counters.Count.ToString & " counters...")
            End If

            Dim jsonString As String = SerializeToJsonObject(counters, "")
            If jsonString = "" Then Return True
            Dim tempfilename As String = $"{GetCounterFile(Nothing)}.temp"
            WriteAllTextWithWriteThrough(tempfilename, jsonString)

            'let's test it before importing
            Dim sl As List(Of clsCOUNTER) = ReadCountersFromFile(False,tempfilename)
            If counters.Count <> sl.Count Then Return True 'invalid write, keep the current file
            Dim backfilename As String = $"{GetCounterFile(Nothing)}.bak"

            Try
                File.Delete(backfilename)
            Catch ex As Exception
            End Try

            Try
                File.Move(GetCounterFile(Nothing), backfilename)
            Catch ex As Exception
            End Try

            File.Move(tempfilename,GetCounterFile(Nothing))

            Return True
        Catch ex As Exception
            WriteMon("Error", $"Error while writing counters.json : {ex.Message}", "", 0, "HomeSeer", 0, True, 0, 0)
            Return False
        End Try
    End Function

    Private Function ReadCountersFromFile(ByVal UseBackup As Boolean, ByVal CountersFile As String) As List(Of clsCOUNTER)

        Dim f As String
        If UseBackup Then
            f = $"{CountersFile}.bak"
        Else
            f = $"{CountersFile}"
        End If

        If Not File.Exists(f) Then
            Return Nothing
        End If

        Try
            Dim jsonString As String = File.ReadAllText(f)
            Dim counters As List(Of clsCOUNTER) = DeserializeFromJsonString(Of List(Of clsCOUNTER))(jsonString)
            Return counters
        Catch ex As Exception
            WriteMon("Error", $"Error while reading counters.json : {ex.Message}", "", 0, "HomeSeer", 0, True, 0, 0)
            Return Nothing
        End Try
    End Function
#End Region

#Region "Timer serialization operations"
    Private Function GetTimerFile(Optional folderName As String = Nothing) As String
        If folderName Is Nothing Then folderName = DbFolderPath
        Return FixPath ($"{folderName}\{TimerFileName}")
    End Function

    Private Function WriteTimersToFile() As Boolean
        If gInShutDown Then
            If Scheduler.Global_Vars2.EventManager IsNot Nothing Then
                Scheduler.Global_Vars2.EventManager.CheckSpecialTriggers
            End If
        End If
        If Scheduler.Global_Vars2.EventManager.GetTimers Is Nothing Then Return True
        Return WriteTimersToFile(new list(Of clsTimer) (Scheduler.Global_Vars2.EventManager.GetTimers))
    End Function

    Private Function WriteTimersToFile(timers As List(Of ClsTimer)) As Boolean
        If timers Is Nothing Then Return True
        Try
            'throw any error right away
            If gInShutDown Then
                WriteMon(ELogType.Info, "HomeSeer", "Saving " & timers.Count.ToString & " timers...")
            End If

            Dim jsonString As String = SerializeToJsonObject(timers, "")
            If jsonString = "" Then Return True
            Dim tempfilename As String = $"{GetTimerFile(Nothing)}.temp"
            WriteAllTextWithWriteThrough(tempfilename, jsonString)

            'let's test it before importing
            Dim sl As List(Of ClsTimer) = ReadTimersFromFile(False,tempfilename)
            If timers.Count <> sl.Count Then Return True 'invalid write, keep the current file
            Dim backfilename As String = $"{GetTimerFile(Nothing)}.bak"

            Try
                File.Delete(backfilename)
            Catch ex As Exception
            End Try

            Try
                File.Move(GetTimerFile(Nothing), backfilename)
            Catch ex As Exception
            End Try

            File.Move(tempfilename,GetTimerFile(Nothing))

            Return True
        Catch ex As Exception
            WriteMon("Error", $"Error while writing counters.json : {ex.Message}", "", 0, "HomeSeer", 0, True, 0, 0)
            Return False
        End Try
    End Function

    Private Function ReadTimersFromFile(ByVal UseBackup As Boolean, ByVal timer_file As String) As List(Of ClsTimer)

        Dim f As String
        If UseBackup Then
            f = $"{timer_file}.bak"
        Else
            f = $"{timer_file}"
        End If

        If Not File.Exists(f) Then
            Return Nothing
        End If

        Try
            Dim jsonString As String = File.ReadAllText(f)
            Dim timers As List(Of clsTimer) = DeserializeFromJsonString(Of List(Of ClsTimer))(jsonString)
            Return timers
        Catch ex As Exception
            WriteMon("Error", $"Error while reading timers.json : {ex.Message}", "", 0, "HomeSeer", 0, True, 0, 0)
            Return Nothing
        End Try
    End Function
#End Region

    Friend Function SerializeToJsonObject(Of TObjectType)(serializableObject As TObjectType, Optional filename As String = "") As String
        If serializableObject Is Nothing Then Return ""
        Try
            If filename <> "" Then
                Dim ser As JsonSerializer = new JsonSerializer 
                ser.TypeNameHandling = TypeNameHandling.Auto
                Using sw As StreamWriter = New StreamWriter($"{filename}")
                    Using writer As JsonWriter = New JsonTextWriter(sw)
                        ser.Serialize(writer, serializableObject)
                        writer.Flush()
                    End Using
                End Using
                Return ""
            Else
                Dim serializerSettings As JsonSerializerSettings = New JsonSerializerSettings
                serializerSettings.TypeNameHandling = TypeNameHandling.Auto
                Return JsonConvert.SerializeObject(serializableObject, serializerSettings)
            End If
        Catch ex As Exception
            WriteMon("Error", $"Error while serializing object for database : {ex.Message}", "", 0, "HomeSeer", 0, True, 0, 0)
            Return ""
        End Try
    End Function
    Private Function DeserializeFromJsonString(Of TObjectType)(jsonString As String) As TObjectType
        If jsonString Is Nothing Then Return Nothing
        Try
            Dim serializerSettings As JsonSerializerSettings = New JsonSerializerSettings
            serializerSettings.TypeNameHandling = TypeNameHandling.Auto
            Return JsonConvert.DeserializeObject(Of TObjectType)(jsonString, serializerSettings)
        Catch ex As Exception
            WriteMon("Error", $"Error while deserializing object from database : {ex.Message}", "", 0, "HomeSeer", 0, True, 0, 0)
            Return Nothing
        End Try
    End Function


End Class
End Namespace
