' Renders dashboard HTML fragments for partial page updates. Each Update method reads a template
' file from disk, passes it through gWebServer.TemplateFile with a query string, and adds the
' output to the shared divToUpdate collection under an element-id key. Widgets are located by Id
' and render their own CardFile. GetAllFilesInDirectory builds list items for image files and
' subfolders below the html folder.
Imports Scheduler

Namespace SyvoNia
Partial Public Class Web_UI_BootstrapDefault
    Inherits Scheduler.PageBuilderAndMenu.clsPageBuilder

    Private Sub UpdateDashboardMain(ByRef state As StateObject, ByVal querystring As String)
        Dim html_events As String = ""

        Try
            ' The query string is passed through unchanged. If the read or templating fails, the
            ' error is logged and no "dashboard-main-html" entry is added.
            html_events = gWebServer.TemplateFile(state, System.IO.File.ReadAllText(FixPath(gExePath & "\html\includes\dashboard_main.html")), querystring, "")

            divToUpdate.Add("dashboard-main-html", html_events)
        Catch ex As Exception
            WriteMon("Error", "Error loading dashboard page: " & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Adds two entries per widget, "card_update_&lt;Id&gt;" and "edit_controls_&lt;Id&gt;". Both
    ''' use a query string built from the device ref and the widget Id.
    ''' </summary>
    Private Sub UpdateStatusDivsDashboard(state As StateObject, childcontrolref As Integer, w As HomeSeerMobile.Model.Dashboards.Widgets.Widget)
        Dim html_feature As String, device_ref As Integer
        Try
            html_feature = ""
            Dim dialogid As String = ""
            ' Only device and thermostat widgets set device_ref. Other types keep 0, so a camera
            ' widget with Id 7 gets "ref=0&widget_id=7&dialogid=edit_camera_card".
            Select Case w.Type
                Case HomeSeerMobile.Model.Dashboards.Widgets.EWidgetType.DeviceWidget
                    Dim dw As HomeSeerMobile.Model.Dashboards.Widgets.DeviceWidget = w
                    device_ref = dw.DeviceRef
                    dialogid = "edit_device_card"
                Case HomeSeerMobile.Model.Dashboards.Widgets.EWidgetType.ThermostatWidget
                    Dim tw As HomeSeerMobile.Model.Dashboards.Widgets.ThermostatWidget = w
                    device_ref = tw.DeviceRef
                    dialogid = "edit_thermostat_card"
                Case HomeSeerMobile.Model.Dashboards.Widgets.EWidgetType.MediaWidget
                    dialogid = "edit_media_card"
                Case HomeSeerMobile.Model.Dashboards.Widgets.EWidgetType.CameraWidget
                    dialogid = "edit_camera_card"
                Case HomeSeerMobile.Model.Dashboards.Widgets.EWidgetType.CustomWidget
                    dialogid = "edit_custom_card"
            End Select

            ' The card template comes from the widget's own CardFile under html\Dashboards\Cards.
            html_feature = gWebServer.TemplateFile(state, System.IO.File.ReadAllText(FixPath(gExePath & "\html\Dashboards\Cards\" & w.CardFile)), "ref=" & device_ref.ToString & "&widget_id=" & w.Id, "")
            divToUpdate.Add("card_update_" & w.Id, html_feature)

            html_feature = gWebServer.TemplateFile(state, System.IO.File.ReadAllText(FixPath(gExePath & "\html\includes\dashboard_card_edit_controls.html")), "ref=" & device_ref.ToString & "&widget_id=" & w.Id & "&dialogid=" & dialogid, "")
            divToUpdate.Add("edit_controls_" & w.Id, html_feature)

        Catch ex As Exception

        End Try

    End Sub

    ''' <summary>
    ''' An existing list can be passed in to append to; otherwise a new one is created. Subfolders
    ''' are added as collapsed entries whose rel holds their path, and their contents are not read
    ''' here.
    ''' </summary>
    Private Function GetAllFilesInDirectory(ByVal targetDirectory As String, Optional list As List(Of String) = Nothing) As List(Of String)

        If list Is Nothing Then list = New List(Of String)

        ' A separator is appended to both paths before the prefix test. This stops a sibling
        ' folder such as "html_old\" from passing as if it were under "html\".
        Dim baseDir As String = System.IO.Path.GetFullPath(FixPath("html")).TrimEnd(System.IO.Path.DirectorySeparatorChar, System.IO.Path.AltDirectorySeparatorChar) & System.IO.Path.DirectorySeparatorChar
        Dim targetFull As String = System.IO.Path.GetFullPath(FixPath("html/" & targetDirectory)).TrimEnd(System.IO.Path.DirectorySeparatorChar, System.IO.Path.AltDirectorySeparatorChar) & System.IO.Path.DirectorySeparatorChar
        ' A target that resolves outside the html folder returns the list as it was given.
        If Not targetFull.StartsWith(baseDir, StringComparison.OrdinalIgnoreCase) Then Return list

        ' Get the files in the of the target directory 
        Dim fileEntries As String() = System.IO.Directory.GetFiles(FixPath("html/" & targetDirectory))
        ' The loop variable is the shared functions.filename, so after the loop it keeps the last
        ' file's path.
        For Each functions.filename In fileEntries
            Dim ext As String = System.IO.Path.GetExtension(functions.filename)
            ' ToLower makes ".PNG" match. Files with other extensions are skipped.
            Select Case ext.ToLower()
                Case ".jpg", ".png", ".gif", ".bmp" '' etc
                    ' Every occurrence of "html" is removed from the path. The rel, img src and
                    ' displayed name then use what remains.
                    functions.filename = functions.filename.Replace("html", "")
                    list.Add("<li class='file ext_txt list-group-item'><a href='#' rel='" & functions.filename & "'><img src=" & functions.filename & " width='32' height='32'>&nbsp;&nbsp;" & System.IO.Path.GetFileName(functions.filename) & "</a></li>")
                Case Else
            End Select
        Next

        ' Recurse into subdirectories of this directory.
        Dim subdirectoryEntries As String() = System.IO.Directory.GetDirectories(FixPath("html/" & targetDirectory))
        For Each subdirectory As String In subdirectoryEntries
            subdirectory = subdirectory.Replace("html", "")
            list.Add("<li class='directory collapsed list-group-item'><a href='#?action=filelisting' rel='" & subdirectory & "'>" & System.IO.Path.GetFileName(subdirectory) & "</a></li>")
        Next subdirectory

        Return list

    End Function

    Private Sub UpdateCustomCardHTML(widget_id As String, force_layout As Boolean, querystring As String)
        Try
            ' Uses functions.user and functions.state rather than parameters.
            Dim userdashboards = gDashboardManager.GetUserDashboards(GetUserID(functions.user))
            Dim w As HomeSeerMobile.Model.Dashboards.Widgets.Widget = userdashboards.WidgetById(widget_id)
            Dim html_feature As String = ""
            Dim querystr As String = "widget_id=" & w.Id
            ' A non-empty querystring replaces the default "widget_id=<Id>" entirely and is not
            ' appended to it.
            If querystring <> "" Then querystr = querystring
            html_feature = gWebServer.TemplateFile(functions.state, System.IO.File.ReadAllText(FixPath(gExePath & "\html\Dashboards\Cards\" & w.CardFile)), querystr, "")

            ' If the widget lookup or rendering throws, the exception is caught and no entry is
            ' added.
            divToUpdate.Add("card_update_" & w.Id, html_feature)

            If force_layout Then
            End If
        Catch ex As Exception

        End Try


    End Sub

End Class
End Namespace
