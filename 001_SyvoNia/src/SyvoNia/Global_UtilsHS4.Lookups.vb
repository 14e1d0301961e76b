Imports HomeSeerAPI
Imports HomeSeer.PluginSdk.Devices

Namespace SyvoNia
' Look-ups of the template functions that the pages and their posts call: device pairs in display
' order, the action list of an event action, dashboards of the current user, custom card files.
Partial Module Global_UtilsHS4
    Partial Public Class functions

        ''' <summary>The device's graphic pairs by value (ranges by their start); index is the stored position.</summary>
        Shared Function sort_vgpairs(ByVal ref As Integer) As List(Of clsSort)
            Dim ls As New List(Of clsSort)
            Try
                Dim vgpairs As VSVGPairs.VGPair() = Scheduler.Global_Utils.GetDeviceByRef(ref)?.VGPairs.GetAllPairs()
                If vgpairs Is Nothing Then Return ls
                For i As Integer = 0 To vgpairs.Length - 1
                    Dim vgp As VSVGPairs.VGPair = vgpairs(i)
                    Dim c As New clsSort
                    c.index = i
                    c.vgp = vgp
                    c.is_range = (vgp.PairType = VSVGPairs.VSVGPairType.Range)
                    c.range_start = vgp.RangeStart
                    c.range_end = vgp.RangeEnd
                    c.value = If(c.is_range, vgp.RangeStart, vgp.Set_Value)
                    c.compare_value = c.value
                    c.graphic = vgp.Graphic
                    ls.Add(c)
                Next
                ls = ls.OrderBy(Function(x) x.compare_value).ThenBy(Function(x) x.index).ToList
            Catch ex As Exception
            End Try
            Return ls
        End Function

        ''' <summary>The index-th status pair of sort_vspairs; Nothing when there is none.</summary>
        Shared Function get_vspair(ByVal ref As Integer, ByVal index As Integer) As VSVGPairs.VSPair
            Dim ls As List(Of VSVGPairs.VSPair) = sort_vspairs(ref)
            If index < 0 OrElse index >= ls.Count Then Return Nothing
            Return ls(index)
        End Function

        ''' <summary>The index-th graphic pair of sort_vgpairs; Nothing when there is none.</summary>
        Shared Function get_vgpair(ByVal ref As Integer, ByVal index As Integer) As VSVGPairs.VGPair
            Dim ls As List(Of clsSort) = sort_vgpairs(ref)
            If index < 0 OrElse index >= ls.Count Then Return Nothing
            Return ls(index).vgp
        End Function

        ''' <summary>The index-th graphic pair of sort_vgpairs as a status graphic; Nothing when there is none.</summary>
        Shared Function get_sgpair(ByVal ref As Integer, ByVal index As Integer) As StatusGraphic
            Dim ls As List(Of clsSort) = sort_vgpairs(ref)
            If index < 0 OrElse index >= ls.Count Then Return Nothing
            Dim c As clsSort = ls(index)
            c.sg = If(c.is_range, New StatusGraphic(c.graphic, c.range_start, c.range_end), New StatusGraphic(c.graphic, c.value))
            Return c.sg
        End Function

        ''' <summary>
        ''' The actions an event action may be changed to (as GetFullTriggerList for triggers): a
        ''' "(Choose an Action)" entry when eAT is no action type, then each built-in type and each
        ''' plugin command ("plugin:instance_sub"); the entry of eAT is selected.
        ''' </summary>
        Private Shared Function GetFullActionList(ByVal eAT As Classes.ACTION_TYPE, ByRef Act As Classes.EvAct_BASE, ByVal AdvancedMode As Boolean, ByVal LastWithConditions As Boolean) As List(Of NameValue)
            Dim ls As New List(Of NameValue)
            If eAT = Classes.ACTION_TYPE.NONE_ OrElse Not [Enum].IsDefined(GetType(Classes.ACTION_TYPE), eAT) Then
                ls.Add(New NameValue With {.Name = "(Choose an Action)", .Value = "-1", .Selected = True})
            End If
            Dim seen As New HashSet(Of Integer)
            For Each eVal As Classes.ACTION_TYPE In [Enum].GetValues(GetType(Classes.ACTION_TYPE))
                If eVal = Classes.ACTION_TYPE.NONE_ OrElse Not seen.Add(CInt(eVal)) Then Continue For
                Dim anui() As eventsPageBuilder.structANUI = Nothing
                Try
                    anui = eventsPageBuilder.Util_ActionNameUIStart(eVal)
                Catch ex As Exception
                End Try
                If anui Is Nothing Then Continue For
                For Each a As eventsPageBuilder.structANUI In anui
                    If String.IsNullOrEmpty(a.Text) OrElse a.Text.Trim = "" Then Continue For
                    Dim nv As New NameValue
                    nv.Name = a.Text
                    If a.Action = Classes.ACTION_TYPE.HS4_Command Then
                        nv.Value = If(a.PlugIn, "").Trim & ":" & If(a.PlugInInst, "").Trim & "_" & a.Action_Sub.ToString
                    Else
                        nv.Value = CInt(a.Action).ToString
                        nv.Selected = (a.Action = eAT)
                    End If
                    ls.Add(nv)
                Next
            Next
            Return ls
        End Function

        ''' <summary>The current user's dashboard with this id; Nothing when there is none.</summary>
        Public Shared Function dashboard_by_id(ByVal id As String) As HomeSeerMobile.Model.Dashboards.Dashboard
            Try
                Return gDashboardManager.GetUserDashboards(GetUserID(user)).Dashboards.FirstOrDefault(Function(d) d.Id = id)
            Catch ex As Exception
            End Try
            Return Nothing
        End Function

        ''' <summary>The cards of the current user's dashboard of this name; an empty list when there is none.</summary>
        Public Shared Function widgets_for_dashboard(ByVal dashboard_name As String) As List(Of HomeSeerMobile.Model.Dashboards.Widgets.Widget)
            Try
                Dim uds = gDashboardManager.GetUserDashboards(GetUserID(user))
                Dim d = uds.GetDashboardByName(dashboard_name)
                If d IsNot Nothing Then Return uds.WidgetsForDashboard(d.Id)
            Catch ex As Exception
            End Try
            Return New List(Of HomeSeerMobile.Model.Dashboards.Widgets.Widget)
        End Function

        ''' <summary>The current user's dashboards, cards and edit mode.</summary>
        Public Shared Function user_dashboards() As HomeSeerUtil.DashboardManager.UserDashboards
            Return gDashboardManager.GetUserDashboards(GetUserID(user))
        End Function

        ''' <summary>The notices the notification page lists; the unread count the bell shows.</summary>
        Public Shared Function notifications() As List(Of HomeSeerUtil.NotificationManager.NotificationLocal)
            Return gNotificationManager.Notifications()
        End Function
        Public Shared Function notifications_unread() As Integer
            Return gNotificationManager.NumUnread(NotificationsHidePromo, NotificationsHideNews)
        End Function

        ''' <summary>
        ''' A custom card file (html/Dashboards/Cards/Custom/*.html) describes itself in its first
        ''' comment as JSON: &lt;!-- {"name":..,"description":..,"version":..,"author":..,"save_items":[..]} --&gt;.
        ''' A file without it gives an item with only the file name.
        ''' </summary>
        Public Shared Function read_single_card_file(ByVal fileName As String) As cards_list_item
            Dim item As New cards_list_item
            item.file = IO.Path.GetFileName(fileName)
            Try
                Dim s As String = IO.File.ReadAllText(fileName)
                Dim i As Integer = s.IndexOf("<!--")
                Dim j As Integer = If(i < 0, -1, s.IndexOf("-->", i))
                If j > i Then
                    Dim info As cards_list_item = Newtonsoft.Json.JsonConvert.DeserializeObject(Of cards_list_item)(s.Substring(i + 4, j - i - 4))
                    If info IsNot Nothing Then
                        info.file = item.file
                        Return info
                    End If
                End If
            Catch ex As Exception
            End Try
            Return item
        End Function
    End Class
End Module

''' <summary>Downloads for the template functions.</summary>
Friend Class WebUtils
    Public Shared Async Function DownloadJsonAsync(ByVal url As String, ByVal useragent As String) As Task(Of String)
        Using wc As New Net.WebClient()
            If Not String.IsNullOrEmpty(useragent) Then wc.Headers.Add(Net.HttpRequestHeader.UserAgent, useragent)
            Return Await wc.DownloadStringTaskAsync(url)
        End Using
    End Function
End Class
End Namespace
