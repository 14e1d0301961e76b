Imports System.IO
Imports System.IO.Compression
Imports System.Threading
Imports HomeSeerAPI.EnergyAPIModule
Imports Xunit

' The system services through the server's own code: energy records and graphs, backups and the
' restore at the next start, the plug-in updater from its local override files, zip archives,
' RSS feeds, the remote-access tunnel, the Linux system files, the resource texts, mail deletion,
' categories and the JSON device lists.

''' <summary>A fresh install root for one test: Config, Data, scripts, html and the updater folders.</summary>
Public Class ServicesRoot
    Implements IDisposable

    ''' <summary>
    ''' A unique folder under the temp path, so files left by one test cannot affect another.
    ''' </summary>
    Public ReadOnly Root As String = Path.Combine(Path.GetTempPath(), "svc" & Guid.NewGuid.ToString("N"))

    ''' <summary>
    ''' Lays out the folders and a settings file with only its section header, then points the
    ''' process-wide globals (exe path, script interface, settings INI) at this root; each new root
    ''' replaces what the previous one set.
    ''' </summary>
    Public Sub New()
        For Each d In {"Config", "Data", "Logs", "scripts", "html", "html/backups", "Updates4", "Updates4/Zips"}
            Directory.CreateDirectory(Path.Combine(Root, d))
        Next
        File.WriteAllText(Path.Combine(Root, "Config", "settings.ini"), "[Settings]" & vbLf)
        Scheduler.Global_Vars2.gExePath = Root
        SyvoNia.Global_Vars2.hsiface = New Scheduler.hsapplication
        SyvoNia.Global_Vars.gSettingsINI = New SyvoNia.CiniFile With {.INIFile = Path.Combine(Root, "Config", "settings.ini")}
    End Sub

    ''' <summary>
    ''' Checks the condition, then the clock, every 50 ms and throws TimeoutException once the given
    ''' seconds (20 by default) have passed; used for work the server finishes on its own threads.
    ''' </summary>
    Public Shared Sub WaitFor(cond As Func(Of Boolean), Optional seconds As Integer = 20)
        Dim until As Date = Now.AddSeconds(seconds)
        While Not cond()
            If Now > until Then Throw New TimeoutException("condition not met in " & seconds & " s")
            Thread.Sleep(50)
        End While
    End Sub

    ''' <summary>
    ''' Errors are ignored, for example when a file in the root is still open.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        Try
            Directory.Delete(Root, True)
        Catch
        End Try
    End Sub
End Class

''' <summary>
''' Its OnDeserialized callback sets the shared Built flag whenever an instance is rebuilt. The
''' tunnel test passes a serialized instance to the client and expects the flag to stay False;
''' nothing resets it.
''' </summary>
<Serializable>
Public Class NotATunnelMessage
    Public Shared Built As Boolean
    <Runtime.Serialization.OnDeserialized>
    Private Sub Done(c As Runtime.Serialization.StreamingContext)
        Built = True
    End Sub
End Class

