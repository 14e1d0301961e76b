' Builds the device data that web pages read: a two-level location grouping of devices, a sorted
' per-session device list, lookups by ref, a choice of primary feature, formatted type and
' relationship text, and bulk-edit check state. Most methods read the shared SessionsList entry
' for current_session, whose Devices list is filled by devices(). Until that has run, fast lookups
' such as device_by_ref and devices_to_show find nothing and fall back to building a single device
' or returning defaults. gHideDevices controls whether hidden devices and features are filtered
' out. Nearly every method swallows exceptions and returns an empty or default value instead of
' throwing.
Imports System.Collections.Concurrent
Imports Scheduler
Imports HomeSeerAPI

Namespace SyvoNia
Partial Module Global_UtilsHS4
    Partial Public Class functions

        ''' <summary>
        ''' Returns an outer map keyed by HSLocation2 whose inner maps are keyed by HSLocation, each
        ''' holding a list of device_item. Both levels are sorted by the default string comparer.
        ''' Root devices carry their associated features as children, while standalone and unset
        ''' devices are added without children. If an exception occurs the loop stops, the message
        ''' goes to the console, and whatever was grouped so far is still returned.
        ''' </summary>
        Public Shared Function devices_with_locations() As SortedDictionary(Of String, SortedDictionary(Of String, List(Of device_item)))
            Dim s As New SortedDictionary(Of String, SortedDictionary(Of String, List(Of device_item)))
            Try
                Dim coll_done As New List(Of Integer)
                ' Walks every entry in DeviceListSync, and entries whose value is Nothing are
                ' skipped.
                For Each kvp As DictionaryEntry In DeviceListSync
                    Dim dc As Scheduler.Classes.DeviceClass = kvp.Value
                    If dc Is Nothing = False Then
                        Dim di_item As New device_item()
                        Dim loc As String = ""
                        Dim loc2 As String = ""
                        Dim add_it As Boolean = False
                        If dc.HSRelationship = HomeSeerAPI.Enums.eRelationship.Parent_Root Then
                            di_item.ref = dc.HSRef
                            di_item.name = dc.HSName
                            ' Only associated refs that GetDeviceByRef resolves become children;
                            ' unresolved refs are dropped without notice.
                            If dc.HSAssociatedDevices Is Nothing = False AndAlso dc.HSAssociatedDevices.Count > 0 Then
                                For Each cd As Integer In dc.HSAssociatedDevices
                                    Dim cdc As Scheduler.Classes.DeviceClass = GetDeviceByRef(cd)
                                    If cdc Is Nothing = False Then
                                        Dim c_item As New device_item()
                                        c_item.ref = cdc.HSRef
                                        c_item.name = cdc.HSName
                                        di_item.children.Add(c_item)
                                    End If
                                Next
                            End If
                            ' An empty location is grouped under "Blank"; for example a root with
                            ' HSLocation2 "" and HSLocation "Kitchen" ends up in
                            ' s("Blank")("Kitchen").
                            loc = dc.HSLocation2
                            If loc = "" Then loc = "Blank"
                            loc2 = dc.HSLocation
                            If loc2 = "" Then loc2 = "Blank"
                            add_it = True
                        ElseIf dc.HSRelationship = HomeSeerAPI.Enums.eRelationship.Child Then
                            ' Child features are not listed on their own here, because they appear
                            ' in their root's children list when the root names them in
                            ' HSAssociatedDevices.
                            Continue For
                        ElseIf dc.HSRelationship = HomeSeerAPI.Enums.eRelationship.Standalone Or dc.HSRelationship = HomeSeerAPI.Enums.eRelationship.Not_Set Then
                            di_item.ref = dc.HSRef
                            di_item.name = dc.HSName
                            loc = dc.HSLocation2
                            If loc = "" Then loc = "Blank"
                            loc2 = dc.HSLocation
                            If loc2 = "" Then loc2 = "Blank"
                            add_it = True
                        Else
                            ' Any other relationship value is recorded in coll_done, and add_it
                            ' stays False, so that device is not grouped.
                            coll_done.Add(dc.HSRef)
                        End If

                        If add_it Then
                            ' There are three cases: both keys exist, so the item is appended;
                            ' only the outer key exists, so a new inner list is added; or neither
                            ' exists, so a new inner map is created holding a one-item list.
                            If s.ContainsKey(loc) Then
                                If s(loc).ContainsKey(loc2) Then
                                    s(loc)(loc2).Add(di_item)
                                Else
                                    Dim ss = New SortedDictionary(Of String, List(Of device_item))
                                    Dim sl = New List(Of device_item)
                                    sl.Add(di_item)
                                    s(loc).Add(loc2, sl)
                                End If
                            Else
                                Dim ss As New SortedDictionary(Of String, List(Of device_item))
                                Dim sl As New List(Of device_item)
                                sl.Add(di_item)
                                ss.Add(loc2, sl)
                                s.Add(loc, ss)
                            End If
                        End If

                    End If
                Next
            Catch ex As Exception
                ' The exception ends the grouping early, but the partly filled map is still
                ' returned below.
                Console.WriteLine("Error in devices_with_locations:  " & ex.Message)
            End Try
            Return s
        End Function
        ''' <summary>
        ''' Only raises the shared CancelBuildDeviceList flag; a build in progress stops only if it
        ''' checks that flag.
        ''' </summary>
        Public Shared Sub cancel_devices()
            CancelBuildDeviceList = True
        End Sub
        ''' <summary>
        ''' Rebuilds the current session's device list with BuildDeviceList, stores it and the
        ''' feature total on the SessionItem, sorts it in place and returns it. Sort codes are 0/1
        ''' for name ascending/descending, 2/3 for location2, 4/5 for location and 6/7 for
        ''' last_change. Any other code keeps build order. Any failure clears DevicesBuilding and
        ''' returns an empty list.
        ''' </summary>
        Public Shared Function devices(ByVal sort As Integer, ByVal do_primary As Boolean) As List(Of device)
            Try
                Dim total_devices_features As Integer
                Dim dev_list As List(Of device)
                Dim s_item As SessionItem = Nothing
                Try
                    ' Marks the session as building before the work starts. On a session's first
                    ' call the entry does not exist yet, the indexer throws, and the flag is
                    ' simply not set for this build.
                    SessionsList(current_session).DevicesBuilding = True
                Catch ex As Exception

                End Try
                Dim sw As New Stopwatch()
                sw.Start()

                ' An existing session item is reused; otherwise a new one is added to SessionsList
                ' before building, so that the later indexer lookups find it.
                If (SessionsList.TryGetValue(current_session, s_item)) Then
                    dev_list = BuildDeviceList(state, True, current_session, do_primary, total_devices_features)
                    s_item.LastAccessed = Date.Now
                    s_item.Devices = dev_list
                Else
                    s_item = New SessionItem()
                    s_item.LastAccessed = Date.Now
                    SessionsList.TryAdd(current_session, s_item)
                    dev_list = BuildDeviceList(state, True, current_session, do_primary, total_devices_features)
                    s_item.Devices = dev_list
                End If
                sw.Stop()

                ' Logs the build duration in milliseconds.
                Console.WriteLine("Devices Build Time: " & sw.ElapsedMilliseconds.ToString)
                Try
                    SessionsList(current_session).DevicesBuilding = False
                Catch ex As Exception

                End Try

                ' This is outside the inner Try blocks, so a missing session here falls through to
                ' the outer Catch, which returns an empty list.
                SessionsList(current_session).TotalDevicesFeatures = total_devices_features
                Select Case sort
                    Case 0
                        ' Devices whose filter_match_root is False move toward the end, and among
                        ' matching devices a Nothing name sorts first. For example, matching names
                        ' "b", Nothing and "a" come out as Nothing, "a", "b".
                        s_item.Devices.Sort(Function(x As device, y As device)
                                                If Not x.filter_match_root Then
                                                    Return 1
                                                ElseIf Not y.filter_match_root Then
                                                    Return -1
                                                ElseIf x.name Is Nothing AndAlso y.name Is Nothing Then
                                                    Return 0
                                                ElseIf x.name Is Nothing Then
                                                    Return -1
                                                ElseIf y.name Is Nothing Then
                                                    Return 1
                                                Else
                                                    Return x.name.CompareTo(y.name)
                                                End If
                                            End Function)
                    Case 1
                        ' This is the same comparer as case 0 with the operands swapped for
                        ' descending names. Nothing names still sort first, because their checks
                        ' come before the swap.
                        s_item.Devices.Sort(Function(x As device, y As device)
                                                If Not x.filter_match_root Then
                                                    Return 1
                                                ElseIf Not y.filter_match_root Then
                                                    Return -1
                                                ElseIf x.name Is Nothing AndAlso y.name Is Nothing Then
                                                    Return 0
                                                ElseIf x.name Is Nothing Then
                                                    Return -1
                                                ElseIf y.name Is Nothing Then
                                                    Return 1
                                                Else
                                                    Return y.name.CompareTo(x.name)
                                                End If
                                            End Function)
                    Case 2
                        ' Same filter-first and Nothing-first rule, ordered by location2
                        ' ascending.
                        s_item.Devices.Sort(Function(x As device, y As device)
                                                If Not x.filter_match_root Then
                                                    Return 1
                                                ElseIf Not y.filter_match_root Then
                                                    Return -1
                                                ElseIf x.location2 Is Nothing AndAlso y.location2 Is Nothing Then
                                                    Return 0
                                                ElseIf x.location2 Is Nothing Then
                                                    Return -1
                                                ElseIf y.location2 Is Nothing Then
                                                    Return 1
                                                Else
                                                    Return x.location2.CompareTo(y.location2)
                                                End If
                                            End Function)
                    Case 3
                        ' Descending by location2, with the Nothing-first rule unchanged.
                        s_item.Devices.Sort(Function(x As device, y As device)
                                                If Not x.filter_match_root Then
                                                    Return 1
                                                ElseIf Not y.filter_match_root Then
                                                    Return -1
                                                ElseIf x.location2 Is Nothing AndAlso y.location2 Is Nothing Then
                                                    Return 0
                                                ElseIf x.location2 Is Nothing Then
                                                    Return -1
                                                ElseIf y.location2 Is Nothing Then
                                                    Return 1
                                                Else
                                                    Return y.location2.CompareTo(x.location2)
                                                End If
                                            End Function)
                    Case 4
                        ' Same rule, ordered by location ascending.
                        s_item.Devices.Sort(Function(x As device, y As device)
                                                If Not x.filter_match_root Then
                                                    Return 1
                                                ElseIf Not y.filter_match_root Then
                                                    Return -1
                                                ElseIf x.location Is Nothing AndAlso y.location Is Nothing Then
                                                    Return 0
                                                ElseIf x.location Is Nothing Then
                                                    Return -1
                                                ElseIf y.location Is Nothing Then
                                                    Return 1
                                                Else
                                                    Return x.location.CompareTo(y.location)
                                                End If
                                            End Function)
                    Case 5
                        ' Descending by location, with the Nothing-first rule unchanged.
                        s_item.Devices.Sort(Function(x As device, y As device)
                                                If Not x.filter_match_root Then
                                                    Return 1
                                                ElseIf Not y.filter_match_root Then
                                                    Return -1
                                                ElseIf x.location Is Nothing AndAlso y.location Is Nothing Then
                                                    Return 0
                                                ElseIf x.location Is Nothing Then
                                                    Return -1
                                                ElseIf y.location Is Nothing Then
                                                    Return 1
                                                Else
                                                    Return y.location.CompareTo(x.location)
                                                End If
                                            End Function)
                    Case 6
                        ' Oldest last_change first; filter_match_root is ignored for these two
                        ' sort codes.
                        s_item.Devices.Sort(Function(x As device, y As device) x.last_change.CompareTo(y.last_change))
                    Case 7
                        ' Newest last_change first.
                        s_item.Devices.Sort(Function(x As device, y As device) y.last_change.CompareTo(x.last_change))
                End Select
                Return dev_list
            Catch
                ' Resets the building flag so the session is not left looking busy after a failed
                ' build.
                Dim err_item As SessionItem = Nothing
                If SessionsList.TryGetValue(current_session, err_item) Then err_item.DevicesBuilding = False
            End Try
            Return New List(Of device)
        End Function
        ''' <summary>
        ''' Returns False only when hiding is on and the device is marked hidden with no children,
        ''' or with every child also hidden. Otherwise it returns True, including when the ref is
        ''' not in the session list. For example, a hidden device whose children are one hidden and
        ''' one visible feature still shows. A non-numeric ref or a missing session is caught and
        ''' yields True.
        ''' </summary>
        Public Shared Function devices_to_show(ByVal sref As String) As Boolean
            Try
                ' The conversion runs before the gHideDevices check, so a bad ref always reaches
                ' the Catch and the final Return True.
                Dim d_ref As Integer = Convert.ToInt32(sref)
                Dim matching As Boolean = False
                If Not gHideDevices Then
                    Return True
                End If
                ' A linear scan of the cached session list, where the first device with this ref
                ' decides the result.
                For Each d As device In SessionsList(current_session).Devices
                    If d.ref = d_ref Then
                        If d.marked_hidden Then
                            If d.children.Count = 0 Then Return False
                            For Each c As child In d.children
                                If Not c.marked_hidden Then
                                    Return True
                                End If
                            Next
                            Return False
                        End If
                    End If
                Next
            Catch ex As Exception
            End Try
            Return True
        End Function
        ''' <summary>
        ''' Looks first in the session's cached Devices, then falls back to building the device
        ''' directly. It returns a blank device rather than Nothing when both fail.
        ''' </summary>
        Public Shared Function device_by_ref(ByVal ref As String) As device
            Try
                Dim d_ref As Integer = Convert.ToInt32(ref)
                For Each d As device In SessionsList(current_session).Devices
                    If d.ref = d_ref Then
                        Return d
                    End If
                Next
            Catch
            End Try
            Try
                ' Reached when the ref is not cached, is not numeric, or the session is missing.
                Return device_by_ref_slow(ref)
            Catch
            End Try
            Return New device()
        End Function
        ''' <summary>
        ''' Builds one device straight from its DeviceClass via BuildSingleDevice, and the feature
        ''' count it produces is discarded. A blank device is returned for a non-numeric or unknown
        ''' ref, or when the build returns Nothing.
        ''' </summary>
        Public Shared Function device_by_ref_slow(ByVal ref As String) As device
            Try
                Dim d_ref As Integer = Convert.ToInt32(ref)
                Dim DevValue As Scheduler.Classes.DeviceClass = GetDeviceByRef(d_ref)
                Dim total_devices_features As Integer
                If Not DevValue Is Nothing Then
                    Dim dev As device = BuildSingleDevice(DevValue, False, "", total_devices_features)
                    If Not dev Is Nothing Then Return dev
                End If
            Catch
            End Try
            Return New device()
        End Function
        ''' <summary>
        ''' Returns the feature with child_ref from the device's children. If none matches, it
        ''' returns a child copied from the device itself, so the device stands in as its own
        ''' feature. For example, asking device 10 with children 11 and 12 for feature 13 gives a
        ''' child with ref 10.
        ''' </summary>
        Public Shared Function feature_by_device(ByVal device_ref As String, child_ref As String) As child
            Dim d As device = device_by_ref(device_ref)
            Dim c As child
            Try

                If d Is Nothing = False Then
                    Dim c_ref As Integer = Convert.ToInt32(child_ref)
                    For Each ch As child In d.children
                        If ch.ref = c_ref Then
                            Return ch
                        End If
                    Next
                End If
            Catch
            End Try
            c = New child()
            c.ref = d.ref
            c.name = d.name
            c.location = d.location
            c.location2 = d.location2
            c.filter_match_child = d.filter_match_root
            Return c
        End Function
        ''' <summary>
        ''' Picks the ref a page should treat as a device's main control. It returns 0 for an
        ''' unknown ref, for a thermostat API device or a Device_Type of 8, or on error.
        ''' </summary>
        Public Shared Function FindBestPrimaryFeature(ByVal source_ref As Integer) As Integer
            Try
                Dim dc As Scheduler.Classes.DeviceClass = GetDeviceByRef(source_ref)
                If dc Is Nothing Then Return 0

                If dc.HSDeviceType.Device_API = DeviceTypeInfo_m.DeviceTypeInfo.eDeviceAPI.Thermostat Or
                        dc.HSDeviceType.Device_Type = 8 Then Return 0
                Dim ccl As List(Of CAPI.CAPIControl)


                Dim found_ref As Integer
                Dim checked_ref As Integer
                ' Feature scanning happens only for a Parent_Root that has associated devices;
                ' otherwise only the version fallback further down applies.
                If dc.HSAssociatedDevices Is Nothing = False AndAlso
                        dc.HSAssociatedDevices.Count > 0 And
                        dc.HSRelationship = HomeSeerAPI.Enums.eRelationship.Parent_Root Then
                    'does the device itself have ccl?
                    ccl = CAPIGetAllControls(dc.HSRef, True)
                    ' A root that has controls of its own is preferred over all of its features.
                    If ccl.Count > 0 Then
                        Return dc.HSRef
                    End If
                    For Each fr As Integer In dc.HSAssociatedDevices
                        Dim tdc As Scheduler.Classes.DeviceClass = GetDeviceByRef(fr)
                        If Not tdc Is Nothing Then
                            ' Hidden features are skipped only while gHideDevices is set.
                            If tdc.dvMISC_Check(HomeSeerAPI.Enums.dvMISC.HIDDEN) And gHideDevices Then
                                Continue For
                            End If
                            ' Remembers the first visible feature as the last-resort answer.
                            If checked_ref = 0 Then
                                checked_ref = fr
                            End If
                            ' This fixed API, type and subtype combination is returned at once,
                            ' before its controls are even looked at.
                            If tdc.HSDeviceType.Device_API = 513 And
                                    tdc.HSDeviceType.Device_Type = 32 And
                                    tdc.HSDeviceType.Device_SubType = 14 Then
                                Return tdc.HSRef
                            End If
                            ccl = CAPIGetAllControls(tdc.HSRef, True)
                            ' A feature wins at once if any control is used for on, off or color,
                            ' or is labelled "on" or "off" in any case. A feature with other
                            ' controls only sets found_ref, and a later such feature overwrites
                            ' it.
                            If ccl.Count > 0 Then
                                'we have one or more controls
                                For Each cc As CAPI.CAPIControl In ccl
                                    If cc.ControlUse = ePairControlUse._On Or
                                    cc.ControlUse = ePairControlUse._Off Then
                                        Return tdc.HSRef
                                    ElseIf cc.ControlUse = ePairControlUse._ColorControl Then
                                        Return tdc.HSRef
                                    Else
                                        If cc.Label.ToLower = "on" Or
                                                cc.Label.ToLower = "off" Then
                                            Return tdc.HSRef
                                        End If
                                    End If
                                Next
                                'if we get here then that is best possible
                                found_ref = tdc.HSRef
                            End If
                        End If
                    Next

                    ' This second pass runs only when the first pass made no immediate return. A
                    ' visible feature whose type text contains one of the four phrases and has
                    ' status pairs wins, even over found_ref.
                    For Each fr As Integer In dc.HSAssociatedDevices
                        'second chance
                        Dim tdc As Scheduler.Classes.DeviceClass = GetDeviceByRef(fr)
                        If Not tdc Is Nothing Then
                            If tdc.dvMISC_Check(HomeSeerAPI.Enums.dvMISC.HIDDEN) And gHideDevices Then
                                Continue For
                            End If
                            If tdc.HSDevice_Type_String.ToLower.Contains("notification") Or
                                tdc.HSDevice_Type_String.ToLower.Contains("door lock") Or
                                tdc.HSDevice_Type_String.ToLower.Contains("motion sensor") Or
                                tdc.HSDevice_Type_String.ToLower.Contains("home security") Then
                                Dim vsp As VSVGPairs.VSPair() = tdc.VSPairs.GetStatusPairs()
                                If vsp IsNot Nothing AndAlso vsp.Count > 0 Then
                                    Return tdc.HSRef
                                End If
                            End If
                        End If
                    Next

                End If
                ' With no feature holding controls, a device whose Version is below 4 returns its
                ' own ref if it has controls or status pairs, or if no visible feature was seen.
                ' Otherwise checked_ref is returned, which is 0 when nothing qualified. For
                ' example, a standalone device with Version 3 returns its own ref, while one with
                ' Version 4 returns 0.
                If found_ref = 0 Then
                    'special case for legacy devices
                    If dc.Version < 4 Then
                        Dim vsp As VSVGPairs.VSPair()
                        ccl = CAPIGetAllControls(dc.HSRef, True)
                        vsp = dc.VSPairs.GetStatusPairs

                        If ccl IsNot Nothing AndAlso ccl.Count > 0 Or (vsp IsNot Nothing AndAlso vsp.Count > 0) Then
                            Return dc.HSRef
                        ElseIf checked_ref = 0 Then
                            Return dc.HSRef
                        End If
                    End If
                    Return checked_ref
                Else
                    Return found_ref
                End If
            Catch
            End Try
            Return 0
        End Function
        ''' <summary>
        ''' Converts the ref and passes the GetDeviceByRef result straight back. A non-numeric ref
        ''' gives Nothing.
        ''' </summary>
        Public Shared Function deviceclass_by_ref(ByVal ref As String) As Scheduler.Classes.DeviceClass
            Try
                Dim d_ref As Integer = Convert.ToInt32(ref)
                Return GetDeviceByRef(d_ref)

            Catch
            End Try
            Return Nothing
        End Function
        ''' <summary>
        ''' Returns DisplayIndex as text. An unknown ref throws on DevValue, and that case, like a
        ''' non-numeric ref, yields "".
        ''' </summary>
        Public Shared Function device_priority_order(ByVal ref As String) As String
            Try
                Dim d_ref As Integer = Convert.ToInt32(ref)
                Dim DevValue As Scheduler.Classes.DeviceClass = GetDeviceByRef(d_ref)
                Return DevValue.DisplayIndex.ToString


            Catch
            End Try
            Return ""
        End Function
        ''' <summary>
        ''' Converts the legacy HSDeviceType with ToModernType and returns "Api " plus the ApiType,
        ''' followed by any subtype text. Type values 16, 17, 32 and 256 render SubType through
        ''' their named enums, whatever the ApiType. Only when none of these match and ApiType is
        ''' 512 is Type rendered as EDeviceType, followed by the raw SubType. In every other case
        ''' the text is the ApiType with a trailing space. A bad or unknown ref yields "".
        ''' </summary>
        Public Shared Function device_type_formatted(ByVal ref As String) As String
            Try
                Dim d_ref As Integer = Convert.ToInt32(ref)
                Dim DevValue As Scheduler.Classes.DeviceClass = GetDeviceByRef(d_ref)
                Dim s = ""
                Dim sVal As HomeSeer.PluginSdk.Devices.Identification.TypeInfo
                sVal = HomeSeerUtil.PluginLegacyTypeUtil.ToModernType(DevValue.HSDeviceType)
                Dim DevTypeInfo As HomeSeer.PluginSdk.Devices.Identification.EFeatureType = sVal.Type
                Dim SubType As String = ""

                If sVal.Type = 16 Then
                    Dim st As HomeSeer.PluginSdk.Devices.Identification.EThermostatStatusFeatureSubType = sVal.SubType
                    SubType = "SubType " & st.ToString
                Else
                    If sVal.Type = 17 Then
                        Dim st As HomeSeer.PluginSdk.Devices.Identification.EThermostatControlFeatureSubType = sVal.SubType
                        SubType = "SubType " & st.ToString
                    Else
                        If sVal.Type = 32 Then
                            Dim st As HomeSeer.PluginSdk.Devices.Identification.EMediaFeatureSubType = sVal.SubType
                            SubType = "SubType " & st.ToString
                        Else
                            If sVal.Type = 256 Then
                                Dim st As HomeSeer.PluginSdk.Devices.Identification.EEnergyFeatureSubType = sVal.SubType
                                SubType = "SubType " & st.ToString
                            Else
                                If sVal.ApiType = 512 Then
                                    Dim st As HomeSeer.PluginSdk.Devices.Identification.EDeviceType = sVal.Type

                                    SubType = "Type " & st.ToString
                                    SubType = SubType & " SubType " & sVal.SubType.ToString
                                End If
                            End If
                        End If
                    End If
                End If
                s = "Api " & sVal.ApiType.ToString & " " & SubType
                Return s
            Catch
            End Try
            Return ""
        End Function
        ''' <summary>
        ''' Returns the relationship enum name, with Child and Parent_Root given friendlier labels
        ''' and other names such as Standalone left as they are. A bad or unknown ref returns
        ''' "Unknown".
        ''' </summary>
        Public Shared Function device_relationship_formatted(ByVal ref As String) As String
            Try
                Dim d_ref As Integer = Convert.ToInt32(ref)
                Dim DevValue As Scheduler.Classes.DeviceClass = GetDeviceByRef(d_ref)
                Dim re As String = DevValue.HSRelationship.ToString
                If re = "Child" Then re = "Feature (Child)"
                If re = "Parent_Root" Then re = "Device (Root)"
                Return re

            Catch
                Return "Unknown"
            End Try
        End Function
        ''' <summary>
        ''' Lists associated devices as "name (ref)" separated by commas, skipping refs below 1; for
        ''' example, refs 5, 0 and 7 give "A (5), B (7)". An unknown device makes the
        ''' null-conditional comparison not true, so "" is returned, as it is for a device with no
        ''' associations or on error.
        ''' </summary>
        Public Shared Function device_associated_devices_formatted(ByVal ref As String) As String
            Try
                Dim d_ref As Integer = Convert.ToInt32(ref)
                Dim DevValue As Scheduler.Classes.DeviceClass = GetDeviceByRef(d_ref)
                If DevValue?.HSAssociatedDevices_Count > 0 Then

                    Dim s As String = ""
                    For Each d As Integer In DevValue.HSAssociatedDevices

                        If d < 1 Then
                            Continue For
                        End If


                        ' An empty accumulated string marks the first entry, which is written
                        ' without a leading separator.
                        If String.IsNullOrEmpty(s.Trim) Then
                            s = DeviceName(d) & " (" & d.ToString & ")"
                        Else
                            s &= ", " & DeviceName(d) & " (" & d.ToString & ")"
                        End If
                    Next
                    Return s
                End If


            Catch
            End Try
            Return ""
        End Function
        ''' <summary>
        ''' Hands back the shared Web_Server.gRegDeviceIncLinks dictionary itself, so callers see
        ''' and can change the live registration map.
        ''' </summary>
        Public Shared Function device_inc_pages() As Dictionary(Of String, HomeSeerAPI.WebPageDesc)
            Return Web_Server.gRegDeviceIncLinks
        End Function
        ''' <summary>
        ''' Takes the session key explicitly rather than using current_session. It returns "checked"
        ''' when the number of checked refs equals the number of devices plus all their child_count
        ''' values. For example, three devices with 2, 0 and 1 children need 6 checked refs. A
        ''' missing session returns "".
        ''' </summary>
        Public Shared Function bulk_edit_all_checked(ByVal session_storage As String) As String
            Try
                Dim tot_items As Integer
                For Each d As device In SessionsList(session_storage).Devices
                    tot_items += d.child_count
                Next
                tot_items += SessionsList(session_storage).Devices.Count
                If tot_items = SessionsList(session_storage).checkedDevices.Count Then
                    Return "checked"
                End If
            Catch
            End Try
            Return ""
        End Function
        ''' <summary>
        ''' Returns "checked" when this ref is in the session's checkedDevices; a bad ref or a
        ''' missing session returns "".
        ''' </summary>
        Public Shared Function bulk_device_checked(ByVal sref As String, ByVal session_storage As String) As String
            Try
                Dim d_ref As Integer = Convert.ToInt32(sref)
                If SessionsList(session_storage).checkedDevices.Contains(d_ref) Then Return "checked"

            Catch
            End Try
            Return ""
        End Function

    End Class
End Module
End Namespace
