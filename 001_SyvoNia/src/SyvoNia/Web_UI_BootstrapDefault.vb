Imports System.Collections.Specialized
Imports System.IO
Imports System.Threading
Imports System.Web
Imports System.Web.UI.WebControls
Imports HomeSeerAPI
Imports Newtonsoft.Json
Imports Scheduler

Imports HSCF.Communication
Imports HSCF.Communication.ScsFramework
Imports HSCF.Communication.Scs.Communication
Imports HSCF.Communication.Scs.Communication.EndPoints.Tcp

Imports Scheduler.CodeHistory
Imports Scheduler.Classes
Imports Scheduler.PageBuilderAndMenu
Imports System.Web.UI.HtmlControls


Namespace SyvoNia
Partial Public Class Web_UI_BootstrapDefault
    Inherits clsPageBuilder

    Public Const PAGE_NAME As String = "default"

    Private last_backup_status As String = ""
    Private last_restore_status As String = ""
    Private MyHSUserNameCurrent As String = ""
    Private MyHSPasswordCurrent As String = ""
    Private MyHSHasSubscription As Boolean
    Private MyHSReachedSystemLimit As Boolean
    Private MyHSPrimaryLicense As String = ""
    Private webuser As String = ""
    Private camlock As Object = New Object()
    Private PollHTML As String = ""
    Private pollth As Thread

#Region "Constructor"
    Public Sub New(ByVal pagename As String)
        ' NOTE: we must pass pagename to the base class in its constructor

        MyBase.New(pagename)
    End Sub