Public Class ServicesTests

    <Fact>
    Public Sub EnergyIsRecordedPerIntervalAndDrawnAsAGraph()
        Using r As New ServicesRoot
            ' HSDBEnergy is cleared so the start creates a database inside this root instead of
            ' reusing one left by another test.
            SyvoNia.Global_Vars.gEnableEnergy = True
            SyvoNia.Global_Vars.gEnergySizeMB = 50
            SyvoNia.Global_Vars2.HSDBEnergy = Nothing
            SyvoNia.Global_Utils.StartUp_StartEnergy_Real()
            Dim hs = SyvoNia.Global_Vars2.hsiface
            Dim meter As Integer = hs.NewDeviceRef("Meter")
            Dim today As Date = Date.Today
            Dim yesterday As Date = today.AddDays(-1)
            ' Three records, all at rate 0.5: 2 over minutes 10 to 40 today, 3 over minutes 50 to
            ' 55 today, and 7 over hours 3 to 4 yesterday.
            Assert.True(hs.Energy_AddData(meter, New EnergyData(enumEnergyDirection.Consumed) With {.dvRef = meter, .Amount = 2, .Rate = 0.5, .Amount_Start = today.AddMinutes(10), .Amount_End = today.AddMinutes(40)}))
            Assert.True(hs.Energy_AddData(meter, New EnergyData(enumEnergyDirection.Consumed) With {.dvRef = meter, .Amount = 3, .Rate = 0.5, .Amount_Start = today.AddMinutes(50), .Amount_End = today.AddMinutes(55)}))
            Assert.True(hs.Energy_AddData(meter, New EnergyData(enumEnergyDirection.Consumed) With {.dvRef = meter, .Amount = 7, .Rate = 0.5, .Amount_Start = yesterday.AddHours(3), .Amount_End = yesterday.AddHours(4)}))
            Dim db = SyvoNia.Global_Vars2.HSDBEnergy
            ' The records are written in the background, so the test waits for all three detail
            ' rows before reading the graphs.
            ServicesRoot.WaitFor(Function() db.CountEnergyDetail() = 3)

            Dim day = db.GetGraphStat(SyvoNia.AlvoTra.EnergyDatabase.eGraphStat.Today, meter.ToString)
            ' Today's totals: 2 + 3 gives the key 5.0, and 5 × 0.5 gives the value 2.5.
            Assert.Equal(5.0, day.Keys(0))
            Assert.Equal(2.5F, day.Values(0))
            Dim before = db.GetGraphStat(SyvoNia.AlvoTra.EnergyDatabase.eGraphStat.Yesterday, meter.ToString)
            Assert.Equal(7.0, before.Keys(0))
            ' The range from yesterday to the end of today spans all three records.
            Assert.Equal(3, hs.Energy_GetArchiveData(meter, yesterday, today.AddDays(1)).Count)
            ' the default rate's text to a number: a minus sign is kept
            Assert.Equal(-1.5, CDbl(SyvoNia.Global_Utils.ToDouble("-1.5")))

            ' the default graph the new database is seeded with, drawn over the meter as the touch panels ask for it
            SyvoNia.Global_Vars.WebUIEnergyPage = New SyvoNia.WebUIEnergyPageBuilder("Energy")
            ' The drawn image takes exactly the requested width and height.
            Using img = hs.Energy_GetGraph(-1, meter.ToString, 320, 200, "")
                Assert.NotNull(img)
                Assert.Equal(320, img.Width)
                Assert.Equal(200, img.Height)
            End Using
        End Using
    End Sub

    <Fact>
    Public Sub GraphDataKeepsItsDatesAcrossASave()
        Using r As New ServicesRoot
            SyvoNia.Global_Vars.gEnableEnergy = True
            SyvoNia.Global_Vars.gEnergySizeMB = 50
            SyvoNia.Global_Vars2.HSDBEnergy = Nothing
            SyvoNia.Global_Utils.StartUp_StartEnergy_Real()
            Dim db = SyvoNia.Global_Vars2.HSDBEnergy
            ' SaveGraphData returns the new row's ID, and the dates read back through it must
            ' match to the second.
            Dim id As Integer = db.SaveGraphData(New EnergyGraphData With {.Name = "Week", .StartDate = New Date(2026, 3, 4, 5, 6, 7), .EndDate = New Date(2026, 3, 11, 5, 6, 7)})
            Dim back = db.GetGraphData(id)
            Assert.Equal(New Date(2026, 3, 4, 5, 6, 7), back.StartDate.Value)
            Assert.Equal(New Date(2026, 3, 11, 5, 6, 7), back.EndDate.Value)
            ' the start's check of a good file leaves no connection open
            Dim open As Long = Data.SQLite.SQLiteConnection.OpenCount - Data.SQLite.SQLiteConnection.CloseCount
            Assert.False(db.DB_Is_Malformed())
            ' An equal difference means every connection the check opened was closed again.
            Assert.Equal(open, Data.SQLite.SQLiteConnection.OpenCount - Data.SQLite.SQLiteConnection.CloseCount)
        End Using
    End Sub

    <Fact>
    Public Sub AsciiPortAnswersTwoCommandsSentInOneWrite()
        Using r As New CoreRoot
            ' The free port goes into the settings the ASCII interface reads at Init, and the
            ' admin user lets the AU command log in.
            Dim port As Integer = TouchServerFixture.FreePort()
            File.WriteAllText(Path.Combine(r.Root, "Config", "settings.ini"), "[Settings]" & vbLf & "gASCIIPort=" & port & vbLf)
            SyvoNia.Global_Utils.AddUser(New Scheduler.Users With {.username = "admin", .password = "pw", .Rights = SyvoNia.USER_RIGHTS_ADMIN})
            Dim ascii As New SyvoNia.ASCIIControl
            ascii.Init()
            Try
                Using c As Net.Sockets.TcpClient = CoreTests.Connect(port)
                    ' Both commands, each ended by CR, arrive in one write; two "ok" lines show
                    ' the server splits a single received buffer into separate commands.
                    Dim b() As Byte = Text.Encoding.ASCII.GetBytes("AU,admin,pw" & vbCr & "LO" & vbCr)
                    c.GetStream.Write(b, 0, b.Length)
                    Using rd As New StreamReader(c.GetStream, Text.Encoding.ASCII)
                        Assert.Equal("ok", rd.ReadLine())
                        Assert.Equal("ok", rd.ReadLine())
                    End Using
                End Using
            Finally
                ' Shutdown sits in Finally so the listening port is released even when an assert
                ' fails.
                ascii.Shutdown()
            End Try
        End Using
    End Sub

    <Fact>
    Public Sub TheLogGivesItsHighestEntryID()
        SyvoNia.Global_Vars.gPauseSystem = True
        Try
            Using r As New CoreRoot
                Dim f As String = Path.Combine(r.Root, "Logs", "log.hsd")
                SyvoNia.Global_Vars2.HSDBLog = New SyvoNia.AlvoTra.LogDatabase
                SyvoNia.Global_Vars2.HSDBLog.SetDB(f)
                SyvoNia.Global_Vars2.HSDBLog.CreateLogDB(f)
                Dim log As New SyvoNia.clsLogging(100000)
                log.Add(Now, "Info", "One", "", 0, "Backup", 0, 0, 0)
                log.Add(Now, "Info", "Two", "", 0, "Backup", 0, 0, 0)
                log.ShutdownLogging()
                ' Checked after ShutdownLogging; ">=" allows for other entries written to the new
                ' log besides these two.
                Assert.True(SyvoNia.Global_Vars2.HSDBLog.GetLogLastID() >= 2)
            End Using
        Finally
            ' Reset in Finally so later tests do not run with the flag still set.
            SyvoNia.Global_Vars.gPauseSystem = False
        End Try
    End Sub

    <Fact>
    Public Sub BackupIsMadeListedAndRestoredAtTheNextStart()
        Using r As New ServicesRoot
            ' Known contents before the backup; devices.json is changed afterwards so the restore
            ' can be seen to bring it back.
            File.WriteAllText(Path.Combine(r.Root, "Data", "devices.json"), "original")
            File.WriteAllText(Path.Combine(r.Root, "scripts", "startup.vb"), "script")
            SyvoNia.BackupManager.Init()
            SyvoNia.BackupManager.backup_status = ""
            ' An empty return means the backup was started; it runs in the background, so the
            ' status is polled for up to 60 s until it reads "Completed OK" or begins with
            ' "Failed".
            Assert.Equal("", SyvoNia.BackupManager.BackupConfigStart(True))
            ServicesRoot.WaitFor(Function() SyvoNia.BackupManager.backup_status = "Completed OK" OrElse SyvoNia.BackupManager.backup_status.StartsWith("Failed"), 60)
            Assert.Equal("Completed OK", SyvoNia.BackupManager.backup_status)

            ' Today's list must hold exactly this one backup, and its file must sit in
            ' html/backups.
            Dim listed = SyvoNia.BackupManager.GetRestoreList(Date.Today)
            Assert.Single(listed)
            Assert.True(File.Exists(Path.Combine(r.Root, "html", "backups", listed(0).restore_file)))

            File.WriteAllText(Path.Combine(r.Root, "Data", "devices.json"), "changed after the backup")
            SyvoNia.BackupManager.RestorePrep(listed(0).restore_file)
            ' Preparation also runs in the background and ends either at progress 100 or with an
            ' error text.
            ServicesRoot.WaitFor(Function() SyvoNia.BackupManager.restore_prep_progress = 100 OrElse SyvoNia.BackupManager.restore_error <> "")
            Assert.Equal("", SyvoNia.BackupManager.restore_error)

            ' the next start applies the prepared restore before it reads the settings
            Dim start = GetType(SyvoNia.SC_Main).GetMethod("StartUp_CheckRestore", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance)
            ' StartUp_CheckRestore is a private instance method, so it is reached by reflection on
            ' a new SC_Main. Afterwards devices.json holds its backed-up text again and the
            ' RestoreConfig folder is gone.
            start.Invoke(New SyvoNia.SC_Main, Nothing)
            Assert.Equal("original", File.ReadAllText(Path.Combine(r.Root, "Data", "devices.json")))
            Assert.False(Directory.Exists(Path.Combine(r.Root, "RestoreConfig")))
        End Using
    End Sub

    <Fact>
    Public Sub PluginUpdateIsInstalledFromTheLocalOverride()
        Using r As New ServicesRoot
            ' the package: a plug-in file and the install.txt that copies it into the root
            Dim pkg As String = Path.Combine(r.Root, "pkg")
            Directory.CreateDirectory(pkg)
            File.WriteAllText(Path.Combine(pkg, "HSPI_Sample.txt"), "sample plug-in 1.2")
            File.WriteAllText(Path.Combine(pkg, "install.txt"), "HSPI_Sample.txt,.,0" & vbCrLf)
            ZipFile.CreateFromDirectory(pkg, Path.Combine(r.Root, "sample.zip"))
            ' The current directory is set to the root so the updater finds these override files
            ' and sample.zip by relative path; it is restored in Finally because it is
            ' process-wide.
            File.WriteAllText(Path.Combine(r.Root, "updater_override.txt"), "Updates File,1,0,0" & vbCr)
            File.WriteAllText(Path.Combine(r.Root, "updater_override.json"),
                "{""Version"":""4.0.0.0"",""Packages"":[{""PackageName"":""Sample"",""EXEFile"":""HSPI_Sample.exe"",""ID"":""sample"",""Version"":""1.2.0.0"",""UC"":63,""ZipFile"":""sample.zip""}]}")
            Dim cwd As String = Environment.CurrentDirectory
            Environment.CurrentDirectory = r.Root
            Try
                SyvoNia.UpdaterV2.DownloadUpdates()
                ' The override JSON lists one package, so Single succeeds only if it was read
                ' whole.
                Assert.Equal("Sample", SyvoNia.UpdaterV2.UpdaterPackages.Packages.Single().PackageName)
                ' Installs by package ID and version; the result is checked through the copied
                ' file's content.
                SyvoNia.UpdaterV2.DownloadAndInstall("sample", "1.2.0.0")
            Finally
                Environment.CurrentDirectory = cwd
            End Try
            Assert.Equal("sample plug-in 1.2", File.ReadAllText(Path.Combine(r.Root, "HSPI_Sample.txt")))
        End Using
    End Sub

    <Fact>
    Public Sub FolderIsZippedAndUnzippedThroughTheScriptApi()
        Using r As New ServicesRoot
            Dim src As String = Path.Combine(r.Root, "media")
            Directory.CreateDirectory(Path.Combine(src, "sounds"))
            File.WriteAllText(Path.Combine(src, "a.txt"), "alpha")
            File.WriteAllText(Path.Combine(src, "sounds", "b.txt"), "beta")
            Dim hs = SyvoNia.Global_Vars2.hsiface
            Dim zipName As String = Path.Combine(r.Root, "media.zip")
            ' Both calls return "" on success; the file in the subfolder shows that nested paths
            ' survive the round trip.
            Assert.Equal("", hs.ZipEx(src, zipName, 6, "", True, False))
            Dim dest As String = Path.Combine(r.Root, "out")
            Assert.Equal("", hs.UnZipEx(zipName, dest, False, True, ""))
            Assert.Equal("alpha", File.ReadAllText(Path.Combine(dest, "a.txt")))
            Assert.Equal("beta", File.ReadAllText(Path.Combine(dest, "sounds", "b.txt")))
        End Using
    End Sub

    <Fact>
    Public Sub RssFeedIsFetchedAndParsed()
        Dim feed As String = "<?xml version=""1.0""?><rss version=""2.0""><channel><title>Weather</title>" &
            "<item><title>Monday</title><description>Sunny</description></item>" &
            "<item><title>Tuesday</title><description>Rain</description></item></channel></rss>"
        ' The feed server answers any path, so "/feed.xml" is arbitrary.
        Using server As LocalServer = LocalServer.Feed(feed)
            Dim wr As New SyvoNia.clsWebRetrieval With {.Host = "127.0.0.1", .Port = server.Port, .WebPage = "/feed.xml"}
            ' GetURL returns before the page arrives; Finished is polled, after which ReturnValue
            ' holds the response text.
            wr.GetURL()
            ServicesRoot.WaitFor(Function() wr.Finished)
            Dim text As String = CStr(wr.ReturnValue)
            Assert.Contains("<rss", text)
            Using parser As New SyvoNia.clsRSSParser
                ' each item is a table of its own, numbered in feed order
                Dim ds As DataSet = parser.ProcessData(text)
                ' Tables are named as element and index, as in "channel:0" and "item:1".
                Assert.Equal("Weather", CStr(ds.Tables("channel:0").Rows(0)("title")))
                Assert.Equal("Sunny", CStr(ds.Tables("item:0").Rows(0)("description")))
                Assert.Equal("Rain", CStr(ds.Tables("item:1").Rows(0)("description")))
            End Using
        End Using
    End Sub

    <Fact>
    Public Sub TunnelRegistersAndIsAnsweredButTheLicenceGateKeepsItClosed()
        Using r As New ServicesRoot, relay As New TunnelRelayStandIn
            ' the relay exchange itself: REGISTER_OK, the system's registration, a JSON request
            If SyvoNia.Global_Vars2.gHSPI Is Nothing Then SyvoNia.Global_Vars2.gHSPI = New SyvoNia.clsHSPI
            Dim ci As New SyvoNia.ConnectionInfo
            ci.ConnectNow(Net.IPAddress.Loopback, relay.Port)
            ' The relay sends REGISTER_OK unprompted and the client then sends REGISTER, so the
            ' test waits for both sides before asking anything.
            ServicesRoot.WaitFor(Function() ci.RegisteredLicenseOK AndAlso relay.RegisterData IsNot Nothing)
            Assert.StartsWith("0|", relay.RegisterData)
            ci.SubscriptionRequest(True)
            ' The name and tunnel server come from the relay's fixed plan, showing that the client
            ' parsed the reply's response_json.
            Assert.Equal("Stand-in plan", ci.SubscriptionReturn.Name)
            Assert.Equal("127.0.0.1", ci.SubscriptionReturn.TunnelServer)
            ' a frame that holds another type is not built
            Dim frame As New MemoryStream
            Dim bf As New Runtime.Serialization.Formatters.Binary.BinaryFormatter
            bf.Serialize(frame, New NotATunnelMessage)
            ' Raw bytes of another serialized type are handed to the client's frame handler; Built
            ' staying False means no instance was rebuilt.
            ci.ProcessTunnelData(frame.ToArray, ci)
            Assert.False(NotATunnelMessage.Built)
            ci.Close()

            ' the client of the service refuses to connect without a licence ID
            Dim before As Integer = relay.Connections
            Dim client As New SyvoNia.MYHS_Client With {.ServerAddress = "127.0.0.1", .portnum = relay.Port}
            Assert.False(client.Connect())
            Thread.Sleep(200)
            Assert.Equal(before, relay.Connections)
        End Using
    End Sub

    <Fact>
    Public Sub TimeZoneIsWrittenBelowTheConfiguredSystemFolder()
        Using r As New ServicesRoot
            Dim sys As String = Path.Combine(r.Root, "sys")
            Directory.CreateDirectory(Path.Combine(sys, "etc"))
            File.WriteAllText(Path.Combine(r.Root, "Config", "settings.ini"), "[Settings]" & vbLf & "gLinuxSystemRoot=" & sys & vbLf)
            Assert.Equal(sys, SyvoNia.LinuxNetwork.SysRoot) ' checked first: nothing may reach this machine's /etc
            ' The name is written to etc/timezone, and etc/localtime becomes a copy of the
            ' machine's zoneinfo file for that zone, so the test needs that file to exist under
            ' /usr/share/zoneinfo.
            SyvoNia.LinuxNetwork.PostTimeZoneChange("gLocationTimeZone", "Europe/Paris", True, Nothing)
            Assert.Equal("Europe/Paris", File.ReadAllText(Path.Combine(sys, "etc", "timezone")))
            Assert.Equal(File.ReadAllBytes("/usr/share/zoneinfo/Europe/Paris"), File.ReadAllBytes(Path.Combine(sys, "etc", "localtime")))
        End Using
    End Sub

    <Fact>
    Public Sub ResourceTextsAreLookedUpByTag()
        Dim rm As New SyvoNia.HSResCode(New Globalization.CultureInfo("en-US"))
        ' The lookup goes by the tag as spelled, which differs in case from the returned text.
        Assert.Equal("Unauthorized", rm.GS("UnAuthorized"))
    End Sub

    <Fact>
    Public Sub MailDeleteRemovesTheListedMessageAfterAnotherLeftTheServer()
        ' The server holds u2 and u3 only, as messages 1 and 2.
        Dim box As New List(Of (Uid As String, Raw As String)) From {("u2", "Subject: two" & vbCrLf & vbCrLf & "2" & vbCrLf), ("u3", "Subject: three" & vbCrLf & vbCrLf & "3" & vbCrLf)}
        Using r As New ServicesRoot, pop = LocalServer.Pop3(box)
            SyvoNia.Global_Vars.gEmailUseGmail = False
            SyvoNia.Global_Vars.gPOPServer = "127.0.0.1:" & pop.Port
            SyvoNia.Global_Vars.gPOPUsername = "me"
            SyvoNia.Global_Vars.gPOPPassword = "pw"
            ' the list still holds u1, which left the server after the last check
            Dim pm As New SyvoNia.clsPOPMail
            For Each u As String In {"u1", "u2", "u3"}
                pm.gmlist.Add("K" & u, New Scheduler.Classes.eMailEntry With {.UID = u})
            Next
            pm.MessageDelete(1)
            Assert.Equal("u3", box.Single.Uid)
        End Using
    End Sub

    <Fact>
    Public Sub RenamingACategoryToANameInUseKeepsBothCategories()
        Using r As New ServicesRoot
            Dim cm As New SyvoNia.clsCategoryManager
            Dim lights As String = cm.AddCategoryByName("Lights")
            cm.AddCategoryByName("Lamps")
            ' Both renames into a name already in use return False, whether the category is found
            ' by name or by GUID.
            Assert.False(cm.RenameCategoryUsingName("Lights", "Lamps"))
            ' The GUID returned for "Lights" selects the category to rename to "Lamps".
            Assert.False(cm.RenameCategoryUsingGUID("Lamps", lights))
            Assert.Equal({"Lamps", "Lights"}, cm.GetAllCategories())
        End Using
    End Sub

    <Fact>
    Public Sub TheJsonDeviceListsHoldOnlyTheDevicesTheUserMayUse()
        Using r As New ServicesRoot
            Dim hs = SyvoNia.Global_Vars2.hsiface
            Dim open As Integer = hs.NewDeviceRef("Hall lamp")
            Dim closed As Integer = hs.NewDeviceRef("Safe lock")
            For Each d As Integer In {open, closed}
                ' Each device gets one value pair (0, "Off") usable for status and control, so it
                ' has something to list.
                hs.DeviceVSP_AddPair(d, New HomeSeerAPI.VSVGPairs.VSPair(HomeSeerAPI.ePairStatusControl.Both) With {.PairType = HomeSeerAPI.VSVGPairs.VSVGPairType.SingleValue, .Value = 0, .Status = "Off"})
            Next
            ' Only the second device is limited to the admin user, while both lists are requested
            ' as "guest".
            Scheduler.Global_Lists.DeviceListSL("K" & closed).HSUserAccess = "admin"
            Dim controls As String = SyvoNia.clsJSON.JSONGetControl("all", HomeSeerAPI.ePairControlUse.Not_Specified, "guest", "pw", True)
            Dim status As String = SyvoNia.clsJSON.JSONGetDeviceStatus("all", "", "", False, "guest", "pw", True, False, False, True, "")
            For Each json As String In {controls, status}
                ' The trailing comma keeps "ref":1 from matching "ref":12.
                Assert.Contains("""ref"":" & open & ",", json)
                Assert.DoesNotContain("""ref"":" & closed & ",", json)
            Next
        End Using
    End Sub

    ''' <summary>A stream a zip writer cannot go back in, so it writes each entry's sizes after its data.</summary>
    Private Class ForwardOnlyStream
        Inherits MemoryStream
        ''' <summary>
        ''' ZipArchive checks CanSeek, so this override alone switches it to streaming writes, while
        ''' the MemoryStream still keeps every byte for ToArray.
        ''' </summary>
        Public Overrides ReadOnly Property CanSeek As Boolean
            Get
                Return False
            End Get
        End Property
    End Class

    <Fact>
    Public Sub AnEntryWithItsSizesAfterTheDataIsUnzippedWhole()
        Using r As New ServicesRoot
            Dim body As New String("x"c, 300000)
            Dim ms As New ForwardOnlyStream
            ' leaveOpen True keeps ms usable after the archive is disposed, and disposal is what
            ' writes the central directory.
            Using za As New ZipArchive(ms, ZipArchiveMode.Create, True), w As New StreamWriter(za.CreateEntry("big.txt").Open())
                w.Write(body)
            End Using
            Dim zipName As String = Path.Combine(r.Root, "big.zip")
            File.WriteAllBytes(zipName, ms.ToArray())
            ' The relative target "out" is read back under the install root, and the text must
            ' come back at its full 300000 characters.
            Assert.Equal("", SyvoNia.Global_Vars2.hsiface.UnZipEx(zipName, "out", False, True, ""))
            Assert.Equal(body, File.ReadAllText(Path.Combine(r.Root, "out", "big.txt")))
        End Using
    End Sub

End Class
