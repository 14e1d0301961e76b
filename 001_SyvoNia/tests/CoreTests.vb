Imports System.IO
Imports System.Net.Sockets
Imports System.Text
Imports System.Threading
Imports Scheduler
Imports Scheduler.Classes

' The server's core through its own code: settings in the INI files, users and rights, the licence
' check, the ASCII control port, devices and events kept across a restart, and the log store.

' The server keeps its state in shared globals (install root, user list, device list): one test at a time.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>A fresh install root (Config, Data, Logs) made the server's gExePath for one test.</summary>
Public Class CoreRoot
    Implements IDisposable

    ''' <summary>
    ''' A GUID in "N" format has 32 hex digits and no dashes, so each root gets its own folder name
    ''' and a folder left behind by an earlier run cannot clash with it.
    ''' </summary>
    Public ReadOnly Root As String = Path.Combine(Path.GetTempPath(), "core" & Guid.NewGuid.ToString("N"))

    ''' <summary>
    ''' Makes the three folders the tests expect, then points gExePath at the new root so later
    ''' settings, user and database calls resolve their files under it. Clearing the user list and
    ''' the current user stops users from an earlier test leaking into this one.
    ''' </summary>
    Public Sub New()
        For Each d In {"Config", "Data", "Logs"}
            Directory.CreateDirectory(Path.Combine(Root, d))
        Next
        Global_Vars2.gExePath = Root
        SyvoNia.Global_Lists.UserList.Clear()
        SyvoNia.Global_Vars.gCurrentUserObj = Nothing
    End Sub

    ''' <summary>
    ''' Joins the root with the given parts, so FileText("Config", "users.cfg") reads
    ''' Root/Config/users.cfg.
    ''' </summary>
    Public Function FileText(ParamArray parts() As String) As String
        Return File.ReadAllText(Path.Combine({Root}.Concat(parts).ToArray))
    End Function

    ''' <summary>
    ''' Clears the shared device and user lists before removing the folder. gExePath is left
    ''' pointing at the deleted root until the next CoreRoot sets it.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        Global_Lists.DeviceListSL.Clear()
        SyvoNia.Global_Lists.UserList.Clear()
        Try
            ' A failed delete, for example a file still held open by the server, is swallowed so
            ' cleanup cannot fail a test that has passed.
            Directory.Delete(Root, True)
        Catch
        End Try
    End Sub
End Class

