' Builds the data that page templates use: a Scriban template context exposing the members of the
' functions type, and a list of root devices with their features, each flagged against the user's
' current filters. BuildDeviceList walks the root device list returned by DV_Request and hands
' each root to BuildSingleDevice. BuildSingleDevice copies names, status, image, controls and type
' info, and orders the features by display index. FilterMatch combines location, category,
' live-search and stored filter terms, and CheckFilterMatchEquals evaluates one "key=value" term.
' The filter code reads selection state held on functions, so that state must be set before a
' filtered list is built.
Imports System.Reflection
Imports Scriban
Imports Scriban.Runtime
Imports HomeSeer.PluginSdk.Devices.Identification
Imports HomeSeerAPI
Imports HomeSeerUtil
Imports Microsoft.VisualBasic.CompilerServices

Imports Scheduler
Imports Scheduler.Classes
Imports Scheduler.Classes.Model.Devices

Namespace SyvoNia
Partial Module Global_UtilsHS4

    ''' <summary>
    ''' Checked on every pass of the BuildDeviceList loop. When it is set, the build returns the
    ''' devices gathered so far and clears the flag, so the next build runs in full.
    ''' </summary>
    Private CancelBuildDeviceList As Boolean


    ''' <summary>
    ''' Stores the request state on the shared functions type, so each call replaces the previous
    ''' value. It then imports that type's members into a ScriptObject and pushes it as the
    ''' template's global scope. On any exception the error goes to the console and Nothing is
    ''' returned, so callers must handle a missing context.
    ''' </summary>
    Public Function GetDefautlTemplate(ByRef state As StateObject) As TemplateContext

        Try
            ' Init runs only once, the first time Initialized is still False.
            If functions.Initialized = False Then functions.Init()
            functions.state = state

            If Not state Is Nothing AndAlso Not state.hdrs Is Nothing Then
                ' Headers arrive as raw "Name: value" lines. The match ignores case and leading
                ' spaces, and the last matching line wins. If no header matches, user_agent keeps
                ' the value from an earlier call.
                For Each h As String In state.hdrs
                    If h.ToLower.Trim.StartsWith("user-agent") Then
                        ' Takes the text after the first colon, so "User-Agent: abc/1.0 (x:y)"
                        ' gives "abc/1.0 (x:y)".
                        functions.user_agent = h.Substring(h.IndexOf(":") + 1).Trim
                    End If
                Next
            End If

            Dim so As New ScriptObject()
            Dim templateContext As New TemplateContext()
            so.Import(GetType(functions))

            templateContext.PushGlobal(so)

            Return templateContext
        Catch ex As Exception
            Console.WriteLine("Error creating template context: " & ex.Message)
        End Try

        Return Nothing
    End Function

    ''' <summary>
    ''' This one is a stand alone, it con not rely on any other functions in Global Utils is it will be called by some
    ''' of the dll functions as in IAction
    ''' </summary>
    ''' <param name="ObjectRef"></param>
    ''' <param name="ObjType"></param>
    ''' <param name="ProcName"></param>
    ''' <param name="UseCallType"></param>
    ''' <param name="arg"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function CallByNameLocal(ByVal ObjectRef As Object, ByVal ObjType As Type, ByVal ProcName As String, ByVal UseCallType As Microsoft.VisualBasic.CallType, ByVal arg() As Object) As Object

        ' With no instance, the method is looked up on ObjType, which allows shared methods to be
        ' called. GetMethod matches by name only, so an overloaded name throws
        ' AmbiguousMatchException. An unknown name leaves Nothing, and the Invoke call then
        ' throws.
        If UseCallType = CallType.Method Then
            Dim os As Type
            If ObjectRef Is Nothing Then
                os = ObjType
            Else
                os = ObjectRef.GetType
            End If
            Dim myMethodInfo As MethodInfo = os.GetMethod(ProcName)
            Return myMethodInfo.Invoke(ObjectRef, arg)
        ElseIf UseCallType = CallType.Set Then
            ' Set and Get go through the Visual Basic late-binding runtime, which resolves
            ' properties and fields by name and passes arg as the value or indexes. Any other
            ' CallType falls through and returns Nothing.
            LateBinding.LateSet(ObjectRef, ObjType, ProcName, arg, Nothing)
            Return Nothing
        ElseIf UseCallType = CallType.Get Then
            Return LateBinding.LateGet(ObjectRef, ObjType, ProcName, arg, Nothing, Nothing)
        End If
        Return Nothing
    End Function

    ''' <summary>
    ''' Categories selected on functions take precedence over filter_list. When any are selected,
    ''' filter_list is ignored. The selected names are compared case-sensitively, while device
    ''' categories are lowercased before they are compared with filter_list, so filter_list items
    ''' must already be lowercase. With neither filter set the result is True, and an exception
    ''' gives False.
    ''' </summary>
    Private Function CheckDeviceInSelectedCategory(dv As DeviceClass, filter_list As List(Of String)) As Boolean
        Try
            Dim dev_cats() As String = gCategories.GetCategoriesForDevice(dv.HSRef)

            If functions.selected_category.Count > 0 Then
                If dev_cats Is Nothing Then Return False
                For Each cat As String In functions.selected_category
                    If dev_cats.Contains(cat) Then Return True
                Next
                Return False
            ElseIf Not filter_list Is Nothing AndAlso filter_list.Count > 0 Then
                If dev_cats Is Nothing Then Return False
                For Each c As String In dev_cats
                    ' Reassigning the loop variable only lowercases the local copy; the category
                    ' array is unchanged.
                    c = c.ToLower
                    For Each item As String In filter_list
                        If c = item Then Return True
                    Next
                Next
                Return False
            End If

            Return True 'no filter set return true

        Catch ex As Exception
        End Try

        Return False
    End Function

    ''' <summary>
    ''' An empty list means no restriction and matches everything. Otherwise the comparison is a
    ''' case-insensitive whole-string match. A null list or string throws, and the catch turns that
    ''' into False.
    ''' </summary>
    Private Function CheckStringListContains(source_list As List(Of String), check_string As String) As Boolean

        Try
            If source_list.Count = 0 Then Return True

            For Each item As String In source_list
                If item.ToLower = check_string.ToLower Then Return True
            Next

            Return False
        Catch ex As Exception

        End Try
        Return False
    End Function

    ''' <summary>
    ''' Decides whether a device passes two groups of filters. The location group covers location,
    ''' location2 and selected categories. The other group covers the live search and the stored
    ''' filter terms, joined by OR unless "any=AND" is present. gs is always True, so the "= gs"
    ''' tests are plain True checks. Paths that reach no Return, and exceptions, fall through to
    ''' True.
    ''' </summary>
    Private Function FilterMatch(ByRef dv As DeviceClass, session_storage As String) As Boolean

        Dim gs As Boolean = True

        Try

            Dim location_filter_match As Boolean
            Dim has_wrong_location_filter As Boolean
            Dim other_filter_match As Boolean
            Dim has_other_filter As Boolean
            Dim has_live_filter As Boolean
            Dim live_filter_match As Boolean

            Dim category_filters As New List(Of String)
            ' Gathers "category=value" terms from the stored filters, with the value lowercased.
            ' "Category=Lights" gives "lights". Only the second piece after Split is kept, so
            ' "category=a=b" gives "a".
            If functions.selected_filter(False).Count > 0 Then
                For Each cf As String In functions.selected_filter(False)
                    If cf.Contains("=") Then
                        Dim cf_split() As String = cf.Split(New Char() {"="c})
                        Dim cf_text As String = cf_split(0)
                        If cf_text.ToLower = "category" Then
                            cf = cf_split(1).ToLower
                            category_filters.Add(cf)
                        End If
                    End If
                Next
            End If

            ' All three checks must pass. Empty location lists pass, so only the lists that are
            ' set restrict the device.
            If CheckStringListContains(functions.selected_location, dv.HSLocation) And
                CheckStringListContains(functions.selected_location2, dv.HSLocation2) And
                CheckDeviceInSelectedCategory(dv, category_filters) Then
                location_filter_match = True
            End If

            ' Only location, location2 and selected_category switch the location group on. A
            ' category= term alone leaves it off, and that term is then enforced only through the
            ' stored-filter loop below.
            If functions.selected_location.Count = 0 And functions.selected_location2.Count = 0 And functions.selected_category.Count = 0 Then
                has_wrong_location_filter = False
            Else
                has_wrong_location_filter = True
            End If


            'check the singular search first
            Dim tempFilter = functions.FiltersList(functions.user).live_filter.ToLower
            Dim and_filter As Boolean = False

            ' The live search is lowercased. Surrounding quotes switch name and location tests
            ' from substring to exact match, while the ref and status tests are always exact. For
            ' example, "kitchen" matches locations "Kitchen" and "Kitchen 2", but "\"kitchen\""
            ' matches only the first. A term containing "=" is also tried as a key=value term.
            If tempFilter <> "" Then
                has_live_filter = True
                If tempFilter.StartsWith("""") And tempFilter.EndsWith("""") Then 'exact match
                    ' Removes every quote character, including inner ones, before comparing.
                    tempFilter = tempFilter.Replace("""", "")
                    If dv.HSName.ToLower = tempFilter Or
                        dv.HSLocation2.ToLower = tempFilter Or
                        dv.HSLocation.ToLower = tempFilter Or
                        dv.HSRef.ToString = tempFilter Or
                        functions.status_text(dv.HSRef.ToString).ToLower = tempFilter Or
                        (tempFilter.Contains("=") AndAlso
                         CheckFilterMatchEquals(dv, tempFilter)) _
                        Then
                        live_filter_match = True
                    Else
                    End If
                Else 'any match
                    If dv.HSName.ToLower.Contains(tempFilter) Or
                        dv.HSLocation2.ToLower.Contains(tempFilter) Or
                        dv.HSLocation.ToLower.Contains(tempFilter) Or
                        dv.HSRef.ToString = tempFilter Or
                        functions.status_text(dv.HSRef.ToString).ToLower = tempFilter Or
                        (tempFilter.Contains("=") AndAlso
                         CheckFilterMatchEquals(dv, tempFilter)) _
                        Then
                        live_filter_match = True
                    Else
                    End If
                End If
            End If

            If functions.selected_filter(False).Count > 0 Then

                'find out if we have an "any" only "and" filter set
                For Each fl As String In functions.selected_filter(False)
                    ' "any=AND" is a mode marker only. It switches all terms, and the live search,
                    ' to require a match from each.
                    If fl = "any=AND" Then
                        and_filter = True
                        Exit For
                    End If
                Next

                'loop through filter list for only non-any too or filters
                For Each fl As String In functions.selected_filter(False)
                    If fl = "any=AND" Then
                        'dont count the AND as a filter
                    Else
                        has_other_filter = True

                        ' In OR mode any matching term sets the flag. In AND mode the first
                        ' failing term clears it and stops the loop. For example, with terms
                        ' "name=lamp", "refnum=12" and "any=AND", a device named "Desk Lamp" with
                        ' ref 7 first matches and then fails on refnum, giving False.
                        Dim ofm = CheckFilterMatchEquals(dv, fl)
                        If ofm = True Then other_filter_match = True
                        If and_filter = True And ofm = False Then
                            other_filter_match = False
                            Exit For
                        End If
                    End If
                Next
            End If

            If and_filter = True Then
                ' And binds tighter than Or here, so each line reads "(present and matched) or
                ' absent". If "any=AND" is the only term and there is no live search, both parts
                ' pass and the device counts as matching.
                If (has_live_filter = True And live_filter_match = True Or has_live_filter = False) And
                    (has_other_filter = True And other_filter_match = True Or has_other_filter = False) Then
                    other_filter_match = True
                    has_other_filter = True
                Else
                    If has_live_filter = True Then
                        has_other_filter = True
                    End If
                    other_filter_match = False
                End If
            Else
                ' In OR mode either the live search or a stored term matching is enough. On a
                ' miss, a live search still marks the other group as present, so the device is
                ' then rejected.
                If has_live_filter = True And live_filter_match = True Or
                                        has_other_filter = True And other_filter_match = True Then
                    other_filter_match = True
                    has_other_filter = True
                Else
                    If has_live_filter = True Then
                        has_other_filter = True
                    End If
                End If
            End If

            ' Final table. With no filters the result is True. With only the other group it
            ' returns that group's result. With only the location group it returns
            ' location_filter_match. When both are set, both must match.
            If has_wrong_location_filter = False Then
                If has_other_filter = False Then
                    Return True
                Else
                    If has_other_filter = gs Then
                        If other_filter_match = True Then Return True
                        Return False
                    End If
                End If
            Else
                If has_wrong_location_filter = gs Then
                    If has_other_filter = False Then
                        If location_filter_match = True Then Return True
                        Return False
                    Else
                        If has_other_filter = gs Then
                            If location_filter_match = True And other_filter_match = True Then Return True
                            Return False
                        End If
                    End If
                End If
            End If

        Catch ex As Exception

        End Try

        ' Reached on exceptions and on any path that returns nothing above, so a device whose
        ' check fails is shown rather than hidden.
        Return True
    End Function

    ''' <summary>
    ''' Splits the term at the first "=" and lowercases the key and the value. A quoted value asks
    ''' for an exact name or location match. An unknown key, or a term with no "=", gives False.
    ''' </summary>
    Private Function CheckFilterMatchEquals(ByRef dv As DeviceClass, fl As String) As Boolean
        Dim exact_match As Boolean
        If fl.Contains("=") = False Then Return False
        Dim fl_text As String = fl.Substring(0, fl.IndexOf("=")).ToLower
        Dim fl_val As String = fl.Substring(fl.IndexOf("=") + 1).ToLower
        If fl_val.StartsWith("""") And fl_val.EndsWith("""") Then
            exact_match = True
            fl_val = fl_val.Replace("""", "")
        End If

        Select Case fl_text
            Case "name"
                If exact_match = True Then
                    If dv.HSName.ToLower = fl_val Then Return True
                Else
                    If dv.HSName.ToLower.Contains(fl_val) Then Return True
                End If
            ' Location keys are the configured location labels, lowercased. With a label "Room",
            ' the term "room=\"den\"" matches location "Den" exactly. Select Case takes the first
            ' matching case, so a label equal to "name" would be treated as a name test.
            Case gLocLabel.ToLower
                If exact_match = True Then
                    If dv.HSLocation.ToLower = fl_val Then Return True
                Else
                    If dv.HSLocation.ToLower.Contains(fl_val) Then Return True
                End If
            Case gLocLabel2.ToLower
                If exact_match = True Then
                    If dv.HSLocation2.ToLower = fl_val Then Return True
                Else
                    If dv.HSLocation2.ToLower.Contains(fl_val) Then Return True
                End If
            Case "refnum"
                If dv.HSRef.ToString = fl_val Then Return True
            ' Goes through CheckDeviceInSelectedCategory, so while functions.selected_category is
            ' non-empty this value is ignored and the selected categories decide the result.
            Case "category"
                Dim cats As New List(Of String)
                cats.Add(fl_val)
                If CheckDeviceInSelectedCategory(dv, cats) = True Then Return True
            Case "status"
                If functions.status_text(dv.HSRef.ToString).ToLower = fl_val Then Return True
            Case "address"
                ' Matches on substring only; quotes do not switch this key to exact matching. A
                ' device with an empty address never matches, even for an empty value.
                If dv.HSAddress.ToLower.Contains(fl_val) And dv.HSAddress <> "" Then Return True
            Case "any"
                ' Substring match on name and both locations, or exact ref, like an unquoted live
                ' search but without the status test.
                If dv.HSName.ToLower.Contains(fl_val) Or
                    dv.HSLocation2.ToLower.Contains(fl_val) Or
                    dv.HSLocation.ToLower.Contains(fl_val) Or
                    dv.HSRef.ToString = fl_val Then Return True
        End Select
        Return False
    End Function

    ''' <summary>
    ''' Returns one entry per root device, plus any feature whose parent link is broken.
    ''' total_devices_features is increased once per listed root here and once per existing feature
    ''' inside BuildSingleDevice. On an exception or a cancel, the devices gathered so far are
    ''' returned.
    ''' </summary>
    Private Function BuildDeviceList(ByRef state As StateObject,
                                     filter As Boolean,
                                     session_storage As String,
                                     do_primary As Boolean,
                                     ByRef total_devices_features As Integer) As List(Of device)

        Dim dev_list As New List(Of device)

        Try

            Dim cde = Scheduler.Global_Utils.DV_Request(DeviceList_Request.root_devices_for_main_page, "")
            ' With no local device copy, the result is an empty list.
            If cde.LocalCopy Is Nothing Then Return dev_list

            For Each dv In cde.LocalCopy

                If CancelBuildDeviceList Then
                    CancelBuildDeviceList = False
                    Return dev_list
                End If

                Dim is_phantom_feature As Boolean = False

                ' A child is shown as a root of its own, called a phantom feature, when it has no
                ' associations, when its first associated device cannot be found, or when that
                ' device does not list it back. In the last two cases a warning is written, so
                ' such devices are not dropped from the page.
                If dv.HSRelationship = Enums.eRelationship.Child Then
                    If dv.HSAssociatedDevices IsNot Nothing AndAlso dv.HSAssociatedDevices.Count > 0 Then
                        Dim master As DeviceClass = Scheduler.Global_Utils.GetDeviceByRef(dv.HSAssociatedDevices(0))
                        If master IsNot Nothing Then
                            Dim feature_found As Boolean = False
                            For Each d_ref As Integer In master.HSAssociatedDevices
                                If d_ref = dv.HSRef Then
                                    feature_found = True
                                End If
                            Next
                            If feature_found = False Then
                                is_phantom_feature = True
                                WriteMon("Warning", "Device " & Scheduler.Global_Utils.DeviceName(dv.HSAssociatedDevices(0)) & " is set a feature but points to a non existent device, try the repair option in setup", "", 0, "HomeSeer", 0, True, 0, 0)
                            End If
                        Else
                            is_phantom_feature = True
                            WriteMon("Warning", "Device " & Scheduler.Global_Utils.DeviceName(dv.HSRef) & " is set a feature but points to a non existent device, try the repair option in setup", "", 0, "HomeSeer", 0, True, 0, 0)
                        End If
                    Else
                        is_phantom_feature = True
                    End If
                End If

                If dv.HSRelationship = Enums.eRelationship.Parent_Root Or
                    dv.HSRelationship = Enums.eRelationship.Standalone Or
                    dv.HSRelationship = Enums.eRelationship.Not_Set Or
                    is_phantom_feature = True Then

                    ' Counted before BuildSingleDevice, which adds one more for each feature it
                    ' finds.
                    total_devices_features += 1 'add one to the total_device_count

                    Dim d = BuildSingleDevice(dv, filter, session_storage, total_devices_features)

                    If filter Then
                        ' Can only set the flag; BuildSingleDevice may already have set it through
                        ' a matching feature.
                        If FilterMatch(dv, session_storage) = True Then d.filter_match_root = True
                    End If

                    dev_list.Add(d)
                End If
            Next

        Catch ex As Exception
            Console.WriteLine("Error in BuildDeviceList: " & ex.Message)
        End Try
        Return dev_list
    End Function

    ''' <summary>
    ''' Copies a device into the page model and, for a Parent_Root, adds one child entry per
    ''' associated device that can be found. It also sets the filter flags, the combined last change
    ''' and the feature display order.
    ''' </summary>
    Public Function BuildSingleDevice(dv As DeviceClass, filter As Boolean, session_storage As String, ByRef total_devices_features As Integer) As device

        Dim device As New device
        Dim list_of_controls As List(Of CAPI.CAPIControl)

        If dv.MISC_Check(Nothing, Enums.dvMISC.HIDDEN) Then device.marked_hidden = True

        device.ref = dv.HSRef
        device.version = dv.Version
        device.last_change = dv.HSLast_Change

        device.primary_ref = dv.HSRef
        device.full_name = dv.HSName
        device.name = dv.HSName
        ' Display names are cut to 32 characters plus "...". Names of 32 characters or fewer are
        ' kept whole, and an empty name shows as "Not Set".
        If device.name.Length > 32 Then device.name = device.name.Substring(0, 32) & "..."
        If device.name = "" Then device.name = "Not Set"

        device.location = dv.HSLocation
        device.location2 = dv.HSLocation2

        Dim ti = HomeSeerUtil.PluginLegacyTypeUtil.ToModernType(dv.HSDeviceType)

        device.device_api = ti.ApiType
        ' An API type of 0 means none was set; roots default to Plugin, while features default to
        ' Z_Wave below.
        If device.device_api = 0 Then device.device_api = EApiType.Plugin

        device.edevice_type = ti.Type
        device.device_sub_type = ti.SubType

        Dim cs As CAPI.CAPIStatus = CAPICode.CAPIGetStatus(dv.HSRef)

        ' The status text is the CAPI status either way. Status pairs only supply a suffix, taken
        ' from the first Range pair.
        Dim status_pairs = dv.VSPairs.GetStatusPairs()
        If status_pairs Is Nothing OrElse status_pairs.Count() = 0 Then
            device.status = cs.Status
            device.status_short = cs.Status
        Else
            device.status = cs.Status
            device.status_short = cs.Status
            For Each pair In status_pairs
                If pair.PairType = VSVGPairs.VSVGPairType.Range Then
                    device.status_suffix = pair.RangeStatusSuffix.Trim
                    Exit For
                End If
            Next
        End If

        ' Short status is cut to 15 characters plus "...". "Partially Open 45%" becomes "Partially
        ' Open " followed by "...".
        If device.status_short.Length > 15 Then device.status_short = device.status_short.Substring(0, 15) & "..."
        device.status_image = GetStatusImage(cs)

        list_of_controls = CAPICode.CAPIGetAllControls(dv.HSRef, True)
        If list_of_controls.Count > 0 Then device.has_controls = True

        'do associated dev stuff here
        If dv.HSAssociatedDevices IsNot Nothing AndAlso dv.HSAssociatedDevices.Count > 0 And dv.HSRelationship = Enums.eRelationship.Parent_Root Then


            For Each ad As Integer In dv.HSAssociatedDevices

                Dim d As DeviceClass = Scheduler.Global_Utils.GetDeviceByRef(ad)

                If Not d Is Nothing Then

                    total_devices_features += 1 'add to total count

                    Dim child As New child

                    ' With a filter, a feature is flagged when it matches or when its root
                    ' matches, so a matching root shows all its features. Either way the root is
                    ' flagged too. Without a filter, everything is flagged.
                    If filter Then
                        If FilterMatch(d, session_storage) = True Then
                            child.filter_match_child = True
                            device.filter_match_root = True
                        Else
                            If FilterMatch(dv, session_storage) = True Then
                                child.filter_match_child = True
                                device.filter_match_root = True
                            End If
                        End If
                    Else
                        child.filter_match_child = True
                        device.filter_match_root = True
                    End If

                    If d.MISC_Check(Nothing, Enums.dvMISC.HIDDEN) Then child.marked_hidden = True

                    Dim t = HomeSeerUtil.PluginLegacyTypeUtil.ToModernType(d.HSDeviceType)
                    child.device_api = t.ApiType
                    If child.device_api = 0 Then child.device_api = DeviceTypeInfo_m.DeviceTypeInfo.eDeviceAPI.Z_Wave

                    child.edevice_type = t.Type
                    child.device_sub_type = t.SubType

                    child.vspairs = d.VSPairs.GetAllPairs
                    child.ref = d.HSRef
                    child.version = d.Version
                    child.last_change = d.HSLast_Change
                    child.full_name = d.HSName
                    child.name = d.HSName
                    child.location = d.HSLocation
                    child.location2 = d.HSLocation2
                    If child.name = "" Then child.name = "Not Set"
                    child.name_short = d.HSName
                    ' Short feature names are cut to 10 characters plus "...".
                    If child.name_short.Length > 10 Then child.name_short = child.name_short.Substring(0, 10) & "..."
                    If child.name_short = "" Then child.name_short = "Not Set"

                    Dim st As CAPI.CAPIStatus = CAPICode.CAPIGetStatus(ad)

                    Dim spairs = d.VSPairs.GetStatusPairs()
                    If spairs Is Nothing OrElse spairs.Count() = 0 Then
                        child.status = st.Status
                        child.status_short = st.Status
                    Else
                        child.status = st.Status
                        child.status_short = st.Status
                        For Each pair In spairs
                            If pair.PairType = VSVGPairs.VSVGPairType.Range Then
                                child.status_suffix = pair.RangeStatusSuffix.Trim
                                Exit For
                            End If
                        Next
                    End If

                    If child.status_short.Length > 15 Then child.status_short = child.status_short.Substring(0, 15) & "..."

                    child.status_image = GetStatusImage(st)
                    child.display_type = d.DisplayType
                    child.display_index = d.DisplayIndex

                    list_of_controls = CAPICode.CAPIGetAllControls(d.HSRef, True)
                    If list_of_controls.Count > 0 Then child.has_controls = True

                    device.children.Add(child)
                End If
            Next

            'get latest change of children and apply to parent
            If device.version >= 4 Or device.last_change = Date.MinValue Then 'version 3 set the parent last change which created old code in V4 that must be reset here
                Dim ldc As Date = Date.MinValue
                For Each ch In device.children
                    If ch.last_change > ldc Then ldc = ch.last_change
                Next
                device.last_change = ldc
            End If

            'apply display priority here
            Scheduler.Modules.DeviceExtensions.CheckInitDevicePriority(dv)

            Dim num_feat As Integer = device.children.Count

            ' For each index from 1 to the number of features, the first feature with that display
            ' index gets a card. Indices 2, 1 and 3 give cards in the order 1, 2, 3. Duplicate or
            ' out-of-range indices leave fewer cards than features, and the repair below handles
            ' that case.
            For dind As Integer = 1 To num_feat
                For Each c In device.children
                    If c.display_index = dind Then

                        Dim dp As New Scheduler.Classes.Model.Devices.FeatureDisplayPriorityCard
                        dp.Ref = c.ref
                        dp.DisplayType = c.display_type
                        dp.DisplayIndex = c.display_index
                        device.DisplayPriority.Add(dp)
                        Exit For
                    End If
                Next
            Next

            device.child_count = device.children.Count

        Else

            Try
                ' For a device that is not a root with features, primary_ref becomes its first
                ' associated device. If the array is Nothing, the exception is swallowed and the
                ' device's own ref stays.
                If dv.HSAssociatedDevices.Length > 0 Then
                    device.primary_ref = dv.HSAssociatedDevices(0)
                End If
            Catch ex As Exception

            End Try

            'mark single devices as display priority
            Dim dp As New Scheduler.Classes.Model.Devices.FeatureDisplayPriorityCard
            dp.Ref = dv.HSRef
            device.DisplayPriority.Add(dp)

        End If
        device.DisplayPriorityCount = device.DisplayPriority.Count

        Try
            ' When every feature got a card, the children are reordered to follow the cards. A
            ' single device has one card and no children, so it reaches the Else branch, which
            ' leaves it alone.
            If device.DisplayPriorityCount = device.children.Count Then
                'check that the children and priority match
                Dim chtemp As New List(Of child)
                For Each di In device.DisplayPriority
                    For Each c In device.children
                        If c.ref = di.Ref Then
                            chtemp.Add(c)
                            Exit For
                        End If
                    Next
                Next
                device.children = chtemp
            Else
                ' Otherwise the cards are rebuilt with indices 1 to n in the current child order.
                ' For example, indices 1, 1 and 2 yield only two cards for three features, so the
                ' three are renumbered 1, 2 and 3.
                If device.children.Count > 0 Then
                    'reset the display priorities 
                    Dim i As Integer = 1
                    device.DisplayPriority.Clear()
                    For Each c As child In device.children
                        Dim dp As New Scheduler.Classes.Model.Devices.FeatureDisplayPriorityCard
                        dp.Ref = c.ref
                        dp.DisplayType = c.display_type
                        dp.DisplayIndex = i
                        i += 1
                        device.DisplayPriority.Add(dp)
                    Next
                    device.DisplayPriorityCount = device.DisplayPriority.Count
                End If
            End If
        Catch ex As Exception

        End Try


        Return device
    End Function

    ''' <summary>
    ''' An empty image name is replaced with the generic no-status image path. If reading the status
    ''' throws, an empty string is returned.
    ''' </summary>
    Private Function GetStatusImage(ByRef cs As CAPI.CAPIStatus) As String
        Try
            If cs.ImageFile = "" Then
                Return "/images/HomeSeer/status/no-status.png"
            End If
            Return cs.ImageFile
        Catch ex As Exception

        End Try
        Return ""
    End Function

End Module
End Namespace
