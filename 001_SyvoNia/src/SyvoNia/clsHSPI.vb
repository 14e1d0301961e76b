Imports System.Text.RegularExpressions
Imports HomeSeerAPI
Imports HomeSeer.PluginSdk.Logging
Imports Scheduler
Imports Scheduler.Classes
Imports Newtonsoft.Json

Namespace SyvoNia
    ''' <summary>
    ''' Plug-in manager and callback endpoint. It finds plug-in executables and keeps their
    ''' descriptions in TifList. It launches them and holds each new holder in
    ''' PluginUtil.IOobjsPending until the process connects and initializes, then moves it into
    ''' PluginUtil.IOobjs. It polls, monitors and restarts plug-ins, and answers calls that plug-ins
    ''' make back into the host: status, triggers, actions, links and event callbacks.
    ''' </summary>
    <Serializable()>
    <System.Reflection.Obfuscation(Exclude:=True, ApplyToMembers:=True)>
    Public Class clsHSPI
        Inherits HSCF.Communication.ScsServices.Service.ScsService
        Implements HomeSeerAPI.IAppCallbackAPI

        ''' <summary>
        ''' Milliseconds between routine CheckInterfaces runs (30 s). CheckInterfacesTH compares it
        ''' with a stopwatch it checks every 200 ms, so a run starts at most about 200 ms late.
        ''' </summary>
        Private Const PLUGIN_CHECK_INTERVAL As Double = 30000
        ''' <summary>
        ''' SortedList of clsPlugInfo, filled by FindInterfaces. The key is "PluginName:" for the
        ''' base entry and "PluginName:InstanceName" for each saved instance, for example "Foo:" and
        ''' "Foo:Kitchen". Indexing with a missing key returns Nothing, and most callers test for
        ''' that.
        ''' </summary>
        Public TifList As New SortedList 'these are communication interfaces to external 3rd party programs
        ''' <summary>
        ''' Set by FindInterfacesCount to the number of plug-in executables found plus the number of
        ''' saved instance settings. It falls back to 0 when the count throws.
        ''' </summary>
        Public gIFCount As Integer 'these are communication interfaces to external 3rd party programs

        Public ScriptLicList As New SortedList

        Private gShutDownIOtmr_Name As String

        Public allpi As SortedList

        ''' <summary>
        ''' True while InitIOPlugins runs. CheckInterfaces tests it and skips its health-check pass,
        ''' so the monitor never restarts plug-ins that the startup pass is stopping or launching at
        ''' the same moment.
        ''' </summary>
        Public InitializingPlugins As Boolean

        Private PluginClassLoaded As Boolean

        ''' <summary>
        ''' Linear scan by index over gHSPI's list (the global instance's TifList, not necessarily
        ''' Me), comparing PluginName exactly with case. Instance entries copy the base PluginName.
        ''' The base key "Foo:" sorts before "Foo:Kitchen", so the base entry is returned when both
        ''' exist. Any exception during the scan yields Nothing.
        ''' </summary>
        Public Function GetCLSPluginByName(ByVal plugname As String) As Scheduler.Classes.clsPlugInfo
            Try
                Dim pi As Scheduler.Classes.clsPlugInfo = Nothing
                Dim i As Integer
                For i = 0 To gHSPI.TifList.Count - 1
                    pi = gHSPI.TifList.GetByIndex(i)
                    If pi.PluginName = plugname Then Return pi
                Next
            Catch ex As Exception
            End Try
            Return Nothing
        End Function

        ''' <summary>
        ''' Same scan as GetCLSPluginByName, but compares FileName with both sides lowered, so
        ''' "HSPI_Foo.exe" matches "hspi_foo.EXE". The first entry in key order wins, which is
        ''' normally the base entry.
        ''' </summary>
        Public Function GetCLSPluginByEXEName(ByVal exe As String) As Scheduler.Classes.clsPlugInfo
            Try
                Dim pi As Scheduler.Classes.clsPlugInfo = Nothing
                Dim i As Integer
                For i = 0 To gHSPI.TifList.Count - 1
                    pi = gHSPI.TifList.GetByIndex(i)
                    If pi.FileName.ToLower = exe.ToLower Then Return pi
                Next
            Catch ex As Exception
            End Try
            Return Nothing
        End Function

        ''' <summary>
        ''' Returns the first TifList entry whose ID equals the argument exactly.
        ''' InterfaceStatus(Id) uses it to find a LastError for a plug-in that is not running.
        ''' </summary>
        Public Function GetCLSPlugin(ByVal id As String) As Scheduler.Classes.clsPlugInfo
            Try
                Dim pi As Scheduler.Classes.clsPlugInfo = Nothing
                Dim i As Integer
                For i = 0 To gHSPI.TifList.Count - 1
                    pi = gHSPI.TifList.GetByIndex(i)
                    If pi.ID = id Then Return pi
                Next
            Catch ex As Exception
            End Try
            Return Nothing
        End Function

        Public Function GetCLSPlugin(ByVal id As String, ByVal version As String, ByVal name As String, Optional ByVal ignore_ver As Boolean = False) As Scheduler.Classes.clsPlugInfo
            Dim pi As Scheduler.Classes.clsPlugInfo
            Dim i As Integer
            Dim found As Boolean
            Try
                pi = Nothing
                For i = 0 To gHSPI.TifList.Count - 1
                    pi = gHSPI.TifList.GetByIndex(i)
                    found = False
                    If id = "" And pi.PluginName = name Then
                        found = True
                    ElseIf pi.ID = id Then
                        found = True
                    End If
                    If found Then
                        If ignore_ver Then Return pi
                        If pi.PlugVersion = version Then Return pi
                    End If
                Next
            Catch ex As Exception
            End Try
            Return Nothing
        End Function

        ''' <summary>
        ''' Returns the position of the first non-empty pending slot whose trimmed, lower-cased name
        ''' and instance both match. AddExePlugin uses this index to overwrite the slot in place.
        ''' The result is -1 when nothing matches or when the list access throws.
        ''' </summary>
        Public Function IOobjsPendingGetIndex(ByVal name As String, ByVal instance As String) As Integer
            Try
                Try
                    Dim hp As AbstractPluginHolder
                    For i As Integer = 0 To PluginUtil.IOobjsPending.Count - 1
                        hp = PluginUtil.IOobjsPending.Item(i)
                        If hp IsNot Nothing Then
                            If hp.PluginName.Trim.ToLower = name.Trim.ToLower And hp.InstanceName.Trim.ToLower = instance.Trim.ToLower Then
                                Return i
                            End If
                        End If
                    Next
                Catch ex As Exception
                    Return -1
                End Try
            Catch ex As Exception
                Return -1
            End Try
            Return -1
        End Function

        ''' <summary>
        ''' Clears the first matching pending slot by setting it to Nothing instead of removing it.
        ''' Indices stay stable for CheckInterfaces, which walks the pending list by position using
        ''' a count taken before its loop. Errors are swallowed.
        ''' </summary>
        Public Sub IOobjsPendingRemove(ByVal name As String, ByVal instance As String)
            Try
                Try
                    Dim hp As AbstractPluginHolder
                    For i As Integer = 0 To PluginUtil.IOobjsPending.Count - 1
                        hp = PluginUtil.IOobjsPending.Item(i)
                        If hp IsNot Nothing Then
                            If hp.PluginName.Trim.ToLower = name.Trim.ToLower And hp.InstanceName.Trim.ToLower = instance.Trim.ToLower Then
                                PluginUtil.IOobjsPending.Item(i) = Nothing
                                Exit Sub
                            End If
                        End If
                    Next
                Catch ex As Exception
                    Exit Sub
                End Try
            Catch ex As Exception
            End Try
        End Sub

        ''' <summary>
        ''' Counts only non-empty slots, because finished or abandoned pending entries are set to
        ''' Nothing rather than removed. For example, [A, Nothing, B] gives 2. InitIO waits for this
        ''' to reach 0. Any error reports 0, which ends that wait at once.
        ''' </summary>
        Public Function IOobjsPendingCount() As Integer
            Dim pendingCount As Integer
            Try
                For i As Integer = 0 To PluginUtil.IOobjsPending.Count - 1
                    If PluginUtil.IOobjsPending.Item(i) IsNot Nothing Then pendingCount += 1
                Next
            Catch ex As Exception
                Return 0
            End Try
            Return pendingCount
        End Function

        ''' <summary>
        ''' Creates the two setting stores that InitIOPlugins, InitSingleIOPlugin, FindInterfaces,
        ''' AddExePlugin and CheckInterfaces read. "io_interfaces" lists plug-in/instance pairs
        ''' enabled to load. "instance_interfaces" lists saved instances per plug-in. Both must
        ''' exist before any of those methods runs.
        ''' </summary>
        Public Sub New()
            MyBase.New()

            PluginUtil.pluginSetting = New PluginUtil.clsPluginSetting()
            PluginUtil.pluginSetting.iniEntry = "io_interfaces"
            PluginUtil.pluginSettingInstances = New PluginUtil.clsPluginSetting()
            PluginUtil.pluginSettingInstances.iniEntry = "instance_interfaces"
        End Sub

        ''' <summary>
        ''' A running plug-in is one with an entry in PluginUtil.IOobjs under "Name:Instance". A
        ''' single-instance plug-in is therefore found with an empty InstanceName, as "Name:".
        ''' </summary>
        Friend Function PluginIsLoaded(ByVal PlugName As String, ByVal InstanceName As String) As Boolean

            If PluginUtil.IOobjs.ContainsKey(PlugName & ":" & InstanceName) Then
                Return True
            End If

            Return False
        End Function

        ''' <summary>
        ''' Stops one plug-in and leaves it unregistered, but only if its process can be confirmed
        ''' gone. The TifList entry is taken out first. ShutdownIO and Disconnect are then tried,
        ''' followed by a wait of up to 20 s for the executable to exit, and a kill if needed.
        ''' Links, callbacks, speak-proxy registration and the IOobjs entry are removed only on
        ''' success. On failure the TifList entry is put back.
        ''' </summary>
        Friend Sub ShutdownPluginAndDisable(ByVal PlugName As String, ByVal InstanceName As String)
            Dim plug As Scheduler.Classes.clsPlugInfo = Nothing
            Dim tooSlow As Boolean = False

            Try

                ' Kept so the entry can be restored if shutdown fails. It is Nothing when the key
                ' is absent, and later uses of plug.FileName then raise into the outer handler.
                plug = TifList(PlugName & ":" & InstanceName)
                Try
                    TifList.Remove(PlugName & ":" & InstanceName)
                Catch
                End Try
                ' GetPluginHolder splits "Name:Instance" and matches both parts without regard to
                ' case, so it finds the holder even though the TifList key was built
                ' case-sensitively.
                Dim Pio As Scheduler.AbstractPluginHolder = GetPluginHolder(PlugName & ":" & InstanceName)
                If Pio IsNot Nothing Then
                    Try
                        Pio.ShutdownIO()
                    Catch ex As Exception
                        ' Here tooSlow really means "shutdown call failed". It skips the exit wait
                        ' below and sends control to the branch that restores the TifList entry
                        ' and warns.
                        tooSlow = True
                        WriteMon("Warning", "Problem shutting down plugin Msg-A:" & PlugName & ":" & ex.Message)
                    End Try
                    Try
                        Pio.client.Disconnect()
                    Catch ex As Exception
                        tooSlow = True
                    End Try
                End If

                If tooSlow = False Then
                    ' Wait for the EXE to terminate.
                    Dim sw As New Stopwatch()
                    sw.Start()
                    ' Preset to True, so a timeout leaves it set. The loop below polls
                    ' IsEXERunning back to back, with no sleep, for at most 20 000 ms.
                    tooSlow = True
                    Do
                        If IsEXERunning(plug.FileName) = False Then
                            tooSlow = False
                            Exit Do
                        End If
                    Loop While sw.ElapsedMilliseconds < 20000
                    ' If the EXE does not terminate then kill it.
                    If tooSlow Then
                        ' A kill is attempted only when a file name is known. The result is then
                        ' re-checked, so a process that survives the kill still counts as too
                        ' slow.
                        If plug.FileName <> "" Then
                            If IsEXERunning(plug.FileName) Then
                                KillUnmanagedProcess(plug.FileName, 0)
                                If IsEXERunning(plug.FileName) Then
                                    tooSlow = True
                                Else
                                    tooSlow = False
                                End If
                            Else
                                tooSlow = False
                            End If
                        End If
                    End If
                End If

                ' Cleanup runs only after the process is confirmed gone. Otherwise a live process
                ' would keep running while its links, callbacks and holder were dropped.
                If tooSlow = False Then
                    gWebServer.RemoveLink(PlugName, InstanceName)
                    RemoveCallbacks(PlugName & ":" & InstanceName)
                    UnRegisterProxySpeakPlug(PlugName, InstanceName)
                    If PluginUtil.IOobjs.ContainsKey(PlugName & ":" & InstanceName) Then PluginUtil.IOobjs.Remove(PlugName & ":" & InstanceName)
                Else
                    ' Restores the entry removed at the start under the same key, so the plug-in
                    ' stays listed and can be retried.
                    TifList.Add(PlugName & ":" & InstanceName, plug)
                    WriteMon("Warning", "Problem shutting down plugin Msg-B:" & PlugName)
                End If

            Catch ex As Exception
                WriteMon("Warning", "Problem shutting down plugin " & PlugName & ":" & ex.Message & " Line:" & Err.Erl.ToString)
            End Try

        End Sub

        Friend Sub UninstallPlugin(plug As clsPlugInfo)
            gHSPI.DeletePluginEXE(plug.FileName)

            ' The ID guard matters. With an empty ID the path would be gExePath\html\ itself, and
            ' the recursive delete would remove the whole html tree.
            If plug.ID <> "" Then
                'delete the location on the server if it exists 
                Dim mypath As String = FixPath(gExePath & "\html\" & plug.ID)
                If System.IO.Directory.Exists(mypath) Then
                    Try
                        System.IO.Directory.Delete(mypath, True)
                    Catch ex As Exception

                    End Try
                End If
            End If

            ' Delete any local configuration file for the plugin.
            Dim localConfigPath As String = FixPath(gExePath & "\" & plug.FileName & ".config")
            If System.IO.File.Exists(localConfigPath) Then
                Try
                    System.IO.File.Delete(localConfigPath)
                Catch ex As Exception

                End Try
            End If

        End Sub

        ''' <summary>
        ''' Returns "" on success, or the exception text when the executable cannot be deleted; in
        ''' that case the descriptor is left in place. File.Delete does not throw for a file that
        ''' does not exist, so an already missing executable still counts as success.
        ''' </summary>
        Friend Function DeletePluginEXE(filename As String) As String

            Try
                System.IO.File.Delete(FixPath(gExePath & "/" & filename))
            Catch ex As Exception
                Return ex.Message
            End Try

            ' The descriptor sits beside the executable with ".json" appended to the full file
            ' name, for example "HSPI_Foo.exe.json". GetSavedPluginConfig reads the same name.
            Dim jsonPath As String = FixPath(gExePath & "/" & filename & ".json")
            If System.IO.File.Exists(jsonPath) Then
                Try
                    System.IO.File.Delete(jsonPath)
                Catch ex As Exception

                End Try
            End If

            Return ""
        End Function

        ''' <summary>
        ''' Brings the running set in line with the enabled list. Phase one, only when
        ''' ShutdownMissing is True, stops holders that have lost their interface or are no longer
        ''' enabled. Phase two launches every enabled plug-in that is not running, provided the
        ''' license allows it. The enabled list is read once, so changes made during the run are not
        ''' seen.
        ''' </summary>
        Public Sub InitIOPlugins(ByVal IgnoreIfInited As Boolean, ByVal ShutdownMissing As Boolean)
            Dim iRet As String = ""
            Dim i As Integer
            Dim Pio As AbstractPluginHolder = Nothing
            Dim PlugName As String = ""
            Dim InstanceName As String = ""
            Dim Found As Boolean
            Dim count As Integer
            Dim iServerPort As String
            Dim contactLine As String = ""
            Dim TooSlow As Boolean = False

            ' Each setting carries pluginName and instanceName. Matching against it in both phases
            ' is exact and case-sensitive.
            Dim autolist As List(Of PluginUtil.clsPluginSetting) = PluginUtil.pluginSetting.Load()

            InitializingPlugins = True

            Try
' Each removal jumps back here and rescans from the first holder, because removing from IOobjs
' changes the positions used by Values(i). The phase ends only after a full pass removes nothing.
' Each restart pays the sleeps again, so stopping n plug-ins takes n passes.
Again:
                ' Phase 1, phase out plug-ins that are running but are not currently enabled.
                If ShutdownMissing Then
                    If PluginUtil.IOobjs.Count >= 1 Then
                        Dim plug As New Classes.clsPlugInfo
                        Dim No_IOobjs As Integer = 1
                        For i = 0 To PluginUtil.IOobjs.Count - 1
                            Try
                                Pio = CType(PluginUtil.IOobjs.Values(i), AbstractPluginHolder)
                            Catch
                                Pio = Nothing
                            End Try
                            If Pio Is Nothing Then Continue For

                            ' A holder without an interface has lost its plug-in. It is
                            ' unregistered and dropped whatever the settings say; InitIOPlugins
                            ' phase two or CheckInterfaces will start it again if it is still
                            ' enabled.
                            If Pio.HasNoInterface Then

                                Try
                                    gWebServer.UnRegisterLinks(Pio.PluginName, Pio.InstanceName)
                                    gWebServer.UnRegisterHelpLinks(Pio.PluginName, Pio.InstanceName)
                                    hsapplication.UnregisterPages(Pio.PluginName, Pio.InstanceName)
                                    RemoveCallbacks(Pio.PluginName & ":" & Pio.InstanceName)
                                Catch ex As Exception
                                    WriteMon("Error", "Attempting to remove plugin: " & PlugName & " " & ex.Message)
                                End Try

                                Try
                                    If PluginUtil.IOobjs.ContainsKey(Pio.PluginName & ":" & Pio.InstanceName) Then PluginUtil.IOobjs.Remove(Pio.PluginName & ":" & Pio.InstanceName)
                                Catch ex As Exception
                                    fDEBUG_PI_CALLS("Exception trying to remove plug-in:" & PlugName & " from the IO objects collection: " & ex.Message)
                                End Try
                                GoTo Again
                            Else
                                ' Instances that share one executable are left alone here.
                                ' Stopping them through this path would disconnect or kill the
                                ' process that other instances of the same plug-in still use.
                                If Pio.InstanceName <> "" Then
                                    If Pio.SupportsMultipleInstancesSingleEXE Then Continue For
                                End If

                                ' Remote plug-ins connected on their own and are not in the
                                ' enabled list, so without this skip every such plug-in would be
                                ' shut down on each pass.
                                If Pio.IsRemotePlugin Then
                                    Continue For
                                End If

                                Try
                                    PlugName = Pio.Name
                                    InstanceName = Pio.InstanceName
                                    ' Holders whose name fails CheckName are skipped rather than
                                    ' stopped. The same check keeps such names out of TifList in
                                    ' FindInterfaces.
                                    If Not PluginUtil.clsPluginSetting.CheckName(PlugName) Then Continue For
                                Catch
                                    Continue For
                                End Try

                                Found = False
                                ' Found stays False when the enabled list is empty, so with
                                ' ShutdownMissing set and nothing enabled every local plug-in that
                                ' passes the checks above is shut down.
                                If autolist.Count > 0 Then
                                    For count = 0 To autolist.Count - 1
                                        If autolist(count).pluginName = PlugName And _
                                           autolist(count).instanceName = InstanceName Then
                                            Found = True
                                            Exit For
                                        End If
                                    Next
                                End If

                                If Not Found Then
                                    'shutdown this pio since it is disabled

                                    Pio.IsShuttingDown = True

                                    If Found = False Then 'it had not already been removed in the loop above
                                        Try
                                            gWebServer.UnRegisterLinks(PlugName, InstanceName)
                                            gWebServer.UnRegisterHelpLinks(PlugName, InstanceName)
                                            hsapplication.UnregisterPages(PlugName, InstanceName)
                                            RemoveCallbacks(PlugName & ":" & InstanceName)
                                            ' Also clears any pending slot for the same name and
                                            ' instance, so CheckInterfaces does not initialize a
                                            ' plug-in that is being disabled.
                                            IOobjsPendingRemove(PlugName, InstanceName)
                                        Catch ex As Exception
                                            WriteMon("Error", "Attempting to remove plugin: " & PlugName & " " & ex.Message)
                                        End Try
                                    End If
                                    Console.WriteLine("Shutting down Plug-In: " & Pio.PluginName)
                                    WriteMon("Plug-In", "Shutting down Plug-In: " & Pio.PluginName)
                                    Try
                                        fDEBUG_PI_CALLS("Calling ShutDownIO: " & PlugName)
                                        Dim plugInfo As Scheduler.Classes.clsPlugInfo
                                        ' Instance holders get ShutdownIO and then a 3 s pause.
                                        ' Their client is disconnected only when the instance has
                                        ' its own executable, because a shared executable keeps
                                        ' serving the other instances.
                                        If Pio.InstanceName <> "" Then
                                            Try
                                                Pio.ShutdownIO()
                                            Catch
                                            End Try
                                            If Pio.SupportsMultipleInstancesSingleEXE Then

                                            Else
                                                Try
                                                    Pio.client.Disconnect()
                                                Catch
                                                End Try
                                            End If
                                            Threading.Thread.Sleep(3000)

                                        Else
                                            ' Base holders get ShutdownIO followed by 5 s when it
                                            ' returns normally, or 3 s when it throws, before the
                                            ' client is disconnected.
                                            Try
                                                Pio.ShutdownIO()
                                                Threading.Thread.Sleep(5000)
                                            Catch
                                                Threading.Thread.Sleep(3000)
                                            End Try
                                            Try
                                                Pio.client.Disconnect()
                                            Catch
                                            End Try

                                        End If
                                        Console.WriteLine("Plugin shut down, killing EXE...")
                                        ' A further 3 s gives the executable time to exit on its
                                        ' own before it is checked and possibly killed. A normal
                                        ' base shutdown therefore costs at least 8 s.
                                        Threading.Thread.Sleep(3000)

                                        ' Wait for the EXE to terminate.
                                        plugInfo = Nothing
                                        ' When the TifList entry is missing, reading FileName
                                        ' throws. The catch below logs it, and the proxy,
                                        ' interface and IOobjs cleanup after the Try still runs.
                                        plugInfo = TifList.Item(Pio.PluginName & ":" & Pio.InstanceName)
                                        ' Only executables of plug-ins without multi-instance
                                        ' support are killed, since a multi-instance executable
                                        ' may still host other instances.
                                        If plugInfo.FileName <> "" And plugInfo.SupportsMultipleInstances = False Then
                                            If IsEXERunning(plugInfo.FileName) Then
                                                WriteMon(ELogType.Warning, "HomeSeer", "Terminating plugin " & Pio.PluginName & " since it did not shut down on its own")
                                                KillUnmanagedProcess(plugInfo.FileName, 3000)
                                            End If
                                        End If

                                    Catch ex As Exception
                                        WriteMon("Error", "Shutting down plugin: " & ex.Message)
                                    End Try

                                    Try
                                        UnRegisterProxySpeakPlug(Pio.PluginName, Pio.InstanceName) 'now in an attempt to fix, the proxy will reregister if their was a breif connect loss..., otherwise error here causes interface hang
                                    Catch ex As Exception
                                    End Try

                                    ' The interface is cleared and the client reference dropped,
                                    ' so any code still holding this holder cannot reach the
                                    ' stopped plug-in through it.
                                    Pio.ClearInterface()
                                    Pio.client = Nothing

                                    'now, remove any references that might still be left...
                                    Try
                                        If PluginUtil.IOobjs.ContainsKey(PlugName & ":" & InstanceName) Then PluginUtil.IOobjs.Remove(PlugName & ":" & InstanceName)
                                    Catch ex As Exception
                                        fDEBUG_PI_CALLS("Exception trying to remove plug-in:" & PlugName & " from the IO objects collection: " & ex.Message)
                                    End Try


                                    ' VerifyPluginLinks runs after each removal, so menu links
                                    ' that belonged to the removed plug-in are checked against
                                    ' what is still loaded.
                                    gWebServer.VerifyPluginLinks()
                                    Console.WriteLine("Done removing plugin.")
                                    GoTo Again
                                Else
                                    'this plugin is listed a enabled and running
                                    No_IOobjs = No_IOobjs + 1
                                End If
                            End If
                        Next
                    End If
                End If

            Catch ex As Exception
                WriteMon("Error", "Initializing plug-ins Phase 2 Exception: " & ex.Message)
            End Try


            ' Phase 2, Launch plug-ins that need to be running.
            Try
                ' Phase two. For every enabled entry, IOobjs is scanned for a holder with the same
                ' name and instance, exact and case-sensitive. Only unmatched entries are
                ' launched.
                If autolist.Count <> 0 Then
                    For i = 0 To autolist.Count - 1
                        Found = False
                        For count = 0 To PluginUtil.IOobjs.Count - 1
                            Try
                                Pio = CType(PluginUtil.IOobjs.Values(count), AbstractPluginHolder)
                            Catch
                                Pio = Nothing
                            End Try
                            If Not (Pio Is Nothing) Then
                                If Pio.PluginName = autolist.Item(i).pluginName And _
                                Pio.InstanceName = autolist.Item(i).instanceName Then
                                    Found = True
                                    Exit For
                                End If
                            End If
                        Next

                        Dim plugInfo As Scheduler.Classes.clsPlugInfo = Nothing
                        ' A missing TifList entry means FindInterfaces did not find the executable
                        ' or the saved instance. The setting is then removed for good, so the
                        ' plug-in will not be tried again until it is re-enabled.
                        plugInfo = TifList.Item(autolist.Item(i).pluginName & ":" & autolist.Item(i).instanceName)
                        If plugInfo Is Nothing Then
                            WriteMon("Warning", "Plug-in " & autolist.Item(i).pluginName & " is set to load but was not found, " & "removing from settings.")
                            PluginUtil.pluginSetting.RemovePlugin(autolist.Item(i).pluginName, autolist.Item(i).instanceName)
                            Continue For
                        End If

                        ' This file name is also skipped by FindInterfaces, so it is never
                        ' launched by this pass.
                        If plugInfo.FileName.ToLower = "velbevan.exe" Then
                            Continue For
                        End If
                        If Found = False Then
                            Dim st As Enums.REGISTRATION_MODES
                            ' CheckRegistrationStatus looks up the base "Name:" entry, so every
                            ' instance of a plug-in shares one license result.
                            st = CheckRegistrationStatus(autolist.Item(i).pluginName)

                            If st = Enums.REGISTRATION_MODES.REG_REGISTERED Or _
                              st = Enums.REGISTRATION_MODES.REG_TRIAL Or _
                              st = Enums.REGISTRATION_MODES.REG_READY_TO_LICENSE Then

                                If st = Enums.REGISTRATION_MODES.REG_TRIAL Then

                                    Dim pn As String = If(plugInfo Is Nothing, "", plugInfo.PluginName)

                                    ' More than 7 days of trial left is logged as information; 7
                                    ' or fewer as a warning, for example 3 days gives a warning.
                                    If clsRegister.DaysLeftOnTrial(pn) > 7 Then
                                        WriteMon("Plug-In", "Interface " & autolist.Item(i).pluginName & " is running as a trial, " & clsRegister.DaysLeftOnTrial(pn) & " days remaining.")
                                    Else
                                        WriteMon("Warning", "Interface " & autolist.Item(i).pluginName & " is running as a trial, " & clsRegister.DaysLeftOnTrial(pn) & " days remaining.")
                                    End If
                                End If

                                ' The port setting key includes the instance, for example
                                ' "COMPort_Foo:" for a base plug-in or "COMPort_Foo:Kitchen". It
                                ' defaults to "COM1" and is also stored on the TifList entry.
                                iServerPort = GetConfigSetting("HomeSeer", "Settings", "COMPort_" & autolist.Item(i).pluginName & ":" & autolist.Item(i).instanceName, "COM1")

                                If plugInfo IsNot Nothing Then
                                    plugInfo.PortName = iServerPort
                                End If

                                ' InitIO queues a pending holder and starts the process. In the
                                ' code shown every path of InitIO returns "", so the error branch
                                ' below is reached only if that changes.
                                iRet = InitIO(iServerPort, autolist.Item(i).pluginName, autolist.Item(i).instanceName, IgnoreIfInited, plugInfo.ID)
                                If iRet <> "" Then
                                    WriteMon("Error", "Initializing interface: " & autolist.Item(i).pluginName & "->" & iRet)
                                    ' LastError is what InterfaceStatus(Id) reports as CRITICAL
                                    ' while this plug-in has no running holder.
                                    plugInfo.LastError = "Error initializing," & iRet
                                End If
                            Else
                                Dim pMsg As String = "(1) Unable to initialize interface " & autolist.Item(i).pluginName & " :Either no license or trial has expired"
                                Dim pType As String = "Error"
                                If plugInfo IsNot Nothing Then
                                    plugInfo.LastError = "Either no license or trial expired"
                                    ' Access level 3 plug-ins are still launched when unlicensed,
                                    ' and the log message is changed from an error to a notice
                                    ' that they run in LITE mode.
                                    If plugInfo.AccessLevel = 3 Then

                                        iServerPort = GetConfigSetting("HomeSeer", "Settings", "COMPort_" & autolist.Item(i).pluginName & ":" & autolist.Item(i).instanceName, "COM1")
                                        plugInfo.PortName = iServerPort
                                        iRet = InitIO(iServerPort, autolist.Item(i).pluginName, autolist.Item(i).instanceName, IgnoreIfInited, plugInfo.ID)
                                        If iRet <> "" Then WriteMon("Error", "Initializing interface: " & autolist.Item(i).pluginName & "->" & iRet)


                                        pMsg = "Interface " & autolist.Item(i).pluginName & " is running in LITE mode, register to run in FULL mode."
                                        pType = "Plug-In"
                                    End If
                                End If
                                WriteMon(pType, pMsg)
                            End If

                            WriteMon("Plug-In", "Finished initializing plug-in " & autolist.Item(i).pluginName)

                        End If

                    Next i
                End If
            Catch ex As Exception
                WriteMon("Error", "Initializing plug-ins Phase 3 Exception: " & ex.Message)
            End Try
            ' Cleared after both phases. Each phase catches its own exceptions, so this line is
            ' reached even when one of them fails, and CheckInterfaces resumes health checks.
            InitializingPlugins = False
        End Sub

        ''' <summary>
        ''' Reloads one plug-in. A running plug-in that is no longer enabled is stopped and the
        ''' method returns. A running plug-in that is still enabled is stopped and then relaunched.
        ''' One that is not running is launched whenever the license check passes, whether or not it
        ''' is in the enabled list.
        ''' </summary>
        Public Sub InitSingleIOPlugin(ByVal PlugName As String, ByVal InstanceName As String)
            Dim iRet As String = ""
            Dim autolist As List(Of PluginUtil.clsPluginSetting) = PluginUtil.pluginSetting.Load()

            Dim count As Integer
            Dim i As Integer
            Dim Found As Boolean
            Dim iServerPort As Integer

            Dim pio As AbstractPluginHolder = Nothing

            Dim sName As String = ""
            Dim sInstance As String = ""

            ' Both names are trimmed once here. All later comparisons use these trimmed values,
            ' while holder names are compared as stored.
            PlugName = PlugName.Trim()
            InstanceName = InstanceName.Trim()

            Try
                Dim No_IOobjs As Integer = 1
                If PluginUtil.IOobjs.Count > 0 Then
                    Dim plug As New Scheduler.Classes.clsPlugInfo
                    For count = 0 To PluginUtil.IOobjs.Count - 1
                        Try
                            pio = CType(PluginUtil.IOobjs.Values(count), AbstractPluginHolder)
                        Catch
                            pio = Nothing
                        End Try
                        If pio Is Nothing Then Continue For

                        sName = pio.Name
                        sInstance = pio.InstanceName
                        ' Name is compared exactly, including case. The enabled-list check that
                        ' follows is also exact.
                        If sName = PlugName.Trim And sInstance = InstanceName Then
                            Found = False
                            For i = 0 To autolist.Count - 1
                                If sName = autolist.Item(i).pluginName And sInstance = autolist.Item(i).instanceName Then
                                    Found = True
                                    Exit For
                                End If
                            Next
                            If Found = False Then
                                'shutdown this io since it is turned off

                                If Found = False Then
                                    Try
                                        gWebServer.RemoveLink(sName, sInstance)
                                        RemoveCallbacks(sName & ":" & sInstance)
                                    Catch ex As Exception
                                        WriteMon("Error", "Attempting to remove plugin: " & sName & " " & ex.Message)
                                    End Try
                                End If
                                WriteMon("Plug-In", "Shutting down generic Plug-In: " & pio.PluginName & " instance: " & pio.InstanceName)
                                fDEBUG_PI_CALLS("Calling ShutDownIO: " & sName)
                                Try
                                    pio.ShutdownIO()
                                Catch
                                End Try
                                Try
                                    UnRegisterProxySpeakPlug(sName, sInstance)
                                Catch
                                End Try

                                pio.ClearInterface()
                                ' A disabled plug-in ends here. Its holder is removed and links
                                ' re-verified, and the method returns before the relaunch code.
                                PluginUtil.IOobjs.Remove(sName & ":" & sInstance)
                                gWebServer.VerifyPluginLinks()
                                Exit Sub
                            End If
                            ' Found and still enabled: the loop is left so the second search below
                            ' can stop it before the relaunch.
                            Exit For
                        End If
                        No_IOobjs = No_IOobjs + 1
                    Next
                End If


                ' Second search, done again without reusing the first loop's result. A match here
                ' means the plug-in is running and will be stopped before being started again.
                Found = False
                If PluginUtil.IOobjs.Count > 0 Then
                    For count = 0 To PluginUtil.IOobjs.Count - 1
                        Try
                            pio = CType(PluginUtil.IOobjs.Values(count), AbstractPluginHolder)
                        Catch
                            pio = Nothing
                        End Try
                        If pio Is Nothing Then Continue For

                        If pio.PluginName = PlugName.Trim And pio.InstanceName.Trim = InstanceName Then
                            Found = True
                            Exit For
                        End If
                    Next
                End If

                If Found Then
                    Try
                        gWebServer.RemoveLink(PlugName.Trim, InstanceName)
                        RemoveCallbacks(PlugName.Trim & ":" & InstanceName)
                    Catch ex As Exception
                        WriteMon("Error", "Attempting to remove plugin: " & PlugName.Trim & " " & ex.Message)
                    End Try

                    WriteMon("Plug-In", "Shutting down generic Plug-In: " & PlugName.Trim & " Instance: " & InstanceName)
                    Try
                        pio.ShutdownIO()
                    Catch ex As Exception

                    End Try
                    Try
                        UnRegisterProxySpeakPlug(pio.PluginName, pio.InstanceName)
                    Catch ex As Exception

                    End Try

                    pio.ClearInterface()

                    ' IOobjs is scanned again so the entry is removed under the holder's own
                    ' stored name and instance. These can differ from the trimmed arguments when
                    ' the stored instance has spaces.
                    For count = 0 To PluginUtil.IOobjs.Count - 1
                        Try
                            pio = CType(PluginUtil.IOobjs.Values(count), AbstractPluginHolder)
                        Catch
                            pio = Nothing
                        End Try
                        If pio Is Nothing Then Continue For

                        If pio.PluginName = PlugName.Trim And pio.InstanceName.Trim = InstanceName Then
                            PluginUtil.IOobjs.Remove(pio.PluginName & ":" & pio.InstanceName)
                            Exit For
                        End If
                    Next

                    gWebServer.VerifyPluginLinks()
                End If

                Dim st As Enums.REGISTRATION_MODES
                st = CheckRegistrationStatus(PlugName.Trim)

                If st = Enums.REGISTRATION_MODES.REG_REGISTERED Or _
                   st = Enums.REGISTRATION_MODES.REG_TRIAL Or _
                   st = Enums.REGISTRATION_MODES.REG_READY_TO_LICENSE Then

                    ' The base "Name:" entry is used for every instance. When it is missing,
                    ' reading plugInfo.ID below throws and the outer handler logs a warning
                    ' instead of launching.
                    Dim plugInfo = CType(TifList.Item(PlugName.Trim & ":"), Classes.clsPlugInfo)
                    If st = Enums.REGISTRATION_MODES.REG_TRIAL Then

                        Dim pn As String = If(plugInfo Is Nothing, "", plugInfo.PluginName)

                        If clsRegister.DaysLeftOnTrial(pn) > 7 Then
                            WriteMon("Plug-In", "Interface " & PlugName.Trim & " is running as a trial, " & clsRegister.DaysLeftOnTrial(pn) & " days remaining.")
                        Else
                            WriteMon("Warning", "Interface " & PlugName.Trim & " is running as a trial, " & clsRegister.DaysLeftOnTrial(pn) & " days remaining.")
                        End If
                    End If

                    ' The port key here has no instance part and defaults to "1", and the value
                    ' must convert to an integer. For example "3" passes as 3. A stored value like
                    ' "COM3" throws FormatException, which the outer handler logs as a warning.
                    Dim iport As Integer = Convert.ToInt32(GetConfigSetting("HomeSeer", "Settings", "COMPort_" & PlugName.Trim, "1"))
                    iRet = InitIO(iport, PlugName.Trim, InstanceName, False, plugInfo.ID)
                Else
                    WriteMon("Error", "(2) Unable to initialize interface " & PlugName.Trim & " :Either no license or trial has expired")
                End If


                If iRet <> "" Then WriteMon("Error", "Initializing interface: " & PlugName.Trim & "->" & iRet)

                WriteMon("Plug-In", "Finished initializing plug-in " & PlugName.Trim)

            Catch ex As Exception
                WriteMon("Warning", "In InitSingleIOPlugin: " & ex.Message)
            End Try

        End Sub

        ''' <summary>
        ''' Finds the holder serving a device and returns a display string. The holder is matched by
        ''' the device's interface name plus instance, or by the name equalling a PluginId. Success
        ''' gives a leading space plus the polled value, for example " 75". Every failure gives text
        ''' in parentheses.
        ''' </summary>
        Public Function PollPluginDevice(ByVal dv As Scheduler.Classes.DeviceClass) As String
            Dim pio As AbstractPluginHolder
            Dim pollresult As HomeSeerAPI.IPlugInAPI.PollResultInfo
            Dim S As String = ""
            Dim count As Integer
            Dim PIInstance As String = ""
            S = dv.HSInterface.Trim
            If S Is Nothing Then Return ""
            If String.IsNullOrEmpty(S.Trim) Then Return ""

            ' A device without an instance is treated as instance "", which is how base plug-ins
            ' are keyed.
            PIInstance = dv.HSInterfaceInstance
            If PIInstance Is Nothing Then PIInstance = ""

            If PluginUtil.IOobjs IsNot Nothing Then
                For count = 0 To PluginUtil.IOobjs.Count - 1
                    Try
                        pio = CType(PluginUtil.IOobjs.Values(count), AbstractPluginHolder)
                    Catch
                        pio = Nothing
                    End Try
                    If Not pio Is Nothing Then

                        ' Legacy plug-ins are matched by name and instance. Modern plug-ins store
                        ' their ID as the device's interface name, so the second test catches
                        ' them. The first holder that matches answers.
                        If (S = pio.PluginName And PIInstance = pio.InstanceName) Or (S = pio.PluginId) Then

                            Try
                                ' Result and Value are preset so that a call returning an unset
                                ' structure still falls into a defined case. A thrown call is
                                ' reported as a communication error.
                                pollresult.Result = HomeSeerAPI.IPlugInAPI.enumPollResult.Unknown
                                pollresult.Value = 0
                                fDEBUG_PI_CALLS("Calling PollDevice(IO): " & S & " Instance: " & PIInstance)
                                pollresult = pio.PollDevice(dv.HSRef)
                            Catch ex As Exception
                                pollresult.Result = HomeSeerAPI.IPlugInAPI.enumPollResult.ErrorComm
                            End Try

                            Select Case pollresult.Result
                                Case HomeSeerAPI.IPlugInAPI.enumPollResult.ErrorComm
                                    Return "(Could Not Communicate with Plugin)"
                                Case HomeSeerAPI.IPlugInAPI.enumPollResult.NotFound
                                    Return "(Plugin Reports Device Not Found)"
                                Case HomeSeerAPI.IPlugInAPI.enumPollResult.Error
                                    Return "(Plugin Reports Error Getting Status)"
                                Case HomeSeerAPI.IPlugInAPI.enumPollResult.Other
                                    Return "(Plugin Reports Other Error)"
                                Case HomeSeerAPI.IPlugInAPI.enumPollResult.DTO
                                    Return "(Plugin Reports Timeout Before Result"
                                Case HomeSeerAPI.IPlugInAPI.enumPollResult.Success
                                    Return " " & pollresult.Value.ToString
                                Case HomeSeerAPI.IPlugInAPI.enumPollResult.Unknown
                                    Return "(Unknown Return from Plugin)"
                                Case Else
                                    Return "(Result not set by Plugin)"
                            End Select
                        End If
                    End If
                Next
            End If

            ' No running or connected holder matched. This includes plug-ins that are still
            ' pending.
            Return "(Could Not Find Plugin " & S & ")"
        End Function

        ''' <summary>
        ''' Counts installable plug-ins from the same two file patterns as FindInterfaces, then adds
        ''' the saved instance settings. FindInterfaces calls it on every rebuild.
        ''' </summary>
        Public Sub FindInterfacesCount()
            Dim hspiExeCount As Integer = 0
            Dim ExePlugCol As New Collection
            Dim ExePluginPath As String = ""
            Try

                ' Look for classic EXE plugins.
                ExePluginPath = Dir(FixPath(gExePath & "\HSPI_*.exe"), FileAttribute.ReadOnly)
                ' Dir with a pattern starts a search and Dir() with no arguments returns the next
                ' match. An empty string marks the end, so each pattern is fully read before the
                ' next starts.
                Do Until ExePluginPath = ""
                    ExePlugCol.Add(ExePluginPath)

                    ExePluginPath = Dir()
                Loop
                ' net10 plugins (an apphost and dll beside a runtimeconfig), under the exe name of their package
                ExePluginPath = Dir(FixPath(gExePath & "\HSPI_*.runtimeconfig.json"), FileAttribute.ReadOnly)
                Do Until ExePluginPath = ""
                    ' A runtime-config file is counted under the executable name its plug-in would
                    ' have. For example "HSPI_Foo.runtimeconfig.json" becomes "HSPI_Foo.exe".
                    ExePlugCol.Add(Replace(ExePluginPath, ".runtimeconfig.json", ".exe"))
                    ExePluginPath = Dir()
                Loop

                gIFCount = ExePlugCol.Count
                ' Look for remote plugins.
                Dim plugs = PluginUtil.pluginSettingInstances.Load()
                If Not plugs Is Nothing Then
                    ' Saved instances are added on top of the file count, so three files plus two
                    ' instances gives 5.
                    gIFCount += plugs.Count
                End If

            Catch
                ' Any failure, including in the settings load, leaves the count at 0 rather than a
                ' partial figure.
                gIFCount = 0
            End Try

        End Sub

        ''' <summary>
        ''' Rebuilds TifList from disk. For each candidate executable it reads a version "3" JSON
        ''' descriptor when present, otherwise it loads the assembly in a throwaway AppDomain to
        ''' read its properties. It then checks the name, fills a clsPlugInfo with license state and
        ''' adds a "Name:" entry plus one entry per saved instance. bSilent suppresses the found and
        ''' not-accessible messages.
        ''' </summary>
        Public Sub FindInterfaces(Optional ByRef bSilent As Boolean = False)
            Dim hspiExe As String = ""
            Dim HSPIFound As Boolean = False
            Dim tempHSPI As String = ""
            Dim ExePlugCol As New Collection
            Dim errmsg As String = ""
            Dim PlugName As String = ""
            Dim CommPort As Boolean
            Dim capabs As Integer
            Dim EXEPath As String = ""
            Dim ExePluginPath As String = ""
            Dim pi As New Classes.clsPlugInfo
            Dim PlugAccess As Integer
            Dim loc As Integer
            Dim SupportsMI As Boolean = False
            Dim SupportsMISingleEXE As Boolean = False
            Dim HSOwned As Boolean = False
            Dim id As String = ""
            Dim PlugStatus As Enums.REGISTRATION_MODES

            EXEPath = gExePath

            ' Look for classic EXE plugins.
            ExePluginPath = Dir(FixPath(EXEPath & "\HSPI_*.exe"), FileAttribute.ReadOnly)
            Do Until ExePluginPath = ""
                ExePlugCol.Add(ExePluginPath)

                ExePluginPath = Dir()
            Loop
            ExePluginPath = Dir(FixPath(EXEPath & "\HSPI_*.runtimeconfig.json"), FileAttribute.ReadOnly)
            Do Until ExePluginPath = ""
                ExePlugCol.Add(Replace(ExePluginPath, ".runtimeconfig.json", ".exe"))
                ExePluginPath = Dir()
            Loop

            ' TifList is emptied before scanning. Callers that read it during a rebuild see a
            ' partial list, and plug-ins that fail below simply vanish from it.
            TifList.Clear()

            Try
                FindInterfacesCount()
            Catch ex As Exception
                WriteMon("Error", "Exception in FindInterfacesCount of FindInterfaces: " & ex.Message)
            End Try

            ' Check each EXE to see if it's of the interface Type (also  gets Names of Interfaces.
            For Each hspiExe In ExePlugCol
                Try
                    ' GoTo load_next jumps to the Next at the end of the loop, so these checks
                    ' skip the file without logging anything.
                    If hspiExe.ToLower = "velbevan.exe" Then GoTo load_next
                    If String.IsNullOrEmpty(hspiExe) Then GoTo load_next
                    ' File names containing "vshost" are skipped, so a debug hosting executable
                    ' next to a plug-in is not treated as a second copy.
                    If hspiExe.Contains("vshost") Then GoTo load_next
                    ' PlugName holds the file name, for example "HSPI_Foo.exe", and is later
                    ' stored as FileName. hspiExe is rewritten below into the class name.
                    PlugName = hspiExe
                    pi = New Classes.clsPlugInfo
                    CommPort = False
                    HSPIFound = False
                    ' Everything before the first "." becomes the namespace and "HSPI" the class.
                    ' For example "HSPI_Foo.exe" gives "HSPI_Foo.HSPI". Both file patterns
                    ' guarantee a ".", so the position is never 0.
                    loc = InStr(1, hspiExe, ".")
                    hspiExe = Mid(hspiExe, 1, loc - 1) & ".HSPI"

                    Try
                        PlugAccess = 0
                        pi.ProgID = hspiExe

                        Dim Plugin As New PluginAttributes

                        'this code is for new installs
                        'now checks to see if there is a local json file describing this plugin
                        'only works with new installs when plugins have been udpated to the new deployment version

                        Dim localFile As String = FixPath(gExePath & "\" & PlugName & ".json")
                        ' A descriptor beside the executable lets a plug-in be listed without
                        ' loading its assembly at all.
                        If System.IO.File.Exists(localFile) Then
                            Try
                                Dim p As UpdaterV2.clsUpdaterItem = GetSavedPluginConfig(PlugName)
                                If p IsNot Nothing Then
                                    ' Only config_version "3" descriptors are trusted. Any other
                                    ' version is deleted, so this and every later rebuild fall
                                    ' back to probing the assembly.
                                    If p.config_version = "3" Then

                                        ' Price "free" in any case gives access level 1 (no
                                        ' license check). Anything else gives 2, which
                                        ' FindInterfaces and CheckRegistrationStatus then check
                                        ' against the license.
                                        If p.Price.ToLower = "free" Then
                                            Plugin.accessLevel = 1
                                        Else
                                            Plugin.accessLevel = 2
                                        End If
                                        Plugin.filename = p.EXEFile
                                        Plugin.HSOwned = False
                                        Plugin.ID = p.ID
                                        Plugin.plugname = p.plugin_name
                                        Plugin.successful = True
                                        HSPIFound = True
                                    Else
                                        Try
                                            System.IO.File.Delete(localFile)
                                        Catch ex As Exception

                                        End Try
                                    End If
                                End If
                            Catch ex As Exception
                                WriteMon("Error", $"Error while deserializing object from plugin json file : {ex.Message}")
                            End Try
                        End If

                        ' Probing is needed only when the descriptor gave no ID. A legacy plug-in
                        ' without a descriptor always takes this path.
                        If Plugin.ID = "" Then
                            Try
                                Plugin.filename = PlugName
                                Plugin.classname = hspiExe

                                Plugin.Process()
                            Catch ex As Exception
                                WriteMon("Error", "Checking plugin " & PlugName & ":" & ex.Message)
                            End Try
                        End If


                        ' Failed probing skips the file without the "Cannot access" message,
                        ' because the jump bypasses the HSPIFound check. The reason was logged
                        ' during probing.
                        If Plugin.successful = False Then
                            Plugin = Nothing
                            GoTo load_next
                        End If

                        ' Make sure it has legal characters in its name.
                        If Not PluginUtil.clsPluginSetting.CheckName(Plugin.plugname) Then
                            ' Names failing CheckName are rejected here.
                            ' PluginUtil.clsPluginSetting.CheckName is the same test InitIOPlugins
                            ' applies before disabling.
                            WriteMon("Error", "Plug-In " & Plugin.plugname & " has characters in its name that cannot be used.")
                            Plugin = Nothing
                            GoTo load_next
                        End If

                        Try
                            CommPort = Plugin.comport
                        Catch ex As Exception
                            CommPort = False
                        End Try
                        Try
                            tempHSPI = Plugin.plugname
                        Catch ex As Exception
                            WriteMon("Error", "Accessing name property of .NET plugin: " & ex.Message)
                        End Try
                        Try
                            capabs = Convert.ToInt32(Plugin.capabilites)
                        Catch ex As Exception
                            WriteMon("Error", "Accessing capability property of .NET plugin: " & ex.Message)
                        End Try
                        Try
                            ' HSPIFound is set only once the access level has been read
                            ' successfully. That read, not the name, decides whether the plug-in
                            ' is listed.
                            PlugAccess = Convert.ToInt32(Plugin.accessLevel)
                            HSPIFound = True
                        Catch ex As Exception
                            WriteMon("Error", "Accessing registration property of .NET plugin: " & ex.Message)
                        End Try
                        Try
                            SupportsMI = Plugin.supportsMultipleInstances
                            SupportsMISingleEXE = Plugin.supportsMultipleInstancesSingleEXE
                        Catch ex As Exception

                        End Try

                        Try
                            HSOwned = Plugin.HSOwned
                        Catch ex As Exception

                        End Try
                        Try
                            id = Plugin.ID
                        Catch ex As Exception

                        End Try

                        Plugin = Nothing

                    Catch exx As Exception
                        errmsg = exx.Message
                    End Try

                    ' When HSPIFound is still False, the plug-in is not added to TifList. errmsg
                    ' holds the last exception text, which may come from an earlier file when this
                    ' one did not throw.
                    If Not HSPIFound Then
                        If Not bSilent Then WriteMon("Error", "Cannot access plug-in (may need to be re-installed): " & hspiExe & " -> " & errmsg)
                        GoTo load_next
                    End If


                    pi.Capabilities = capabs
                    pi.AccessLevel = PlugAccess
                    pi.HSCOMPort = CommPort
                    Try
                        ' Version text is read from the executable file itself. A failure leaves
                        ' PlugVersion at its default, which GetCLSPlugin then compares exactly.
                        pi.PlugVersion = GetVersionInfo(FixPath(gExePath & "\" & PlugName))
                    Catch
                    End Try
                    pi.SupportsMultipleInstances = SupportsMI
                    pi.SupportsMultipleInstancesSingleEXE = SupportsMISingleEXE
                    pi.HSOwned = HSOwned
                    pi.ID = id
                    ' Access levels 2 and 3 are checked against the license; level 1 is free and
                    ' keeps the default status text. For 2 and 3 the text starts as "Unlicensed",
                    ' so a throwing license lookup leaves it there.
                    If PlugAccess = 2 Or PlugAccess = 3 Then
                        pi.RegistrationStatus = "NotChecked"
                        PlugStatus = Enums.REGISTRATION_MODES.REG_UNREG
                        pi.RegistrationStatus = "Unlicensed"
                        Try
                            PlugStatus = clsRegister.GetRegistrationStatus(tempHSPI, False, False, HSOwned, id)
                        Catch
                        End Try
                        ' REG_READY_TO_LICENSE has no case here, so it keeps "Unlicensed" until
                        ' CheckRegistrationStatus later rewrites it as "Ready to License".
                        Select Case PlugStatus
                            Case Enums.REGISTRATION_MODES.REG_REGISTERED
                                pi.RegistrationStatus = "Licensed"
                            Case Enums.REGISTRATION_MODES.REG_TRIAL
                                pi.RegistrationStatus = "Trial"
                            Case Enums.REGISTRATION_MODES.REG_UNREG
                                pi.RegistrationStatus = "Unlicensed"
                        End Select
                    End If

                    pi.FileName = PlugName
                    pi.PluginName = tempHSPI

                    If Not bSilent Then WriteMon("Plug-In", "Found plug-in: " & tempHSPI & ", version: " & pi.PlugVersion)

                    Try
                        ' The base entry's key is the plug-in name plus ":". A second executable
                        ' reporting the same name makes Add throw, the first one found is kept,
                        ' and the duplicate is reported unless silent.
                        TifList.Add(pi.PluginName & ":", pi)
                    Catch
                        If Not bSilent Then WriteMon("Error", "Could not add " & tempHSPI & " to the plug-in list.  Is this a duplicate?  Check for two plug-ins with the same plug-in name.")

                    End Try

                    ' Each saved instance of this plug-in gets its own TifList entry. It copies
                    ' the base fields shown, and InstanceName is set from the setting.
                    Dim list As List(Of PluginUtil.clsPluginSetting) = PluginUtil.pluginSettingInstances.Load(pi.PluginName)

                    If list IsNot Nothing Then
                        For x As Integer = 0 To list.Count - 1
                            Dim plug = New Classes.clsPlugInfo
                            plug.Capabilities = pi.Capabilities
                            plug.FileName = pi.FileName
                            plug.HSCOMPort = pi.HSCOMPort
                            plug.PluginName = pi.PluginName
                            plug.PlugVersion = pi.PlugVersion
                            plug.ProgID = pi.ProgID
                            plug.AccessLevel = pi.AccessLevel
                            plug.RegistrationStatus = pi.RegistrationStatus
                            plug.SupportsMultipleInstances = pi.SupportsMultipleInstances
                            plug.SupportsMultipleInstancesSingleEXE = pi.SupportsMultipleInstancesSingleEXE
                            plug.InstanceName = list(x).instanceName

                            ' The instance key is "Name:Instance". A duplicate instance setting
                            ' makes this Add throw, which the outer handler logs as an error for
                            ' the whole executable.
                            TifList.Add(pi.PluginName & ":" & list(x).instanceName, plug)
                        Next
                    End If

                Catch ex As Exception
                    WriteMon("Error", "When checking plugin: " & hspiExe & "->" & ex.Message)
                End Try
' Jump target for skipped files. It sits just before Next so that a GoTo continues with the next
' executable.
load_next:
            Next

        End Sub

        ''' <summary>
        ''' Starts the plug-in process described by a TifList entry. A classic plug-in runs under
        ''' "mono" with the executable path as the first argument. A plug-in that has a
        ''' runtime-config file but no executable runs through its apphost, or through "dotnet" with
        ''' its dll. The instance and the host address are always passed as arguments.
        ''' </summary>
        Private Sub CreateIF(Name As String, InstanceName As String, iftype As Integer)
            ' communication interfaces to external 3rd party programs
            'This sub is used to create the 3rd party communication exe interface
            Dim pname As String = ""
            Dim fout As Object = Nothing
            Dim pi As Scheduler.Classes.clsPlugInfo = Nothing
            Dim exename As String = ""

            Try
                ' The entry for this exact name and instance must exist. FindInterfaces creates
                ' one per saved instance, so an instance that was never saved cannot be started.
                pi = TifList.Item(Name & ":" & InstanceName)
                If pi Is Nothing Then
                    WriteMon("Error", "Requested plug-in does not exist on this system: " & Name)
                    Exit Sub
                End If

                pname = pi.ProgID

                Dim tExe As String = ""
                ' The class name is turned back into the file name, for example "HSPI_Foo.HSPI"
                ' becomes "HSPI_Foo.exe".
                tExe = Replace(pname, ".HSPI", ".exe")
                exename = FixPath(gExePath & "\" & tExe)
                Dim p As New Process

                p.StartInfo.UseShellExecute = False
                ' With the PluginDebug setting on, the process gets a visible console window;
                ' otherwise it runs without one.
                If CBool(GetConfigSetting("HomeSeer", "Settings", "PluginDebug", "False")) Then
                    p.StartInfo.CreateNoWindow = False
                Else
                    p.StartInfo.CreateNoWindow = True
                End If

                p.StartInfo.WorkingDirectory = gExePath
                ' Under mono the program to run is the first argument, so the full path comes
                ' before any plug-in arguments.
                p.StartInfo.Arguments = exename

                If InstanceName <> "" Then
                    ' Double quotes are removed from the instance so it cannot break the quoted
                    ' argument. For example My"Room is passed as instance="MyRoom".
                    p.StartInfo.Arguments &= $" instance=""{InstanceName.Replace("""", "")}"""
                End If
                ' the plugin API listens on gHostIP only (PluginInit), so the plugin is told where it is
                p.StartInfo.Arguments &= " server=" & Global_Vars2.gHostIP

                p.StartInfo.FileName = "mono"
                ' a net10 plugin (no exe, a runtimeconfig beside its dll) runs through its apphost, else through dotnet
                Dim sNetApp As String = Left(exename, exename.Length - 4)
                If Not System.IO.File.Exists(exename) AndAlso System.IO.File.Exists(sNetApp & ".runtimeconfig.json") Then
                    p.StartInfo.FileName = If(System.IO.File.Exists(sNetApp), sNetApp, "dotnet")
                    ' Substring drops the leading executable path and keeps the instance and
                    ' server arguments. An apphost then gets only those; dotnet gets the dll path
                    ' first. For example: "/opt/x/HSPI_Foo.dll instance="K" server=…".
                    p.StartInfo.Arguments = If(System.IO.File.Exists(sNetApp), "", sNetApp & ".dll") & p.StartInfo.Arguments.Substring(exename.Length)
                End If

                ' The Process object is not kept. Later code finds the running executable by file
                ' name through IsEXERunning and KillUnmanagedProcess.
                p.Start()

            Catch Exc As Exception

                WriteMon("Error", "Starting plug-in exe process: " & Exc.Message)

            End Try

        End Sub

        ''' <summary>
        ''' Status by plug-in ID, checked in order. A pending plug-in gives INFO. A running holder
        ''' with a matching ID (any case) gives CRITICAL if disconnected, otherwise the plug-in's
        ''' own answer. With no holder, the TifList LastError gives CRITICAL, or else WARNING. The
        ''' FATAL default survives only when IOobjs is Nothing or an exception escapes.
        ''' </summary>
        Public Function InterfaceStatus(ByVal Id As String) As IPlugInAPI.strInterfaceStatus Implements IAppCallbackAPI.InterfaceStatus
            Dim _Status As New IPlugInAPI.strInterfaceStatus
            Dim pio As AbstractPluginHolder = Nothing

            _Status.intStatus = IPlugInAPI.enumInterfaceStatus.FATAL
            _Status.sStatus = "ERROR retrieving Interface Status"

            ' Pending is checked first, so a plug-in that is launched but not yet initialized
            ' reports pending instead of "not loaded".
            If PluginUtil.IOobjsPendingGet(Id) IsNot Nothing Then
                _Status.intStatus = IPlugInAPI.enumInterfaceStatus.INFO
                _Status.sStatus = "Plugin start is pending"
                Return _Status
            End If

            Try
                Dim CommunicationDevice As Integer
                If PluginUtil.IOobjs Is Nothing Then Return _Status

                For CommunicationDevice = 0 To PluginUtil.IOobjs.Count - 1
                    pio = PluginUtil.IOobjs.Values(CommunicationDevice)
                    If pio Is Nothing Then Continue For

                    Dim pid As String = pio.PluginId
                    If pid.ToLower = Id.ToLower Then
                        Try
                            fDEBUG_PI_CALLS("Calling InterfaceStatus: " & pio.Name)
                            If pio.HasNoInterface Then
                                _Status.intStatus = IPlugInAPI.enumInterfaceStatus.CRITICAL
                                _Status.sStatus = "Plugin has disconnected."
                                Return _Status
                            End If
                            Return pio.InterfaceStatus
                        Catch exx As Exception

                            _Status.intStatus = IPlugInAPI.enumInterfaceStatus.CRITICAL
                            _Status.sStatus = "Failed to get InterfaceStatus: " & exx.Message
                            Return _Status
                        End Try
                    End If

                Next

                ' The fallback uses the TifList entry with this exact ID. LastError is set by
                ' InitIOPlugins or by a failed initialization in CheckInterfaces.
                Dim plug As Classes.clsPlugInfo = GetCLSPlugin(Id)
                If plug IsNot Nothing AndAlso plug.LastError <> "" Then
                    _Status.intStatus = IPlugInAPI.enumInterfaceStatus.CRITICAL
                    _Status.sStatus = plug.LastError
                Else
                    _Status.intStatus = IPlugInAPI.enumInterfaceStatus.WARNING
                    _Status.sStatus = "Failed getting status - plugin is not loaded, the list may need to be refreshed."
                End If

                Return _Status

            Catch exx As Exception

                _Status.intStatus = IPlugInAPI.enumInterfaceStatus.FATAL
                _Status.sStatus = "Exception trying to get the InterfaceStatus from " & pio.Name & ": " & exx.Message
                Return _Status
            End Try
        End Function

        ''' <summary>
        ''' Same order as the ID overload, but matching plug-in name and instance without regard to
        ''' case. It has no LastError fallback, so every plug-in that is neither pending nor running
        ''' gets the WARNING text.
        ''' </summary>
        Public Function InterfaceStatus(ByVal Name As String, ByVal InstanceName As String) As IPlugInAPI.strInterfaceStatus Implements IAppCallbackAPI.InterfaceStatus
            Dim _Status As New IPlugInAPI.strInterfaceStatus
            Dim pio As AbstractPluginHolder

            _Status.intStatus = IPlugInAPI.enumInterfaceStatus.FATAL
            _Status.sStatus = "ERROR retrieving Interface Status"

            If PluginUtil.IOobjsPendingGet(Name, InstanceName) IsNot Nothing Then
                _Status.intStatus = IPlugInAPI.enumInterfaceStatus.INFO
                _Status.sStatus = "Plugin start is pending"
                Return _Status
            End If

            Try
                Dim CommunicationDevice As Integer
                If PluginUtil.IOobjs Is Nothing Then Return _Status

                For CommunicationDevice = 0 To PluginUtil.IOobjs.Count - 1
                    pio = PluginUtil.IOobjs.Values(CommunicationDevice)
                    If pio Is Nothing Then Continue For

                    Dim pn As String = pio.PluginName
                    Dim insn As String = pio.InstanceName
                    If pn.ToLower = Name.ToLower And insn.ToLower = InstanceName.ToLower Then
                        Try
                            fDEBUG_PI_CALLS("Calling InterfaceStatus: " & Name)
                            If pio.HasNoInterface Then
                                _Status.intStatus = IPlugInAPI.enumInterfaceStatus.CRITICAL
                                _Status.sStatus = "Plugin has disconnected."
                                Return _Status
                            End If
                            Return pio.InterfaceStatus
                        Catch exx As Exception

                            _Status.intStatus = IPlugInAPI.enumInterfaceStatus.CRITICAL
                            _Status.sStatus = "Failed to get InterfaceStatus from " & Name & ": " & exx.Message
                            Return _Status
                        End Try
                    End If

                Next

                _Status.intStatus = IPlugInAPI.enumInterfaceStatus.WARNING
                _Status.sStatus = "Failed getting InterfaceStatus from " & Name & " - the interface was not found in the list of active interfaces, the list may need to be refreshed."
                Return _Status

            Catch exx As Exception

                _Status.intStatus = IPlugInAPI.enumInterfaceStatus.FATAL
                _Status.sStatus = "Exception trying to get the InterfaceStatus from " & Name & ": " & exx.Message
                Return _Status

            End Try

        End Function

        ''' <summary>
        ''' The thread running CheckInterfacesTH. ForceCheck is set by both AddExePlugin overloads
        ''' so a newly connected plug-in is initialized on the next 200 ms tick instead of waiting
        ''' up to 30 s.
        ''' </summary>
        Dim CheckInterfacesThread As System.Threading.Thread
        Dim ForceCheck As Boolean

        ''' <summary>
        ''' Each call starts another monitor thread. Exceptions while creating or starting it are
        ''' swallowed, and the plug-ins are then not monitored.
        ''' </summary>
        Public Sub StartCheckTimer()
            Try
                CheckInterfacesThread = New System.Threading.Thread(AddressOf Me.CheckInterfacesTH)
                CheckInterfacesThread.Name = "Check Interfaces"
                CheckInterfacesThread.Start()
            Catch ex As Exception

            End Try
        End Sub
        ''' <summary>
        ''' Polls every 200 ms and runs CheckInterfaces when 30 s have passed or a check was forced.
        ''' The stopwatch restarts before the run, so runs are spaced by start time unless one takes
        ''' longer than the interval. The thread ends when shutdown begins, and also silently on any
        ''' exception.
        ''' </summary>
        Private Sub CheckInterfacesTH()
            Dim sw As New Stopwatch()

            Try

                sw.Start()
                While True

                    If gInShutDown = True Then Exit Sub
                    If sw.ElapsedMilliseconds >= PLUGIN_CHECK_INTERVAL Or ForceCheck Then
                        sw.Restart()
                        ' Cleared before the run, so a plug-in connecting during the run sets it
                        ' again and gets its own run on the next tick.
                        ForceCheck = False
                        CheckInterfaces()
                    End If
                    Threading.Thread.Sleep(200)
                End While

            Catch ex As Exception

            End Try
        End Sub

        ''' <summary>
        ''' Guarded by the lock so that only one CheckInterfaces runs at a time, whether called from
        ''' the monitor thread or by a plug-in through the callback interface. A second caller
        ''' returns at once. Both exits below reset it.
        ''' </summary>
        Private CheckInterfacesBusy As Boolean
        Private ReadOnly CheckInterfacesLock As New Object

        ''' <summary>
        ''' Two passes. First, each pending holder whose plug-in has connected is initialized and
        ''' moved into IOobjs, or torn down on failure. Second, unless startup is in progress,
        ''' running holders that lost their interface are restarted when enabled.
        ''' </summary>
        Public Sub CheckInterfaces() Implements IAppCallbackAPI.CheckInterfaces
            Dim pio As AbstractPluginHolder
            Dim s As String = ""
            Dim count, e As Integer
            Dim pname As String = ""
            Dim sw As New Stopwatch()
            If gInShutDown = True Then
                fDEBUG_PI_CALLS("Plugin CheckInterfaces Cancelled")
                Exit Sub
            End If
            SyncLock CheckInterfacesLock
                If CheckInterfacesBusy Then Exit Sub
                CheckInterfacesBusy = True
            End SyncLock

            If PluginUtil.IOobjsPending IsNot Nothing Then
                ' The count is fixed here. Holders added by AddExePlugin during the loop wait for
                ' the next run, and cleared slots stay in place so positions do not shift.
                e = PluginUtil.IOobjsPending.Count
                For count = 0 To e - 1
                    Try
                        pio = PluginUtil.IOobjsPending.Item(count)
                    Catch ex As Exception
                        pio = Nothing
                    End Try

                    If pio IsNot Nothing Then
                        ' A holder still waiting for its process to connect, or marked as shutting
                        ' down by InitIOPlugins, is left pending untouched.
                        If pio.IsWaitingToConnect = True Or pio.IsShuttingDown Then Continue For
                        Try
                            sw.Restart()
                            WriteMon("Starting Plug-In", "Initializing plugin " & pio.PluginName & " ...")
                            ' The plug-in's own initialization, with the port chosen at launch. An
                            ' empty string means success and anything else is the error text.
                            s = pio.InitIO(pio.sPortNumber)
                            If s = "" Then
                                ' The slot is cleared before the holder moves, so a later run
                                ' cannot initialize it twice, and InitIO's wait sees the pending
                                ' count drop.
                                PluginUtil.IOobjsPending.Item(count) = Nothing

                                sw.Stop()
                                WriteMon("Starting Plug-In", "Plugin " & pio.PluginName & " started successfully in " & sw.ElapsedMilliseconds.ToString() & " milliseconds")
                                ' A holder that does not support instances is always stored under
                                ' "Name:". That matches the base TifList key and the key that
                                ' later lookups build.
                                If pio.SupportsMultipleInstances() = False And pio.InstanceName <> "" Then pio.InstanceName = "" ' paranoid
                                ' Any stale holder under the same key is dropped first, since
                                ' adding a duplicate key would throw and leave the new holder
                                ' unregistered.
                                If PluginUtil.IOobjs.ContainsKey(pio.PluginName & ":" & pio.InstanceName) Then PluginUtil.IOobjs.Remove(pio.PluginName & ":" & pio.InstanceName)
                                Dim p As Object = pio.AccessLevel
                                ' Access level 2 plug-ins are checked against the license again
                                ' after connecting. An unlicensed one is shut down and never added
                                ' to IOobjs.
                                If pio.AccessLevel = 2 Then
                                    Dim r As REGISTRATION_MODES = clsRegister.GetRegistrationStatus(pio.Name, False, False, False, pio.PluginId)
                                    If r = REGISTRATION_MODES.REG_UNREG Then
                                        WriteMon("Error", "Plugin " & pio.Name & " is not licensed so cannot load")
                                        pio.ShutdownIO()
                                        Continue For
                                    End If
                                End If

                                ' From here the holder is live: polls, events, status calls and
                                ' the health check below all find it by "Name:Instance".
                                PluginUtil.IOobjs.Add(pio.PluginName & ":" & pio.InstanceName, pio)

                                ' Modern plug-ins that report settings get a "Settings" link whose
                                ' target is the plug-in ID. The link is marked as a settings page
                                ' of the page kind that GenJUIPage renders.
                                If TypeOf pio Is ModernPluginHolder And Not pio.HasNoInterface Then
                                    Dim piObj = DirectCast(pio.GetInterface, HomeSeer.PluginSdk.IPlugin)
                                    If piObj.HasSettings Then
                                        Dim desc As New HomeSeerAPI.WebPageDesc()
                                        desc.link = pio.PluginId
                                        desc.linktext = "Settings"
                                        desc.plugInName = pio.Name
                                        desc.PluginID = pio.PluginId
                                        desc.IsJUI = True
                                        desc.JUIPageType = WebPageDesc.eJUIPageType.Settings
                                        gWebServer.RegisterLinkEx(desc)
                                    End If
                                End If

                                ' Newly loaded plug-ins can own devices used in events, so the
                                ' device-in-events cache is flagged to be rebuilt.
                                Global_UtilsHS4.functions.DeviceInEventsCacheNeedsRebuild = True

                            Else
                                ' On failure the slot is cleared, so the plug-in is not retried
                                ' every run. The holder never enters IOobjs, so it stays down
                                ' until InitIOPlugins or InitSingleIOPlugin launches it again.
                                PluginUtil.IOobjsPending.Item(count) = Nothing
                                sw.Stop()
                                WriteMon("Error", "Initializing plug-in(1): " & pio.PluginName & " Instance:" & pio.InstanceName & ":" & s & " Time to load: " & sw.ElapsedMilliseconds.ToString() & " milliseconds")

                                Try
                                    pio.ShutdownIO()
                                Catch ex As Exception

                                End Try

                                ' Defend against the EXE not timing out because it took so long to init ..
                                Threading.Thread.Sleep(3000)

                                ' The error text is kept as LastError for InterfaceStatus(Id). The
                                ' executable is killed if it is still running after the shutdown
                                ' call and the 3 s pause.
                                Dim plugInfo As Scheduler.Classes.clsPlugInfo = Nothing
                                plugInfo = TifList.Item(pio.PluginName & ":" & pio.InstanceName)
                                If plugInfo IsNot Nothing Then
                                    plugInfo.LastError = s
                                    If plugInfo.FileName <> "" Then
                                        If IsEXERunning(plugInfo.FileName) Then
                                            KillUnmanagedProcess(plugInfo.FileName)
                                        End If
                                    End If
                                End If

                                gNotificationManager.AddNotification(HomeSeerUtil.NotificationManager.NotificationCategory.PluginErrors, "Plugin Load Error", "The plugin " & pio.PluginName & " failed to load, see log for more information.", True)
                            End If

                        Catch exx As Exception
                            WriteMon("Error", "Initializing plug-in(2): " & pio.PluginName & " Instance:" & pio.InstanceName & ":" & exx.Message & "STACK:" & exx.StackTrace)
                            Try
                                ' Clearing the slot here also keeps InitIO's wait for an empty
                                ' pending list from running into its full timeout on a holder that
                                ' will never finish.
                                PluginUtil.IOobjsPending.Item(count) = Nothing 'we are ginning if this fails, it WILL hang
                            Catch
                            End Try

                            gNotificationManager.AddNotification(HomeSeerUtil.NotificationManager.NotificationCategory.PluginErrors, "Plugin Load Error", "The plugin " & pio.PluginName & " failed to load, see log for more information. More information: " & exx.Message, True)
                        End Try
                    End If
                Next
            End If

            ' During InitIOPlugins the health pass is skipped; the busy flag must be reset on this
            ' early exit.
            If InitializingPlugins Then
                CheckInterfacesBusy = False
                Exit Sub
            End If

            If PluginUtil.IOobjs IsNot Nothing Then
                For count = 0 To PluginUtil.IOobjs.Count - 1
                    Try
                        pio = PluginUtil.IOobjs.Values(count)
                    Catch ex As Exception
                        pio = Nothing
                    End Try

                    If pio IsNot Nothing Then
                        Dim hv As Boolean = False
                        Try
                            ' A holder counts as down when it has no interface, or when reading
                            ' its name throws.
                            If pio.HasNoInterface Then Throw New Exception("No interface")
                            pname = pio.Name
                        Catch
                            hv = True
                        End Try

                        If hv Then
                            ' Only plug-ins still set to load are restarted. Others, such as
                            ' remote plug-ins that connected on their own, get a warning and are
                            ' left as they are.
                            If PluginUtil.pluginSetting.PluginSetToLoad(pio.PluginName, pio.InstanceName) Then

                                Dim plugInfo As Scheduler.Classes.clsPlugInfo = Nothing
                                plugInfo = TifList.Item(pio.PluginName & ":" & pio.InstanceName)
                                If plugInfo IsNot Nothing Then
                                    ' A restart happens when the executable is gone, or always for
                                    ' an instance. The old holder is removed first so InitIO does
                                    ' not see it as running, then InitIO queues a fresh pending
                                    ' holder with the same port.
                                    If Not IsEXERunning(plugInfo.FileName) Or pio.InstanceName <> "" Then
                                        PluginUtil.IOobjs.Remove(pio.PluginName & ":" & pio.InstanceName)
                                        WriteMon("Warning", "I/O interface " & pio.PluginName & " is down, executable is not running, restarting ...")
                                        s = InitIO(pio.sPortNumber, pio.PluginName, pio.InstanceName, False, plugInfo.ID)
                                        If s <> "" Then WriteMon("Error", "Initializing interface " & pio.PluginName & " Instance:" & pio.InstanceName & ":" & s)
                                    Else
                                        ' The executable is alive but the interface is gone, so
                                        ' the plug-in gets until the next run to recover before
                                        ' anything else happens.
                                        WriteMon("Warning", "Plugin " & pio.PluginName & " is not responding but it is still running, not restarting yet.")

                                    End If
                                End If
                            Else
                                WriteMon("Warning", "Cannot access remote plugin " & pio.PluginName)
                                Continue For
                            End If
                        End If
                    End If
                Next
            End If

            CheckInterfacesBusy = False
            fDEBUG_TRACE("Exit Plugin CheckInterfaces")
        End Sub

        ''' <summary>
        ''' Returns the holder with this plug-in ID, compared without regard to case. Running
        ''' holders are searched before pending ones, so GenJUIPage reaches a live plug-in whenever
        ''' one exists.
        ''' </summary>
        Function GetV2PluginByID(id As String) As ModernPluginHolder
            For i = 0 To PluginUtil.IOobjs.Count - 1
                Dim holder = PluginUtil.IOobjs.Values(i)
                If holder IsNot Nothing Then
                    If holder.PluginId.ToLower() = id.ToLower() Then
                        Return CType(holder, ModernPluginHolder)
                    End If
                End If
            Next

            Try
                For i = 0 To PluginUtil.IOobjsPending.Count - 1
                    Dim hp = PluginUtil.IOobjsPending.Item(i)
                    If hp IsNot Nothing Then
                        If hp.PluginId.ToLower() = id.ToLower Then Return CType(hp, ModernPluginHolder)
                    End If
                Next
            Catch exx As Exception
                Return Nothing
            End Try

            Return Nothing
        End Function


        ''' <summary>
        ''' Accepts "Name" or "Name:Instance". A bare name gets ":" appended, so "Foo" looks up name
        ''' "Foo" with instance "" and "Foo:Kitchen" looks up instance "Kitchen". Text after a
        ''' second colon is ignored, and both parts are matched without regard to case.
        ''' </summary>
        Public Function GetPluginHolder(ByVal PluginName As String) As AbstractPluginHolder
            Dim i As Integer
            Dim hp As AbstractPluginHolder

            If PluginName.Contains(":") = False Then PluginName = PluginName & ":"
            Dim pp() As String = PluginName.Split(":"c)

            For i = 0 To PluginUtil.IOobjs.Count - 1
                hp = PluginUtil.IOobjs.Values(i)
                If hp Is Nothing Then Continue For
                If (hp.PluginName.ToLower = pp(0).ToLower) And (hp.InstanceName.ToLower = pp(1).ToLower) Then
                    Return hp
                End If
            Next

            Return Nothing
        End Function

        ''' <summary>
        ''' Builds the page for a modern plug-in's JUI link; only the Settings page kind is handled,
        ''' and any other kind returns "". The plug-in's settings JSON is turned into HTML and
        ''' handed to the plugwrapper template. The result is rendered through the registered
        ''' "default" page.
        ''' </summary>
        Friend Function GenJUIPage(ByRef wpd As HomeSeerAPI.WebPageDesc, ByRef state As StateObject, lnk As String) As String
            Try
                Dim pio As ModernPluginHolder = GetV2PluginByID(wpd.PluginID)
                Dim piObj = If(pio IsNot Nothing, DirectCast(pio.GetInterface, HomeSeer.PluginSdk.IPlugin), Nothing)
                If piObj IsNot Nothing Then


                    Select Case DirectCast(wpd.JUIPageType, HomeSeer.Jui.Types.EPageType)
                        Case HomeSeer.Jui.Types.EPageType.Settings

                            Dim rets As String = ""
                            Dim link As String
                            Dim user As String = state.UserName
                            Dim user_group_admin As Integer = 1 ' we always need to check admin rights before a plug-in that runs a page.
                            Dim user_group_other As Integer = 8
                            ' When either CheckUserAccess call returns True, the error template
                            ' with "Access Denied" is chosen and the plug-in is not asked for its
                            ' settings. The page is still rendered below with that template.
                            If SyvoNia.Global_Utils.CheckUserAccess(user_group_admin, user) Or SyvoNia.Global_Utils.CheckUserAccess(user_group_other, user) Then
                                state.htmlpage = "error.html"
                                Global_UtilsHS4.functions.error_page_message = "Access Denied"
                            Else
                                ' The parsed settings are cached on the holder, so later handling
                                ' for this plug-in can use the collection without asking it again.
                                Dim settingsStr As String = piObj.GetJuiSettingsPages()
                                Dim coll = HomeSeer.Jui.Views.SettingsCollection.FromJsonString(settingsStr)
                                pio.SettingsCollectionCache = coll

                                ' In plug-in debug mode, every view ID is checked and a warning is
                                ' logged for each one with characters that are not allowed.
                                ' Rendering continues either way.
                                If SyvoNia.Global_Vars2.PluginDebug Then
                                    For Each page In coll
                                        For Each view In page.Views
                                            If view.IdContainsNonAllowedCharacters Then
                                                WriteMon(ELogType.Warning, "HomeSeer", $"JUI View ID {view.Id} contains non-allowed characters. This may cause undesired behavior.")
                                            End If
                                        Next
                                    Next
                                End If


                                ' The HTML and plug-in ID are placed in shared fields that the
                                ' plugwrapper.html template reads while the page below is built.
                                rets = coll.ToHtml
                                Global_UtilsHS4.functions.plugin_html = rets
                                Global_UtilsHS4.functions.plugwrapper_pluginid = wpd.PluginID
                                state.htmlpage = "plugwrapper.html"
                            End If



                            Dim pglk = Scheduler.PageBuilderAndMenu.clsPageBuilder.findRegisteredPage("default")
                            pglk.PageUserName = state.UserName
                            state.Link = wpd.link

                            link = lnk
                            ' Only the query part, including "?", is passed on. For example
                            ' "abc?tab=2" gives "?tab=2". A link without "?" is passed whole.
                            If link.Contains("?") Then
                                link = link.Substring(link.IndexOf("?"))
                            End If
                            rets = pglk.GetPage(state, link)


                            Return rets

                    End Select

                End If
            Catch ex As Exception
                WriteMon("Error", "Getting plugin GenPage: " & ex.Message)
                Return "Error finding plugin in GenPage: " & ex.Message
            End Try
            Return ""
        End Function

        ''' <summary>
        ''' Legacy page request, always for the base instance. A missing plug-in makes the interface
        ''' access throw, and the caller gets the error text instead of a page.
        ''' </summary>
        Friend Function GenPage(ByVal PlugInName As String, ByVal link As String) As String
            Dim pio As AbstractPluginHolder = Nothing
            Try

                pio = PluginUtil.GetPlugin(PlugInName, "")
                Dim p = CType(pio.GetInterface, HomeSeerAPI.IAllRemoteAPI)
                Dim nm = p.Name

                Return p.GenPage(link)
            Catch ex As Exception
                WriteMon("Error", "Getting plugin GenPage: " & ex.Message)
                Return "Error finding plugin in GenPage: " & ex.Message
            End Try
        End Function

        ''' <summary>
        ''' Sends posted form data to a legacy plug-in's base instance and returns its reply. It
        ''' returns Nothing when no holder exists, and error text when the call throws.
        ''' </summary>
        Friend Function PagePut(ByVal PlugInName As String, ByVal data As String) As String
            Dim pio As AbstractPluginHolder = Nothing

            Try

                pio = PluginUtil.GetPlugin(PlugInName, "")
                If pio IsNot Nothing Then
                    Dim p = CType(pio.GetInterface, HomeSeerAPI.IAllRemoteAPI)
                    Return p.PagePut(data)
                End If
            Catch ex As Exception
                WriteMon("Error", "Getting plugin in PagePut: " & ex.Message)
                Return "Error finding plugin in PagePut: " & ex.Message
            End Try
            Return Nothing
        End Function

        ''' <summary>
        ''' Queues and launches a plug-in unless one with this name and instance is already running.
        ''' A blank ID makes a legacy holder, otherwise a modern one. The holder enters the pending
        ''' list marked as waiting and the process is started. With background start off, the call
        ''' then waits up to 15 s for the pending list to empty. Every path shown returns "".
        ''' </summary>
        Friend Function InitIO(ByVal port As String, ByVal Name As String, ByVal InstanceName As String, ByVal IgnoreIfInited As Boolean, ByVal ID As String) As String
            Dim pname As String = ""
            Dim hp As AbstractPluginHolder = Nothing
            Dim Found As Boolean
            Dim hpi As AbstractPluginHolder = Nothing

            Found = False
            For i As Integer = 0 To PluginUtil.IOobjs.Count - 1
                Try
                    hp = PluginUtil.IOobjs.Values(i)
                Catch
                    hp = Nothing
                End Try
                If Not hp Is Nothing Then
                    Try
                        If hp.Name() = Name And hp.InstanceName = InstanceName Then
                            Found = True
                            Exit For
                        End If
                    Catch
                    End Try

                End If
            Next

            If Found = False Then
                Try
                    Dim newiotmp As AbstractPluginHolder

                    If String.IsNullOrWhiteSpace(ID) Then
                        newiotmp = New PluginHolder
                    Else
                        If SyvoNia.Global_Vars2.PluginDebug Then
                            ' In debug mode, an ID containing anything other than letters, digits,
                            ' "-" or "." is reported, for example "my plugin" with a space. It is
                            ' still used.
                            If Not Regex.IsMatch(ID, "^[a-zA-Z0-9\-\.]+$") Then
                                WriteMon(ELogType.Warning, "HomeSeer", $"Plugin Id ({ID}) should not contain any special characters or spaces.")
                            End If
                        End If
                        newiotmp = New ModernPluginHolder()
                    End If

                    newiotmp.PluginName = Name
                    newiotmp.InstanceName = InstanceName
                    newiotmp.sPortNumber = port
                    ' The waiting flag keeps CheckInterfaces from initializing the holder until
                    ' AddExePlugin records the connected client and clears it.
                    newiotmp.IsWaitingToConnect = True
                    newiotmp.PluginId = ID
                    PluginUtil.IOobjsPending.Add(newiotmp)

                    ' The holder must be queued before the process starts. A fast plug-in can
                    ' connect right away, and AddExePlugin looks for the pending holder to attach
                    ' to.
                    CreateIF(Name, InstanceName, 4)

                Catch ex As Exception 'user shouldn't see this
                    WriteMon("Error", "Error launching plugin: " & ex.Message)
                    Return ""
                End Try

                Try
                    If gStartPluginsInBackground Then
                        Console.WriteLine("Queuing plugin " & Name & " to load...")
                    Else
                        Dim sw As New Stopwatch
                        sw.Start()
                        Do
                            System.Threading.Thread.Sleep(100)
                        Loop While (IOobjsPendingCount() > 0 And sw.ElapsedMilliseconds < 15000)
                        WriteMon("Starting Plug-In", Name & " loaded in " & sw.ElapsedMilliseconds.ToString() & " milliseconds")

                    End If
                Catch ex As Exception
                    WriteMon("Error", "In InitIO starting plugin: " & ex.Message)
                End Try

            Else
                ' IgnoreIfInited only matters when the plug-in is already running. Both it and the
                ' fall-through return "", so callers cannot tell the two apart.
                If IgnoreIfInited Then Return ""
            End If


            Return ""
        End Function

        ''' <summary>
        ''' Called when a modern plug-in connects. It checks the license: access level 1 always
        ''' passes, and level 3 passes even when unlicensed. It then attaches the interface and
        ''' client to the pending holder, or creates one, clears the waiting flag and forces a check
        ''' so CheckInterfaces initializes it. An unlicensed plug-in is disconnected.
        ''' </summary>
        Public Sub AddExePlugin(pluginId As String, ByRef piobj As HomeSeer.PluginSdk.IPlugin, ByRef client As HSCF.Communication.ScsServices.Service.IScsServiceClient, ipaddress As String)
            Dim newio As ModernPluginHolder = Nothing
            Dim DoAdd As Boolean
            Dim errstr As String = ""
            Try
                Dim al As Integer = piobj.AccessLevel
                ' A holder queued by InitIO is found by plug-in ID. Nothing means the process was
                ' started some other way.
                newio = PluginUtil.IOobjsPendingGet(pluginId)
                Dim PlugStatus As Enums.REGISTRATION_MODES
                If al = 1 Then
                    PlugStatus = Enums.REGISTRATION_MODES.REG_REGISTERED
                Else
                    PlugStatus = CheckRegistrationStatus(piobj.Name.Trim)
                End If

                If PlugStatus = Enums.REGISTRATION_MODES.REG_REGISTERED Or
                    PlugStatus = Enums.REGISTRATION_MODES.REG_TRIAL Or
                    PlugStatus = Enums.REGISTRATION_MODES.REG_READY_TO_LICENSE Or al = 3 Then
                    ' proceed
                Else
                    WriteMon("Error", "Cannot load plugin " & piobj.Name & ", no license or trial expired")
                    client.Disconnect()
                    Exit Sub
                End If

                If newio Is Nothing Then
                    If PluginUtil.pluginSetting.PluginSetToLoad(piobj.Name) Then
                        newio = New ModernPluginHolder
                        DoAdd = True
                    Else

                        newio = New ModernPluginHolder
                        newio.IsRemotePlugin = True

                        Dim port As String = GetConfigSetting("HomeSeer", "Settings", "COMPort_" & piobj.Name, "COM1")
                        newio.sPortNumber = port
                        If ipaddress.Contains(":") Then
                            newio.ipaddress = ipaddress.Substring(0, ipaddress.IndexOf(":"))
                        Else
                            newio.ipaddress = ipaddress
                        End If

                        newio.PluginInterface = piobj
                        DoAdd = True
                    End If
                End If

                ' Modern plug-ins always use an empty instance, so they are keyed "Name:" in
                ' IOobjs.
                newio.PluginId = pluginId
                newio.PluginName = piobj.Name
                newio.InstanceName = ""
                newio.PluginInterface = piobj
                newio.client = client
                newio.IsWaitingToConnect = False
                ' A new holder is appended. An existing one has its pending slot found by name
                ' with an empty instance and overwritten, and if no slot matches, it stays as it
                ' was.
                If DoAdd Then
                    PluginUtil.IOobjsPending.Add(newio)
                Else
                    Dim i As Integer = IOobjsPendingGetIndex(piobj.Name, "")
                    If i >= 0 Then PluginUtil.IOobjsPending.Item(i) = newio
                End If

                ' Wakes the monitor thread so initialization follows within about 200 ms.
                ForceCheck = True
            Catch ex As Exception
                WriteMon("Error", "Starting plugin: " & ex.Message)
            End Try
        End Sub

        ''' <summary>
        ''' Legacy counterpart of AddExePlugin. It matches the pending holder by name and instance,
        ''' keeps the remote API object in obj_ref, and always sets an empty plug-in ID. The port
        ''' key for remote plug-ins includes the instance, for example "COMPort_Foo:Kitchen".
        ''' </summary>
        Public Sub AddExePlugin(piname As String, InstanceName As String, ByRef piobj As HomeSeerAPI.IAllRemoteAPI, ByRef client As HSCF.Communication.ScsServices.Service.IScsServiceClient, ipaddress As String)
            Dim newio As PluginHolder = Nothing
            Dim DoAdd As Boolean
            Dim errstr As String = ""
            Try
                Dim al As Integer = piobj.AccessLevel
                newio = PluginUtil.IOobjsPendingGet(piname, InstanceName)
                Dim PlugStatus As Enums.REGISTRATION_MODES
                If al = 1 Then
                    PlugStatus = Enums.REGISTRATION_MODES.REG_REGISTERED
                Else
                    PlugStatus = CheckRegistrationStatus(piname.Trim)
                End If

                If PlugStatus = Enums.REGISTRATION_MODES.REG_REGISTERED Or
                    PlugStatus = Enums.REGISTRATION_MODES.REG_TRIAL Or
                    PlugStatus = Enums.REGISTRATION_MODES.REG_READY_TO_LICENSE Or al = 3 Then
                    ' proceed
                Else
                    WriteMon("Error", "Cannot load plugin " & piname & ", no license or trial expired")
                    client.Disconnect()
                    Exit Sub
                End If

                If newio Is Nothing Then
                    If PluginUtil.pluginSetting.PluginSetToLoad(piname, InstanceName) Then
                        newio = New PluginHolder
                        DoAdd = True

                    Else
                        newio = New PluginHolder
                        newio.IsRemotePlugin = True

                        Dim port As String = GetConfigSetting("HomeSeer", "Settings", "COMPort_" & piname & ":" & InstanceName, "COM1")

                        newio.sPortNumber = port
                        If ipaddress.Contains(":") Then
                            newio.ipaddress = ipaddress.Substring(0, ipaddress.IndexOf(":"))
                        Else
                            newio.ipaddress = ipaddress
                        End If

                        DoAdd = True
                    End If
                End If


                newio.PluginId = ""
                newio.PluginName = piname
                newio.InstanceName = InstanceName
                newio.obj_ref = piobj
                newio.client = client
                newio.IsWaitingToConnect = False
                If DoAdd Then
                    PluginUtil.IOobjsPending.Add(newio)
                Else
                    Dim i As Integer = IOobjsPendingGetIndex(piname, InstanceName)
                    If i >= 0 Then PluginUtil.IOobjsPending.Item(i) = newio
                End If

                ForceCheck = True

            Catch ex As Exception
                WriteMon("Error", "Starting plugin: " & ex.Message)

            End Try
        End Sub

        ''' <summary>
        ''' Shuts down all running plug-ins in parallel, one thread per holder running ShutDownPITH.
        ''' It then waits for the threads against a single 10 s deadline shared by all of them.
        ''' Threads still running at the deadline are left to finish on their own.
        ''' </summary>
        Friend Sub ShutdownIO()

            If PluginUtil.IOobjs Is Nothing Then Exit Sub
            Dim pio As AbstractPluginHolder

            WriteMon("Shutdown", "Shutting down all plug-ins.")
            Dim shutdownThreads As List(Of Threading.Thread) = New List(Of Threading.Thread)()

            For count = 0 To PluginUtil.IOobjs.Count - 1
                pio = PluginUtil.IOobjs.Values(count)
                If pio Is Nothing Then Continue For
                WriteMon("Shutdown", "Shutting down plug-in: " & pio.PluginName)

                Try

                    Dim pioTask As Threading.Thread = New Threading.Thread(AddressOf ShutDownPITH)
                    pioTask.Start(pio)
                    shutdownThreads.Add(pioTask)
                Catch ex As Exception

                End Try

            Next

            ' The budget is shared. If the first thread takes 7 s, the remaining joins get 3 s in
            ' total, and once it is used up the rest are not waited for.
            Dim timeout As TimeSpan = TimeSpan.FromMilliseconds(10000)
            ' UtcNow keeps the deadline free of time-zone and daylight-saving shifts during the
            ' wait.
            Dim TimeLimit = DateTime.UtcNow + timeout

            For Each t As Threading.Thread In shutdownThreads
                timeout = TimeLimit - DateTime.UtcNow
                If (timeout <= TimeSpan.Zero) Then
                    Exit For
                End If
                t.Join(timeout)
            Next

            WriteMon(ELogType.Info, "HomeSeer", "Finished shutting down all plug-ins.")

        End Sub

        ''' <summary>
        ''' Run after shutdown. It kills the executable of any single-instance plug-in that is still
        ''' running, giving KillUnmanagedProcess the value 3000. A missing TifList entry throws
        ''' inside the Try and that holder is skipped.
        ''' </summary>
        Friend Sub CheckPluginsEXETerminated()
            If PluginUtil.IOobjs Is Nothing Then Exit Sub

            WriteMon("Shutdown", "Shutting down all plug-ins.")
            For count = 0 To PluginUtil.IOobjs.Count - 1
                Dim pio = PluginUtil.IOobjs.Values(count)
                If pio Is Nothing Then Continue For
                WriteMon("Shutdown", "Checking plug-in EXE: " & pio.PluginName)
                Try
                    Dim plugInfo As Scheduler.Classes.clsPlugInfo = Nothing
                    plugInfo = TifList.Item(pio.PluginName & ":" & pio.InstanceName)

                    If plugInfo.FileName <> "" And plugInfo.SupportsMultipleInstances = False Then
                        If IsEXERunning(plugInfo.FileName) Then
                            Console.WriteLine("Plugin " & plugInfo.PluginName & " did not shut down so killing EXE...")
                            KillUnmanagedProcess(plugInfo.FileName, 3000)
                        End If
                    End If
                Catch
                End Try
            Next
        End Sub

        ''' <summary>
        ''' Per-holder shutdown thread body. It calls ShutdownIO and then disconnects, ignoring
        ''' failures of each. For single-instance plug-ins it then polls every 10 ms for up to 10 s
        ''' until the executable exits. It never kills the process; CheckPluginsEXETerminated does
        ''' that.
        ''' </summary>
        Private Sub ShutDownPITH(o As AbstractPluginHolder)
            Try
                If o Is Nothing Then Exit Sub
                Try
                    o.ShutdownIO()
                Catch ex As Exception
                End Try
                Try
                    o.client.Disconnect()
                Catch ex As Exception
                End Try

                ' Wait for the EXE to terminate.
                Dim plugInfo As Scheduler.Classes.clsPlugInfo = Nothing
                plugInfo = TifList.Item(o.PluginName & ":" & o.InstanceName)
                If plugInfo.FileName <> "" And plugInfo.SupportsMultipleInstances = False Then
                    Dim sw As New Stopwatch()
                    sw.Start()
                    Do
                        Threading.Thread.Sleep(10)
                    Loop While IsEXERunning(plugInfo.FileName) And sw.ElapsedMilliseconds < 10000
                End If


            Catch ex As Exception
                ' The null-conditional keeps the log call from throwing when the holder reference
                ' is Nothing.
                WriteMon(ELogType.Info, "HomeSeer", $"Error while shutting down Plugin {o?.PluginId} : {ex.Message}")
            End Try

        End Sub


        ''' <summary>
        ''' Sends a batch of device controls to the plug-in matched by name and instance or by ID. A
        ''' successful call resets the holder's failure counter. The fifth consecutive failure sets
        ''' NoSetIO, after which this method skips that holder. For example, four failures and then
        ''' a success leave the counter at 0.
        ''' </summary>
        Public Sub SetIOMulti(ByVal pluginName As String, ByVal pluginInstance As String, ByVal colSend As List(Of HomeSeerAPI.CAPI.CAPIControl))
            Dim pio As AbstractPluginHolder
            Dim count, e As Integer
            Dim dv As Scheduler.Classes.DeviceClass = Nothing

            If PluginUtil.IOobjs Is Nothing Then Exit Sub
            If colSend Is Nothing Then Exit Sub
            If colSend.Count < 1 Then Exit Sub

            count = 1
            For e = 0 To PluginUtil.IOobjs.Count - 1
                Try
                    pio = PluginUtil.IOobjs.Values(e)
                Catch ex As Exception
                    pio = Nothing
                End Try
                ' While catching up, only controls for devices flagged NO_LOGCHANGES are kept;
                ' null controls, references of 0 or less, and unknown devices are dropped. The
                ' device is looked up with "K" before the reference, for example "K12". colSend is
                ' replaced, so the filter runs again on the already filtered list for each holder.
                If gCatchingUp = True Then
                    Dim col As New List(Of CAPI.CAPIControl)
                    Dim tdv As Scheduler.Classes.DeviceClass = Nothing
                    For Each cc As CAPI.CAPIControl In colSend
                        If cc Is Nothing Then Continue For
                        If cc.Ref <= 0 Then Continue For
                        Try
                            tdv = Scheduler.Global_Lists.DeviceListSync("K" & cc.Ref.ToString)
                        Catch ex As Exception
                            tdv = Nothing
                        End Try
                        If tdv IsNot Nothing Then
                            If tdv.dvMISC_Check(HomeSeerAPI.Enums.dvMISC.NO_LOGCHANGES) Then
                                col.Add(cc)
                            End If
                        End If
                    Next
                    colSend = col
                End If

                If pio IsNot Nothing Then
                    ' A holder whose NoSetIO flag is set gets no further controls from this
                    ' method, even when it matches.
                    If ((pluginName = pio.PluginName And pluginInstance = pio.InstanceName) Or (pluginName = pio.PluginId)) And Not pio.NoSetIO Then
                        Try
                            fDEBUG_PI_CALLS("Calling SetIOMulti:" & pio.PluginName)
                            pio.SetIOMulti(colSend)
                            pio.NoSetIOCounter = 0
                        Catch exx As Exception
                            pio.NoSetIOCounter += 1
                            If pio.NoSetIOCounter = 5 Then
                                pio.NoSetIO = True
                            End If
                        End Try
                    End If

                    count += 1
                End If
            Next


        End Sub

        ''' <summary>
        ''' SetLocationsList fills three lists in one call, with "Any" and True as its last
        ''' arguments. This wrapper returns only the first list and discards the other two.
        ''' </summary>
        Public Function GetLocationsList() As SortedList
            Dim Scol As New SortedList
            Dim nul2 As New SortedList
            Dim nul3 As New SortedList
            SetLocationsList(Scol, nul2, nul3, "Any", True)
            Return Scol
        End Function

        ''' <summary>
        ''' Same call as GetLocationsList, but it returns the second list.
        ''' </summary>
        Public Function GetLocations2List() As SortedList
            Dim nul1 As New SortedList
            Dim Loc2col As New SortedList
            Dim nul3 As New SortedList
            SetLocationsList(nul1, Loc2col, nul3, "Any", True)
            Return Loc2col
        End Function

        ''' <summary>
        ''' Asks a plug-in for its device configuration HTML. Only the first holder whose trimmed
        ''' name and instance match without regard to case is considered. It is asked when it
        ''' supports configuring all devices, or supports configuring devices and owns this one, or
        ''' supports adding devices and the device is new. Otherwise, or on error, the result is "".
        ''' </summary>
        Public Function GetPlugConfigDevice(ByVal pluginName As String, ByVal pluginInstance As String, ByRef dv As Classes.DeviceClass, ByVal user As String, ByVal rights As Integer, ByVal newDevice As Boolean) As String
            Dim pio As AbstractPluginHolder
            Dim count As Integer

            Dim SB As New System.Text.StringBuilder
            Dim s As String = ""

            If pluginName Is Nothing Then Return ""
            If dv Is Nothing Then Return ""
            If user Is Nothing Then user = ""
            If String.IsNullOrEmpty(pluginName.Trim) Then Return ""

            If PluginUtil.IOobjs Is Nothing Then Return ""

            count = 0
            Do While count < PluginUtil.IOobjs.Count
                pio = PluginUtil.IOobjs.Values(count)
                count = count + 1
                If pio Is Nothing Then Continue Do
                If pio.PluginName Is Nothing Then Continue Do
                If pio.PluginName.Trim.ToLower <> pluginName.Trim.ToLower Then Continue Do
                If pio.InstanceName.Trim.ToLower <> pluginInstance.Trim.ToLower Then Continue Do

                Dim sca As Boolean
                Try
                    sca = pio.SupportsConfigDeviceAll()
                Catch
                    sca = False
                End Try
                Dim cDev As Boolean
                Dim addDev As Boolean
                ' When configuring all devices is supported, the other two capability calls are
                ' skipped and their flags stay False.
                If sca = True Then
                    'don't bother checking configdevice if configdevice all is supported
                Else
                    Try
                        cDev = pio.SupportsConfigDevice()
                    Catch
                        cDev = False
                    End Try
                    Try
                        addDev = pio.SupportsAddDevice()
                    Catch

                        addDev = False
                    End Try


                End If

                ' And binds tighter than Or, so this reads as: all-devices support, or (config
                ' support and the device's interface and instance match), or (add support and a
                ' new device). The ownership compare ignores case for the name but not for the
                ' instance.
                If sca Or _
                    cDev And dv.HSInterface.ToLower = pluginName.ToLower And dv.HSInterfaceInstance = pluginInstance Or _
                    addDev And newDevice Then
                    Try
                        ' A throwing ConfigDevice is logged. Control then reaches Exit Do and
                        ' returns "", so other holders are never tried.
                        s = pio.ConfigDevice(dv.HSRef, user, rights, newDevice)
                        Return s
                    Catch ex As Exception
                        WriteMon("Error", "Calling ConfigDevice in plugin " & pluginName & ":" & ex.Message)
                    End Try
                End If

                Exit Do
            Loop


            Return ""
        End Function

        ''' <summary>
        ''' Passes posted device-configuration data to the plug-in with this name and instance,
        ''' matched without regard to case and without trimming. A holder that throws is logged and
        ''' the search goes on to later holders. DoneAndCancel is returned when no holder answers.
        ''' </summary>
        Public Function PluginConfigDevicePost(ByVal pluginName As String, ByVal pluginInstance As String, ByRef dv As Classes.DeviceClass, ByVal user As String, ByVal rights As Integer, ByVal data As String) As HomeSeerAPI.Enums.ConfigDevicePostReturn
            Dim pio As AbstractPluginHolder
            Dim count As Integer

            Dim SB As New System.Text.StringBuilder

            If pluginName Is Nothing Then Return Enums.ConfigDevicePostReturn.DoneAndCancel
            If String.IsNullOrEmpty(pluginName.Trim) Then Return Enums.ConfigDevicePostReturn.DoneAndCancel

            If PluginUtil.IOobjs IsNot Nothing Then
                count = 0
                Do While count < PluginUtil.IOobjs.Count
                    pio = PluginUtil.IOobjs.Values(count)
                    count = count + 1
                    If pio Is Nothing Then Continue Do
                    If pio.PluginName Is Nothing Then Continue Do
                    If String.IsNullOrEmpty(pio.PluginName.Trim) Then Continue Do

                    If pio.PluginName.ToLower = pluginName.ToLower And pio.InstanceName.ToLower = pluginInstance.ToLower Then
                        Try
                            Return pio.ConfigDevicePost(dv.HSRef, data, user, rights)
                        Catch ex As Exception
                            WriteMon("Error", "Calling PlugConfigDevicePost in plugin " & pluginName & "->" & ex.Message)
                            Continue Do
                        End Try
                    End If
                Loop
            End If

            Return Enums.ConfigDevicePostReturn.DoneAndCancel
        End Function

        ''' <summary>
        ''' Replaces the stored data of one plug-in trigger in an event and saves the event. The
        ''' trigger is found by its UID, which must be above 0. A UID of 0 or below returns "" with
        ''' nothing changed. Errors come back as text.
        ''' </summary>
        Public Function UpdatePlugTrigger(ByVal PlugName As String, ByVal evRef As Integer, ByVal TrigInfo As HomeSeerAPI.IPlugInAPI.strTrigActInfo) As String
            If PlugName Is Nothing Then Return "Sorry, the plug-in name provided was NOTHING"
            If String.IsNullOrEmpty(PlugName.Trim) Then Return "Sorry, the plug-in name provided was blank."

            Dim DBEvent As EventClass = Nothing
            Try
                DBEvent = EventManager.GetEvent(evRef)
            Catch ex As Exception
                DBEvent = Nothing
            End Try
            If DBEvent Is Nothing Then Return "Sorry, the event with reference ID " & evRef.ToString & " was not found."

            Dim EI As Classes.EvTrig_PLUGIN = Nothing
            Dim FoundIt As Boolean = False
            Try
                ' Only triggers of the plug-in trigger type are examined. Anything else with a
                ' matching UID is never replaced.
                If TrigInfo.UID > 0 Then
                    For Each coll In DBEvent.Triggers.GetAll()
                        If coll Is Nothing Then Continue For
                        If coll.TriggerType <> TRIGGER_TYPE.PLUGINTRIGGER_ID Then Continue For
                        EI = Nothing
                        Try
                            EI = CType(coll, EvTrig_PLUGIN)
                        Catch
                            EI = Nothing
                        End Try
                        If EI Is Nothing Then Continue For
                        If EI.mvarTI.UID = TrigInfo.UID Then
                            FoundIt = True
                            Exit For
                        End If
                    Next
                    If FoundIt = False Then Return "Sorry, but event " & EventName(DBEvent) & " does not contain a plug-in action with TriggerUID=" & TrigInfo.UID.ToString
                    ' The whole structure is replaced, then its event reference is forced to this
                    ' event's. A caller-supplied evRef cannot point the trigger at another event.
                    EI.mvarTI = TrigInfo 'this is the current action info
                    EI.mvarTI.evRef = DBEvent.evRef
                    EI.mvarPlugName = PlugName
                    ' DB_Update writes the changed event to the database, so the change survives a
                    ' restart.
                    AlvoTra.Database_Utils.DoDBConfigItem(DBDoWhat.DB_Update, DBEvent, DBEvent.evRef)
                    Return "" 'ok

                End If
            Catch ex As Exception
                Return "Error replacing an existing plug-in action with a new one: " & ex.Message
            End Try
            Return ""
        End Function

        ''' <summary>
        ''' Replaces one plug-in action by UID, or adds a new one when the UID is 0 or less, then
        ''' saves the event. The plug-in name is stored on the action in both cases. Errors come
        ''' back as text.
        ''' </summary>
        Public Function UpdatePlugAction(ByVal PlugName As String, ByVal evRef As Integer, ByVal ActionInfo As HomeSeerAPI.IPlugInAPI.strTrigActInfo) As String
            If PlugName Is Nothing Then Return "Sorry, the plug-in name provided was NOTHING"
            If String.IsNullOrEmpty(PlugName.Trim) Then Return "Sorry, the plug-in name provided was blank."

            Dim DBEvent As EventClass = Nothing
            Try
                DBEvent = EventManager.GetEvent(evRef)
            Catch ex As Exception
                DBEvent = Nothing
            End Try
            If DBEvent Is Nothing Then Return "Sorry, the event with reference ID " & evRef.ToString & " was not found."

            'now, look through the event and find the plug-in action we need to change....
            Dim EA As EvACT_PLUGIN = Nothing
            Dim FoundIt As Boolean = False
            Try
                ' A positive UID must exist in this event. Otherwise an error is returned, and the
                ' code does not fall through to adding a new action.
                If ActionInfo.UID > 0 Then
                    For Each coll In DBEvent.GetEventActions()
                        If coll Is Nothing Then Continue For
                        If coll.Action_Type <> ACTION_TYPE.PLUGINACTION_ID Then Continue For
                        EA = Nothing
                        Try
                            EA = CType(coll, EvACT_PLUGIN)
                        Catch
                            EA = Nothing
                        End Try
                        If EA Is Nothing Then Continue For
                        If EA.mvarAI.UID = ActionInfo.UID Then
                            FoundIt = True
                            Exit For
                        End If
                    Next
                    If FoundIt = False Then Return "Sorry, but event " & EventName(DBEvent) & " does not contain a plug-in action with ActionUID=" & ActionInfo.UID.ToString
                    ' As with triggers, the event reference is overwritten with this event's own
                    ' after the structure is copied in.
                    EA.mvarAI = ActionInfo 'this is the current action info
                    EA.mvarAI.evRef = DBEvent.evRef
                    EA.mvarPlugName = PlugName
                    AlvoTra.Database_Utils.DoDBConfigItem(DBDoWhat.DB_Update, DBEvent, DBEvent.evRef)
                    Return "" 'ok

                End If
            Catch ex As Exception
                Return "Error replacing an existing plug-in action with a new one: " & ex.Message
            End Try

            Try
                EA = New EvACT_PLUGIN()
                EA.mvarAI = ActionInfo
                EA.mvarPlugName = PlugName
                EA.UIMessage = "This plug-in action was added by a plug-in on " & Now.ToLongDateString & " at " & Now.ToLongTimeString
                ' New actions go into the event's first conditional action group. An event without
                ' one makes Item(0) throw, and the message below is returned.
                DBEvent.ConditionalActions.Item(0).Add(EA) 'just add the configured plug-in action to the all Sub-actions array for the conditional action for this event
                AlvoTra.Database_Utils.DoDBConfigItem(DBDoWhat.DB_Update, DBEvent, DBEvent.evRef)
                Return "" 'ok

            Catch ex As Exception
                Return "Error adding a new plug-in action to the event: " & ex.Message
            End Try

        End Function

        ''' <summary>
        ''' Delivers a host event to plug-ins. With a non-empty ID, every holder with that plug-in
        ''' ID receives it; otherwise every holder with the same name and instance, exactly and
        ''' case-sensitively. Holders without an interface are skipped. A plug-in that throws is
        ''' logged and does not stop delivery to the others.
        ''' </summary>
        Public Sub HSEvent(pluginName As String, plugInInstance As String, ID As String, eventType As Integer, parms() As Object)
            Dim CommunicationDevice As Integer
            If PluginUtil.IOobjs Is Nothing Then Exit Sub
            SyncLock PluginUtil.IOobjs.ToArray.SyncRoot
                For CommunicationDevice = 0 To PluginUtil.IOobjs.Count - 1
                    Dim hp As AbstractPluginHolder = PluginUtil.IOobjs.Values(CommunicationDevice)
                    If hp Is Nothing Then Continue For
                    If ID <> "" Then
                        If hp.PluginId = ID Then

                            Try
                                If Not hp.HasNoInterface Then
                                    hp.HSEvent(eventType, parms)
                                End If
                            Catch exx As Exception
                                WriteMon("Error", "Calling HSEvent in HS4 plugin " & pluginName & ", Instance " & plugInInstance & ":" & exx.Message, "", 0, "", 0, False, 0, 0)
                            End Try
                        End If
                    Else
                        If hp.PluginName = pluginName And hp.InstanceName = plugInInstance Then

                            Try
                                If Not hp.HasNoInterface Then
                                    hp.HSEvent(eventType, parms)
                                End If
                            Catch exx As Exception
                                WriteMon("Error", "Calling HSEvent in HS3 plugin " & pluginName & ", Instance " & plugInInstance & ":" & exx.Message, "", 0, "", 0, False, 0, 0)
                            End Try
                        End If
                    End If


                Next
            End SyncLock
        End Sub

        ''' <summary>
        ''' Failures come back as text in the result, so a caller always gets a string to display.
        ''' </summary>
        Public Function ReplaceVariables(sIn As String) As String
            Try
                Return ReplacementVariables(sIn, False)
            Catch exx As Exception
                Return "Error in Replace Variables: " & exx.Message
            End Try
        End Function

        Friend Function GetSavedPluginConfig(exefilename As String) As UpdaterV2.clsUpdaterItem
            Try
                Dim localFile As String = FixPath(gExePath & "\" & exefilename & ".json")
                If System.IO.File.Exists(localFile) Then
                    Dim s = System.IO.File.ReadAllText(localFile)
                    Dim settings As New JsonSerializerSettings()
                    settings.TypeNameHandling = TypeNameHandling.Auto
                    Return Newtonsoft.Json.JsonConvert.DeserializeObject(Of UpdaterV2.clsUpdaterItem)(s, settings)
                End If
            Catch ex As Exception

            End Try
            Return Nothing
        End Function

        ''' <summary>
        ''' Tells whether an update item matches the installed copy of a file. The first TifList
        ''' entry with that file name (any case) is used. With no saved descriptor the answer is
        ''' True. A different package gives False, as does a plug-in ID present on one side only, or
        ''' a beta mismatch. Otherwise the answer is True. No entry, or an error, gives False.
        ''' </summary>
        Friend Function PluginIsInstalled(plug_filename As String, ui As UpdaterV2.clsUpdaterItem) As Boolean
            Dim i As Integer
            Dim pi As clsPlugInfo = Nothing

            Try

                pi = Nothing
                For i = 0 To gHSPI.TifList.Count - 1
                    pi = gHSPI.TifList.GetByIndex(i)
                    If pi.FileName.ToLower = plug_filename.ToLower Then
                        Dim p = GetSavedPluginConfig(pi.FileName)
                        If p IsNot Nothing Then
                            If p.PackageName = ui.PackageName Then
                                'test for beta
                                If (String.IsNullOrEmpty(pi.ID) And Not String.IsNullOrEmpty(ui.ID)) OrElse (Not String.IsNullOrEmpty(pi.ID) And String.IsNullOrEmpty(ui.ID)) Then
                                    Return False
                                End If

                                Dim ib As Boolean
                                ' A tag starting with "beta" in any case marks the installed copy
                                ' as beta. For example, tags ["Beta-2"] with ui.beta True give
                                ' True, while no tags with ui.beta True give False.
                                If p.Tags IsNot Nothing Then
                                    For Each it In p.Tags
                                        If it.ToLower.StartsWith("beta") Then ib = True
                                    Next
                                End If
                                If (ui.beta = True And Not ib) OrElse (ui.beta = False And ib) Then
                                    Return False
                                End If
                                Return True
                            Else
                                Return False
                            End If
                        Else
                            Return True 'don't have enough info to check IMO, so let the update be applied
                        End If
                    End If
                Next
            Catch
            End Try


            Return False
        End Function

        'Properties
        Public ReadOnly Property APIVersion() As Double Implements IAppCallbackAPI.APIVersion
            Get
                Return 3  'third API
            End Get
        End Property

        ''' <summary>
        ''' Local values 1 to 3. CheckRegistrationStatus returns this enum's REG_REGISTERED for free
        ''' plug-ins and its REG_UNREG as the final fallback; its other results are
        ''' Enums.REGISTRATION_MODES values returned as Integer.
        ''' </summary>
        Public Enum REGISTRATION_MODES
            REG_UNREG = 1
            REG_TRIAL = 2
            REG_REGISTERED = 3
        End Enum

        ''' <summary>
        ''' License state for a plug-in, keyed by its base "Name:" entry. A missing entry, or a
        ''' throwing license lookup, gives 0. Access level 1 counts as registered without a lookup.
        ''' Otherwise the RegistrationStatus text on the entry is updated to match the result.
        ''' </summary>
        Public Function CheckRegistrationStatus(ByVal piname As String) As Integer Implements IAppCallbackAPI.CheckRegistrationStatus
            Dim pi As Classes.clsPlugInfo = TifList(piname & ":")
            If pi Is Nothing Then Return 0
            If pi.AccessLevel = 1 Then Return REGISTRATION_MODES.REG_REGISTERED
            Dim PlugStatus As Enums.REGISTRATION_MODES = Enums.REGISTRATION_MODES.REG_UNREG
            ' The text is preset, so a lookup that throws leaves the entry showing "Unlicensed".
            pi.RegistrationStatus = "Unlicensed"
            Try
                PlugStatus = clsRegister.GetRegistrationStatus(pi.PluginName, False, False, pi.HSOwned, pi.ID)
            Catch
                Return 0
            End Try

            Select Case PlugStatus
                Case Enums.REGISTRATION_MODES.REG_READY_TO_LICENSE
                    pi.RegistrationStatus = "Ready to License"
                    Return PlugStatus
                Case Enums.REGISTRATION_MODES.REG_REGISTERED
                    pi.RegistrationStatus = "Licensed"
                    Return PlugStatus
                Case Enums.REGISTRATION_MODES.REG_TRIAL
                    pi.RegistrationStatus = "Trial"
                    Return PlugStatus
                Case Enums.REGISTRATION_MODES.REG_UNREG
                    pi.RegistrationStatus = "Unlicensed"
                    Return PlugStatus
            End Select
            Return REGISTRATION_MODES.REG_UNREG
        End Function

        ''' <summary>
        ''' Registers a plug-in as the speech proxy. The global flag is set first, even when no
        ''' holder is found. The holder is looked up by ID, then by name. The first registration
        ''' under a name is kept, and a duplicate Add throws and is ignored.
        ''' </summary>
        Public Sub RegisterProxySpeakPlug(ByVal PIName As String, ByVal PIInstance As String) Implements IAppCallbackAPI.RegisterProxySpeakPlug
            If PIName Is Nothing Then Exit Sub
            If String.IsNullOrEmpty(PIName.Trim) Then Exit Sub

            gSpeakProxy = True

            Dim hp As AbstractPluginHolder = Nothing
            hp = PluginUtil.GetPluginHolderByID(PIName)
            If hp Is Nothing Then
                hp = Scheduler.PluginUtil.GetPlugin(PIName)
            End If
            If hp Is Nothing Then Exit Sub
            If gSpeakProxyCol Is Nothing Then gSpeakProxyCol = New SortedList
            Try
                gSpeakProxyCol.Add(PIName, hp)
            Catch
            End Try
        End Sub

        ''' <summary>
        ''' Removes the proxy entry by name, ignoring errors including a list that was never
        ''' created. The flag is cleared once no proxy remains.
        ''' </summary>
        Public Sub UnRegisterProxySpeakPlug(ByVal PIName As String, ByVal PIInstance As String) Implements IAppCallbackAPI.UnRegisterProxySpeakPlug
            Try

                gSpeakProxyCol.Remove(PIName)
            Catch
            End Try
            If gSpeakProxyCol Is Nothing Then
                gSpeakProxy = False
            ElseIf gSpeakProxyCol.Count < 1 Then
                gSpeakProxy = False
            End If
        End Sub

        ''' <summary>
        ''' Records an event callback for a legacy plug-in. The key is "K", the name, ":", the
        ''' instance, "_" and the event type's name; for example "Foo" with instance "" gives
        ''' "KFoo:_" followed by that name. Undefined event values and blank names are ignored. A
        ''' repeated registration throws ArgumentException and is ignored, so it is harmless.
        ''' </summary>
        Public Sub RegisterEventCB(ByVal evtype As Enums.HSEvent, ByVal PIName As String, ByVal PIInstance As String) Implements IAppCallbackAPI.RegisterEventCB
            If Not [Enum].IsDefined(GetType(Enums.HSEvent), CInt(evtype)) Then Exit Sub
            If PIName Is Nothing Then Exit Sub
            If String.IsNullOrEmpty(PIName.Trim) Then Exit Sub

            Dim cbo As New objcb
            cbo.PIName = PIName
            cbo.PIInstance = PIInstance
            cbo.evtype = evtype
            cbo.Script = ""
            Try
                SyncLock CBObjList.SyncRoot
                    CBObjList.Add("K" & cbo.PIName & ":" & cbo.PIInstance & "_" & evtype.ToString, cbo)
                End SyncLock
            Catch ex As ArgumentException

            End Try

        End Sub

        ''' <summary>
        ''' ID-based variant for modern plug-ins. The key is "K", the ID, ":" and "_" plus the event
        ''' type's name, since the instance is empty. Duplicates are ignored as in RegisterEventCB.
        ''' </summary>
        Public Sub RegisterEventCBByID(evtype As HomeSeerAPI.Enums.HSEvent, ID As String) Implements IAppCallbackAPI.RegisterEventCBByID

            If Not [Enum].IsDefined(GetType(Enums.HSEvent), CInt(evtype)) Then Exit Sub
            If ID Is Nothing Then Exit Sub
            If String.IsNullOrEmpty(ID) Then Exit Sub

            Dim cbo As New objcb
            cbo.ID = ID
            cbo.PIName = ""
            cbo.PIInstance = ""
            cbo.evtype = evtype
            cbo.Script = ""
            Try
                SyncLock CBObjList.SyncRoot
                    CBObjList.Add("K" & cbo.ID & ":" & cbo.PIInstance & "_" & evtype.ToString, cbo)
                End SyncLock
            Catch ex As ArgumentException

            End Try

        End Sub

        ''' <summary>
        ''' Throws back to the calling plug-in when the web server is not ready, instead of dropping
        ''' the link silently.
        ''' </summary>
        Public Sub RegisterLink(ByVal cbo As HomeSeerAPI.WebPageDesc) Implements IAppCallbackAPI.RegisterLink
            If gWebServer Is Nothing Then Throw New Exception("The HomeSeer web server object is not initialized!")
            gWebServer.RegisterLinkEx(cbo)
        End Sub

        ''' <summary>
        ''' Passes "*" as the instance argument so the web server receives a request covering every
        ''' instance of this plug-in.
        ''' </summary>
        Public Sub UnRegisterAllLinks(PIName As String) Implements IAppCallbackAPI.UnRegisterAllLinks
            gWebServer.UnRegisterLinks(PIName, "*")
        End Sub

        Public Sub RegisterConfigLink(ByVal cbo As HomeSeerAPI.WebPageDesc) Implements IAppCallbackAPI.RegisterConfigLink
            If gWebServer Is Nothing Then Throw New Exception("The HomeSeer web server object is not initialized!")
            gWebServer.RegisterConfigLink(cbo)
        End Sub


        Public Sub RegisterGenericEventCB(ByVal GenericType As String, ByVal PIName As String, ByVal PIInstance As String) Implements IAppCallbackAPI.RegisterGenericEventCB
            Global_Utils.RegisterGenericEventCB_Real(GenericType, PIName, PIInstance)
        End Sub

        Public Sub UnRegisterGenericEventCB(ByVal GenericType As String, ByVal PIName As String, ByVal PIInstance As String) Implements IAppCallbackAPI.UnRegisterGenericEventCB
            Global_Utils.UnRegisterGenericEventCB_Real(GenericType, PIName, PIInstance)
        End Sub

        Public Sub RaiseGenericEventCB(ByVal GenericType As String, ByVal Parms As Object(), ByVal PIName As String, ByVal PIInstance As String) Implements IAppCallbackAPI.RaiseGenericEventCB
            Global_Utils.RaiseGenericEventCB_Real(GenericType, Parms, PIName)
        End Sub

        ''' <summary>
        ''' Lists main (top-level) triggers of a plug-in that match a trigger number across all
        ''' events, instance ignored. A SubTrig below 0 accepts any sub-trigger; otherwise the
        ''' sub-trigger must match. For example, TrigID 2 with SubTrig -1 returns every type-2
        ''' trigger of the plug-in. Each result carries the event reference of the event it came
        ''' from.
        ''' </summary>
        Public Function TriggerMatches(Plug_Name As String, TrigID As Integer, SubTrig As Integer) As IPlugInAPI.strTrigActInfo() Implements IAppCallbackAPI.TriggerMatches
            Dim TIColl As New List(Of IPlugInAPI.strTrigActInfo)
            If Plug_Name Is Nothing Then Return TIColl.ToArray
            If String.IsNullOrEmpty(Plug_Name.Trim) Then Return TIColl.ToArray


            Dim EI As Classes.EvTrig_PLUGIN = Nothing
            Dim TI As IPlugInAPI.strTrigActInfo = Nothing

            If Plug_Name.Contains(":") Then
                Plug_Name = MidString(Plug_Name, 1, ":")
            End If

            Try
                ' With no events, or none holding plug-in triggers, an empty array is returned
                ' without scanning.
                If EventManager.Count < 1 Then Return TIColl.ToArray
                Dim Evcol As List(Of Classes.EventClass) = EventManager.GetEventsWithTrigger(TRIGGER_TYPE.PLUGINTRIGGER_ID)
                If Evcol Is Nothing Then Return TIColl.ToArray
                If Evcol.Count < 1 Then Return TIColl.ToArray


                For Each tEvent In Evcol
                    If tEvent Is Nothing Then Continue For
                    Dim TCol = tEvent.Triggers.GetAllMains()
                    If TCol Is Nothing Then Continue For
                    If TCol.Count < 1 Then Continue For

                    For Each coll In TCol
                        If coll Is Nothing Then Continue For
                        If coll.TriggerType = TRIGGER_TYPE.PLUGINTRIGGER_ID Then
                            EI = Nothing
                            Try
                                EI = CType(coll, Classes.EvTrig_PLUGIN)
                            Catch ex As Exception
                                EI = Nothing
                            End Try
                            If EI Is Nothing Then Continue For
                            If String.IsNullOrEmpty(EI.pi_Name.Trim) Then Continue For
                            ' The plug-in name is compared trimmed and without regard to case, so
                            ' "foo " and "Foo" are the same plug-in.
                            If EI.pi_Name.Trim.ToLower <> Plug_Name.Trim.ToLower Then Continue For 'not the plug-in we are looking for
                            If SubTrig < 0 Then
                                If EI.PlugTriggerType = TrigID Then
                                    'add item
                                    TI = New IPlugInAPI.strTrigActInfo
                                    TI.evRef = tEvent.evRef
                                    TI.TANumber = EI.mvarTI.TANumber
                                    TI.SubTANumber = EI.mvarTI.SubTANumber
                                    TI.UID = EI.mvarTI.UID
                                    TI.DataIn = EI.mvarTI.DataIn
                                    TI.Instance = EI.mvarTI.Instance
                                    TIColl.Add(TI)
                                End If
                            Else
                                If EI.PlugTriggerType = TrigID And EI.TriggerSubType = SubTrig Then

                                    'add item
                                    TI = New IPlugInAPI.strTrigActInfo
                                    TI.evRef = tEvent.evRef
                                    TI.TANumber = EI.mvarTI.TANumber
                                    TI.SubTANumber = EI.mvarTI.SubTANumber
                                    TI.UID = EI.mvarTI.UID
                                    TI.DataIn = EI.mvarTI.DataIn
                                    TI.Instance = EI.mvarTI.Instance
                                    TIColl.Add(TI)
                                End If
                            End If
                        End If
                    Next
                Next

            Catch ex As Exception
                ' On an exception the matches gathered so far are still returned.
                WriteMon("Error", "Exception in TriggerMatches called from " & Plug_Name & ":" & ex.Message, "#FF0000")
            End Try

            Return TIColl.ToArray
        End Function

        ''' <summary>
        ''' Same as TriggerMatches, but the trigger's instance must also match, trimmed and without
        ''' regard to case. A Nothing instance is treated as "", which matches base plug-ins.
        ''' </summary>
        Public Function TriggerMatchesInst(Plug_Name As String, Plug_Inst As String, TrigID As Integer, SubTrig As Integer) As IPlugInAPI.strTrigActInfo() Implements IAppCallbackAPI.TriggerMatchesInst
            Dim TIColl As New List(Of IPlugInAPI.strTrigActInfo)
            If Plug_Name Is Nothing Then Return TIColl.ToArray
            If String.IsNullOrEmpty(Plug_Name.Trim) Then Return TIColl.ToArray
            If Plug_Inst Is Nothing Then Plug_Inst = ""

            Dim EI As Classes.EvTrig_PLUGIN = Nothing
            Dim TI As IPlugInAPI.strTrigActInfo = Nothing

            If Plug_Name.Contains(":") Then
                Plug_Name = MidString(Plug_Name, 1, ":")
            End If

            Try
                If EventManager.Count < 1 Then Return TIColl.ToArray
                Dim Evcol As List(Of Classes.EventClass) = EventManager.GetEventsWithTrigger(TRIGGER_TYPE.PLUGINTRIGGER_ID)
                If Evcol Is Nothing Then Return TIColl.ToArray
                If Evcol.Count < 1 Then Return TIColl.ToArray


                For Each tEvent In Evcol
                    If tEvent Is Nothing Then Continue For
                    Dim TCol = tEvent.Triggers.GetAllMains()
                    If TCol Is Nothing Then Continue For
                    If TCol.Count < 1 Then Continue For

                    For Each coll In TCol
                        If coll Is Nothing Then Continue For
                        If coll.TriggerType = TRIGGER_TYPE.PLUGINTRIGGER_ID Then
                            EI = Nothing
                            Try
                                EI = CType(coll, Classes.EvTrig_PLUGIN)
                            Catch ex As Exception
                                EI = Nothing
                            End Try
                            If EI Is Nothing Then Continue For
                            If String.IsNullOrEmpty(EI.pi_Name.Trim) Then Continue For
                            If EI.pi_Name.Trim.ToLower <> Plug_Name.Trim.ToLower Then Continue For 'not the plug-in we are looking for
                            If EI.pi_Instance.Trim.ToLower <> Plug_Inst.Trim.ToLower Then Continue For
                            If SubTrig < 0 Then
                                If EI.PlugTriggerType = TrigID Then
                                    'add item
                                    TI = New IPlugInAPI.strTrigActInfo
                                    TI.evRef = tEvent.evRef
                                    TI.TANumber = EI.mvarTI.TANumber
                                    TI.SubTANumber = EI.mvarTI.SubTANumber
                                    TI.UID = EI.mvarTI.UID
                                    TI.DataIn = EI.mvarTI.DataIn
                                    TI.Instance = EI.mvarTI.Instance
                                    TIColl.Add(TI)
                                End If
                            Else
                                If EI.PlugTriggerType = TrigID And EI.TriggerSubType = SubTrig Then

                                    'add item
                                    TI = New IPlugInAPI.strTrigActInfo
                                    TI.evRef = tEvent.evRef
                                    TI.TANumber = EI.mvarTI.TANumber
                                    TI.SubTANumber = EI.mvarTI.SubTANumber
                                    TI.UID = EI.mvarTI.UID
                                    TI.DataIn = EI.mvarTI.DataIn
                                    TI.Instance = EI.mvarTI.Instance
                                    TIColl.Add(TI)
                                End If
                            End If
                        End If
                    Next
                Next

            Catch ex As Exception
                WriteMon("Error", "Exception in TriggerMatchesINST called for " & Plug_Name & ", Inst=" & Plug_Inst & ":" & ex.Message, "#FF0000")
            End Try

            Return TIColl.ToArray
        End Function

        ''' <summary>
        ''' Queues an evaluation of this plug-in trigger, stamped with the current time. Events are
        ''' evaluated later by the trigger queue, not inside this call.
        ''' </summary>
        Public Sub TriggerFire(Plug_Name As String, TrigInfo As HomeSeerAPI.IPlugInAPI.strTrigActInfo) Implements IAppCallbackAPI.TriggerFire
            If Plug_Name Is Nothing Then Exit Sub
            If String.IsNullOrEmpty(Plug_Name.Trim) Then Exit Sub

            'This function called by another actor
            'This function triggers an event
            Dim PlugTrig As New clsEventTriggerEval_PLUGIN
            PlugTrig.PlugName = Plug_Name
            PlugTrig.PlugTrigger = TrigInfo
            PlugTrig.TimeVal = Now

            'add to trig list
            Trigger.TriggerEvalEnqueue(PlugTrig, False)
        End Sub

        ''' <summary>
        ''' Collects the stored data of every trigger owned by the plug-in, instance ignored. It
        ''' looks in three places: each event's triggers (not only main ones), each event's action
        ''' conditions, and each group's global conditions. Events come first, then groups.
        ''' </summary>
        Public Function GetTriggers(PIName As String) As HomeSeerAPI.IPlugInAPI.strTrigActInfo() Implements IAppCallbackAPI.GetTriggers
            Dim TrigColl As New List(Of HomeSeerAPI.IPlugInAPI.strTrigActInfo)
            If PIName Is Nothing Then Return TrigColl.ToArray
            If String.IsNullOrEmpty(PIName.Trim) Then Return TrigColl.ToArray

            'Find triggers and add those, events will trigger to get the associated action info
            Dim Evcol As List(Of Classes.EventClass)
            'We want to pick up Global Conditions as well as Global Actions
            Dim EI As Classes.EvTrig_PLUGIN = Nothing
            Try
                Evcol = EventManager.GetEvents("All Groups", "All Types")
            Catch ex As Exception
                Evcol = Nothing
            End Try
            If PIName.Contains(":") Then
                PIName = MidString(PIName, 1, ":")
            End If
            If Not Evcol Is Nothing Then
                If Evcol.Count > 0 Then
                    For Each tEvent In Evcol
                        If tEvent Is Nothing Then Continue For

                        If Not tEvent.Triggers Is Nothing Then
                            If tEvent.Triggers.Count > 0 Then
                                For Each coll In tEvent.Triggers.GetAll()
                                    If coll Is Nothing Then Continue For
                                    If coll.TriggerType = TRIGGER_TYPE.PLUGINTRIGGER_ID Then
                                        Try
                                            EI = CType(coll, EvTrig_PLUGIN)
                                        Catch ex As Exception
                                            EI = Nothing
                                        End Try
                                        If EI Is Nothing Then Continue For
                                        If String.IsNullOrEmpty(EI.pi_Name.Trim) Then Continue For
                                        If EI.pi_Name.Trim.ToLower = PIName.Trim.ToLower Then
                                            TrigColl.Add(EI.mvarTI) 'this is the current action info
                                        End If
                                    End If
                                Next
                            End If
                        End If

                        'Cycle through all action conditions
                        Dim ACTrig() As Classes.EvTrig_BASE = tEvent.GetAllActionConditions
                        If Not ACTrig Is Nothing Then
                            For Each coll In ACTrig
                                If coll Is Nothing Then Continue For
                                If coll.TriggerType = TRIGGER_TYPE.PLUGINTRIGGER_ID Then
                                    Try
                                        EI = CType(coll, EvTrig_PLUGIN)
                                    Catch ex As Exception
                                        EI = Nothing
                                    End Try
                                    If EI Is Nothing Then Continue For
                                    If String.IsNullOrEmpty(EI.pi_Name.Trim) Then Continue For
                                    If EI.pi_Name.Trim.ToLower = PIName.Trim.ToLower Then
                                        TrigColl.Add(EI.mvarTI) 'this is the current action info
                                    End If
                                End If
                            Next
                        End If
                    Next
                End If
            End If

            Dim gEvents As Classes.EventGroup() = Nothing
            Try
                gEvents = EventManager.DBGetGroups
            Catch
                gEvents = Nothing
            End Try
            If Not gEvents Is Nothing Then
                For Each eg In gEvents
                    If eg Is Nothing Then Continue For
                    If eg.GlobalConditions Is Nothing Then Continue For

                    For Each coll In eg.GlobalConditions.GetAll()
                        If coll Is Nothing Then Continue For
                        If coll.TriggerType = TRIGGER_TYPE.PLUGINTRIGGER_ID Then
                            Try
                                EI = CType(coll, EvTrig_PLUGIN)
                            Catch ex As Exception
                                EI = Nothing
                            End Try
                            If EI Is Nothing Then Continue For
                            If String.IsNullOrEmpty(EI.pi_Name.Trim) Then Continue For
                            If EI.pi_Name.Trim.ToLower = PIName.Trim.ToLower Then
                                TrigColl.Add(EI.mvarTI) 'this is the current action info
                            End If
                        End If
                    Next
                Next
            End If

            Return TrigColl.ToArray
        End Function

        ''' <summary>
        ''' Instance-filtered counterpart of GetTriggers, searching the same three places. The
        ''' instance is compared trimmed and without regard to case, and Nothing is treated as "".
        ''' </summary>
        Public Function GetTriggersInst(Plug_Name As String, Plug_Inst As String) As IPlugInAPI.strTrigActInfo() Implements IAppCallbackAPI.GetTriggersInst
            Dim TrigColl As New List(Of HomeSeerAPI.IPlugInAPI.strTrigActInfo)
            If Plug_Name Is Nothing Then Return TrigColl.ToArray
            If String.IsNullOrEmpty(Plug_Name.Trim) Then Return TrigColl.ToArray
            If Plug_Inst Is Nothing Then Plug_Inst = ""

            'Find triggers and add those, events will trigger to get the associated action info
            Dim Evcol As List(Of Classes.EventClass)
            'We want to pick up Global Conditions as well as Global Actions
            Dim EI As Classes.EvTrig_PLUGIN = Nothing
            Try
                Evcol = EventManager.GetEvents("All Groups", "All Types")
            Catch ex As Exception
                Evcol = Nothing
            End Try
            If Plug_Name.Contains(":") Then
                Plug_Name = MidString(Plug_Name, 1, ":")
            End If
            If Not Evcol Is Nothing Then
                If Evcol.Count > 0 Then
                    For Each tEvent In Evcol
                        If tEvent Is Nothing Then Continue For
                        If Not tEvent.Triggers Is Nothing Then
                            If tEvent.Triggers.Count > 0 Then
                                For Each coll In tEvent.Triggers.GetAll()
                                    If coll Is Nothing Then Continue For
                                    If coll.TriggerType = TRIGGER_TYPE.PLUGINTRIGGER_ID Then
                                        Try
                                            EI = CType(coll, EvTrig_PLUGIN)
                                        Catch ex As Exception
                                            EI = Nothing
                                        End Try
                                        If EI Is Nothing Then Continue For
                                        If String.IsNullOrEmpty(EI.pi_Name.Trim) Then Continue For
                                        If EI.pi_Name.Trim.ToLower = Plug_Name.Trim.ToLower Then
                                            If EI.pi_Instance.Trim.ToLower = Plug_Inst.Trim.ToLower Then
                                                TrigColl.Add(EI.mvarTI) 'this is the current action info
                                            End If
                                        End If
                                    End If
                                Next
                            End If
                        End If

                        'Cycle through all action conditions
                        Dim ACTrig() As Classes.EvTrig_BASE = tEvent.GetAllActionConditions
                        If Not ACTrig Is Nothing Then
                            For Each coll In ACTrig
                                If coll Is Nothing Then Continue For
                                If coll.TriggerType = TRIGGER_TYPE.PLUGINTRIGGER_ID Then
                                    Try
                                        EI = CType(coll, EvTrig_PLUGIN)
                                    Catch ex As Exception
                                        EI = Nothing
                                    End Try
                                    If EI Is Nothing Then Continue For
                                    If String.IsNullOrEmpty(EI.pi_Name.Trim) Then Continue For
                                    If EI.pi_Name.Trim.ToLower = Plug_Name.Trim.ToLower Then
                                        If EI.pi_Instance.Trim.ToLower = Plug_Inst.Trim.ToLower Then
                                            TrigColl.Add(EI.mvarTI) 'this is the current action info
                                        End If
                                    End If
                                End If
                            Next
                        End If
                    Next
                End If
            End If

            Dim gEvents As Classes.EventGroup() = Nothing
            Try
                gEvents = EventManager.DBGetGroups
            Catch
                gEvents = Nothing
            End Try
            If Not gEvents Is Nothing Then
                For Each eg In gEvents
                    If eg Is Nothing Then Continue For
                    If eg.GlobalConditions Is Nothing Then Continue For

                    For Each coll In eg.GlobalConditions.GetAll()
                        If coll Is Nothing Then Continue For
                        If coll.TriggerType = TRIGGER_TYPE.PLUGINTRIGGER_ID Then
                            Try
                                EI = CType(coll, EvTrig_PLUGIN)
                            Catch ex As Exception
                                EI = Nothing
                            End Try
                            If EI Is Nothing Then Continue For
                            If String.IsNullOrEmpty(EI.pi_Name.Trim) Then Continue For
                            If EI.pi_Name.Trim.ToLower = Plug_Name.Trim.ToLower Then
                                If EI.pi_Instance.Trim.ToLower = Plug_Inst.Trim.ToLower Then
                                    TrigColl.Add(EI.mvarTI) 'this is the current action info
                                End If
                            End If
                        End If
                    Next
                Next
            End If


            Return TrigColl.ToArray
        End Function

        ''' <summary>
        ''' Collects the stored data of the plug-in's actions, instance ignored. For each event it
        ''' takes the event's own actions, then the global actions of the event's group. An action
        ''' with a blank pi_Name is skipped, and the owner test uses mvarPlugName, the name saved by
        ''' UpdatePlugAction.
        ''' </summary>
        Public Function GetActions(ByVal PIName As String) As IPlugInAPI.strTrigActInfo() Implements IAppCallbackAPI.GetActions
            Dim Coll As New List(Of HomeSeerAPI.IPlugInAPI.strTrigActInfo)
            If PIName Is Nothing Then Return Coll.ToArray
            If String.IsNullOrEmpty(PIName.Trim) Then Return Coll.ToArray

            'Find triggers and add those
            Dim Evcol As List(Of Classes.EventClass)
            'We want to pick up Global Conditions as well as Global Actions
            Try
                Evcol = EventManager.GetEvents("All Groups", "All Types")
            Catch ex As Exception
                Evcol = Nothing
            End Try

            If Not Evcol Is Nothing Then
                If Evcol.Count > 0 Then
                    Dim tAct As Classes.EvAct_BASE = Nothing
                    Dim PA As Classes.EvACT_PLUGIN = Nothing
                    For Each tevent As Classes.EventClass In Evcol
                        If tevent Is Nothing Then Continue For

                        'cycle thrtough conditional actions
                        For Each tAct In tevent.GetEventActions()
                            If tAct Is Nothing Then Continue For
                            If tAct.Action_Type <> ACTION_TYPE.PLUGINACTION_ID Then
                                Continue For
                            Else
                                Try
                                    PA = CType(tAct, EvACT_PLUGIN)
                                Catch ex As Exception
                                    PA = Nothing
                                End Try
                                If PA Is Nothing Then Continue For
                                If String.IsNullOrEmpty(PA.pi_Name.Trim) Then Continue For
                                If PA.mvarPlugName.Trim.ToLower = PIName.Trim.ToLower Then
                                    Coll.Add(PA.mvarAI) 'this is the current action info
                                End If
                            End If
                        Next

                        'cycle through global Actions
                        If tevent.EvGroup Is Nothing Then Continue For
                        If tevent.EvGroup.GlobalActions Is Nothing Then Continue For
                        If tevent.EvGroup.GlobalActions.Count < 1 Then Continue For
                        For Each tAct In tevent.EvGroup.GlobalActions.GetAll
                            If tAct Is Nothing Then Continue For
                            If tAct.Action_Type <> ACTION_TYPE.PLUGINACTION_ID Then
                                Continue For
                            Else
                                Try
                                    PA = CType(tAct, EvACT_PLUGIN)
                                Catch ex As Exception
                                    PA = Nothing
                                End Try
                                If PA Is Nothing Then Continue For
                                If String.IsNullOrEmpty(PA.pi_Name.Trim) Then Continue For
                                If PA.mvarPlugName.Trim.ToLower = PIName.Trim.ToLower Then
                                    Coll.Add(PA.mvarAI) 'this is the current action info
                                End If
                            End If
                        Next
                    Next
                End If
            End If

            Return Coll.ToArray
        End Function

        ''' <summary>
        ''' Instance-filtered counterpart of GetActions. A Nothing or blank instance hands the
        ''' request to GetActions, so no instance filter applies.
        ''' </summary>
        Public Function GetActionsInst(ByVal Plug_Name As String, ByVal Plug_Inst As String) As IPlugInAPI.strTrigActInfo() Implements IAppCallbackAPI.GetActionsInst
            Dim Coll As New List(Of HomeSeerAPI.IPlugInAPI.strTrigActInfo)
            If Plug_Name Is Nothing Then Return Coll.ToArray
            If String.IsNullOrEmpty(Plug_Name.Trim) Then Return Coll.ToArray
            If Plug_Inst Is Nothing Then Return GetActions(Plug_Name)
            If String.IsNullOrEmpty(Plug_Inst.Trim) Then Return GetActions(Plug_Name)

            'Find triggers and add those
            Dim Evcol As List(Of Classes.EventClass)
            'We want to pick up Global Conditions as well as Global Actions
            Try
                Evcol = EventManager.GetEvents("All Groups", "All Types")
            Catch ex As Exception
                Evcol = Nothing
            End Try

            If Not Evcol Is Nothing Then
                If Evcol.Count > 0 Then
                    Dim tAct As Classes.EvAct_BASE = Nothing
                    Dim PA As Classes.EvACT_PLUGIN = Nothing
                    For Each tevent As Classes.EventClass In Evcol
                        If tevent Is Nothing Then Continue For

                        'cycle thrtough conditional actions
                        For Each tAct In tevent.GetEventActions()
                            If tAct Is Nothing Then Continue For
                            If tAct.Action_Type <> ACTION_TYPE.PLUGINACTION_ID Then
                                Continue For
                            Else
                                Try
                                    PA = CType(tAct, EvACT_PLUGIN)
                                Catch ex As Exception
                                    PA = Nothing
                                End Try
                                If PA Is Nothing Then Continue For
                                If String.IsNullOrEmpty(PA.pi_Name.Trim) Then Continue For
                                If PA.mvarPlugName.Trim.ToLower = Plug_Name.Trim.ToLower Then
                                    If PA.pi_Instance.Trim.ToLower = Plug_Inst.Trim.ToLower Then
                                        Coll.Add(PA.mvarAI) 'this is the current action info
                                    End If
                                End If
                            End If
                        Next

                        'cycle through global Actions
                        If tevent.EvGroup Is Nothing Then Continue For
                        If tevent.EvGroup.GlobalActions Is Nothing Then Continue For
                        If tevent.EvGroup.GlobalActions.Count < 1 Then Continue For
                        For Each tAct In tevent.EvGroup.GlobalActions.GetAll
                            If tAct Is Nothing Then Continue For
                            If tAct.Action_Type <> ACTION_TYPE.PLUGINACTION_ID Then
                                Continue For
                            Else
                                Try
                                    PA = CType(tAct, EvACT_PLUGIN)
                                Catch ex As Exception
                                    PA = Nothing
                                End Try
                                If PA Is Nothing Then Continue For
                                If String.IsNullOrEmpty(PA.pi_Name.Trim) Then Continue For
                                If PA.mvarPlugName.Trim.ToLower = Plug_Name.Trim.ToLower Then
                                    If PA.pi_Instance.Trim.ToLower = Plug_Inst.Trim.ToLower Then
                                        Coll.Add(PA.mvarAI) 'this is the current action info
                                    End If
                                End If
                            End If
                        Next
                    Next
                End If
            End If

            Return Coll.ToArray
        End Function

        ''' <summary>
        ''' Adds a command entry to the device utility page's shared pageCommands list, which any
        ''' plug-in can add to.
        ''' </summary>
        Public Sub ConfigPageCommandsAdd(key As String, value As String) Implements IAppCallbackAPI.ConfigPageCommandsAdd
            PageBuilderAndMenu.PageBuilderInit.DeviceUtilityPage.pageCommands.Add(key, value)
        End Sub

        Public Sub ConfigDivToUpdateAdd(key As String, value As String) Implements IAppCallbackAPI.ConfigDivToUpdateAdd
            PageBuilderAndMenu.PageBuilderInit.DeviceUtilityPage.divToUpdate.Add(key, value)
        End Sub

        Public Sub ConfigPropertySetAdd(key As String, value As String) Implements IAppCallbackAPI.ConfigPropertySetAdd
            PageBuilderAndMenu.PageBuilderInit.DeviceUtilityPage.propertySet.Add(key, value)
        End Sub

        ''' <summary>
        ''' Runs inside the temporary AppDomain created by PluginAttributes.Process. Deriving from
        ''' MarshalByRefObject makes the caller talk to it through a proxy. The plug-in assembly is
        ''' therefore loaded only in that domain and goes away when it is unloaded. The public
        ''' fields carry the results back.
        ''' </summary>
        <System.Reflection.Obfuscation(Exclude:=True, ApplyToMembers:=True)>
        Public Class Worker
            Inherits MarshalByRefObject

            Public filename As String = ""
            Public classname As String = ""
            Public plugname As String = ""
            Public comport As Boolean
            Public capabilites As Integer
            Public successful As Boolean
            Public pluginIsSerialized As Boolean
            Public accessLevel As Integer
            Public supportsMultipleInstances As Boolean
            Public supportsMultipleInstancesSingleEXE As Boolean
            Public plugobj As Object
            Public gpath As String = ""
            Public errorMessage As String = ""
            Public sHSOwned As String = ""
            Public ID As String = ""

            ''' <summary>
            ''' Method to be called remotely in new AppDomain
            ''' </summary>
            Public Sub ProcessAssembly()
                ' Load the assembly, instantiate a class from it and call a member function.

                ' Call the Init class with name "HSPI"
                plugobj = LoadClassByName(filename, classname, Nothing, pluginIsSerialized)

                ' Properties are read late-bound. When reading ID succeeds the plug-in is treated
                ' as modern: I/O capability and no multi-instance support. When it throws, the
                ' legacy properties are read instead, including the COM port flag.
                If Not plugobj Is Nothing Then

                    Try
                        ID = plugobj.ID
                        capabilites = Enums.eCapabilities.CA_IO
                        supportsMultipleInstances = False
                        supportsMultipleInstancesSingleEXE = False
                    Catch
                        capabilites = plugobj.capabilities
                        supportsMultipleInstances = plugobj.SupportsMultipleInstances
                        supportsMultipleInstancesSingleEXE = plugobj.SupportsMultipleInstancesSingleEXE

                        comport = plugobj.HSCOMPort

                    End Try
                    ' Name and access level are read for both kinds. successful is set only when
                    ' these reads do not throw.
                    plugname = plugobj.name
                    accessLevel = plugobj.AccessLevel

                    Try
                        ' HSOwned is optional on the plug-in; when missing, sHSOwned stays "" and
                        ' PluginAttributes treats the plug-in as not owned.
                        sHSOwned = plugobj.HSOwned
                    Catch ex As Exception
                    End Try

                    successful = True
                End If
            End Sub
            ''' <summary>
            ''' Load the assembly, instantiate a class from it and call a member function.
            ''' </summary>
            ''' <param name="vstrAssemblyName">The file name of the assembly to be loaded</param>
            ''' <param name="vstrClassName">The class to instantiate an object from</param>
            ''' <param name="vArgs">Any parameters needed for the constructor of the class</param>
            ''' <remarks></remarks>
            Public Function LoadClassByName(ByVal vstrAssemblyName As String, _
                                            ByVal vstrClassName As String, _
                                            ByVal vArgs() As Object, _
                                            ByRef IsSerialized As Boolean) As Object

                ' Returns Nothing on every failure and appends the reason to errorMessage. Process
                ' logs that text after the call.
                LoadClassByName = Nothing

                'Make sure the file is there
                If Dir(FixPath(gpath & "\" & vstrAssemblyName), FileAttribute.Normal).Equals("") Then
                    ' The file is checked first, so a missing file gives a clear message instead
                    ' of a load exception.
                    errorMessage &= "Error, File not found looking for plugin file: " & vstrAssemblyName
                    Return Nothing
                End If

                Dim ass As System.Reflection.Assembly
                Try
                    ' Load the EXE file.
                    Dim stream As New System.IO.FileStream(FixPath(gpath & "\" & vstrAssemblyName), IO.FileMode.Open, IO.FileAccess.Read, IO.FileShare.ReadWrite)
                    Dim reader As New System.IO.BinaryReader(stream)
                    ' The whole file is read into memory and loaded from bytes. The file on disk
                    ' stays unlocked and can be replaced or deleted while the domain is alive, and
                    ' FileShare.ReadWrite allows other writers meanwhile.
                    Dim bwb As Byte() = reader.ReadBytes(Convert.ToInt32(stream.Length))
                    stream.Close()
                    reader.Close()

                    ' The current domain here is the temporary one, because this code runs inside
                    ' the Worker created there.
                    ass = AppDomain.CurrentDomain.Load(bwb)
                    ' The assembly must contain a class whose simple name is "HSPI". Its
                    ' Serializable attribute is reported through IsSerialized.
                    Dim at As Type = GetMethodAttributesForClass(ass, "HSPI")
                    If at Is Nothing Then Return Nothing

                    ' here we know if the assembly is anotaded as Serializable
                    If at.IsSerializable Then
                        IsSerialized = True
                    Else
                        IsSerialized = False
                    End If

                Catch ex As System.Reflection.ReflectionTypeLoadException
                    ' ReflectionTypeLoadException usually means a dependency could not be
                    ' resolved. Every loader exception is appended, so the log lists each missing
                    ' type.
                    errorMessage &= "Warning, Cannot load EXE file (possibly missing dependencies) " & vstrAssemblyName & ": " & ex.Message
                    'Get each loader exception and add it to the output message.
                    Try
                        For Each exSub As Exception In ex.LoaderExceptions
                            errorMessage &= "Warning, Error details with EXE " & vstrAssemblyName & ": " & exSub.Message
                        Next
                    Catch
                    End Try
                    Return Nothing
                Catch ex As System.BadImageFormatException
                    errorMessage &= "Error loading the plugin EXE: " & ex.Message
                    Return Nothing
                Catch ex As Exception
                    errorMessage &= "Warning, Cannot load EXE (possibly missing dependencies) " & vstrAssemblyName & ": " & ex.Message
                    Return Nothing
                End Try

                'Create an instance of the needed type
                Dim vobj As Object
                Try
                    ' Creates the type by its full name, for example "HSPI_Foo.HSPI", matching
                    ' case exactly. Assembly.CreateInstance returns Nothing when no such type
                    ' exists, which is handled below.
                    vobj = ass.CreateInstance(vstrClassName, False, Reflection.BindingFlags.CreateInstance, Nothing, vArgs, Nothing, Nothing)
                Catch ex As Exception
                    errorMessage &= "Error, Creating plugin instance: " & vstrAssemblyName & "->" & ex.Message & "->" & If(ex.InnerException IsNot Nothing, ex.InnerException.Message, "")
                    Return Nothing
                End Try

                If vobj Is Nothing Then
                    errorMessage &= "Error, Class not found in plugin EXE, maybe namespace is not correct,? Note filename is case sensitive!: " & vstrAssemblyName & " Class: " & vstrClassName & "->"
                    Return Nothing
                End If

                Return vobj
            End Function

            ''' <summary>
            ''' Finds a class by simple name in an assembly. The argument's runtime type name must
            ''' be one of three assembly type names; anything else is logged as an error. The first
            ''' class whose Name matches is returned, or Nothing.
            ''' </summary>
            Private Function GetMethodAttributesForClass(ByVal oObj As Object, ByVal class_name As String) As Type
                Dim VarType As Type = Nothing
                Dim oType() As Type = Nothing
                Dim vartyp As String = oObj.GetType.ToString()
                If vartyp <> "System.Reflection.RuntimeAssembly" And vartyp <> "System.Reflection.Assembly" And vartyp <> "System.Reflection.MonoAssembly" Then
                    WriteMon("Error", "Checking assembly, could not find proper class, did find: " & vartyp)
                    oType.SetValue(oObj, 0)
                Else
                    ' Walk through each type in the assembly looking for our class
                    Dim ass As System.Reflection.Assembly
                    ass = oObj
                    ' GetTypes can throw ReflectionTypeLoadException. LoadClassByName catches that
                    ' and reports each loader exception.
                    oType = ass.GetTypes
                End If

                If oType Is Nothing Then
                    Return Nothing
                End If

                For Each VarType In oType
                    If VarType.IsClass() Then
                        Dim t As String = "Class"
                        If VarType.Name = class_name Then
                            Return VarType
                        End If
                    End If
                Next VarType
                Return Nothing
            End Function
        End Class
        ''' <summary>
        ''' Serializable holder for what FindInterfaces needs to know about a plug-in. Process fills
        ''' it either from a Worker in a throwaway AppDomain, or FindInterfaces fills it directly
        ''' from a JSON descriptor.
        ''' </summary>
        <Serializable()>
        <System.Reflection.Obfuscation(Exclude:=True, ApplyToMembers:=True)>
        Private Class PluginAttributes
            Public filename As String = ""
            Public classname As String = ""
            Public plugname As String = ""

            Public comport As Boolean

            Public capabilites As Integer
            Public successful As Boolean
            Public pluginIsSerialized As Boolean

            Public accessLevel As Integer
            Public supportsMultipleInstances As Boolean
            Public supportsMultipleInstancesSingleEXE As Boolean
            Public HSOwned As Boolean

            Public ID As String = ""

            Private plugobj As Object
            Private gpath As String = ""
            Private errorMessage As String = ""


            Public Sub Process()

                'Create the new AppDomain.
                Dim newAppDomain As AppDomain = Nothing

                ' Run in a disposable AppDomain.
                Dim ads As New AppDomainSetup()

                Try
                    gpath = FixPath(gExePath)
                    ads.ApplicationBase = gpath
                    ' The configuration file name is the executable name plus ".config", for
                    ' example "HSPI_Foo.exe.config", the same file UninstallPlugin deletes.
                    If System.IO.File.Exists(FixPath(gpath & "\" & filename & ".config")) Then
                        ads.ConfigurationFile = FixPath(gpath & "\" & filename & ".config")
                    End If
                    ads.ApplicationName = "TemporaryAppDomain"
                    newAppDomain = AppDomain.CreateDomain("TemporaryAppDomain", Nothing, ads)

                    ' Create an instance of the Worker class using the helper assembly,  
                    ' and call the helper method.
                    Dim worker As Worker = CType(newAppDomain.CreateInstanceAndUnwrap(GetType(Worker).Assembly.FullName, GetType(Worker).FullName), Worker)
                    worker.gpath = gpath
                    worker.filename = filename
                    worker.classname = classname
                    worker.ProcessAssembly()

                    ' Set the attributes in this class based on the attributes.
                    comport = worker.comport
                    plugname = worker.plugname
                    capabilites = worker.capabilites
                    accessLevel = worker.accessLevel
                    supportsMultipleInstances = worker.supportsMultipleInstances
                    supportsMultipleInstancesSingleEXE = worker.supportsMultipleInstancesSingleEXE
                    successful = worker.successful
                    errorMessage = worker.errorMessage
                    ID = worker.ID

                    If errorMessage <> "" Then
                        WriteMon("Error", errorMessage)
                    End If

                    If worker.sHSOwned <> "" Then
                        ' The value is decrypted with a key made by joining the nine Global_Vars
                        ' fields in order. HSOwned becomes True only when the result equals the
                        ' plug-in name exactly.
                        Dim s As String = CryptoAPI.DecryptData(worker.sHSOwned, SyvoNia.Global_Vars.s1 & SyvoNia.Global_Vars.s2 & SyvoNia.Global_Vars.s3 & SyvoNia.Global_Vars.s4 & SyvoNia.Global_Vars.s5 & SyvoNia.Global_Vars.s6 & SyvoNia.Global_Vars.s7 & SyvoNia.Global_Vars.s8 & SyvoNia.Global_Vars.s9, "", "")
                        If s = plugname Then
                            HSOwned = True
                        End If
                    Else
                        HSOwned = False
                    End If


                Catch ex As System.IO.FileNotFoundException
                    successful = False
                    WriteMon("Error", "Examining properties on plugin (1) " & filename & ": " & ex.Message & "->" & ex.FileName)
                    ' Something went wrong.  
                    ' Probably due to the class not having the required function.
                    If Not newAppDomain Is Nothing Then
                        ' In this path the domain is unloaded here and the reference cleared, so
                        ' the common unload below is skipped.
                        AppDomain.Unload(newAppDomain)
                        newAppDomain = Nothing
                    End If
                Catch ex As Exception
                    successful = False
                    WriteMon("Error", "Examining properties on plugin (2) " & filename & ": " & ex.Message)
                    ' Something went wrong.  
                    ' Probably due to the class not having the required function.

                End Try

                ' Unload the AppDomain.
                If Not newAppDomain Is Nothing Then
                    ads = Nothing
                    ' Unloading the domain releases the plug-in assembly after a successful read
                    ' or a general error. Only the fields already copied into this object remain.
                    AppDomain.Unload(newAppDomain)
                    newAppDomain = Nothing
                End If

            End Sub

            Public Function getval() As Integer
                Return 1234
            End Function
        End Class

    End Class


End Namespace
