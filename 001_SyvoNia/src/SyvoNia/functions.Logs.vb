' Exposes shared helpers that the browser interface calls to fill its pages: setting a plugin
' property, listing category and status icon files, energy graph data, timers and counters,
' culture-based date and time text, log filter values, a paged and link-decorated log listing, and
' camera lookups. Most members wrap their work in Try/Catch and return a fallback (Nothing, an
' empty list, "", 0 or {"None"}) so one failing call does not break page rendering. The log
' members share state: log_page sets StartIndex and EndIndex, and start_index and end_index report
' them, so they reflect the page only after log_page has run. Filter values live in
' Web_UI_Log_Globals and are Shared, so every caller sees the same ones.
Imports System.Globalization
Imports System.Web
Imports Scheduler
Imports HomeSeerAPI

Namespace SyvoNia
Partial Module Global_UtilsHS4
    Partial Public Class functions

        '############################################################################
        'these functions are used by the browser based interface


        Public Shared Sub plugin_property_set(ByVal plugid As String, ByVal prop As String, ByVal value As Object)

            ' An unknown plugin id leaves the property untouched without logging. An exception
            ' from the lookup or from the set is written to the log with the plugin id and
            ' property name.
            Try

                Dim iPlug = gHSPI.GetV2PluginByID(plugid)

                If iPlug IsNot Nothing Then

                    iPlug.PluginPropertySet(prop, value)

                End If

            Catch ex As Exception

                WriteMon(HomeSeer.PluginSdk.Logging.ELogType.Error, plugid, $"plugin_property_set: Error while setting property with the name {prop} : {ex.Message}")

            End Try

        End Sub

        Public Shared Function get_categories_details() As Collections.Specialized.OrderedDictionary

            Dim catlist As Collections.Specialized.OrderedDictionary

            Try
                ' On any exception the caller gets Nothing instead of a partial dictionary.
                catlist = gCategories.GetAllCategoriesSorted

            Catch ex As Exception
                Return Nothing
            End Try

            Return catlist

        End Function

        Public Shared Function category_icons() As List(Of String)
            Dim sList As New List(Of String)

            Try
                ' Only file names are kept, not full paths. A missing folder throws, and the catch
                ' returns whatever was collected, which is usually an empty list.
                For Each sFilename As String In IO.Directory.EnumerateFiles(FixPath(gExePath & "\html\images\Categories"))
                    sList.Add(IO.Path.GetFileName(sFilename))
                Next
                ' LINQ Order By on strings uses the default comparer, so the order follows the
                ' current culture rather than ordinal byte order.
                sList = (From icon As String In sList Order By icon Select icon).ToList

            Catch ex As Exception

            End Try
            Return sList

        End Function

        Public Shared Function status_icons() As List(Of String)
            Dim sList As New List(Of String)

            Try
                ' Same as category_icons but for the status image folder. An enumeration error
                ' returns the names gathered so far, unsorted.
                For Each sFilename As String In IO.Directory.EnumerateFiles(FixPath(gExePath & "\html\images\HomeSeer\status"))
                    sList.Add(IO.Path.GetFileName(sFilename))
                Next
                sList = (From icon As String In sList Order By icon Select icon).ToList


            Catch ex As Exception

            End Try
            Return sList

        End Function

        Public Shared Function latest_energy_graph() As String
            Try

                ' Nothing is returned after the Catch, so a failure yields Nothing to the page.
                Return WebUIEnergyPage.GetGraph
            Catch ex As Exception

            End Try
        End Function

        Public Shared Function energy_devices() As Collections.Generic.List(Of WebUIEnergyPageBuilder.eref)
            Try

                Return WebUIEnergyPage.GetEnergyDevicesRefs()
            Catch ex As Exception

            End Try
        End Function

        Public Shared Function energy_graphs() As Collections.Generic.List(Of WebUIEnergyPageBuilder.energy_graph)
            Try

                Return WebUIEnergyPage.GetGraphs()
            Catch ex As Exception

            End Try
        End Function

        Public Shared Function energy_graph_usage_cost() As Integer
            Try

                ' The Y-axis value of the current graph is returned only when a graph exists.
                ' Otherwise, or on error, the result is 0.
                If WebUIEnergyPage.Graph IsNot Nothing Then Return WebUIEnergyPage.Graph.YAxis
            Catch ex As Exception

            End Try
            Return 0
        End Function

        Public Shared Function energy_stats() As List(Of String())
            Dim stat As New List(Of String())

            Try

                ' Each row is the stat string split on commas, so the first cell is the label and
                ' the rest are its values. Rows come in this fixed order, and if one call throws,
                ' the earlier rows are kept and the later ones are dropped.
                stat.Add(WebUIEnergyPage.BuildGraphStatString("Current:", WebUIEnergyPageBuilder.enumStat_Options.rtCurrent).Split(","c))
                stat.Add(WebUIEnergyPage.BuildGraphStatString("Last Hour:", WebUIEnergyPageBuilder.enumStat_Options.LastHour).Split(","c))
                stat.Add(WebUIEnergyPage.BuildGraphStatString("Today:", WebUIEnergyPageBuilder.enumStat_Options.rtToday).Split(","c))
                stat.Add(WebUIEnergyPage.BuildGraphStatString("Yesterday:", WebUIEnergyPageBuilder.enumStat_Options.rtYesterday).Split(","c))
                stat.Add(WebUIEnergyPage.BuildGraphStatString("This Month:", WebUIEnergyPageBuilder.enumStat_Options.rtMonth).Split(","c))
                stat.Add(WebUIEnergyPage.BuildGraphStatString("Last Month:", WebUIEnergyPageBuilder.enumStat_Options.rtLastMonth).Split(","c))
                stat.Add(WebUIEnergyPage.BuildGraphStatString("Today Projected:", WebUIEnergyPageBuilder.enumStat_Options.rtTodayPro).Split(","c))
                stat.Add(WebUIEnergyPage.BuildGraphStatString("This Month Projected:", WebUIEnergyPageBuilder.enumStat_Options.rtMonthPro).Split(","c))

            Catch ex As Exception
            End Try

            Return stat

        End Function

        Public Shared Function timers() As List(Of timer_item)
            Dim tmrs As New Generic.List(Of timer_item)
            Dim t_list() As Classes.clsTIMER
            Try

                ' If GetTimers returns Nothing, the For Each throws and the catch returns an empty
                ' list.
                t_list = EventManager.GetTimers

                For Each t As Classes.clsTIMER In t_list
                    Dim ti As New timer_item
                    ' The display name is HTML-encoded, but the id is hex-encoded from the raw
                    ' name, so the id does not depend on encoding.
                    ti.timername = HttpUtility.HtmlEncode(t.TimerName) ' HS 20149 avoid HTML entries in file names
                    ti.id = EncodeHex(t.TimerName)
                    ti.running = t.Running
                    ' Elapsed time is measured against Now at the moment of the call, so the page
                    ' shows a snapshot.
                    ti.elapsed = FormatTimeSpanNoMS(t.T_Elapsed(Now))
                    tmrs.Add(ti)
                Next

            Catch ex As Exception
            End Try
            Return tmrs
        End Function

        Public Shared Function counters() As List(Of counter_item)
            Dim cntrs As New Generic.List(Of counter_item)
            Dim c_list() As Classes.clsCOUNTER
            Try

                c_list = EventManager.GetCounters

                For Each c As Classes.clsCOUNTER In c_list
                    Dim ci As New counter_item
                    ' Unlike timer names, counter names are passed through without HTML encoding.
                    ' The id is still the hex form of the raw name.
                    ci.countername = c.CounterName
                    ci.id = EncodeHex(c.CounterName)
                    ci.value = c.Value
                    cntrs.Add(ci)
                Next

            Catch ex As Exception
            End Try
            Return cntrs
        End Function

        Public Shared Property timers_counters_selected_tab As String

        Public Shared Function date_short_format(dt As DateTime) As String
            Try

                ' The current culture picks the pattern. For example, en-US gives "M/d/yyyy". On
                ' failure the result is "".
                Return dt.ToString(CultureInfo.CurrentCulture.DateTimeFormat.ShortDatePattern)
            Catch ex As Exception
            End Try
            Return ""
        End Function

        Public Shared Function time_short_format(dt As DateTime) As String
            Try

                Return dt.ToString(CultureInfo.CurrentCulture.DateTimeFormat.ShortTimePattern)
            Catch ex As Exception
            End Try
            Return ""
        End Function

        Public Shared Function time_long_format(dt As DateTime) As String
            Try

                Return dt.ToString(CultureInfo.CurrentCulture.DateTimeFormat.LongTimePattern)
            Catch ex As Exception
            End Try
            Return ""
        End Function

        ''' <summary>
        ''' The property reads and writes the shared log text filter directly, so a value set here
        ''' changes the filter for every later log query.
        ''' </summary>
        Public Shared Property log_search_phrase() As String
            Get
                Return Web_UI_Log_Globals.Log_Entry_Text
            End Get
            Set(value As String)
                Web_UI_Log_Globals.Log_Entry_Text = value
            End Set
        End Property

        Public Shared Function log_start() As String
            Try

                ' "d" is the current culture's short date pattern. On error the function returns
                ' Nothing.
                Return Web_UI_Log_Globals.Log_Date_Start.ToString("d")
            Catch ex As Exception
            End Try

        End Function

        Public Shared Function log_start_time() As String
            Try
                ' When gLogShortTime is set, the time is a fixed 24-hour "HH:mm". Otherwise it
                ' follows the culture's short time pattern.
                If gLogShortTime Then
                    log_start_time = Web_UI_Log_Globals.Log_Date_Start.ToString("HH:mm")
                Else
                    log_start_time = Web_UI_Log_Globals.Log_Date_Start.ToString(DateTimeFormatInfo.CurrentInfo.ShortTimePattern)
                End If
            Catch ex As Exception

            End Try
        End Function

        Public Shared Function log_end() As String
            Try
                ' Date.MaxValue marks an open-ended range, which is shown as an empty field.
                If (Web_UI_Log_Globals.Log_Date_End = Date.MaxValue) Then Return ""
                If gLogShortTime Then
                    log_end = Web_UI_Log_Globals.Log_Date_End.ToString("d")
                Else
                    log_end = Web_UI_Log_Globals.Log_Date_End.ToString(DateTimeFormatInfo.CurrentInfo.ShortDatePattern)
                End If
            Catch ex As Exception

            End Try
        End Function

        Public Shared Function log_end_time() As String
            Try
                ' An open end (Date.MaxValue) gives "". Otherwise the culture's short time pattern
                ' is always used.
                If (Web_UI_Log_Globals.Log_Date_End = Date.MaxValue) Then Return ""
                log_end_time = Web_UI_Log_Globals.Log_Date_End.ToString(DateTimeFormatInfo.CurrentInfo.ShortTimePattern)
            Catch ex As Exception

            End Try
        End Function

        Public Shared Function log_types() As String()
            ' {"None"} is returned when the distinct-type query fails.
            Dim lTypes() As String = {"None"}
            Try

                lTypes = HSDBLog.GetLog_Unique(AlvoTra.LogDatabase.enumGetLogUnique.Log_Type)
            Catch ex As Exception
            End Try
            Return lTypes
        End Function

        Public Shared Function log_type_selected() As String
            Try

                Return Web_UI_Log_Globals.Log_Type
            Catch ex As Exception
            End Try
            Return ""
        End Function

        Public Shared Function log_froms() As String()
            ' {"None"} is returned when the distinct-source query fails.
            Dim lFroms() As String = {"None"}
            Try

                lFroms = HSDBLog.GetLog_Unique(AlvoTra.LogDatabase.enumGetLogUnique.Log_From)
            Catch ex As Exception
            End Try
            Return lFroms
        End Function

        Public Shared Function log_from_selected() As String
            Try

                Return Web_UI_Log_Globals.Log_From
            Catch ex As Exception
            End Try
            Return ""
        End Function

        Public Shared Function total_log_entries() As Integer
            Try

                Return gLogSystem.GetDBLogDataMatchCountOnly
            Catch ex As Exception
            End Try
            Return 0
        End Function

        Public Shared Function min_log_date() As String
            Try

                ' min_log_date passes True here and max_log_date passes False.
                Dim d As Date = HSDBLog.GetLog_Date(True)
                ' The month is reduced by one to give a zero-based month. For example, the 5th of
                ' March in year Y becomes "Y,2,5".
                Return d.Year.ToString & "," & (d.Month - 1).ToString & "," & d.Day.ToString
            Catch ex As Exception
            End Try
            Return ""
        End Function

        Public Shared Function max_log_date() As String
            Try

                Dim d As Date = HSDBLog.GetLog_Date(False)
                Return d.Year.ToString & "," & (d.Month - 1).ToString & "," & d.Day.ToString
            Catch ex As Exception
            End Try
            Return ""
        End Function

        ''' <summary>
        ''' -1 is the first-page marker set by log_page, and start_index reports it as 0.
        ''' </summary>
        Shared Property StartIndex As Integer
        Public Shared Function start_index() As Integer
            If StartIndex = -1 Then Return 0
            Return StartIndex
        End Function

        Public Shared Function end_index() As Integer

            ' This is the exclusive end offset that log_page last computed, already clamped to the
            ' match count.
            Return EndIndex
        End Function

        Public Shared Property total_log_entries_last_div_update As Integer

        ''' <summary>
        ''' The function builds one page of filtered log rows for display, or all rows from start
        ''' when all_pages is True. It converts the page offset into a LogId, fetches the entries,
        ''' and turns device and event names into links. It also picks a colour or CSS class for
        ''' each row. The function returns Nothing on any error.
        ''' </summary>
        Public Shared Function log_page(start As Integer, Optional all_pages As Boolean = False) As Collections.Generic.List(Of lentry)
            Try

                Dim le_list As New Collections.Generic.List(Of lentry)
                Dim dt_list() As LogEntry
                Dim le As LogEntry
                Dim l_c As Integer

                ' The count of entries that match the current filters is used to clamp the page
                ' end.
                Dim total_entries As Integer = gLogSystem.GetDBLogDataMatchCountOnly
                StartIndex = start
                ' For example, with 120 matches and start 100, EndIndex becomes the smaller of 100
                ' plus the page size and 120.
                EndIndex = start + CONST_LOG_PAGE_SIZE
                If end_index() > total_entries Then EndIndex = total_entries

                ' A start of zero or below becomes -1, so the query begins at the head of the
                ' list.
                If StartIndex <= 0 Then StartIndex = -1

                ' A single entry is fetched in the display order, and its LogId becomes the
                ' reference point for offsets. An empty result makes the next line throw, and
                ' log_page then returns Nothing.
                dt_list = gLogSystem.GetDBLogDataMatch(-1, -1, 1, Not gLogOrderBottom)
                l_c = CInt(dt_list(0).LogId)
                Dim this_start_index As Integer
                If StartIndex = -1 Then
                    this_start_index = -1
                Else
                    ' The offset is turned into a LogId by stepping away from the head entry. With
                    ' head LogId 5000 and StartIndex 100, newest-first order (gLogOrderBottom
                    ' False) gives 4900 and the other order gives 5100. This treats LogIds as
                    ' consecutive.
                    this_start_index = l_c
                    If gLogOrderBottom = False Then
                        this_start_index = this_start_index - StartIndex
                    Else
                        this_start_index = this_start_index + StartIndex
                    End If
                End If
                ' all_pages asks for total_entries rows from the computed start instead of one
                ' page.
                If all_pages = True Then
                    dt_list = gLogSystem.GetDBLogDataMatch(this_start_index, -1, total_entries, Not gLogOrderBottom)
                Else
                    dt_list = gLogSystem.GetDBLogDataMatch(this_start_index, -1, CONST_LOG_PAGE_SIZE, Not gLogOrderBottom)
                End If
                For Each le In dt_list
                    Dim ls As New lentry
                    ' The short-time setting uses a fixed month/day/year 24-hour format. Otherwise
                    ' the date's default ToString for the current culture is used.
                    If (gLogShortTime = True) Then
                        ls.ltime = le.LogTime.ToString("M/dd/yyyy HH:mm:ss")
                    Else
                        ls.ltime = le.LogTime.ToString
                    End If
                    ls.ltype = le.LogType
                    ' The detailed log keeps the HTML with only scripts removed. Otherwise the
                    ' text ends up as StripHTML of the raw log text.
                    If gDetailedLog Then
                        ls.ltext = StripHTMLScript(le.LogText)
                    Else
                        ls.ltext = StripHTMLScript(le.LogText)
                        ls.ltext = StripHTML(le.LogText)
                    End If

                    ' 2018-04-11 HS 21468
                    If le.LogDevID <> 0 Then
                        ' Create link to device
                        Dim da As String
                        Dim dm As String

                        Try
                            ' Any failure while resolving the device, such as a missing device or
                            ' an empty associated list, is caught below and leaves the text
                            ' unlinked.
                            Dim hsDev As Classes.DeviceClass = GetDeviceByRef(le.LogDevID)
                            da = ""
                            dm = ""

                            ' A root device links to its own page. A child device's anchor points
                            ' to its first associated device.
                            If hsDev.HSRelationship = Enums.eRelationship.Parent_Root Then
                                ' root device
                                da = "/devices.html?refnum=" & le.LogDevID.ToString
                                dm = da
                            Else
                                da = "/devices.html?refnum=" & hsDev.HSAssociatedDevices(0).ToString
                                dm = "/devices.html?refnum=" & le.LogDevID.ToString
                            End If

                            If Not (hsDev Is Nothing) Then
                                Dim sub_name As String = DeviceName(hsDev, False, False, True)
                                Dim root_name As String = DeviceName(hsDev, True, True, False)
                                ' Both name parts are HTML-encoded inside the anchor, so names
                                ' cannot inject markup.
                                Dim fancy_link As String = "<a href='" & da & "'>" & HttpUtility.HtmlEncode(root_name) & " - " & HttpUtility.HtmlEncode(sub_name) & "</a>"

                                Dim basic_link As String = DeviceName(le.LogDevID)

                                ' Every occurrence of the plain device name in the text is
                                ' replaced. If the name is absent, the text is unchanged.
                                ls.ltext = ls.ltext.Replace(DeviceName(le.LogDevID), fancy_link)

                            End If

                        Catch ex As Exception    ' hsDevice couldn't be found for whatever reason, don't insert the link.
                        End Try
                    End If

                    If le.LogEventID <> 0 Then
                        ' Create link to event
                        Dim ea As String
                        Dim evn As String = EventName(le.LogEventID)
                        ' No link is made when the event name is empty. Otherwise every occurrence
                        ' of the name in the text becomes an anchor to that event.
                        If Not StringIsNullOrEmpty(evn) Then
                            ea = "/events.html?ref=" & le.LogEventID.ToString & "&subpage=event.html"
                            Dim fancy_link As String = "<a href='" & ea & "'>" & HttpUtility.HtmlEncode(evn) & "</a>"
                            ls.ltext = ls.ltext.Replace(evn, fancy_link)
                        End If
                    End If

                    ls.lfrom = le.LogFrom
                    ' The warning check runs second, so a type that counts as both error and
                    ' warning ends up orange.
                    If CheckLogError(le.LogType) = True Then
                        ls.lstyle = "#FF0000"
                    End If
                    If CheckLogWarning(le.LogType) = True Then
                        ls.lstyle = "#D58000"
                    End If

                    ' A colour stored on the entry overrides everything. Without one, the filter
                    ' result replaces the error or warning colour unless the filter returns plain
                    ' black.
                    If StringIsNullOrEmpty(le.LogStyleColor) Then
                        ' make sure that log filter still applied properly even if called from internal log event
                        ' this also makes sure that Internal/Scheduler events pass through the log filter with the proper style applied
                        Dim style As String = gLogSystem.ApplyFilters(le)
                        If Not style = "#000000" Then
                            ls.lstyle = style
                        End If
                    Else
                        ls.lstyle = le.LogStyleColor
                    End If
                    ' Rows left without any style default to black.
                    If String.IsNullOrEmpty(ls.lstyle) Then
                        ls.lstyle = "#000000"
                    End If
                    ' A value starting with "#" is treated as a colour. Any other non-empty value
                    ' is treated as a CSS class name.
                    If ls.lstyle.StartsWith("#") Then
                        ls.lstyle_is_color = True
                    ElseIf (Not ls.lstyle = "") Then
                        ls.lstyle_is_class = True
                    End If

                    le_list.Add(ls)

                Next

                Return le_list

            Catch ex As Exception
            End Try
            ' The catch discards any partly built list, so callers receive Nothing rather than
            ' some of the rows.
            Return Nothing
        End Function

        Shared Property camera_id() As String

        Shared Function camera_id_to_name(id As String) As String
            Try

                ' Without a camera access object the name lookup is skipped and "" is returned.
                ' Exceptions also yield "".
                If HST_Server.FoscamAccess IsNot Nothing Then
                    Return HST_Server.FoscamAccess.CameraName(id)
                End If
            Catch
            End Try
            Return ""
        End Function

        Public Shared Function camera_id_to_model(camid As String) As String
            Try

                ' Each list entry is a DictionaryEntry whose Value is a camera description. The
                ' first camera whose MAC equals camid gives the model. No match, or a missing
                ' camera access object (the exception is caught), returns "".
                If HST_Server.FoscamAccess.CamList.Count > 0 Then
                    For Each entry As Object In HST_Server.FoscamAccess.CamList
                        Dim dictEntry As DictionaryEntry = CType(entry, DictionaryEntry)
                        Dim cam As VELBEVAN.FoscamFinder.CamDesc = dictEntry.Value
                        If cam.CamMAC = camid Then
                            Return cam.CamModel.ToString
                        End If
                    Next

                End If

            Catch
            End Try
            Return ""

        End Function

        Shared Property camera_name() As String

    End Class

End Module
End Namespace
