Imports System.Text
Imports System.Web
Imports HomeSeerAPI
Imports Scheduler
Imports Scheduler.Classes
Imports Scheduler.PageBuilderAndMenu

Namespace SyvoNia
    Partial Public Class DeviceUtilityPageBuilder
        Inherits clsPageBuilder

        ''' <summary>
        ''' The device page: the device list, or the device editor for ref=N&amp;edit=1 (edit=1 alone adds a device).
        ''' The list's own links are read here: getmaincontent=yes (the list rows), hidemarked=yes/no and
        ''' polldevices=yes (polls the plug-in devices of the list, reported by the action=polling posts).
        ''' </summary>
        Public Overrides Function GetPage(ByRef state As StateObject, ByVal queryString As String) As String
            ' Nothing is ever appended to stb, so when any step below throws, the error is only
            ' logged and the page comes back as an empty string.
            Dim stb As New StringBuilder
            Dim parts As Specialized.NameValueCollection = Nothing
            Dim ref As Integer = 0

            Try
                ' For an empty query, parts stays Nothing, every check below is skipped, and the
                ' plain device list is built with parts still Nothing.
                If Not String.IsNullOrEmpty(queryString) Then parts = HttpUtility.ParseQueryString(queryString)

                ' This request returns only the list rows, before reset or any header is added.
                ' The shared VD_temp is created and registered with gSelectors once, then reused
                ' by later calls.
                If parts IsNot Nothing AndAlso parts("getmaincontent") = "yes" Then
                    If VD_temp Is Nothing Then
                        VD_temp = New clsSelector.clsViewSortStateData
                        gSelectors.SDAdd(VD_temp)
                    End If
                    Return GetStatusPage_MainContent(state.UserName, VD_temp)
                End If

                ' The builder is reset here, so each full page starts from nothing. The
                ' getmaincontent request above has already returned raw content and skips this.
                Me.reset()
                Me.UsesJqAll = True

                If parts IsNot Nothing Then
                    ' Only the exact values "yes" and "no" change the setting. Any other value
                    ' leaves gHideDevices and the saved setting as they are.
                    If parts("hidemarked") = "yes" Or parts("hidemarked") = "no" Then
                        gHideDevices = (parts("hidemarked") = "yes")
                        SaveConfigSetting("HomeSeer", "Settings", "gHideDevices", gHideDevices.ToString, False, "")
                    End If

                    If parts("edit") = "1" Then
                        ' Val reads the leading number, so ref=12x gives 12. A missing or
                        ' non-numeric ref stays 0, and because ref = 0 is passed as newdevice,
                        ' DeviceProperties then adds a new device.
                        If parts("ref") IsNot Nothing Then ref = CInt(Val(parts("ref")))
                        Dim tab As String = If(parts("tab"), "")
                        Me.AddHeader("")
                        Me.AddBody(DeviceProperties(ref, state.UserName, state.UserRights, tab, False, ref = 0, ""))
                        Return Me.BuildPage()
                    End If

                    ' The edit request returns first, so a query with both edit=1 and
                    ' polldevices=yes opens the editor.
                    If parts("polldevices") = "yes" Then
                        Return Me.PollDevicesPage(state)
                    End If
                End If

                Me.AddHeader("")
                Me.AddBody(GetStatusPage(state, parts))
                Return Me.BuildPage()
            Catch ex As Exception
                WriteMon("Error", "Building the device page: " & ex.Message)
            End Try
            Return stb.ToString
        End Function

        ''' <summary>
        ''' Queues the plug-in devices the user's list shows for polling and returns the page that reports them;
        ''' its timer posts action=polling until the queue is empty.
        ''' </summary>
        Private Function PollDevicesPage(ByRef state As StateObject) As String
            Dim stb As New StringBuilder
            ' The old queue is cleared and the whole new set is queued inside one SyncLock on the
            ' collection.
            Dim DevEn As clsDeviceEnumeration = DV_Request(DeviceList_Request.GetAll, state.UserName)
            SyncLock pollDeviceCollection.SyncRoot
                pollDeviceCollection.Clear()
                While DevEn IsNot Nothing AndAlso Not DevEn.Finished
                    Dim dc As DeviceClass = DevEn.GetNext
                    If dc Is Nothing Then Continue While
                    ' Devices with no HSInterface are skipped, as are devices the user's selectors
                    ' hide. Only the plug-in devices the list would show get queued.
                    If StringIsNullOrEmpty(dc.HSInterface) Then Continue While
                    If Not gSelectors.MatchesSelectors(dc, state.UserName) Then Continue While
                    pollDeviceCollection.Enqueue(dc)
                End While
            End SyncLock

            Me.AddHeader("")
            stb.Append(Me.AddTitleBar(gWebPageTitle, state.UserName))
            stb.Append(AddLink("/deviceutility", "Back to the device list", Nothing, 0, 0, "PollBack"))
            stb.Append(clsPageBuilder.DivStart("pollcontent", ""))
            ' The text shows the number queued: three devices give "3 " followed by the resource
            ' string.
            stb.Append(pollDeviceCollection.Count.ToString & " " & RM.GS("Polling"))
            stb.Append(DivEnd)
            ' The 500 ms refresh and the action=polling handler are added only when something was
            ' queued. An empty queue gives a page that never posts.
            If pollDeviceCollection.Count > 0 Then
                RefreshIntervalMilliSeconds = 500
                stb.Append(AddAjaxHandlerPost("action=polling", PAGE_NAME))
            End If
            Me.AddBody(stb.ToString)
            Return Me.BuildPage()
        End Function

        ''' <summary>
        ''' The list's filters: location, second location and device type multi-selects (posted as
        ''' set_location_N.close, set_location2_N.close, type_filter_N.close with N the view key) and the reset button.
        ''' </summary>
        Private Function GetStatusPage_Selectors(ByVal UserName As String, ByVal ViewKey As Integer, ByVal which As clsSelector.D_or_E, ByVal PageName As String) As String
            Dim stb As New StringBuilder
            ' The keys compare without case, so "Kitchen" and "kitchen" collapse into one entry,
            ' and the spelling stored first is kept. Null locations and types are stored as "".
            Dim locs As New SortedList(Of String, String)(StringComparer.OrdinalIgnoreCase)
            Dim locs2 As New SortedList(Of String, String)(StringComparer.OrdinalIgnoreCase)
            Dim types As New SortedList(Of String, String)(StringComparer.OrdinalIgnoreCase)
            SyncLock DeviceListSync.SyncRoot
                For Each dc As DeviceClass In DeviceListSync.Values
                    If dc Is Nothing Then Continue For
                    locs(If(dc.HSLocation, "")) = ""
                    locs2(If(dc.HSLocation2, "")) = ""
                    types(If(dc.HSDevice_Type_String, "")) = ""
                Next
            End SyncLock

            stb.Append(HTML_StartTable(0, 0, 100, "", "full_width_table"))
            stb.Append(HTML_StartRow())
            stb.Append(HTML_StartCell("tablecolumn", 1, HTML_Align.right))
            ' The first location comes first unless bLocationFirst is off and the second location
            ' is in use. The second selector appears only when bUseLocation2 is set.
            If bLocationFirst Or Not bUseLocation2 Then
                stb.Append(SelectorList("set_location_" & ViewKey.ToString, gLocLabel, locs.Keys, UserName, which, clsSelector.eSelector.Location, PageName))
                If bUseLocation2 Then stb.Append(SelectorList("set_location2_" & ViewKey.ToString, gLocLabel2, locs2.Keys, UserName, which, clsSelector.eSelector.Location2, PageName))
            Else
                stb.Append(SelectorList("set_location2_" & ViewKey.ToString, gLocLabel2, locs2.Keys, UserName, which, clsSelector.eSelector.Location2, PageName))
                stb.Append(SelectorList("set_location_" & ViewKey.ToString, gLocLabel, locs.Keys, UserName, which, clsSelector.eSelector.Location, PageName))
            End If
            stb.Append(SelectorList("type_filter_" & ViewKey.ToString, "Device Type", types.Keys, UserName, which, clsSelector.eSelector.DeviceType, PageName))
            Dim jqReset As New clsJQuery.jqButton("filter_reset", "Show All", PageName, True)
            stb.Append(jqReset.Build)
            stb.Append("</td></tr></table>" & vbCrLf)
            Return stb.ToString
        End Function

        Private Function SelectorList(ByVal name As String, ByVal label As String, ByVal items As IList(Of String), ByVal UserName As String, ByVal which As clsSelector.D_or_E, ByVal sel As clsSelector.eSelector, ByVal PageName As String) As String
            Dim ms As New clsJQuery.jqMultiSelect(name, PageName, True)
            ms.label = label
            ms.width = 200
            Dim sd As clsSelector.clsSelectorData = gSelectors.GetSelector(UserName, which)
            ' "All" starts checked when the user has no selector data, or when that data matches
            ' "All".
            ms.AddItem("All", "All", sd Is Nothing OrElse sd.Matches(sel, "All"))
            For Each s As String In items
                ' The empty value is shown as "(none)" but still posts "" as its value. That keeps
                ' it consistent with the "" stored for devices with no location or type.
                ms.AddItem(If(s = "", "(none)", s), s, gSelectors.MatchesSelector(UserName, which, sel, s, "", CType(-1, DeviceTypeInfo_m.DeviceTypeInfo.eDeviceAPI)))
            Next
            Return ms.Build
        End Function

        ''' <summary>
        ''' The device editor's location drop list (posted as location), with the locations in use and the device's own.
        ''' </summary>
        Friend Function locationDropListDiv(ByVal dv As DeviceClass, ByVal user As String) As String
            ' A Nothing device, as on a blank form, gives an empty current location, so only the
            ' locations in use are listed.
            Return LocationDropList("location", If(dv Is Nothing, "", dv.HSLocation), False)
        End Function

        Friend Function location2DropListDiv(ByVal dv As DeviceClass, ByVal user As String) As String
            Return LocationDropList("location2", If(dv Is Nothing, "", dv.HSLocation2), True)
        End Function

        Private Function LocationDropList(ByVal name As String, ByVal current As String, ByVal second As Boolean) As String
            Dim locs As New SortedList(Of String, String)(StringComparer.OrdinalIgnoreCase)
            If current Is Nothing Then current = ""
            ' The current value is added before the scan, so it is listed even when no device in
            ' DeviceListSync uses it.
            locs(current) = ""
            SyncLock DeviceListSync.SyncRoot
                For Each dc As DeviceClass In DeviceListSync.Values
                    If dc Is Nothing Then Continue For
                    ' The second flag picks which location field the scan collects. Either field's
                    ' Nothing becomes "", matching the empty current value.
                    locs(If(If(second, dc.HSLocation2, dc.HSLocation), "")) = ""
                Next
            End SyncLock
            Dim dl As New clsJQuery.jqDropList(name, PAGE_NAME, True)
            dl.id = name
            For Each s As String In locs.Keys
                ' The selection is matched without case, so a current value of "kitchen" selects
                ' the stored "Kitchen" entry.
                dl.AddItem(s, s, String.Equals(s, current, StringComparison.OrdinalIgnoreCase))
            Next
            Return dl.Build
        End Function

    End Class
End Namespace
