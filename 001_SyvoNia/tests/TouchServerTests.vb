Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Text
Imports System.Threading

' The touch-panel server (Scheduler/VELBEVAN) over a real TCP connection on 127.0.0.1: lines are
' TYPE|id|cmd|parms ended by Chr(2), replies id|... and pushes NAME|... ended by Chr(2).

''' <summary>
''' One touch server for the class, in a fresh install root: a user, a lamp device with on/off
''' controls, an event, and a manual camera pointing at an in-process camera stand-in.
''' </summary>
Public Class TouchServerFixture
    Implements IDisposable

    ''' <summary>
    ''' A unique root per fixture keeps each fixture's velbeVan.ini separate.
    ''' </summary>
    Public ReadOnly Root As String = Path.Combine(Path.GetTempPath(), "touch" & Guid.NewGuid.ToString("N"))
    ''' <summary>
    ''' Both ports are picked as the fields are initialized, so they are known when the constructor
    ''' writes them into velbeVan.ini.
    ''' </summary>
    Public ReadOnly Port As Integer = FreePort()
    Public ReadOnly DiscoveryPort As Integer = FreeUdpPort()
    Public ReadOnly Camera As New CameraStandIn
    Public ReadOnly LampRef As Integer
    Public ReadOnly EventRef As Integer

    Public Sub New()
        Directory.CreateDirectory(Path.Combine(Root, "Config"))
        Directory.CreateDirectory(Path.Combine(Root, "Logs"))
        ' Manual camera keys end in "_" plus the camera name; Porch is given a snapshot address
        ' and only the pan-up-start and pan-down-start addresses.
        File.WriteAllText(Path.Combine(Root, "Config", "velbeVan.ini"),
            "[Settings]" & vbLf & "PortNumber=" & Port & vbLf & "CameraDiscoveryPort=" & DiscoveryPort & vbLf &
            "[Manual Cameras]" & vbLf &
            "url_Porch=" & Camera.Url & "snapshot.jpg" & vbLf &
            "guid_Porch=cam-porch" & vbLf &
            "urlpanupstart_Porch=" & Camera.Url & "up_start" & vbLf &
            "urlpandownstart_Porch=" & Camera.Url & "down_start" & vbLf)
        ' The server reads Config\velbeVan.ini under this root.
        Scheduler.Global_Vars2.gExePath = Root
        If Scheduler.Global_Vars2.EventManager Is Nothing Then Scheduler.Global_Vars2.EventManager = New Scheduler.Classes.clsEventManager
        SyvoNia.Global_Vars2.hsiface = New Scheduler.hsapplication
        ' The touch clients log in as tester with normal rights.
        SyvoNia.Global_Lists.UserList("tester") = New Scheduler.Users With {.username = "tester", .password = "pw", .Rights = SyvoNia.UserRights.USER_RIGHTS_NORMAL}

        Dim hs = SyvoNia.Global_Vars2.hsiface
        LampRef = hs.NewDeviceRef("Lamp")
        ' The Off pair at 0 and the On pair at 100 carry ControlUse _Off and _On, which are what
        ' setdevicevalue and the pushed status text rely on.
        Dim offPair As New HomeSeerAPI.VSVGPairs.VSPair(HomeSeerAPI.ePairStatusControl.Both) With {.PairType = HomeSeerAPI.VSVGPairs.VSVGPairType.SingleValue, .Value = 0, .Status = "Off", .ControlUse = HomeSeerAPI.ePairControlUse._Off}
        Dim onPair As New HomeSeerAPI.VSVGPairs.VSPair(HomeSeerAPI.ePairStatusControl.Both) With {.PairType = HomeSeerAPI.VSVGPairs.VSVGPairType.SingleValue, .Value = 100, .Status = "On", .ControlUse = HomeSeerAPI.ePairControlUse._On}
        hs.DeviceVSP_AddPair(LampRef, offPair)
        hs.DeviceVSP_AddPair(LampRef, onPair)
        ' names are unique in the event list, which other tests share
        EventRef = hs.NewEventGetRef("Evening " & Port, "Touch", "")
        ' the device executive carries device controls out, as the program's start has it (once: two would share its queue)
        If SyvoNia.Exec.ExecQ Is Nothing Then SyvoNia.Exec.InitExecThread()

        ' The server is created only after the devices, the event and the device executive exist,
        ' so the tests find them at once.
        SyvoNia.Global_Vars2.HST_Server = New Scheduler.VELBEVAN.HSTServer
        ' the listener starts on its own thread
        CoreTests.Connect(Port).Close()
    End Sub

    Public Shared Function FreePort() As Integer
        Dim l As New TcpListener(IPAddress.Loopback, 0)
        l.Start()
        Dim p As Integer = CType(l.LocalEndpoint, IPEndPoint).Port
        l.Stop()
        Return p
    End Function

    ''' <summary>
    ''' Disposing the UdpClient on return frees the UDP port for the server's camera discovery.
    ''' </summary>
    Public Shared Function FreeUdpPort() As Integer
        Using u As New UdpClient(New IPEndPoint(IPAddress.Loopback, 0))
            Return CType(u.Client.LocalEndPoint, IPEndPoint).Port
        End Using
    End Function

    ''' <summary>
    ''' The connection returned here has not sent CONNECT and is not logged in.
    ''' </summary>
    Public Function Connect() As TouchClient
        Return New TouchClient(Port)
    End Function

    ''' <summary>
    ''' A client that has sent CONNECT and logged in as tester.
    ''' </summary>
    Public Function LoggedIn() As TouchClient
        Dim c As New TouchClient(Port)
        ' A random six-character suffix gives each connection a panel name of its own; the
        ' password follows "::" after the user name.
        c.Ask("CONNECT|1|connect|Test:Panel" & Guid.NewGuid.ToString("N").Substring(0, 6))
        Assert.StartsWith("2|ok", c.Ask("COMMAND|2|authenticate|tester::pw"))
        Return c
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        ' The global is cleared after Shutdown so that a later fixture creates a fresh server.
        SyvoNia.Global_Vars2.HST_Server.Shutdown()
        SyvoNia.Global_Vars2.HST_Server = Nothing
        SyvoNia.Global_Lists.UserList.Remove("tester")
        Camera.Dispose()
    End Sub