#End Region

    ''' <summary>
    ''' Builds the response for one web request. It checks the user's access and may redirect to
    ''' error.html. It handles the special search, function and subpage requests, and stores
    ''' page-specific query values in the shared functions state. It then reads the chosen file from
    ''' the html folder and runs it through the web server's template engine. An empty string is
    ''' returned when a backup file has been streamed directly. Every other outcome, including
    ''' errors, comes back as an HTML or text string.
    ''' </summary>
    Public Overrides Function GetPage(ByRef state As StateObject, ByVal queryString As String) As String

        Dim html As String = ""
        Dim page As String
        Dim q As NameValueCollection = Nothing

        Dim ignore_enforcement As Boolean = False
        Dim ignore_filter_reset As Boolean

        ' page starts as the requested file name. The steps below may replace it with error.html
        ' or a rewritten subpage path, and the final file read uses whatever it holds by then.
        page = state.htmlpage

        q = HttpUtility.ParseQueryString(queryString)

        ' System administrators skip every page-level check below. The only extra work for them is
        ' the backup download shortcut. All other users go through the per-page checks and then
        ' the device-control restriction.
        If CheckUserAccess(ePAGE_ACCESS_LEVEL.SYSTEM_ADMINISTRATOR, state.UserName) Then
            If page = "backup.html" Then
                ' The file is streamed only when the folder plus the requested name resolves
                ' inside the backup folder and the file exists. Otherwise nothing is sent here,
                ' and the request falls through to render backup.html like any other page.
                If q("action") = "downloadfile" Then
                    Dim filename As String = q("file")
                    Dim backupFolder As String = BackupManager.BackupFolder(False)
                    If IsInsideFolder(backupFolder, backupFolder & filename) AndAlso File.Exists(backupFolder & filename) Then
                        gWebServer.TCPSendFile(state, backupFolder & filename, False, True)
                        Return ""
                    End If
                End If
            End If
        Else

            ' Each listed page needs its own page permission. A refusal sets the shared error
            ' message and swaps the page for error.html. A grant sets ignore_enforcement, so the
            ' device-control restriction below does not apply to that page.
            Select Case page

                Case "log.html"

                    If Not CheckUserPageAccess(state.UserName, Users.ePAGE_ACCESS.LOG_PAGE) Then
                        functions.error_page_message = "Access Denied"
                        page = "error.html"
                    Else
                        ignore_enforcement = True
                    End If


                Case "events.html"

                    If Not CheckUserPageAccess(state.UserName, Users.ePAGE_ACCESS.EVENTS_PAGE) Then
                        functions.error_page_message = "Access Denied"
                        page = "error.html"
                    Else
                        ignore_enforcement = True
                    End If

                Case "timerscounters.html"

                    If Not CheckUserPageAccess(state.UserName, Users.ePAGE_ACCESS.TIMERS_PAGE) Then
                        functions.error_page_message = "Access Denied"
                        page = "error.html"
                    Else
                        ignore_enforcement = True
                    End If

                Case "cameras.html"

                    If Not CheckUserPageAccess(state.UserName, Users.ePAGE_ACCESS.CAMERAS_PAGE) Then
                        functions.error_page_message = "Access Denied"
                        page = "error.html"
                    Else
                        ignore_enforcement = True
                    End If

                Case "plugins.html"

                    If Not CheckUserPageAccess(state.UserName, Users.ePAGE_ACCESS.PLUGINS_PAGE) Then
                        functions.error_page_message = "Access Denied"
                        page = "error.html"
                    Else
                        ignore_enforcement = True
                    End If

                ' These administrative pages need the system administrator level rather than a
                ' per-page permission.
                Case "setup.html", "backup.html", "shop.html", "runscript.html"
                    If Not CheckUserAccess(ePAGE_ACCESS_LEVEL.SYSTEM_ADMINISTRATOR, state.UserName) Then
                        functions.error_page_message = "Access Denied"
                        page = "error.html"
                    Else
                        ignore_enforcement = True
                    End If

            End Select

            ' This runs for pages not granted by an explicit check above, including unlisted pages
            ' and those already redirected to error.html. A user who passes the device-control
            ' level check there is limited to devices.html, and any other page becomes error.html.
            If ignore_enforcement = False Then

                If CheckUserAccess(ePAGE_ACCESS_LEVEL.DEVICE_CONTROL, state.UserName) Then
                    If page <> "devices.html" Then
                        functions.error_page_message = "Access Denied"
                        page = "error.html"
                    End If
                End If

            End If

        End If

        ' search bar
        If page = "search.html" Then
            ' The global search runs only when search_data is present and non-empty. The search
            ' page is then rendered normally, so the template can show whatever the search
            ' produced.
            If q("search_data") IsNot Nothing Then
                Dim s As String = q("search_data")
                If Not StringIsNullOrEmpty(s) Then
                    DoGlobalSearch(s)
                End If
            End If
        End If

        ' The method named in the function parameter is looked up on the functions type and
        ' invoked with parm1 as its single argument. A missing parm1 is passed as Nothing. The
        ' result is returned as raw text without any templating or file read. For example,
        ' ?function=Name&parm1=5 invokes Name("5").
        If page = "function.html" Then
            ' this is a special page to return variables or perform functions directly

            Dim fnc As String = q("function")
            Dim parm1 As String = q("parm1")

            Dim objectList As New List(Of Object)

            objectList.Add(parm1)

            Dim datum = Global_UtilsHS4.CallByNameLocal(Nothing, GetType(SyvoNia.Global_UtilsHS4.functions), fnc, CallType.Method, objectList.ToArray())

            Dim s As String = datum


            Return s

        End If

        ' subpage replaces the last path segment of the page and gets .html added if it lacks one.
        ' For example, page "a/b/main.html" with subpage "panel" becomes "a/b/panel.html", and a
        ' page without a slash becomes just "panel.html". The containment check then sends any
        ' result that resolves outside the html folder to error.html. This runs after the access
        ' checks, so those checks applied to the original page name.
        If q("subpage") IsNot Nothing Then
            If page.Contains("/") Then
                page = page.Substring(0, page.LastIndexOf("/"))
                page = page & "/" & q("subpage")
            Else
                page = q("subpage")
            End If
            If Not page.ToLower.EndsWith(".html") Then
                page &= ".html"
            End If
            If Not IsInsideFolder(FixPath(gExePath & "\html\"), FixPath(gExePath & "\html\" & page)) Then
                functions.error_page_message = "Access Denied"
                page = "error.html"
            End If
        End If

        Try

            ' This chooses on the page name held in state, lowercased, not on the page variable. A
            ' request already redirected to error.html or rewritten by subpage therefore still
            ' runs the setup for the page originally requested.
            Select Case state.htmlpage.ToLower

                Case "newpass.html"
                Case "devices.html"
                    Try
                        functions.clear_live_filter()

                        ' The view choice is stored both in the global and in saved settings, so
                        ' it persists beyond this request. Values other than grid or list are
                        ' ignored.
                        If StringIsNullOrEmpty(q("view")) Then
                        Else
                            Select Case q("view").ToLower
                                Case "grid"
                                    gDeviceViewFormat = DeviceViewFormatValues.Grid
                                    SettingsManager.setVar("Settings", "gDeviceViewFormat", DeviceViewFormatValues.Grid, True, "")
                                Case "list"
                                    gDeviceViewFormat = DeviceViewFormatValues.List
                                    SettingsManager.setVar("Settings", "gDeviceViewFormat", DeviceViewFormatValues.List, True, "")
                            End Select
                        End If

                        If StringIsNullOrEmpty(q("showhidden")) Then
                        Else
                            ' The choice is inverted when stored: showhidden=yes shows hidden
                            ' devices, so gHideDevices becomes False. The new value is saved to
                            ' the config file.
                            Select Case q("showhidden").ToLower
                                Case "yes"
                                    gHideDevices = False
                                    SaveConfigSetting("HomeSeer", "Settings", "gHideDevices", gHideDevices.ToString(), False, "")
                                Case "no"
                                    gHideDevices = True
                                    SaveConfigSetting("HomeSeer", "Settings", "gHideDevices", gHideDevices.ToString(), False, "")
                            End Select
                        End If

                        If StringIsNullOrEmpty(q("sortby")) Then
                        Else
                            ' Unlike view and showhidden, sortby is matched case-sensitively, so
                            ' "NameDec" changes nothing. Bare names such as "name" mean ascending
                            ' order. The sort is stored on the current user's filter entry.
                            Select Case q("sortby")

                                Case "name", "nameasc"
                                    functions.FiltersList(functions.user).SortDevices = functions.sort_mode.sort_on_device_asc

                                Case "namedec"
                                    functions.FiltersList(functions.user).SortDevices = functions.sort_mode.sort_on_device_dec

                                Case "location2", "location2asc"
                                    functions.FiltersList(functions.user).SortDevices = functions.sort_mode.sort_on_location2_asc

                                Case "location2dec"
                                    functions.FiltersList(functions.user).SortDevices = functions.sort_mode.sort_on_location2_dec

                                Case "location", "locationasc"
                                    functions.FiltersList(functions.user).SortDevices = functions.sort_mode.sort_on_location_asc

                                Case "locationdec"
                                    functions.FiltersList(functions.user).SortDevices = functions.sort_mode.sort_on_location_dec

                                Case "lastchange", "lastchangeasc"
                                    functions.FiltersList(functions.user).SortDevices = functions.sort_mode.sort_on_last_change_asc

                                Case "lastchangedec"
                                    functions.FiltersList(functions.user).SortDevices = functions.sort_mode.sort_on_last_change_dec

                            End Select
                        End If

                        ' Convert.ToInt32 throws on a non-numeric ref. The empty Catch at the end
                        ' of this case swallows that, and every filter step below is then skipped
                        ' for this request. An unknown numeric ref redirects to error.html with a
                        ' message naming that ref.
                        If StringIsNullOrEmpty(q("ref")) Then ' value to jump to 'ref' on devices page
                        Else
                            ' move to a specific device on the page

                            Dim dv As DeviceClass = GetDeviceByRef(Convert.ToInt32(q("ref")))
                            If dv Is Nothing Then
                                functions.error_page_message = "Device with the reference ID of " & q("ref") & " does not exist."
                                page = "error.html"
                            Else

                            End If
                        End If

                        If StringIsNullOrEmpty(q("devproptab")) Then
                        Else


                        End If


                        If StringIsNullOrEmpty(q("feature")) Then
                        Else

                        End If

                        If StringIsNullOrEmpty(q("status")) Then
                        Else
                        End If

                        If StringIsNullOrEmpty(q("plugintab")) Then
                        Else
                        End If

                        ' The first filter key present clears all existing filters, and
                        ' ignore_filter_reset stops any later key from clearing again. For
                        ' example, ?name=Lamp&category=Light leaves exactly two filters: name=Lamp
                        ' and category=Light. With no filter key, earlier filters stay in place.
                        If StringIsNullOrEmpty(q("any")) Then
                        Else
                            If ignore_filter_reset = False Then
                                ClearAllFilters()
                                ignore_filter_reset = True
                            End If
                            functions.selected_filter(False).Add("any=" & q("any"))
                        End If

                        If StringIsNullOrEmpty(q("name")) Then
                        Else
                            If ignore_filter_reset = False Then
                                ClearAllFilters()
                                ignore_filter_reset = True
                            End If
                            functions.selected_filter(False).Add("name=" & q("name"))
                        End If

                        If StringIsNullOrEmpty(q("category")) Then
                        Else
                            If ignore_filter_reset = False Then
                                ClearAllFilters()
                                ignore_filter_reset = True
                            End If
                            functions.selected_filter(False).Add("category=" & q("category"))
                        End If

                        If StringIsNullOrEmpty(q("status")) Then
                        Else
                            If ignore_filter_reset = False Then
                                ClearAllFilters()
                                ignore_filter_reset = True
                            End If
                            functions.selected_filter(False).Add("status=" & q("status"))
                        End If

                        If StringIsNullOrEmpty(q("address")) Then
                        Else
                            If ignore_filter_reset = False Then
                                ClearAllFilters()
                                ignore_filter_reset = True
                            End If
                            functions.selected_filter(False).Add("address=" & q("address"))
                        End If
                        ' The location filters use the configured location labels as query keys.
                        ' The key that is read and the key written into the filter entry both
                        ' follow the current label settings.
                        If StringIsNullOrEmpty(q(gLocLabel)) Then
                        Else
                            If ignore_filter_reset = False Then
                                ClearAllFilters()
                                ignore_filter_reset = True
                            End If
                            functions.selected_filter(False).Add(gLocLabel & "=" & q(gLocLabel))
                        End If

                        If StringIsNullOrEmpty(q(gLocLabel2)) Then
                        Else
                            If ignore_filter_reset = False Then
                                ClearAllFilters()
                                ignore_filter_reset = True
                            End If
                            functions.selected_filter(False).Add(gLocLabel2 & "=" & q(gLocLabel2))
                        End If

                        ' refnum empties the selected filter list, so it replaces the name,
                        ' category and other filters added above. A comma list becomes one entry
                        ' per non-empty value, trimmed after the empty check. For example, "5, 7,"
                        ' gives refnum=5 and refnum=7. A single value with no comma is added as
                        ' given, untrimmed.
                        If StringIsNullOrEmpty(q("refnum")) Then
                        Else
                            If ignore_filter_reset = False Then
                                ClearAllFilters()
                                ignore_filter_reset = True
                            End If
                            functions.selected_filter(False).Clear()
                            Dim s As String = q("refnum")
                            If s.Contains(",") Then
                                Dim vals As String() = s.Split(","c)
                                For Each refnum As String In vals
                                    If refnum <> "" Then
                                        functions.selected_filter(False).Add("refnum=" & refnum.Trim)
                                    End If
                                Next
                            Else
                                functions.selected_filter(False).Add("refnum=" & q("refnum"))
                            End If
                        End If
                    Catch ex As Exception
                    End Try
                ' Plugin details are stored only when the subpage is one of the two plugin popup
                ' fragments. id, version and beta are copied as given and become Nothing when they
                ' are absent from the query.
                Case "plugins.html", "shop.html"
                    If Not q("subpage") Is Nothing AndAlso
        (q("subpage") = "plugins_div_edit_plugin.html" Or q("subpage") = "plugins_div_plugin_details.html") Then
                        ' we are going to popup a plugin edit on this page
                        functions.selected_plugin_id = q("id")
                        functions.selected_plugin_version = q("version")
                        functions.selected_plugin_beta = q("beta")
                    End If

                Case "cameras.html"
                    ' camera_id is cleared when absent, so a camera chosen on an earlier request
                    ' is not reused.
                    If q("camera_id") IsNot Nothing Then
                        functions.camera_id = q("camera_id")
                    Else
                        functions.camera_id = ""
                    End If

                Case "log.html"
                    ' Unlike camera_id, the log search phrase is kept when the parameter is
                    ' absent, so an earlier search stays in effect.
                    If q("search_log_phrase") IsNot Nothing Then
                        functions.log_search_phrase = q("search_log_phrase")
                    End If
                    ' Refreshing the log entries fragment records the current total entry count,
                    ' so later updates can compare against it.
                    If q("subpage") IsNot Nothing AndAlso q("subpage") = "log_div_logentries.html" Then
                        functions.total_log_entries_last_div_update = functions.total_log_entries()
                    End If

                Case "setup.html"
                    ' The selected setup tab changes only when the tab parameter is non-empty;
                    ' otherwise the previous selection remains.
                    If StringIsNullOrEmpty(q("tab")) Then
                    Else
                        functions.setup_tab_selected_id = q("tab")
                    End If
            End Select

            ' The final page name, possibly error.html or a rewritten subpage, is read from the
            ' html folder under the executable path.
            Dim fn As String = FixPath(gExePath & "\html\" & page)
            Dim pageHtml As String = ""
            Try
                pageHtml = IO.File.ReadAllText(fn)
            Catch ex As FileNotFoundException
                Dim fe As String = FixPath(gExePath & "\html\" & "error.html")
                If File.Exists(fe) Then
                    state.Link = "error.html"
                    state.htmlpage = "error.html"
                    state.returnErrorCode = "404 Not Found"
                    functions.queries.Clear()
                    functions.queries.Add("errorcode", "404")
                    pageHtml = IO.File.ReadAllText(fe)
                Else
                    Return "Error processing HTML file " & HttpUtility.HtmlEncode(page) & "->" & "File not found"
                End If
            Catch ex As Exception
                WriteMon("Error", "Processing HTML file " & fn & "->" & ex.Message, "", 0, "HomeSeer", 0, True, 0, 0)
                Return "Error processing HTML file " & HttpUtility.HtmlEncode(page) & "->" & "Unable to read file"
            End Try

            ' An empty file is treated as an error and is never templated. This message includes
            ' the full file path rather than the encoded page name.
            If pageHtml = "" Then
                Return "Error processing HTML file " & fn & "->" & "File is empty"
            End If

            ' The template engine receives the request state, the raw query string and the file
            ' path. Its output is the page returned to the caller.
            pageHtml = gWebServer.TemplateFile(state, pageHtml, queryString, fn)
            html = pageHtml

        Catch ex As Exception
            html = "Error processing page " & page & "->" & ex.Message
        End Try

        Return html

    End Function


End Class
End Namespace