Public Class CoreTests

    <Fact>
    Public Sub TheServerStartsInAFreshRootAndAnswersOnTheAsciiPort()
        Using r As New CoreRoot
            ' The ASCII port and the web port each come from a separate FreePort call, so the
            ' started server's two listeners get distinct ports.
            Dim port As Integer = TouchServerFixture.FreePort()
            File.WriteAllText(Path.Combine(r.Root, "Config", "settings.ini"), "[Settings]" & vbLf & "gWebSvrPort=" & TouchServerFixture.FreePort() & vbLf &
                "gMyHomeSeerEnabled=False" & vbLf & "gDisableFindService=True" & vbLf & "gEnableASCIIPort=True" & vbLf & "gASCIIPort=" & port & vbLf)
            Dim exe As String = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "SyvoNia.exe")
            ' The root folder is passed as the program's only argument, quoted so a path with
            ' spaces stays whole.
            Dim psi As New ProcessStartInfo("mono", """" & exe & """ """ & r.Root & """") With {.UseShellExecute = False, .RedirectStandardInput = True, .RedirectStandardOutput = True}
            ' MONO_IOMAP=all makes Mono map Windows-style paths, such as backslashes and case
            ' differences, onto the file system.
            psi.EnvironmentVariables("MONO_IOMAP") = "all"
            Using p As Process = Process.Start(psi)
                Try
                    ' Reading stdout asynchronously keeps the redirected pipe drained, so the
                    ' server cannot block on a full output buffer while the test waits on the
                    ' socket.
                    p.BeginOutputReadLine()
                    ' the ASCII port opens at the end of the start
                    Using c As TcpClient = Connect(port, 90)
                        ' default/default is the login made for a fresh install. After that login,
                        ' VR must report the same file version as the executable on disk.
                        Assert.Equal("ok", Ask(c, "AU,default,default"))
                        Assert.Equal(FileVersionInfo.GetVersionInfo(exe).FileVersion, Ask(c, "VR"))
                    End Using
                    Assert.Contains("Starting Now", File.ReadAllText(Path.Combine(r.Root, "Logs", "Startup.log")))
                    For Each d In {"Data", "html", "scripts", "Media"}
                        Assert.True(Directory.Exists(Path.Combine(r.Root, d)), d)
                    Next
                    Assert.True(File.Exists(Path.Combine(r.Root, "Config", "users.cfg")))
                Finally
                    ' Runs even when an assertion fails, so no server process outlives the test.
                    If Not p.HasExited Then p.Kill()
                End Try
            End Using
        End Using
    End Sub

    <Fact>
    Public Sub SettingsAreKeptInTheConfigFiles()
        Using r As New CoreRoot
            SyvoNia.Global_Utils.SaveConfigSetting("HomeSeer", "Settings", "gWebSvrPort", "8081")
            ' Writing the same key twice must update the existing line; the assertion below checks
            ' that only one gWebSvrPort line exists.
            SyvoNia.Global_Utils.SaveConfigSetting("HomeSeer", "Settings", "gWebSvrPort", "8082")
            ' This setting goes into a separate ini file. The lookup with GetConfigSetting further
            ' down therefore falls back to its default "none".
            SyvoNia.Global_Utils.SaveSettingWithFile("Cameras", "user_cam1", "bob", "velbeVan.ini")

            ' names are matched without regard to case; a key is written once
            Assert.Equal("8082", SyvoNia.Global_Utils.GetConfigSetting("", "settings", "GWEBSVRPORT", "80"))
            Assert.Single(r.FileText("Config", "settings.ini").Split({vbLf}, StringSplitOptions.None), Function(l) l.StartsWith("gWebSvrPort="))
            Assert.Equal("bob", SyvoNia.Global_Utils.GetSettingWithFile("", "Cameras", "user_cam1", "", "velbeVan.ini"))
            Assert.Equal("none", SyvoNia.Global_Utils.GetConfigSetting("", "Cameras", "user_cam1", "none"))

            ' The section is given in lower case here and still matches "[Settings]". Once the key
            ' is gone, the read returns its default of 80.
            SyvoNia.Global_Utils.DeleteSettingWithFile("settings", "gWebSvrPort")
            Assert.Equal("80", SyvoNia.Global_Utils.GetConfigSetting("", "Settings", "gWebSvrPort", "80"))
        End Using
    End Sub

    <Fact>
    Public Sub IniSectionsAreReadAndCleared()
        Using r As New CoreRoot
            ' Section A holds a value that itself contains "=" and is followed by a blank line,
            ' which checks how values are split and that blank lines are skipped.
            File.WriteAllText(Path.Combine(r.Root, "Config", "x.ini"), "[A]" & vbLf & "k1=v1" & vbLf & "k2=v=2" & vbLf & vbLf & "[B]" & vbLf & "k1=b" & vbLf)
            Dim ini As New SyvoNia.CiniFile With {.INIFile = r.Root & "\Config\x.ini"}
            ' The section is looked up as "a" against "[A]". The lines come back raw as key=value,
            ' and the blank line before [B] is not among them.
            Assert.Equal({"k1=v1", "k2=v=2"}, ini.GetSection("a"))
            ' Only the first "=" splits key from value, so k2 maps to "v=2", and the key is found
            ' as "K2".
            Assert.Equal("v=2", ini.GetSectionDict("A")("K2"))
            ini.WriteFile("A", "k3", "v3")
            ' Clearing removes k3, which was just written, along with the original keys, so the
            ' section reads back empty.
            ini.ClearSection("A")
            Assert.Empty(ini.GetSection("A"))
            ' Section B survives the clearing of A. A missing section reads as "".
            Assert.Equal("b", ini.GetFile("B", "k1"))
            Assert.Equal("", ini.GetFile("C", "k1"))
        End Using
    End Sub

    <Fact>
    Public Sub UsersAreKeptWithTheirPasswordsHiddenAndChecked()
        Using r As New CoreRoot
            ' no users.cfg: the default user is made and saved
            SyvoNia.Global_Utils.LoadUsers()
            Assert.True(File.Exists(Path.Combine(r.Root, "Config", "users.cfg")))
            Assert.True(SyvoNia.Global_Utils.CheckUser("default", "default"))

            SyvoNia.Global_Utils.AddUser(New Users With {.username = "anna", .password = "Secret7", .Rights = SyvoNia.USER_RIGHTS_NORMAL, .page_access = SyvoNia.VIEW_LOG_PAGE})
            SyvoNia.Global_Utils.AddUser(New Users With {.username = "off", .password = "x", .Rights = 0})
            ' A name whose first character lies outside ASCII, to check that it survives a save
            ' and load round trip.
            SyvoNia.Global_Utils.AddUser(New Users With {.username = ChrW(&H141) & "ucja", .password = "p", .Rights = SyvoNia.USER_RIGHTS_NORMAL})
            Dim saved As String = r.FileText("Config", "users.cfg")
            Assert.DoesNotContain("Secret7", saved)
            Assert.DoesNotContain(SyvoNia.Global_Utils.EncodeHex("Secret7"), saved)

            ' read back as at the next start
            SyvoNia.Global_Lists.UserList.Clear()
            SyvoNia.Global_Utils.LoadUsers()
            ' Four users: the default one plus the three added.
            Assert.Equal(4, SyvoNia.Global_Lists.UserList.Count)
            ' The user name matches in any case, while the password must match exactly; "secret7"
            ' is refused below.
            Assert.True(SyvoNia.Global_Utils.CheckUser("ANNA", "Secret7"))
            Assert.True(SyvoNia.Global_Utils.CheckUser(ChrW(&H141) & "ucja", "p"))
            Assert.False(SyvoNia.Global_Utils.CheckUser("anna", "secret7"))
            ' A user with rights 0 is refused even with the right password.
            Assert.False(SyvoNia.Global_Utils.CheckUser("off", "x"))
            Assert.True(SyvoNia.Global_Utils.CheckUserAccess(SyvoNia.USER_RIGHTS_NORMAL, "anna"))
            Assert.False(SyvoNia.Global_Utils.CheckUserAccess(SyvoNia.USER_RIGHTS_ADMIN, "anna"))
            Assert.True(SyvoNia.Global_Utils.CheckUserPageAccess("anna", Users.ePAGE_ACCESS.LOG_PAGE))
            Assert.False(SyvoNia.Global_Utils.CheckUserPageAccess("anna", Users.ePAGE_ACCESS.EVENTS_PAGE))
            ' The access list is split on "|", and "Anna" matches "anna" regardless of case.
            Assert.True(SyvoNia.Global_Utils.CheckUserHasAccess("anna", "bob|Anna"))
            Assert.False(SyvoNia.Global_Utils.CheckUserHasAccess("anna", "bob"))
        End Using
    End Sub

    <Fact>
    Public Sub AUsersFileWithABadLineIsLeftAsItIs()
        Using r As New CoreRoot
            SyvoNia.Global_Utils.LoadUsers()
            SyvoNia.Global_Utils.AddUser(New Users With {.username = "anna", .password = "a", .Rights = SyvoNia.USER_RIGHTS_NORMAL})
            SyvoNia.Global_Utils.AddUser(New Users With {.username = "bob", .password = "b", .Rights = SyvoNia.USER_RIGHTS_NORMAL})
            Dim lines = r.FileText("Config", "users.cfg").Split({vbCrLf, vbLf}, StringSplitOptions.RemoveEmptyEntries)
            ' Each user line begins with the UTF-8 hex of the name and a comma, which is how
            ' anna's and bob's lines are found.
            Dim anna = lines.First(Function(l) l.StartsWith(SyvoNia.Global_Utils.EncodeHexUTF8("anna") & ","))
            Dim bob = lines.First(Function(l) l.StartsWith(SyvoNia.Global_Utils.EncodeHexUTF8("bob") & ","))
            ' anna's line twice: the second one cannot be added
            Dim text As String = "3" & vbCrLf & anna & vbCrLf & anna & vbCrLf & bob & vbCrLf
            ' The count line says 3 but anna appears twice, so only two distinct users can load.
            File.WriteAllText(Path.Combine(r.Root, "Config", "users.cfg"), text)

            SyvoNia.Global_Lists.UserList.Clear()
            SyvoNia.Global_Utils.LoadUsers()
            ' Loading must not rewrite the file, so the text stays byte for byte as written,
            ' duplicate included.
            Assert.Equal(text, r.FileText("Config", "users.cfg"))
        End Using
    End Sub

    <Fact>
    Public Sub APrefixOfTwentyBitsKeepsOtherSubnetsOut()
        ' With a /20 prefix only the top four bits of the third octet count. 1 is 00000001 and 15
        ' is 00001111, both with top nibble 0000. 17 is 00010001, with top nibble 0001, so that
        ' address falls outside the subnet.
        Assert.True(SyvoNia.Global_Utils.SameSubnet("192.168.1.10", 20, "192.168.15.7"))
        Assert.False(SyvoNia.Global_Utils.SameSubnet("192.168.1.10", 20, "192.168.17.7"))
    End Sub

    <Fact>
    Public Sub ThePingChecksumTakesWordsWithTheTopBitSet()
        ' A single word 0x8000 sums to 0x8000, and its ones' complement is 0x7FFF.
        Assert.Equal(CUShort(&H7FFF), SyvoNia.MCheckSum.Calculate({CUShort(&H8000)}, 1))
    End Sub

    <Fact>
    Public Sub TheLicenceCheckRefuses()
        Dim sc As New SyvoNia.SC_Main
        Assert.False(sc.IsRegistered)
        Assert.False(sc.IsTrial)
        ' An unregistered instance reports licence id "0".
        Assert.Equal("0", sc.LicenseID)
        Dim raw As Boolean
        ' An internet registration attempt returns rrFail, and afterwards the status for "hs4" is
        ' NOT_REGISTERED.
        Assert.Equal(clsRegister.ProcessRegResponse.rrFail, clsRegister.DoRegisterInternet(eHSJSON_Action.RegisterHS3, "hs4", "12345", "pw", "", "", "", "", "", "", 0, raw, "", "", Nothing))
        Assert.NotEqual("", sc.RegistrationErrorString)
        Assert.Equal(HomeSeerAPI.Enums.REGISTRATION_MODES.NOT_REGISTERED, clsRegister.GetRegistrationStatus("hs4"))
    End Sub

    <Fact>
    Public Sub TheAsciiPortAnswersAnAuthorizedAdmin()
        Using r As New CoreRoot
            Dim port As Integer = TouchServerFixture.FreePort()
            File.WriteAllText(Path.Combine(r.Root, "Config", "settings.ini"), "[Settings]" & vbLf & "gASCIIPort=" & port & vbLf)
            SyvoNia.Global_Utils.AddUser(New Users With {.username = "admin", .password = "pw", .Rights = SyvoNia.USER_RIGHTS_ADMIN})
            SyvoNia.Global_Utils.AddUser(New Users With {.username = "guest", .password = "g", .Rights = SyvoNia.USER_RIGHTS_GUEST})
            ' The control port is started on its own, without the full server, and reads its port
            ' from the settings.ini written above.
            Dim ascii As New SyvoNia.ASCIIControl
            ascii.Init()
            Try
                Using c As TcpClient = Connect(port)
                    ' Order matters: GS is refused before login. Then a bad password, then a guest
                    ' without rights, then an admin who gets "ok". LO drops the login, so GS is
                    ' refused again.
                    Assert.Equal("error, not authorized", Ask(c, "GS"))
                    Assert.Equal("error, no user or bad pass", Ask(c, "AU,admin,bad"))
                    Assert.Equal("error, no rights", Ask(c, "AU,guest,g"))
                    Assert.Equal("ok", Ask(c, "AU,admin,pw"))
                    Assert.Equal("ok", Ask(c, "LO"))
                    Assert.Equal("error, not authorized", Ask(c, "GS"))
                End Using
            Finally
                ascii.Shutdown()
            End Try
        End Using
    End Sub

    <Fact>
    Public Sub DevicesAndEventsAreKeptAcrossARestart()
        Using r As New CoreRoot
            Global_Vars2.EventManager = New clsEventManager
            Global_Lists.DeviceListSL.Clear()
            SyvoNia.Global_Vars2.gInShutDown = False
            SyvoNia.Global_Vars2.hsiface = New hsapplication
            Dim db As New SyvoNia.JsonDatabase
            ' The database folder name must match the folder created under Data, and LoadConfig
            ' below reads it back by the same name.
            db.UpdateFolderName("core.json")
            Directory.CreateDirectory(Path.Combine(r.Root, "Data", "core.json"))

            Dim dv As New DeviceClass With {.HSName = "Lamp", .HSLocation = "Hall"}
            ' Adding the device assigns HSRef, which is used after the restart to find it again.
            Global_Utils.DV_Request(DeviceList_Request.Add_Device, dv)
            Dim g As New EventGroup With {.Group = "Lights"}
            Global_Vars2.EventManager.AddGroup(g)
            Dim ev As New EventClass With {.Name = "Night"}
            ' AddGroup has given the group its Ref, which links the event to "Lights" so GetEvent
            ' can find it by name and group.
            ev.SetEvGroup = g.Ref
            Global_Vars2.EventManager.AddEvent(ev, False)

            ' the save thread writes what is queued, and at shutdown everything left
            Dim th As Thread = Nothing
            db.SaveItemThreadInit(th)
            db.QueueDeviceSave(DBDoWhat.SaveConfig, dv)
            db.QueueEventSave(DBDoWhat.SaveAllEvents, 0)
            ' Raising gInShutDown before stopping the thread makes it write everything still
            ' queued. It is lowered again so later code runs in normal mode.
            SyvoNia.Global_Vars2.gInShutDown = True
            db.StopSaveItemThread(th)
            SyvoNia.Global_Vars2.gInShutDown = False

            ' the next start
            Global_Lists.DeviceListSL.Clear()
            Global_Vars2.EventManager = New clsEventManager
            ' A new database object and freshly cleared lists make this a real reload from disk,
            ' not a read of objects still in memory.
            Assert.True(New SyvoNia.JsonDatabase().LoadConfig("core.json", True))
            Dim back As DeviceClass = Global_Utils.GetDeviceByRef(dv.HSRef)
            Assert.NotNull(back)
            Assert.Equal("Lamp", back.HSName)
            Assert.Equal("Hall", back.HSLocation)
            Dim evBack As EventClass = Global_Vars2.EventManager.GetEvent("Night", "Lights")
            Assert.NotNull(evBack)
            ' the plugins' event summary: one that cannot be read comes back empty
            Assert.Equal("Night", SyvoNia.Global_Utils.Event_Info_Real(evBack.evRef).Event_Name)
            ' A Nothing trigger makes the event unreadable, and Event_Info_Real then returns
            ' Nothing. The trigger is removed again straight after the call.
            evBack.Triggers.Items.Add(Nothing)
            Dim unreadable = SyvoNia.Global_Utils.Event_Info_Real(evBack.evRef)
            evBack.Triggers.Items.Remove(Nothing)
            Assert.Null(unreadable)
            ' a plugin removes the lamp's delayed actions while one of them cannot be read: the call returns
            Dim delayed As New EventClass With {.Name = "Lamp (Delayed Action)"}
            ' An event whose name matches the lamp's delayed action, with an action that cannot be
            ' read.
            delayed.ConditionalActions(0).Actions.Add(Nothing)
            Global_Vars2.EventManager.AddEvent(delayed, False)
            ' A background thread with a 20 s join turns a hang into a test failure and does not
            ' keep the test process alive.
            Dim remover As New Thread(Sub() SyvoNia.Global_Vars2.hsiface.RemoveDelayedEvent(dv.HSRef, "")) With {.IsBackground = True}
            remover.Start()
            Assert.True(remover.Join(20000), "RemoveDelayedEvent did not return")
        End Using
    End Sub

    <Fact>
    Public Sub TheLogIsStoredAndFiltered()
        ' The loggers that earlier tests started keep flushing into the same log store; they pause
        ' while this one is checked (its own flush at shutdown does not).
        SyvoNia.Global_Vars.gPauseSystem = True
        Try
            Using r As New CoreRoot
                Dim f As String = Path.Combine(r.Root, "Logs", "log.hsd")
                SyvoNia.Global_Vars2.HSDBLog = New SyvoNia.AlvoTra.LogDatabase
                SyvoNia.Global_Vars2.HSDBLog.SetDB(f)
                SyvoNia.Global_Vars2.HSDBLog.CreateLogDB(f)
                ' Starting the app one minute back puts the entries added now after the start
                ' time, which the default filter uses as its lower bound.
                SyvoNia.SC_Main.AppStartDateTime = Now.AddMinutes(-1)
                Dim log As New SyvoNia.clsLogging(100000)
                log.Add(Now, "Error", "Disk full", "", 3, "Backup", 17, 0, 0)
                log.Add(Now, "Info", "All well", "", 0, "Backup", 0, 0, 0)
                log.Add(Now, "Warning", "Disk almost full", "", 0, "Energy", 0, 0, 0)
                ' Shutting down flushes the three entries into the store before they are queried.
                log.ShutdownLogging()

                ' the log page's default filter: everything since the start
                log.ClearFilter()
                Assert.Equal(3, log.GetDBLogDataMatch().Length)
                ' The Log_Type filter keeps only the Error entry.
                SyvoNia.Web_UI_Log_Globals.Log_Type = "Error"
                Dim found = log.GetDBLogDataMatch()
                Assert.Single(found)
                Assert.Equal("Disk full", found(0).LogText)
                log.ClearFilter()
                SyvoNia.Web_UI_Log_Globals.Log_Entry_Text = "full"
                SyvoNia.Web_UI_Log_Globals.Log_From = "Energy"
                ' Text "full" matches two entries and Log_From "Energy" matches one; both filters
                ' together leave one entry.
                Assert.Equal("Disk almost full", Assert.Single(log.GetDBLogDataMatch()).LogText)
            End Using
        Finally
            ' Resumes the other loggers even if an assertion failed.
            SyvoNia.Global_Vars.gPauseSystem = False
        End Try
    End Sub

    <Fact>
    Public Sub ACommandWithALongOutputGivesAllOfIt()
        Dim lc As New SyvoNia.Global_Utils.LinuxCommand
        ' A hundred thousand lines of output check that the full output is gathered. The 30 s wait
        ' turns a hang into a failure.
        Dim run = Tasks.Task.Run(Function() lc.Execute("seq", "100000"))
        Assert.True(run.Wait(30000))
        Assert.Equal(0, run.Result)
        ' The last line must be 100000, so the output was not cut short.
        Assert.EndsWith(vbLf & "100000", lc.StandardOutput.TrimEnd)
    End Sub

    Friend Shared Function Connect(port As Integer, Optional seconds As Integer = 10) As TcpClient
        ' Retries every 50 ms until the deadline and rethrows the socket error once it passes. The
        ' 5 s receive timeout keeps Ask from blocking forever on a silent server.
        Dim until As Date = Now.AddSeconds(seconds)
        Do
            Try
                Return New TcpClient("127.0.0.1", port) With {.ReceiveTimeout = 5000}
            Catch ex As SocketException
                If Now > until Then Throw
                Thread.Sleep(50)
            End Try
        Loop
    End Function

    ''' <summary>Sends a command line (ended by CR) and reads the reply line.</summary>
    Private Shared Function Ask(c As TcpClient, cmd As String) As String
        ' Commands are ASCII and end with CR.
        Dim b() As Byte = Encoding.ASCII.GetBytes(cmd & vbCr)
        c.GetStream.Write(b, 0, b.Length)
        Dim sb As New StringBuilder
        Dim one(0) As Byte
        Do
            ' Reads one byte at a time until LF or end of stream and drops CR. Each byte becomes
            ' one char, so only ASCII replies read correctly.
            If c.GetStream.Read(one, 0, 1) = 0 Then Exit Do
            If one(0) = 10 Then Exit Do
            If one(0) <> 13 Then sb.Append(ChrW(one(0)))
        Loop
        Return sb.ToString
    End Function
End Class
