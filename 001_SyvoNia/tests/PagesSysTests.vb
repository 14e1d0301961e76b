Imports System.IO
Imports System.Text.RegularExpressions
Imports System.Web
Imports HomeSeerAPI.EnergyAPIModule

' The system pages of the default page builder (log, energy, backup, system, new password, Linux
' tools, script editor) rendered from their templates with the program's data, and their forms posted
' as the page script posts them, to the handlers that read them.

Public Class PagesSysTests
    Implements IClassFixture(Of WebServerFixture)

    ''' <summary>
    ''' The fixture shared by every test of the class; its Root is the install folder where the
    ''' tests look for exported files, backups, scripts and RestoreConfig.
    ''' </summary>
    Private ReadOnly F As WebServerFixture
    ''' <summary>
    ''' The page builder that every Render and Post in this class goes to.
    ''' </summary>
    Private ReadOnly Page As Scheduler.clsPageBuilder

    ''' <summary>
    ''' Takes the builder registered as "default" when there is one and makes a fresh one otherwise;
    ''' it also makes sure a Linux tools page builder exists, because the system test reads it back
    ''' from Global_Vars and posts to it directly.
    ''' </summary>
    Public Sub New(ByVal f As WebServerFixture)
        Me.F = f
        Page = Scheduler.clsPageBuilder.findRegisteredPage("default")
        If Page Is Nothing Then Page = New SyvoNia.Web_UI_BootstrapDefault(SyvoNia.Web_UI_BootstrapDefault.PAGE_NAME)
        If SyvoNia.Global_Vars.Web_UI_LinuxToolsPage Is Nothing Then SyvoNia.Global_Vars.Web_UI_LinuxToolsPage = New SyvoNia.Web_UI_LinuxToolsPageBuilder("LinuxTools")
    End Sub

    ''' <summary>
    ''' Every render goes through here, so any "{{" still in the output fails the test at once; a
    ''' template marker the builder left unfilled is caught on every page drawn.
    ''' </summary>
    Private Function Render(ByVal htmlpage As String, Optional ByVal query As String = "") As String
        Dim html As String = PageRequests.Render(Page, htmlpage, query)
        Assert.DoesNotContain("{{", html)
        Return html
    End Function

    ''' <summary>
    ''' Posts a form of the page as html/js/jqaction.js does: its hidden fields, the named fields given
    ''' (each must be a field of the form) and the button pressed (a name=value of one of its buttons).
    ''' Returns the reply: part name to [key, value] pairs.
    ''' </summary>
    Private Function Post(ByVal htmlpage As String, ByVal html As String, ByVal formId As String, ByVal button As String, ParamArray fields() As String) As Dictionary(Of String, List(Of String()))
        ' Singleline lets ".*?" cross line breaks, and because it is lazy the match stops at the
        ' first "</form>", so fields of a later form are never taken; an empty match means no form
        ' has that id.
        Dim form As String = Regex.Match(html, "<form id=""" & formId & """.*?</form>", RegexOptions.Singleline).Value
        Assert.NotEqual("", form)
        Dim body As New List(Of String)
        ' Only hidden inputs written with type, name and value in exactly this order are sent.
        ' Each value is HTML-decoded and then URL-encoded, so value="a&amp;b" goes out as a%26b.
        For Each m As Match In Regex.Matches(form, "<input type=""hidden"" name=""([^""]+)"" value=""([^""]*)"">")
            body.Add(HttpUtility.UrlEncode(m.Groups(1).Value) & "=" & HttpUtility.UrlEncode(HttpUtility.HtmlDecode(m.Groups(2).Value)))
        Next
        For Each item As String In fields
            ' The name is the text before the first "=", and the value is everything after it, so
            ' a value may itself contain "=". An item with no "=" makes IndexOf return -1 and
            ' Substring throw.
            Dim name As String = item.Substring(0, item.IndexOf("="))
            ' The name goes into the pattern unescaped, so this check holds only for plain field
            ' names; it fails the test if the field is not in the form.
            Assert.Matches("<(input|select|textarea)[^>]* name=""" & name & """", form)
            body.Add(HttpUtility.UrlEncode(name) & "=" & HttpUtility.UrlEncode(item.Substring(name.Length + 1)))
        Next
        If button IsNot Nothing Then
            Dim name As String = button.Substring(0, button.IndexOf("="))
            ' The button must exist with exactly this value; the pair is then appended as given,
            ' without URL-encoding.
            Assert.Contains("<button type=""submit"" name=""" & name & """ value=""" & button.Substring(name.Length + 1) & """", form)
            body.Add(button)
        End If
        ' The pairs are joined with "&" like a form body, and PostBack returns the reply grouped
        ' by part name.
        Return PostBack(Page, htmlpage, String.Join("&", body))
    End Function

    <Fact>
    Public Sub TheLogPageListsTheLogAndItsFormsSearchAndExportIt()
        ' gLogSystem is cleared first, so StartUp_StartLogging, a non-public instance method
        ' reached here by reflection, sets logging up afresh for this test.
        SyvoNia.SC_Main.AppStartDateTime = Now.AddMinutes(-1)
        SyvoNia.Global_Vars2.gLogSystem = Nothing
        GetType(SyvoNia.SC_Main).GetMethod("StartUp_StartLogging", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).Invoke(New SyvoNia.SC_Main, Nothing)
        Dim hs = New Scheduler.hsapplication
        SyvoNia.Global_Vars2.hsiface = hs
        ' A token unique to this run lets the assertions find its own line even if other tests
        ' have written to the same log.
        Dim token As String = "tok" & Guid.NewGuid.ToString("N")
        For i = 1 To 6
            hs.WriteLog("PageTest", If(i = 3, token & " found", "line " & i))
        Next
        Dim html As String = Render("log.html")
        ' The time filter is reset before the wait, and WaitFor then renders the page again and
        ' again until the written line shows up.
        Post("log.html", html, "log_filter_form", "action=reset_time_filter")
        ServicesRoot.WaitFor(Function() Render("log.html").Contains(token))

        html = Render("log.html")
        ' The row's cells are the source, a middle cell of any text, and the message.
        Assert.Matches("<td>PageTest</td><td>[^<]*</td><td>" & token & " found</td>", html)
        Assert.Contains("<option value=""PageTest"">PageTest</option>", html)

        Dim reply = Post("log.html", html, "log_search_form", "action=search_log", "search_log_phrase=" & token)
        ' A search answers with one REFRESH command; the phrase is then kept and drawn back into
        ' its box.
        Assert.Equal({"REFRESH", "TRUE"}, Assert.Single(reply("pageCommands")))
        html = Render("log.html")
        Assert.Contains("value=""" & token & """", html)
        Assert.Contains(token & " found", html)
        Assert.DoesNotContain("line 4", html)

        reply = Post("log.html", html, "log_page_form", "action=export")
        ' The export writes html/export/log.txt under Root and sends the client to log.html with
        ' show_download=true, which draws a link to that file.
        Assert.Equal({"newpage", "log.html?show_download=true"}, Assert.Single(reply("pageCommands")))
        Assert.Contains(token & " found", File.ReadAllText(Path.Combine(F.Root, "html", "export", "log.txt")))
        Assert.Contains("href=""/export/log.txt""", Render("log.html", "show_download=true"))

        Post("log.html", html, "log_search_form", "action=clear_search")
        Assert.Contains("line 4", Render("log.html"))
    End Sub

    <Fact>
    Public Sub TheLogFilterShowsTheEndDateItWasGivenAlsoWithShortTimes()
        ' The current setting is saved and put back in Finally so later tests see it unchanged.
        Dim shortTime As Boolean = SyvoNia.Global_Vars.gLogShortTime
        SyvoNia.Global_Vars.gLogShortTime = True
        Try
            Dim day As Date = Date.Today.AddDays(-3)
            ' The end date is posted as yyyy-MM-dd but is expected back in the current culture's
            ' short date pattern ("d").
            Post("log.html", Render("log.html"), "log_filter_form", "action=apply_filter", "end_date=" & day.ToString("yyyy-MM-dd"))
            Assert.Contains("name=""end_date"" value=""" & day.ToString("d") & """", Render("log.html"))
        Finally
            SyvoNia.Global_Vars.gLogShortTime = shortTime
            ' Log_Date_End goes back to Date.MaxValue so the end date posted here stays applied in
            ' no later render.
            SyvoNia.Web_UI_Log_Globals.Log_Date_End = Date.MaxValue
        End Try
    End Sub

    <Fact>
    Public Sub TheEventLogShowsItsRegularExpressionBoxAsItWasApplied()
        ' A unique name keeps this builder apart from any other page of the same name.
        Dim log As New SyvoNia.Web_UI_Log("EventLog" & Guid.NewGuid.ToString("N"))
        SyvoNia.Web_UI_Log_Globals.Log_Entry_Regex = True
        Try
            ' With Log_Entry_Regex set, the checkbox must be drawn checked; Finally clears the
            ' flag again.
            Assert.Matches("<input type=""checkbox"" id=""cb_regex""[^>]* value=""checked"" checked", PageRequests.Render(log, "EventLog", ""))
        Finally
            SyvoNia.Web_UI_Log_Globals.Log_Entry_Regex = False
        End Try
    End Sub

    <Fact>
    Public Sub TheEnergyPageShowsTheMetersStatsAndItsFormChoosesTheMeters()
        ' HSDBEnergy is cleared so StartUp_StartEnergy_Real opens the energy database anew with
        ' energy turned on.
        SyvoNia.Global_Vars.gEnableEnergy = True
        SyvoNia.Global_Vars.gEnergySizeMB = 50
        SyvoNia.Global_Vars2.HSDBEnergy = Nothing
        SyvoNia.Global_Utils.StartUp_StartEnergy_Real()
        SyvoNia.Global_Vars.WebUIEnergyPage = New SyvoNia.WebUIEnergyPageBuilder("Energy")
        Dim hs = New Scheduler.hsapplication
        SyvoNia.Global_Vars2.hsiface = hs
        Dim name As String = "Meter" & Guid.NewGuid.ToString("N").Substring(0, 12)
        Dim meter As Integer = hs.NewDeviceRef(name)
        Dim other As Integer = hs.NewDeviceRef("Other" & name)
        For Each m In {meter, other}
            ' Each meter gets one consumed entry of 1 between 00:10 and 00:20 today. That makes
            ' two detail rows to wait for, and a Today total of 1 + 1 = 2.
            Assert.True(hs.Energy_AddData(m, New EnergyData(enumEnergyDirection.Consumed) With {.dvRef = m, .Amount = 1, .Rate = 0.5, .Amount_Start = Date.Today.AddMinutes(10), .Amount_End = Date.Today.AddMinutes(20)}))
        Next
        ServicesRoot.WaitFor(Function() SyvoNia.Global_Vars2.HSDBEnergy.CountEnergyDetail() = 2)

        Dim html As String = Render("energy.html")
        Assert.Matches("<img src=""/images/Energy/[^""]+\.\w+""", html)
        ' At least one option of the page must be drawn selected.
        Assert.Matches("<option value=""\d+"" selected>", html)
        Assert.Matches("Today:</td><td class=""tablecell"">2</td>", html)
        ' A shown meter is marked "[x]" on a submit button named ref whose value is its device
        ' ref, followed by its name.
        Assert.Matches("<button type=""submit"" name=""ref"" value=""" & meter & """>\[x\]</button> \S*" & name, html)

        ' Posting ref=meter toggles that meter off; the other meter stays marked.
        Dim reply = Post("energy.html", html, "energy_devices_form", "ref=" & meter)
        Assert.Equal({"REFRESH", "TRUE"}, Assert.Single(reply("pageCommands")))
        html = Render("energy.html")
        Assert.Matches("value=""" & meter & """>\[ \]</button> \S*" & name, html)
        Assert.Matches("value=""" & other & """>\[x\]</button> ", html)

        ' the Energy page's device list: a device checked while a list is set joins that list
        PostBack(SyvoNia.Global_Vars.WebUIEnergyPage, "Energy", "id=PagedvRefs&PagedvRefs=" & meter)
        ' The first post sets PagedvRefs to the meter alone; checking the other device then
        ' appends it, giving "meter,other".
        PostBack(SyvoNia.Global_Vars.WebUIEnergyPage, "Energy", "id=DisplaydvRefs&DisplaydvRefs_" & other & "=checked")
        Assert.Equal(meter & "," & other, SyvoNia.Global_Vars.WebUIEnergyPage.DisplaydvRefs)
        ' unchecking a device leaves a listed ref that ends in the same digits
        PostBack(SyvoNia.Global_Vars.WebUIEnergyPage, "Energy", "id=PagedvRefs&PagedvRefs=1" & other & "," & meter)
        ' If other is 57, the list is "157,<meter>", and unchecking 57 must leave "157" whole.
        PostBack(SyvoNia.Global_Vars.WebUIEnergyPage, "Energy", "id=DisplaydvRefs&DisplaydvRefs_" & other & "=unchecked")
        Assert.Equal("1" & other & "," & meter, SyvoNia.Global_Vars.WebUIEnergyPage.DisplaydvRefs)
        ' the device list chosen is read back when the page is drawn again
        Dim page = SyvoNia.Global_Vars.WebUIEnergyPage
        ' A full draw must contain no "error - " text and must keep the device list set above.
        Assert.DoesNotContain("error - ", PageRequests.Render(page, "Energy", "realpage=yes"))
        Assert.Equal("1" & other & "," & meter, page.DisplaydvRefs)

        ' new graphs saved from the Edit Graphs tab, drawn twice: each keeps every meter whole, and
        ' only the layers chosen for it (none when the layer list is left alone or emptied)
        Dim db = SyvoNia.Global_Vars2.HSDBEnergy
        ' The layer is saved straight to the database, and its returned ID is what gets posted as
        ' oLayers.
        Dim layer As Integer = db.SaveGraphData(New EnergyGraphData With {.Name = "Layer" & name})
        ' VB compares a Nothing string equal to "", so both Nothing rounds expect 0 layers, the
        ' same as the "" round; only the round posting the layer ID expects 1.
        For Each layers As String In {Nothing, layer.ToString, Nothing, ""}
            PostBack(page, "Energy", "id=oAddGraph")
            PostBack(page, "Energy", "id=oTabL")
            If layers IsNot Nothing Then PostBack(page, "Energy", "id=oLayers&oLayers=" & layers)
            PostBack(page, "Energy", "id=oSaveGraph&GraphID=0&GraphName=Graph" & name)
            ' A saved graph's dvRefs must equal every energy ref joined by commas, in the order
            ' GetEnergyRefs(False) returns them.
            Assert.Equal(String.Join(",", db.GetEnergyRefs(False).Keys), db.GetGraph(page.Graph.ID).dvRefs)
            Assert.Equal(If(layers = "", 0, 1), db.GetGraphDataIDs(page.Graph.ID).Count)
        Next

        ' a rolling layer that goes back no month, quarter or year starts at the first of this one
        Dim starts() As Date = {New Date(Date.Today.Year, Date.Today.Month, 1), New Date(Date.Today.Year, ((Date.Today.Month - 1) \ 3) * 3 + 1, 1), New Date(Date.Today.Year, 1, 1)}
        ' gbInterval 4 + i is paired with starts(i), and GoBack=0 asks for no step back.
        For i = 0 To 2
            Dim fields As String = "&GraphDataID=0&GraphDataName=Rolling" & i & name & "&oType=0&oInterval=2&rDynamic=1&GoBack=0&gbInterval=" & (4 + i) &
                                   "&Timespan=1&tsInterval=2&dvRefs=" & meter & "&Width=320&Height=200&rYAxis=0"
            ' The layer is first made with Blocked=yes and then saved with the same fields; its ID
            ' is found afterwards by its unique name.
            PostBack(page, "Energy", "id=oMakeGraphLayer&Blocked=yes" & fields)
            PostBack(page, "Energy", "id=oSaveGraphLayer" & fields)
            Dim id As Integer = db.GetGraphDataIDs(True).First(Function(kv) kv.Value = "Rolling" & i & name).Key
            Assert.Equal(starts(i), db.GetGraphData(id).StartDate.Value)
        Next
    End Sub

    <Fact>
    Public Sub TheBackupPageMakesABackupListsItAndPreparesItsRestore()
        ' Both folders are created under Root before Init, so the backup and its listing find
        ' them.
        For Each d In {"scripts", Path.Combine("html", "backups")}
            Directory.CreateDirectory(Path.Combine(F.Root, d))
        Next
        SyvoNia.BackupManager.Init()
        ' The status is cleared so the wait below cannot end on a status left by an earlier run.
        SyvoNia.BackupManager.backup_status = ""
        Dim html As String = Render("backup.html")
        Dim reply = Post("backup.html", html, "backup_form", Nothing)
        Assert.Contains(reply("divToUpdate"), Function(p) p(0) = "backup_status" AndAlso p(1) = "Running")
        ' The wait also ends on a failure, which the status assertion after it then reports.
        ServicesRoot.WaitFor(Function() SyvoNia.BackupManager.backup_status = "Completed OK" OrElse SyvoNia.BackupManager.backup_status.StartsWith("Failed"), 60)
        ' the page's timer asks for the progress
        Assert.Contains("return 'action=status';", html)
        Assert.Contains(PostBack(Page, "backup.html", "action=status")("divToUpdate"), Function(p) p(0) = "backup_status" AndAlso p(1) = "Completed OK (100%)")

        ' The restore list for today's date is taken, and the value of its first option is a file
        ' name that must exist in html/backups.
        reply = Post("backup.html", html, "restore_date_form", Nothing, "date=" & Date.Today.ToString("yyyy-MM-dd"))
        Dim list As String = Assert.Single(reply("divToUpdate"), Function(p) p(0) = "restore_list")(1)
        Dim file As String = Regex.Match(list, "<option value=""([^""]+)""").Groups(1).Value
        Assert.True(IO.File.Exists(Path.Combine(F.Root, "html", "backups", file)))

        reply = Post("backup.html", html, "restore_form", Nothing, "file=" & file)
        Assert.Contains(reply("divToUpdate"), Function(p) p(0) = "restore_status" AndAlso p(1).Contains(file))
        ' Preparation ends either at progress 100 or with a restore error; only the first gives
        ' the "Restore is ready" status.
        ServicesRoot.WaitFor(Function() SyvoNia.BackupManager.restore_prep_progress = 100 OrElse SyvoNia.BackupManager.restore_error <> "")
        Assert.Contains(PostBack(Page, "backup.html", "action=status")("divToUpdate"), Function(p) p(0) = "restore_status" AndAlso p(1).StartsWith("Restore is ready"))
        ' RestoreConfig is removed so later runs start without a prepared restore.
        Directory.Delete(Path.Combine(F.Root, "RestoreConfig"), True)
    End Sub

    <Fact>
    Public Sub AnAdministratorDownloadsABackupFromTheBackupPage()
        Dim folder As String = SyvoNia.BackupManager.BackupFolder(False)
        Directory.CreateDirectory(folder)
        Dim name As String = "b" & Guid.NewGuid.ToString("N") & ".zip"
        File.WriteAllText(Path.Combine(folder, name), "backup data")
        ' the file goes out on the request's own connection
        Dim listener As New Net.Sockets.TcpListener(Net.IPAddress.Loopback, 0)
        listener.Start()
        Using client As New Net.Sockets.TcpClient("127.0.0.1", CType(listener.LocalEndpoint, Net.IPEndPoint).Port)
            Dim state As New Scheduler.StateObject With {.UserName = "admin", .htmlpage = "backup.html", .Link = "/backup.html", .workSocket = listener.AcceptSocket()}
            ' Stopping the listener closes only the listening socket; the accepted one stays open
            ' for the reply.
            listener.Stop()
            Assert.Equal("", Page.GetPage(state, "action=downloadfile&file=" & name))
            client.ReceiveTimeout = 5000
            Dim reply As String = ""
            Dim buf(4095) As Byte
            ' Reading goes on until the reply ends with the line break and the file's text. Read
            ' returns 0 once the connection closes, and the 5000 ms receive timeout keeps a
            ' stalled reply from hanging the test.
            Do Until reply.EndsWith(vbCrLf & "backup data")
                Dim n As Integer = client.GetStream.Read(buf, 0, buf.Length)
                If n = 0 Then Exit Do
                reply &= Text.Encoding.ASCII.GetString(buf, 0, n)
            Loop
            Assert.EndsWith(vbCrLf & "backup data", reply)
        End Using
        File.Delete(Path.Combine(folder, name))
    End Sub

    <Fact>
    Public Sub TheSystemPagesHandTheirPostsToTheLinuxToolsPage()
        ' The restart action draws a confirmation, and posting its form sends the client to
        ' LinuxTools?restart=yes.
        Dim html As String = Render("system.html", "action=restart_system")
        Assert.Contains("restart system?", html)
        Dim reply = Post("system.html", html, "system_form", Nothing)
        Assert.Equal({"newpage", "LinuxTools?restart=yes"}, Assert.Single(reply("pageCommands")))

        html = Render("newpass.html")
        ' The two new passwords differ, so the reply is a pop-up message and nothing is changed.
        reply = Post("newpass.html", html, "newpass_form", Nothing, "oldpass=old", "newpass=longenough1", "new2pass=longenough2")
        Assert.Equal({"popmessage", "System passwords do not match. Nothing changed"}, Assert.Single(reply("pageCommands")))

        ' without the system's password check there is no login to the tools
        html = Render("linuxtools.html")
        ' With no check_passwd script present, the login fails, and a command post only sends the
        ' client back to the tools with no div updated.
        reply = Post("linuxtools.html", html, "toolslogin_form", Nothing, "toolsuser=", "toolspassword=guess")
        Assert.Equal({"popmessage", "Password incorrect."}, Assert.Single(reply("pageCommands")))
        reply = Post("linuxtools.html", html, "command_form", Nothing, "commandtext=ls")
        Assert.Equal({"newpage", "LinuxTools?show_tools=yes"}, Assert.Single(reply("pageCommands")))
        Assert.Empty(reply("divToUpdate"))

        ' with a password check that passes, one client's login lets no other client run a command
        File.WriteAllText("check_passwd", "#!/bin/sh" & vbLf & "exit 0" & vbLf)
        Process.Start("chmod", "+x check_passwd").WaitForExit()
        Try
            Dim tools = SyvoNia.Global_Vars.Web_UI_LinuxToolsPage
            tools.postBackProc(New Scheduler.StateObject With {.UserName = "admin", .remoteip = "10.0.0.2"}, "id=toolslogin&toolspassword=pw")
            Assert.Contains("[""newpage"",""LinuxTools?show_tools=yes""]", tools.postBackProc(New Scheduler.StateObject With {.UserName = "admin", .remoteip = "10.0.0.3"}, "id=command&commandtext=ls"))
        Finally
            ' The script is deleted so no other test finds a passing check.
            File.Delete("check_passwd")
        End Try
    End Sub

    <Fact>
    Public Sub TheScriptEditorShowsAScriptAndSavesItsNewText()
        Directory.CreateDirectory(Path.Combine(F.Root, "scripts"))
        Dim name As String = "s" & Guid.NewGuid.ToString("N") & ".vb"
        Dim file As String = Path.Combine(F.Root, "scripts", name)
        ' The script is written with an LF line break, and the textarea must show it unchanged.
        IO.File.WriteAllText(file, "Sub Main(p As Object)" & vbLf & "End Sub")

        Dim html As String = Render("editscript.html", "file=" & name)
        Assert.Contains("<a href=""/editscript.html?file=" & name & """>", html)
        Assert.Contains(">Sub Main(p As Object)" & vbLf & "End Sub</textarea>", html)
        ' The new text holds an apostrophe, "&" and "<". Post URL-encodes it, and the file must
        ' end up holding exactly that text.
        Dim reply = Post("editscript.html", html, "editscript_form", Nothing, "scripttext=Sub Main(p As Object) ' & < changed" & vbLf & "End Sub")
        Assert.Equal("popsuccessmessage", Assert.Single(reply("pageCommands"))(0))
        Assert.Equal("Sub Main(p As Object) ' & < changed" & vbLf & "End Sub", IO.File.ReadAllText(file))
        ' The script is deleted afterwards so no later run finds it in the scripts folder.
        IO.File.Delete(file)
    End Sub

End Class
