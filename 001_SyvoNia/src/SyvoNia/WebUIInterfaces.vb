Imports System.IO
Imports System.Text
Imports System.Threading
Imports System.Web.UI.WebControls

Imports HomeSeerAPI
Imports Scheduler
Imports Scheduler.Enums
Imports Scheduler.PageBuilderAndMenu
Imports Scheduler.PageBuilderAndMenu.clsPageBuilder
Imports Scheduler.clsJQuery
Imports Scheduler.Web_UI_Util
Imports Scheduler.Classes
Imports Scheduler.Web_UI_Util.clsUpdaterLine

Namespace SyvoNia
''' <summary>
''' Page class for the interfaces page. It renders the table of installed and remotely connected
''' plug-ins and the updater listing, and it answers the page's postbacks and its periodic
''' action=update polls. Most state is Shared, so the background control-file thread and every page
''' object see the same flags, status text and updater lines. The thread only sets values, and
''' postBackProc turns them into div updates on the next poll.
''' </summary>
Friend Class WebUIInterfaces
    Inherits clsPageBuilder

    ''' <summary>
    ''' Listing filter choices. GetPage starts with All, and nothing here switches to another mode.
    ''' </summary>
    Enum UpdaterPageMode
        All = 0
        HomeSeer = 1
        ThirdParty = 2
        Installed = 3
    End Enum

    ''' <summary>
    ''' Div updates queued from any thread as id/HTML pairs. postBackProc copies them into its
    ''' response and clears the collection while holding a lock on this object, so producers should
    ''' take the same lock.
    ''' </summary>
    Public Shared DivsToUpdate As New clsKeyValueCollection
    ''' <summary>
    ''' One-shot request flags. A producer sets one to True; the next postback rebuilds the matching
    ''' region and sets the flag back to False. GetPage clears all three so a fresh page load does
    ''' not replay stale requests.
    ''' </summary>
    Public Shared RefreshPendingDownloadTable As Boolean
    Public Shared RefeshInstalledInterfacesTable As Boolean
    Public Shared RefreshUpdater As Boolean
    ''' <summary>
    ''' Percentage published by the updater thread; ProgressBarValueValid marks it as not yet sent.
    ''' For example, the thread sets 100 and True at the end. One poll pushes progressbar=100 and
    ''' clears the mark, and later polls refresh plug-in status instead.
    ''' </summary>
    Public Shared ProgressBarValue As Integer
    Public Shared ProgressBarValueValid As Boolean

    ''' <summary>
    ''' Per-object guard that keeps overlapping action=update polls from running the refresh block
    ''' at the same time. It is a plain flag, not a lock.
    ''' </summary>
    Private UpdateBusy As Boolean
    ''' <summary>
    ''' Worker thread that downloads the control file; it is replaced each time StartUpdaterProcess
    ''' starts a new download.
    ''' </summary>
    Private Shared Control_Download_Thread As Thread
    ''' <summary>
    ''' True while the control-file thread runs. StartUpdaterProcess sets it under UpdaterStartLock,
    ''' and the thread clears it when finished, so one download runs at a time.
    ''' </summary>
    Public Shared UpdaterFetchInProgress As Boolean
    ''' <summary>
    ''' Set True once Generate_Updater has produced the full listing; GetPage resets it for each
    ''' fresh page.
    ''' </summary>
    Private Shared LoadedUpdaterSlidingTab As Boolean
    ''' <summary>
    ''' Time of the last control-file attempt, recorded on success and on failure alike.
    ''' </summary>
    Private Shared Control_Last_Downloaded As Date = Date.MinValue
    Private Shared Updater_Control_Download_Last_Status As String = ""
    ''' <summary>
    ''' Status messages from the updater. The update poll shows only the newest entry, and only when
    ''' the list length has changed since the last send.
    ''' </summary>
    Private Shared StatusText As New List(Of String)
    Private Shared StatusText_New As Boolean = True

    Friend Shared colUpdaterLines As SortedList = New SortedList
    ''' <summary>
    ''' Cart link template taken from a CARTURL category line; "&lt;SKU&gt;" in it is replaced by a
    ''' line's SKU column when a buy link is rendered.
    ''' </summary>
    Friend Shared Cart_URL As String = ""
    Private Shared relid As Integer
    ''' <summary>
    ''' Keys of updater lines whose rows must be re-rendered; the next action=update poll drains it
    ''' completely.
    ''' </summary>
    Private Shared UpdatedLinesQueue As Queue = New Queue
    ''' <summary>
    ''' Lock object that makes the test-and-set of UpdaterFetchInProgress atomic in
    ''' StartUpdaterProcess.
    ''' </summary>
    Private Shared ReadOnly UpdaterStartLock As New Object

    Public Sub New(pagename As String)
        MyBase.New(pagename)
    End Sub

    ''' <summary>
    ''' Handles every postback of the page. Data is a query-string encoded form, and each name/value
    ''' pair is checked against several independent tests, so one pair can trigger more than one
    ''' branch. Errors in a pair are logged and the loop moves on. Action-based requests and the
    ''' shared refresh flags are then handled once. Results are expressed only as queued
    ''' divToUpdate, pageCommands and propertySet entries.
    ''' </summary>
    Public Overrides Function postBackProc(ByRef state As StateObject, Data As String) As String
        Dim parts As System.Collections.Specialized.NameValueCollection = System.Web.HttpUtility.ParseQueryString(Data)

        If parts.Count > 0 Then
            For iParam As Integer = 0 To parts.Count - 1
                Try
                    Dim key As String = parts.GetKey(iParam)
                    Dim value As String = parts(key).Trim
                    Select Case key
                        ' Opening the top sliding tab posts tab_open. The tab was first rendered
                        ' with only a spinner, so the full listing is generated at this point.
                        Case "slidingtabTopLevel"
                            If value = "tab_open" Then
                                divToUpdate.Add("slidingtabTopLevel_content", Generate_Updater)
                            End If
                    End Select
                    ' Port dropdown ids are "comport_" plus the TifList index given by BuildRow;
                    ' "comport_4" selects list entry 4. The chosen port is set on the plugin and
                    ' saved under the COMPort_name:instance key that BuildRow reads back.
                    If key.StartsWith("comport") Then
                        'set port
                        Dim i As Integer = Convert.ToInt32(key.Substring(key.IndexOf("_") + 1))
                        Dim portname As String = parts(key)
                        Dim Plug As clsPlugInfo = gHSPI.TifList.GetByIndex(i)
                        Plug.PortName = portname

                        SaveConfigSetting("HomeSeer", "Settings", "COMPort_" & Plug.PluginName & ":" & Plug.InstanceName, portname)

                    End If

                    ' Enable slider ids are "enabled_" plus the TifList index. Any "_action"
                    ' suffix is stripped before conversion, so "enabled_7_action" and "enabled_7"
                    ' both give 7. A failed lookup leaves Plug as Nothing, and only the page
                    ' refresh is queued.
                    If key.StartsWith("enabled") Then
                        Dim val As String = parts.Item(key)
                        Dim value2 As Integer = Convert.ToInt32(key.Substring(key.IndexOf("_") + 1).Replace("_action", ""))
                        Dim Plug As clsPlugInfo = Nothing
                        Try
                            Plug = gHSPI.TifList.GetByIndex(value2)
                        Catch ex2 As Exception
                        End Try
                        If Plug IsNot Nothing Then

                            If val = "checked" Then
                                ' Access level 1 plugins are added directly. Above level 1 with an
                                ' expired trial, a license is requested first. The plugin is added
                                ' only when CreatePluginLicense returns an empty string; any other
                                ' text is shown as the problem. Every other case adds directly.
                                ' AddPlugin errors become a popup message rather than ending the
                                ' postback.
                                If Plug.AccessLevel = 1 Then
                                    Try
                                        pluginSetting.AddPlugin(Plug.PluginName, Plug.InstanceName)
                                    Catch exAdd As Exception
                                        pageCommands.Add("popmessage", exAdd.Message)
                                    End Try
                                ElseIf Plug.AccessLevel > 1 And clsRegister.GetRegistrationStatus(Plug.PluginName, False, False, Plug.HSOwned, Plug.ID) = HomeSeerAPI.Enums.REGISTRATION_MODES.MODE_TRIAL_EXPIRED Then
                                    Dim res As String = clsRegister.CreatePluginLicense(Plug.PluginName)
                                    If res = "" Then
                                        Try
                                            pluginSetting.AddPlugin(Plug.PluginName, Plug.InstanceName)
                                        Catch exAdd As Exception
                                            pageCommands.Add("popmessage", exAdd.Message)
                                        End Try
                                    Else
                                        pageCommands.Add("popmessage", "There was a problem obtaining a license for this plugin: " & res)
                                    End If
                                Else
                                    Try
                                        pluginSetting.AddPlugin(Plug.PluginName, Plug.InstanceName)
                                    Catch exAdd As Exception
                                        pageCommands.Add("popmessage", exAdd.Message)
                                    End Try
                                End If

                            ElseIf val = "unchecked" Then
                                ' Disabling removes the plugin/instance from the load list. In
                                ' both directions the IO plug-ins are re-initialized and the ASP
                                ' host assemblies refreshed before the page is told to reload.
                                pluginSetting.RemovePlugin(Plug.PluginName, Plug.InstanceName)

                            End If
                            gHSPI.InitIOPlugins(True, True)
                            gWebServer.UpdateASPHostAssemblies()
                        End If
                        pageCommands.Add("refresh", "true")
                    End If

                    ' Register buttons are "register_n" or "regremot_n". Both prefixes are nine
                    ' characters including the underscore, so Substring(9) leaves the index n,
                    ' which becomes the dialog's hidden item field. The dialog's submit posts
                    ' action=registeronline back to this handler.
                    If key.StartsWith("register") Or key.StartsWith("regremot") Or key.StartsWith("regup") Then
                        Dim instance As String = key.Substring(9)
                        Dim sb As StringBuilder = New StringBuilder
                        sb.Append(FormStart("register", "controlform", "post"))
                        sb.Append("<input name='action' value='registeronline' type='hidden'>")
                        sb.Append("<input name='item' value='" & instance & "' type='hidden'>")
                        sb.Append(FormTextBox("License ID:", "licid", "", 20))
                        sb.Append("<br>")
                        sb.Append(FormTextBox("Password:", "password", "", 20))
                        sb.Append("<br>")
                        Dim jbutton2 As jqButton = New jqButton("buy", "Purchase", pageName, True)
                        jbutton2.url = "https://shop.vendor.example/collections/plug-ins"
                        jbutton2.urlNewWindow = True
                        sb.Append("<br><div style='text-align:center; width:100%'>" & jbutton2.Build & "</div>")
                        sb.Append(AddDialog("textinputdialog", "", 0, True, pageName, "", "Registration Information", "Submit"))
                        sb.Append(FormEnd)
                        divToUpdate.Add("textinputdialog", sb.ToString)
                        pageCommands.Add("opendialog", "textinputdialog")
                    End If

                    ' Registration submission. item carries the TifList index written by the
                    ' dialog, and the upgrade variant also reads the old license id and password
                    ' fields of the second dialog. A non-numeric item takes no action here.
                    If key = "action" And value = "registeronline" Or key = "action" And value = "registeronlineup" Then
                        Dim item As String = parts("item")
                        Dim licid As String = parts("licid")
                        Dim pass As String = parts("password")
                        Dim licidup As String = ""
                        Dim passup As String = ""
                        If value = "registeronlineup" Then
                            licidup = parts("licidup")
                            passup = parts("passup")
                        End If
                        If IsNumeric(item) Then
                            Dim Plug As clsPlugInfo = Nothing
                            Try
                                Plug = gHSPI.TifList.GetByIndex(Convert.ToInt32(item))
                            Catch ex As Exception
                                ' might have been uninstalled
                            End Try
                            If Plug IsNot Nothing Then
                                Dim regResult As Integer
                                Select Case regResult
                                    Case 101
                                        ' license is set to be upgraded from the server, email is needed.
                                        pageCommands.Add("newpage", "registration?page=userinfo_emailneeded")
                                    ' The second dialog carries the first license id and password
                                    ' in hidden inputs and posts back as registeronlineup.
                                    Case 300
                                        ' this is an upgrade license, prompt for the current license ID and Pssword in order to get the upgrade:
                                        Dim sb As New StringBuilder
                                        sb.Append(FormStart("regup", "controlform", "post"))
                                        sb.Append("<br>Please enter the License ID and password of the")
                                        sb.Append("<br>product you are upgrading<br><br>")
                                        sb.Append("<input name='action' value='registeronlineup' type='hidden'>")
                                        sb.Append("<input name='item' value='" & item & "' type='hidden'>")
                                        sb.Append("<input name='license' value='" & licid & "' type='hidden'>")
                                        sb.Append("<input name='pass' value='" & pass & "' type='hidden'>")
                                        sb.Append(FormTextBox("Old License to Upgrade:", "licidup", "", 20))
                                        sb.Append("<br><br>")
                                        sb.Append(FormTextBox("Old Password to Upgrade:", "passup", "", 20))
                                        sb.Append("<br>")
                                        sb.Append(AddDialog("textinputdialog", "", 0, True, pageName, "", "Need Old License", "Submit"))
                                        sb.Append(FormEnd)
                                        divToUpdate.Add("textinputdialog", sb.ToString)
                                        pageCommands.Add("opendialog", "textinputdialog")
                                    Case Else
                                        ' The registration state is re-read. Anything other than
                                        ' licensed or a valid trial, or any error text left in
                                        ' LastErrorString, is reported as a failure; otherwise the
                                        ' page reloads.
                                        Dim regres = clsRegister.GetRegistrationStatus(Plug.PluginName, False, False, Plug.HSOwned, "")
                                        If Not (regres = HomeSeerAPI.Enums.REGISTRATION_MODES.MODE_LICENSED Or regres = HomeSeerAPI.Enums.REGISTRATION_MODES.MODE_TRIAL_VALID) Or (clsRegister.LastErrorString <> "") Then
                                            pageCommands.Add("popmessage", "Registration failed: " & clsRegister.LastErrorString)
                                        Else
                                            pageCommands.Add("refresh", "true")
                                        End If
                                End Select
                            End If
                        Else
                            ' not numeric, set reg for HS system
                        End If
                    End If

                    ' Button clicks arrive as id=<button id>, and each id prefix below selects one
                    ' action.
                    If key = "id" Then
                        If value.Trim = "Start_Download" Then
                            ' start downloads if we have a queue
                            UpdaterStartDownloads()
                        End If
                        ' StartsWith covers both refresh buttons of the sliding tab, "brefresh"
                        ' and "brefresh2". The spinner replaces the listing until the worker
                        ' thread sets RefreshUpdater and a later poll rebuilds it.
                        If value.Trim.StartsWith("brefresh") Then
                            ' fetch control file, parse, and refresh control
                            StartUpdaterProcess()
                            StatusText.Add("Refreshing...")
                            Dim wait As New jqSpinner("Wait", "Wait", "")
                            divToUpdate.Add("slidingtabTopLevel_content", wait.Build)
                        End If

                        ' Disconnect ids carry the IOobjs position used when the remote rows were
                        ' rendered. The holder at that position is shut down, disconnected and
                        ' removed, each step in its own Try so a failure in one still lets the
                        ' next run. The table is then rebuilt without the row.
                        If value.StartsWith("disconnect") Then
                            'disconnect the plug-in
                            Dim i As Integer = Convert.ToInt32(value.Substring(value.IndexOf("_") + 1))
                            Dim cP As Scheduler.AbstractPluginHolder = Scheduler.PluginUtil.IOobjs.Values(i)
                            If cP IsNot Nothing Then
                                Try
                                    cP.ShutdownIO()
                                Catch ex As Exception

                                End Try
                                Try
                                    cP.client.Disconnect()
                                Catch ex As Exception

                                End Try
                                Try
                                    Scheduler.PluginUtil.IOobjs.RemoveAt(i)
                                    Thread.Sleep(3000)
                                Catch ex As Exception
                                End Try

                                divToUpdate.Add("installed_interfaces", Generate_Installed_Interfaces_Table)
                            End If
                        End If

                        ' "addinstance_n" opens a naming dialog for list entry n. Its submit posts
                        ' action=newinstance with the index in a hidden field, and that is handled
                        ' after the loop.
                        If value.StartsWith("addinstance") Then
                            ' add a new instance
                            Dim index As Integer = Convert.ToInt32(value.Substring(value.IndexOf("_") + 1))
                            Dim Plug As clsPlugInfo = gHSPI.TifList.GetByIndex(index)
                            If Not Plug Is Nothing Then
                                Dim sb As New StringBuilder
                                sb.Append(FormStart("newinstance", "controlform", "post"))
                                sb.Append("<input name='action' value='newinstance' type='hidden'>")
                                sb.Append("<input name='index' value='" & index.ToString & "' type='hidden'>")
                                sb.Append(FormTextBox("Instance Name:", "instance_name", "", 40))
                                sb.Append(AddDialog("textinputdialog", "", 0, True, "interfaces", "", "Name Instance", "Submit"))
                                sb.Append(FormEnd)
                                divToUpdate.Add("textinputdialog", sb.ToString)
                                pageCommands.Add("opendialog", "textinputdialog")
                            End If
                        End If
                        ' "deleteinstance_n" removes the instance named by list entry n from the
                        ' instance settings and re-renders the table.
                        If value.StartsWith("deleteinstance") Then
                            ' delete an instance
                            Dim index As Integer = Convert.ToInt32(value.Substring(value.IndexOf("_") + 1))
                            Dim Plug As clsPlugInfo = gHSPI.TifList.GetByIndex(index)
                            If Not Plug Is Nothing Then
                                ' delete it
                                pluginSettingInstances.RemovePlugin(Plug.PluginName, Plug.InstanceName)
                                divToUpdate.Add("installed_interfaces", Generate_Installed_Interfaces_Table)
                            End If

                        End If

                    End If
                    ' This is tested on every value, not only on id. The plugin is shut down and
                    ' disabled before being uninstalled, and then the page reloads.
                    If value.StartsWith("Uninstall_") Then
                        Dim index As Integer = Convert.ToInt32(value.Substring(value.IndexOf("_") + 1))
                        Dim Plug As clsPlugInfo = gHSPI.TifList.GetByIndex(index)
                        If Not Plug Is Nothing Then
                            gHSPI.ShutdownPluginAndDisable(Plug.PluginName, Plug.InstanceName)
                            gHSPI.UninstallPlugin(Plug)
                            pageCommands.Add("refresh", "true")
                        End If
                    End If
                    ' Remove buttons in the pending table are "Remove_U" plus the line key, e.g.
                    ' "Remove_UU0012"; Substring(8) leaves "U0012". Only a five-character key is
                    ' looked up. A key that is not present leaves Uline as Nothing, because the
                    ' non-generic SortedList returns Nothing for absent keys.
                    If value.StartsWith("Remove_U") Then
                        Dim uline_key As String = ""
                        Dim Uline As clsUpdaterLine = Nothing

                        Try
                            uline_key = value.Substring(8)
                        Catch ex As Exception
                            uline_key = ""
                        End Try
                        If Not String.IsNullOrEmpty(uline_key) Then
                            If uline_key.Length = 5 Then
                                ' looks valid
                                Uline = Nothing
                                Try
                                    Uline = colUpdaterLines.Item(uline_key)
                                Catch ex As Exception
                                    Uline = Nothing
                                End Try
                                If Uline IsNot Nothing Then
                                    ' we found the updater line
                                    If IsDownloadPending(Uline.LineSource(0)) Then
                                        ' remove it from the download list
                                        Dim item As DownloadPart
                                        ' Pending downloads are matched by their first comma
                                        ' field, the product name, against the line's column 0.
                                        ' Exit For right after Remove is required, because
                                        ' continuing a For Each over a List after changing it
                                        ' throws.
                                        For Each item In DownloadParts
                                            If StringIsNullOrEmpty(item.update) Then Continue For
                                            Dim lineParts() As String = item.update.Split(",")
                                            If StringIsNullOrEmpty(lineParts(0)) Then Continue For
                                            If lineParts(0).Trim = Uline.LineSource(0).Trim Then
                                                DownloadParts.Remove(item)
                                                Exit For
                                            End If
                                        Next
                                        Uline.IsDownloadPending = False

                                    End If
                                    ' The pending table, the installed table and the line's own
                                    ' row are all re-rendered so each shows the removal.
                                    divToUpdate.Add("pending_updates", Generate_Pending_Download)
                                    divToUpdate.Add("installed_interfaces", Generate_Installed_Interfaces_Table())
                                    divToUpdate.Add("ULine_" & Uline.Key.ToString, BuildUpdaterPage_Render_Control_Line_Checkbox(Uline.Key, Uline.LineSource, Uline.rcol) & BuildUpdaterPage_Render_Name(Uline.LineSource, Uline.rcol) & Uline.RestOfLine & vbCrLf)
                                End If
                            End If
                        End If
                    End If

                    ' Saved as the strings "True" or "False", which Convert.ToBoolean parses back
                    ' when the table and the version cells are built.
                    If key.StartsWith("checkdeveloper") Then
                        If value = "unchecked" Then
                            SaveConfigSetting("HomeSeer", "Settings", "PluginDebug", "False")
                        Else
                            SaveConfigSetting("HomeSeer", "Settings", "PluginDebug", "True")
                        End If
                    End If

                    ' Install checkbox keys are "Install_" plus the line key, and the one in the
                    ' installed table has "1" appended. "Install_U00121" gives "U00121" after
                    ' Substring(8), which the five-character Substring cuts to "U0012". A key too
                    ' short to cut throws and is treated as empty.
                    If key.StartsWith("Install_U") Then
                        ' add or remove this item
                        Dim uline_key As String = ""
                        Dim Uline As clsUpdaterLine = Nothing

                        Try
                            uline_key = key.Substring(8)
                            uline_key = uline_key.Substring(0, 5)
                        Catch ex As Exception
                            uline_key = ""
                        End Try
                        If Not String.IsNullOrEmpty(uline_key) Then
                            If uline_key.Length = 5 Then
                                ' looks valid
                                Uline = Nothing
                                Try
                                    Uline = colUpdaterLines.Item(uline_key)
                                Catch ex As Exception
                                    Uline = Nothing
                                End Try
                                If Uline IsNot Nothing Then
                                    ' we found the updater line
                                    If value = "checked" Then
                                        ' check if we already have it pending
                                        If Not IsDownloadPending(Uline.LineSource(0)) Then
                                            Dim dl_String As String = ""
                                            dl_String = Join(Uline.LineSource, ",").Replace(vbCrLf, "").Replace(vbTab, "")
                                            Dim dl_part As New DownloadPart
                                            dl_part.update = dl_String
                                            dl_part.ULineKey = Uline.Key
                                            DownloadParts.Add(dl_part)
                                            Uline.IsDownloadPending = True
                                            pageCommands.Add("slidingtabopen", "slidingtabTopLevel")

                                        End If
                                    ElseIf value = "unchecked" Then
                                        ' Unchecking removes the entry using the same first-field
                                        ' match as the Remove button.
                                        If IsDownloadPending(Uline.LineSource(0)) Then
                                            ' remove it from the download list
                                            Dim item As DownloadPart
                                            For Each item In DownloadParts
                                                If StringIsNullOrEmpty(item.update) Then Continue For
                                                Dim lineParts() As String = item.update.Split(",")
                                                If StringIsNullOrEmpty(lineParts(0)) Then Continue For
                                                If lineParts(0).Trim = Uline.LineSource(0).Trim Then
                                                    DownloadParts.Remove(item)
                                                    Exit For
                                                End If
                                            Next
                                            Uline.IsDownloadPending = False
                                        End If
                                    End If
                                    divToUpdate.Add("pending_updates", Generate_Pending_Download)
                                End If
                            End If
                        End If
                    End If

                Catch ex As Exception
                    WriteMon("Error", "In Web_UI_Interfaces page postback: " & ex.Message, "")
                End Try
            Next
        End If

        ' Index of the StatusText entry last sent, kept across calls of this method on this page
        ' object; -1 means nothing has been sent yet.
        Static iCount As Integer = -1

        ' Answer to the add-instance dialog. Empty names and names containing ':' are refused,
        ' because setting keys such as the COM port key join plugin and instance names with ':'.
        If parts.Item("action") = "newinstance" Then
            ' add a new instance
            Dim index As Integer = parts.Item("index")
            Dim instancename As String = parts.Item("instance_name")
            If instancename = "" Then
                pageCommands.Add("popmessage", "A plug-in instance must be named.")
            ElseIf instancename.Contains(":") Then
                pageCommands.Add("popmessage", "Instance name cannot contain "":""")
            Else
                Dim Plug As clsPlugInfo = gHSPI.TifList.GetByIndex(index)
                If Not Plug Is Nothing Then
                    Try
                        pluginSettingInstances.AddPlugin(Plug.PluginName, instancename)
                    Catch exAdd As Exception
                        pageCommands.Add("popmessage", exAdd.Message)
                    End Try
                    divToUpdate.Add("installed_interfaces", Generate_Installed_Interfaces_Table)
                End If

            End If
        ElseIf parts.Item("action") = "update" Then
            ' Periodic poll posted by the handler that GetPage registers. When a fresh progress
            ' value is waiting, it is sent and the plug-in status refresh is skipped for that
            ' poll.
            If UpdateBusy = False Then

                UpdateBusy = True
                Try


                    If ProgressBarValueValid Then
                        propertySet.Add("pbdownload", "progressbar=" & ProgressBarValue.ToString)
                        ProgressBarValueValid = False
                    Else
                        UpdatePluginStatusDiv()
                    End If

                    If StatusText IsNot Nothing Then
                        If StatusText.Count > 0 Then
                            ' Only the newest message is sent, and only when the list length has
                            ' changed. With three messages, iCount becomes 2, and later polls send
                            ' nothing until a fourth message arrives.
                            If StatusText.Count - 1 <> iCount Then
                                Dim s As String = StatusText(StatusText.Count - 1)
                                divToUpdate.Add("statustext_content", s)
                                iCount = StatusText.Count - 1
                            End If
                        End If
                    End If
                    Try
                        ' Each queued key is re-rendered. Lines valid for this edition get their
                        ' cells rebuilt in place, and others are blanked. A line that is still
                        ' pending also refreshes the pending table. The whole drain sits in one
                        ' Try, so an exception stops it and leaves the remaining keys for the next
                        ' poll.
                        If UpdatedLinesQueue.Count > 0 Then
                            Do
                                Dim ULine As clsUpdaterLine = Nothing
                                Dim uline_index As String = UpdatedLinesQueue.Dequeue
                                ULine = colUpdaterLines.Item(uline_index)
                                If ULine IsNot Nothing Then
                                    If ValidForProduct(ULine.ProductMask) Then
                                        ' valid for this product
                                        divToUpdate.Add("ULine_" & ULine.Key, BuildUpdaterPage_Render_Control_Line_Checkbox(ULine.Key, ULine.LineSource, ULine.rcol) & BuildUpdaterPage_Render_Name(ULine.LineSource, ULine.rcol) & ULine.RestOfLine & vbCrLf)
                                    Else
                                        divToUpdate.Add("ULine_" & ULine.Key, "")
                                    End If
                                    If IsDownloadPending(ULine.LineSource(0)) Then
                                        ' Put it on the pending updates table
                                        divToUpdate.Add("pending_updates", Generate_Pending_Download)
                                    End If
                                End If
                            Loop While UpdatedLinesQueue.Count > 0
                        End If
                    Catch ex As Exception
                        WriteMon("Error", "processing plugin update: " & ex.Message, "")
                    End Try

                Catch
                End Try
                UpdateBusy = False
            End If
        End If

        ' Flags set by the updater thread become region rebuilds here. Each flag is cleared before
        ' use so it fires once.
        If RefreshPendingDownloadTable = True Then
            RefreshPendingDownloadTable = False
            divToUpdate.Add("pending_updates", Generate_Pending_Download)
        End If

        If RefeshInstalledInterfacesTable = True Then
            RefeshInstalledInterfacesTable = False
            divToUpdate.Add("installed_interfaces", Generate_Installed_Interfaces_Table)
        End If

        If RefreshUpdater = True Then
            RefreshUpdater = False
            divToUpdate.Add("slidingtabTopLevel_content", Generate_Updater)
        End If

        ' Handle any queued divs to update
        SyncLock DivsToUpdate
            If DivsToUpdate IsNot Nothing Then
                Dim nvp As clsKeyValue = Nothing
                For Each nvp In DivsToUpdate.col
                    divToUpdate.Add(nvp.Key, nvp.Value)
                Next
                DivsToUpdate.col.Clear()
            End If
        End SyncLock
        Return MyBase.postBackProc(state, Data)
    End Function

    ''' <summary>
    ''' Queues the first updater line whose column 12 equals plugin_name, ignoring case, in the same
    ''' form the Install_ checkbox uses, and marks it pending. Returns False when no line matches,
    ''' including when the collection is empty.
    ''' </summary>
    Public Shared Function AddPluginToDownload(plugin_name As String) As Boolean
        Dim ULine As clsUpdaterLine = Nothing
        For i As Integer = 0 To colUpdaterLines.Count - 1
            ULine = colUpdaterLines.GetByIndex(i)
            If ULine.LineSource(12).ToLower = plugin_name.ToLower Then
                Dim dl_String As String = ""
                dl_String = Join(ULine.LineSource, ",").Replace(vbCrLf, "").Replace(vbTab, "")
                Dim dl_part As New DownloadPart
                dl_part.update = dl_String
                dl_part.ULineKey = ULine.Key
                DownloadParts.Add(dl_part)
                ULine.IsDownloadPending = True
                Return True
            End If
        Next
        Return False
    End Function

    ''' <summary>
    ''' Builds the full page. Each call clears the one-shot refresh flags and starts a control-file
    ''' download, which is skipped if one is already running. The page therefore renders with
    ''' whatever data is loaded while new data arrives in the background. The empty divs written
    ''' here are the targets that postBackProc later fills by id.
    ''' </summary>
    Public Overrides Function GetPage(ByRef state As StateObject, queryString As String) As String
        Dim stb As New StringBuilder
        Dim pluginpage As Boolean = False
        Dim opt As UpdaterPageMode = UpdaterPageMode.All
        LoadedUpdaterSlidingTab = False
        RefreshUpdater = False
        RefreshPendingDownloadTable = False
        RefeshInstalledInterfacesTable = False

        Try
            StartUpdaterProcess()

            Dim parts As System.Collections.Specialized.NameValueCollection = Nothing
            If queryString <> "" Then
                parts = System.Web.HttpUtility.ParseQueryString(queryString)
            End If
            MyBase.reset()

            UsesJqAll = False
            UsesjqCheckBox = True
            UsesjqBlockUI = True

            UsesjqDynSpinner = True

            ' A backto parameter replaces the title bar with a header that has a Back button
            ' linking to the given address.
            If parts IsNot Nothing AndAlso parts("backto") <> "" Then
                'use back button for the name
                Dim name As String = JustHS3Header("HS3 Plugins")
                name += "<div class='BackButton'>"
                Dim bbutton As New jqButton("back", "Back", "interfaces", False)
                bbutton.url = parts("backto")
                name += bbutton.Build
                name += "</div>"
                AddHeader(name)
            Else
                stb.Append(AddTitleBar("Interfaces and Add Ons", state.UserName))
            End If

            ' When either CheckUserAccess test returns True, only the notice is placed in the body
            ' and the page ends here.
            If CheckUserAccess(1) Or CheckUserAccess(8) Then
                stb.Append("<b>Only admin users have access to this page</b>")
                AddBody(stb.ToString)
                Return BuildPage()
            End If

            stb.Append(DivStart("errormessage", "class='errormessage'"))
            stb.Append(DivEnd)

            stb.Append(DivStart("contentdiv", ""))

            ' The page polls every two seconds. The handler registered next posts action=update,
            ' which the matching branch in postBackProc serves.
            RefreshIntervalMilliSeconds = 2000

            stb.Append(AddAjaxHandlerPost("action=update", "Interfaces"))

            stb.Append("<div id='textinputdialog'>" & vbCrLf)
            stb.Append("</div>" & vbCrLf)

            stb.Append("<div id='installed_interfaces'>" & vbCrLf)
            ' Rendered now, and later replaced as a whole through the installed_interfaces id.
            stb.Append(Generate_Installed_Interfaces_Table)
            stb.Append("</div>" & vbCrLf)

            stb.Append(DivStart("statustext", "class='updaterstatus'"))

            stb.Append(HTML_StartTable())
            stb.Append(HTML_StartRow)

            stb.Append(HTML_StartCell())
            stb.Append("<div>" & vbCrLf)
            ' pbdownload is the id that the update poll targets with progressbar=<value>.
            Dim pb As New clsJQuery.jqProgressBar("pbdownload", 0)
            pb.className = "update_progress"
            stb.Append(pb.Build)
            stb.Append("</div>" & vbCrLf)
            stb.Append("</td>")

            stb.Append(HTML_StartCell())
            stb.Append("<div id='statustext_content'>" & vbCrLf)
            stb.Append("</div>" & vbCrLf)
            stb.Append("</td>")

            stb.Append("</tr>" & vbCrLf)
            stb.Append("</table>" & vbCrLf)

            stb.Append(DivEnd)

            stb.Append(HTML_StartTable(0, 0, 100, , "full_width_table"))
            stb.Append(HTML_StartRow)
            stb.Append(HTML_StartCell("GroupSelectCell"))

            ' Only the collapsed tab with a spinner is written here; the listing itself is
            ' generated when the tab is opened.
            stb.Append(updater)

            stb.Append("</td>")
            stb.Append("</tr>" & vbCrLf)
            stb.Append("</table>" & vbCrLf)
            stb.Append(DivEnd)

            AddBody(stb.ToString)

            Return BuildPage()

        Catch ex As Exception
            WriteMon("Error", "Building page: " & ex.Message, "")
            Return "error"
        End Try
    End Function

    ''' <summary>
    ''' For each plugin set to load, re-renders its status into the div "plugstatus" plus its
    ''' TifList index. That is the id BuildRow gives the status cell of the same list entry.
    ''' </summary>
    Private Sub UpdatePluginStatusDiv()

        Dim Plug As clsPlugInfo = Nothing
        For i As Integer = 0 To gHSPI.TifList.Count - 1
            Plug = gHSPI.TifList.GetByIndex(i)
            If pluginSetting.PluginSetToLoad(Plug.PluginName, Plug.InstanceName) Then
                Dim status As String = PluginStatus(Plug, Plug.InstanceName)
                divToUpdate.Add("plugstatus" & i.ToString, status)
            End If
        Next
    End Sub

    ''' <summary>
    ''' Returns colored status HTML. The status is looked up by plugin ID when one exists, otherwise
    ''' by the given instance name, otherwise by the plugin's own instance name. A Nothing message
    ''' becomes an empty string before concatenation. Unknown codes show the raw number together
    ''' with the message.
    ''' </summary>
    Public Function PluginStatus(ByVal Plug As clsPlugInfo, ByVal InstanceName As String) As String
        Dim status As String = ""
        Dim s As IPlugInAPI.strInterfaceStatus
        If Plug.ID <> "" Then
            s = gHSPI.InterfaceStatus(Plug.ID)
        ElseIf InstanceName <> "" Then
            s = gHSPI.InterfaceStatus(Plug.PluginName, InstanceName)
        Else
            s = gHSPI.InterfaceStatus(Plug.PluginName, Plug.InstanceName)
        End If
        If s.sStatus Is Nothing Then s.sStatus = ""

        Select Case s.intStatus
            Case IPlugInAPI.enumInterfaceStatus.OK
                status = "<FONT COLOR='#00CC00'>OKAY</FONT>"
            Case IPlugInAPI.enumInterfaceStatus.INFO
                status = "<FONT COLOR='#000099'>INFO: " & s.sStatus & "</FONT>"

            Case IPlugInAPI.enumInterfaceStatus.WARNING
                status = "<FONT COLOR='#FF9900'>WARNING: " & s.sStatus & "</FONT>"
            Case IPlugInAPI.enumInterfaceStatus.CRITICAL
                status = "<FONT COLOR='#FF0000'>CRITICAL: " & s.sStatus & "</FONT>"
            Case IPlugInAPI.enumInterfaceStatus.FATAL
                status = "<FONT COLOR='#FF0000'>**FATAL**: " & s.sStatus & "</FONT>"
            Case Else
                status = " <FONT COLOR='#99CC00'>Status=" + s.intStatus.ToString + ", Msg=" & s.sStatus & "</FONT>"

        End Select
        Return status
    End Function

    ''' <summary>
    ''' Builds the installed-interfaces table inside its own form. Row order: a header with the
    ''' developer-mode checkbox, eight column headings, a built-in row, one row per TifList entry
    ''' plus extra rows for running instances, and then a remote section. Errors in either plugin
    ''' section are logged, and the table renders with the rows built so far.
    ''' </summary>
    Private Function Generate_Installed_Interfaces_Table() As String
        Dim stb As New StringBuilder
        Dim table As New Table
        table.CssClass = "full_width_table"
        Dim row As New TableRow()
        Dim cell As New TableCell
        cell.Text = "Installed Plug-ins/HS3 Plugin Management"

        'set up developer mode checkbox:
        Dim ckbdeveloper As New clsJQuery.jqCheckBox("checkdeveloper", "Developer Mode", "interfaces", True, False)
        ckbdeveloper.toolTip = "Plugins display a console window for extra logging information and connection timeouts for plugins extended"
        Dim devmodeon As Boolean
        Try
            devmodeon = Convert.ToBoolean(GetConfigSetting("HomeSeer", "Settings", "PluginDebug", "False"))
        Catch
            devmodeon = False
        End Try
        ckbdeveloper.checked = devmodeon
        ckbdeveloper.labelStyle = "font-size:8pt;"
        cell.Text &= "&nbsp&nbsp&nbsp&nbsp" & ckbdeveloper.Build
        'end developer checkbox

        cell.CssClass = "tableheader"
        ' Spans all eight columns added below.
        cell.ColumnSpan = 8
        row.Cells.Add(cell)
        table.Rows.Add(row)
        row = New TableRow()
        cell = New TableCell
        cell.HorizontalAlign = HorizontalAlign.Center
        cell.CssClass = "tablecolumn"
        cell.Text = "Plug-In"
        row.Cells.Add(cell)
        cell = New TableCell
        cell.HorizontalAlign = HorizontalAlign.Center
        cell.CssClass = "tablecolumn"
        cell.Text = "Instance"
        row.Cells.Add(cell)
        cell = New TableCell
        cell.HorizontalAlign = HorizontalAlign.Center
        cell.CssClass = "tablecolumn"
        cell.Text = "Enable"
        row.Cells.Add(cell)
        cell = New TableCell
        cell.HorizontalAlign = HorizontalAlign.Center
        cell.CssClass = "tablecolumn"
        cell.Text = "COM Port"
        row.Cells.Add(cell)
        cell = New TableCell
        cell.HorizontalAlign = HorizontalAlign.Center
        cell.CssClass = "tablecolumn"
        cell.Text = "Version"
        row.Cells.Add(cell)
        cell = New TableCell
        cell.HorizontalAlign = HorizontalAlign.Center
        cell.CssClass = "tablecolumn"
        cell.Text = "Update"
        row.Cells.Add(cell)
        cell = New TableCell
        cell.HorizontalAlign = HorizontalAlign.Center
        cell.CssClass = "tablecolumn"
        cell.Text = "License (click to change)"
        row.Cells.Add(cell)
        cell = New TableCell
        cell.HorizontalAlign = HorizontalAlign.Center
        cell.CssClass = "tablecolumn"
        cell.Text = "Plug-in Status"
        row.Cells.Add(cell)
        table.Rows.Add(row)

        ' fill in the table

        Dim Plug As clsPlugInfo = Nothing
        Dim link As String = ""
        Dim title As String = ""
        Dim skey As New StringBuilder
        Dim key As String = skey.ToString
        Dim i As Integer
        ' The interface count is captured, then recounted, and the full rescan runs only when the
        ' two differ; a count of 5 before and 6 after triggers it.
        Dim count As Integer = gHSPI.gIFCount
        gHSPI.FindInterfacesCount()
        If Not gHSPI.gIFCount = count Then gHSPI.FindInterfaces(True)

        ' The built-in row has no plugin info; i is still 0 here.
        table.Rows.Add(BuildRow(Nothing, i, "HSTouch"))
        Try
            ' local plugins
            For i = 0 To gHSPI.TifList.Count - 1
                Plug = gHSPI.TifList.GetByIndex(i)

                ' add the row for this interface (or instance of the multi instance interface)
                table.Rows.Add(BuildRow(Plug, i, ""))

                ' Extra rows are added only for local holders of this plugin that carry an
                ' instance name, and only when the plugin runs several instances from one
                ' executable.
                For iInstance As Integer = 0 To Scheduler.PluginUtil.IOobjs.Count - 1
                    Dim io As Scheduler.AbstractPluginHolder = Scheduler.PluginUtil.IOobjs.Values(iInstance)
                    If io.PluginName = Plug.PluginName And Not io.IsRemotePlugin Then
                        ' add the row for this instance
                        If Plug.SupportsMultipleInstancesSingleEXE And io.InstanceName <> "" Then
                            table.Rows.Add(BuildRow(Plug, i, io.InstanceName))
                        End If
                    End If
                Next
            Next
        Catch ex As Exception
            WriteMon("Error", "Displaying available interfaces: " & ex.Message, "")
        End Try

        ' display remotely connected plug-ins 
        Dim bNeedHeading As Boolean = False
        Try

            ' The remote heading is shown when at least one holder's name and instance pair is not
            ' in the load list.
            For iInstance As Integer = 0 To Scheduler.PluginUtil.IOobjs.Count - 1
                Dim io As Scheduler.AbstractPluginHolder = Scheduler.PluginUtil.IOobjs.Values(iInstance)
                If Not pluginSetting.PluginSetToLoad(io.PluginName, io.InstanceName) Then
                    bNeedHeading = True
                    Exit For
                End If
            Next
            If bNeedHeading Then
                ' add a sub heading for remotely connected plug-ins
                row = New TableRow()
                cell = New TableCell
                cell.CssClass = "tableheader"
                cell.Text = "Remote Plug-Ins"
                cell.ColumnSpan = 7
                row.Cells.Add(cell)
                cell = New TableCell
                cell.CssClass = "tableheader"
                row.Cells.Add(cell)
                table.Rows.Add(row)

                Dim Link1 As Web_Server.RegLinks
                Dim RegCol As DictionaryEntry
                Dim value1 As String = ""
                Dim title1 As String = ""
                Dim linkUrl As String = ""

                ' Rows list holders whose plugin name is not set to load with an empty instance. i
                ' here is the IOobjs position, reused in the disconnect_ id so the postback can
                ' remove the same holder.
                For i = 0 To Scheduler.PluginUtil.IOobjs.Count - 1
                    Dim io As Scheduler.AbstractPluginHolder = Scheduler.PluginUtil.IOobjs.Values(i)
                    If Not pluginSetting.PluginSetToLoad(io.PluginName, "") Then
                        ' only show connections to unknown plug-ins
                        For A As Integer = 0 To gHSPI.TifList.Count - 1
                            Plug = gHSPI.TifList.GetByIndex(A)
                            If Plug.PluginName.ToLower = io.PluginName.ToLower Then Exit For
                        Next
                        row = New TableRow()
                        cell = New TableCell
                        cell.CssClass = "tablecell"
                        linkUrl = ""
                        title1 = ""
                        ' The name links to the registered configuration page of the matching
                        ' plugin and instance, with ?instance= added for named instances. Without
                        ' a link, the holder's name is shown.
                        For Each RegCol In Global_Vars2.gRegConfLinks
                            Link1 = RegCol.Value
                            If Link1 IsNot Nothing AndAlso Link1.wpdObj.plugInName = io.PluginName And Link1.wpdObj.plugInInstance = io.InstanceName Then
                                value1 = Link1.wpdObj.link
                                If value1.Trim.Length > 0 Then
                                    linkUrl = value1
                                    If io.InstanceName <> "" Then
                                        cell.Text = "<a href=" & Chr(34) & linkUrl & "?instance=" & io.InstanceName & Chr(34) & " target='_blank'>" & io.PluginName & "</a>"
                                    Else
                                        cell.Text = "<a href=" & Chr(34) & linkUrl & Chr(34) & " target='_blank'>" & io.PluginName & "</a>"
                                    End If

                                    title1 = Link1.wpdObj.linktext
                                    Exit For
                                End If
                            End If
                        Next
                        If cell.Text = "" Then cell.Text = io.Name

                        row.Cells.Add(cell)
                        cell = New TableCell
                        cell.CssClass = "tablecell"
                        cell.Text = io.InstanceName
                        row.Cells.Add(cell)
                        cell = New TableCell
                        cell.CssClass = "tablecell"
                        cell.HorizontalAlign = HorizontalAlign.Center
                        ' Only holders without an instance name get a Disconnect button; its
                        ' blockUI message covers the page while the postback runs.
                        If io.InstanceName = "" Then
                            Dim jbutton As New jqButton("disconnect_" & i.ToString, "Disconnect", "interfaces", False)
                            jbutton.functionToCallOnClick = clsJQuery.jqBlockUI.functionDisplayMessage("Disconnecting plugin " & io.PluginName & "...")
                            cell.Text = jbutton.Build()
                        Else
                            cell.Text = "N/A"
                        End If
                        row.Cells.Add(cell)
                        cell = New TableCell
                        cell.CssClass = "tablecell"
                        cell.HorizontalAlign = HorizontalAlign.Center
                        cell.Text = "N/A"
                        row.Cells.Add(cell)
                        cell = New TableCell
                        cell.CssClass = "tablecell"
                        cell.HorizontalAlign = HorizontalAlign.Center
                        cell.Text = "N/A"
                        row.Cells.Add(cell)
                        cell = New TableCell
                        cell.CssClass = "tablecell"
                        cell.HorizontalAlign = HorizontalAlign.Center
                        cell.Text = "N/A"
                        row.Cells.Add(cell)
                        cell = New TableCell
                        cell.CssClass = "tablecell"
                        cell.HorizontalAlign = HorizontalAlign.Center
                        ' The license text follows the same rules as the local rows, but the
                        ' register buttons use the "regremot_" prefix.
                        If io.AccessLevel = 1 Then
                            cell.Text = "Included"
                        Else
                            Select Case clsRegister.GetRegistrationStatus(io.PluginName, False, False, Plug.HSOwned, "")
                                Case HomeSeerAPI.Enums.REGISTRATION_MODES.MODE_TRIAL_EXPIRED
                                    ' the host is in trial mode
                                    If clsRegister.GetRegistrationStatus("hs4", False, False, False, "") = HomeSeerAPI.Enums.REGISTRATION_MODES.MODE_TRIAL_VALID Then
                                        cell.Text = "Included during Trial"
                                    Else
                                        cell.Text = "<b>Enable to obtain a license</b>"
                                    End If
                                Case HomeSeerAPI.Enums.REGISTRATION_MODES.MODE_LICENSED
                                    cell.Text = "<b>Licensed</b>"
                                    cell.Text &= " (License ID " & clsRegister.GetLicenseID(Plug.PluginName).ToString & ")"

                                Case HomeSeerAPI.Enums.REGISTRATION_MODES.MODE_TRIAL_VALID
                                    cell.Text = "<b>Trial with " & clsRegister.DaysLeftOnTrial(Plug.PluginName).ToString & " days left</b>"
                                    'add register online link:
                                    Dim jbutton3 As New jqButton("regremot_" & i.ToString, "Register Online", pageName, False)
                                    jbutton3.style = "font-size: .80em !important;"
                                    cell.Text &= jbutton3.Build()
                                Case HomeSeerAPI.Enums.REGISTRATION_MODES.MODE_TRIAL_NOT_USED
                                    cell.Text = "<b>No License or trial expired</b>"
                                    'add register online link:
                                    Dim jbutton2 As New jqButton("regremot_" & i.ToString, "Register Online", pageName, False)
                                    jbutton2.style = "font-size: .80em !important;"
                                    cell.Text &= jbutton2.Build()

                                Case Else
                                    cell.Text = "Unknown"
                            End Select
                        End If

                        row.Cells.Add(cell)
                        cell = New TableCell
                        cell.CssClass = "tablecell"
                        cell.HorizontalAlign = HorizontalAlign.Center

                        Dim s As IPlugInAPI.strInterfaceStatus
                        ' Status is looked up by plugin id when known, otherwise by name and
                        ' instance. It is colored through the cell's ForeColor instead of a FONT
                        ' tag, and a known IP address is appended.
                        If io.PluginId <> "" Then
                            s = gHSPI.InterfaceStatus(io.PluginId)
                        Else
                            s = gHSPI.InterfaceStatus(io.PluginName, io.InstanceName)
                        End If
                        If s.sStatus Is Nothing Then s.sStatus = ""

                        Select Case s.intStatus
                            Case IPlugInAPI.enumInterfaceStatus.OK
                                cell.Text = "OK"
                                cell.ForeColor = System.Drawing.Color.Green
                            Case IPlugInAPI.enumInterfaceStatus.INFO
                                cell.Text = "INFO: " & s.sStatus
                                cell.ForeColor = System.Drawing.Color.Navy
                            Case IPlugInAPI.enumInterfaceStatus.WARNING
                                cell.ForeColor = System.Drawing.Color.Orange
                                cell.Text = "WARNING: " & s.sStatus
                            Case IPlugInAPI.enumInterfaceStatus.CRITICAL
                                cell.ForeColor = System.Drawing.Color.Red
                                cell.Text = "CRITICAL: " & s.sStatus
                            Case IPlugInAPI.enumInterfaceStatus.FATAL
                                cell.ForeColor = System.Drawing.Color.Red
                                cell.Text = "**FATAL**: " & s.sStatus
                            Case Else
                                cell.ForeColor = System.Drawing.Color.YellowGreen
                                cell.Text = "Status=" + s.intStatus.ToString + ", Msg=" & s.sStatus
                        End Select

                        If io.ipaddress <> "" Then
                            cell.Text &= "<br>IP:" & io.ipaddress
                        End If
                        row.Cells.Add(cell)
                        table.Rows.Add(row)
                    End If
                Next

            End If

        Catch exa As Exception
            WriteMon("Error", "Displaying remotely connected interfaces: " & exa.Message, "")
        End Try
        ' The server-side Table is rendered to a string through an HtmlTextWriter so it can be
        ' appended to the StringBuilder.
        Dim w As New StringWriter
        Dim w2 As New System.Web.UI.HtmlTextWriter(w)
        table.RenderControl(w2)

        stb.Append(FormStart("interfaceEnableDisable", "InterfaceEnableDisable", "post"))
        stb.Append(w.ToString)
        stb.Append(FormEnd)
        Return stb.ToString
    End Function

    ''' <summary>
    ''' Builds one eight-cell row for a plugin, for a named instance of it, or for the built-in
    ''' entry when Plug is Nothing. x is the TifList index and is embedded in each control id
    ''' (addinstance_, deleteinstance_, Uninstall_, enabled_, comport_, register_, plugstatus), so
    ''' postBackProc can map a click back to the list entry. Any exception is logged and Nothing is
    ''' returned.
    ''' </summary>
    Private Function BuildRow(Plug As clsPlugInfo, x As Integer, InstanceName As String) As TableRow
        Dim row As New TableRow()

        Try
            Dim Enabled As Boolean = False
            Dim cell As New TableCell

            row = New TableRow()
            cell = New TableCell
            cell.CssClass = "tablecell"
            cell.Wrap = False


            ' The built-in entry gets fixed text. For a real plugin, Enabled is set only when it
            ' is in the load list, and only then is its name turned into a link.
            If InstanceName = "HSTouch" Then
                cell.Text = "HSTouch (Built-In)"
            Else

                If pluginSetting.PluginSetToLoad(Plug.PluginName, Plug.InstanceName) Then
                    Enabled = True
                End If
                cell.Text = Plug.PluginName

            End If

            If Enabled Then

                'get the link to the plug-ins home page, if any
                Dim key As String
                Dim value1 As String
                Dim link As String = ""
                Dim Link1 As Web_Server.RegLinks
                Dim RegCol As DictionaryEntry

                value1 = ""
                ' The first registered link with the same plugin and instance names wins; an empty
                ' link leaves the plain name.
                For Each RegCol In Global_Vars2.gRegConfLinks
                    Link1 = RegCol.Value
                    If Link1 IsNot Nothing AndAlso Plug.PluginName = Link1.wpdObj.plugInName And Plug.InstanceName = Link1.wpdObj.plugInInstance Then
                        value1 = Link1.wpdObj.link
                        Exit For
                    End If
                Next
                If value1 <> "" Then
                    link = value1
                    If Plug.InstanceName <> "" Then
                        cell.Text = "<a href=" & Chr(34) & link & "?instance=" & Plug.InstanceName & Chr(34) & " target='_blank'>" & Plug.PluginName & "</a>"
                    Else
                        cell.Text = "<a href=" & Chr(34) & link & Chr(34) & " target='_blank'>" & Plug.PluginName & "</a>"
                    End If
                End If

            End If
            row.Cells.Add(cell)
            cell = New TableCell
            cell.CssClass = "tablecell"

            If Plug IsNot Nothing Then
                ' Three layouts. Multi-instance plugins that run one process per instance get Add
                ' and Uninstall on the master row, and Delete plus the name on instance rows.
                ' Single-exe multi-instance plugins get Uninstall plus the instance name or a
                ' pointer to the plugin's config. All others get only Uninstall.
                If Plug.SupportsMultipleInstances AndAlso Not Plug.SupportsMultipleInstancesSingleEXE Then
                    ' e.g. if Instance we are rendering is Nothing if we are just showing the add button for the master plugin
                    If Plug.InstanceName = "" Then
                        Dim ControlTable As New Table()
                        Dim PRow As New TableRow()
                        Dim pcell As New TableCell()

                        pcell.HorizontalAlign = HorizontalAlign.Left
                        Dim jbutton As New jqButton("addinstance_" & x.ToString, "Add", "interfaces", False)
                        ' The inline script blocks the page with a wait spinner while the postback
                        ' runs.
                        jbutton.functionToCallOnClick = "$.blockUI({ message: '<h2><img src=""/images/HomeSeer/ui/spinner.gif"" /> Wait...</h2>' });"
                        jbutton.imagePathNormal = "images/HomeSeer/ui/Add.png"
                        jbutton.toolTip = "Add a new instance of this plugin"
                        pcell.Text = jbutton.Build()

                        ' also add a power button to uninstall the plugin
                        Dim jbutton3 As New jqButton("Uninstall_" & x.ToString, "Uninstall", "interfaces", False)
                        jbutton3.imagePathNormal = "images/HomeSeer/ui/Delete.png"
                        jbutton3.toolTip = "Uninstall this plug-In"
                        pcell.Text &= jbutton3.Build()

                        PRow.Cells.Add(pcell)

                        pcell = New TableCell
                        pcell.HorizontalAlign = HorizontalAlign.Left
                        pcell.Text = ""
                        PRow.Cells.Add(pcell)

                        ControlTable.Rows.Add(PRow)

                        Dim p As New StringWriter
                        Dim p2 As New System.Web.UI.HtmlTextWriter(p)
                        ' The nested control table is rendered to HTML and used as the text of the
                        ' outer cell.
                        ControlTable.RenderControl(p2)
                        cell.Text = p.ToString
                    Else
                        Dim ControlTable As New Table()
                        Dim PRow As New TableRow()
                        Dim pcell As New TableCell()

                        pcell.HorizontalAlign = HorizontalAlign.Left
                        Dim jbutton As New jqButton("deleteinstance_" & x.ToString, "Delete", "interfaces", False)
                        jbutton.functionToCallOnClick = "$.blockUI({ message: '<h2><img src=""/images/HomeSeer/ui/spinner.gif"" /> Wait...</h2>' });"
                        jbutton.imagePathNormal = "images/HomeSeer/ui/Delete.png"
                        jbutton.toolTip = "Delete this instance"
                        pcell.Text = jbutton.Build()
                        PRow.Cells.Add(pcell)

                        pcell = New TableCell
                        pcell.HorizontalAlign = HorizontalAlign.Left
                        pcell.Text = Plug.InstanceName
                        PRow.Cells.Add(pcell)

                        ControlTable.Rows.Add(PRow)

                        Dim p As New StringWriter
                        Dim p2 As New System.Web.UI.HtmlTextWriter(p)
                        ControlTable.RenderControl(p2)
                        cell.Text = p.ToString
                    End If

                ElseIf Plug.SupportsMultipleInstances Then
                    ' instances of a single exe plugin are managed by the plugin itself
                    Dim ControlTable As New Table()
                    Dim PRow As New TableRow()
                    Dim pcell As New TableCell()

                    pcell.HorizontalAlign = HorizontalAlign.Left
                    Dim jbutton As New jqButton("Uninstall_" & x.ToString, "Uninstall", "interfaces", False)
                    jbutton.imagePathNormal = "images/HomeSeer/ui/Delete.png"
                    jbutton.toolTip = "Uninstall this plug-In"
                    pcell.Text &= jbutton.Build()
                    PRow.Cells.Add(pcell)

                    pcell = New TableCell
                    pcell.HorizontalAlign = HorizontalAlign.Left
                    If InstanceName <> "" Then
                        pcell.Text = InstanceName
                    Else
                        pcell.Text = "See plug-in config"
                    End If
                    PRow.Cells.Add(pcell)

                    ControlTable.Rows.Add(PRow)

                    Dim p As New StringWriter
                    Dim p2 As New System.Web.UI.HtmlTextWriter(p)
                    ControlTable.RenderControl(p2)
                    cell.Text = p.ToString
                Else
                    Dim ControlTable As New Table()
                    Dim PRow As New TableRow()
                    Dim pcell As New TableCell()

                    pcell.HorizontalAlign = HorizontalAlign.Left
                    Dim jbutton As New jqButton("Uninstall_" & x.ToString, "Uninstall", "interfaces", False)
                    jbutton.imagePathNormal = "images/HomeSeer/ui/Delete.png"
                    jbutton.toolTip = "Uninstall this Plug-In"
                    pcell.Text = jbutton.Build()

                    PRow.Cells.Add(pcell)

                    ControlTable.Rows.Add(PRow)

                    Dim p As New StringWriter
                    Dim p2 As New System.Web.UI.HtmlTextWriter(p)
                    ControlTable.RenderControl(p2)
                    cell.Text = p.ToString

                End If
            End If

            row.Cells.Add(cell)
            cell = New TableCell
            cell.CssClass = "tablecell"
            cell.HorizontalAlign = HorizontalAlign.Center

            If Plug IsNot Nothing Then
                Dim stb As New Text.StringBuilder
                stb.Length = 0
                ' Remotely loaded plugins cannot be toggled here. On the master row, the slider
                ' posts enabled_x as checked or unchecked. Its click message shows which postback
                ' path will run (disable, license request or plain enable), using the same
                ' access-level and trial test as postBackProc.
                If pluginSetting.PluginIsLoadedRemotely(Plug) Then
                    cell.Text = "Loaded Remotely"
                Else
                    If InstanceName = "" Then
                        ' enable / disable button
                        Dim ckbox2 As New clsJQuery.jqCheckBox("enabled_" & x.ToString, "", "interfaces", True, False)
                        ckbox2.sliderStyle = True
                        If Enabled Then
                            ckbox2.checked = True
                            ckbox2.functionToCallOnClick = clsJQuery.jqBlockUI.functionDisplayMessage("Disabling plugin " & Plug.PluginName & "...")
                            stb.Append(ckbox2.Build())
                        Else
                            If Plug.AccessLevel > 1 And clsRegister.GetRegistrationStatus(Plug.PluginName, False, False, Plug.HSOwned, "") = HomeSeerAPI.Enums.REGISTRATION_MODES.MODE_TRIAL_EXPIRED Then
                                ckbox2.functionToCallOnClick = clsJQuery.jqBlockUI.functionDisplayMessage("Initializing plugin " & Plug.PluginName & ", obtaining a license...")
                            Else
                                ckbox2.functionToCallOnClick = clsJQuery.jqBlockUI.functionDisplayMessage("Initializing plugin " & Plug.PluginName & "...")
                            End If
                            stb.Append(ckbox2.Build())
                        End If
                        cell.Text = stb.ToString
                    Else
                        ' Instance rows show fixed text instead of a slider.
                        cell.Text = "Enabled"
                    End If
                End If
            Else
                If InstanceName = "HSTouch" Then cell.Text = "See Setup"
            End If

            row.Cells.Add(cell)

            ' add HA comm port cell
            cell = New TableCell
            cell.CssClass = "tablecell"
            cell.HorizontalAlign = HorizontalAlign.Center
            If Plug IsNot Nothing Then
                ' Only plugins that use a host COM port get a dropdown, and only on the master
                ' row. The saved port defaults to COM1, and the matching entry is preselected
                ' ignoring case and surrounding spaces. Blank port names are skipped.
                If Plug.HSCOMPort And InstanceName = "" Then
                    Dim portname As String = ""
                    portname = GetConfigSetting("HomeSeer", "Settings", "COMPort_" & Plug.PluginName.Trim & ":" & Plug.InstanceName, "COM1")
                    Dim ddlComm1 As New clsJQuery.jqDropList("comport_" & x.ToString, pageName, False)
                    ddlComm1.AddItem("Select Port", "", False)
                    For Each sS As String In My.Computer.Ports.SerialPortNames
                        If sS Is Nothing Then Continue For
                        If String.IsNullOrEmpty(sS.Trim) Then Continue For
                        Dim selected As Boolean = False
                        If sS.Trim.ToUpper = portname.ToUpper Then selected = True
                        ddlComm1.AddItem(sS, sS, selected)
                    Next

                    cell.Text = ddlComm1.Build
                Else
                    cell.Text = "N/A"
                End If
            End If
            row.Cells.Add(cell)


            ' plugin version info cell
            cell = New TableCell
            cell.CssClass = "tablecell"
            cell.HorizontalAlign = HorizontalAlign.Center
            If Plug IsNot Nothing Then
                Dim ldebugging As Boolean = False
                Try
                    ldebugging = Convert.ToBoolean(GetConfigSetting("HomeSeer", "Settings", "PluginDebug", "False"))
                Catch
                    ldebugging = False
                End Try

                ' In developer mode the version is re-read from the plugin file on each render, so
                ' a rebuilt file shows its new version. Read errors keep the stored version.
                If ldebugging Then
                    Try
                        Plug.PlugVersion = Global_Utils.GetVersionInfo(Scheduler.Global_Utils.FixPath(Scheduler.Global_Vars2.gExePath & "\" & Plug.FileName))
                    Catch
                    End Try
                End If

                cell.Text = Plug.PlugVersion
            End If
            row.Cells.Add(cell)

            ' update button
            cell = New TableCell
            cell.CssClass = "tablecell"
            cell.HorizontalAlign = HorizontalAlign.Center
            If Plug IsNot Nothing Then
                Dim ULine As clsUpdaterLine = Nothing
                ' An update is offered only on a row without any instance name, and only when a
                ' newer version is listed. The checkbox id gets "1" appended, which postBackProc
                ' cuts off when taking the five-character key. The available version from column 3
                ' follows the checkbox.
                ULine = CheckUpdateAvailable(Plug.FileName, Plug.PlugVersion)
                If ULine Is Nothing Or (Plug.InstanceName <> "" Or InstanceName <> "") Then
                    cell.Text = "N/A"
                Else
                    Dim ckbox3 As New clsJQuery.jqCheckBox("Install_" & ULine.Key & "1", "", "interfaces", True, False)
                    If IsDownloadPending(ULine.LineSource(0).Trim) Then
                        ckbox3.checked = True
                    End If
                    cell.Text = ckbox3.Build() & "(" & ULine.LineSource(3) & ")"
                End If
            End If
            row.Cells.Add(cell)

            ' license button
            cell = New TableCell
            cell.CssClass = "tablecell"
            cell.HorizontalAlign = HorizontalAlign.Center
            ' Named-instance rows and the built-in row show N/A. Access level 1 is included;
            ' otherwise the registration state picks the text. An expired trial counts as included
            ' while the host itself is in a valid trial, or when the plugin is loaded remotely. A
            ' license id of 0 is not shown, and access level 3 adds the LITE note.
            If InstanceName = "" Then
                If Plug.AccessLevel = 1 Then
                    cell.Text = "Included"

                Else
                    Select Case clsRegister.GetRegistrationStatus(Plug.PluginName, False, False, Plug.HSOwned, "")
                        Case HomeSeerAPI.Enums.REGISTRATION_MODES.MODE_TRIAL_EXPIRED
                            ' the host is in trial mode
                            If clsRegister.GetRegistrationStatus("hs4", False, False, False, "") = HomeSeerAPI.Enums.REGISTRATION_MODES.MODE_TRIAL_VALID Then
                                cell.Text = "Included during Trial"
                            Else
                                If pluginSetting.PluginIsLoadedRemotely(Plug) Then
                                    cell.Text = "Included"
                                Else
                                    cell.Text = "<b>Enable to obtain a license</b>"
                                End If
                            End If

                        Case HomeSeerAPI.Enums.REGISTRATION_MODES.MODE_LICENSED
                            cell.Text = "<b>Licensed</b>"
                            Dim licid As Integer = clsRegister.GetLicenseID(Plug.PluginName)
                            If licid <> 0 Then cell.Text &= " (License ID " & licid.ToString & ")"

                        Case HomeSeerAPI.Enums.REGISTRATION_MODES.MODE_TRIAL_VALID
                            cell.Text = "<b>Trial with " & clsRegister.DaysLeftOnTrial(Plug.PluginName).ToString & " days left.</b>"

                            'add register online link:
                            Dim jbutton3 As New jqButton("register_" & x.ToString, "Register Online", PageName, False)
                            jbutton3.style = "font-size: .80em !important;"

                            cell.Text &= jbutton3.Build
                            If Plug.AccessLevel = 3 Then
                                ' plugin LITE version note
                                cell.Text &= "<br><b> Will convert to LITE version after trial."
                            End If
                        Case HomeSeerAPI.Enums.REGISTRATION_MODES.MODE_TRIAL_NOT_USED
                            cell.Text = "<b>No License or trial expired</b>"

                            'add register online link:
                            Dim jbutton3 As New jqButton("register_" & x.ToString, "Register Online", PageName, False)
                            jbutton3.style = "font-size: .80em !important;"

                            cell.Text &= jbutton3.Build

                            If Plug.AccessLevel = 3 Then
                                ' plugin LITE version note
                                cell.Text &= "<br><b> Enabled as LITE version."
                            End If
                        Case Else
                            cell.Text = "Unknown"
                    End Select
                End If

            Else
                cell.Text = "N/A"
            End If
            row.Cells.Add(cell)

            ' status cell
            cell = New TableCell
            cell.CssClass = "tablecell"
            cell.HorizontalAlign = HorizontalAlign.Center
            If Plug IsNot Nothing Then
                If Enabled Then
                    ' The status of an enabled plugin is wrapped in the plugstatus div that
                    ' UpdatePluginStatusDiv refreshes on polls.
                    cell.Text = "<DIV ID=plugstatus" & x.ToString & ">"
                    cell.Text &= PluginStatus(Plug, InstanceName)
                    cell.Text &= "</DIV>"
                Else
                    cell.Text = "Disabled"
                End If

            End If
            row.Cells.Add(cell)

            Return row
        Catch ex As Exception
            WriteMon("Error", "In BuildRow: " & ex.Message & "->" & ex.StackTrace, "")
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Renders the collapsed top sliding tab, with a spinner as placeholder content and a refresh
    ''' button in both title states. The two buttons have different ids, and the brefresh prefix
    ''' test in postBackProc handles both.
    ''' </summary>
    Private Function updater() As String
        Dim stb As New StringBuilder

        stb.Append("<div id='updater' class='interfaces_table'>" & vbCrLf)

        Dim slidingtab As New jqSlidingTab("slidingtabTopLevel", "interfaces", False)
        slidingtab.callGetOnOpenClose = False
        Dim wait As New jqSpinner("Wait", "Wait...", "")
        slidingtab.tab.tabContent = wait.Build

        Dim bRefresh As New jqButton("brefresh", "Update Listing", "interfaces", False)
        bRefresh.toolTip = "Downloads latest update file from update server"

        slidingtab.tab.tabName.Unselected = "Additional Interfaces&nbsp;&nbsp;&nbsp;" & bRefresh.Build
        Dim bRefresh2 As New jqButton("brefresh2", "Update Listing", "interfaces", False)
        bRefresh2.toolTip = "Downloads latest update file from update server"
        slidingtab.tab.tabName.Selected = "Additional Interfaces&nbsp;&nbsp;&nbsp;" & bRefresh2.Build
        slidingtab.tab.ID = "toplevel"
        stb.Append(slidingtab.Build)
        stb.Append("</div>" & vbCrLf)

        Return stb.ToString
    End Function

    ''' <summary>
    ''' Queues rebuilds of the listing, the pending table and the installed table together.
    ''' </summary>
    Private Sub topLevelOpen()

        divToUpdate.Add("slidingtabTopLevel_content", Generate_Updater)
        divToUpdate.Add("pending_updates", Generate_Pending_Download)
        divToUpdate.Add("installed_interfaces", Generate_Installed_Interfaces_Table)

    End Sub

    ''' <summary>
    ''' Starts the control-file worker unless one is already running. InitUpdater runs on every
    ''' call, outside the lock. The flag is tested and set inside the lock before the thread starts,
    ''' so two concurrent calls cannot both start a worker. The worker clears the flag when it is
    ''' done.
    ''' </summary>
    Public Shared Sub StartUpdaterProcess()
        InitUpdater()
        SyncLock UpdaterStartLock
            If UpdaterFetchInProgress Then Exit Sub
            UpdaterFetchInProgress = True
            Control_Download_Thread = New Thread(AddressOf Check_Updater_Lines_Status_and_Download_Proc)
            Control_Download_Thread.Name = "Updater_Control_File_Downloader_" & Now.ToShortTimeString
            Control_Download_Thread.Start()
        End SyncLock
    End Sub

    ''' <summary>
    ''' Worker body. It downloads and parses the control file and reports the outcome through
    ''' StatusText and the progress values. It reloads colUpdaterLines from UpdatesFileLines whether
    ''' or not the download succeeded, and sets refresh flags for the next poll. The in-progress
    ''' flag is cleared after the Try, so it is reset after errors as well.
    ''' </summary>
    Private Shared Sub Check_Updater_Lines_Status_and_Download_Proc()
        Dim sb As New StringBuilder
        Dim lstatus As String = ""
        UpdaterFetchInProgress = True
        Try
            ProgressBarValue = 0
            ProgressBarValueValid = True
            StatusText.Add("Downloading control file...")
            lstatus = Download_and_Load_Control_File()
            ' A non-empty result is error text, which is wrapped in red and appended to the
            ' status. An empty result clears the status list and prepares the updates.
            If Not StringIsNullOrEmpty(lstatus) Then
                sb.Append(HTML_StartFont("#FF0000") & vbCrLf)
                sb.Append("<b>" & vbCrLf)
                sb.Append("The updater control file failed to be downloaded or parsed.  The error returned is: ")
                sb.Append(lstatus)
                sb.Append("</b>" & vbCrLf)
                sb.Append("</font>" & vbCrLf)

                Updater_Control_Download_Last_Status = sb.ToString

                StatusText.Add(sb.ToString)
                sb.Clear()

                StatusText_New = True
                Control_Last_Downloaded = Now

            Else
                StatusText.Clear()
                StatusText_New = True
                Updater_Control_Download_Last_Status = ""
                Control_Last_Downloaded = Now
                UpdaterPrepForUpdates()


            End If

            Updater_Control_Download_Last_Status = ""
            If colUpdaterLines Is Nothing Then colUpdaterLines = New SortedList
            BuildUpdaterPage_Load_Updater_Lines_to_Collection()
            RefreshUpdater = True
            ProgressBarValue = 100
            ProgressBarValueValid = True
            RefeshInstalledInterfacesTable = True 'comport may have changed
            StatusText.Add("Done processing update information.")
        Catch ex As Exception
            WriteMon("Error", "Loading updater information: " & ex.Message, "")
            ' Even after an error the listing is rebuilt, so the placeholder spinner is replaced.
            RefreshUpdater = True
        End Try
        UpdaterFetchInProgress = False
    End Sub

    ''' <summary>
    ''' Returns the first line whose column 12 equals plugin_name, ignoring case. Lines too short to
    ''' have that column throw inside the inner Try and are skipped. Returns Nothing when none match
    ''' or when the collection is missing.
    ''' </summary>
    Public Shared Function GetPluginUline(plugin_name As String) As clsUpdaterLine
        Try
            Dim ULine As clsUpdaterLine = Nothing
            For i As Integer = 0 To colUpdaterLines.Count - 1
                ULine = colUpdaterLines.GetByIndex(i)
                Try
                    If ULine.LineSource(12).ToLower = plugin_name.ToLower Then
                        Return ULine
                    End If
                Catch ex As Exception
                    Dim X = 0
                End Try
            Next
        Catch ex As Exception

        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' Finds the first line whose column 1 equals the file name, ignoring case. It returns that
    ''' line only when CompareFileVersion gives -1 for the installed version against column 3;
    ''' otherwise it returns Nothing without checking later lines with the same file name.
    ''' </summary>
    Public Shared Function CheckUpdateAvailable(filename As String, version As String) As clsUpdaterLine
        Try
            Dim ULine As clsUpdaterLine = Nothing
            For i As Integer = 0 To colUpdaterLines.Count - 1
                ULine = colUpdaterLines.GetByIndex(i)
                Try
                    If ULine.LineSource(1).ToLower = filename.ToLower Then
                        If CompareFileVersion(version, ULine.LineSource(3)) = -1 Then
                            Return ULine
                        Else
                            Return Nothing
                        End If
                    End If
                Catch ex As Exception
                    Dim X = 0
                End Try
            Next
        Catch ex As Exception
            Return Nothing
        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' Matches the trimmed column-1 value stored in filename, ignoring case, and expects
    ''' colUpdaterLines to exist.
    ''' </summary>
    Private Function GetULineByFilename(filename As String) As clsUpdaterLine
        Dim ULine As clsUpdaterLine = Nothing
        For i As Integer = 0 To colUpdaterLines.Count - 1
            ULine = colUpdaterLines.GetByIndex(i)
            If ULine.filename.ToLower = filename.ToLower Then
                Return ULine
            End If
        Next
        Return Nothing
    End Function


    ''' <summary>
    ''' Inserts newValue at insertIndex by growing the array by one and shifting later elements up.
    ''' The index is clamped to 0..Length. For example, {a,b,c} with index 1 and x becomes
    ''' {a,x,b,c}, and index 9 appends.
    ''' </summary>
    Private Shared Sub InsertArrayElement(Of T)(ByRef sourceArray() As T, insertIndex As Integer, newValue As T)
        Dim nIndex = insertIndex
        If nIndex < 0 Then nIndex = 0
        If nIndex > sourceArray.Length Then nIndex = sourceArray.Length ' append if index greater than length

        Array.Resize(sourceArray, sourceArray.Length + 1)
        For i As Integer = sourceArray.Length - 2 To nIndex Step -1
            sourceArray(i + 1) = sourceArray(i)
        Next
        sourceArray(nIndex) = newValue
    End Sub


    ''' <summary>
    ''' Appends a status message, wrapped in a font tag of the given color when one is passed. Empty
    ''' messages are ignored.
    ''' </summary>
    Friend Shared Sub AddStatusText(ByVal s As String, ByVal Color As String)

        If StringIsNullOrEmpty(s) Then Exit Sub
        If StringIsNullOrEmpty(Color) Then
            StatusText.Add(s)
        Else
            StatusText.Add(HTML_StartFont(Color) & s & "</font>")
        End If


        StatusText_New = True
    End Sub

    ''' <summary>
    ''' True only when UpdatesFileLines exists and has at least one line.
    ''' </summary>
    Private Shared Function GotUpdaterLines() As Boolean
        Dim res As Boolean = False
        If UpdatesFileLines Is Nothing Then
            res = True
        Else
            If UpdatesFileLines.Count < 1 Then res = True
        End If
        Return Not res
    End Function

    ''' <summary>
    ''' Builds the pending table from colUpdaterLines. Invalid lines and lines without a key or name
    ''' are skipped. A row with a Remove_U button is written for each line whose IsDownloadPending
    ''' flag is set. With no pending line, a single notice row takes the place of the Download and
    ''' Install button. A missing or empty collection gives a plain message.
    ''' </summary>
    Private Shared Function Generate_Pending_Download() As String
        Dim uLine As clsUpdaterLine = Nothing
        Dim date1 As Date
        Dim date0 As Date

        If colUpdaterLines Is Nothing Then
            Return "No information is available to display."
        Else
            If colUpdaterLines.Count < 1 Then Return "No information is available to display."
        End If
        Dim sb As New StringBuilder
        Dim pendingstodisplay As Boolean = False

        Dim tabledisplaying As Boolean = False
        Dim once As Boolean = False
        ' Makes sure the pending list exists before anything reads it.
        If DownloadParts Is Nothing Then DownloadParts = New List(Of DownloadPart)

        sb.Append(HTML_StartTable(0, 0, 100) & vbCrLf)
        sb.Append(HTML_StartRow & vbCrLf)
        sb.Append(HTML_StartCell("tablepending", , HTML_Align.Right) & vbCrLf)
        sb.Append("Pending Updates/Installs")
        sb.Append("</td>" & vbCrLf)

        sb.Append(HTML_StartCell("tablepending", , HTML_Align.Right) & vbCrLf)
        sb.Append("</td>" & vbCrLf)
        sb.Append(HTML_StartRow & vbCrLf)
        sb.Append(HTML_StartCell("tablecolumn", , HTML_Align.Right) & vbCrLf)
        sb.Append("Package")
        sb.Append("</td>" & vbCrLf)
        sb.Append(HTML_StartCell("tablecolumn", , HTML_Align.Center) & vbCrLf)
        sb.Append("Actions")
        sb.Append("</td>" & vbCrLf)
        sb.Append("</tr>" & vbCrLf & vbCrLf)

        For i As Integer = 0 To colUpdaterLines.Count - 1
            uLine = colUpdaterLines.GetByIndex(i)
            If uLine Is Nothing Then
                Continue For
            End If
            If uLine.Invalid Then Continue For
            If uLine.LineSource Is Nothing Then Continue For
            If StringIsNullOrEmpty(uLine.Key) Then Continue For
            If StringIsNullOrEmpty(uLine.LineSource(0)) Then Continue For
            If once Then uLine.IsDownloadPending = IsDownloadPending(uLine.LineSource(0))

            If Not uLine.IsDownloadPending Then Continue For

            pendingstodisplay = True

            If Not tabledisplaying Then
                tabledisplaying = True
            End If

            sb.Append(HTML_StartRow & vbCrLf)
            sb.Append(HTML_StartCell("tablecell", , HTML_Align.Center) & vbCrLf)
            sb.Append(uLine.LineSource(0) & vbCrLf) 'name

            sb.Append("</td>" & vbCrLf)
            sb.Append(HTML_StartCell("tablecell", , HTML_Align.Right) & vbCrLf)

            Dim removebutton As New clsJQuery.jqButton("Remove_U" & uLine.Key, "Remove", "interfaces", False)
            sb.Append(removebutton.Build)
            sb.Append("</td>" & vbCrLf)
            sb.Append("</tr>" & vbCrLf & vbCrLf)
        Next
        If Not pendingstodisplay Then
            sb.Append(HTML_StartRow & vbCrLf)
            sb.Append(HTML_StartCell("tablecolumn", 2, HTML_Align.Center, True) & vbCrLf)
            sb.Append("No packages are waiting to be downloaded at this time." & vbCrLf)
            sb.Append("</td>" & vbCrLf)
            sb.Append("</tr>" & vbCrLf & vbCrLf)
        Else
            sb.Append(HTML_StartRow & vbCrLf)
            sb.Append(HTML_StartCell("tablecell", , HTML_Align.Center) & vbCrLf)
            ' The Start_Download id is handled by postBackProc, which calls UpdaterStartDownloads.
            Dim startDL As New clsJQuery.jqButton("Start_Download", "Download and Install", "interfaces", False)
            sb.Append(startDL.Build)
            sb.Append("</td>" & vbCrLf)
            sb.Append(HTML_StartCell("tablecell", , HTML_Align.Center) & vbCrLf)
            sb.Append("</td>" & vbCrLf)
            sb.Append("</tr>" & vbCrLf & vbCrLf)
        End If
        sb.Append("</table>" & vbCrLf & vbCrLf)


        Return sb.ToString
    End Function

    ''' <summary>
    ''' Builds the updater listing: the pending table in the pending_updates div, the featured
    ''' products, then one sliding tab per standard header. Lines with neither header are skipped.
    ''' After the empty check, nerror is reused: it becomes True once a header tab is emitted. So
    ''' the block for lines before any header (ID -1) is appended only when no header change
    ''' occurred.
    ''' </summary>
    Private Shared Function Generate_Updater() As String
        Dim sb As New StringBuilder
        Dim uLine As clsUpdaterLine = Nothing
        Dim date1 As Date
        Dim date0 As Date

        Dim nerror As Boolean = False
        If colUpdaterLines Is Nothing Then
            nerror = True
        Else
            If colUpdaterLines.Count < 1 Then nerror = True
        End If
        ' Shown while the collection is empty, for example before the worker has finished its
        ' first parse.
        If nerror Then
            sb.Append(HTML_StartFont("#FF0000") & vbCrLf)
            sb.Append("Please wait for the updater control file failed to be downloaded or parsed.<br>" & vbCrLf & vbCrLf)
            sb.Append("</font>" & vbCrLf)

            sb.Append("<br>" & vbCrLf & vbCrLf)
            Return sb.ToString
        End If

        sb.Append("<br>" & vbCrLf & vbCrLf)
        sb.Append(FormStart("Updater_Form", "Updater_Form", "post") & vbCrLf)

        Dim curSTDHeaderID As Integer = -1
        Dim lineCount As Integer

        sb.Append(DivStart("pending_updates"))
        sb.Append(Generate_Pending_Download())
        sb.Append(DivEnd())

        sb.Append("<hr noshade>")

        sb.Append(DivStart("featured_products"))
        sb.Append(Generate_Featured_Products())
        sb.Append(DivEnd())

        For i As Integer = 0 To colUpdaterLines.Count - 1
            uLine = colUpdaterLines.GetByIndex(i)
            If uLine Is Nothing Then
                Continue For

            End If
            If StringIsNullOrEmpty(uLine.STDHeader) And StringIsNullOrEmpty(uLine.SubCatHeader) Then
                Continue For ' don't display header of no std or cat line
            End If
            lineCount += 1
            ' A tab is emitted when the header ID changes. IDs only grow in file order and the
            ' list follows that order, so each header's lines are contiguous and its tab is
            ' emitted once.
            If Not uLine.STDHeaderID = curSTDHeaderID Then
                curSTDHeaderID = uLine.STDHeaderID

                Try
                    sb.Append(Generate_Updater_HeadTab(curSTDHeaderID))
                Catch ex As Exception
                    WriteMon("Updater Error", "Generate_Updater: " & ex.Message)
                End Try

                nerror = True
            End If
        Next

        If Not nerror Then sb.Append(Generate_Updater_HeadTab_Content(-1) & vbCrLf)

        sb.Append(FormEnd() & vbCrLf)
        LoadedUpdaterSlidingTab = True
        Return sb.ToString
    End Function

    ''' <summary>
    ''' Fetches a featured-products HTML fragment from the update server. A failure is logged and
    ''' yields an empty string, so the listing still renders.
    ''' </summary>
    Private Shared Function Generate_Featured_Products() As String

        Dim res As String = ""
        Try

            res = UpdaterGetURL("updater.vendor.example", "/updates3/featured.html", False, 80, False)
        Catch ex As Exception
            WriteMon("Error", "Getting featured products: " & ex.Message)
            Return ""
        End Try
        Return res
    End Function

    ''' <summary>
    ''' Builds one standard-header sliding tab. The title comes from the first line of that header
    ''' that also has a sub-category, and the content is the header's sub-category tabs. Negative
    ''' IDs and an empty collection return explanatory text instead.
    ''' </summary>
    Private Shared Function Generate_Updater_HeadTab(iHeader As Integer) As String
        Dim sb As New StringBuilder
        Dim uLine As clsUpdaterLine = Nothing
        If iHeader < 0 Then Return "Invalid Header ID passed to Generate Updater HeadTab"

        Dim nerror As Boolean = False
        If colUpdaterLines Is Nothing Then
            nerror = True
        Else
            If colUpdaterLines.Count < 1 Then nerror = True
        End If
        If nerror Then Return "No Data Generate_Updater_HeadTab " & iHeader.ToString

        Dim slidingtab As jqSlidingTab = Nothing
        Dim tabtext As String = ""
        Dim curSubCatID As Integer = -1
        Dim once2 As Boolean = False

        For i As Integer = 0 To colUpdaterLines.Count - 1
            uLine = colUpdaterLines.GetByIndex(i)

            If uLine Is Nothing Then
                Continue For
            End If
            ' Unlike in Generate_Updater, a line must carry both headers here.
            If StringIsNullOrEmpty(uLine.STDHeader) Or StringIsNullOrEmpty(uLine.SubCatHeader) Then
                Continue For ' don't display any std or cat line
            End If
            If Not uLine.STDHeaderID = iHeader Then Continue For
            If Not once2 Then
                once2 = True
                slidingtab = New jqSlidingTab("Header_" & iHeader.ToString, "interfaces", False)
                slidingtab.callGetOnOpenClose = False
                tabtext = ""

                tabtext &= uLine.STDHeader
                slidingtab.tab.ID = "Tab_Header_" & iHeader.ToString
                slidingtab.tab.name = "Tab Header " & iHeader.ToString
                slidingtab.tab.tabName.Unselected = tabtext
            End If
            Try
                ' Each matching line assigns the same header content; the tab is built once after
                ' the loop.
                slidingtab.tab.tabContent = Generate_Updater_HeadTab_Content(iHeader) & vbCrLf
            Catch ex As Exception
                WriteMon("Updater Error", "Generate_Updater_HeadTab: " & ex.Message)
            End Try

        Next i
        If once2 Then sb.Append(slidingtab.Build & vbCrLf)
        Return sb.ToString
    End Function

    ''' <summary>
    ''' Concatenates one sub-category tab per change of sub-category ID among the lines of header
    ''' iHeader. iHeader -1 selects lines that came before the first standard header.
    ''' </summary>
    Private Shared Function Generate_Updater_HeadTab_Content(iHeader As Integer) As String
        Dim sb As New StringBuilder
        Dim uLine As clsUpdaterLine = Nothing
        Dim date1 As Date
        Dim date0 As Date

        Dim nerror As Boolean = False
        If colUpdaterLines Is Nothing Then
            nerror = True
        Else
            If colUpdaterLines.Count < 1 Then nerror = True
        End If
        If nerror Then Return "No Data Generate_Updater_HeadTab_Content " & iHeader.ToString

        Dim curSubCatID As Integer = -1
        For i As Integer = 0 To colUpdaterLines.Count - 1
            uLine = colUpdaterLines.GetByIndex(i)
            If uLine Is Nothing Then
                Continue For

            End If
            If StringIsNullOrEmpty(uLine.SubCatHeader) Then
                Continue For ' don't display any cat line
            End If
            If Not uLine.STDHeaderID = iHeader Then Continue For


            If Not uLine.SubCatHeaderID = curSubCatID Then
                curSubCatID = uLine.SubCatHeaderID

                Try
                    sb.Append(Generate_Updater_SubTab(curSubCatID))
                Catch ex As Exception
                    WriteMon("Updater Error", "Generate_Updater_HeadTab_Content: " & ex.Message)
                End Try

            End If
        Next i

        Return sb.ToString
    End Function

    ''' <summary>
    ''' Builds the sliding tab of one sub-category from the first line that carries its ID, with the
    ''' sub-category's rows as content. Exit For stops after that line.
    ''' </summary>
    Private Shared Function Generate_Updater_SubTab(iSubHead As Integer) As String
        Dim sb As New StringBuilder
        Dim uLine As clsUpdaterLine = Nothing

        If iSubHead < 0 Then Return "Invalid Sub-Header ID passed to Generate Updater SubTab"

        Dim nerror As Boolean = False
        If colUpdaterLines Is Nothing Then
            nerror = True
        Else
            If colUpdaterLines.Count < 1 Then nerror = True
        End If
        If nerror Then Return "No Data Generate_Updater_SubTab " & iSubHead.ToString

        Dim slidingtab As jqSlidingTab = Nothing
        Dim tabtext As String = ""
        For i As Integer = 0 To colUpdaterLines.Count - 1
            uLine = colUpdaterLines.GetByIndex(i)
            If uLine Is Nothing Then
                Continue For

            End If
            If StringIsNullOrEmpty(uLine.SubCatHeader) Then
                Continue For ' don't display any cat line
            End If
            If Not uLine.SubCatHeaderID = iSubHead Then Continue For

            slidingtab = New jqSlidingTab("SubCat_" & iSubHead.ToString, "interfaces", False)
            slidingtab.callGetOnOpenClose = False
            tabtext = ""

            tabtext &= uLine.SubCatHeader
            slidingtab.tab.ID = "Tab_SubCat_" & iSubHead.ToString
            slidingtab.tab.name = "Tab SubCat " & iSubHead.ToString
            slidingtab.tab.tabName.Unselected = tabtext
            Try
                slidingtab.tab.tabContent = Generate_Updater_SubTab_Content(iSubHead)
            Catch ex As Exception
                WriteMon("Updater Error", "Generate_Updater_SubTab: " & ex.Message)
            End Try
            Exit For

        Next i
        If slidingtab IsNot Nothing Then sb.Append(slidingtab.Build & vbCrLf)
        Return sb.ToString
    End Function

    ''' <summary>
    ''' Builds the table of rows for one sub-category. Each row is a tr with id ULine_&lt;key&gt;,
    ''' the id postBackProc uses to replace the row's cells. Lines marked invalid skip the edition
    ''' test, so their placeholder text is still shown; valid lines appear only for the current
    ''' edition. Column headings precede the first row, and an empty string is returned when no line
    ''' qualifies.
    ''' </summary>
    Private Shared Function Generate_Updater_SubTab_Content(iSubHead As Integer) As String
        Dim sb As New StringBuilder
        Dim uLine As clsUpdaterLine = Nothing

        If iSubHead < 0 Then Return "Invalid Sub-Header ID passed to Generate Updater SubTab/Content"

        Dim nerror As Boolean = False
        If colUpdaterLines Is Nothing Then
            nerror = True
        Else
            If colUpdaterLines.Count < 1 Then nerror = True
        End If
        If nerror Then Return "No Data Generate_Updater_SubTab_Content " & iSubHead.ToString

        Dim once As Boolean = False
        For i As Integer = 0 To colUpdaterLines.Count - 1
            uLine = colUpdaterLines.GetByIndex(i)
            If uLine Is Nothing Then
                Continue For

            End If
            If StringIsNullOrEmpty(uLine.SubCatHeader) Then
                Continue For ' don't display any cat line
            End If
            If Not uLine.SubCatHeaderID = iSubHead Then Continue For

            If uLine.LineSource Is Nothing Then Continue For
            If StringIsNullOrEmpty(uLine.LineSource(0)) Then Continue For

            If StringIsNullOrEmpty(uLine.Key) Then Continue For

            If Not uLine.Invalid Then
                If Not ValidForProduct(uLine.ProductMask) Then Continue For
            End If

            If Not once Then
                once = True
                sb.Append(HTML_StartTable(0, 0, 100) & vbCrLf)
                sb.Append(BuildUpdaterPage_Updater_Column_Headings() & vbCrLf)

            End If
            Try
                sb.Append("<tr id='ULine_" & uLine.Key & "'>" & vbCrLf)

                sb.Append(BuildUpdaterPage_Render_Control_Line_Checkbox(uLine.Key, uLine.LineSource, uLine.rcol) & BuildUpdaterPage_Render_Name(uLine.LineSource, uLine.rcol) & uLine.RestOfLine & vbCrLf)

                sb.Append("</tr>" & vbCrLf & vbCrLf)
            Catch ex As Exception
                WriteMon("Updater Error", "Generate_Updater_SubTab_Content: " & ex.Message)
            End Try

        Next i
        If once Then sb.Append("</table>" & vbCrLf & vbCrLf)
        Return sb.ToString
    End Function

    ''' <summary>
    ''' Eight heading cells in the order the row renderers emit their cells: checkbox, icon, name,
    ''' type, installed, available, cost and provider.
    ''' </summary>
    Private Shared Function BuildUpdaterPage_Updater_Column_Headings() As String


        Dim sb As New StringBuilder
        sb.Append(HTML_StartRow & vbCrLf)
        sb.Append(HTML_StartCell("updatertable", , HTML_Align.Center) & vbCrLf)
        sb.Append("Install" & vbCrLf)
        sb.Append("</td>" & vbCrLf)

        sb.Append(HTML_StartCell("updatertable", , HTML_Align.Center) & vbCrLf)
        sb.Append("</td>" & vbCrLf)

        sb.Append(HTML_StartCell("updatertable", , HTML_Align.Center, , 20) & vbCrLf)
        sb.Append("Name" & vbCrLf)
        sb.Append("</td>" & vbCrLf)

        sb.Append(HTML_StartCell("updatertable", , HTML_Align.Center) & vbCrLf)
        sb.Append("Type" & vbCrLf)
        sb.Append("</td>" & vbCrLf)

        sb.Append(HTML_StartCell("updatertable", , HTML_Align.Center) & vbCrLf)
        sb.Append("Installed" & vbCrLf)
        sb.Append("</td>" & vbCrLf)

        sb.Append(HTML_StartCell("updatertable", , HTML_Align.Center) & vbCrLf)
        sb.Append("Available" & vbCrLf)
        sb.Append("</td>" & vbCrLf)

        sb.Append(HTML_StartCell("updatertable", , HTML_Align.Center) & vbCrLf)
        sb.Append("Cost" & vbCrLf)
        sb.Append("</td>" & vbCrLf)

        sb.Append(HTML_StartCell("updatertable", , HTML_Align.Center) & vbCrLf)
        sb.Append("Provider" & vbCrLf)
        sb.Append("</td>" & vbCrLf)

        sb.Append("</tr>" & vbCrLf & vbCrLf)
        Return sb.ToString
    End Function

    ''' <summary>
    ''' Tests the product bit mask against the edition: bit 1 for standard, bit 8 for hometroller,
    ''' bit 2 for any other edition. Bit 32 must also be set. For example, 33 is valid on standard
    ''' (1 and 32 set), 34 only on other editions, and 1 on none.
    ''' </summary>
    Friend Shared Function ValidForProduct(product As Int32) As Boolean
        Dim res As Boolean = False
        If Edition.Trim.ToLower = "standard" Then
            ' standard
            If (product And 1) = 1 Then res = True
        ElseIf Edition.Trim.ToLower = "hometroller" Then
            If (product And 8) = 8 Then res = True
        Else
            ' professional
            If (product And 2) = 2 Then res = True
        End If
        If (product And 32) = 32 Then
            ' uline is marked valid for the selected OS
        Else
            res = False
        End If

        Return res
    End Function

    ''' <summary>
    ''' Rebuilds colUpdaterLines from UpdatesFileLines. Lines before index 2 are skipped, and fewer
    ''' than four lines leave the collection empty. '%' lines advance the current standard or
    ''' sub-category header, and '' lines hold a warning for the next malformed line. All other
    ''' lines become updater lines carrying the current headers, a key from the line index,
    ''' pre-rendered cells and an alternating row color. Lines not valid for the edition are
    ''' dropped.
    ''' </summary>
    Friend Shared Sub BuildUpdaterPage_Load_Updater_Lines_to_Collection()
        Dim ULine As clsUpdaterLine = Nothing
        Dim curSTDHead As String = ""
        Dim curSTDHeadID As Integer = -1
        Dim curSUBCATHead As String = ""
        ' The first sub-category gets ID 2 and the first standard header ID 0; -1 marks lines
        ' before any standard header.
        Dim curSubCatHeadID As Integer = 1
        Dim Rcol As Boolean = False
        Dim cartegory As String = ""
        Dim catvalue As String = ""
        Dim key As String = ""
        Dim isNegative As Boolean = False

        Dim cInvalidWarning As String = ""
        Dim jsp As clsJQuery.jqSpinner
        If colUpdaterLines Is Nothing Then colUpdaterLines = New SortedList
        colUpdaterLines.Clear()
        If UpdatesFileLines Is Nothing Then Exit Sub
        If UpdatesFileLines.Length < 4 Then Exit Sub

        jsp = New clsJQuery.jqSpinner("ServerWait", "Waiting for Server...", "")

        For x As Integer = 2 To UBound(UpdatesFileLines)
            If StringIsNullOrEmpty(UpdatesFileLines(x)) Then Continue For
            ' With x = 12 the key is "U0012".
            key = "U" & x.ToString("0000")
            cartegory = ""
            catvalue = ""
            ULine = New clsUpdaterLine
            ULine.RawLine = UpdatesFileLines(x)
            ' track any warnings of invalid lines
            Dim itemparts() As String = Split(UpdatesFileLines(x), ",")
            ' A line with fewer than ten comma fields that is not a category line is marked
            ' invalid and its fields are replaced by placeholders. The product "&hFF" evaluates
            ' through Val to 255, which sets every edition bit, and type 999 renders as unknown. A
            ' line starting with '@' shows a spinner with the pending warning text; other short
            ' lines show a formatting notice. Either way the warning is consumed.
            If UBound(itemparts) < 9 And Not UpdatesFileLines(x).TrimStart.StartsWith("%") Then
                If itemparts(0).StartsWith("@") Then
                    isNegative = True
                    ULine.Invalid = True
                    If cInvalidWarning <> "" Then
                        jsp.Message = cInvalidWarning & " Waiting for Server..."
                    Else
                        jsp.Message = "Waiting for Server..."
                    End If
                    itemparts = (jsp.Build & ",,,XXXXXXXX,&hFF,2,,,,999,Unknown,Unknown,Unknown,,incorrectformat.htm").Split(",")
                Else
                    isNegative = True
                    ULine.Invalid = True
                    itemparts = "Plug-in information is not formatted correctly,,,XXXXXXXX,&hFF,2,,,,999,Unknown,Unknown,Unknown,,incorrectformat.htm".Split(",")
                End If
                cInvalidWarning = ""
            Else
                isNegative = False
                ULine.Invalid = False
            End If

            ' A category line has the form "%<HS attributes>text", with semicolon-separated
            ' name=value pairs. "%<HS TYPE=SUBCAT>Lighting" yields attributes "TYPE=SUBCAT" (Mid
            ' from 6 for 17-6 = 11 characters) and text "Lighting", a sub-category. A plain
            ' "%Text" line is a standard header. TYPE=CARTURL stores the cart template and creates
            ' no header.
            If UpdatesFileLines(x).Trim.StartsWith("%") Then
                ' this is a category line
                catvalue = Mid(UpdatesFileLines(x).Trim, 2)
                cartegory = "STD"
                If Mid(UpdatesFileLines(x).TrimStart.ToUpper, 2, 4) = "<HS " And InStr(UpdatesFileLines(x), ">") > 0 Then
                    cartegory = ""
                    Dim attributes As String = Mid(UpdatesFileLines(x).Trim, 6, InStr(UpdatesFileLines(x).Trim, ">") - 6)
                    catvalue = Mid(UpdatesFileLines(x).Trim, InStr(UpdatesFileLines(x).Trim, ">") + 1)

                    If attributes.Trim <> "" Then
                        Dim parts() As String = attributes.Split(";")
                        For Each part As String In parts
                            If InStr(part, "=") Then
                                Dim subparts() As String = part.Trim.Split("=")
                                Select Case subparts(0).Trim.ToUpper
                                    Case "TYPE"
                                        Select Case subparts(1).Trim.ToUpper
                                            Case "SUBCAT"
                                                cartegory = "SUBCAT"
                                            Case "CARTURL"
                                                Cart_URL = Mid(UpdatesFileLines(x).Trim, InStr(UpdatesFileLines(x).Trim, ">") + 1)
                                                cartegory = ""
                                            Case Else
                                                ' future reserved
                                        End Select
                                    Case Else
                                        ' future reserved

                                End Select

                            End If
                        Next
                    End If

                End If

                If cartegory <> "" Then
                    If cartegory = "STD" Then
                        curSTDHeadID += 1
                        curSTDHead = catvalue
                    ElseIf cartegory = "SUBCAT" Then
                        curSubCatHeadID += 1
                        curSUBCATHead = catvalue
                    End If
                Else
                    ' category text goes nowhere, just cat info for updater lines
                End If
            Else
                ' The rest of the line becomes the warning for the next '@' line. Such a line is
                ' also short, so the check above has already cleared the previous warning.
                If UpdatesFileLines(x).Trim.StartsWith("''") Then
                    cInvalidWarning = UpdatesFileLines(x).Trim.Substring(2)
                Else

                    ' this is a plug-in update line
                    Dim product As Integer
                    Try
                        ' Val also reads hex such as "&hFF". A value Convert.ToInt32 cannot take
                        ' throws, leaving product at 0, which is valid for no edition, so the line
                        ' is dropped.
                        product = Convert.ToInt32(Val(itemparts(4).Trim))
                    Catch
                    End Try
                    ULine.ProductMask = product
                    Dim validproduct As Boolean = ValidForProduct(product)

                    If Not validproduct Then
                        Continue For
                    End If

                    ULine.IsDownloadPending = IsDownloadPending(itemparts(0).Trim)

                    ' The color flag is stored before BuildUpdaterPage_Render_Control_Line flips
                    ' it through ByRef, so consecutive kept lines alternate.
                    ULine.rcol = Rcol

                    ULine.RestOfLine = BuildUpdaterPage_Render_Control_Line(itemparts, Rcol)
                    ULine.Key = key
                    ULine.STDHeader = curSTDHead
                    ULine.STDHeaderID = curSTDHeadID
                    ULine.SubCatHeader = curSUBCATHead
                    ULine.SubCatHeaderID = curSubCatHeadID
                    ULine.Index = x
                    ULine.LineSource = itemparts
                    ULine.filename = itemparts(1).Trim
                    ULine.version = itemparts(3).Trim

                    colUpdaterLines.Add(key, ULine)
                End If
            End If
        Next
        Return
    End Sub

    ''' <summary>
    ''' Renders the checkbox and icon cells of a row. A line pending install shows text instead of a
    ''' checkbox. Otherwise the checkbox "Install_&lt;key&gt;" posts to postBackProc and is
    ''' pre-checked when a download is pending. The icon comes from column 13 only when it starts
    ''' with "http:"; otherwise a blank icon is used. Errors are logged, and the cells built so far
    ''' are returned.
    ''' </summary>
    Public Shared Function BuildUpdaterPage_Render_Control_Line_Checkbox(Item_Key As String, ByRef item_parts() As String, ByRef rcol As Boolean) As String
        Dim sbc As New StringBuilder
        Dim cResult As String = ""
        If String.IsNullOrEmpty(Item_Key) Then Return "Invalid Item Key Provided to the render procedure."

        ' Add a checkbox for selection of these lines:
        Dim cdisabled As Boolean

        Try
            sbc.Append(HTML_StartCell("tablecell", , HTML_Align.Center, , , "style='border-style:solid;'") & vbCrLf)

            If cdisabled Then
                sbc.Append(AddNBSP(2) & vbCrLf)
            ElseIf IsPendingInstall(item_parts(0).Trim) Then
                sbc.Append("Pending Install" & vbCrLf)
            Else

                Dim ckbox3 As New clsJQuery.jqCheckBox("Install_" & Item_Key, "", "interfaces", True, False)
                If IsDownloadPending(item_parts(0).Trim) Then
                    ckbox3.checked = True
                Else
                End If
                sbc.Append(ckbox3.Build())

            End If

            sbc.Append("</td>" & vbCrLf)

            ' finished rendering the checkbox cell portion.

            ' render cell for icon:

            Dim src As String = ""
            sbc.Append(HTML_StartCell("tablecell", , HTML_Align.Center, , , "style='border-style:solid;'") & vbCrLf)
            If UBound(item_parts) < 13 Then
                src = "http://updater.vendor.example/Updates3/icons/blank.gif"
            ElseIf item_parts(13).Trim.Length > 0 Then
                If item_parts(13).Trim.ToLower.StartsWith("http:") Then
                    src = item_parts(13).Trim
                Else
                    src = "http://updater.vendor.example/Updates3/icons/blank.gif"
                End If
            Else
                src = "http://updater.vendor.example/Updates3/icons/blank.gif"
            End If
            If Not StringIsNullOrEmpty(src) Then

                sbc.Append("<img src='" & src & "'  style='border-width:0px;height:32px;width:32px;' />")
            Else
                sbc.Append("&nbsp;" & vbCrLf)
            End If
            sbc.Append("</td>" & vbCrLf)
        Catch ex As Exception
            WriteMon("Error", "Render_Control_Line at " & Erl().ToString & " Ex=" & ex.Message)
        End Try
        Return sbc.ToString
    End Function


    ''' <summary>
    ''' Renders the name cell from column 0, plus a Release Info link to column 14 when the line has
    ''' at least fifteen fields.
    ''' </summary>
    Public Shared Function BuildUpdaterPage_Render_Name(ByRef item_parts() As String, ByRef rcol As Boolean) As String
        Dim res As String = ""
        Dim sbc As New StringBuilder

        Dim release_info_link As String = ""
        Try
            release_info_link = ""

            If Not UBound(item_parts) < 16 Then
                release_info_link = item_parts(16).Trim
                If Not release_info_link.ToLower.StartsWith("http:") Then release_info_link = ""
            Else
                release_info_link = ""
            End If
        Catch ex As Exception
            release_info_link = ""
        End Try

        sbc.Append(HTML_StartCell("tablecell", , HTML_Align.Center, , , "style='border-style:solid;'") & vbCrLf)

        sbc.Append("<style=" & Chr(34) & "font-family:Verdana;font-size:10pt;" & Chr(34) & ">")

        ' the product's name
        sbc.Append(item_parts(0).Trim)

        sbc.Append("<br>" & vbCrLf & vbCrLf)
        Dim enabled As Boolean = False
        If Not UBound(item_parts) < 14 Then
            ' Support / Release notes URL is column 14
            sbc.Append("<a href='" & item_parts(14) & "' rel='#overlay' target='_blank' >Release Info")
            sbc.Append("</a>")
        End If

        sbc.Append("</td>" & vbCrLf)

        Return sbc.ToString
    End Function

    ''' <summary>
    ''' Renders the type, installed, available, cost and provider cells from the split fields, and
    ''' flips rcol for the next line. Column 3 is the listed version, 9 the type code, 10 the price
    ''' text, 11 the provider, 5 the credit count and 15 the SKU. Missing columns give empty or
    ''' Unknown text. An exception is logged and returns the cells already built.
    ''' </summary>
    Private Shared Function BuildUpdaterPage_Render_Control_Line(ByRef item_parts() As String, ByRef rcol As Boolean) As String
        Dim sbc As New StringBuilder
        Dim sCost As String = ""
        Dim part_id As String = ""
        Dim release_info_link As String = ""

        Dim sinstalled As String = ""
        Dim avail As String = ""
        Dim IType As String = ""
        Dim but As String = ""
        Dim enabled As Boolean

        Try
            sCost = ""

            If Not UBound(item_parts) < 15 Then
                sCost = item_parts(15).Trim
            Else
                sCost = ""
            End If
        Catch ex As Exception
            sCost = ""
        End Try

        Try
            part_id = ""

            If Not UBound(item_parts) < 16 Then
                part_id = item_parts(16).Trim
                If Not part_id.ToLower.StartsWith("http:") Then part_id = ""
            Else
                part_id = ""
            End If
        Catch ex As Exception
            part_id = ""
        End Try

        Try
            sinstalled = item_parts(3)
            If StringIsNullOrEmpty(sinstalled) Then sinstalled = ""

            ' version of the local copy
            IType = item_parts(9).Trim
            ' avail holds the local version. Type codes 5 and 3 read a script version by product
            ' name, and all others read the file version of column 1 under the program directory.
            ' sinstalled holds column 3. The cells below print avail under Installed and
            ' sinstalled under Available.
            If IType = "5" Or IType = "3" Then
                avail = GetScriptsVersion(FixPath(Scheduler.Global_Vars2.gExePath), item_parts(0).Trim)
            Else
                avail = GetFileVersion(FixPath(Scheduler.Global_Vars2.gExePath & "\" & item_parts(1).Trim))
            End If
            If StringIsNullOrEmpty(avail) Then avail = ""

            ' TYPE ======================================================================================
            Select Case item_parts(9).Trim
                Case clsUpdaterLine.UpdateItemType.updIT_EXE
                    IType = "EXE"

                Case clsUpdaterLine.UpdateItemType.updIT_Install
                    IType = "Installer"

                Case clsUpdaterLine.UpdateItemType.updIT_Script
                    IType = "Script"
                Case clsUpdaterLine.UpdateItemType.updIT_PlugIn
                    IType = "Plug-in"
                Case clsUpdaterLine.UpdateItemType.updIT_Other
                    IType = "Other"
                Case Else
                    ' anything further is not understood and will not cause any harm.
                    IType = "Unknown"
                    enabled = True
            End Select
            ' Flipped through ByRef so the caller's next line gets the other color.
            rcol = Not rcol

            sbc.Append(HTML_StartCell("tablecell", , HTML_Align.Center, , , "style='border-style:solid;'") & vbCrLf)
            sbc.Append(IType & vbCrLf)
            sbc.Append("</td>" & vbCrLf)

            ' installed version
            sbc.Append(HTML_StartCell("tablecell", , HTML_Align.Center, , , "style='border-style:solid;'") & vbCrLf)
            If Not String.IsNullOrEmpty(avail) Then
                sbc.Append(avail & vbCrLf)
            End If
            sbc.Append("</td>" & vbCrLf)

            ' available version
            sbc.Append(HTML_StartCell("tablecell", , HTML_Align.Center, , , "style='border-style:solid;'") & vbCrLf)
            If Not String.IsNullOrEmpty(sinstalled) Then
                sbc.Append(sinstalled & vbCrLf)
            End If
            sbc.Append("</td>" & vbCrLf)

            ' cost
            sbc.Append(HTML_StartCell("tablecell", , HTML_Align.Center, , , "style='border-style:solid;'") & vbCrLf)

            Dim part_is_free_for_this_product As Boolean = False

            ' Standard and hometroller editions print the listed price. Other editions print it
            ' only when column 5 is above 1 and otherwise show Included: "1" or "0" gives
            ' Included, and "3" gives the price.
            If UBound(item_parts) < 10 Then
                sbc.Append("Unknown" & vbCrLf)
            Else

                If UpdaterUtils.Edition.Trim.ToLower = "standard" Or UpdaterUtils.Edition.Trim.ToLower = "hometroller" Then
                    ' standard or hometroller gets the price listed on the control file.
                    sbc.Append(item_parts(10).Trim & vbCrLf)
                Else
                    ' for pro software, if the price is higher than 1, show the price on the control file, if it is 1 credit, show included.

                    If Val(item_parts(5).Trim) > 1 Then
                        sbc.Append(item_parts(10).Trim & vbCrLf)
                    Else
                        sbc.Append("Included" & vbCrLf)
                        part_is_free_for_this_product = True
                    End If
                End If

            End If

            ' A buy link is added only for lines that are not included, have an SKU longer than
            ' two characters and have a known cart template; "<SKU>" in the template is replaced
            ' by the SKU.
            If Not part_is_free_for_this_product And sCost.Length > 2 And Cart_URL <> "" Then
                ' we have an SKU and a cart URL, add this product to the cart based on sku
                sbc.Append("<br>" & vbCrLf & vbCrLf)
                sbc.Append(UpdaterUtils.Updater_Hyperlink(Cart_URL.Replace("<SKU>", sCost), , "/images/HomeSeer/ui/buy-now-70x13.png", 70, 13, 0) & vbCrLf)
            End If

            sbc.Append("</td>" & vbCrLf)

            ' provider
            sbc.Append(HTML_StartCell("tablecell", , HTML_Align.Center, , , "style='border-style:solid;'") & vbCrLf)
            ' The provider needs at least twelve fields; shorter lines show Unknown.
            If Not UBound(item_parts) < 11 Then
                sbc.Append(item_parts(11).Trim & vbCrLf)
            Else
                sbc.Append("Unknown" & vbCrLf)
            End If
            sbc.Append("</td>" & vbCrLf)

        Catch ex As Exception
            WriteMon("Error", "Render_Control_Line at " & Erl().ToString & " Ex=" & ex.Message)
        End Try

        Return sbc.ToString
    End Function

End Class
End Namespace
