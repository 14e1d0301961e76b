' Builds the HTML for the device configuration page, either creating and registering a new device
' when the reference is zero or fetching an existing one from the shared device list. Guests and
' normal users get only a refusal message. Unless only plugin tabs are requested, three built-in
' tabs are added. Then each loaded plugin is asked for device HTML, and each nonempty answer
' becomes a tab that BuildPluginDeviceTab wraps in a form posting back the device ref, plugin and
' instance. The tab set is rendered inside one full-width table cell.
Imports System.Text
Imports HomeSeerAPI
Imports Scheduler
Imports Scheduler.PageBuilderAndMenu


Namespace SyvoNia
Partial Public Class DeviceUtilityPageBuilder


    Inherits clsPageBuilder


    ''' <summary>
    ''' Returns a html string representing the Device Configuration pages
    ''' </summary>
    Friend Function DeviceProperties(ByVal devref As Integer, ByVal user As String, ByVal userRights As Integer,
                                     ByVal tabToDisplay As String, ByVal justplugins As Boolean, ByVal newdevice As Boolean, ByVal plugname As String) As String

        Dim stb As New StringBuilder
        Dim dv As Classes.DeviceClass = Nothing
        Dim blank As Boolean

        If user = "" Then user = "Unknown"
        ' Spaces become underscores so the requested default tab can match DIV ids built the same
        ' way, as plugin tab ids are below.
        tabToDisplay = tabToDisplay.Replace(" ", "_")
        Select Case devref
            Case 0
                'new device
                If CheckUserAccess(USER_RIGHTS_GUEST) Or CheckUserAccess(USER_RIGHTS_NORMAL) Then
                    stb.Append(PageTitle("", "Add Device", user, "", "", False, False, False, False, False, "logotable", Me))
                    stb.Append(AddMenuBar)
                    stb.Append("<b>You do not have access to this page</b>")
                    Return stb.ToString
                End If
                ' Marks the page as a new device; the flag is passed on to DeviceConfig and to
                ' each plugin.
                blank = True
                dv = New Classes.DeviceClass
                ' The reference also forms the list key, e.g. ref 1234 is stored under "K1234".
                dv.HSRef = GenDevRef()
                dv.HSDevice_Type_String = ""
                dv.HSLocation2 = "Unknown"
                dv.HSLocation = "Unknown"

                ' Pairs are cleared first so only the defaults applied next remain on the new
                ' device.
                dv.VSPairs.ClearAll()
                dv.VGPairs.ClearAll()

                Device_Code.Default_VSVG_Pairs(dv)

                dv.HSName = "New Device"
                dv.MISC_Set(Nothing, Enums.dvMISC.SHOW_VALUES)
                ' The shared device list is locked while the new entry is added.
                SyncLock DeviceListSync.SyncRoot
                    DeviceListSync.Add("K" & dv.HSRef.ToString, dv)
                End SyncLock

                gTimeLastDeviceAdded = Date.Now
                ' The new device is saved at once, so it persists even if the page is left without
                ' further edits.
                SaveDevice(dv)

                Dim sb As New StringBuilder
                ' After the window loads, the script fires a click on the element with id
                ' devname_ID598385.
                sb.Append("<script type='text/javascript' language='javascript'>" & vbCrLf)
                sb.Append("$(window).load(function(){ " & vbCrLf)
                sb.Append(" $('#devname_ID598385').click();" & vbCrLf)
                sb.Append("});" & vbCrLf)
                sb.Append("</script>" & vbCrLf)
                AddScript(sb.ToString)

            Case Else
                Try
                    ' Any exception from the lookup or copy is caught and turned into a
                    ' device-not-found page.
                    dv = DeviceListSync.Item("K" & devref.ToString)
                    Dim dvcopy As New Classes.DeviceClass
                    CopyDeviceClass(dvcopy, dv)
                Catch ex As Exception
                    stb.Append(PageTitle("", "Error", user, "", "", False, False, False, False, False, "logotable", Me))
                    stb.Append("<p>")
                    stb.Append("<b>" & RM.GS("Device_not_found") & "</b><br><br>")
                    stb.Append("</p>")
                    Return stb.ToString
                End Try
        End Select

        If blank = True Then
            stb.Append(PageTitle("", "Add Device", user, "", "", False, False, False, False, False, "logotable", Me))
        Else
            ' Missing names and locations become empty strings before DeviceName builds the page
            ' title.
            If dv.HSLocation Is Nothing Then dv.HSLocation = ""
            If dv.HSLocation2 Is Nothing Then dv.HSLocation2 = ""
            If dv.HSName Is Nothing Then dv.HSName = ""
            stb.Append(PageTitle("", "Modify " & DeviceName(dv, False, False, False), user, "", "", False, False, False, False, False, "logotable", Me))
        End If

        stb.Append(AddMenuBar)

        ' Placed after the title and menu bar so a refused user still sees the navigation.
        If CheckUserAccess(USER_RIGHTS_GUEST) Or CheckUserAccess(USER_RIGHTS_NORMAL) Then
            stb.Append("<b>You do not have access to this page</b>")
            Return stb.ToString
        End If

        RefreshIntervalMilliSeconds = 2000
        TimerStartsDisabled = True


        stb.Append(HTML_StartTable(0, 0, -1, "", "full_width_table", Classes.HTML_TableAlign.NotSet, -1, -1))
        stb.Append(HTML_StartRow("", "", Classes.HTML_Align.NotSet, "", Classes.HTML_VertAlign.NotSet))
        stb.Append(HTML_StartCell("", 1, Classes.HTML_Align.NotSet, False, 0, "", Classes.HTML_VertAlign.NotSet, 0, ""))

        'devices tabs
        Dim out As New clsJQuery.jqTabs("devtabs", PAGE_NAME)
        ' In plugins-only mode the built-in tabs are skipped and no default tab is set.
        If justplugins = False Then
            out.defaultTab = tabToDisplay
            Dim tb As clsJQuery.Tab

            tb = New clsJQuery.Tab
            tb.tabTitle = "Configuration"
            tb.tabDIVID = "Configuration"
            tb.tabContent = DeviceConfig(dv, blank, user)
            out.tabs.Add(tb)

            tb = New clsJQuery.Tab
            tb.tabTitle = "Advanced"
            tb.tabDIVID = "Device_InformationID"
            tb.tabContent = DeviceInfo(dv)
            out.tabs.Add(tb)

            tb = New clsJQuery.Tab
            tb.tabTitle = "Status Graphics"
            tb.tabDIVID = "StatusGraphicsID"
            tb.tabContent = StatusGraphicsContent(dv)
            out.tabs.Add(tb)
        End If

        Dim content As String = ""
        ' Forces plugins to treat the device as new even when an existing reference was given.
        If newdevice = True Then blank = True
        If IOobjs IsNot Nothing Then 'incase a plugin shuts down while this method is executing
            Dim i As Integer = 0
            ' Count is re-read on each pass and null entries are skipped rather than dereferenced.
            While i < IOobjs.Count
                Dim io As AbstractPluginHolder = IOobjs.Values(i)

                If io Is Nothing Then
                    i += 1
                    Continue While
                End If
                If justplugins = True Then
                    ' In plugins-only mode only the plugin whose Name equals plugname is asked for
                    ' content.
                    If io.Name <> plugname Then
                        i += 1
                        Continue While
                    End If
                End If

                content = gHSPI.GetPlugConfigDevice(io.PluginName, io.InstanceName, dv, user, userRights, blank)

                ' An empty string means the plugin has nothing for this device, so it gets no tab.
                If content <> "" Then
                    stb.Append(AddAjaxHandlerPost("action=pluginpost&ref=" & dv.HSRef.ToString & "&plugin=" & io.PluginName & "&instance=" & io.InstanceName, PAGE_NAME))

                    Dim tb As New clsJQuery.Tab
                    tb.tabTitle = io.PluginName
                    ' E.g. plugin "Z Wave" with instance "A" gives title "Z Wave-A" and DIV id
                    ' "Z_WaveA"; with no instance both are just the plugin name, spaces replaced
                    ' in the id.
                    If io.InstanceName <> "" Then tb.tabTitle &= "-" & io.InstanceName

                    tb.tabDIVID = io.PluginName.Replace(" ", "_")
                    If io.InstanceName <> "" Then tb.tabDIVID &= io.InstanceName.Replace(" ", "_")

                    tb.tabContent = BuildPluginDeviceTab(content, dv.HSRef, io.PluginName, io.InstanceName)
                    out.tabs.Add(tb)
                End If

                i += 1
            End While
        End If

        ' The closing tags match the table, row and cell opened before the tabs.
        stb.Append(out.Build)
        stb.Append("</td>")
        stb.Append("</tr>" & vbCrLf)
        stb.Append("</table>" & vbCrLf)

        Return stb.ToString

    End Function


    Private Function BuildPluginDeviceTab(tabhtml As String, ref As Integer, pluginName As String, pluginInstance As String) As String

        ' A null plugin name yields an error string instead of a form; a null instance is treated
        ' as empty.
        If pluginName Is Nothing Then Return "Error, plugin Name is nothing"
        If pluginInstance Is Nothing Then pluginInstance = ""
        If tabhtml Is Nothing Then tabhtml = "Error on " & pluginName

        Dim stb As New Text.StringBuilder
        ' For "Z Wave" with instance "A" the form id is "Form_Z_Wave_A" and its name "Z_Wave_A";
        ' an empty instance leaves a trailing underscore, e.g. "Z_Wave_".
        stb.Append(clsPageBuilder.FormStart("Form_" & pluginName.Replace(" ", "_") & "_" & pluginInstance.Replace(" ", "_"), pluginName.Replace(" ", "_") & "_" & pluginInstance.Replace(" ", "_"), "Post", ""))
        ' These hidden fields carry the same ref, plugin, instance and action values as the AJAX
        ' handler query added by DeviceProperties.
        stb.Append("<input name='ref' value='" & ref.ToString & "' type='hidden'>")
        stb.Append("<input name='plugin' value='" & pluginName & "' type='hidden'>")
        stb.Append("<input name='instance' value='" & pluginInstance & "' type='hidden'>")
        stb.Append("<input name='action' value='pluginpost' type='hidden'>")

        stb.Append(tabhtml)
        stb.Append("</form>" & vbCrLf)
        Return stb.ToString

    End Function

End Class
End Namespace