End Class

''' <summary>
''' The camera stand-in for the tests: an HTTP server on 127.0.0.1 that serves a JPEG for
''' snapshot.jpg and records the pan commands it is sent (any other path).
''' </summary>
Public Class CameraStandIn
    Implements IDisposable

    ''' <summary>
    ''' HttpListener prefixes must end in "/", and the pan and snapshot paths are appended to this
    ''' Url.
    ''' </summary>
    Public ReadOnly Url As String = "http://127.0.0.1:" & TouchServerFixture.FreePort() & "/"
    Public ReadOnly Jpeg As Byte()
    ''' <summary>
    ''' Serve adds to this queue on its own thread while tests read it.
    ''' </summary>
    Public ReadOnly PanCommands As New Concurrent.ConcurrentQueue(Of String)
    Private ReadOnly Listener As New HttpListener

    Public Sub New()
        ' The one red pixel in an 8×6 bitmap is encoded once; tests compare the server's replies
        ' with the Base64 of exactly these bytes.
        Using bmp As New System.Drawing.Bitmap(8, 6), ms As New MemoryStream
            bmp.SetPixel(3, 2, System.Drawing.Color.Red)
            bmp.Save(ms, System.Drawing.Imaging.ImageFormat.Jpeg)
            Jpeg = ms.ToArray
        End Using
        Listener.Prefixes.Add(Url)
        Listener.Start()
        ' A background thread does not keep the test process running once the tests end.
        Dim th As New Thread(AddressOf Serve)
        th.IsBackground = True
        th.Start()
    End Sub

    ''' <summary>
    ''' Each request is answered in turn; after Close, GetContext throws, the exception is caught,
    ''' and the loop ends because IsListening is False.
    ''' </summary>
    Private Sub Serve()
        Do While Listener.IsListening
            Try
                Dim ctx As HttpListenerContext = Listener.GetContext()
                ' The path is trimmed of slashes, so "/up_start" is recorded as "up_start".
                Dim name As String = ctx.Request.Url.AbsolutePath.Trim("/"c)
                ' Every pan command is answered "OK"; only snapshot.jpg gets the JPEG bytes.
                Dim body As Byte() = Encoding.ASCII.GetBytes("OK")
                If name = "snapshot.jpg" Then
                    body = Jpeg
                    ctx.Response.ContentType = "image/jpeg"
                Else
                    PanCommands.Enqueue(name)
                End If
                ctx.Response.OutputStream.Write(body, 0, body.Length)
                ctx.Response.Close()
            Catch
            End Try
        Loop
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Listener.Close()
    End Sub
End Class

''' <summary>
''' A touch client: sends lines, and collects what the server sends, message by message.
''' </summary>
Public Class TouchClient
    Implements IDisposable

    ''' <summary>
    ''' Receive fills Messages; Nothing is added at the end as a marker that the connection closed.
    ''' </summary>
    Private ReadOnly Tcp As TcpClient
    Private ReadOnly Messages As New Concurrent.BlockingCollection(Of String)

    Public Sub New(ByVal port As Integer)
        Tcp = New TcpClient("127.0.0.1", port)
        Dim th As New Thread(AddressOf Receive)
        th.IsBackground = True
        th.Start()
    End Sub

    ''' <summary>
    ''' Bytes are decoded and split on Chr(2), and any unterminated tail stays pending: "1|ok" &amp;
    ''' Chr(2) &amp; "DEV" yields "1|ok" and keeps "DEV" for the next read.
    ''' </summary>
    Private Sub Receive()
        Dim buf(65535) As Byte
        Dim pending As New StringBuilder
        Try
            Do
                Dim n As Integer = Tcp.GetStream.Read(buf, 0, buf.Length)
                ' A read of zero bytes means the server closed the connection.
                If n = 0 Then Exit Do
                pending.Append(Encoding.UTF8.GetString(buf, 0, n))
                Dim s As String = pending.ToString
                Dim p As Integer = s.IndexOf(Chr(2))
                Do While p >= 0
                    Messages.Add(s.Substring(0, p))
                    s = s.Substring(p + 1)
                    p = s.IndexOf(Chr(2))
                Loop
                pending.Clear().Append(s)
            Loop
        Catch
        End Try
        ' Once reading stops, the end marker lets WaitFor return Nothing at once instead of
        ' waiting out its time.
        Messages.Add(Nothing)
    End Sub

    Public Sub Send(ByVal line As String)
        ' Every line sent is terminated by Chr(2), the same terminator the server's messages use.
        Dim b As Byte() = Encoding.UTF8.GetBytes(line & Chr(2))
        Tcp.GetStream.Write(b, 0, b.Length)
    End Sub

    ''' <summary>
    ''' The next message that satisfies the test (pushes in between are skipped); Nothing when
    ''' none came within the time.
    ''' </summary>
    Public Function WaitFor(ByVal test As Func(Of String, Boolean), Optional ByVal seconds As Integer = 10) As String
        ' Messages are taken in 200 ms slices so the deadline is checked; any that fail the test
        ' are consumed and lost to later calls.
        Dim until As Date = Now.AddSeconds(seconds)
        Dim m As String = Nothing
        Do While Now < until
            If Messages.TryTake(m, 200) Then
                ' Taking the end marker returns Nothing, and because it has been taken, a later
                ' call waits out its full time.
                If m Is Nothing Then Return Nothing
                If test(m) Then Return m
            End If
        Loop
        Return Nothing
    End Function

    ''' <summary>
    ''' Sends a line and returns the reply to its id.
    ''' </summary>
    Public Function Ask(ByVal line As String) As String
        ' The id is the second field, so "COMMAND|2|authenticate|…" waits for "2|"; the trailing
        ' "|" keeps id "1" from matching a reply "10|…".
        Dim id As String = line.Split("|"c)(1)
        Send(line)
        Return WaitFor(Function(m) m.StartsWith(id & "|"))
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        Tcp.Close()
    End Sub
