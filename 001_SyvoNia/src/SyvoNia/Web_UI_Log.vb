' Renders the event log page and handles its form posts: a collapsible filter panel, a toolbar, a
' column header and a scrolling panel of log entries shown in pages of 1000. GetPage draws the
' controls from the shared Log_* filter and paging values and from distinct values read from the
' log database. postBackProc writes posted control values back into those same Log_* values and
' usually queues a REFRESH, so the next GetPage call renders with them. With Auto Update on, the
' page keeps posting action=update_log, and postBackProc replaces only the entries div, and only
' when the match count has changed. Paging depends on Log_Page_Index (an offset in steps of 1000),
' Log_Page_Filtered_Start_Index (the record ID the current page starts from) and
' Log_Page_Start_Col, which BuildLogPanel fills so that Previous can find an earlier page's start
' ID.
Imports System.Text
Imports Scheduler
Imports Scheduler.PageBuilderAndMenu
Imports Scheduler.Classes
Imports System.Web
Imports HSCF.Parsing
Imports System.Text.RegularExpressions
Imports HomeSeerAPI

Namespace SyvoNia
''' <summary>
''' The base page builder receives the page name. The fields below are kept between requests on one
''' instance, so the busy flag and last match count carry over from one auto-update post to the
''' next.
''' </summary>
Public Class Web_UI_Log
    Inherits clsPageBuilder

#Region "JQuery Pages"
    ''' <summary>
    ''' Used as the outer div id and as the page name given to every control, so control posts come
    ''' back to this page's postBackProc.
    ''' </summary>
    Public Const PAGE_NAME As String = "EventLog"
#End Region

    Public Sub New(ByVal pagename As String)
        MyBase.New(pagename)
    End Sub

    ''' <summary>
    ''' Applies the same two access checks GetPage makes before drawing the page. It returns True
    ''' for the CheckUserAccess(1) case, and for the CheckUserAccess(8) case when the user lacks the
    ''' ACCESS_LOG page right. It guards both the auto-update post and the loadlog request.
    ''' </summary>
    Private Function LogAccessDenied(ByVal userName As String) As Boolean
        If CheckUserAccess(1) Then Return True
        If CheckUserAccess(8) AndAlso Not CheckUserPageAccess(userName, Users.ePAGE_ACCESS.ACCESS_LOG) Then Return True
        Return False
    End Function

    ''' <summary>
    ''' Returns False only when every compared setting still has its default: the start is the app
    ''' start time down to the second, the start hour and minute are those of the app start, the end
    ''' is 23:59, priority is 0 with Ignore Priority on, there is no type, error code or source, the
    ''' end date is in the future and there is no search text. Any difference returns True, and
    ''' GetPage then labels the tab "Filter (Enabled)". Log_Entry_Regex and Log_Show_From are not
    ''' compared.
    ''' </summary>
    Private Function FilterSet() As Boolean
        If Log_Date_Start.Year = SC_Main.AppStartDateTime.Year _
        And Log_Date_Start.Month = SC_Main.AppStartDateTime.Month _
        And Log_Date_Start.Day = SC_Main.AppStartDateTime.Day _
        And Log_Date_Start.Hour = SC_Main.AppStartDateTime.Hour _
        And Log_Date_Start.Minute = SC_Main.AppStartDateTime.Minute _
        And Log_Date_Start.Second = SC_Main.AppStartDateTime.Second _
        _
        And Log_Time_Start_HR = SC_Main.AppStartDateTime.Hour _
        And Log_Time_End_HR = 23 _
        _
        And Log_Time_Start_MN = SC_Main.AppStartDateTime.Minute _
        And Log_Time_End_MN = 59 _
        _
        And Log_Priority = 0 _
        And Log_Show_NoPri = True _
        And Log_Type = "" _
        _
        And Log_ErrorCode = 0 _
        And Log_ErrorCode_ShowAll = False _
        _
        And Log_From = "" _
        _
        And Log_Date_End > DateTime.Now _
        _
        And Log_Entry_Text = "" Then
            Return False
        Else
            Return True
        End If
    End Function

    ''' <summary>
    ''' Each block below is an independent If, so one post can set several values and queue several
    ''' commands. Every path that gets past the startup and shutdown check ends in the base
    ''' postBackProc.
    ''' </summary>
    Public Overrides Function postBackProc(ByRef state As StateObject, Data As String) As String
        ' While the application is starting up or shutting down, the post is ignored and an empty
        ' response is returned.
        If gInShutDown Or gStartingUp Then Return ""
        ' Decodes the URL-encoded form body into name and value pairs. A control that was not
        ' posted reads back as Nothing, so its comparisons below are simply False.
        Dim parts As Collections.Specialized.NameValueCollection = HttpUtility.ParseQueryString(Data)

        If parts Is Nothing Then
            Return MyBase.postBackProc(state, Data)
        End If

        '######### START CUSTOM LOG FILTER ################################################################
        If parts("page_next") = "Submit" Then
            ' log_page_index and id_end are hidden fields written by BuildLogPanel. The offset
            ' moves forward one page, and the next page starts at the last ID the current page
            ' showed. Example: offset 0 with id_end 5120 gives offset 1000 and start ID 5120.
            Log_Page_Index = Convert.ToInt32(parts("log_page_index"))
            Log_Page_Index += 1000
            Log_Page_Filtered_Start_Index = Convert.ToInt32(parts("id_end"))
            Log_Page_Previous_Page_Start_Index = Convert.ToInt32(parts("id_start"))
            pageCommands.Add("REFRESH", True)
        End If
        If parts("page_previous") = "Submit" Then
            ' Steps the offset back one page, stopping at 0. The start ID is then taken from the
            ' value BuildLogPanel recorded for that offset. If no value was recorded, Item throws
            ' and the start falls back to 0.
            Log_Page_Index = Convert.ToInt32(parts("log_page_index"))
            If Log_Page_Index > 0 Then
                Log_Page_Index -= 1000
            End If

            Try
                Log_Page_Filtered_Start_Index = Log_Page_Start_Col.Item(Log_Page_Index)
            Catch ex As Exception
                Log_Page_Filtered_Start_Index = 0
            End Try
            pageCommands.Add("REFRESH", True)
        End If
        ' Posted by the hidden auto-update handler that GetPage adds. Denied users get no update,
        ' and the base result is returned unchanged.
        If parts("action") = "update_log" AndAlso Not LogAccessDenied(state.UserName) Then
            Try
                ' logbusy stops a second update post from starting a count and rebuild while one
                ' is already running. It is cleared after the inner Try, so a failed count or
                ' build does not leave it set.
                If logbusy = False Then
                    logbusy = True
                    Try
                        Dim entry As Integer = gLogSystem.GetDBLogDataMatchCountOnly
                        ' Rebuilds only when the number of matching entries differs from the
                        ' number at the last rebuild. Example: with last_entry 250, a count of 250
                        ' sends nothing, while 251 replaces logentriesdiv and stores 251.
                        If entry <> last_entry Then
                            divToUpdate.Add("logentriesdiv", BuildLogPanel())
                            last_entry = entry
                            ' When newest entries are at the bottom, the region is scrolled to its
                            ' end so the new entries are visible. BuildLogPanel passes the
                            ' opposite flag to GetLogHTML.
                            If gLogOrderBottom Then
                                pageCommands.Add("executefunction", "$('#logentries').scrollTop($('#logentries')[0].scrollHeight);")
                            End If
                        End If
                    Catch ex As Exception

                    End Try
                    logbusy = False

                End If
            Catch ex As Exception

            End Try

        End If


        ' Stores whether the filter tab is open so that GetPage can restore it through
        ' initiallyOpen on the next render.
        If parts("slfilter") = "filter_open" Then
            Log_Filter_SLider_Is_Open = True
        End If
        If parts("slfilter") = "filter_close" Then
            Log_Filter_SLider_Is_Open = False
        End If
        ' The gear button's post moves the browser to the Setup page.
        If parts("Settings") = "Submit" Then
            pageCommands.Add("newpage", "Setup")
        End If
        ' This runs in the same post as the earlier page_previous block. It then moves the start
        ' ID back by 1000, stopping at 0, after the lookup above has set it.
        If parts("page_previous") = "Submit" Then
            Log_Page_Filtered_Start_Index -= 1000
            If Log_Page_Filtered_Start_Index < 0 Then Log_Page_Filtered_Start_Index = 0
            pageCommands.Add("REFRESH", True)
        End If
        ' Toggling Auto Update reloads the page instead of refreshing it, so GetPage re-renders
        ' with or without the 2 second refresh interval and the hidden update handler.
        If parts("cb_auto_update") = "checked" Then
            Log_Auto_Update = True
            pageCommands.Add("newpage", "/" & "EventLog")
        End If
        If parts("cb_auto_update") = "unchecked" Then
            Log_Auto_Update = False
            pageCommands.Add("newpage", "/" & "EventLog")
        End If
        ' Clear View clears the filter and sets the start to now, so only entries logged from this
        ' moment on match. Reset, below, only clears the filter.
        If parts("but_clear_view") = "Submit" Then
            gLogSystem.ClearFilter()
            Log_Date_Start = Now
            pageCommands.Add("REFRESH", True)
        End If
        If parts("but_refresh") = "Submit" Then
            pageCommands.Add("REFRESH", True)
        End If
        If parts("but_clear_filter") = "Submit" Then
            gLogSystem.ClearFilter()

            pageCommands.Add("REFRESH", True)
        End If
        ' Apply copies every filter control into the Log_* values. A date that cannot be read
        ' becomes Nothing, which is Date.MinValue. A number that cannot be read becomes -1, which
        ' the code below treats as not set.
        If parts("but_search") = "Submit" Then
            Dim priority As Integer
            Dim do_ignore_priority_records As Boolean = False
            Dim do_regex_search As Boolean = False
            Dim date_local As Date

            ' A missing search box yields Nothing, which is stored as an empty string so later
            ' string comparisons keep working.
            Log_Entry_Text = parts("tb_search")
            If Log_Entry_Text Is Nothing Then Log_Entry_Text = ""

            Try
                date_local = CDate(parts("dl_start_date"))
            Catch ex As Exception
                date_local = Nothing
            End Try
            Log_Date_Start = date_local

            Try
                date_local = CDate(parts("dl_end_date"))
            Catch ex As Exception
                date_local = Nothing
            End Try
            Log_Date_End = date_local

            Try
                priority = Convert.ToInt32(parts("dl_start_hr"))
            Catch ex As Exception
                priority = -1
            End Try
            Log_Time_Start_HR = priority

            Try
                priority = Convert.ToInt32(parts("dl_end_hr"))
            Catch ex As Exception
                priority = -1
            End Try
            Log_Time_End_HR = priority

            Try
                priority = Convert.ToInt32(parts("dl_start_mn"))
            Catch ex As Exception
                priority = -1
            End Try
            Log_Time_Start_MN = priority

            Try
                priority = Convert.ToInt32(parts("dl_end_mn"))
            Catch ex As Exception
                priority = -1
            End Try
            Log_Time_End_MN = priority

            Try
                priority = Convert.ToInt32(parts("dl_priority"))
            Catch ex As Exception
                priority = -1
            End Try
            Log_Priority = priority

            ' The Ignore Priority checkbox feeds Log_Show_NoPri. Left unchecked, it stores False.
            If parts("cb_priority_records") = "checked" Then do_ignore_priority_records = True

            Log_Type = parts("dl_type")
            ' "Any" is the first item GetPage puts in the type list. It is stored as an empty
            ' type, which means no type filter.
            If Log_Type = "Any" Then Log_Type = ""

            Try
                priority = Convert.ToInt32(parts("dl_errorcode"))
            Catch ex As Exception
                priority = -1
            End Try
            Log_ErrorCode = priority

            If parts("cb_regex") = "checked" Then do_regex_search = True

            Log_Show_NoPri = do_ignore_priority_records

            Log_Entry_Regex = do_regex_search

            ' An end date earlier than the start date is raised to the start date. Example: start
            ' 5/3 and end 5/1 give end 5/3. When the start is Nothing, the end is instead set to
            ' Date.MaxValue, which leaves the range open.
            If Log_Date_End < Log_Date_Start Then
                Log_Date_End = Log_Date_Start
                If Log_Date_Start = Nothing Then
                    Log_Date_End = Date.MaxValue
                End If
            End If
            ' A range edge without a date also drops its hour and minute, so that stray times are
            ' not applied to an empty bound.
            If Log_Date_Start = Nothing Then
                Log_Time_Start_HR = -1
                Log_Time_Start_MN = -1
            End If
            If Log_Date_End = Date.MaxValue Then
                Log_Time_End_HR = -1
                Log_Time_End_MN = -1
            End If


            ' Comparing with Nothing means later than Date.MinValue. The date picks up the chosen
            ' hour, then the chosen minute, with seconds set to zero, and then the app start's
            ' seconds are added. Example: 5/3 with 14 and 30, when the app started at :17, gives
            ' 5/3 14:30:17. This matches the second-level comparison in FilterSet.
            If Log_Date_Start > Nothing Then
                If Log_Time_Start_HR >= 0 Then
                    Log_Date_Start = New Date(Log_Date_Start.Year, Log_Date_Start.Month, Log_Date_Start.Day, Log_Time_Start_HR, Log_Date_Start.Minute, 0)
                End If
                If Log_Time_Start_MN >= 0 Then
                    Log_Date_Start = New Date(Log_Date_Start.Year, Log_Date_Start.Month, Log_Date_Start.Day, Log_Date_Start.Hour, Log_Time_Start_MN, 0)
                End If
                Log_Date_Start = Log_Date_Start.AddSeconds(SC_Main.AppStartDateTime.Second)
            End If

            ' The end gets the chosen hour and minute with seconds set to zero and nothing added.
            ' Example: 23 and 59 give 23:59:00. A MaxValue end is left untouched.
            If Log_Date_End < Date.MaxValue Then
                If Log_Time_End_HR >= 0 Then
                    Log_Date_End = New Date(Log_Date_End.Year, Log_Date_End.Month, Log_Date_End.Day, Log_Time_End_HR, Log_Date_End.Minute, 0)
                End If
                If Log_Time_End_MN >= 0 Then
                    Log_Date_End = New Date(Log_Date_End.Year, Log_Date_End.Month, Log_Date_End.Day, Log_Date_End.Hour, Log_Time_End_MN, 0)
                End If
            End If

            ' A new filter always restarts paging at the first page.
            Log_Page_Filtered_Start_Index = 0

            pageCommands.Add("REFRESH", True)
        End If

        ' Log_Show_From and Log_Hide_FE are always set as opposites.
        If parts("cb_show_from") = "checked" Then
            Log_Show_From = True
            Log_Hide_FE = False
            pageCommands.Add("REFRESH", True)
        End If
        If parts("cb_show_from") = "unchecked" Then
            Log_Show_From = False
            Log_Hide_FE = True
            pageCommands.Add("REFRESH", True)
        End If
        '######### END CUSTOM LOG FILTER ################################################################
        Return MyBase.postBackProc(state, Data)
    End Function

    ''' <summary>
    ''' The highest log ID at the moment the page was rendered. It is written into the auto-update
    ''' post data.
    ''' </summary>
    Private LastLogIDFetched As Integer

    Private logbusy As Boolean
    Private last_entry As Integer
    ''' <summary>
    ''' Returns the whole page, or only the entries panel when the query contains loadlog=yes. Any
    ''' exception is written to the monitor and the string "error" is returned.
    ''' </summary>
    Public Overrides Function GetPage(ByRef state As StateObject, queryString As String) As String

        Dim StB As New StringBuilder
        Dim dl_end_found As Boolean

        Try

            ' These jQuery flags are set before reset so that the page built by the base class
            ' includes the scrolling region, checkbox and block UI support used below.
            UsesJqAll = False
            UsesjqScrollingRegion = True
            UsesjqCheckBox = True
            UsesjqBlockUI = True

            MyBase.reset()

            Dim parts As Collections.Specialized.NameValueCollection = Nothing
            If (queryString <> "") Then
                parts = HttpUtility.ParseQueryString(queryString)
            End If

            If Not parts Is Nothing Then

                ' Serves just the panel HTML for loadlog requests, after the same access check
                ' that update posts use. A denied user gets an empty string.
                If parts("loadlog") = "yes" Then
                    If LogAccessDenied(state.UserName) Then Return ""
                    Return BuildLogPanel()
                End If
            End If

            StB.Append(AddTitleBar("Log", state.UserName, False))
            ' Guests are stopped first. Users in the CheckUserAccess(8) case also need the
            ' ACCESS_LOG page right. Either refusal still returns a built page carrying only the
            ' title bar and a message.
            If CheckUserAccess(1) Then
                StB.Append("<b>Web guests cannot access this page</b>")
                MyBase.AddBody(StB.ToString)
                Return MyBase.BuildPage()
            End If
            If CheckUserAccess(8) Then
                If CheckUserPageAccess(state.UserName, Users.ePAGE_ACCESS.ACCESS_LOG) Then


                Else
                    StB.Append("<b>User " & state.UserName & " does not have access to this page</b>")
                    MyBase.AddBody(StB.ToString)
                    Return MyBase.BuildPage()
                End If
            End If

            StB.Append(Scheduler.PageBuilderAndMenu.clsPageBuilder.DivStart(PAGE_NAME, ""))

            StB.Append(Scheduler.PageBuilderAndMenu.clsPageBuilder.DivStart("errormessage", "class='errormessage'"))
            StB.Append(Scheduler.PageBuilderAndMenu.clsPageBuilder.DivEnd)

            If gLogEnabled Then

                If Log_Auto_Update Then
                    ' With Auto Update on, the base page refreshes every 2000 ms.
                    RefreshIntervalMilliSeconds = 2000
                End If

                'START CUSTOM LOG FILTER
                If gLogEnabled Then

                    StB.Append(clsPageBuilder.FormStart("filterform", "filterform", "Post"))
                    ' Opening and closing the tab does not trigger a GET request. Its starting
                    ' state comes from the value stored by the slfilter post.
                    Dim stp As New clsJQuery.jqSlidingTab("slfilter", PAGE_NAME, False)
                    stp.callGetOnOpenClose = False
                    stp.initiallyOpen = Log_Filter_SLider_Is_Open

                    Dim sb_tab As New StringBuilder

                    sb_tab.Append(HTML_StartTable(0, 0, 100, "", ""))

                    sb_tab.Append(HTML_StartRow())

                    sb_tab.Append(HTML_StartCell("tablecolumn", 1))
                    sb_tab.Append("Search Text")
                    sb_tab.Append("</td>")

                    sb_tab.Append(HTML_StartCell("tablecolumn", 1))
                    sb_tab.Append("Type")
                    sb_tab.Append("</td>")

                    sb_tab.Append(HTML_StartCell("tablecolumn", 1))
                    sb_tab.Append("Date Range")
                    sb_tab.Append("</td>")

                    sb_tab.Append(HTML_StartCell("tablecolumn", 1))
                    sb_tab.Append("Time Range")
                    sb_tab.Append("</td>")

                    sb_tab.Append(HTML_StartCell("tablecolumn", 1))
                    sb_tab.Append("Priority")
                    sb_tab.Append("</td>")

                    sb_tab.Append(HTML_StartCell("tablecolumn", 1))
                    sb_tab.Append("Error Code")
                    sb_tab.Append("</td>")

                    sb_tab.Append("</tr>" & vbCrLf)

                    sb_tab.Append(HTML_StartRow())

                    sb_tab.Append(HTML_StartCell("tablecolumn", 1))
                    ' Shows the current search text so that the filter survives re-renders.
                    Dim jtb As New clsJQuery.jqTextBox("tb_search", "text", Log_Entry_Text, PAGE_NAME, 40, False)
                    jtb.toolTip = "Enter just a word to find any log entry that contains the word, use """" to find an exact match on a complete log entry"

                    jtb.editable = True
                    sb_tab.Append(jtb.Build)
                    sb_tab.Append("<br>")
                    Dim jcbr As New clsJQuery.jqCheckBox("cb_regex", "Regular Expression", PAGE_NAME, True, False)
                    jcbr.checked = Log_Entry_Regex
                    sb_tab.Append(jcbr.Build)
                    sb_tab.Append("</td>")

                    sb_tab.Append(HTML_StartCell("tablecolumn", 1))
                    Dim jdt As New clsJQuery.jqDropList("dl_type", PAGE_NAME, False)
                    Dim selected As Boolean
                    ' "Any" is pre-selected only when no type is stored. Otherwise the loop
                    ' selects the stored type if it is among the distinct types in the log.
                    If Log_Type = "" Then
                        selected = True
                    End If
                    jdt.AddItem("Any", "Any", selected)
                    Dim entries() As String = HSDBLog.GetLog_Unique(AlvoTra.LogDatabase.enumGetLogUnique.Log_Type)
                    Dim i As Integer
                    If entries IsNot Nothing AndAlso entries.Length > 0 Then
                        For i = 0 To entries.Length - 1
                            selected = False
                            If Not StringIsNullOrEmpty(Log_Type) Then
                                If Log_Type = entries(i) Then
                                    selected = True
                                End If

                            End If
                            jdt.AddItem(entries(i), entries(i), selected)
                        Next
                    End If

                    sb_tab.Append(jdt.Build)
                    sb_tab.Append("</td>")

                    sb_tab.Append(HTML_StartCell("tablecolumn", 1))
                    Dim dl_start As New clsJQuery.jqDropList("dl_start_date", PAGE_NAME, False)
                    Dim dl_end As New clsJQuery.jqDropList("dl_end_date", PAGE_NAME, False)


                    ' Offers every calendar day from the first logged date to the last. Each step
                    ' adds one day and stops once day.Date passes enddate, which includes its
                    ' time. Example: a first date of 5/1 10:00 and a last of 5/3 08:00 give 5/1,
                    ' 5/2 and 5/3. The end date is added separately only when the last listed
                    ' day-of-month differs from it. An overflow from AddDays ends the list without
                    ' error.
                    Dim startdate As Date = HSDBLog.GetLog_Date(True)
                    Dim enddate As Date = HSDBLog.GetLog_Date(False)
                    Dim dates As New List(Of String)
                    dates.Add(startdate.ToShortDateString())
                    Try
                        Dim day As Date = startdate
                        Dim last_day As Date = startdate
                        Do
                            day = day.AddDays(1)
                            If day.Date > enddate Then
                                If last_day.Day <> enddate.Day Then
                                    dates.Add(enddate.ToShortDateString())
                                End If
                                Exit Do
                            End If
                            dates.Add(day.ToShortDateString())
                            last_day = day
                        Loop
                    Catch ex As Exception
                    End Try
                    If dates.Count >= 1 Then
                        For i = 0 To dates.Count - 1
                            selected = False
                            Dim d_short As String = dates.Item(i)
                            ' Items are matched by short date string. The end list selects the
                            ' stored end date, or its last item when nothing matched, so an
                            ' open-ended MaxValue end shows the latest log date.
                            If d_short = Log_Date_Start.ToShortDateString Then
                                selected = True
                            End If

                            dl_start.AddItem(d_short, d_short, selected)

                            selected = False
                            If d_short = Log_Date_End.ToShortDateString Then
                                selected = True
                                dl_end_found = True
                            End If
                            If i = dates.Count - 1 And dl_end_found = False Then
                                selected = True
                            End If

                            dl_end.AddItem(d_short, d_short, selected)

                        Next
                    End If

                    sb_tab.Append(dl_start.Build)
                    sb_tab.Append("<br>")
                    sb_tab.Append(dl_end.Build)
                    sb_tab.Append("</td>")

                    sb_tab.Append(HTML_StartCell("tablecolumn", 1))

                    Dim dl_start_hr As New clsJQuery.jqDropList("dl_start_hr", PAGE_NAME, False)
                    Dim dl_start_mn As New clsJQuery.jqDropList("dl_start_mn", PAGE_NAME, False)
                    Dim dl_end_hr As New clsJQuery.jqDropList("dl_end_hr", PAGE_NAME, False)
                    Dim dl_end_mn As New clsJQuery.jqDropList("dl_end_mn", PAGE_NAME, False)

                    ' Hour items carry 0 to 23 as values. Hour 0 is shown as "Midnight". Other
                    ' hours show today's short time with ":00" removed, so in a 12-hour culture
                    ' "2:00 PM" becomes "2 PM". An hour is selected only when the bound has a date
                    ' and its stored hour is not -1. dl_end_found is reused here as the end
                    ' selection flag.
                    For j = 0 To 23
                        selected = False
                        dl_end_found = False
                        If Log_Date_Start > Nothing Then
                            If Log_Time_Start_HR >= 0 Then
                                If Log_Date_Start.Hour = j Then
                                    selected = True
                                End If

                            End If
                        End If
                        If Log_Date_End > Nothing Then
                            If Log_Time_End_HR >= 0 Then
                                If Log_Date_End.Hour = j Then
                                    dl_end_found = True
                                End If

                            End If
                        End If
                        If j = 0 Then
                            dl_start_hr.AddItem("Midnight", j.ToString, selected)
                            dl_end_hr.AddItem("Midnight", j.ToString, dl_end_found)
                        Else
                            Dim dt As New Date(Now.Year, Now.Month, Now.Day, j, 0, 0)
                            Dim s As String = dt.ToShortTimeString
                            s = Replace(s, ":00", "")
                            dl_start_hr.AddItem(s, j.ToString, selected)
                            dl_end_hr.AddItem(s, j.ToString, dl_end_found)
                        End If
                    Next
                    ' Minute items are labelled "00" to "59" and valued 0 to 59. Both the start
                    ' and end selections are checked only when a start date exists.
                    For j = 0 To 59

                        selected = False
                        dl_end_found = False
                        If Log_Date_Start > Nothing Then
                            If Log_Time_Start_MN >= 0 Then
                                If Log_Date_Start.Minute = j Then
                                    selected = True
                                End If

                            End If
                            If Log_Time_End_MN >= 0 Then
                                If Log_Date_End.Minute = j Then
                                    dl_end_found = True
                                End If
                            End If
                        End If
                        dl_start_mn.AddItem(Format(j, "00"), j.ToString, selected)
                        dl_end_mn.AddItem(Format(j, "00"), j.ToString, dl_end_found)
                    Next
                    sb_tab.Append(dl_start_hr.Build)
                    sb_tab.Append("&nbsp&nbsp")
                    sb_tab.Append(dl_start_mn.Build)
                    sb_tab.Append("<br>")
                    sb_tab.Append(dl_end_hr.Build)
                    sb_tab.Append("&nbsp&nbsp")
                    sb_tab.Append(dl_end_mn.Build)

                    sb_tab.Append("</td>")


                    sb_tab.Append(HTML_StartCell("tablecolumn", 1))

                    Dim dl_pri As New clsJQuery.jqDropList("dl_priority", PAGE_NAME, False)
                    ' Distinct priorities from the log. Val reads the leading number of each
                    ' entry. An item is selected only when it is positive and equal to the stored
                    ' priority, so priority 0 leaves nothing selected.
                    entries = HSDBLog.GetLog_Unique(AlvoTra.LogDatabase.enumGetLogUnique.Priority)
                    Dim pairs() As HomeSeerAPI.Pair
                    If entries IsNot Nothing AndAlso entries.Length > 0 Then
                        ReDim pairs(entries.Length)
                        pairs(0).Name = ""
                        pairs(0).Value = ""
                        For j = 0 To entries.Length - 1
                            selected = False
                            Dim entry_value As Integer = Convert.ToInt32(Val(entries(j).Trim))
                            If entry_value > 0 Then
                                If entry_value = Log_Priority Then
                                    selected = True
                                End If
                            End If
                            dl_pri.AddItem(GetPriorityLabel(entry_value), entry_value.ToString, selected)
                        Next
                    End If

                    sb_tab.Append(dl_pri.Build)
                    sb_tab.Append("<br>")
                    Dim jcb As New clsJQuery.jqCheckBox("cb_priority_records", "Ignore Priority", PAGE_NAME, True, False)
                    jcb.checked = Log_Show_NoPri
                    sb_tab.Append(jcb.Build)
                    sb_tab.Append("</td>")


                    sb_tab.Append(HTML_StartCell("tablecolumn", 1))
                    Dim dl_e As New clsJQuery.jqDropList("dl_errorcode", PAGE_NAME, False)
                    ' Distinct error codes, with the raw text used as both label and value. An
                    ' item is selected only when the stored error code is positive and equal to
                    ' its number.
                    entries = HSDBLog.GetLog_Unique(AlvoTra.LogDatabase.enumGetLogUnique.Error_Code)
                    If entries IsNot Nothing AndAlso entries.Length > 0 Then
                        For j = 0 To entries.Length - 1
                            selected = False
                            Dim entry_value As Integer = Convert.ToInt32(Val(entries(j)))
                            If Log_ErrorCode > 0 Then
                                If entry_value = Log_ErrorCode Then
                                    selected = True
                                End If
                            End If
                            dl_e.AddItem(entries(j), entries(j), selected)
                        Next
                    End If
                    sb_tab.Append(dl_e.Build)
                    sb_tab.Append("</td>")

                    sb_tab.Append("</tr>" & vbCrLf)

                    sb_tab.Append(HTML_StartRow())
                    sb_tab.Append(HTML_StartCell("tablecell", 6, HTML_Align.Center))
                    ' Apply, Reset and Clear View post but_search, but_clear_filter and
                    ' but_clear_view, which postBackProc handles.
                    Dim cb As New clsJQuery.jqButton("but_search", "Apply", PAGE_NAME, True)
                    cb.toolTip = "Apply custom filter."
                    sb_tab.Append(cb.Build)
                    StB.Append("&nbsp&nbsp")
                    Dim cbr As New clsJQuery.jqButton("but_clear_filter", "Reset", PAGE_NAME, True)

                    cbr.toolTip = "Clear custom filter and show all entries from current session."
                    sb_tab.Append(cbr.Build)

                    Dim cb1 As New clsJQuery.jqButton("but_clear_view", "Clear View", PAGE_NAME, False)
                    cb1.toolTip = "Clear custom filter and show entries starting now."
                    sb_tab.Append(cb1.Build)

                    StB.Append("&nbsp&nbsp")
                    ' The checkbox posts checked or unchecked under cb_show_from, which flips both
                    ' source-related settings in postBackProc.
                    Dim jcb_im As New clsJQuery.jqCheckBox("cb_show_from", "Show Source Thread", PAGE_NAME, True, False)
                    jcb_im.checked = Log_Show_From
                    sb_tab.Append(jcb_im.Build)
                    sb_tab.Append("</td>")


                    sb_tab.Append("</tr>" & vbCrLf)

                    sb_tab.Append("</table>" & vbCrLf)

                    stp.tab.AddContent(sb_tab.ToString)
                    stp.tab.name = "filter"

                    ' The tab's label depends on whether FilterSet finds any setting away from its
                    ' default.
                    If FilterSet() Then
                        stp.tab.tabName.Unselected = "Filter (Enabled)"
                        stp.tab.tabName.Selected = "Filter (Enabled)"
                    Else
                        stp.tab.tabName.Unselected = "Filter"
                        stp.tab.tabName.Selected = "Filter"
                    End If

                    StB.Append(stp.Build())

                    StB.Append(clsPageBuilder.FormEnd())
                    StB.Append("<br>")

                End If
                '' END CUSTOM LOG FILTER

                Dim sb_top As New StringBuilder

                sb_top.Append(HTML_StartTable(1, 0, -1, "", "full_width_table"))
                sb_top.Append(HTML_StartRow)

                sb_top.Append(HTML_StartCell("", 1, HTML_Align.Center))
                ' Auto Update posts cb_auto_update. While it is on, the manual Refresh button is
                ' disabled, because the page refreshes itself.
                Dim cautmu As New clsJQuery.jqCheckBox("cb_auto_update", "Auto Update", PAGE_NAME, True, False)
                cautmu.checked = Log_Auto_Update
                sb_top.Append(cautmu.Build)
                sb_top.Append("&nbsp&nbsp")
                Dim cba As New clsJQuery.jqButton("but_refresh", "Refresh", PAGE_NAME, False)
                If Log_Auto_Update Then
                    cba.enabled = False
                End If
                sb_top.Append(cba.Build)
                sb_top.Append("</td>")

                sb_top.Append(HTML_StartCell("", 1, HTML_Align.Right))
                ' An image-only button named Settings. Its post sends the browser to Setup.
                Dim settings As New clsJQuery.jqButton("Settings", "", PAGE_NAME, False)
                settings.imagePathNormal = "images/HomeSeer/ui/settings.png"
                settings.imagePathPressed = "images/HomeSeer/ui/settings.png"
                settings.toolTip = "Log settings"

                sb_top.Append(settings.Build)
                sb_top.Append("</td>")

                sb_top.Append("</tr>" & vbCrLf)
                sb_top.Append("</table>" & vbCrLf)
                StB.Append(sb_top.ToString())
                StB.Append("<br>")

                'header
                StB.Append(HTML_StartTable(0, 0, -1, "", "full_width_table"))
                StB.Append(HTML_StartRow & vbCrLf)

                ' gLogShortTime picks the CSS class for a short or long date column so that the
                ' header lines up with the entry rows.
                If gLogShortTime Then
                    StB.Append(HTML_StartCell("LogDateTime0 LogDateShort", 1, HTML_Align.Center) & vbCrLf)
                Else
                    StB.Append(HTML_StartCell("LogDateTime0 LogDateLong", 1, HTML_Align.Center) & vbCrLf)
                End If
                StB.Append("<b>Date/Time</b>")
                StB.Append("</td>")
                StB.Append(HTML_StartCell("LogPri0", 1, HTML_Align.Center) & vbCrLf)

                StB.Append("<b>Pri</b>")
                StB.Append("</td>")


                StB.Append(HTML_StartCell("LogType0", 3, HTML_Align.Center) & vbCrLf)

                StB.Append("<b>Type/Error</b>")
                StB.Append("</td>")

                StB.Append(HTML_StartCell("LogEntry0", 8, HTML_Align.Center) & vbCrLf)
                StB.Append("<b>Message/Source</b>")
                StB.Append("</td>")

                StB.Append("</tr>" & vbCrLf)
                StB.Append("</table>" & vbCrLf)

                ' The id of this div is the one update_log replaces through divToUpdate, so it
                ' must stay logentriesdiv.
                StB.Append(clsPageBuilder.DivStart("logentriesdiv", ""))

                StB.Append(BuildLogPanel)
                StB.Append(clsPageBuilder.DivEnd)
                ' Read after the panel is built. It is written into the hidden auto-update data
                ' below.
                LastLogIDFetched = HSDBLog.GetLogLastID
                If Log_Auto_Update Then

                    ' The hidden div holds the post body sent by the Ajax handler, which reads the
                    ' div's text each time it posts. action=update_log routes that post to the
                    ' update block in postBackProc.
                    StB.Append("<div id='lastlogid_div' style='display: none;'>")
                    StB.Append("lastlogid=" & LastLogIDFetched.ToString & "&action=update_log")
                    StB.Append(clsPageBuilder.DivEnd() & vbCrLf)
                    StB.Append(AddAjaxHandlerPost("$('#lastlogid_div').text()", PAGE_NAME))
                End If
            Else
                ' When logging is disabled, no filter, toolbar or entries are shown.
                StB.Append("Log is currently disabled, enable in setup.")

            End If
            StB.Append(Scheduler.PageBuilderAndMenu.clsPageBuilder.DivEnd)

            MyBase.AddBody(StB.ToString)

            Return MyBase.BuildPage()

        Catch ex As Exception
            ' The error text is sent to the monitor, and the caller receives "error" from the line
            ' below.
            WriteMon("Error", "Building page: " & ex.Message)
        End Try
        Return "error"
    End Function

    ''' <summary>
    ''' Builds the scrolling entries region and a footer with the entry count and the paging
    ''' buttons. It serves GetPage, the loadlog request and the update_log post.
    ''' </summary>
    Private Function BuildLogPanel() As String
        Dim strb As New StringBuilder
        Dim jsr As New clsJQuery.jqScrollingRegion("logentries")
        jsr.className = "scroll-pane-log"
        jsr.width = 300
        Try
            ' A start ID of zero or less is passed to GetLogHTML as -1.
            If Log_Page_Filtered_Start_Index <= 0 Then
                Log_Page_Filtered_Start_Index = -1
            End If
            ' Asks for at most 1000 entries from the start ID. The order is reversed from
            ' gLogOrderBottom, and the 1000 matches the page step used in postBackProc.
            jsr.content = gLogSystem.GetLogHTML(Not gLogOrderBottom, False, Log_Page_Filtered_Start_Index, -1, False, 1000)

            Try
                ' Only the first start ID seen for each offset is kept. Example: offset 1000 is
                ' first shown from ID 5120, so a later Previous from offset 2000 finds 5120 under
                ' key 1000.
                If Log_Page_Start_Col.ContainsKey(Log_Page_Index) = False Then
                    Log_Page_Start_Col.Add(Log_Page_Index, Log_Page_Filtered_Start_Index)
                End If
            Catch ex As Exception
            End Try
            strb.Append(jsr.Build)

            strb.Append(HTML_StartTable(0, 0, -1, "", "full_width_table"))
            strb.Append(HTML_StartRow & vbCrLf)
            strb.Append(HTML_StartCell("", 1, HTML_Align.Right) & vbCrLf)
            ' Log_Page_Filtered_Last_Index and GetLogHTML_LastID are read after the GetLogHTML
            ' call and feed the count text and the next page's id_end.
            strb.Append("<b>" & Log_Page_Filtered_Last_Index.ToString & " log entries, displaying entries from " & Log_Page_Index.ToString)
            strb.Append("&nbsp&nbsp")
            '########### START SHOW PAGE BUTTON ##########################################################################
            strb.Append(clsPageBuilder.FormStart("pageform", "pageform", "Post"))
            strb.Append(AddHidden("log_page_index", Log_Page_Index.ToString))
            ' Previous is shown only past the first offset, along with the current start ID in
            ' id_start.
            If Log_Page_Index > 0 Then
                strb.Append(AddHidden("id_start", Log_Page_Filtered_Start_Index.ToString))
                Dim jbp As New clsJQuery.jqButton("page_previous", "<-", PAGE_NAME, True)
                jbp.toolTip = "Previous Page"
                strb.Append("&nbsp&nbsp")
                strb.Append(jbp.Build)
            End If
            ' Next is shown when the count exceeds 1000, and carries the last ID shown as id_end.
            If Log_Page_Filtered_Last_Index > 1000 Then
                strb.Append(AddHidden("id_end", GetLogHTML_LastID.ToString))
                Dim jbn As New clsJQuery.jqButton("page_next", "->", PAGE_NAME, True)
                jbn.toolTip = "Next Page"
                strb.Append(jbn.Build)

            End If
            strb.Append(clsPageBuilder.FormEnd())
            '########### END SHOW PAGE BUTTON ##########################################################################
            strb.Append("</td>")
            strb.Append("</tr>" & vbCrLf)
            strb.Append("</table>" & vbCrLf)

        Catch ex As Exception
            ' Failures are written to the monitor with a stack trace. The HTML built so far is
            ' still returned.
            WriteMon("Error", "Displaying log entries: " & ex.Message & "->" & ex.StackTrace)
        End Try
        Return strb.ToString
    End Function

    ''' <summary>The text of a log priority in the priority filter: its number, 1 marked highest.</summary>
    Private Shared Function GetPriorityLabel(ByVal iPriority As Integer) As String
        ' Only priority 1 gets the "(highest)" suffix. Any other value, 0 included, shows as its
        ' plain number, so 3 gives "3".
        If iPriority = 1 Then Return "1 (highest)"
        Return iPriority.ToString
    End Function

End Class
End Namespace
