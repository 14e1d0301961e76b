Imports System.Collections.Specialized
Imports System.Text.RegularExpressions
Imports System.Web
Imports Scheduler
Imports Scheduler.Classes
Imports Xunit

''' <summary>
''' The markup of each widget family, posted back the way the page script posts a form (see
''' clsJQuery) and read the way the page handlers read it (ParseQueryString, then the key names
''' and values they test).
''' </summary>
Public Class clsJQueryTests

    ''' <summary>Serializes the fields in html as the page script posts a form.</summary>
    Private Shared Function PostForm(ByVal html As String) As NameValueCollection
        ' Collects URL-encoded name=value pairs, all inputs first and then selects and textareas,
        ' and joins them with "&" at the end; the tests read fields by name, so this order does
        ' not matter.
        Dim lPairs As New List(Of String)
        ' Matches each attribute name with an optional double-quoted value, so bare flags such as
        ' checked or disabled still appear as keys, with an empty value.
        Dim rxAttr As New Regex("(\w[\w-]*)(?:=""([^""]*)"")?")
        Dim GetAttrs = Function(tag As String) As Dictionary(Of String, String)
                           ' Keys ignore case, so TYPE and type are the same key; a repeated
                           ' attribute keeps its last value.
                           Dim d As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
                           For Each m As Match In rxAttr.Matches(tag)
                               ' Decodes entities the way a browser reads attribute values, so
                               ' value="a&amp;b" yields "a&b".
                               d(m.Groups(1).Value) = HttpUtility.HtmlDecode(m.Groups(2).Value)
                           Next
                           Return d
                       End Function
        ' Encodes both name and value so that "&", "=", quotes and spaces survive
        ' ParseQueryString; for example "a&b" is sent as "a%26b" and comes back as "a&b".
        Dim Add = Sub(n As String, v As String) lPairs.Add(HttpUtility.UrlEncode(n) & "=" & HttpUtility.UrlEncode(v))
        For Each m As Match In New Regex("<input\b([^>]*)>").Matches(html)
            Dim a = GetAttrs(m.Groups(1).Value)
            ' As a browser does, a field with no name or with the disabled flag posts nothing;
            ' tbOff below is left out, so parts("addr") is Nothing.
            If Not a.ContainsKey("name") OrElse a.ContainsKey("disabled") Then Continue For
            ' An input with no type attribute is treated as a text box.
            Dim sType As String = If(a.ContainsKey("type"), a("type"), "text")
            If sType = "checkbox" Then
                ' Check boxes always post, as "checked" or "unchecked", so an unticked box is
                ' still present in the collection, unlike a plain browser post.
                Add(a("name"), If(a.ContainsKey("checked"), "checked", "unchecked"))
            ElseIf sType <> "radio" OrElse a.ContainsKey("checked") Then
                ' Text, hidden and other inputs post their value; a radio posts only when it
                ' carries the checked flag, so one group yields one value.
                Add(a("name"), a("value"))
            End If
        Next
        ' Singleline lets the lazy body span line breaks in a textarea, and the \1 backreference
        ' pairs each opening tag with its own closing tag.
        For Each m As Match In New Regex("<(select|textarea)\b([^>]*)>(.*?)</\1>", RegexOptions.Singleline).Matches(html)
            Dim a = GetAttrs(m.Groups(2).Value)
            If Not a.ContainsKey("name") OrElse a.ContainsKey("disabled") Then Continue For
            If m.Groups(1).Value = "textarea" Then
                Add(a("name"), HttpUtility.HtmlDecode(m.Groups(3).Value))
                Continue For
            End If
            Dim sFirst As String = Nothing, sSel As String = Nothing
            ' Option parsing needs value to be the first attribute, and it sees " selected" only
            ' when that flag directly follows the value.
            For Each o As Match In New Regex("<option value=""([^""]*)""( selected)?").Matches(m.Groups(3).Value)
                ' Remembers the first option as the fallback. Each selected option overwrites
                ' sSel, so the last selected one wins.
                If sFirst Is Nothing Then sFirst = HttpUtility.HtmlDecode(o.Groups(1).Value)
                If o.Groups(2).Success Then sSel = HttpUtility.HtmlDecode(o.Groups(1).Value)
            Next
            ' Posts the selected value, else the first option's value, else "" when the list has
            ' no options.
            Add(a("name"), If(sSel, If(sFirst, "")))
        Next
        ' ParseQueryString decodes the pairs; a name that never posted reads as Nothing, and a
        ' repeated name reads as its values joined by commas.
        Return HttpUtility.ParseQueryString(String.Join("&", lPairs))
    End Function

    ''' <summary>
    ''' Returns the first whole opening tag whose id equals sID exactly, or "" if there is none;
    ''' Regex.Escape keeps characters in the id literal.
    ''' </summary>
    Private Shared Function Tag(ByVal html As String, ByVal sID As String) As String
        Return Regex.Match(html, "<[^>]*\sid=""" & Regex.Escape(sID) & """[^>]*>").Value
    End Function

    ''' <summary>
    ''' Builds one control of each kind used on the events page, renders them together, posts the
    ''' markup and checks the value each name carries.
    ''' </summary>
    <Fact>
    Public Sub EventFormControls_PostWhatTheTriggerHandlersRead()
        ' The same suffix is appended to every control name, and each assertion looks up the full
        ' suffixed name.
        Const sUnique As String = "_7_G2_T3"
        Dim ddl As New clsJQuery.jqDropList("DeviceSelect" & sUnique, "Events", True)
        ddl.AddItem("(choose)", "-1", True)
        ddl.AddItem("Kitchen & Hall <Lamp>", "42", True)
        ddl.AddItem("Porch", "43", False)
        Dim cb As New clsJQuery.jqCheckBox("RegExFrom" & sUnique, "Regular Expression", "Events", True, True)
        cb.checked = True
        Dim cb2 As New clsJQuery.jqCheckBox("FromAnybody" & sUnique, "Anybody", "Events", True, True)
        ' The value holds "&" and double quotes, so it must be attribute-encoded on build and
        ' decoded on post to round-trip unchanged.
        Dim tb As New clsJQuery.jqTextBox("EmailFrom" & sUnique, "text", "a&b ""x""@example.com", "Events", 30, True)
        Dim ts As New clsJQuery.jqTimeSpanPicker("Offset" & sUnique, "", "Events", False)
        ts.showDays = True : ts.showSeconds = True : ts.submitForm = True
        ts.defaultTimeSpan = New TimeSpan(1, 2, 3, 4)
        Dim ts2 As New clsJQuery.jqTimeSpanPicker("Delay" & sUnique, "", "Events", True)
        ts2.defaultTimeSpan = New TimeSpan(2, 5, 0, 9)
        Dim dp As New clsJQuery.jqDatePicker("SingleDates" & sUnique, "", "Events", True, "!")
        dp.multipleDates = True
        dp.defaultDate = "1/2/2026!3/4/2026"
        Dim fs As New clsJQuery.jqLocalFileSelector("EmailAttach" & sUnique, "Events", True)
        fs.path = "/" : fs.dialogCaption = "Browse"
        ' The body has a line break and markup, so both the encoding and PostForm's decoding must
        ' keep them intact.
        Dim ta As String = FormTextArea("", "EmailBody" & sUnique, "line1" & vbCrLf & "<b>line2</b>", 20, 80, False)

        Dim html As String = ddl.Build & cb.Build & cb2.Build & tb.Build & ts.Build & ts2.Build & dp.Build & fs.Build & ta
        Dim parts = PostForm(html)

        Assert.Equal("42", parts("DeviceSelect" & sUnique))
        Assert.Equal("checked", parts("RegExFrom" & sUnique))
        Assert.Equal("unchecked", parts("FromAnybody" & sUnique))
        Assert.Equal("a&b ""x""@example.com", parts("EmailFrom" & sUnique))
        Assert.Equal(New TimeSpan(1, 2, 3, 4), TimeSpan.Parse(parts("Offset" & sUnique)))
        ' Days and seconds that are not shown are still posted rather than lost.
        Assert.Equal(New TimeSpan(2, 5, 0, 9), TimeSpan.Parse(parts("Delay" & sUnique)))
        Assert.Equal(New String() {"1/2/2026", "3/4/2026"}, parts("SingleDates" & sUnique).Split("!"c))
        Assert.Equal("line1" & vbCrLf & "<b>line2</b>", parts("EmailBody" & sUnique))
        ' A file selector with no file chosen still posts its name, with an empty value.
        Assert.Equal("", parts("EmailAttach" & sUnique))

        ' Each posting control names its page and calls the page script; submitForm marks the form.
        Assert.Contains("data-page=""Events""", Tag(html, "DeviceSelect" & sUnique))
        ' submitForm shows up as data-submit on the picker's own tag.
        Assert.Contains("data-submit=""1""", Tag(html, "Offset" & sUnique))
        Assert.Contains("onchange=""jqAction(this,event)""", Tag(html, "RegExFrom" & sUnique))
        ' The selector's browse control has the id name & "_browse" and carries the path as
        ' data-path.
        Assert.Contains("data-path=""/""", Tag(html, "EmailAttach" & sUnique & "_browse"))

        ' A list without auto post back, a check box without it and a disabled box post nothing by themselves.
        Dim dl As New clsJQuery.jqDropList("replace_keep", "", False)
        ' Auto post back is set False twice, through the constructor and through the property, so
        ' no page-script call is attached.
        dl.autoPostBack = False
        dl.AddItem("a", "1", False)
        dl.AddItem("b", "2", False)
        Dim cbQuiet As New clsJQuery.jqCheckBox("Install_U0001", "", "interfaces", False, False)
        cbQuiet.functionToCallOnClick = "doThis()"
        Dim tbOff As New clsJQuery.jqTextBox("addr", "text", "x", "dev", 10, False)
        tbOff.enabled = False
        Dim html2 As String = dl.Build & cbQuiet.Build & tbOff.Build
        Assert.DoesNotContain("jqAction", Tag(html2, "replace_keep"))
        Assert.Contains("onclick=""doThis()""", Tag(html2, "Install_U0001"))
        Assert.DoesNotContain("jqAction", Tag(html2, "Install_U0001"))
        parts = PostForm(html2)
        ' Neither item is selected, so the first option's value "1" is posted.
        Assert.Equal("1", parts("replace_keep"))
        ' The disabled text box is left out of the post altogether.
        Assert.Null(parts("addr"))
    End Sub

    <Fact>
    Public Sub ChoiceLists_PostTheSelectionsTheirHandlersSplit()
        ' Multi select: the hidden field carries the values joined by "|" (split by the device and
        ' events pages, and posted again as <name>.close when the list closes).
        Dim ms As New clsJQuery.jqMultiSelect("set_group", "Events", False)
        ' Lights and Security are selected, so the hidden field posts "Lights|Security".
        ms.AddItem("Lights", "Lights", True)
        ms.AddItem("Heating", "Heating", False)
        ms.AddItem("Security", "Security", True)
        ' Radio: values maps label to posted value; checked matches it without case.
        Dim rb As New clsJQuery.jqRadioButton("StatusControl_1", "deviceutility", True)
        rb.values.Add("both", "Both")
        rb.values.Add("control", "Control")
        ' "both" matches the value "Both" ignoring case, so "Both" posts; for ry, "1" matches
        ' Cost's value.
        rb.checked = "both"
        Dim ry As New clsJQuery.jqRadioButton("DisplayYAxis", "Energy", False)
        ry.values.Add("Usage", "0")
        ry.values.Add("Cost", "1")
        ry.checked = "1"
        ' Selector: the hidden field named by the id carries the selected values joined by ",".
        Dim sel As New clsJQuery.jqSelector("Layers", "Energy", True)
        sel.AddItem("Layer A", "1", True)
        sel.AddItem("Layer B", "2", False)
        sel.AddItem("Layer C", "3", True)
        sel.id = "oLayers"
        ' With JustValues set, the post is the bare values "1,3" of the two selected layers.
        sel.JustValues = True

        Dim html As String = ms.Build & rb.Build & ry.Build & sel.Build
        Dim parts = PostForm(html)
        Assert.Equal(New String() {"Lights", "Security"}, parts("set_group").Split("|"c))
        Assert.Equal("Both", parts("StatusControl_1"))
        Assert.Equal("1", parts("DisplayYAxis"))
        Assert.Equal("1,3", parts("oLayers"))
        Assert.Null(parts("Layers"))
        ' The multi select's list is the element the events page addresses as ms_<name>_1.
        Assert.Contains("data-for=""set_group""", Tag(html, "ms_set_group_1"))
        ' The first radio of a group has the id <name>_1 and carries the group id as data-id.
        Assert.Contains("data-id=""DisplayYAxis""", Tag(html, "DisplayYAxis_1"))
    End Sub

    <Fact>
    Public Sub Buttons_AndDialogs_PostOrNavigateAsSet()
        Dim b As New clsJQuery.jqButton("AddNewGroup", "", "Events", False)
        b.imagePathNormal = "/images/add.png"
        b.toolTip = "Add"
        Dim bb As New clsJQuery.jqButton("BlockUI", "", "Energy", True)
        bb.id = "bBlockUI"
        bb.visible = False
        bb.functionToCallOnClick = clsJQuery.jqBlockUI.functionDisplayMessage("It's <busy>")
        Dim link As New clsJQuery.jqButton("devname", "Lamp", "deviceutility", False)
        link.url = "deviceutility?ref=5&edit=1"
        link.hyperlink = True
        Dim nav As New clsJQuery.jqButton("shop", "Shop", "", False)
        nav.url = "http://127.0.0.1/shop"
        nav.urlNewWindow = True
        Dim plain As New clsJQuery.jqButton("replace_submit", "Replace", "", True)
        ' With stayOnPage False the button is a plain submit, with no jqAction.
        plain.stayOnPage = False

        Dim sB As String = Tag(b.Build, "AddNewGroup")
        Assert.Contains("value=""submit""", sB)
        Assert.Contains("name=""AddNewGroup""", sB)
        Assert.Contains("<img src=""/images/add.png""", b.Build)
        Dim sBB As String = Tag(bb.Build, "bBlockUI")
        Assert.Contains("name=""BlockUI""", sBB)
        Assert.Contains("display:none;", sBB)
        Assert.Matches("onclick=""\$\.blockUI\(.*\);jqAction\(this,event\)""", sBB)
        Assert.DoesNotContain("<busy>", bb.functionToCallOnClick)
        Assert.StartsWith("<a ", link.Build)
        Assert.Contains("href=""deviceutility?ref=5&amp;edit=1""", link.Build)
        Assert.DoesNotContain("jqAction", link.Build)
        Assert.Contains("data-url=""http://127.0.0.1/shop"" data-newwindow=""1""", nav.Build)
        Assert.Contains("type=""submit""", plain.Build)
        Assert.DoesNotContain("jqAction", plain.Build)

        ' Dialog buttons: Ok always, Cancel only when asked, Cancel=True posts only when asked.
        Dim d1 As String = clsJQuery.AddDialog("dyndialog", "", 0, True, "deviceutility", "", "Hide selected device(s)", "Ok", -1, -1, False, True, False)
        Dim d2 As String = clsJQuery.AddDialog("dyndialog1", "", 0, True, "LinuxTools", "", "Restart", "Ok", -1, -1, True, False, False)
        Assert.Contains("data-dialog=""dyndialog""", Tag(d1, "dyndialog_ok"))
        Assert.Contains("data-postcancel=""1""", d1)
        Assert.DoesNotContain("_cancel", d1)
        Assert.Contains("data-jq=""dialogcancel""", Tag(d2, "dyndialog1_cancel"))
        Assert.DoesNotContain("data-postcancel", d2)
    End Sub

    <Fact>
    Public Sub SlidingTabs_AndTabs_KeepTheIdsThePageUpdates()
        Dim st As New clsJQuery.jqSlidingTab("EventTabGroup_5", "Events", False)
        ' callGetOnOpenClose adds data-get="1" to the tab header.
        st.callGetOnOpenClose = True
        ' The header has a selected form (an input) and an unselected form (text); while the tab
        ' is closed the _sel span is hidden and the _unsel span is shown.
        st.tab.tabName.Selected = "<input name=""GroupName_5"">"
        st.tab.tabName.Unselected = "Group 5"
        ' Content pieces are concatenated in the order added inside <name>_content, which stays
        ' hidden while the tab is closed.
        st.tab.AddContent("<p>one</p>")
        st.tab.AddContent("<p>two</p>")
        Dim html As String = st.Build
        ' The events page answers <name>=tab_open (GET and post) and updates these ids.
        Dim sHead As String = Tag(html, "EventTabGroup_5_span")
        Assert.Contains("data-name=""EventTabGroup_5"" data-tab=""tab""", sHead)
        Assert.Contains("data-get=""1""", sHead)
        Assert.Matches("id=""EventTabGroup_5_content""[^>]*style=""display:none;"">" & Regex.Escape("<p>one</p><p>two</p>"), html)
        Assert.Contains("style=""display:none;", Tag(html, "EventTabGroup_5_sel"))
        Assert.DoesNotContain("display:none", Tag(html, "EventTabGroup_5_unsel"))

        Dim sl As New clsJQuery.jqSlidingTab("GraphEdit", "Energy", False)
        ' Setting tab.name replaces the default data-tab value "tab".
        sl.tab.name = "stGraphData"
        ' initiallyOpen adds data-open="1" and leaves the content div visible.
        sl.initiallyOpen = True
        sl.tab.tabName.Unselected = "Edit"
        html = sl.Build
        Assert.Contains("data-tab=""stGraphData""", html)
        Assert.Contains("data-open=""1""", html)
        Assert.Contains("<span id=""GraphEdit_sel"">Edit</span>", html)
        Assert.DoesNotContain("display:none", Tag(html, "GraphEdit_content"))

        ' Tabs: div ids take "_" for spaces, defaultTab picks the open one, clicks post id=<div id>.
        Dim jt As New clsJQuery.jqTabs("devtabs", "deviceutility")
        For Each s As String In New String() {"Configuration", "Device InformationID", "Advanced"}
            Dim t As New clsJQuery.Tab
            t.tabTitle = s
            ' The div id keeps its space here; the built id replaces it with "_", giving
            ' Device_InformationID.
            t.tabDIVID = s
            t.tabContent = "[" & s & "]"
            jt.tabs.Add(t)
        Next
        ' defaultTab is given in its spaced form and still selects that tab, so its div is visible
        ' while Configuration's is hidden.
        jt.defaultTab = "Device InformationID"
        jt.postOnTabClick = True
        html = jt.Build
        Assert.DoesNotContain("display:none", Tag(html, "Device_InformationID"))
        Assert.Contains("display:none", Tag(html, "Configuration"))
        ' Each tab header has the id <div id>_tab and carries the div id as data-id;
        ' postOnTabClick adds data-post.
        Assert.Contains("data-id=""Advanced""", Tag(html, "Advanced_tab"))
        Assert.Contains("data-post=""1""", Tag(html, "Advanced_tab"))
    End Sub

End Class
