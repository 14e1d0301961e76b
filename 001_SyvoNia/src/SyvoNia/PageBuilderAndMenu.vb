Imports System.Text
Imports System.Web
Imports SyvoNia

Namespace Scheduler
Public Module PageBuilderAndMenu
Public Class PageBuilderInit
    ''' <summary>
    ''' Stays Nothing until InitPages runs; the read-only property below is the only outside access.
    ''' </summary>
    Private Shared DeviceUtilityPageReal As DeviceUtilityPageBuilder

    Public Shared ReadOnly Property DeviceUtilityPage As DeviceUtilityPageBuilder
        Get
            Return DeviceUtilityPageReal
        End Get
    End Property
    ''' <summary>
    ''' Builders kept only in locals (pageEvents, PEventLog, pfilespagebuilder) stay reachable
    ''' because their constructors put them in the shared registry. A second call replaces every
    ''' entry with new instances, because registerPage assigns by key.
    ''' </summary>
    Public Shared Sub InitPages()
        ' The same instance is registered under "globals" by its constructor and then under
        ' "timers", "counters" and "globalvariables", so all four links share one builder and its
        ' state.
        Dim pageTimersCountersGlobalVariables As New GVars_Timers_Counters_PageBuilder("Globals")
        If pageTimersCountersGlobalVariables IsNot Nothing Then
            Scheduler.PageBuilderAndMenu.clsPageBuilder.registerPage("Timers", pageTimersCountersGlobalVariables)
            Scheduler.PageBuilderAndMenu.clsPageBuilder.registerPage("Counters", pageTimersCountersGlobalVariables)
            Scheduler.PageBuilderAndMenu.clsPageBuilder.registerPage("GlobalVariables", pageTimersCountersGlobalVariables)
        End If

        Dim pageEvents As New SyvoNia.eventsPageBuilder("events")
        ' internal marks the program's own pages; the json and default builders below leave it
        ' False.
        pageEvents.internal = True
        WebUIInterfacesPage = New WebUIInterfaces("Interfaces")
        WebUIInterfacesPage.internal = True
        DeviceUtilityPageReal = New DeviceUtilityPageBuilder("deviceutility")
        DeviceUtilityPageReal.internal = True
        WebUIEnergyPage = New WebUIEnergyPageBuilder("Energy")
        WebUIEnergyPage.internal = True

        Dim PEventLog As New Web_UI_Log("EventLog")
        PEventLog.internal = True

        WebUIJSONPage = New Web_UI_JSON("json")

        WebUIBootstrapDefaultPage = New Web_UI_BootstrapDefault("default")

        Dim pfilespagebuilder As New filesPageBuilder("_files")
        pfilespagebuilder.internal = True

        Web_UI_LinuxToolsPage = New Web_UI_LinuxToolsPageBuilder("LinuxTools")
        Web_UI_LinuxToolsPage.internal = True
    End Sub
