' Runs the application's lifetime from first start to final shutdown. A front end calls SetPath,
' SetEXEVersion and PreInit, which opens the log database, then Init, which starts a thread
' running StartUp. StartUp runs the StartUp_* steps in a fixed order, raising ProgressBarValue
' after each, then checks and repairs device parent/child links and raises StartUpComplete. It
' then idles, polling every 100 ms for a typed "shutdown" line or the gStartShutdown flag set by
' ShutDown, and calls ShutDownApp to save state and stop subsystems. Background threads for find
' registration, the tunnel connection, the update check and a one-time file sweep watch
' gInShutDown to end their loops.
Imports System.IO
Imports System.Threading
Imports System.Threading.Thread
Imports Scheduler
Imports Scheduler.Classes
Imports HomeSeerAPI
Imports System.Net
Imports System.Runtime.CompilerServices
Imports System.Runtime.Remoting
Imports System.Runtime.Remoting.Channels.Ipc
Imports System.Text
Imports System.Net.Sockets
Imports System.Data.SQLite
Imports System.Diagnostics.Process
Imports Newtonsoft.Json
Imports System.Web
Imports HS.Gauges

Namespace SyvoNia
Partial Public Class SC_Main
#Region " Variables "
    ''' <summary>
    ''' When True, StartSentry returns at once, so no watchdog process is launched; nothing else
    ''' shown reads it.
    ''' </summary>
    Public RunningAsService As Boolean = False

    Const INIT_OK As Short = 0
    Const INIT_ERROR_NO_CONFIG_FILE As Short = 1

    ''' <summary>
    ''' Filled by Init from a DNS lookup of "localhost", upper-cased; GetServerHost returns it
    ''' unchanged.
    ''' </summary>
    Public gServerHost As String

    ''' <summary>
    ''' Set False by ShutDown and True only as the very last step of ShutDownApp. ShutDownApp
    ''' returns immediately while it is True, and IsShutdown reports it to callers waiting for the
    ''' end of shutdown.
    ''' </summary>
    Public gShutDownComplete As Boolean
    Private aLockLog() As Object = {"LockLog"}

    Private pi_menus As New ArrayList

    Public gLicenseID As String
    Public gPassword As String

    ''' <summary>
    ''' Holds the thread created by Init that runs StartUp, including its idle loop, until
    ''' ShutDownApp returns.
    ''' </summary>
    Public StartThread As Thread

    ''' <summary>
    ''' Runs SAD_Proc at below-normal priority. StartUp_StartSADThread stores the SADProc setting as
    ''' True before starting it, so it is launched at most once per configuration.
    ''' </summary>
    Dim SAD_Thread As Thread

    ''' <summary>
    ''' Only one listener is kept: StartASCII shuts the current one down before creating a
    ''' replacement.
    ''' </summary>
    Friend alink As ASCIIControl

    ''' <summary>
    ''' Passed to HSDB.SaveItemThreadInit when the configuration loads and to
    ''' HSDB.StopSaveItemThread during ShutDownApp, so both calls see the same thread slot.
    ''' </summary>
    Private DBThread As Thread

    ''' <summary>
    ''' Written by ShutDown, possibly from another thread, and read by the StartUp idle loop, which
    ''' calls ShutDownApp within about 100 ms of the flag being set.
    ''' </summary>
    Private gStartShutdown As Boolean
    ''' <summary>
    ''' Recorded by ShutDown. It is read only at the end of ShutDownApp, where it launches
    ''' restart.sh without waiting for it.
    ''' </summary>
    Private gRestartSystem As Boolean
    ''' <summary>
    ''' Recorded by ShutDown. At the end of ShutDownApp it launches update.sh with gUpdateFile as
    ''' its argument.
    ''' </summary>
    Private gUpdate As Boolean
    ''' <summary>
    ''' First argument to update.sh. When it equals FixPath(UpdateFile), the stored MD5 sum is
    ''' appended as a second argument.
    ''' </summary>
    Public gUpdateFile As String = ""

#End Region

#Region "Events"
    Public Event HSClearLog()

    Public Delegate Sub HSConfigChangedEventHandler()
    Public Event HSConfigChanged As HSConfigChangedEventHandler

    Public Event LogEntry(entry As String)
    Public Event HSAddMenu(piname As String, menu_name As String)
    Public Event HSAddMenuEx(piname As String, menu_name As String, disp_string As String)
    Public Event HSRemoveMenu(piname As String)
    Public Event SwitchTab(tab As Short)
    Public Event ConfigFileChanged() 'Event to force front-end to grab new Config file from temp folder
    Public Event ForceFront(hwnd As Integer)
    Public Event StartShutdown()
    ''' <summary>
    ''' Handlers are expected to answer synchronously by writing TestConnectionResponse before
    ''' returning, because TestAdminConnection reads the field right after raising the event.
    ''' </summary>
    Public Event TestConnection()
    Public TestConnectionResponse As String
    ''' <summary>
    ''' Handlers are expected to store the user's choice in HSMsgBoxResult before returning;
    ''' DisplayHSMsgBox returns that field right after raising the event.
    ''' </summary>
    Public Event HSMsgBox(mess As String)
    Public Event StartUpComplete()

    Public HSMsgBoxResult As Integer

    ''' <summary>
    ''' StartUp raises this once with 25, and a fully successful StartUp then raises
    ''' ProgressBarValue exactly 25 times with the values 1 through 25.
    ''' </summary>
    Public Event ProgressBarMax(value As Integer)
    Public Event ProgressBarValue(value As Integer)
#End Region

#Region "Properties"

    ''' <summary>
    ''' The getter always returns 100000, the same capacity StartUp_StartLogging passes to
    ''' clsLogging. The setter body is empty, so assigned values are discarded.
    ''' </summary>
    Public Property MemLogSize() As Integer
        Get
            Return 100000
        End Get
        Set(ByVal value As Integer)

        End Set
    End Property

    Public Property LogOrderTop() As Boolean
        Get
            Return gLogOrderBottom
        End Get
        Set(ByVal value As Boolean)
            gLogOrderBottom = value
        End Set
    End Property

    Public ReadOnly Property HSUseIEBrowser() As Boolean
        Get
            Return gUseIEBrowser
        End Get
    End Property

    Public ReadOnly Property HSLaunchWebStartup() As Boolean
        Get
            Return gLaunchWebStartup
        End Get
    End Property

#End Region
    Public Sub SignalShutdown()
    ' Tell the front-end to run the shutdown process.  Last thing it does is notify the RE by
    ' calling HSShutDown

        RaiseEvent StartShutdown()
    End Sub

    Public Sub ForceFrontFunc(hwnd As Integer)
        RaiseEvent ForceFront(hwnd)
    End Sub

    Public Sub ClearLog()
        RaiseEvent HSClearLog()
    End Sub

    Public Sub ConfigChanged()
        RaiseEvent HSConfigChanged()
    End Sub

    ''' <summary>
    ''' RaiseEvent runs the handlers on the calling thread before it returns, so the response they
    ''' store can be read on the next line. The field is cleared first, so the result is "" when no
    ''' handler writes to it. Handler exceptions are logged and the function still returns whatever
    ''' was stored before the failure.
    ''' </summary>
    Public Function TestAdminConnection() As String
        Dim ret As String = ""
        Try
            TestConnectionResponse = ""
            RaiseEvent TestConnection()
            ret = TestConnectionResponse
        Catch ex As Exception
            WriteMon("Error", "TestAdminConnection error " & ex.Message)
        End Try
        Return ret
    End Function

    ''' <summary>
    ''' The field is not cleared before the event, so if no handler writes to it, the result of the
    ''' previous message box is returned.
    ''' </summary>
    Public Function DisplayHSMsgBox(mess As String) As Integer
        Try
            RaiseEvent HSMsgBox(mess)
        Catch ex As Exception
            WriteMon("Error", "DisplayHSMsgBox error " & ex.Message)
        End Try
        Return HSMsgBoxResult
    End Function


    ''' <summary>
    ''' Returns "" until StartUp_StartLogging has created gLogSystem, for example if it is called
    ''' before PreInit.
    ''' </summary>
    Public Function GetLog() As String
        If gLogSystem IsNot Nothing Then
            Return gLogSystem.GetLog(False)
        End If
        Return ""
    End Function

    Public Sub RE_SwitchTab(tab As Short)
        ' On Error Resume Next discards any exception thrown by a SwitchTab handler, so a failing
        ' front end cannot break the caller.
        On Error Resume Next
        RaiseEvent SwitchTab(tab)
    End Sub

    Public Sub RE_ConfigFileChanged()
        RaiseEvent ConfigFileChanged() ' new config updated
    End Sub

    Sub SC_SelectMenu(piname As String, menu_item As String)

    End Sub

    ''' <summary>
    ''' Returns the same flag as IsLoading: True from PreInit until StartUp_SignalComplete clears it
    ''' partway through StartUp.
    ''' </summary>
    Public Function Initializing() As Boolean
        Return gStartingUp
    End Function

    Public Function ShuttingDown() As Boolean
        Return gInShutDown
    End Function


    ''' <summary>
    ''' Forward slashes become backslashes, so "C:/apps/hs" is stored as "C:\apps\hs". This must run
    ''' before PreInit, because the log database path and every later path are built from gExePath.
    ''' </summary>
    Public Sub SetPath(ByVal newpath As String)
        gExePath = newpath
        gExePath = gExePath.Replace("/", "\")
    End Sub

    ''' <summary>
    ''' StartUp compares this value with the assembly file version and stops at once if they differ,
    ''' so it must be set before Init.
    ''' </summary>
    Public Sub SetEXEVersion(version As String)
        EXEVersion = version
    End Sub

    Public Sub SetLogToConsole(bValue As Boolean)
        LogToConsole = bValue
    End Sub


    Public Function ServerPort() As Integer
        Return gWebSvrPort
    End Function

    Public Function ServerIPBind() As String
        If gServerAddressBind = "(No Binding)" Or gServerAddressBind = "" Then
            Return "0.0.0.0"
        Else
            Return gServerAddressBind
        End If
    End Function


    Public Function IPHost() As String
        Return gHostIP
    End Function

    ''' <summary>
    ''' Returns immediately. The real startup runs on StartThread, so callers learn of progress only
    ''' through ProgressBarValue, StartUpComplete and IsLoading.
    ''' </summary>
    Public Function Init() As String
        ' The calling thread is named "Main" here. A .NET thread name can be set only once, which
        ' is why StartUp later renames a thread only when it has no name.
        Thread.CurrentThread.Name = "Main"

        Dim ret As String

        Dim myIPHost As IPHostEntry = Dns.GetHostEntry("localhost")
        gServerHost = myIPHost.HostName.ToUpper()

        StartThread = New Thread(AddressOf StartUp)
        ' The thread gets its name before Start, so StartUp sees a non-empty name and skips its
        ' own naming block.
        StartThread.Name = "(System)_" + ThreadDate() + "_Startup"
        StartThread.Start()

        Return ret
    End Function

    Public Function IsLoading() As Boolean
        Return gStartingUp
    End Function

    ''' <summary>
    ''' Every exception from the sweep is discarded, so a failed scan just ends the thread.
    ''' </summary>
    Private Sub SAD_Proc()
        Try
            SAD_RD(gExePath)
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Shared across instances and set once in PreInit, at the moment startup begins.
    ''' </summary>
    Public Shared AppStartDateTime As Date

    ''' <summary>
    ''' Walks SourceDir depth first. It queues each file whose trimmed, lower-cased name is
    ''' "hssdecoder.exe", recurses into every subdirectory, and deletes this level's queued files
    ''' only after all subdirectories are finished. Each recursion level has its own queue, so
    ''' deeper matches are removed before shallower ones.
    ''' </summary>
    Private Sub SAD_RD(ByVal SourceDir As String)
        Dim di As New DirectoryInfo(SourceDir)
        Dim fso As FileSystemInfo
        Dim sd As DirectoryInfo
        Dim delq As New Queue
        Try
            ' An error while listing skips the rest of this directory's scan, but files already
            ' queued are still deleted by the block below.
            For Each fso In di.GetFileSystemInfos
                If fso.Name.ToLower.Trim = "hssdecoder.exe" Then
                    delq.Enqueue(fso.FullName)
                End If
                ' DoEvents pumps pending window messages so that a long scan keeps the message
                ' loop responsive.
                Application.DoEvents()
            Next
            Dim dirs As FileSystemInfo() = di.GetDirectories("*")
            For Each sd In dirs
                SAD_RD(sd.FullName)
                Application.DoEvents()
            Next
        Catch
        End Try
        Try
            Dim delf As String = ""
            If delq.Count > 0 Then
                While delq.Count > 0
                    delf = delq.Dequeue.ToString
                    Try
                        ' Clearing attributes removes a read-only flag that would otherwise make
                        ' File.Delete fail.
                        File.SetAttributes(delf, FileAttributes.Normal)
                    Catch ex As Exception

                    End Try
                    Application.DoEvents()
                    Try
                        ' Deletion is tried twice, with message pumping in between. If the first
                        ' attempt succeeds, the second is harmless, because File.Delete does not
                        ' throw when the file is already gone.
                        File.Delete(delf)
                    Catch ex As Exception

                    End Try
                    Application.DoEvents()
                    Try
                        File.Delete(delf)
                    Catch ex As Exception

                    End Try
                End While
            End If
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Must run once, after SetPath and before Init. It marks startup as in progress and opens the
    ''' log database, so WriteMon calls made during StartUp already have a log.
    ''' </summary>
    Public Sub PreInit()
        AppStartDateTime = Now()

        gStartingUp = True

        ' CRYPTO_PW is rewritten in place from its own current value, so calling PreInit a second
        ' time would apply DecodeHex to the already converted value.
        CRYPTO_PW = DecodeHex(CRYPTO_PW, en_US)

        HE2 = New HSCompWebTable
        StartUp_StartLogging()
    End Sub

    Public Property NeedToDisplayRegistrationPage As Boolean
        Get

        End Get
        Set(value As Boolean)
            gDisplayRegistrationPage = True
        End Set
    End Property

    ''' <summary>
    ''' Runs on its own thread, started near the end of StartUp. It first sleeps
    ''' gUpdateCheckDelayMinutes minutes (for example 5 gives 1000 × 60 × 5 = 300000 ms), then gives
    ''' up if shutdown has begun. Otherwise it checks for updates, refreshes notifications and
    ''' checks plug-in updates. Any failure is discarded.
    ''' </summary>
    Private Sub CheckForAvailableUpdates()
        Try
            Thread.Sleep(1000 * (60 * gUpdateCheckDelayMinutes))
            If gInShutDown Then Exit Sub
            Dim val As String = ""
            CheckUpdateAvailable(val)
            gNotificationManager.RefreshNotifications(True)
            UpdaterV2.CheckForPluginUpdates()
        Catch ex As Exception

        End Try
    End Sub

    Private Sub CheckForUpdates()

    End Sub


    ''' <summary>
    ''' Runs on StartThread. It checks the version, seeds settings.ini and runs the startup steps in
    ''' dependency order. It then verifies device links, raises StartUpComplete and never returns
    ''' until ShutDownApp has run. If the version check fails, it returns at once without raising
    ''' StartUpComplete.
    ''' </summary>
    Public Sub StartUp()

        Dim RestartStep As Integer = 1

        Dim newversion As String = GetAssemblyFileVersion()
        ' EXEVersion comes from SetEXEVersion. A mismatch with the loaded assembly's file version
        ' ends StartUp before anything else is created.
        If newversion <> EXEVersion Then
            Console.WriteLine("Installation problem, Scheduller.dll is the incorrect file, try a re-install")
            Exit Sub
        End If

        gStartupLog = True

        RaiseEvent ProgressBarMax(25)

        Try
            ' If settings.ini is missing, it is seeded with a "[Settings]" header and
            ' gFirstTimeStartup=True. AppendAllText creates the file when it does not exist, and
            ' any failure is discarded.
            Dim settingsini As String = FixPath(gExePath & "\Config\settings.ini")

            If Not File.Exists(settingsini) Then
                File.AppendAllText(settingsini, "[Settings]" & vbCrLf)
                File.AppendAllText(settingsini, "gFirstTimeStartup=True" & vbCrLf)
            End If

        Catch ex As Exception

        End Try
        ' StartUp_CheckRestore assigns this path again after copying a restored Config folder.
        gSettingsINI = New CiniFile
        gSettingsINI.INIFile = gExePath & "\Config\settings.ini"

        ' The list is only created when absent. ShutDownApp sets it back to Nothing.
        If gInHomeSeer Is Nothing Then gInHomeSeer = New List(Of String)
        gInHomeSeer.Add("It's Alive!")

        Dim l_version As String = ""

        Try
            Try
                ' A thread name can be assigned only once. Both checks therefore rename the thread
                ' only when it has no name or a blank one, and every failure is discarded. When
                ' StartUp runs on StartThread, the name set by Init means neither branch runs.
                If Thread.CurrentThread.Name Is Nothing Then
                    Try
                        Thread.CurrentThread.Name = "(System)_" + ThreadDate() + "_HomeSeer Main"
                    Catch ex As Exception
                    End Try
                End If
            Catch ex As Exception

            End Try
            Try
                If Thread.CurrentThread.Name.Trim = "" Then
                    Try
                        Thread.CurrentThread.Name = "(System)_" + ThreadDate() + "_HomeSeer Main"
                    Catch ex As Exception
                    End Try

                End If
            Catch ex As Exception

            End Try
        Catch ex As Exception

        End Try

        ' RestartStep counts completed steps. Each ProgressBarValue call reports the current count
        ' and then increments it, so the front end sees 1, 2, 3 and so on up to 25.
        RaiseEvent ProgressBarValue(RestartStep)
        RestartStep += 1

        ' Steps that do not catch their own exceptions land in the Catch at the end of this block.
        ' There the remaining steps are skipped, StartShutdown is raised, and execution still
        ' falls through to the device check and the idle loop.
        Try

            ' RM.GS is used by StartUp_VersionMessage, so RM has to be assigned before that step.
            StartUp_StartResourceManager()
            StartUp_CreateDirectories()
            RaiseEvent ProgressBarValue(RestartStep)
            RestartStep += 1

            ' A restored Config folder has to be copied in before StartUp_GetSettings reads the
            ' settings, or the old values would be loaded.
            StartUp_CheckRestore()
            RaiseEvent ProgressBarValue(RestartStep)
            RestartStep += 1

            StartUp_GetSettings()
            RaiseEvent ProgressBarValue(RestartStep)
            RestartStep += 1

            ' l_version is still empty here, so the optional extra line in StartUp_VersionMessage
            ' is never written on this path.
            StartUp_VersionMessage(l_version)
            RaiseEvent ProgressBarValue(RestartStep)
            RestartStep += 1

            gPISC_Ref = Me

            RaiseEvent ProgressBarValue(RestartStep)
            RestartStep += 1

            StartUp_StartSADThread()
            RaiseEvent ProgressBarValue(RestartStep)
            RestartStep += 1

            ' The classes created here must exist before the later steps use them.
            ' StartUp_WebServer needs gWebServer, StartUp_Plugins needs gHSPI, and the
            ' notification and dashboard managers need hsiface.
            StartUp_CreateClasses_1()
            RaiseEvent ProgressBarValue(RestartStep)
            RestartStep += 1


            StartUp_CreateClasses_2()
            RaiseEvent ProgressBarValue(RestartStep)
            RestartStep += 1

            ' This runs before StartUp_SpeakerClass. gSpeech is therefore usually still Nothing at
            ' this point, and the VRChanged call inside StartUp_Database is skipped by its null
            ' check.
            StartUp_Database()
            WriteMon("Startup", "HomeSeer version is: " & EXEVersion)
            RaiseEvent ProgressBarValue(RestartStep)
            RestartStep += 1

            StartUp_SpeakerClass()
            RaiseEvent ProgressBarValue(RestartStep)
            RestartStep += 1

            ' Scripting is set up before StartUp_RunStartScript and before the shutdown path can
            ' run scripts.
            Trigger.InitScripting()

            gProgStartTime = DateTime.Now

            RaiseEvent ProgressBarValue(RestartStep)
            RestartStep += 1

            RaiseEvent ProgressBarValue(RestartStep)
            RestartStep += 1

            ' The Boolean result is not used here. Registration status limits later behaviour only
            ' through the check in StartUp_RunStartScript.
            StartUp_CheckMoney()

            RaiseEvent ProgressBarValue(RestartStep)
            RestartStep += 1

            ' Blocks until the web server leaves the not-started state, so no later step runs
            ' before the HTTP server has reported a status.
            StartUp_WebServer()
            RaiseEvent ProgressBarValue(RestartStep)
            RestartStep += 1

            StartUp_TimeCheck()
            RaiseEvent ProgressBarValue(RestartStep)
            RestartStep += 1

            StartUp_Automation()
            RaiseEvent ProgressBarValue(RestartStep)
            RestartStep += 1

            StartUp_SpeechRemoting()
            RaiseEvent ProgressBarValue(RestartStep)
            RestartStep += 1

            StartUp_StartEnergy()
            RaiseEvent ProgressBarValue(RestartStep)
            RestartStep += 1

            StartUp_Misc()
            RaiseEvent ProgressBarValue(RestartStep)
            RestartStep += 1

            StartUp_Plugins()

            HST_Server = New VELBEVAN.HSTServer


            ' Each new notification is turned by NotificationHandler into a trigger evaluation.
            ' The managers are created after the plug-ins and before startup is signalled
            ' complete.
            gNotificationManager = New HomeSeerUtil.NotificationManager.NotificationManager(hsiface)
            AddHandler gNotificationManager.NewNotification, AddressOf NotificationHandler
            gDashboardManager = New HomeSeerUtil.DashboardManager.DashboardManager(hsiface)

            RaiseEvent ProgressBarValue(RestartStep)
            RestartStep += 1

            ' Releases waiters on gWaitAppStartingComplete and clears gStartingUp before
            ' power-fail recovery and the start script run, so IsLoading turns False while those
            ' steps are still running.
            StartUp_SignalComplete()
            RaiseEvent ProgressBarValue(RestartStep)
            RestartStep += 1

            ' This step may sleep on this thread for up to 600 seconds, which delays the start
            ' script, the scheduler and everything after it.
            StartUp_PowerFailRecovery()
            RaiseEvent ProgressBarValue(RestartStep)
            RestartStep += 1

            StartUp_RunStartScript()

            WriteMon("Startup", "Starting Event Scheduler...")
            RaiseEvent ProgressBarValue(RestartStep)
            RestartStep += 1

            ' The scheduler starts only after power-fail recovery and the start script, so
            ' scheduled events do not run while those are in progress.
            Trigger.InitScheduler()

            Global_UtilsHS4.functions.DevicesInEventsCacheInit()

            RaiseEvent ProgressBarValue(RestartStep)
            RestartStep += 1

            StartSentry()


            StartUp_MYHS()


            StartASCII()

            ' The thread sleeps for the configured delay before doing anything, so starting it
            ' here does not hold up StartUp.
            Dim checkupdate_thread As New Thread(AddressOf CheckForAvailableUpdates)
            checkupdate_thread.Start()

            Dim lc As New LinuxCommand
            ' post_update.sh runs once, and StartUp waits for it (True). It is then deleted so
            ' that it runs only on the first start after an update; its exit code is ignored.
            If File.Exists(FixPath(gExePath & "/post_update.sh")) Then
                Dim updateres As Integer = lc.Execute("./post_update.sh", "", True)
                File.Delete(FixPath(gExePath & "/post_update.sh"))
                WriteMon("Info", "Processing updates completed.")
            End If

            ' led.sh is given "green" once startup has finished; ShutDownApp gives it "red" near
            ' the end of shutdown.
            Dim retval_led As Integer = lc.Execute("./led.sh", "green", True)

        Catch ex As Exception
            WriteMon("Error", "Unable to load, most likely the application is not installed properly: " & ex.Message)
            RaiseEvent StartShutdown
        End Try
        ' Walks every device. For each Parent_Root it checks that every listed child ref is
        ' non-zero, exists, is marked Child and lists exactly this parent. For each Child it
        ' checks that its single parent exists and lists it back. Problems are logged and counted
        ' in numIssues. A missing parent is recreated, and a parent that omits the child gets it
        ' added back.
        Try
            WriteMon("Info", "Checking device parent child relationships...")
            Dim dvenum As clsDeviceEnumeration = DV_Request(DeviceList_Request.All_Devices)
            Dim pdv As DeviceClass
            Dim numIssues As Integer = 0
            Do Until dvenum.Finished
                pdv = dvenum.GetNext()
                ' The enumeration can yield Nothing entries; they are skipped rather than ending
                ' the loop.
                If pdv Is Nothing Then Continue Do

                If pdv.HSRelationship = HomeSeerAPI.Enums.eRelationship.Parent_Root Then
                    If pdv.HSAssociatedDevices.Count > 0 Then
                        For Each cdvref As Integer In pdv.HSAssociatedDevices
                            If cdvref > 0 Then
                                Dim cdv As DeviceClass = GetDeviceByRef(cdvref)

                                If cdv IsNot Nothing Then
                                    If cdv.HSRelationshipRaw = HomeSeerAPI.Enums.eRelationship.Child Then
                                        If cdv.HSAssociatedDevices Is Nothing Then
                                            WriteMon("Warning", "Issue checking parent device (" & pdv.HSRef.ToString & ") " & DeviceName(pdv.HSRef))
                                            WriteMon("Warning", "Device (" & cdv.HSRef.ToString & ") " & DeviceName(cdv.HSRef) & " is marked as a child, but does not have a reference to its parent")
                                            numIssues += 1
                                        Else
                                            ' The consistent case is a child that lists exactly
                                            ' one associated device, equal to this parent's ref.
                                            ' Such a child is passed silently and everything else
                                            ' is reported.
                                            If cdv.HSAssociatedDevices.Count = 1 Then
                                                If cdv.HSAssociatedDevices.ElementAt(0) = pdv.HSRef Then
                                                Else
                                                    WriteMon("Warning", "Issue checking parent device (" & pdv.HSRef.ToString & ") " & DeviceName(pdv.HSRef))
                                                    WriteMon("Warning", "Device (" & cdv.HSRef.ToString & ") " & DeviceName(cdv.HSRef) & " is marked as child, but references the wrong parent: " & cdv.HSAssociatedDevices.ElementAt(0).ToString)
                                                    numIssues += 1
                                                End If
                                            Else
                                                WriteMon("Warning", "Issue checking parent device (" & pdv.HSRef.ToString & ") " & DeviceName(pdv.HSRef))
                                                WriteMon("Warning", "Device (" & cdv.HSRef.ToString & ") " & DeviceName(cdv.HSRef) & " is marked as child, but does not reference any parent")
                                                numIssues += 1
                                            End If
                                        End If

                                    ElseIf cdv.HSRelationshipRaw <> HomeSeerAPI.Enums.eRelationship.Child Then
                                        WriteMon("Warning", "Issue checking parent device (" & pdv.HSRef.ToString & ") " & DeviceName(pdv.HSRef))
                                        WriteMon("Warning", "Device (" & cdv.HSRef.ToString & ") " & DeviceName(cdv.HSRef) & " is not marked as child, but parent device " & pdv.HSRef.ToString & " includes it as a child")
                                        numIssues += 1
                                    End If
                                Else
                                    WriteMon("Warning", "Issue checking parent device (" & pdv.HSRef.ToString & ") " & DeviceName(pdv.HSRef))
                                    WriteMon("Warning", "Device (" & pdv.HSRef.ToString & ") " & DeviceName(pdv.HSRef) & " references a child device with a device ref of " & cdvref.ToString & " but the device does not exist")
                                    numIssues += 1
                                End If
                            Else
                                WriteMon("Warning", "Issue checking parent device (" & pdv.HSRef.ToString & ") " & DeviceName(pdv.HSRef))
                                WriteMon("Warning", "Device (" & pdv.HSRef.ToString & ") " & DeviceName(pdv.HSRef) & " references a child device with a device ref of 0")
                                numIssues += 1
                            End If
                        Next
                    End If
                ElseIf pdv.HSRelationship = HomeSeerAPI.Enums.eRelationship.Child Then
                    If pdv.HSAssociatedDevices.Count = 1 Then
                        ' A child is expected to list exactly one associated device, its parent.
                        ' That ref is looked up to see whether the parent still exists.
                        Dim pardv As DeviceClass = GetDeviceByRef(pdv.HSAssociatedDevices.ElementAt(0))
                        If pardv Is Nothing Then
                            numIssues += 1
                            WriteMon("Warning", "Issue checking child device (" & pdv.HSRef.ToString & ") " & DeviceName(pdv.HSRef))
                            WriteMon("Warning", "Device (" & pdv.HSRef.ToString & ") " & DeviceName(pdv.HSRef) & " references a parent, but the parent does not exist, missing parent ref: " & pdv.HSAssociatedDevices.ElementAt(0).ToString)
                            'Recreate parent here
                            Try
                                WriteMon(HomeSeer.PluginSdk.Logging.ELogType.Warning, "HomeSeer", "Recreating missing device and attaching orphaned features. New device is named 'Recreated Missing Device'")
                                ' Worked case: child 57 lists parent 12, which no longer exists. A
                                ' new Parent_Root device is created with HSRef 12 and child 57 in
                                ' its associated list, so the existing reference from 57 resolves
                                ' again. It is added to the device list and saved; failures are
                                ' discarded.
                                Dim newDev As New DeviceClass
                                newDev.HSName = "Recreated Missing Device"
                                newDev.HSLocation = "Unknown"
                                newDev.HSLocation2 = "Unknown"
                                newDev.HSRef = pdv.HSAssociatedDevices.ElementAt(0) ' restore the device ref so children work
                                newDev.HSAssociatedDevice_Add(pdv.HSRef) ' restore the device that references it
                                newDev.HSRelationship = HomeSeerAPI.Enums.eRelationship.Parent_Root ' now a parent of the child
                                newDev.HSUserNote = "The missing parent device was recreated due to it being missing. Lost features were reattached."

                                DV_Request(DeviceList_Request.Add_Device, newDev)
                                SaveDevice(newDev)
                            Catch ex As Exception

                            End Try

                        ElseIf pardv.HSAssociatedDevices.Contains(pdv.HSRef) Then
                        Else
                            numIssues += 1
                            WriteMon("Warning", "Issue checking child device (" & pdv.HSRef.ToString & ") " & DeviceName(pdv.HSRef))
                            WriteMon("Warning", "Device (" & pdv.HSRef.ToString & ") " & DeviceName(pdv.HSRef) & " references a parent, but the parent does not reference this child")
                            Try
                                ' The link is repaired in memory by adding the child's ref to the
                                ' parent's associated list; nothing is saved at this point.
                                pardv.HSAssociatedDevice_Add(pdv.HSRef)
                                WriteMon(HomeSeer.PluginSdk.Logging.ELogType.Warning, "HomeSeer", "Child device(" & pdv.HSRef.ToString & ") has been added back to the parent & (" & pardv.HSRef.ToString & ")")

                            Catch ex As Exception

                            End Try
                        End If
                    ElseIf pdv.HSAssociatedDevices.Count = 0 Then
                        WriteMon("Warning", "Issue checking child device (" & pdv.HSRef.ToString & ") " & DeviceName(pdv.HSRef))
                        WriteMon("Warning", "Device (" & pdv.HSRef.ToString & ") " & DeviceName(pdv.HSRef) & " does not reference a parent, it should reference one parent")
                    Else
                        WriteMon("Warning", "Issue checking child device (" & pdv.HSRef.ToString & ") " & DeviceName(pdv.HSRef))
                        WriteMon("Warning", "Device (" & pdv.HSRef.ToString & ") " & DeviceName(pdv.HSRef) & " does not reference a parent, or references too many parents")
                    End If
                End If
            Loop
            If numIssues > 0 Then
                WriteMon("Info", "Found " & numIssues.ToString & " issue(s) with devices")
            Else
                WriteMon("Info", "No device issues found")
            End If
        Catch ex As Exception
            WriteMon("Info", "Error checking devices: " & ex.Message)
        End Try

        WriteMon("Startup", "Start up complete.")
        ' Raised whether or not the startup steps succeeded; after a failure, StartShutdown has
        ' already been raised in the catch above.
        RaiseEvent StartUpComplete

        ' The outer loop restarts the polling loop after any exception and shows the prompt again,
        ' so a console or event error cannot end the thread before a shutdown request.
        While 1
            Try
                Dim sTyped As String = ""
                If LogToConsole Then
                    Console.WriteLine("Type 'shutdown' to shutdown HomeSeer" & vbCrLf)
                    Console.Write("> ")
                End If
                While 1
                    ' Each pass pumps messages and sleeps 100 ms, which bounds the delay before a
                    ' shutdown request is handled.
                    Application.DoEvents()
                    Thread.Sleep(100)
                    If LogToConsole Then
                        If Console.KeyAvailable = True Then
                            Dim cki As ConsoleKeyInfo = Console.ReadKey()
                            ' Keys are collected until the buffer holds a line feed. The whole
                            ' buffer is then searched for "shutdown", ignoring case, so "Shutdown
                            ' now" matches too. Any other line clears the buffer and shows the
                            ' prompt again.
                            sTyped &= cki.KeyChar
                            If sTyped.Contains(vbLf) Then
                                If sTyped.ToLower.Contains("shutdown") Then
                                    ShutDownApp()
                                    Exit Sub
                                Else
                                    sTyped = ""
                                    Console.Write("> ")
                                End If
                            End If
                        End If
                    End If
                    ' Set by ShutDown from another thread. Shutdown work runs on this thread,
                    ' after which StartUp returns.
                    If gStartShutdown Then
                        ShutDownApp()
                        Exit Sub
                    End If
                End While
            Catch ex As Exception
                WriteMon("Error", "In main thread: " & ex.Message)
            End Try
        End While
    End Sub

    ''' <summary>
    ''' sender must be a NotificationLocal. The notification's Category and the current time are
    ''' queued as a notification trigger evaluation. A cast or queueing failure is discarded, so a
    ''' bad notification raises no error.
    ''' </summary>
    Private Shared Sub NotificationHandler(sender As Object, e As EventArgs)
        Try
            Dim notification As HomeSeerUtil.NotificationManager.NotificationLocal = CType(sender, HomeSeerUtil.NotificationManager.NotificationLocal)
            Dim eval As New Scheduler.Classes.clsEventTriggerEval_NOTIFICATION
            eval.NotificationType = notification.Category
            eval.TimeVal = Date.Now
            Trigger.TriggerEvalEnqueue(eval, False)
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' Can be called again to restart the listener. The old listener is shut down first, and a new
    ''' one is created only while gEnableASCIIPort is True. When the port is disabled, alink keeps
    ''' referring to the stopped listener.
    ''' </summary>
    Public Sub StartASCII()
        Try
            If alink IsNot Nothing Then
                Try

                    alink.Shutdown()
                Catch ex As Exception

                End Try
            End If
            If gEnableASCIIPort Then
                alink = New ASCIIControl
                alink.Init()
            End If
        Catch ex As Exception
            WriteMon("Error", "Starting ASCII listener: " & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Runs only when a RestoreConfig folder exists. Each of the Config, Data, scripts and html
    ''' subfolders present there is copied over the live folder with overwrite, and each copy
    ''' failure is logged separately while the others continue. Afterwards the whole RestoreConfig
    ''' folder is deleted, even if some copies failed, so a restore is attempted only once.
    ''' </summary>
    Private Sub StartUp_CheckRestore()
        If Directory.Exists(FixPath(gExePath & "\RestoreConfig")) Then
            If Directory.Exists(FixPath(gExePath & "\RestoreConfig\Config")) Then
                Try
                    CopyDirectory(FixPath(gExePath & "\RestoreConfig\Config"), FixPath(gExePath & "\Config"), True)
                    gSettingsINI.INIFile = gExePath & "\Config\settings.ini"
                    WriteMon("Startup", "Config folder has been restored from backup.")
                Catch ex As Exception
                    WriteMon("Error", "During Configuration restore, unable to restore Config folder: " & ex.Message)
                End Try
            End If
            If Directory.Exists(FixPath(gExePath & "\RestoreConfig\Data")) Then
                Try
                    CopyDirectory(FixPath(gExePath & "\RestoreConfig\Data"), FixPath(gExePath & "\Data"), True)
                    WriteMon("Startup", "Data folder has been restored from backup.")
                Catch ex As Exception
                    WriteMon("Error", "During Configuration restore, unable to restore Data folder: " & ex.Message)
                End Try
            End If
            If Directory.Exists(FixPath(gExePath & "\RestoreConfig\scripts")) Then
                Try
                    CopyDirectory(FixPath(gExePath & "\RestoreConfig\scripts"), FixPath(gExePath & "\scripts"), True)
                    WriteMon("Startup", "Scripts folder has been restored from backup.")
                Catch ex As Exception
                    WriteMon("Error", "During Configuration restore, unable to restore Scripts folder: " & ex.Message)
                End Try
            End If
            If Directory.Exists(FixPath(gExePath & "\RestoreConfig\html")) Then
                Try
                    CopyDirectory(FixPath(gExePath & "\RestoreConfig\html"), FixPath(gExePath & "\html"), True)
                    WriteMon("Startup", "HTML folder has been restored from backup.")
                Catch ex As Exception
                    WriteMon("Error", "During Configuration restore, unable to restore HTML folder: " & ex.Message)
                End Try
            End If
            Try
                Directory.Delete(FixPath(gExePath & "\RestoreConfig"), True)
            Catch ex As Exception
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Copies SourcePath into DestPath recursively. The destination's parent must already exist, or
    ''' DirectoryNotFoundException is thrown; the destination itself is created when missing. With
    ''' Overwrite False, a file already at the destination is kept, so copying a.txt onto a folder
    ''' that has a.txt leaves the old file. A missing source also throws.
    ''' </summary>
    Private Sub CopyDirectory(SourcePath As String, DestPath As String, Optional Overwrite As Boolean = False)
        'Requires Imports System.IO

        Dim SourceDir As DirectoryInfo = New DirectoryInfo(SourcePath)
        Dim DestDir As DirectoryInfo = New DirectoryInfo(DestPath)

        If SourceDir.Exists Then

            'if destination SubDir's parent SubDir doesn't exist
            If Not DestDir.Parent.Exists Then
                Throw New DirectoryNotFoundException _
            ("Destination directory does not exist: " + DestDir.Parent.FullName)
            End If

            If Not DestDir.Exists Then
                DestDir.Create()
            End If

            ' The loop variable File hides System.IO.File inside the loop, which is why the
            ' existence check below has to be written IO.File.Exists.
            For Each File As FileInfo In SourceDir.GetFiles

                If Overwrite Then
                    File.CopyTo(Path.Combine(DestDir.FullName, File.Name), True)
                Else
                    If Not IO.File.Exists(Path.Combine(DestDir.FullName, File.Name)) Then
                        File.CopyTo(Path.Combine(DestDir.FullName, File.Name), False)
                    End If
                End If

            Next

            For Each SubDir As DirectoryInfo In SourceDir.GetDirectories
                CopyDirectory(SubDir.FullName, Path.Combine(DestDir.FullName, SubDir.Name), Overwrite)
            Next

        Else
            Throw New DirectoryNotFoundException _
            ("Source directory does not exist: " + SourceDir.FullName)
        End If

    End Sub

    ''' <summary>
    ''' Writes a banner of asterisk lines with the version text centred in 80 columns, followed by
    ''' runtime version notes. Any failure, for example RM being Nothing, is discarded silently.
    ''' </summary>
    Private Sub StartUp_VersionMessage(ByRef Local As String)
        Dim s As String = ""
        Try

            s = RM.GS("HomeSeerVersion") & " " & EXEVersion & " Edition: " & clsRegister.GetHSEditionString() & " " & RM.GS("StartingNow")

            Dim b As Short
            Try
                ' Padding is (80 − length) / 2, rounded by Convert.ToInt32 to the nearest even
                ' number on halves. A 50-character text gets 15 spaces, and a 51-character text
                ' gives 14.5, which becomes 14. Text longer than 80 characters gives a negative
                ' value, which is clamped to 1 below.
                b = CShort(Convert.ToInt32((80 - Len(s)) / 2))
            Catch
                b = 1
            End Try
            If b < 1 Then b = 1

            WriteMon(RM.GS("startup"), " ")
            WriteMon(RM.GS("startup"), "********************************************************************************")
            WriteMon(RM.GS("startup"), Space(b) & s)
            WriteMon(RM.GS("startup"), "********************************************************************************")
            WriteMon(RM.GS("startup"), " ")
            ' Only runtime majors below 2, or major 2 with a non-zero minor, produce a message;
            ' any other runtime version writes nothing here.
            If Environment.Version.Major < 2 Then
                WriteMon("Error", "Microsoft .NET Framework version 2.0 is required to run this version of HomeSeer")
                WriteMon("Error", "Microsoft .NET Framework version " & Environment.Version.Major.ToString & "." & Environment.Version.Minor.ToString & " is installed")
            ElseIf Environment.Version.Major = 2 And Environment.Version.Minor > 0 Then
                WriteMon("Startup", "Microsoft .NET Framework version " & Environment.Version.Major.ToString & "." & Environment.Version.Minor.ToString & " is installed")
            End If

            If Not String.IsNullOrEmpty(Local) Then
                WriteMon(RM.GS("startup"), Local)
            End If
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' Uses the current UI culture. If construction fails, the failure is logged and RM is left as
    ''' it was.
    ''' </summary>
    Private Sub StartUp_StartResourceManager()
        Dim current As System.Globalization.CultureInfo = System.Globalization.CultureInfo.CurrentUICulture
        Try

            RM = New HSResCode(current)
        Catch ex As Exception
            WriteMon("Startup", "Error starting Resource Manager - messages may not display properly: " & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Points HSDBLog at Logs\HomeSeerLog.hsd and creates the database if the file is missing. If
    ''' the file exists but its version differs from DBVER, or fc comes back True, the old file is
    ''' moved to a .Bak name and a fresh database is created. gLogSystem is always created here if
    ''' it does not exist yet.
    ''' </summary>
    Private Sub StartUp_StartLogging()
        HSDBLog = New SyvoNia.AlvoTra.LogDatabase
        Dim logfile As String = FixPath(gExePath & "\Logs\HomeSeerLog.hsd")
        Dim origlogfile As String = logfile
        Dim msg As String = ""

        HSDBLog.SetDB(logfile)

        If Not FileExists(logfile) Then
            msg = HSDBLog.CreateLogDB(logfile)
        Else
            Dim logdbver As Integer
            Dim fc As Boolean
            Dim haveHSLogDB As Boolean
            Try
                ' If reading the version throws, it is treated as -1, which sends the file down
                ' the rebuild path whenever DBVER is some other value.
                logdbver = HSDBLog.GetDBVersion(fc)
            Catch ex As Exception
                logdbver = -1
            End Try

            If logdbver <> HSDBLog.DBVER Or fc Then
                Try
                    Dim fcount As Integer = 0
                    ' The loop finds the first unused name in the chain X.Bak, X.Bak.Bak, and so
                    ' on. Once five .Bak suffixes exist, fcount passes 4 and the loop stops, so
                    ' the fifth name is reused. At most five backups are kept, and the deepest one
                    ' is replaced on each further rebuild.
                    While 1
                        If FileExists(logfile & ".Bak") Then
                            fcount += 1
                            If fcount > 4 Then
                                Exit While
                            End If
                            logfile &= ".Bak"
                        Else
                            Exit While
                        End If
                    End While

                    logfile &= ".Bak"

                    If FileExists(logfile) Then
                        File.Delete(logfile)
                    End If
                    File.Copy(origlogfile, logfile)
                    File.Delete(origlogfile)
                    ' The path is reset to the original name so the new database is created where
                    ' SetDB already points.
                    logfile = origlogfile

                    msg = HSDBLog.CreateLogDB(logfile)

                    haveHSLogDB = True

                    If gLogSystem Is Nothing Then
                        gLogSystem = New clsLogging(100000)
                    End If

                    WriteMon(HomeSeer.PluginSdk.Logging.ELogType.Warning, "HomeSeer", "Note that your log file has been updated to a new version and your old log file has been renamed with a .bak extension.")
                Catch ex As Exception
                    WriteMon("Logging", "Error - exception updating log database: " & ex.Message)
                End Try
            End If
        End If

        If Not StringIsNullOrEmpty(msg) Then
            WriteMon("Logging", "Result of the attempted creation of a new log database: " & msg)
        End If

        Dim LogChanged As Boolean = True
        ' Same 100000-entry capacity as the early creation in the rebuild branch; it only runs if
        ' that branch did not already create the log.
        If gLogSystem Is Nothing Then
            gLogSystem = New clsLogging(100000)
        End If
    End Sub

    Private Sub StartUp_StartEnergy()
        StartUp_StartEnergy_Real()
    End Sub

    ''' <summary>
    ''' Each service has its own Try, so a failure in the updater, the find service or the disk-size
    ''' read does not stop the later one-time migrations.
    ''' </summary>
    Private Sub StartUp_Misc()
        Try
            WriteMon("Startup", "Updater services starting...")
            InitUpdater()
        Catch ex As Exception
            WriteMon("Error", "Exception starting updater services: " & ex.Message)
        End Try
        Try
            WriteMon("Startup", "Starting Find service...")
            StartFindService()
        Catch ex As Exception
            WriteMon("Error", "Exception starting Find service: " & ex.Message)
        End Try

        Try
            ' The blockdev output is converted with Convert.ToInt64. If the command fails or
            ' prints something that is not a number, the exception is discarded and gLinuxDiskSize
            ' keeps its previous value.
            Dim size As String = RunLinuxCommand("blockdev --getsize64  /dev/mmcblk0")
            Console.WriteLine("Disk size: " & size)
            gLinuxDiskSize = Convert.ToInt64(size)
        Catch
        End Try

        Try
            ' A stored True in gUpgradedTo42 makes this upgrade run once. An unparsable value
            ' makes CBool throw, and the exception is discarded without upgrading.
            gUpgradedTo42 = CBool(SyvoNia.Global_Utils.GetConfigSetting("HomeSeer", "Settings", "gUpgradedTo42", "False").Trim)
            If gUpgradedTo42 = False Then
                UpgradeTo42()
            End If
        Catch ex As Exception

        End Try

        ' This migration runs on every start, but it checks its own stored flag and only does work
        ' the first time.
        EventDeviceActionControlValueMigration()
    End Sub

    ''' <summary>
    ''' For each device flagged LOG_ALL_CHANGES, the two narrower flags LOG_DEVICE_CHANGES and
    ''' LOG_EVENT_CHANGES are also set; the original flag is left as it is. A single DeviceModified
    ''' save then covers all devices. The done flag is saved even when LocalCopy is Nothing, but an
    ''' exception skips it, so the upgrade is tried again on the next start.
    ''' </summary>
    Private Sub UpgradeTo42()
        Try
            Dim de As clsDeviceEnumeration = DV_Request(DeviceList_Request.All_Devices)
            If de.LocalCopy IsNot Nothing Then
                For Each d As Scheduler.Classes.DeviceClass In de.LocalCopy

                    If d IsNot Nothing Then
                        If d.MISC_Check(Nothing, HomeSeerAPI.Enums.dvMISC.LOG_ALL_CHANGES) Then
                            d.MISC_Set(Nothing, HomeSeerAPI.Enums.dvMISC.LOG_DEVICE_CHANGES)
                            d.MISC_Set(Nothing, HomeSeerAPI.Enums.dvMISC.LOG_EVENT_CHANGES)
                        End If
                    End If
                Next
                AlvoTra.DoDBConfigItem(Classes.DBDoWhat.DeviceModified, "", 0)
                WriteMon(HomeSeer.PluginSdk.Logging.ELogType.Info, "HomeSeer", "Configuration has been upgraded for version 4.2.X.X")
            End If

            SyvoNia.Global_Utils.SaveConfigSetting("HomeSeer", "Settings", "gUpgradedTo42", "True", False, "")
        Catch
        End Try
    End Sub

    Private Sub StartUp_RunStartScript()
        Try
            ' The start script runs for any registration status other than NOT_REGISTERED. The
            ' name is relative to the scripts folder, and a missing file only produces a warning.
            If clsRegister.GetRegistrationStatus <> HomeSeerAPI.Enums.REGISTRATION_MODES.NOT_REGISTERED Then
                If gStartupScript <> "" Then
                    If File.Exists(FixPath(gExePath & "\scripts\" & gStartupScript)) Then
                        WriteMon("Startup", "Running the startup script " & gStartupScript)
                        TriggerRunScript(gStartupScript, True, 0, "", False, "Startup", "", -1, "", Nothing, 0, True)
                    Else
                        WriteMon("Warning", "The specified startup script " & gStartupScript & " was not found")
                    End If
                End If
            End If
        Catch ex As Exception
            WriteMon("Error", "Exception trying to execute Startup script: " & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Disabled event processing only logs a warning. The executive and event monitor threads are
    ''' still started, each in its own Try.
    ''' </summary>
    Private Sub StartUp_Automation()
        WriteMon("Startup", "Start automation engine...")
        If Not gEnableEventProcessing Then
            WriteMon("Warning", "Automation is disabled as ""Enable Event Processing"" setting is disabled.")
        End If
        Try
            InitExecThread()
        Catch ex As Exception
            WriteMon("Error", "Exception starting the Executive Thread: " & ex.Message)
        End Try

        Try
            StartEventThreads()
        Catch ex As Exception
            WriteMon("Error", "Exception starting the Event Monitor Thread: " & ex.Message)
        End Try

    End Sub

    ''' <summary>
    ''' gStartingUp is cleared before the event is set, so a waiter woken by
    ''' gWaitAppStartingComplete already sees IsLoading as False.
    ''' </summary>
    Private Sub StartUp_SignalComplete()
        gStartingUp = False
        gWaitAppStartingComplete.Set()
    End Sub

    Private Sub StartUp_SpeakerClass()
        Try
            WriteMon("Startup", "Creating Speaker Client Interface Object...")
            gSpeech = New clsSpeech
        Catch ex As Exception
            WriteMon("Error", "Initializing speech interface class: " & ex.Message)
        End Try
    End Sub

    Private Sub StartUp_SpeechRemoting()
        Try
            WriteMon("Startup", "Initializing Speaker Client Interface")

            ' If creating gSpeech failed in StartUp_SpeakerClass, this call throws on Nothing and
            ' the error is logged here instead of stopping startup.
            gSpeech.InitSpeechSystem()
        Catch ex As Exception
            WriteMon("Error", "Initializing speech remoting interface: " & ex.Message)
        End Try

    End Sub

    ''' <summary>
    ''' Reads last_event_time from powerfail.ini, first in the application's own date format and
    ''' then by general conversion, falling back to Now. If the last event happened on an earlier
    ''' day, or in the morning while it is now afternoon, it regenerates the security offset of
    ''' every time-of-day trigger. This covers triggers in events flagged time_only_enabled and in
    ''' those events' group global conditions.
    ''' </summary>
    Private Sub StartUp_TimeCheck()
        Dim last_event_time As String
        Dim t_test As DateTime

        Dim be As Scheduler.Classes.EventClass = Nothing
        last_event_time = DateTime.Now.ToString
        Try
            last_event_time = SyvoNia.Global_Utils.GetSettingWithFile("HomeSeer", "Settings", "last_event_time", DateToStringHSFormat(Now), "powerfail.ini")
        Catch ex As Exception
            last_event_time = DateToStringHSFormat(Now)
        End Try
        Try
            t_test = DateFromStringHSFormat(last_event_time)
        Catch ex As Exception
            t_test = Nothing
        End Try
        ' A DateTime compared with Nothing is compared with DateTime.MinValue, the value left by a
        ' failed parse.
        If t_test = Nothing Then
            Try
                t_test = Convert.ToDateTime(last_event_time)
            Catch ex As Exception
                t_test = Nothing
            End Try
            If t_test = Nothing Then t_test = Now
        End If

        Try
            ' Example: the last event was at 09:30 today and it is now 14:00, so noon has been
            ' crossed and offsets are regenerated. If the last event was at 13:00 today, nothing
            ' changes. Any earlier date always regenerates them.
            If Today <> t_test.Date Or (TimeOfDay >= #12:00:00 PM# And t_test.TimeOfDay < TimeSpan.FromHours(12)) Then
                For Each be In EventManager.GetEvents("All Groups", "All Types")
                    If be Is Nothing Then
                        Continue For
                    Else
                        If be.MiscCheck(Classes.evMISC.time_only_enabled) Then
                            If be.EvGroup IsNot Nothing Then
                                If be.EvGroup.GlobalConditions IsNot Nothing Then
                                    If be.EvGroup.GlobalConditions.Count > 0 Then
                                        For Each trig As EvTrig_BASE In be.EvGroup.GlobalConditions.GetAll
                                            If trig Is Nothing Then
                                                Continue For
                                            Else
                                                Select Case trig.TriggerType
                                                    Case TRIGGER_TYPE.Time_Of_Day_time
                                                        ' The cast is made only for triggers reporting
                                                        ' Time_Of_Day_time, so only EvTrig_TIME objects are
                                                        ' converted here.
                                                        Dim tt As EvTrig_TIME = trig
                                                        tt.security_offset = GenerateSecurityOffset()
                                                End Select
                                            End If
                                        Next
                                    End If
                                End If
                            End If
                            ' An event without a Triggers collection skips to the next event after
                            ' its group conditions have been handled.
                            If be.Triggers Is Nothing Then
                                Continue For
                            Else
                                For Each trig As EvTrig_BASE In be.Triggers.GetAll
                                    If trig Is Nothing Then
                                        Continue For
                                    Else
                                        Select Case trig.TriggerType
                                            Case TRIGGER_TYPE.Time_Of_Day_time
                                                Dim tt As EvTrig_TIME = trig
                                                tt.security_offset = GenerateSecurityOffset()
                                        End Select
                                    End If
                                Next
                            End If
                        End If
                    End If
                Next
            End If
        Catch ex As Exception
            WriteMon("Error", "Startup (last time check) error-2, " + ex.Message)
        End Try
        Try
            VR_Utilities.DeleteGRMFiles()
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Page registration and the header-parsing setting come before the server starts. RunStatus is
    ''' set to NOT_STARTED and then polled every 10 ms until the server changes it, so StartUp waits
    ''' here until the server reports a status. Mail receiving is started afterwards even if the
    ''' server start failed.
    ''' </summary>
    Private Sub StartUp_WebServer()
        PageBuilderAndMenu.PageBuilderInit.InitPages()
        ASPHost.csutils.SetAllowUnsafeHeaderParsing20()
        Try
            RunStatus = Web_Server.run_status_values.RUN_STATUS_NOT_STARTED
            gWebServer.StartHTTPServer()

            Do
                Threading.Thread.Sleep(10)
            Loop While (RunStatus = Web_Server.run_status_values.RUN_STATUS_NOT_STARTED)

        Catch ex As Exception
        End Try
        Try
            gPOPMail.InitPOPClient()
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' PluginInit.Init is outside any Try, so a failure there goes to StartUp's outer Catch and
    ''' aborts the remaining steps. Afterwards, plug-ins are found, the check timer is started, and
    ''' I/O plug-ins are initialised in that order.
    ''' </summary>
    Private Sub StartUp_Plugins()
        PluginInit.Init()

        Try
            WriteMon("Startup", "Checking for available plug-ins")
            gHSPI.FindInterfaces(False)
            gHSPI.StartCheckTimer()
            Try
                WriteMon("Startup", "Initializing Plug-Ins")
                gHSPI.InitIOPlugins(True, False)
            Catch ex As Exception
                WriteMon("Error", "Initializing plugins: " & ex.Message)
            End Try
        Catch ex As Exception
            WriteMon("Error", "Exception starting Plug-Ins: " & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Creates HSDB and EventManager only when missing, then loads gConfigFilename. The save-item
    ''' thread is started only after a successful load, so a failed load leaves DBThread unused.
    ''' </summary>
    Private Sub StartUp_Database()
        Try
            If HSDB Is Nothing Then HSDB = New JsonDatabase
            If EventManager Is Nothing Then EventManager = New Classes.clsEventManager

            If HSDB.LoadConfig(gConfigFilename, False) Then
                HSDB.SaveItemThreadInit(DBThread)
            Else
                WriteMon("Error", "Loading configuration failed, the database save item thread will not be started.")
            End If

            Try
                ' VRChanged is called only when gSpeech already exists; at this point in StartUp
                ' it normally does not.
                If gSpeech IsNot Nothing Then gSpeech.VRChanged()
            Catch

            End Try

        Catch ex As Exception
            WriteMon("Error", "Exception starting database services, " + ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' A failure in RestoreSettings is logged, but "Settings Loaded." is still written, and sunrise
    ''' and sunset are then computed from whatever settings are in place.
    ''' </summary>
    Private Sub StartUp_GetSettings()
        WriteMon("Startup", "Loading Settings")
        Try
            RestoreSettings()
        Catch ex As Exception
            WriteMon("Error", "Loading settings: " & ex.Message)
        End Try
        WriteMon("Startup", "Settings Loaded.")
        GetSunRiseSunSet()
    End Sub

    ''' <summary>
    ''' The objects are created in sequence inside one Try. An exception stops the remaining
    ''' creations, leaving those globals as Nothing for the later steps that rely on them.
    ''' </summary>
    Private Sub StartUp_CreateClasses_1()
        WriteMon("Startup", "Creating Class Objects...")
        Try
            TechAddress_Real = New Hashtable
            ' TechAddress wraps TechAddress_Real in Hashtable.Synchronized, so access through
            ' TechAddress is serialised, while TechAddress_Real itself has no locking.
            TechAddress = Hashtable.Synchronized(TechAddress_Real)

            gclsComPorts = New clsComPorts
            WriteMon("Startup", "COM port classes started.")
            hsiface = New Scheduler.hsapplication
            WriteMon("Startup", "Application interface class started.")

            gWebServer = New Web_Server

            WriteMon("Startup", "Web server class started.")
            gSendEmail = New SendMail
            WriteMon("Startup", "E-Mail SEND class started.")
            gPOPMail = New clsPOPMail
            WriteMon("Startup", "E-Mail RECEIVE class started.")
            gHSPI = New clsHSPI
            gHSMedia = New clsHSMedia
            WriteMon("Startup", "Plug-In Interface class started.")
        Catch ex As Exception
            WriteMon("Error", "Exception creating classes (1) - HomeSeer may NOT run properly! :" & ex.Message)
        End Try
    End Sub

    Private Sub StartUp_CreateClasses_2()
        Try
            gLegacyVR = New clsVR("Local")
            WriteMon("Startup", "Local voice recognition class started.")
        Catch ex As Exception
            WriteMon("Error", "Exception creating classes (2) - HomeSeer may NOT run properly! :" & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' The SADProc setting is saved as True before the sweep thread starts. The sweep therefore
    ''' runs at most once, even if it is interrupted. A value that CBool cannot parse throws, and no
    ''' sweep is started.
    ''' </summary>
    Private Sub StartUp_StartSADThread()
        Try
            Dim tResult As Boolean = CBool(SyvoNia.Global_Utils.GetConfigSetting("HomeSeer", "Settings", "SADProc", "False").Trim)
            If tResult = False Then
                SyvoNia.Global_Utils.SaveConfigSetting("HomeSeer", "Settings", "SADProc", "True", False, "")
                Try
                    SAD_Thread = New Thread(AddressOf SAD_Proc)
                    SAD_Thread.Name = "HS SAD Proc"
                    SAD_Thread.Priority = ThreadPriority.BelowNormal
                    SAD_Thread.Start()
                Catch
                End Try
            End If
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Removes stale library copies from the application folder and html\bin and clears Updates3.
    ''' It then creates the working directory tree and copies Scheduler.dll into html\bin. If Temp
    ''' already existed, temporary files, snapshots and, unless recordings are kept, captures are
    ''' cleared. Everything in the second Try runs in order, so a failure such as a missing
    ''' Scheduler.dll skips all directory work after it.
    ''' </summary>
    Private Sub StartUp_CreateDirectories()
        Try
            If File.Exists(FixPath(gExePath & "\Newtonsoft.Json.dll")) = True Then
                Try
                    File.Delete(FixPath(gExePath & "\Newtonsoft.Json.dll"))
                Catch ex As Exception

                End Try
            End If
            If File.Exists(FixPath(gExePath & "\PluginSdk.dll")) = True Then
                Try
                    File.Delete(FixPath(gExePath & "\PluginSdk.dll"))
                Catch ex As Exception

                End Try
            End If

            If File.Exists(FixPath(gExePath & "\Newtonsoft.Json.Schema.dll")) = True Then
                Try
                    File.Delete(FixPath(gExePath & "\Newtonsoft.Json.Schema.dll"))
                Catch ex As Exception

                End Try
            End If

            If File.Exists(FixPath(gExePath & "\Mail.dll")) = True Then
                Try
                    File.Delete(FixPath(gExePath & "\Mail.dll"))
                Catch ex As Exception

                End Try
            End If
        Catch

        End Try
        Try
            Try
                Dim fileName As String
                ' Leftover K*.vb files in /tmp are deleted on every start; a failure stops the
                ' loop silently.
                For Each fileName In Directory.GetFiles("/tmp", "K*.vb")
                    File.Delete(fileName)
                Next
            Catch
            End Try
            Try
                If File.Exists(FixPath("/usr/local/HomeSeer/html/bin\Scheduler.dll")) = True Then
                    File.Delete(FixPath("/usr/local/HomeSeer/html/bin\Scheduler.dll"))
                End If
                If File.Exists(FixPath("/usr/local/HomeSeer/html/bin\HomeSeerUtil.dll")) = True Then
                    File.Delete(FixPath("/usr/local/HomeSeer/html/bin\HomeSeerUtil.dll"))
                End If
                If File.Exists(FixPath("/usr/local/HomeSeer/html/bin\PluginSdk.dll")) = True Then
                    File.Delete(FixPath("/usr/local/HomeSeer/html/bin\PluginSdk.dll"))
                End If
                If File.Exists(FixPath("/usr/local/HomeSeer/html/bin\HSCF.dll")) = True Then
                    File.Delete(FixPath("/usr/local/HomeSeer/html/bin\HSCF.dll"))
                End If
                If File.Exists(FixPath("/usr/local/HomeSeer/html/bin\HomeSeerAPI.dll")) = True Then
                    File.Delete(FixPath("/usr/local/HomeSeer/html/bin\HomeSeerAPI.dll"))
                End If
            Catch ex As Exception
            End Try
            Try
                ' Updates3 is deleted recursively and then recreated empty below, so it never
                ' carries content from one run into the next.
                Directory.Delete(FixPath(gExePath & "\Updates3"), True)
            Catch
            End Try
            Try
                File.Delete(FixPath(gExePath & "\updater.txt"))
            Catch
            End Try

            If Not Directory.Exists(FixPath(gExePath & "\Updates3")) Then
                Directory.CreateDirectory(FixPath(gExePath & "\Updates3"))
            End If
            If Not Directory.Exists(FixPath(gExePath & "\Updates4")) Then
                Directory.CreateDirectory(FixPath(gExePath & "\Updates4"))
            End If

            If Not Directory.Exists(FixPath(gExePath & "\Updates4\Zips")) Then
                Directory.CreateDirectory(FixPath(gExePath & "\Updates4\Zips"))
            End If

            If Not Directory.Exists(FixPath(gExePath & "\Updates3\Zips")) Then
                Directory.CreateDirectory(FixPath(gExePath & "\Updates3\Zips"))
            End If

            If Not Directory.Exists(FixPath(gExePath & "\html\Wave")) Then
                Directory.CreateDirectory(FixPath(gExePath & "\html\Wave"))
            End If


            If Not Directory.Exists(FixPath(gExePath & "\Wave")) Then
                Directory.CreateDirectory(FixPath(gExePath & "\Wave"))
            End If

            If Not Directory.Exists(FixPath(gExePath & "\html\bin")) Then
                Directory.CreateDirectory(FixPath(gExePath & "\html\bin"))
            End If

            If Not Directory.Exists(FixPath(gExePath & "\Logs")) Then
                Directory.CreateDirectory(FixPath(gExePath & "\Logs"))
            End If

            If Not Directory.Exists(FixPath(gExePath & "\Media")) Then
                Directory.CreateDirectory(FixPath(gExePath & "\Media"))
            End If

            If Not Directory.Exists(FixPath(gExePath & "\html\snapshots")) Then
                Directory.CreateDirectory(FixPath(gExePath & "\html\snapshots"))
            End If

            If Not Directory.Exists(FixPath(gExePath & "\html\uploads")) Then
                Directory.CreateDirectory(FixPath(gExePath & "\html\uploads"))
            End If

            If Not Directory.Exists(FixPath(gExePath & "\html\captures")) Then
                Directory.CreateDirectory(FixPath(gExePath & "\html\captures"))
            End If

            If Not Directory.Exists(FixPath(gExePath & "\html\backups")) Then
                Directory.CreateDirectory(FixPath(gExePath & "\html\backups"))
            End If

            If Not Directory.Exists(FixPath(gExePath & "\scripts")) Then
                Directory.CreateDirectory(FixPath(gExePath & "\scripts"))
            End If
            ' Overwrites the copy in html\bin on every start, so it always matches the running
            ' Scheduler.dll.
            File.Copy(FixPath(gExePath & "\Scheduler.dll"), FixPath(gExePath & "\html\bin\Scheduler.dll"), True)

            If Not Directory.Exists(FixPath(gExePath & "\Config")) Then
                Directory.CreateDirectory(FixPath(gExePath & "\Config"))
            End If

            If Not Directory.Exists(FixPath(gExePath & "\Config\Selectors")) Then
                Directory.CreateDirectory(FixPath(gExePath & "\Config\Selectors"))
            End If

            ' A freshly created Temp has nothing to clear. Only an existing Temp triggers the
            ' url_temp*, snapshot and capture cleanup in the Else branch.
            If Not Directory.Exists(FixPath(gExePath & "\Temp")) Then
                Directory.CreateDirectory(FixPath(gExePath & "\Temp"))
            Else
                Dim i() As String
                i = Directory.GetFiles(FixPath(gExePath & "\Temp"), "url_temp*")
                If i.Length > 0 Then
                    For Each sFile As String In i
                        Try
                            File.Delete(sFile)
                        Catch ex As Exception
                        End Try
                    Next
                End If

                ' Snapshots are removed on every start when Temp already exists. Each file's
                ' delete failure is discarded, so one locked file does not stop the rest.
                i = Directory.GetFiles(FixPath(gExePath & "\html\snapshots"), "*")
                If i.Length > 0 Then
                    For Each sFile As String In i
                        Try
                            File.Delete(sFile)
                        Catch ex As Exception
                        End Try
                    Next
                End If

                ' Read from velbeVan.ini. Text that is not a Boolean throws on assignment, and
                ' the remaining cleanup in this block is skipped.
                gKeepRecordings = Trim(SyvoNia.Global_Utils.GetSettingWithFile("", "Settings", "gKeepRecordings", "False", "velbeVan.ini"))
                If gKeepRecordings = False Then
                    i = Directory.GetFiles(FixPath(gExePath & "\html\captures"), "*")
                    If i.Length > 0 Then
                        For Each sFile As String In i
                            Try
                                File.Delete(sFile)
                            Catch ex As Exception
                            End Try
                        Next
                    End If
                End If
            End If
        Catch ex As Exception
            WriteMon("Error", "Initializing required directories and files: " & ex.Message)
        End Try

        Try
            Dim sCustCSS = ""
            ' Custom.css is written only when missing, and appending to a file that does not exist
            ' creates it. The html\css folder must already exist, or the write fails silently.
            If Not File.Exists(FixPath(gExePath & "\html\css\Custom.css")) Then
                sCustCSS = ""
                sCustCSS = "/* HS3 ONLY - Add style elements to this file to customize your HomeSeer Web Interface */" & vbCrLf
                sCustCSS &= "/* Any style elements in this file that are a duplicate of one in STYLE.CSS will override STYLE.CSS */" & vbCrLf
                My.Computer.FileSystem.WriteAllText(FixPath(gExePath & "\html\css\Custom.css"), sCustCSS, True)
            End If
        Catch ex As Exception

        End Try

        Try
            If Not File.Exists(FixPath(gExePath & "\html\custom.css")) Then
                My.Computer.FileSystem.WriteAllText(FixPath(gExePath & "\html\custom.css"), "/*custom css to be included if needed*/", True)
            End If
        Catch ex As Exception

        End Try

        Try
            If Not Directory.Exists(FixPath(gExePath & "\html\images\Dashboards")) Then
                Directory.CreateDirectory(FixPath(gExePath & "\html\images\Dashboards"))
            End If
            If Not Directory.Exists(FixPath(gExePath & "\html\images\Dashboards\Uploaded")) Then
                Directory.CreateDirectory(FixPath(gExePath & "\html\images\Dashboards\Uploaded"))
            End If
            If Not Directory.Exists(FixPath(gExePath & "\html\images\Dashboards\Backgrounds")) Then
                Directory.CreateDirectory(FixPath(gExePath & "\html\images\Dashboards\Backgrounds"))
            End If
            If Not Directory.Exists(FixPath(gExePath & "\html\Dashboards\Cards\Custom")) Then
                Directory.CreateDirectory(FixPath(gExePath & "\html\Dashboards\Cards\Custom"))
            End If
        Catch ex As Exception

        End Try

    End Sub


    ''' <summary>
    ''' The control values of event device actions are filled in once, tracked by a flag in the
    ''' Migration section. After each event is updated, one EventModified save is made. The flag is
    ''' saved only after that, so an exception makes the migration run again on the next start.
    ''' </summary>
    Private Sub EventDeviceActionControlValueMigration()
        Try
            Dim Done As Boolean = Convert.ToBoolean(SyvoNia.Global_Utils.GetConfigSetting("HomeSeer", "Migration", "EventDeviceActionControlValueMigrationDone", "False").Trim)

            If Not Done Then
                WriteMon("Info", "Migrating control values for event device actions...")
                Dim eventCol As List(Of EventClass) = EventManager.GetEvents("All Groups", "All Types")
                For Each ev As EventClass In eventCol
                    If ev Is Nothing Then Continue For

                    ev.PopulateDeviceActionControlValue()
                Next

                AlvoTra.DoDBConfigItem(Classes.DBDoWhat.EventModified, Nothing, 0)

                SyvoNia.Global_Utils.SaveConfigSetting("HomeSeer", "Migration", "EventDeviceActionControlValueMigrationDone", "True", False, "")
                WriteMon("Info", "Migration done.")
            End If
        Catch ex As Exception
            WriteMon("Error", "Error while migrating control values for event device actions: " & ex.Message)
        End Try
    End Sub

    Public Function RegistrationErrorString() As String
        Return clsRegister.LastErrorString
    End Function

    ''' <summary>
    ''' Returns True only in USUAL_MODE. In every other mode, trial included, it falls through and
    ''' returns the Boolean default, False.
    ''' </summary>
    Public Function IsRegistered() As Boolean
        If clsRegister.GetRegistrationStatus = HomeSeerAPI.Enums.REGISTRATION_MODES.USUAL_MODE Then
            Return True
        Else

        End If
    End Function

    ''' <summary>
    ''' Returns True only in TRIAL_MODE and the Boolean default, False, otherwise.
    ''' </summary>
    Public Function IsTrial() As Boolean
        If clsRegister.GetRegistrationStatus = HomeSeerAPI.Enums.REGISTRATION_MODES.TRIAL_MODE Then
            Return True
        Else

        End If
    End Function

    ''' <summary>
    ''' Both the standard and proSuper editions count as standard here.
    ''' </summary>
    Public Function IsStandardEdition() As Boolean
        Dim here As clsRegister.editions = clsRegister.GetHSEdition()
        If here = clsRegister.editions.standard Or here = clsRegister.editions.proSuper Then
            Return True
        Else
            Return False
        End If
    End Function

    Public Function LicenseID() As String
        Return clsRegister.GetLicenseID
    End Function

    Public Function TrialDaysLeft() As Integer
        Return clsRegister.DaysLeftOnTrial
    End Function

    ''' <summary>
    ''' Logs the registration state and returns True for trial and registered modes, False
    ''' otherwise. It then caches the license ID and password. If the running version is newer than
    ''' the version stored at the last shutdown (CompareFileVersion &gt; 0), it calls
    ''' Recheck_LF(True). An empty gLastRunVersion, as on a first run, skips that call.
    ''' </summary>
    Private Function StartUp_CheckMoney() As Boolean
        Dim retval As Boolean = False
        Try
            Select Case clsRegister.GetRegistrationStatus
                Case HomeSeerAPI.Enums.REGISTRATION_MODES.NOT_REGISTERED
                    WriteMon("Warning", "This version of HomeSeer is not registered and is currently disabled")
                Case HomeSeerAPI.Enums.REGISTRATION_MODES.TRIAL_MODE
                    ' With more than 7 trial days left, for example 12, a normal startup line is
                    ' logged. With 7 or fewer, a warning naming the edition is logged instead.
                    If clsRegister.DaysLeftOnTrial > 7 Then
                        WriteMon("Startup", "This version of HomeSeer is not registered and is running as a trial, " & clsRegister.DaysLeftOnTrial & " days remaining.")
                    Else
                        WriteMon("Warning", "This " & clsRegister.GetHSEdition.ToString & " version of HomeSeer is not registered and is running as a trial, " & clsRegister.DaysLeftOnTrial & " days remaining.")
                    End If

                    retval = True
                Case HomeSeerAPI.Enums.REGISTRATION_MODES.USUAL_MODE
                    WriteMon("Startup", "This version of HomeSeer is registered as a " & clsRegister.GetHSEdition.ToString & " version.")
                    retval = True
                Case Else
                    WriteMon("Error", "This version of HomeSeer is not registered and is currently disabled")
            End Select
        Catch ex As Exception
        End Try
        gLicenseID = clsRegister.GetLicenseID.ToString
        gPassword = clsRegister.GetRegPassword

        If gLastRunVersion <> "" Then
            If CompareFileVersion(EXEVersion, gLastRunVersion) > 0 Then
                Recheck_LF(True)
            End If
        End If

        Return retval
    End Function

    ''' <summary>
    ''' Loads the power-fail settings and the last event time, then decides whether to run
    ''' hsiface.PowerFailRecover. Recovery runs when enabled and either the previous shutdown was
    ''' not clean (and this is not a first run) or the last event is more than 5 minutes old. It
    ''' runs at most once per start and can first sleep PowerfailDelay seconds.
    ''' </summary>
    Private Sub StartUp_PowerFailRecovery()
        Dim last_event_time As DateTime
        Try
            EnablePowerfail = Convert.ToBoolean(SyvoNia.Global_Utils.GetConfigSetting("HomeSeer", "Settings", "EnablePowerfail", False))
            PowerfailHours = CInt(SyvoNia.Global_Utils.GetConfigSetting("HomeSeer", "Settings", "PowerfailHours", 12))
            PowerfailNoScripts = Convert.ToBoolean(SyvoNia.Global_Utils.GetConfigSetting("HomeSeer", "Settings", "PowerfailNoScripts", True))
            PowerfailDelay = Convert.ToInt32(SyvoNia.Global_Utils.GetConfigSetting("HomeSeer", "Settings", "PowerfailDelay", "30"))
            ' The delay is capped at 600 seconds. The capped value is saved back, so the warning
            ' appears only once.
            If PowerfailDelay > 600 Then
                PowerfailDelay = 600
                WriteMon("Warning", "Maximum time for power failure recovery delay is 10 minutes.  The setting has been changed.")
                SyvoNia.Global_Utils.SaveConfigSetting("HomeSeer", "Settings", "PowerfailDelay", PowerfailDelay.ToString, False, "")
            End If
            Try
                Dim last_event_time_string As String = ""
                Try
                    last_event_time_string = SyvoNia.Global_Utils.GetSettingWithFile("HomeSeer", "Settings", "last_event_time", DateToStringHSFormat(Now), "powerfail.ini")
                Catch ex As Exception
                    last_event_time_string = DateToStringHSFormat(Now)
                End Try
                Try
                    last_event_time = DateFromStringHSFormat(last_event_time_string)
                Catch ex As Exception
                    last_event_time = Nothing
                End Try
                ' Parsing follows the same pattern as StartUp_TimeCheck: the application date
                ' format first, then general conversion, then Now. Falling back to Now makes the
                ' 5-minute test below false, so a bad value never triggers recovery by itself.
                If last_event_time = Nothing Then
                    Try
                        last_event_time = Convert.ToDateTime(last_event_time_string)
                    Catch ex As Exception
                        last_event_time = Nothing
                    End Try
                    If last_event_time = Nothing Then last_event_time = Now
                End If
            Catch ex As Exception
                last_event_time = Now
            End Try
        Catch ex As Exception
            WriteMon("Error", "Exception (1) checking powerfailure recovery data: " & ex.Message)
        End Try

        Try
            ' Negative delays become 0. New TimeSpan(0, 0, 30) is 30 seconds, which is what the
            ' log line formats.
            If PowerfailDelay < 0 Then PowerfailDelay = 0
            Dim intervalOfTimeInTimeSpan As TimeSpan = New TimeSpan(0, 0, PowerfailDelay)
            If EnablePowerfail = True Then
                Dim bRecoveryScript_Run As Boolean = False
                ' gLastShutdownOK is False only when ShutDownApp did not reach the point where it
                ' records a clean shutdown. That is the first recovery case.
                If gFirstTimeRun = False Then
                    If gLastShutdownOK = False Then
                        If PowerfailDelay > 0 Then
                            WriteMon("Startup", "Powerfail Recovery will take place in " & FormatTimeSpan(intervalOfTimeInTimeSpan, True, True, True))
                            Thread.Sleep(PowerfailDelay * 1000)
                        End If
                        bRecoveryScript_Run = True
                        hsiface.PowerFailRecover()
                    End If
                End If
                If Not bRecoveryScript_Run Then
                    ' Second case: the last recorded event time is more than 5 minutes before now.
                    ' For example, a last event at 10:00 and a start at 10:07 (7 minutes) triggers
                    ' recovery.
                    If Now.Subtract(last_event_time).TotalMinutes > 5 Then
                        If PowerfailDelay > 0 Then
                            WriteMon("Startup", "Powerfail Recovery will take place in " & FormatTimeSpan(intervalOfTimeInTimeSpan, True, True, True))
                            Thread.Sleep(PowerfailDelay * 1000)
                        End If
                        hsiface.PowerFailRecover()
                    End If
                End If
            End If
        Catch ex As Exception
            WriteMon("Error", "Exception (2) checking powerfailure recovery data: " & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Does nothing when running as a service or when the watchdog is disabled. Otherwise it
    ''' launches the sentry executable under mono from the application folder, but only if the file
    ''' exists and no process with that name is already running.
    ''' </summary>
    Private Sub StartSentry()
        If RunningAsService Then
            Return
        End If

        If gSWWatchdogEnabled = False Then
            WriteMon("Startup", "HSSentry is disabled in Setup, sentry will not be started.")
            Exit Sub
        End If

        WriteMon("Startup", "Starting HSSentry watchdog.")

        Dim hs3Sentry As String = "HS4Sentry.exe"
        hs3Sentry = "HS4Sentry.exe"

        Dim sentryPath As String = FixPath(gExePath & "\" & hs3Sentry)
        Console.WriteLine("Sentry path: " & sentryPath)
        If File.Exists(sentryPath) Then

            If Not IsEXERunning(hs3Sentry) Then
                WriteMon("Startup", "Starting the HS4 Sentry EXE")
                LaunchApp("mono", sentryPath, gExePath, ProcessPriorityClass.Normal)
            End If
        End If

    End Sub
    ''' <summary>
    ''' FindProc loops until shutdown, and the thread is started without being marked as a
    ''' background thread.
    ''' </summary>
    Public Sub StartFindService()
        Dim FindThread As New Thread(AddressOf FindProc)
        FindThread.Name = "DYNDNSThread"
        FindThread.Start()
    End Sub

    ''' <summary>
    ''' Ticks once per second. timer starts at 300, so the first registration happens immediately
    ''' and later ones about every 300 ticks, roughly 5 minutes plus the time the work takes. The
    ''' loop skips registration when both the tunnel and the find service are off, and it returns
    ''' once gInShutDown is set.
    ''' </summary>
    Public Sub FindProc()
        Dim timer As Integer = 300

        While 1
            If gInShutDown Then Exit Sub

            ' Registration is skipped only when the tunnel is disabled and the find service is
            ' also disabled; either one being active keeps it running.
            If gMyHomeSeerEnabled = False And gDisableFindService Then
                ' no tunnel no find service
            Else

                Try

                    If timer >= 300 Then
                        timer = 0

                        Dim myIPHost As IPHostEntry = Dns.GetHostEntry(Dns.GetHostName())
                        ' The local address defaults to the host's first IPv4 address. A
                        ' configured bind address containing a dot replaces it.
                        Dim myIP As String = GetIPv4_6(myIPHost, AddressFamily.InterNetwork).ToString()
                        Dim tempbind As String = SyvoNia.Global_Utils.GetConfigSetting("HomeSeer", "Settings", "gServerAddressBind", "(No Binding)").Trim
                        If tempbind.Contains(".") Then
                            myIP = tempbind
                        End If

                        'Get WAN
                        Try
                            ' If the WAN lookup throws, wanip keeps whatever it held before, and
                            ' registration goes ahead with that value if it is not empty.
                            wanip = GetMyWANIP()
                        Catch
                        End Try
                        If wanip <> "" Then
                            Dim url As String = "/find/default.aspx?srcip=" & wanip & "&localip=" & myIP & "&machine=" & gThisHostName & "&port=" & gWebSvrPort.ToString & "&lic=" & clsRegister.GetLicenseID.ToString
                            RegsiterWithFind(url)
                        End If
                    End If
                Catch ex As Exception
                    Console.WriteLine("Error in FindProc: " & ex.Message)
                End Try
            End If

            System.Threading.Thread.Sleep(1000)
            timer += 1
        End While
    End Sub

    ''' <summary>
    ''' Sends a GET request to the find service with the given path and query and ignores the
    ''' response body; every failure is discarded.
    ''' </summary>
    Private Sub RegsiterWithFind(url As String)
        Try
            Dim web As New System.Net.WebClient()
            Dim sResponse As Byte() = web.DownloadData("https://find.service.example" & url)
            web.Dispose()
            web = Nothing
        Catch ex As Exception
        End Try
    End Sub
    ''' <summary>
    ''' Only records the request and kills the sentry process. The actual shutdown runs on
    ''' StartThread when its idle loop sees gStartShutdown, within about 100 ms.
    ''' </summary>
    Public Sub ShutDown(RestartSystem As Boolean, Update As Boolean)


        WriteMon("Warning", "Request from UI to shutdown")
        gShutDownComplete = False
        gStartShutdown = True
        gRestartSystem = RestartSystem
        gUpdate = Update

        KillUnmanagedProcess("HS4Sentry")

    End Sub

    ''' <summary>
    ''' Runs the shutdown script, marks gInShutDown so background loops end, and saves the filter
    ''' list and the last-run version. It then stops scripting, plug-ins, the database save thread,
    ''' energy data, email and logging in that order, and finally launches update or restart
    ''' scripts. gShutDownComplete is set last.
    ''' </summary>
    Public Sub ShutDownApp()
        If gShutDownComplete Then Exit Sub
        WriteMon("Shutdown", "Running shutdown script ...")


        Try
            ' The script runs only if the file exists under scripts. The thread then waits
            ' ShutdownScriptWaitSecs seconds (default "5", so 5000 ms) so the script can work
            ' before services stop.
            If File.Exists(FixPath(gExePath & "\scripts\" & gShutdownScript)) = True Then
                TriggerRunScript(gShutdownScript, True, 0, "", True, "Shutdown", "", -1, "", Nothing, 0, True)
                Try
                    Dim wait As Integer = Convert.ToInt32(SyvoNia.Global_Utils.GetConfigSetting("HomeSeer", "Settings", "ShutdownScriptWaitSecs", "5"))
                    Thread.Sleep(wait * 1000)
                Catch ex As Exception
                    WriteMon(HomeSeer.PluginSdk.Logging.ELogType.Error, "HomeSeer", "Error reading INI file setting ShutdownScriptWaitSecs: " & ex.Message)
                End Try
            End If

        Catch ex As Exception

        End Try

        WriteMon("Shutdown", "Shutdown Script Completed")

        Dim tError As Boolean = False
        If gInShutDown Then Exit Sub
        WriteMon("Shutdown", "Application shutdown at " & Date.Now)


        ' From here on ShuttingDown returns True, which makes FindProc, the update check and the
        ' tunnel thread leave their loops.
        gInShutDown = True

        Dim jss As New JsonSerializerSettings()
        ' With TypeNameHandling.Auto, a $type property is written whenever an object's runtime
        ' type differs from its declared type. Reading filters_save.json back needs matching
        ' settings for the derived filter types to be restored.
        jss.TypeNameHandling = TypeNameHandling.Auto

        Try
            If Global_UtilsHS4.functions.FiltersList IsNot Nothing Then
                Dim jsondata As String = JsonConvert.SerializeObject(Global_UtilsHS4.functions.FiltersList, jss)
                System.IO.File.WriteAllText(FixPath(gExePath & "\Data\filters_save.json"), jsondata)
            Else
                WriteMon(HomeSeer.PluginSdk.Logging.ELogType.Debug, "HomeSeer", "Filters list is null, skip writing it to filters_save.json")
            End If

        Catch ex As Exception
            WriteMon(HomeSeer.PluginSdk.Logging.ELogType.Error, "HomeSeer", String.Format("Exception while writing filters to filters_save.json - message : {0}", ex.Message))
        End Try

        KillUnmanagedProcess("HS4Sentry")
        KillUnmanagedProcess("ffmpeg")

        ' With the watchdog disabled, a sentry process started earlier is also killed by its
        ' recorded process ID, as well as by name.
        If Not gSWWatchdogEnabled Then
            If HS4SentryProcessID <> 0 Then
                KillUnmanagedProcess("HS4Sentry.exe", , HS4SentryProcessID)

            End If
        End If


        Try
            Dim v As String = SyvoNia.Global_Utils.GetConfigSetting("HomeSeer", "Settings", "gLastRunVersion", "")
            If v <> EXEVersion Then
            End If
            ' The running version is always stored, so on the next start StartUp_CheckMoney can
            ' tell whether the program was upgraded in between.
            SyvoNia.Global_Utils.SaveConfigSetting("HomeSeer", "Settings", "gLastRunVersion", EXEVersion, False, "")
        Catch
        End Try

        Try
            ShutdownScripting()

        Catch
        End Try

        WriteMon("Shutdown", "Shutting down plug-ins ...")

        Application.DoEvents()

        Try
            ' Plug-ins are shut down before PluginInit.ShutDown closes plug-in communications, so
            ' they can still talk while stopping.
            gHSPI.ShutdownIO()
        Catch
        End Try

        Try
            If HST_Server IsNot Nothing Then HST_Server.Shutdown()
        Catch
        End Try


        Try
            WriteMon("Shutdown", "Shutting down plug-in Comms ...")

            PluginInit.ShutDown()
        Catch
        End Try


        Try

            gInHomeSeer = Nothing
        Catch
        End Try


        Try


        Catch ex As Exception
            WriteMon("Database", "(EX2)The system configuration was NOT saved successfully: " & ex.Message)
            Application.DoEvents()
        End Try

        WriteMon("Shutdown", "Saving Data ...")

        ' Stops the save thread started in StartUp_Database before the energy data is written
        ' directly.
        HSDB.StopSaveItemThread(DBThread)

        Try
            ' Every non-null entry is written with AddUpdateEnergy. A single failure marks the
            ' whole save as unsuccessful, but the remaining entries are still written.
            If HSDBEnergy IsNot Nothing Then
                If EnergyList IsNot Nothing Then
                    If EnergyList.Count < 1 Then

                    Else
                        Dim good As Boolean = True
                        For i As Integer = 0 To EnergyList.Count - 1
                            Dim uT As Energy = EnergyList.GetByIndex(i)

                            If uT Is Nothing Then
                                Continue For

                            End If
                            If HSDBEnergy.AddUpdateEnergy(uT) = False Then
                                good = False
                            End If
                        Next
                        If good = False Then
                            WriteMon("Database", "The energy data was NOT saved successfully.")
                            Application.DoEvents()
                        End If
                    End If
                End If
            End If
        Catch ex As Exception
            WriteMon("Energy", "The energy data was NOT saved successfully: " & ex.Message)
            Application.DoEvents()
        End Try

        ' indicate to the next startup that were we called a clean shutdown

        SyvoNia.Global_Utils.SaveConfigSetting("HomeSeer", "Settings", "gLastShutdownOK", "True", False, "shutdown.ini")


        Try
            WriteMon("Shutdown", "Shutting down email ...")
            ' The mail receiver is shut down first. Then the send and receive threads are aborted,
            ' and a missing PopThread is skipped.
            gPOPMail.ShutdownPOPClient()

        Catch ex As Exception

        End Try
        Try
            gSendEmail.gSendMailThread.Abort()
            If gPOPMail.PopThread Is Nothing Then

            Else
                gPOPMail.PopThread.Abort()
            End If
        Catch ex As Exception

        End Try

        Application.DoEvents()

        Try
            gHSPI.CheckPluginsEXETerminated()
        Catch
        End Try


        ' gUpdate is set only by ShutDown with Update True. update.sh is started after plug-ins
        ' and data are saved.
        If gUpdate Then
            Dim lc As New LinuxCommand
            ' update.sh is launched without waiting (last argument False). The MD5 sum is the release file's, so a
            ' beta file goes without one.
            Dim s As Integer = lc.Execute("./update.sh", gUpdateFile & " " & If(gUpdateFile = FixPath(UpdateFile), UpdateFileMD5SUM, ""), False)
        End If

        Try
            WriteMon("Shutdown", "-------------------------------------------------------------------")
            WriteMon("Shutdown", "             HomeSeer Successfully Shut Down Now                   ")
            WriteMon("Shutdown", "-------------------------------------------------------------------")
        Catch ex As Exception

        End Try

        Try
            ' Logging stops only after the final banner, so the banner is still recorded. Both log
            ' references are then released.
            If gLogSystem IsNot Nothing Then gLogSystem.ShutdownLogging()
        Catch
        End Try


        Try
            gLogSystem = Nothing
            HSDBLog = Nothing
        Catch
        End Try

        Try
            Dim ret As Integer
            Dim lc As New LinuxCommand
            ret = lc.Execute("./led.sh", "red", True)
        Catch
        End Try
        ' restart.sh is launched without waiting, after the red LED signal and before
        ' gShutDownComplete is set.
        If gRestartSystem Then
            Dim lc As New LinuxCommand
            Dim ret As Integer = lc.Execute("./restart.sh", "", False)
        End If

        ' Set only after the optional update and restart scripts have been launched. Any code
        ' waiting on IsShutdown therefore sees completion after those launches.
        gShutDownComplete = True

    End Sub


    Public Function IsShutdown() As Boolean
        Return gShutDownComplete
    End Function

    Public Function GetServerHost() As String
        Return gServerHost
    End Function

    Public Sub StartClientRemoting()
        Try
            clsRemoteAppService.Init()
        Catch ex As Exception
            WriteMon("Error", "Starting Remote Application Interface: " & ex.Message)
        End Try
    End Sub
#Region "MY HS"

    Private MyHSThread As System.Threading.Thread

    ''' <summary>
    ''' Reads the tunnel settings, assigning the stored "True"/"False" text to the Boolean globals.
    ''' If the tunnel is enabled, a new MYHS_ConnectionThread is started. MyHSStartStop calls this
    ''' again after stopping the old thread.
    ''' </summary>
    Public Sub StartUp_MYHS()
        gMyHomeSeerEnabled = SyvoNia.Global_Utils.GetConfigSetting("HomeSeer", "Settings", "gMyHomeSeerEnabled", "True")
        gMyHSAutoCreateHSTouchUsers = SyvoNia.Global_Utils.GetConfigSetting("HomeSeer", "Settings", "gMyHSAutoCreateHSTouchUsers", "True")
        If gMyHomeSeerEnabled Then
            MyHSThread = New System.Threading.Thread(AddressOf MYHS_ConnectionThread)
            MyHSThread.Start()
        End If
    End Sub

    ''' <summary>
    ''' Handshake: sets RestartThread and waits up to 6 × 500 ms = 3 s for the connection thread to
    ''' clear it. On start, a new thread is launched, and with WaitForConnect the call waits up to
    ''' 45 s for MyHSIsConnected. On start and on stop, the old thread is aborted after the wait.
    ''' </summary>
    Public Sub MyHSStartStop(start As Boolean, WaitForConnect As Boolean)

        ' The setting is read again on every call, so a disabled tunnel cancels a start request,
        ' while a stop request always goes ahead.
        gMyHomeSeerEnabled = SyvoNia.Global_Utils.GetConfigSetting("HomeSeer", "Settings", "gMyHomeSeerEnabled", "True")
        If gMyHomeSeerEnabled = False And start = True Then
            Return
        End If
        ' The flag is cleared before the restart, so the WaitForConnect loop below only ends on a
        ' connection made by the new thread.
        MyHSIsConnected = False
        Dim i As Integer
        If start Then


            WriteMon("Info", "Starting the MyHS Service...")
            If MyHSThread IsNot Nothing Then
                RestartThread = True
                i = 0
                Do
                    If i >= 6 Then
                        RestartThread = False
                        Exit Do
                    End If
                    System.Threading.Thread.Sleep(500)
                    i += 1
                Loop While RestartThread
                Try
                    MyHSThread.Abort()
                Catch

                End Try
                MyHSThread = Nothing
            End If
            StartUp_MYHS()
            If WaitForConnect Then
                Dim sw As New System.Diagnostics.Stopwatch
                sw.Start()
                ' The flag is checked continuously, with no sleep, until the new thread reports a
                ' connection or 45000 ms have passed.
                Do
                    If MyHSIsConnected Then Exit Do
                    If sw.ElapsedMilliseconds > 45000 Then Exit Do
                Loop
            End If
        Else
            WriteMon("Info", "Stopping the MyHS Service...")
            If MyHSThread IsNot Nothing Then
                RestartThread = True
                i = 0
                Do
                    If i >= 6 Then
                        RestartThread = False
                        Exit Do
                    End If
                    System.Threading.Thread.Sleep(500)
                    i += 1
                Loop While RestartThread
                Try
                    MyHSThread.Abort()
                Catch

                End Try
                MyHSThread = Nothing
            End If
        End If

    End Sub

    ''' <summary>
    ''' A device change is forwarded only when the tunnel object, its connection and client all
    ''' exist and the client is connected. Otherwise the change is dropped, and any exception is
    ''' discarded.
    ''' </summary>
    Public Sub MYHS_ReportDeviceChange(ByRef dv As Classes.DeviceClass, newval As Double, oldval As Double)

        Try
            If myhs IsNot Nothing Then
                If myhs.MyHSConnection IsNot Nothing Then
                    If myhs.MyHSConnection.Client IsNot Nothing Then
                        If myhs.MyHSConnection.Client.Connected Then
                            myhs.MyHSConnection.DeviceChange(dv, newval, oldval)
                        End If
                    End If
                End If
            End If
        Catch

        End Try
    End Sub
    ''' <summary>
    ''' Handshake flag. MyHSStartStop sets it to ask the connection thread to stop. The thread
    ''' clears it at the top of each outer pass and again on exit, which ends MyHSStartStop's wait
    ''' of up to 3 s.
    ''' </summary>
    Private RestartThread As Boolean = False
    ''' <summary>
    ''' Keeps the tunnel connected until shutdown or a RestartThread request. Each outer pass sets
    ''' port 10300 and fetches the server address. The inner loop then runs about once a second: it
    ''' connects when there is no link, disconnects after 30 s without an ack or 180 s without
    ''' reads, and re-registers every 120 s. An exception disconnects and starts a new outer pass.
    ''' </summary>
    Private Sub MYHS_ConnectionThread()
        Dim lastRegister As DateTime = Date.Now

        While 1
            RestartThread = False
            myhs.portnum = 10300
            myhs.ServerAddress = myhs.GetTunnelServerAddress


            Try

                While 1
                    If RestartThread Then Exit While
                    If ShuttingDown() Then Exit While
                    If myhs.MyHSConnection IsNot Nothing Then
                        If myhs.MyHSConnection.Client Is Nothing OrElse myhs.MyHSConnection.Client.Connected = False Then
                            ' A dropped client waits 10 s before reconnecting, plus 10 s more
                            ' after a failed attempt and the 1 s loop sleep. Failed attempts
                            ' therefore repeat about every 21 s.
                            Thread.Sleep(10000)
                            If myhs.Connect = False Then
                                MyHSIsConnected = False
                                Thread.Sleep(10000)
                            Else
                                MyHSIsConnected = True
                            End If
                        Else
                            If myhs.MyHSConnection.WaitingForAck Then
                                ' A message still unacknowledged after 30 seconds is treated as a
                                ' dead link. The connection is dropped, and the next pass
                                ' reconnects.
                                If DateDiff(DateInterval.Second, myhs.MyHSConnection.WaitingForAckStart, Date.Now) >= 30 Then
                                    Try

                                        MyHSIsConnected = False

                                        myhs.Disconnect()
                                        Thread.Sleep(2000)
                                    Catch

                                    End Try
                                End If
                            End If

                            ' lastRegister starts at thread start, so the first RegisterHS happens
                            ' about 120 seconds after the thread starts, then every 120 seconds.
                            If DateDiff(DateInterval.Second, lastRegister, Date.Now) >= 120 Then
                                lastRegister = Date.Now
                                myhs.MyHSConnection.RegisterHS()
                            End If
                            If myhs.MyHSConnection IsNot Nothing Then
                                If DateDiff(DateInterval.Second, myhs.MyHSConnection.LastReadTime, Date.Now) >= 180 Then
                                    MyHSIsConnected = False
                                    WriteMon("Warning", "Have not heard from MyHS in over 3 minutes, disconnecting for re-connection.")
                                    myhs.Disconnect()
                                    Thread.Sleep(10000)
                                End If
                            End If
                        End If
                    Else
                        ' With no connection object yet, the first attempt is made without the
                        ' 10-second wait used for dropped clients.
                        If myhs.Connect = False Then
                            MyHSIsConnected = False

                            Thread.Sleep(10000)
                        Else
                            MyHSIsConnected = True
                        End If
                    End If

                    If ShuttingDown() Then
                        Try
                            MyHSIsConnected = False
                            myhs.Disconnect()
                            Exit While
                        Catch ex As Exception

                        End Try
                    End If
                    Thread.Sleep(1000)
                End While

            Catch ex As Exception
                Try

                    If myhs IsNot Nothing Then
                        MyHSIsConnected = False
                        myhs.Disconnect()
                    End If
                Catch
                End Try
                Thread.Sleep(1000)

                ' After an error, the outer loop starts again, fetching the server address afresh
                ' and clearing RestartThread.
                Continue While
            End Try
            ' Reached only when the inner loop ends because of a restart request or shutdown; the
            ' thread then disconnects and ends.
            Exit While
        End While
        If myhs IsNot Nothing Then

            Try
                myhs.Disconnect()

            Catch
            End Try
        End If
        RestartThread = False
    End Sub

#End Region
End Class
End Namespace
