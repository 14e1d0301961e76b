Imports System.Runtime.InteropServices
Imports System.Runtime.CompilerServices
Imports System.Security.Cryptography
Imports System.Text
Imports Scheduler
Imports System.Net.Mail
Imports System.Data.SQLite
Imports System.IO
Imports System.Management
Imports System.Data.Common
Imports System.Web
Imports System.Reflection
Imports HomeSeer.PluginSdk

Namespace SyvoNia
Partial Module Global_UtilsHS4
    Partial Public NotInheritable Class functions

        ''' <summary>
        ''' Lists the custom card files that describe themselves, sorted by name. The folder is read
        ''' again on every call; nothing is cached.
        ''' </summary>
        Public Shared Function custom_cards_list() As List(Of cards_list_item)
            Dim ls As New List(Of cards_list_item)

            Try
                ' EnumerateFiles with only a pattern looks at files directly in the Custom folder,
                ' not in subfolders, and returns those ending in .html.
                For Each fileName In Directory.EnumerateFiles(FixPath(gExePath & "\html\Dashboards\Cards\Custom"), "*.html")
                    Dim item As cards_list_item = read_single_card_file(fileName)
                    ' read_single_card_file returns an item holding only the file name when the
                    ' file has no readable JSON header, so such files are dropped here. A header
                    ' with a name but an empty description is dropped as well.
                    If item.name <> "" And item.description <> "" Then
                        ls.Add(item)
                    End If
                Next
                If ls.Count > 0 Then
                    ' OrderBy is stable, so cards with equal names stay in the order the folder
                    ' enumeration gave them.
                    ls = ls.OrderBy(Function(x) x.name).ToList
                End If
            Catch ex As Exception
                ' If enumeration fails partway, for instance because the folder is missing, the
                ' cards gathered before the failure come back unsorted.
                WriteMon(Logging.ELogType.Warning, "HomeSeer", "Unable to load custom cards: " & ex.Message)
                Return ls
            End Try

            Return ls
        End Function

        ''' <summary>
        ''' A zero for either dimension keeps the widget's current value. For example, (300, 0)
        ''' changes only the width, and (0, 0) saves the widget unchanged.
        ''' </summary>
        Public Shared Sub save_widget_width_height(new_width As Integer, new_height As Integer, widget_id As String)
            Try
                ' The widget is looked up only among the dashboards of the current user, found
                ' through GetUserID(user).
                Dim uds As HomeSeerUtil.DashboardManager.UserDashboards = gDashboardManager.GetUserDashboards(GetUserID(user))
                Dim widget As HomeSeerMobile.Model.Dashboards.Widgets.Widget = uds.WidgetById(widget_id)

                ' An id that finds no widget is ignored silently; only exceptions are logged.
                If widget IsNot Nothing Then
                    If new_width <> 0 Then
                        widget.Width = new_width
                    End If
                    If new_height <> 0 Then
                        widget.Height = new_height
                    End If
                    uds.SaveWidget(widget)
                End If

            Catch ex As Exception
                WriteMon(Logging.ELogType.Warning, "HomeSeer", "Unable to save widget size: " & ex.Message & " Widget: " & widget_id)

            End Try
        End Sub

        ''' <summary>
        ''' Any failure, including an id that finds no widget, gives "". A caller therefore cannot
        ''' tell a missing widget from a stored empty value.
        ''' </summary>
        Public Shared Function get_saved_value(name As String, widget_id As String) As String
            Try
                Dim uds As HomeSeerUtil.DashboardManager.UserDashboards = gDashboardManager.GetUserDashboards(GetUserID(user))
                Dim widget As HomeSeerMobile.Model.Dashboards.Widgets.Widget = uds.WidgetById(widget_id)
                Return widget.GetSavedValue(name)
            Catch ex As Exception
            End Try
            Return ""
        End Function

        ''' <summary>
        ''' Failures are swallowed, so the caller gets no sign when nothing was cleared.
        ''' </summary>
        Public Shared Sub remove_all_saved_values(widget_id As String)
            Try
                Dim uds As HomeSeerUtil.DashboardManager.UserDashboards = gDashboardManager.GetUserDashboards(GetUserID(user))
                Dim widget As HomeSeerMobile.Model.Dashboards.Widgets.Widget = uds.WidgetById(widget_id)
                widget.ClearSavedValues()
            Catch ex As Exception
            End Try
        End Sub

        ''' <summary>
        ''' On any failure a new empty dictionary is returned instead of Nothing, so the failure
        ''' case can be enumerated without a null check.
        ''' </summary>
        Public Shared Function get_saved_values(widget_id As String) As Dictionary(Of String, String)
            Try
                Dim uds As HomeSeerUtil.DashboardManager.UserDashboards = gDashboardManager.GetUserDashboards(GetUserID(user))
                Dim widget As HomeSeerMobile.Model.Dashboards.Widgets.Widget = uds.WidgetById(widget_id)
                Return widget.GetSavedValues()
            Catch ex As Exception
            End Try
            Return New Dictionary(Of String, String)
        End Function

        'devices

        Public Shared Function is_on(ref As String) As Boolean
            ' Returns True only when the device's current value equals the value of one of its
            ' controls marked ON. A device can be neither on nor off: a value of 50 with ON at 100
            ' and OFF at 0 matches neither. Any failure, such as a ref that finds no device, gives
            ' False.
            Try
                Dim dv As Scheduler.Classes.DeviceClass = DeviceListSync("K" & ref)
                Dim cc As List(Of HomeSeerAPI.CAPI.CAPIControl) = CAPICode.CAPIGetAllControls(dv, True)

                For Each c In cc
                    If c.ControlUse = ePairControlUse._ON Then
                        If c.ControlValue = dv.HSdevValue Then
                            Return True
                        End If
                    End If
                Next
            Catch ex As Exception

            End Try
            Return False
        End Function

        ''' <summary>
        ''' Works like is_on but matches controls marked OFF. A device whose value matches no OFF
        ''' control, or that cannot be found, gives False.
        ''' </summary>
        Public Shared Function is_off(ref As String) As Boolean
            Try
                Dim dv As Scheduler.Classes.DeviceClass = DeviceListSync("K" & ref)
                Dim cc As List(Of HomeSeerAPI.CAPI.CAPIControl) = CAPICode.CAPIGetAllControls(dv, True)

                For Each c In cc
                    If c.ControlUse = ePairControlUse._OFF Then
                        If c.ControlValue = dv.HSdevValue Then
                            Return True
                        End If
                    End If
                Next
            Catch ex As Exception
            End Try
            Return False
        End Function

        ''' <summary>
        ''' General form of is_on and is_off. The integer controluse is compared with each control's
        ''' ControlUse, so callers pass the numeric value of the use they want.
        ''' </summary>
        Public Shared Function value_matches_controluse(ref As String, controluse As Integer) As Boolean
            Try
                Dim dv As Scheduler.Classes.DeviceClass = DeviceListSync("K" & ref)
                Dim cc As List(Of HomeSeerAPI.CAPI.CAPIControl) = CAPICode.CAPIGetAllControls(dv, True)

                For Each c In cc
                    If c.ControlUse = controluse Then
                        If c.ControlValue = dv.HSdevValue Then
                            Return True
                        End If
                    End If
                Next
            Catch ex As Exception
            End Try
            Return False
        End Function


        ''' <summary>
        ''' Fetches a URL and parses it as JSON, with an optional per-URL cache held in
        ''' download_cache. Deserializing to Object with Newtonsoft gives JSON.NET token objects
        ''' (JObject, JArray or a value), not typed classes.
        ''' </summary>
        Public Shared Function web_download_json_to_object(url As String, useragent As String, cache_time_ms As Integer) As Object
            Try
                ' The lock also covers the download, so concurrent callers wait for each other
                ' while one request is in flight, even when they ask for different URLs.
                SyncLock download_cache_lock
                    If download_cache.ContainsKey(url) Then
                        Dim dce As download_cache_entry = download_cache.Item(url)
                        If dce IsNot Nothing Then
                            ' An entry expires once entry_time plus lifetime_ms has passed. If it
                            ' was cached at time T with 60000 ms, a call at T+30 s gets the cached
                            ' object, and a call at T+61 s removes it and downloads again.
                            If dce.entry_time.AddMilliseconds(dce.lifetime_ms) < DateTime.Now Then
                                download_cache.Remove(url)
                            Else
                                ' A fresh entry is returned even when this call passes
                                ' cache_time_ms 0. The lifetime set by the call that stored the
                                ' entry decides.
                                Return dce.item
                            End If
                        End If
                    End If

                    ' .Result blocks this thread, still holding the lock, until the download ends.
                    ' A failure arrives wrapped in an AggregateException, so the message logged
                    ' below is the wrapper's message.
                    Dim str = WebUtils.DownloadJsonAsync(url, useragent).Result
                    Dim obj = Newtonsoft.Json.JsonConvert.DeserializeObject(Of Object)(str)

                    ' A cache_time_ms of 0 or less downloads without storing anything, so every
                    ' such call goes to the network.
                    If cache_time_ms > 0 Then
                        ' An entry can still be present here when it was stored as Nothing,
                        ' because the check above skips Nothing entries without removing them. It
                        ' is removed so that Add does not meet an existing key.
                        If download_cache.ContainsKey(url) Then
                            download_cache.Remove(url)
                        End If
                        Dim dce As New download_cache_entry
                        dce.entry_time = DateTime.Now
                        dce.item = obj
                        dce.lifetime_ms = cache_time_ms
                        download_cache.Add(url, dce)
                    End If

                    Return obj
                End SyncLock
            Catch ex As Exception
                WriteMon(Logging.ELogType.Warning, "HomeSeer", "Unable to download JSON: " & ex.Message & " URL: " & url)

            End Try

            Return Nothing
        End Function

        ''' <summary>
        ''' The script's return value is passed back as it is. An exception is logged together with
        ''' the script text and gives Nothing.
        ''' </summary>
        Public Shared Function run_script(script As String) As Object
            Try
                Return hsiface.RunScript(script, True, False)
            Catch ex As Exception
                WriteMon(Logging.ELogType.Error, "HomeSeer", "Error running script from web page: " & ex.Message & " Script: " & script)
            End Try

            Return Nothing
        End Function

        ''' <summary>
        ''' Returns "" when the command throws, which a caller cannot tell apart from a command that
        ''' printed nothing.
        ''' </summary>
        Public Shared Function linux_command(cmd As String) As String
            Dim retv = ""

            Try
                retv = global_utils.RunLinuxCommand(cmd)
            Catch ex As Exception
                WriteMon(Logging.ELogType.Error, "HomeSeer", "Error running linux command from web page: " & ex.Message & " Command: " & cmd)
            End Try

            Return retv
        End Function

        Public Class about_item
            Public name As String = ""
            Public value As String = ""
        End Class

        Public Class event_name_item
            Public name As String = ""
            Public group_name As String = ""
            Public eventref As Integer
        End Class

        Private Class event_cache_item
            Public device As Integer
            Public groupid As Integer
            Public is_global As Boolean
        End Class

        ''' <summary>
        ''' LastAccessed starts at DateTime.MinValue, which is earlier than any real access time
        ''' until the session is first stamped.
        ''' </summary>
        Public Class SessionItem
            Public LastAccessed As DateTime = DateTime.MinValue
            Public Devices As List(Of device)
            Public Property BulkEditEnabled As Boolean
            Public checkedDevices As ArrayList = New ArrayList

            ''' <summary>
            ''' Takes the value gDeviceViewFormat has when the session object is created.
            ''' </summary>
            Public Property device_view_format As DeviceViewFormatValues = gDeviceViewFormat
            ''' <summary>
            ''' A ConcurrentQueue lets one thread enqueue while another dequeues without extra
            ''' locking.
            ''' </summary>
            Public ChangeQueue As Concurrent.ConcurrentQueue(Of Integer) = New Concurrent.ConcurrentQueue(Of Integer)
            Public TotalDevicesFeatures As Integer
            Public DevicesBuilding As Boolean
        End Class

        Public Class search_result_item
            Public result_type As search_result_type
            Public result_sub_type As search_result_sub_type
            Public display_name As String = ""
            Public location As String = ""
            Public location2 As String = ""
            Public ref As Integer
            Public event_group_id As Integer
            Public phrase As String = ""
            Public is_root As Boolean
            Public root_ref As Integer
        End Class

        Public Class device_item
            Public ref As Integer
            Public name As String = ""
            Public children As New List(Of device_item)
        End Class

        ''' <summary>
        ''' When serialized with Newtonsoft, the JsonIgnore members are left out, and after
        ''' deserialization they hold their initial empty values.
        ''' </summary>
        Public Class filterssave
            Public user As String = ""
            Public selected_filter As New List(Of String)
            Public selected_category As New List(Of String)
            Public selected_location As New List(Of String)
            Public selected_location2 As New List(Of String)
            Public SortDevices As sort_mode
            ''' <summary>
            ''' live_filter and, below, selected_referencing_devices are marked JsonIgnore, so they
            ''' are not part of any saved JSON form.
            ''' </summary>
            <Newtonsoft.Json.JsonIgnore()>
            Public live_filter As String = ""
            Public selected_group_filter As New List(Of String)
            <Newtonsoft.Json.JsonIgnore()>
            Public selected_referencing_devices As New List(Of String)

        End Class

        Public Class devicedesc

            Public name As String = ""
            Public version As Double
            Public linked_device As Integer
            Public relationship As HomeSeerAPI.Enums.eRelationship
            Public ref As Integer
            Public location As String = ""
            Public location2 As String = ""
            Public has_controls As Boolean
            Public features As New List(Of devicedesc)
            Public display_index As Integer

            Public vspairs() As HomeSeerAPI.VSVGPairs.VSPair
            Public vgpairs() As HomeSeerAPI.VSVGPairs.VGPair
            Public Property device_api As HomeSeer.PluginSdk.Devices.Identification.EApiType
            Public Property edevice_type As HomeSeer.PluginSdk.Devices.Identification.EDeviceType
            Public Property device_sub_type As Integer

            ''' <summary>
            ''' Each read calls sort_vspairs again with this object's ref. It looks the device up
            ''' anew and does not use the vspairs field.
            ''' </summary>
            Public ReadOnly Property vspairs_sorted As List(Of HomeSeerAPI.VSVGPairs.VSPair)
                Get
                    Return sort_vspairs(Me.ref)
                End Get
            End Property

            ''' <summary>
            ''' Each read calls sort_vgpairs, which orders the device's graphic pairs by value,
            ''' using the start for range pairs, with ties broken by stored position. A ref with no
            ''' device gives an empty list.
            ''' </summary>
            Public ReadOnly Property vgpairs_sorted As List(Of clsSort)
                Get
                    Return sort_vgpairs(Me.ref)
                End Get
            End Property

        End Class

        ''' <summary>
        ''' sort_vgpairs fills index with the pair's stored position and fills value and
        ''' compare_value with its set value or range start. get_sgpair fills sg from graphic, value
        ''' and the range bounds when asked.
        ''' </summary>
        Public Class clsSort
            Public index As Integer
            Public compare_value As Double
            Public sc As HomeSeer.PluginSdk.Devices.Controls.StatusControl
            Public vsp As HomeSeerAPI.VSVGPairs.VSPair
            Public sg As HomeSeer.PluginSdk.Devices.StatusGraphic
            Public vgp As HomeSeerAPI.VSVGPairs.VGPair
            Public is_range As Boolean
            Public range_start As Double
            Public range_end As Double
            Public value As Double
            Public graphic As String = ""
            Public label As String = ""
        End Class

        ''' <summary>
        ''' Orders strings by the number in front of the first underscore.
        ''' </summary>
        Private Class NumericComparerLocal
            Implements IComparer(Of String)

            ''' <summary>
            ''' "10_b" against "9_a" compares 10 with 9 and returns 1, where an ordinal string
            ''' compare would put "10_b" first. A part that CDbl cannot convert throws out of
            ''' Compare.
            ''' </summary>
            Function Compare(x As String, y As String) As Integer Implements IComparer(Of String).Compare
                Dim first = x
                Dim second = y

                ' Text from the first "_" onward is dropped, so "3_x" and "3_y" compare as equal.
                If first.Contains("_") Then
                    first = first.Substring(0, first.IndexOf("_"))
                End If

                If second.Contains("_") Then
                    second = second.Substring(0, second.IndexOf("_"))
                End If

                Dim d1 = CDbl(first)
                Dim d2 = CDbl(second)

                ' Select Case True runs the first case whose test is True, giving -1, 0 or 1 in
                ' the usual IComparer sense.
                Select Case True
                    Case d1 < d2
                        Return -1
                    Case d1 = d2
                        Return 0
                    Case d1 > d2
                        Return 1
                End Select
            End Function
        End Class

        Private Class col_item

            Public control_html As New StringBuilder
            Public CC As HomeSeerAPI.CAPI.CAPIControl

        End Class

        Private Class plug_menu_info
            Public sPlug As String = ""
            Public sLink As String = ""
            Public sText As String = ""
            Public id As String = ""
        End Class

        Public Class menu_item
            Public link As String = ""
            Public text As String = ""
            ''' <summary>
            ''' Both fields are set only through this constructor's arguments.
            ''' </summary>
            Public Sub New(slink As String, stext As String)
                link = slink
                text = stext
            End Sub
        End Class

        Public Class plug_menu_sub_item
            Public link As String = ""
            Public text As String = ""
        End Class

        Public Class plug_menu_top_item
            Public sub_menu_text As String = ""
            Public sub_menu_items As New List(Of plug_menu_sub_item)
            Public sub_menu_id As String = ""
        End Class

        ''' <summary>
        ''' selected is a String, not a Boolean. device_tabs stores the lowercase text "false" in
        ''' it.
        ''' </summary>
        Public Class tabitem
            Public name As String = ""
            Public id As String = ""
            Public selected As String
            Public is_plugin_tab As Boolean
            Public is_hs3_plugin_tab As Boolean
            Public plugin_html As String = ""
        End Class

        ''' <summary>
        ''' camera_list fills user and pass only for discovered cameras, reading settings by MAC and
        ''' then by name. camurl, stream, the pan URLs and namehex are filled only for manual
        ''' cameras.
        ''' </summary>
        Public Class cam
            Public ismanual As Boolean
            Public name As String = ""
            Public mac As String = ""
            Public user As String = ""
            Public pass As String = ""
            Public model As String = ""
            Public model_specific As String = ""
            Public ip As String = ""
            ''' <summary>
            ''' camera_list sets this from the pan-down start URL alone.
            ''' </summary>
            Public supports_pantilt As Boolean
            Public camurl As String = ""
            Public stream As String = ""

            Public pan_right_start As String = ""
            Public pan_right_stop As String = ""
            Public pan_left_start As String = ""
            Public pan_left_stop As String = ""
            Public pan_up_start As String = ""
            Public pan_up_stop As String = ""
            Public pan_down_start As String = ""
            Public pan_down_stop As String = ""
            ''' <summary>
            ''' Holds EncodeHex of the camera name, set only for manual cameras.
            ''' </summary>
            Public namehex As String = ""
            Public myhscam As Boolean
        End Class

        Public Class clsuser

            Public Property name As String
            Public Property pass As String
            Public Property isadmin As Boolean
            Public Property isguest As Boolean
            Public Property isnormal As Boolean
            Public Property use_local As Boolean
            Public Property event_access As Boolean
            Public Property counters_access As Boolean
            Public Property log_access As Boolean
            Public Property camera_access As Boolean
            Public Property device_control As Boolean
            Public Property plugin_management As Boolean
            Public Property index As Integer

        End Class

        Public Class logcolor
            Public keyword As String
            Public color_hex As String
            Public style As String
            Public key As String
        End Class

        ''' <summary>
        ''' Each period holds a String array rather than a single value.
        ''' </summary>
        Public Class estats
            Public current() As String
            Public last_hour() As String
            Public today() As String
            Public this_month() As String
            Public today_projected() As String
            Public this_month_projected() As String
        End Class

        Public Class timer_item
            Public timername As String
            Public id As String
            Public running As Boolean
            Public elapsed As String = ""
        End Class

        Public Class counter_item
            Public countername As String
            Public id As String
            Public value As Double
        End Class

        ''' <summary>
        ''' lstyle_is_class and lstyle_is_color are two separate flags next to the lstyle text.
        ''' </summary>
        Public Class lentry
            Public ltime As String
            Public ltype As String
            Public lfrom As String
            Public ltext As String
            Public lstyle As String
            Public lstyle_is_class As Boolean
            Public lstyle_is_color As Boolean
        End Class

        Public Class cam_item
            Public id As String
            Public name As String
            Public model As Scheduler.VELBEVAN.FoscamFinder.CameraTypes
        End Class
    End Class


End Module

End Namespace