End Class

''' <summary>
''' A music player of a plugin in the host's process: it counts the Play calls it gets and
''' plays the track it is given.
''' </summary>
Public Class PlayCounter
    Inherits System.Reflection.DispatchProxy

    ''' <summary>
    ''' Tests set these fields; Invoke counts Play calls and returns Playing and Entry when they are
    ''' asked for.
    ''' </summary>
    Public Plays As Integer
    Public Playing As HomeSeerAPI.Lib_Entry_Key
    Public Entry As HomeSeerAPI.Lib_Entry

    ''' <summary>
    ''' DispatchProxy routes every IMediaAPI_HS call here by method name; any method other than the
    ''' three handled returns Nothing.
    ''' </summary>
    Protected Overrides Function Invoke(targetMethod As Reflection.MethodInfo, args As Object()) As Object
        If targetMethod.Name = "Play" Then Plays += 1
        If targetMethod.Name = "CurrentlyPlaying" Then Return Playing
        If targetMethod.Name = "LibGetEntry" Then Return Entry
        Return Nothing
    End Function
End Class

''' <summary>A plugin with the music capability whose player is a PlayCounter.</summary>
Public Class MusicTestHolder
    Inherits Scheduler.PluginHolder

    ''' <summary>
    ''' Create builds an object that implements IMediaAPI_HS on top of a PlayCounter, so a test can
    ''' cast Player back to PlayCounter to read its counts.
    ''' </summary>
    Public ReadOnly Player As HomeSeerAPI.IMediaAPI_HS = System.Reflection.DispatchProxy.Create(Of HomeSeerAPI.IMediaAPI_HS, PlayCounter)()

    ''' <summary>
    ''' Reporting CA_Music is what makes the server count this holder among the music plugins.
    ''' </summary>
    Public Overrides Function LoadCapabilities() As Integer
        Return HomeSeerAPI.Enums.eCapabilities.CA_Music
    End Function
    Public Overrides Function GetInterface() As Object
        Return Player
    End Function
