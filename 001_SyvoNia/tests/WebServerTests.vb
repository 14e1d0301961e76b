Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Text
Imports System.Threading

' The built-in web server over HTTP on 127.0.0.1 (the licence gate, static files), and from behind the
' gate, as the server hands a request on: a post-back's reply, the JSON API and the page rights.

''' <summary>
''' One web server for the class, in a fresh install root with the html tree that ships (its pages and
''' includes) and one style sheet, bound to 127.0.0.1 on a free port as the settings give it.
''' </summary>
Public Class WebServerFixture
    Implements IDisposable

    ''' <summary>
    ''' A fresh folder under the temp path for each fixture instance; the "N" format gives the GUID
    ''' as bare hex digits, so two runs never share an install root.
    ''' </summary>
    Public ReadOnly Root As String = Path.Combine(Path.GetTempPath(), "web" & Guid.NewGuid.ToString("N"))
    Public ReadOnly Port As Integer = TouchServerFixture.FreePort()
    ''' <summary>
    ''' The exact bytes of the style sheet the static-file test checks; it is 29 characters long,
    ''' the total that appears in the Content-Range header.
    ''' </summary>
    Public ReadOnly Css As String = "body{color:red}/*0123456789*/"

    Public Sub New()
        ' The install layout the server expects under its root, made before anything is copied or
        ' written into it.
        For Each d In {"Config", "Data", "Logs", Path.Combine("html", "css")}
            Directory.CreateDirectory(Path.Combine(Root, d))
        Next
        ' Copies every shipped .html page and include, keeping its path below the test's base
        ' folder, so the pages resolve their includes as they would in a real install.
        For Each f In Directory.GetFiles(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "html"), "*.html", SearchOption.AllDirectories)
            ' The substring drops the base folder prefix, and TrimStart removes a leading
            ' separator; otherwise Path.Combine would treat the rest as rooted and return it in
            ' place of a path under Root.
            Dim dest As String = Path.Combine(Root, f.Substring(AppDomain.CurrentDomain.BaseDirectory.Length).TrimStart(Path.DirectorySeparatorChar))
            ' File.Copy does not create folders, so each page's subfolder is made first.
            Directory.CreateDirectory(Path.GetDirectoryName(dest))
            ' Copies without overwrite; this cannot clash because Root is new and each source path
            ' is distinct.
            File.Copy(f, dest)
        Next
        ' Written after the copy loop, so the test's style sheet is the only file in html/css.
        File.WriteAllText(Path.Combine(Root, "html", "css", "t.css"), Css)
        ' no port entry: the server listens on gWebSvrPort and writes it there
        File.WriteAllText(Path.Combine(Root, "Config", "settings.ini"), "[Settings]" & vbLf & "gServerAddressBind=127.0.0.1" & vbLf & "gUpdateServerURL=http://127.0.0.1:" & Port & "/updates4/" & vbLf)
        ' The globals are set before the server is built or started, because the server and the
        ' pages read the root, settings file and port from them.
        Scheduler.Global_Vars2.gExePath = Root
        SyvoNia.Global_Vars.gSettingsINI = New SyvoNia.CiniFile With {.INIFile = Path.Combine(Root, "Config", "settings.ini")}
        SyvoNia.Global_Vars.gWebSvrPort = Port
        SyvoNia.Global_Vars.gUPNPDiscoverEnabled = False
        SyvoNia.Global_Vars.gDisplayRegistrationPage = False
        ' what the start makes before the pages run
        If Scheduler.Global_Vars2.EventManager Is Nothing Then Scheduler.Global_Vars2.EventManager = New Scheduler.Classes.clsEventManager
        If SyvoNia.Global_Vars2.RM Is Nothing Then SyvoNia.Global_Vars2.RM = New SyvoNia.HSResCode(Globalization.CultureInfo.CurrentUICulture)
        If SyvoNia.Global_Vars2.HSDB Is Nothing Then SyvoNia.Global_Vars2.HSDB = New SyvoNia.JsonDatabase
        SyvoNia.Trigger.StartEventThreads()
        If SyvoNia.Exec.ExecQ Is Nothing Then SyvoNia.Exec.InitExecThread()
        If SyvoNia.Global_Vars.WebUIJSONPage Is Nothing Then SyvoNia.Global_Vars.WebUIJSONPage = New SyvoNia.Web_UI_JSON("json")
        ' The admin account with password "pw" that the Basic-auth and JSON tests log in with;
        ' Dispose removes it again.
        SyvoNia.Global_Lists.UserList("admin") = New Scheduler.Users With {.username = "admin", .password = "pw", .Rights = SyvoNia.UserRights.USER_RIGHTS_ADMIN}
        ' The server object is made once per process but started for every fixture, on this
        ' fixture's port.
        If SyvoNia.Global_Vars.gWebServer Is Nothing Then SyvoNia.Global_Vars.gWebServer = New SyvoNia.Web_Server
        SyvoNia.Global_Vars.gWebServer.StartHTTPServer()
        ' One connection is opened and closed before the constructor returns, so the tests start
        ' only after this succeeds.
        CoreTests.Connect(Port).Close()
    End Sub

    ''' <summary>Sends one GET with the given extra header lines; returns the whole reply as text.</summary>
    Public Function [Get](ByVal url As String, ParamArray headers() As String) As String
        ' A raw socket rather than an HTTP client, so the test sees the status line and headers
        ' exactly as the server writes them.
        Using c As New TcpClient("127.0.0.1", Port)
            ' If the server stops sending without closing, the read times out after 5 seconds, and
            ' the IOException caught below ends the read with what has arrived.
            c.ReceiveTimeout = 5000
            ' "Connection: close" asks the server to close after its reply; the read loop depends
            ' on this to end at a zero-byte Read.
            Dim req As String = "GET " & url & " HTTP/1.1" & vbCrLf & "Host: 127.0.0.1:" & Port & vbCrLf & "Connection: close" & vbCrLf
            For Each h In headers
                req &= h & vbCrLf
            Next
            ' The extra CRLF is the empty line that ends the headers. ASCII encoding means a
            ' header must be plain ASCII text.
            Dim b As Byte() = Encoding.ASCII.GetBytes(req & vbCrLf)
            c.GetStream.Write(b, 0, b.Length)
            Dim ms As New MemoryStream
            ' VB array bounds are inclusive, so this buffer holds 65536 bytes.
            Dim buf(65535) As Byte
            Try
                Do
                    Dim n As Integer = c.GetStream.Read(buf, 0, buf.Length)
                    If n = 0 Then Exit Do
                    ms.Write(buf, 0, n)
                Loop
            Catch ex As IOException
            End Try
            ' Headers and body come back as one string; callers search it or measure from the
            ' blank line between them.
            Return Encoding.UTF8.GetString(ms.ToArray)
        End Using
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Stops the listener on this fixture's port; the global server object itself stays for the
        ' next fixture.
        SyvoNia.Global_Vars.gWebServer.StopHTTPServer()
        SyvoNia.Global_Lists.UserList.Remove("admin")
    End Sub
End Class

''' <summary>Requests to a page builder as the server hands them on behind the licence gate.</summary>
Public Module PageRequests
    ''' <summary>
    ''' Calls the builder directly, as the server does after the licence gate, with the link set to
    ''' "/" plus the page name; the user is admin unless another is given.
    ''' </summary>
    Public Function Render(ByVal page As Scheduler.clsPageBuilder, ByVal htmlpage As String, ByVal query As String, Optional ByVal user As String = "admin") As String
        Return page.GetPage(New Scheduler.StateObject With {.UserName = user, .htmlpage = htmlpage, .Link = "/" & htmlpage}, query)
    End Function

    ''' <summary>A post-back's reply as the page script reads it: part name to [key, value] pairs.</summary>
    Public Function PostBack(ByVal page As Scheduler.clsPageBuilder, ByVal htmlpage As String, ByVal body As String) As Dictionary(Of String, List(Of String()))
        ' postBackProc returns JSON text, which is read as a map from part name to a list of [key,
        ' value] string arrays.
        Dim json As String = page.postBackProc(New Scheduler.StateObject With {.UserName = "admin", .htmlpage = htmlpage, .Link = "/" & htmlpage}, body)
        Return Newtonsoft.Json.JsonConvert.DeserializeObject(Of Dictionary(Of String, List(Of String())))(json)
    End Function
End Module

Public Class WebServerTests
    Implements IClassFixture(Of WebServerFixture)

    ''' <summary>
    ''' xUnit creates one WebServerFixture for the whole class and passes it to each test instance,
    ''' so every test here shares one server, port and root.
    ''' </summary>
    Private ReadOnly F As WebServerFixture

    Public Sub New(ByVal f As WebServerFixture)
        Me.F = f
    End Sub

    <Fact>
    Public Sub AnUnlicensedPageRequestIsSentToTheRegisterPage()
        ' No credentials are sent, so the page request stops at the licence gate.
        Dim r As String = F.Get("/devices.html")
        ' The gate replies with an ordinary 200 page that carries a refresh to the register page,
        ' not with a 3xx redirect.
        Assert.StartsWith("HTTP/1.0 200", r)
        Assert.Contains("URL=/register.html""", r)
        ' a query that ends like an image's name leaves the page behind the gate
        Assert.Contains("URL=/register.html""", F.Get("/devices.html?x=a.png"))
    End Sub

    <Fact>
    Public Sub TheAboutAddressIsTheAboutPagePastTheLicenceGate()
        ' Constructing the builder registers it under its name, as the post-back test shows with
        ' Assert.Same, so a later lookup of "default" finds it.
        If Scheduler.clsPageBuilder.findRegisteredPage("default") Is Nothing Then Dim p As New SyvoNia.Web_UI_BootstrapDefault(SyvoNia.Web_UI_BootstrapDefault.PAGE_NAME)
        ' The Basic credentials are the Base64 of "admin:pw", the account the fixture adds.
        Dim r As String = F.Get("/about", "Authorization: Basic " & Convert.ToBase64String(Encoding.ASCII.GetBytes("admin:pw")))
        ' Replies from behind the gate use an HTTP/1.0 status line, while static files use
        ' HTTP/1.1.
        Assert.StartsWith("HTTP/1.0 200", r)
        Assert.Contains("<h2>About</h2>", r)
    End Sub

    <Fact>
    Public Sub AnAspNetPageCallsTheHostApplication()
        Dim hs As New Scheduler.hsapplication
        SyvoNia.Global_Vars2.hsiface = hs
        ' The page reads the host application from the AppDomain data slot "ParameterData", makes
        ' a device and writes its ref number as the whole reply.
        File.WriteAllText(Path.Combine(F.Root, "html", "lamp.aspx"), "<%@ Page Language=""C#"" %><% var hs = (HomeSeerAPI.IHSApplication)AppDomain.CurrentDomain.GetData(""ParameterData""); Response.Write(hs.NewDeviceRef(""AspLamp"")); %>")
        ' the host of the pages as the server makes it and hands it a page
        Assert.True(SyvoNia.Global_Vars.gWebServer.CreateASPNETHost())
        ' The reply text is the new device's ref, turned back into an integer and looked up on the
        ' same host object.
        Dim ref As Integer = CInt(SyvoNia.Global_Vars2.ASPHostsCache.ProcessRequestToString("lamp.aspx", ""))
        Assert.Equal("AspLamp", hs.DeviceName(ref))
    End Sub

    <Fact>
    Public Sub AStaticFileIsServedWholeInPartAndNotAgainWhenUnchanged()
        Dim whole As String = F.Get("/css/t.css")
        Assert.StartsWith("HTTP/1.1 200", whole)
        Assert.EndsWith(F.Css, whole)

        ' Bytes 2 to 5 inclusive of "body{color…" are indices 2 'd', 3 'y', 4 '{' and 5 'c', so
        ' the body must be "dy{c".
        Dim part As String = F.Get("/css/t.css", "Range: bytes=2-5")
        Assert.StartsWith("HTTP/1.1 206", part)
        Assert.Contains("Content-Range: bytes 2-5/" & F.Css.Length, part)
        Assert.EndsWith("dy{c", part)

        ' A date one hour ahead of now is later than the file's write time, so the server must
        ' answer 304 with no body. The date five years back below must give a full 200.
        Dim notChanged As String = F.Get("/css/t.css", "If-Modified-Since: " & Date.Now.AddHours(1).ToString("r"))
        Assert.StartsWith("HTTP/1.1 304", notChanged)
        Assert.DoesNotContain("color", notChanged)
        Assert.StartsWith("HTTP/1.1 200", F.Get("/css/t.css", "If-Modified-Since: " & Date.Now.AddYears(-5).ToString("r")))
        ' The settings were written with no port entry, so finding gWebSvrPort there shows the
        ' server wrote its listening port back.
        Assert.Contains("gWebSvrPort=" & F.Port, File.ReadAllText(Path.Combine(F.Root, "Config", "settings.ini")))
        ' a file read as text for the pages (their includes), with the code of its reading
        Dim code As Integer
        ' The text comes back with a trailing line feed added after the file's content, and the
        ' out argument receives 200.
        Assert.Equal(F.Css & vbLf, SyvoNia.Global_Utils.TextFileToString(Path.Combine(F.Root, "html", "css", "t.css"), True, code))
        Assert.Equal(200, code)
        ' a picture over 1 MB, sent in chunks, while its writer still holds it open and lets others only read it
        Using writer As New FileStream(Path.Combine(F.Root, "html", "big.jpg"), FileMode.Create)
            writer.Write(Encoding.ASCII.GetBytes(New String("v"c, 1500000)), 0, 1500000)
            ' Flushed so that all 1,500,000 bytes are in the file before the request reads it.
            writer.Flush()
            Dim big As String = F.Get("/big.jpg")
            ' The body length is the reply's length minus the blank line's index and its 4
            ' characters; every byte is an ASCII 'v', so characters equal bytes.
            Assert.Equal(1500000, big.Length - big.IndexOf(vbCrLf & vbCrLf) - 4)
        End Using

        ' a file that is not there, in an install without an error page: its name comes back as text
        Dim errorPage As String = Path.Combine(F.Root, "html", "error.html")
        ' The error page is moved aside only for this one request and moved back before the
        ' assertion.
        File.Move(errorPage, errorPage & ".x")
        Dim missing As String = F.Get("/css/a&b.css")
        File.Move(errorPage & ".x", errorPage)
        ' The reply repeats the requested path with "&" escaped as "&amp;".
        Assert.Contains("404 Bad Request: /css/a&amp;b.css<", missing)
    End Sub

    <Fact>
    Public Sub ATemplatePageIsRenderedWithItsIncludesAndTheDevicesData()
        Dim hs = New Scheduler.hsapplication
        SyvoNia.Global_Vars2.hsiface = hs
        ' A random suffix makes the name unique, so the row the regex finds belongs to this lamp.
        Dim name As String = "Lamp" & Guid.NewGuid.ToString("N").Substring(0, 12)
        Dim lamp As Integer = hs.NewDeviceRef(name)
        ' The status text expected in the device's row is "Dark", the status of value 0.
        hs.DeviceVSP_AddPair(lamp, New HomeSeerAPI.VSVGPairs.VSPair(HomeSeerAPI.ePairStatusControl.Both) With {.PairType = HomeSeerAPI.VSVGPairs.VSVGPairType.SingleValue, .Value = 0, .Status = "Dark"})
        Dim page As Scheduler.clsPageBuilder = Scheduler.clsPageBuilder.findRegisteredPage("default")
        If page Is Nothing Then page = New SyvoNia.Web_UI_BootstrapDefault(SyvoNia.Web_UI_BootstrapDefault.PAGE_NAME)

        Dim html As String = page.GetPage(New Scheduler.StateObject With {.UserName = "admin", .htmlpage = "devices.html", .Link = "/devices.html"}, "")
        Assert.Contains("<title>Devices</title>", html)
        Assert.Contains("<form id=""filter_form""", html)
        ' "." does not match a newline here, so the name link must be on the line after the row's
        ' opening tag, followed directly by the status cell.
        Assert.Matches("<tr id=""dev_" & lamp & """>.*\r?\n.*>" & name & "</a></td><td id=""status_" & lamp & """>Dark<", html)
        Assert.EndsWith("</html>", html.TrimEnd)
        ' Any "{{" left in the output would be an unreplaced template placeholder.
        Assert.DoesNotContain("{{", html)
    End Sub

    ''' <summary>The reply of a post-back as the page's client script reads it: part name to [key, value] pairs.</summary>
    Private Shared Function Reply(ByVal json As String) As Dictionary(Of String, List(Of String()))
        Return Newtonsoft.Json.JsonConvert.DeserializeObject(Of Dictionary(Of String, List(Of String())))(json)
    End Function

    <Fact>
    Public Sub APostBackReturnsTheDivsToUpdateAndThePageCommands()
        Dim name As String = "tc" & Guid.NewGuid.ToString("N")
        Dim created As New SyvoNia.GVars_Timers_Counters_PageBuilder(name)
        ' the server finds the builder by the link it was posted to
        Dim page As Scheduler.clsPageBuilder = Scheduler.clsPageBuilder.findRegisteredPage("/" & name.ToUpper & "?x=1")
        Assert.Same(created, page)
        Dim counter As String = "visits" & Guid.NewGuid.ToString("N")

        ' The first post of a new counter name creates the counter and returns the counters panel
        ' to redraw, with no page commands.
        Dim first = Reply(page.postBackProc(New Scheduler.StateObject With {.UserName = "admin"}, "NewCounter=" & counter))
        Assert.True(Scheduler.Global_Vars2.EventManager.CounterExists(counter))
        Assert.Contains(first("divToUpdate"), Function(p) p(0) = "Slide_Counters_content" AndAlso p(1).Contains(counter))
        Assert.Empty(first("pageCommands"))

        ' Posting the same name again adds nothing and returns one popmessage command saying the
        ' counter already exists.
        Dim second = Reply(page.postBackProc(New Scheduler.StateObject With {.UserName = "admin"}, "NewCounter=" & counter))
        Dim cmd As String() = Assert.Single(second("pageCommands"))
        Assert.Equal("popmessage", cmd(0))
        Assert.Contains("already exists", cmd(1))
    End Sub

    Private Shared Function Json(ByVal query As String) As String
        ' The query goes both into the link and into the query argument, as the server passes it
        ' for a /JSON request.
        Return SyvoNia.Global_Vars.WebUIJSONPage.GetPage(New Scheduler.StateObject With {.Link = "/JSON?" & query}, query)
    End Function

    <Fact>
    Public Sub TheJsonApiControlsDevicesRunsEventsAndReadsCounters()
        Dim em As Scheduler.Classes.clsEventManager = Scheduler.Global_Vars2.EventManager
        Dim hs = New Scheduler.hsapplication
        SyvoNia.Global_Vars2.hsiface = hs
        Dim lamp As Integer = hs.NewDeviceRef("Lamp" & Guid.NewGuid.ToString("N"))
        ' Pairs for values 0 and 100, with statuses "S0" and "S100", so setting 100 must show
        ' "S100" in getstatus.
        For Each v In {0, 100}
            hs.DeviceVSP_AddPair(lamp, New HomeSeerAPI.VSVGPairs.VSPair(HomeSeerAPI.ePairStatusControl.Both) With {.PairType = HomeSeerAPI.VSVGPairs.VSVGPairType.SingleValue, .Value = v, .Status = "S" & v})
        Next
        Dim counter As New Scheduler.Classes.clsCOUNTER("c" & Guid.NewGuid.ToString("N"))
        em.AddCounter(counter)
        Dim evName As String = "Json" & Guid.NewGuid.ToString("N")
        Dim ev As Scheduler.Classes.EventClass = em.GetEvent(hs.NewEventGetRef(evName, "Tests", ""))
        ' The event's first conditional action list gets one action that increments the counter by
        ' name.
        ev.ConditionalActions(0).Add(New Scheduler.Classes.EvACT_COUNTER With {.evRef = ev.evRef, .CounterName = counter.CounterName, .CounterAction = Scheduler.Classes.EvACT_COUNTER.COUNTER_ACTION_TYPE.INCREMENT})

        Dim status As String = Json("request=controldevicebyvalue&ref=" & lamp & "&value=100&user=admin&pass=pw")
        Assert.Equal(100.0, hs.DeviceValueEx(lamp))
        Assert.Contains("""ref"":" & lamp, status)
        Assert.Contains("S100", Json("request=getstatus&ref=" & lamp))

        Assert.Contains("ok", Json("request=runevent&group=Tests&name=" & evName & "&user=admin&pass=pw"))
        ' The runevent reply can arrive before the counter moves, so the test polls until the
        ' counter is non-zero, with a limit of 5.
        ServicesRoot.WaitFor(Function() CDbl(counter.Value) <> 0, 5)
        Dim counters = Newtonsoft.Json.Linq.JObject.Parse(Json("request=getcounter&counter=" & counter.CounterName))("Counters")
        ' Exactly one counter entry comes back, and one run of the event has raised its value to
        ' 1.
        Assert.Equal(1.0, CDbl(Assert.Single(counters)("value")))

        ' a user the system does not know is refused
        Assert.Contains("403", Json("request=runevent&group=Tests&name=" & evName & "&user=stranger&pass=x"))
    End Sub

    <Fact>
    Public Sub AUsersRightsKeepPagesClosed()
        ' Two normal users, each allowed exactly one page: viewer the events page, reader the log
        ' page.
        SyvoNia.Global_Lists.UserList("viewer") = New Scheduler.Users With {.username = "viewer", .password = "pw", .Rights = SyvoNia.UserRights.USER_RIGHTS_NORMAL, .page_access = Scheduler.Users.ePAGE_ACCESS.EVENTS_PAGE}
        SyvoNia.Global_Lists.UserList("reader") = New Scheduler.Users With {.username = "reader", .password = "pw", .Rights = SyvoNia.UserRights.USER_RIGHTS_NORMAL, .page_access = Scheduler.Users.ePAGE_ACCESS.LOG_PAGE}
        Try
            ' A builder under a new random name, so the rights check does not depend on the
            ' registered default page.
            Dim page As New SyvoNia.Web_UI_BootstrapDefault("default" & Guid.NewGuid.ToString("N"))
            Dim render = Function(user As String, htmlpage As String) page.GetPage(New Scheduler.StateObject With {.UserName = user, .htmlpage = htmlpage, .Link = "/" & htmlpage}, "")

            Assert.Contains("Access Denied", render("viewer", "log.html"))
            Assert.DoesNotContain("<h2>Log</h2>", render("viewer", "log.html"))
            Assert.Contains("<h2>Log</h2>", render("reader", "log.html"))
            ' the setup page is for administrators only, whatever pages a user may see
            Assert.Contains("Access Denied", render("reader", "setup.html"))
            Assert.Contains("<h2>Setup</h2>", render("admin", "setup.html"))
        Finally
            SyvoNia.Global_Lists.UserList.Remove("viewer")
            SyvoNia.Global_Lists.UserList.Remove("reader")
        End Try
    End Sub

    <Fact>
    Public Sub APasswordWithAColonLogsIn()
        ' Basic authentication splits "user:password" at the first colon, so "colon:p:w" must give
        ' user "colon" and password "p:w".
        SyvoNia.Global_Lists.UserList("colon") = New Scheduler.Users With {.username = "colon", .password = "p:w", .Rights = SyvoNia.UserRights.USER_RIGHTS_ADMIN}
        SyvoNia.Global_Vars.gCustomPageFile1 = "" ' as the start reads it: no custom start page
        Try
            If Scheduler.clsPageBuilder.findRegisteredPage("default") Is Nothing Then Dim p As New SyvoNia.Web_UI_BootstrapDefault(SyvoNia.Web_UI_BootstrapDefault.PAGE_NAME)
            Dim r As String = F.Get("/about", "Authorization: Basic " & Convert.ToBase64String(Encoding.ASCII.GetBytes("colon:p:w")))
            Assert.StartsWith("HTTP/1.0 200", r)
            Assert.Contains("<h2>About</h2>", r)
        Finally
            SyvoNia.Global_Lists.UserList.Remove("colon")
            ' Reset to Nothing after the test, so the empty value set here does not reach other
            ' tests.
            SyvoNia.Global_Vars.gCustomPageFile1 = Nothing
        End Try
    End Sub

    <Fact>
    Public Sub AFormPostedToAnAspNetPageWithAQueryGetsEachValueOnce()
        SyvoNia.Global_Vars2.hsiface = New Scheduler.hsapplication
        ' The page writes form values a and b separated by "|", so a value read twice would show
        ' up in the reply.
        File.WriteAllText(Path.Combine(F.Root, "html", "echo.aspx"), "<%@ Page Language=""C#"" %><%= Request.Params[""a""] %>|<%= Request.Params[""b""] %>")
        Using c As New TcpClient("127.0.0.1", F.Port)
            c.ReceiveTimeout = 20000
            ' a=1 is in the query and b=2 in a 3-byte form body; the request has no "Connection:
            ' close", so the loop below stops at the expected tail instead of at end of stream.
            Dim b As Byte() = Encoding.ASCII.GetBytes("POST /echo.aspx?a=1 HTTP/1.1" & vbCrLf & "Host: 127.0.0.1" & vbCrLf & "Content-Type: application/x-www-form-urlencoded" & vbCrLf & "Content-Length: 3" & vbCrLf & vbCrLf & "b=2")
            c.GetStream.Write(b, 0, b.Length)
            Dim got As String = ""
            Dim buf(4095) As Byte
            Do
                got &= Encoding.ASCII.GetString(buf, 0, c.GetStream.Read(buf, 0, buf.Length))
            Loop Until got.EndsWith("|2")
            ' The body must be exactly "1|2" after the header block, so each value appears once.
            Assert.EndsWith(vbCrLf & "1|2", got)
        End Using
    End Sub

    ''' <summary>A form posted as multipart/form-data, its headers and body as the server reads them off the socket.</summary>
    <Theory>
    <InlineData("Content-Type: multipart/form-data; boundary=----WebKitFormBoundaryAbC", "----WebKitFormBoundaryAbC")>
    <InlineData("Content-Type:multipart/form-data; boundary=----WebKitFormBoundaryAbC", "")>
    Public Sub AMultipartFormPostGivesEachFieldWhole(ByVal contentType As String, ByVal headerBoundary As String)
        ' a browser's boundary with capitals, and a value with a line that starts with two dashes
        Dim body As String = "------WebKitFormBoundaryAbC" & vbCrLf & "Content-Disposition: form-data; name=""note""" & vbCrLf & vbCrLf & "line1" & vbCrLf & "--line2" & vbCrLf &
            "------WebKitFormBoundaryAbC" & vbCrLf & "Content-Disposition: form-data; name=""ref_page""" & vbCrLf & vbCrLf & "blan" & vbCrLf & "------WebKitFormBoundaryAbC--" & vbCrLf
        ' the boundary as the header reading takes it (it takes none from a header with no space after the colon)
        Dim state As New Scheduler.StateObject With {.boundary = headerBoundary}
        ' The request line, headers and the final empty line that ends the header block, stored as
        ' the header reader would leave them.
        For Each h In {"POST /xyz HTTP/1.1", "Host: 127.0.0.1", contentType, "Content-Length: " & body.Length, ""}
            state.hdrs.Add(h)
        Next
        ' The body goes into post_data and is also passed directly; the parsed fields land in
        ' tPair, with lPairs as their count.
        state.post_data.Append(body)
        SyvoNia.Global_Vars.gWebServer.GetFormData(body, state)
        Dim fields = state.tPair.Take(state.lPairs)
        ' The "--line2" line stays part of the note's value, because it does not match the full
        ' boundary line.
        Assert.Equal("line1" & vbCrLf & "--line2", fields.First(Function(p) p.Name = "note").Value)
        Assert.Equal("blan", fields.First(Function(p) p.Name = "ref_page").Value)
    End Sub
End Class