End Class
''' <summary>
''' Base of every page builder. A builder registers itself by name when created; the web server
''' finds it by the link (case, the leading "/", the query and sub-paths ignored), calls GetPage on
''' a GET and postBackProc on a post. A post-back fills pageCommands, divToUpdate and propertySet;
''' the base postBackProc sends them to the page script (html/js/jqaction.js) as one JSON reply.
''' </summary>
Public Class clsPageBuilder

    Public Class clsKeyValue
        Public Key As String = ""
        Public Value As String = ""
        Public Sub New(ByVal sKey As String, ByVal sValue As String)
            Key = sKey
            Value = sValue
        End Sub
    End Class

    ''' <summary>Key/value pairs in the order added; a key may come more than once.</summary>
    Public Class clsKeyValueCollection
        ''' <summary>
        ''' Public so postBackProc can lock and copy it directly; Add and Clear lock the same list,
        ''' but Count reads it without the lock.
        ''' </summary>
        Public col As New List(Of clsKeyValue)
        Public Sub Add(ByVal sKey As String, ByVal sValue As String)
            SyncLock col
                col.Add(New clsKeyValue(sKey, sValue))
            End SyncLock
        End Sub
        Public ReadOnly Property Count As Integer
            Get
                Return col.Count
            End Get
        End Property
        Public Sub Clear()
            SyncLock col
                col.Clear()
            End SyncLock
        End Sub
    End Class

    Public Class clsJQueryJSDropDownList
        Public Class BlockSpecs
        End Class
    End Class

    ''' <summary>
    ''' One dictionary for all builders, keyed only by RegKey output; every read and write locks it.
    ''' </summary>
    Private Shared RegisteredPages As New Dictionary(Of String, clsPageBuilder)

    Public PageName As String = ""
    Public PageUserName As String = ""
    Public Browser As String = ""
    Public ContentType As String = "text/html"
    ' a page of the program itself (not a plugin's)
    Public internal As Boolean
    ' milliseconds between the posts of AddAjaxHandlerPost (0: none); TimerStartsDisabled waits for starttimer
    Public RefreshIntervalMilliSeconds As Integer
    ''' <summary>
    ''' Sent as the last argument of jqTimer by AddAjaxHandlerPost, so it must be set before that
    ''' call.
    ''' </summary>
    Public TimerStartsDisabled As Boolean
    Public suppressDefaultFooter As Boolean
    Public UsesJqAll As Boolean = True
    Public UsesJqTabs As Boolean
    Public UsesjqCheckBox As Boolean
    Public UsesjqBlockUI As Boolean
    Public UsesjqDynSpinner As Boolean
    Public UsesjqScrollingRegion As Boolean
    Public UsesjqTimeSpanPicker As Boolean
    ' set by a post-back that answers with this text instead of page commands
    Public RawData As String = Nothing
    ''' <summary>
    ''' BuildPage never clears Headers or Body, so a builder reused for another page must call reset
    ''' first or the old content is repeated.
    ''' </summary>
    Public Headers As New StringBuilder
    Protected Body As New StringBuilder

    ' commands applied before the div updates (e.g. hidetooltips), then pageCommands after them
    Public pageCommandsPre As New clsKeyValueCollection
    ''' <summary>
    ''' The JSON keys follow ReplyParts, not the order of these fields.
    ''' </summary>
    Public pageCommands As New clsKeyValueCollection
    Public divToUpdate As New clsKeyValueCollection
    Public propertySet As New clsKeyValueCollection

    ''' <summary>
    ''' Registration happens before a subclass constructor body runs. A later builder whose name
    ''' normalizes to the same key, e.g. "Events" after "events", replaces the earlier one.
    ''' </summary>
    Public Sub New(ByVal pagename As String)
        Me.PageName = pagename
        registerPage(pagename, Me)
    End Sub

    ''' <summary>"/Events?x=1", "events/sub" and "EVENTS" all give "events".</summary>
    Private Shared Function RegKey(ByVal sName As String) As String
        If sName Is Nothing Then Return ""
        Dim s As String = sName.Trim
        If s.StartsWith("/") Then s = s.Substring(1)
        If s.Contains("?") Then s = s.Substring(0, s.IndexOf("?"))
        If s.Contains("/") Then s = s.Substring(0, s.IndexOf("/"))
        Return s.ToLower
    End Function

    ''' <summary>
    ''' The indexer overwrites an existing key instead of throwing on duplicates.
    ''' </summary>
    Public Shared Sub registerPage(ByVal sName As String, ByVal pb As clsPageBuilder)
        SyncLock RegisteredPages
            RegisteredPages(RegKey(sName)) = pb
        End SyncLock
    End Sub

    ''' <summary>
    ''' Removing a key that is not registered does nothing.
    ''' </summary>
    Public Shared Sub UnRegisterPage(ByVal sName As String)
        SyncLock RegisteredPages
            RegisteredPages.Remove(RegKey(sName))
        End SyncLock
    End Sub

    ''' <summary>Nothing when no builder is registered under the name.</summary>
    Public Shared Function findRegisteredPage(ByVal sName As String) As clsPageBuilder
        ' On a miss TryGetValue leaves pb as Nothing.
        Dim pb As clsPageBuilder = Nothing
        SyncLock RegisteredPages
            RegisteredPages.TryGetValue(RegKey(sName), pb)
        End SyncLock
        Return pb
    End Function

    ''' <summary>
    ''' The default ignores state and queryString and builds from whatever Headers and Body hold
    ''' now.
    ''' </summary>
    Public Overridable Function GetPage(ByRef state As StateObject, ByVal queryString As String) As String
        Return BuildPage()
    End Function

    ''' <summary>
    ''' The reply of a post-back: {"pageCommandsPre":[[k,v],..],"pageCommands":[[k,v],..],"divToUpdate":[[id,html],..],"propertySet":[[id,v],..]};
    ''' the collections are emptied for the next post. A RawData set by the post is sent instead.
    ''' </summary>
    Public Overridable Function postBackProc(ByRef state As StateObject, ByVal Data As String) As String
        ' RawData is reset so it is sent only once. Commands queued by the same post are
        ' discarded, not kept for the next reply.
        If RawData IsNot Nothing Then
            Dim sRaw As String = RawData
            RawData = Nothing
            For Each kv In ReplyParts()
                kv.Value.Clear()
            Next
            Return sRaw
        End If
        ' Copy and Clear happen under one lock, the same one Add takes. A pair added from another
        ' thread therefore lands in either this reply or the next one and is never lost.
        Dim reply As New Dictionary(Of String, Object)
        For Each kv In ReplyParts()
            Dim l As New List(Of String())
            SyncLock kv.Value.col
                For Each p As clsKeyValue In kv.Value.col
                    l.Add(New String() {p.Key, p.Value})
                Next
                kv.Value.col.Clear()
            End SyncLock
            reply(kv.Key) = l
        Next
        Return Newtonsoft.Json.JsonConvert.SerializeObject(reply)
    End Function

    ''' <summary>Adds another builder's post-back reply (see postBackProc) to this one's.</summary>
    Protected Sub AddReply(ByVal sReply As String)
        ' A reply without one of the four keys, or one that deserializes to Nothing, adds nothing
        ' for that part. Pairs are appended after this builder's own, so they are applied after
        ' them within each group.
        Dim reply = Newtonsoft.Json.JsonConvert.DeserializeObject(Of Dictionary(Of String, List(Of String())))(sReply)
        For Each kv In ReplyParts()
            If reply IsNot Nothing AndAlso reply.ContainsKey(kv.Key) Then
                For Each p As String() In reply(kv.Key)
                    kv.Value.Add(p(0), p(1))
                Next
            End If
        Next
    End Sub

    ''' <summary>
    ''' A new array on each call; its order sets the key order of the JSON reply.
    ''' </summary>
    Private Function ReplyParts() As KeyValuePair(Of String, clsKeyValueCollection)()
        Return {New KeyValuePair(Of String, clsKeyValueCollection)("pageCommandsPre", pageCommandsPre),
                New KeyValuePair(Of String, clsKeyValueCollection)("pageCommands", pageCommands),
                New KeyValuePair(Of String, clsKeyValueCollection)("divToUpdate", divToUpdate),
                New KeyValuePair(Of String, clsKeyValueCollection)("propertySet", propertySet)}
    End Function

    ''' <summary>
    ''' Only the HTML is cleared; the post-back reply collections keep their pairs.
    ''' </summary>
    Public Sub reset()
        Headers.Clear()
        Body.Clear()
    End Sub

    Public Sub AddHeader(ByVal s As String)
        Headers.Append(s)
    End Sub

    Public Sub AddBody(ByVal s As String)
        Body.Append(s)
    End Sub

    ''' <summary>
    ''' Returns the tag without adding it anywhere; callers pass it to AddHeader or AddBody.
    ''' </summary>
    Public Function AddScript(ByVal s As String) As String
        Return "<script type=""text/javascript"">" & s & "</script>" & vbCrLf
    End Function

    ''' <summary>The title goes into the head (with extra_meta); the title bar is returned for the body.</summary>
    Public Function AddTitleBar(ByVal title As String, Optional ByVal user As String = "", Optional ByVal bAdmin As Boolean = False,
                                Optional ByVal extra_meta As String = "", Optional ByVal NoHeader As Boolean = False,
                                Optional ByVal HeadContentOnly As Boolean = False, Optional ByVal BodyContentOnly As Boolean = False,
                                Optional ByVal BodyOnLoadOnly As Boolean = False) As String
        ' With BodyOnLoadOnly, Headers is left unchanged.
        If BodyOnLoadOnly Then Return ""
        ' The title is HTML-encoded but extra_meta is appended as is. Each call adds another title
        ' element to Headers.
        Headers.Append("<title>" & HttpUtility.HtmlEncode(If(title, "")) & "</title>" & vbCrLf & If(extra_meta, ""))
        ' Returns all head content gathered so far, not only the title just added.
        If HeadContentOnly Then Return Headers.ToString
        Return Web_UI_Util.PageTitle(PageName, title, user, NoHeader:=NoHeader, BodyContentOnly:=True)
    End Function

    ''' <summary>A title bar alone (no menu), for a page that adds its own buttons after it.</summary>
    Public Function JustHS3Header(ByVal title As String) As String
        ' Also appends the title to Headers, using PageUserName as the user.
        Return AddTitleBar(title, PageUserName)
    End Function

    Public Function AddJqIncludes() As String
        Return "<script type=""text/javascript"" src=""/js/jquery.min.js""></script>" & vbCrLf &
               "<script type=""text/javascript"" src=""/js/jquery-ui.min.js""></script>" & vbCrLf &
               "<link rel=""stylesheet"" type=""text/css"" href=""/css/site.css"">" & vbCrLf
    End Function

    ''' <summary>Links to the program's pages.</summary>
    Public Function AddMenuBar() As String
        ' Fixed links shown in array order, each followed by a space.
        Dim sb As New StringBuilder("<div id=""menubar"" class=""menubar"">")
        For Each l As String() In {({"/devices.html", "Devices"}), ({"/events.html", "Events"}), ({"/timerscounters.html", "Timers/Counters"}),
                                   ({"/energy.html", "Energy"}), ({"/log.html", "Log"}), ({"/plugins.html", "Plugins"}),
                                   ({"/setup.html", "Setup"}), ({"/logout", "Log Off"})}
            sb.Append("<a href=""" & l(0) & """>" & l(1) & "</a> ")
        Next
        sb.Append("</div>" & vbCrLf)
        Return sb.ToString
    End Function

    Public Function BuildPage() As String
        ' The page's own head content precedes the jQuery includes and common script, so inline
        ' head script that calls jQuery at once would run before the library loads.
        Dim sb As New StringBuilder("<!DOCTYPE html>" & vbCrLf & "<html>" & vbCrLf & "<head>" & vbCrLf)
        sb.Append(Headers.ToString)
        sb.Append(AddJqIncludes())
        sb.Append(clsJQuery.AddCommonJavaScript())
        sb.Append("</head>" & vbCrLf & "<body>" & vbCrLf)
        sb.Append(Body.ToString)
        ' The user name is HTML-encoded; an empty name still yields an empty footer div.
        If Not suppressDefaultFooter Then sb.Append("<div class=""footer"">" & HttpUtility.HtmlEncode(PageUserName) & "</div>" & vbCrLf)
        sb.Append("</body>" & vbCrLf & "</html>" & vbCrLf)
        Return sb.ToString
    End Function

    ''' <summary>
    ''' A script posting sData (query text, or a script expression starting with "$(") to the page
    ''' every RefreshIntervalMilliSeconds and applying the reply (page commands starttimer/stoptimer
    ''' start and stop it).
    ''' </summary>
    Public Function AddAjaxHandlerPost(ByVal sData As String, ByVal sPage As String) As String
        ' Text is quoted as a literal: "ref=5" becomes "ref=5" in quotes and is sent unchanged. An
        ' expression such as "$('#f').serialize()" is inserted raw and evaluated on every tick.
        Dim sExpr As String = If(sData.StartsWith("$("), sData, """" & HttpUtility.JavaScriptStringEncode(sData) & """")
        ' RefreshIntervalMilliSeconds is read now, so later changes do not reach a script already
        ' added.
        Return AddScript("jqTimer(""" & HttpUtility.JavaScriptStringEncode(sPage) & """,function(){return " & sExpr & ";}," &
                         RefreshIntervalMilliSeconds.ToString & "," & If(TimerStartsDisabled, "true", "false") & ");")
    End Function

    Public Shared Function FormStart(ByVal sID As String, ByVal sName As String, Optional ByVal sMethod As String = "post", Optional ByVal sExtra As String = "") As String
        ' onsubmit returning false keeps the browser from submitting; values go into the
        ' attributes without encoding.
        Return "<form id=""" & sID & """ name=""" & sName & """ method=""" & sMethod & """ onsubmit=""return false;"" " & sExtra & ">"
    End Function

    Public Shared Function FormEnd() As String
        Return "</form>"
    End Function

    Public Shared Function FormTextBox(ByVal sLabel As String, ByVal sName As String, ByVal sValue As String, ByVal iSize As Integer) As String
        ' Only the value is attribute-encoded, with Nothing giving ""; label and name are inserted
        ' raw.
        Return sLabel & "<input type=""text"" id=""" & sName & """ name=""" & sName & """ size=""" & iSize.ToString & """ value=""" &
               HttpUtility.HtmlAttributeEncode(If(sValue, "")) & """>"
    End Function

    Public Shared Function FormTextArea(ByVal sLabel As String, ByVal sName As String, ByVal sValue As String, ByVal iRows As Integer, ByVal iCols As Integer, Optional ByVal bReadOnly As Boolean = False) As String
        Return Web_UI_Util.FormTextArea(sLabel, sName, sValue, iRows, iCols)
    End Function

    Public Shared Function AddHidden(ByVal sName As String, ByVal sValue As String) As String
        Return Web_UI_Util.AddHidden(sName, sValue)
    End Function

    Public Shared Function AddLink(ByVal sUrl As String, ByVal sText As String, ByVal sImage As String, ByVal iWidth As Integer, ByVal iHeight As Integer, Optional ByVal sID As String = "") As String
        ' With an image, sText is not shown at all.
        Dim s As String = If(String.IsNullOrEmpty(sImage), sText, Web_UI_Util.HTML_Graphic(sImage, iWidth, iHeight))
        ' The VB = operator treats Nothing as "", so a Nothing sID also omits the id attribute.
        Return "<a href=""" & sUrl & """" & If(sID = "", "", " id=""" & sID & """") & ">" & s & "</a>"
    End Function

    Public Shared Function DivStart(ByVal sID As String, Optional ByVal sAttributes As String = "") As String
        Return "<div id=""" & sID & """ " & sAttributes & ">"
    End Function

    Public Shared Function DivEnd() As String
        Return "</div>"
    End Function

    Public Shared Function SpanStart(ByVal sID As String) As String
        Return "<span id=""" & sID & """>"
    End Function

    Public Shared Function SpanEnd() As String
        Return "</span>"
    End Function

    ''' <summary>The message, then a count-down of iSeconds and a move to sPage.</summary>
    Public Shared Function RedirectWithCountdown(ByVal sPage As String, ByVal iSeconds As Integer, ByVal sMessage As String) As String
        ' With iSeconds 5, the span shows 5 and counts 4 to 1 at one-second ticks, and the fifth
        ' tick navigates to "/" & sPage. A value of 0 or less navigates on the first tick.
        ' sMessage and sPage are inserted raw, and the fixed id "countdown" means two of these on
        ' one page both update the first span.
        Return "<div>" & sMessage & "</div><div>Redirecting in <span id=""countdown"">" & iSeconds.ToString & "</span> seconds.</div>" &
               "<script type=""text/javascript"">var cdn=" & iSeconds.ToString & ";setInterval(function(){cdn--;if(cdn<=0){location.href='/" & sPage &
               "';}else{document.getElementById('countdown').innerHTML=cdn;}},1000);</script>"
    End Function
End Class
End Module
End Namespace