End Class

''' <summary>
''' One TouchServerFixture serves every test in this class; each test opens its own client
''' connections.
''' </summary>
Public Class TouchServerTests
    Implements IClassFixture(Of TouchServerFixture)

    Private ReadOnly F As TouchServerFixture

    Public Sub New(ByVal fixture As TouchServerFixture)
        F = fixture
    End Sub

    <Fact>
    Public Sub ConnectsAndLogsIn_BadPasswordRefused()
        Using c = F.Connect()
            ' Replies begin with the id of their request; a refused login is answered "Bad
            ' user/pass", and the connection can still log in afterwards.
            Assert.Equal("1|ok", c.Ask("CONNECT|1|connect|Test:Login"))
            Assert.Equal("2|Bad user/pass", c.Ask("COMMAND|2|authenticate|tester::wrong"))
            Assert.Equal("3|ok3", c.Ask("COMMAND|3|authenticate|tester::pw"))
        End Using
    End Sub

    <Fact>
    Public Sub CommandBeforeLogin_IsAnsweredUnauthorized()
        Using c = F.Connect()
            c.Ask("CONNECT|1|connect|Test:Anon")
            ' Before login, device commands are answered "Unauthorized", while getcameras still
            ' gets a reply.
            Assert.Equal("2|Unauthorized", c.Ask("COMMAND|2|getalldevices"))
            ' commands that need no login still work
            Assert.StartsWith("3|", c.Ask("COMMAND|3|getcameras"))
        End Using
    End Sub

    <Fact>
    Public Sub ListsDevices_SetsAValue_PushesTheChange()
        ' The second client is there only to receive the pushes that the first client's commands
        ' cause.
        Using c = F.LoggedIn(), other = F.LoggedIn()
            ' Substring(3) drops the "10|" prefix; records are separated by Chr(6) and fields by
            ' Chr(3), with the name in field 1 and the reference in field 4.
            Dim records = c.Ask("COMMAND|10|getalldevices").Substring(3).Split(Chr(6))
            Dim lamp = records.Select(Function(r) r.Split(Chr(3))).Single(Function(r) r.Length > 4 AndAlso r(4) = F.LampRef.ToString)
            Assert.Equal("Lamp", lamp(1))

            ' the control is carried out after the reply; every logged-in client hears of the
            ' change: ref, value, status, image
            Assert.Equal("11|OK", c.Ask("COMMAND|11|setdevicevalue|" & F.LampRef & "|100"))
            Dim push = other.WaitFor(Function(m) m.StartsWith("DEVICECHANGE|" & F.LampRef & Chr(3)))
            Assert.NotNull(push)
            ' The push's fields after "DEVICECHANGE|" are reference, value, status and image.
            Dim fields = push.Substring("DEVICECHANGE|".Length).Split(Chr(3))
            Assert.Equal("100", fields(1))
            Assert.Equal("On", fields(2))
            Assert.Equal("12|100", c.Ask("COMMAND|12|getdevicevalue|" & F.LampRef))

            ' setting what it already shows sends nothing more
            Assert.Equal("13|OK", c.Ask("COMMAND|13|setdevicevalue|" & F.LampRef & "|100"))
            Assert.Equal("14|OK", c.Ask("COMMAND|14|setdevicevalue|" & F.LampRef & "|0"))
            push = other.WaitFor(Function(m) m.StartsWith("DEVICECHANGE|" & F.LampRef & Chr(3)))
            Assert.Equal("0", push.Split(Chr(3))(1))
        End Using
    End Sub

    <Fact>
    Public Sub ALineWithoutParameters_GetsNoneFromTheLineBefore()
        Using c = F.LoggedIn()
            ' two lines in one write; the second names no device
            c.Send("COMMAND|15|getdevicevalue|" & F.LampRef & Chr(2) & "COMMAND|16|getdevicevalue")
            Assert.NotNull(c.WaitFor(Function(m) m.StartsWith("15|")))
            Assert.Equal("16|GetDeviceValue was given an invalid device reference parameter.", c.WaitFor(Function(m) m.StartsWith("16|")))
        End Using
    End Sub

    <Fact>
    Public Sub OnForADimmerWithoutAnOnControl_SetsItsTopLevel()
        Dim hs = SyvoNia.Global_Vars2.hsiface
        Dim dimmer As Integer = hs.NewDeviceRef("Dimmer")
        ' The dimmer has only a 0–99 dim range and no On control, so "on" is expected to set it to
        ' 99, the top of that range.
        hs.DeviceVSP_AddPair(dimmer, New HomeSeerAPI.VSVGPairs.VSPair(HomeSeerAPI.ePairStatusControl.Both) With {.PairType = HomeSeerAPI.VSVGPairs.VSVGPairType.Range, .RangeStart = 0, .RangeEnd = 99, .ControlUse = HomeSeerAPI.ePairControlUse._Dim})
        Using c = F.LoggedIn()
            Assert.Equal("17|OK", c.Ask("COMMAND|17|capihandlestatus|" & dimmer & "|on|0"))
            Assert.NotNull(c.WaitFor(Function(m) m.StartsWith("DEVICECHANGE|" & dimmer & Chr(3) & "99" & Chr(3))))
        End Using
    End Sub

    <Fact>
    Public Sub ADeviceStringChange_IsPushed()
        Dim kettle As Integer = SyvoNia.Global_Vars2.hsiface.NewDeviceRef("Kettle")
        Using c = F.LoggedIn()
            ' The push's third field carries the new device string.
            SyvoNia.Global_Vars2.hsiface.SetDeviceString(kettle, "Boiling", True)
            Dim push = c.WaitFor(Function(m) m.StartsWith("DEVICECHANGE|" & kettle & Chr(3)))
            Assert.NotNull(push)
            Assert.Equal("Boiling", push.Split(Chr(3))(2))
        End Using
    End Sub

    <Fact>
    Public Sub ListsAndTriggersEvents()
        Using c = F.LoggedIn()
            Dim records = c.Ask("COMMAND|20|getallevents").Substring(3).Split(Chr(6))
            ' Event records give the name in field 1, the group in field 2 and the reference in
            ' field 3.
            Dim ev = records.Select(Function(r) r.Split(Chr(3))).Single(Function(r) r.Length > 3 AndAlso r(3) = F.EventRef.ToString)
            Assert.Equal("Evening " & F.Port, ev(1))
            Assert.Equal("Touch", ev(2))

            Assert.Equal("21|OK", c.Ask("COMMAND|21|triggerevent|" & F.EventRef))
            ' A reference that is not a number is answered with text beginning "(3)".
            Assert.StartsWith("22|(3)", c.Ask("COMMAND|22|triggerevent|abc"))
        End Using
    End Sub

    <Fact>
    Public Sub GetsACameraImage_AndPansTheCamera()
        Using c = F.LoggedIn()
            Dim reply = c.Ask("COMMAND|30|getimage|CAMNAME=Porch")
            Assert.Equal("30|FILE" & Convert.ToBase64String(F.Camera.Jpeg), reply)
            Assert.Equal("31|NOTHING", c.Ask("COMMAND|31|getimage|CAMNAME=Garage"))

            ' the camera list carries the snapshot and pan addresses; a missing pan address is empty
            Dim cam = c.Ask("COMMAND|32|getcameras").Substring(3).Split(Chr(4)).Single(Function(r) r.StartsWith("Porch" & Chr(3))).Split(Chr(3))
            Assert.Equal({"Porch", F.Camera.Url & "snapshot.jpg", "", "", "", "", F.Camera.Url & "up_start", "", F.Camera.Url & "down_start", ""}, cam)

            Assert.Equal("33|OK", c.Ask("COMMAND|33|cameracommand|Porch|pan_up_start"))
            Assert.Contains("up_start", F.Camera.PanCommands)
            ' Porch has no pan-left-start address, so that command is answered with an error.
            Assert.StartsWith("34|Error", c.Ask("COMMAND|34|cameracommand|Porch|pan_left_start"))
        End Using
    End Sub

    <Fact>
    Public Sub ADiscoveredCameraIsListed_ItsImageAndPanGoToItsAddress()
        Dim uri As New Uri(F.Camera.Url)
        Dim announce As String = "{""mac"":""00:11:22:33:44:55"",""method"":""client.notifyDevInfo"",""params"":{""deviceInfo"":{""MachineName"":""Yard"",""HttpPort"":" & uri.Port & ",""IPv4Address"":{""IPAddress"":""127.0.0.1""}}}}"
        Using u As New UdpClient
            Dim b As Byte() = Encoding.UTF8.GetBytes(announce)
            u.Send(b, b.Length, "127.0.0.1", F.DiscoveryPort)
        End Using
        Using c = F.LoggedIn()
            Dim listed As Boolean = False
            ' Discovery runs on the server's own thread, so the list is polled up to ten times,
            ' 100 ms apart, each time with a new id.
            For i As Integer = 40 To 49
                If c.Ask("COMMAND|" & i & "|getcameras").Contains("Yard" & Chr(3)) Then listed = True : Exit For
                Thread.Sleep(100)
            Next
            Assert.True(listed)
            Assert.Equal("50|FILE" & Convert.ToBase64String(F.Camera.Jpeg), c.Ask("COMMAND|50|getimage|CAMNAME=Yard"))
            Assert.Equal("51|OK", c.Ask("COMMAND|51|cameracommand|Yard|pan_right_stop"))
            Assert.Contains("pan_right_stop", F.Camera.PanCommands)
        End Using
    End Sub
    <Fact>
    Public Sub APlayerCommand_ReachesTheNamedMusicPlugin()
        ' The plugins are registered under their name followed by ":" in IOobjs.
        Dim radios = {New MusicTestHolder With {.PluginName = "Radio0"}, New MusicTestHolder With {.PluginName = "Radio1"}}
        For Each r In radios
            Scheduler.PluginUtil.IOobjs(r.PluginName & ":") = r
        Next
        Try
            Using c = F.LoggedIn()
                ' The test expects the reply to begin with two plugins; plugin 2 is Radio1, as the
                ' Play counts below show.
                Assert.StartsWith("60|2|2|", c.Ask("COMMAND|60|musiccount"))
                ' plugin 2, player 1, command 1 (play)
                Assert.Equal("61|OK", c.Ask("COMMAND|61|playercommand|2|1|1"))
                Assert.Equal({0, 1}, radios.Select(Function(r) DirectCast(r.Player, PlayCounter).Plays))

                ' a "|" in the title, album or artist is sent as "/", so the status keeps its 19 fields
                Dim player = DirectCast(radios(1).Player, PlayCounter)
                player.Playing = New HomeSeerAPI.Lib_Entry_Key With {.Title = "Live | Unplugged"}
                player.Entry = New HomeSeerAPI.Lib_Entry With {.Album = "Side A|B", .Artist = "Him|Her"}
                ' Splitting on "|" gives the id plus 19 fields; fields 4 to 6 are the title, album
                ' and artist.
                Dim status = c.Ask("COMMAND|62|playerstatus|2|1").Split("|"c)
                Assert.Equal(20, status.Length)
                Assert.Equal({"Live / Unplugged", "Side A/B", "Him/Her"}, status.Skip(4).Take(3))

                ' enumerating the plugins again ends the poll timer of the player it replaces
                Dim oldTimer = DirectCast(Scheduler.VELBEVAN.MusicTimers("K1_1"), Scheduler.VELBEVAN.clsMusicTimers).MTimer
                Assert.StartsWith("63|2|2|", c.Ask("COMMAND|63|musiccount"))
                Dim polled As New ManualResetEventSlim
                AddHandler oldTimer.Elapsed, Sub() polled.Set()
                ' No Elapsed for 2.5 seconds shows that the replaced timer has stopped.
                Assert.False(polled.Wait(2500))
            End Using
        Finally
            ' The test plugins are removed and the plugins enumerated again, so later tests do not
            ' see them.
            Scheduler.PluginUtil.IOobjs.Remove("Radio0:")
            Scheduler.PluginUtil.IOobjs.Remove("Radio1:")
            Scheduler.VELBEVAN.Get_Music_Plugs()
        End Try
    End Sub


    <Fact>
    Public Sub APlaylistOfOneTrack_IsListed()
        Dim hold As New Scheduler.VELBEVAN.clsMusicAPIHold
        hold.Set_CurrentPlaylist = {New Scheduler.VELBEVAN.track_desc With {.name = "Song", .artist = "Him", .album = "Side", .length = "3:00"}}
        ' A single track gives a list of one entry whose fields are joined by Chr(5).
        Assert.Equal({"Song" & Chr(5) & "Him" & Chr(5) & "Side" & Chr(5) & "3:00" & Chr(5) & "0"}, hold.Get_CurrentPlaylist(1))
    End Sub

End Class

''' <summary>
''' This class builds its own fixture inside the test, because shutting the server down would break
''' the shared fixture of the other tests.
''' </summary>
Public Class TouchServerShutdownTests

    <Fact>
    Public Sub ShutdownTellsTheClientsToClose()
        Using f As New TouchServerFixture, c = f.LoggedIn()
            SyvoNia.Global_Vars2.HST_Server.Shutdown()
            ' On shutdown, each logged-in client is sent "CLOSE|"; the Nothing that follows is the
            ' end marker, showing that the connection was closed.
            Assert.Equal("CLOSE|", c.WaitFor(Function(m) m.StartsWith("CLOSE")))
            ' the server has closed the connection
            Assert.Null(c.WaitFor(Function(m) True))
        End Using
    End Sub
End Class
