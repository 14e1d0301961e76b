Imports System.Collections.Generic
Imports System.Linq
Imports Scheduler
Imports Scheduler.Classes
Imports Scheduler.PageBuilderAndMenu
Imports HomeSeerAPI

Namespace SyvoNia
Partial Public Class eventsPageBuilder
    Inherits clsPageBuilder

#Region "Globals: Web page object member Variables - Public..."

#End Region

#Region "Web page content development region"

    Public Overrides Function GetPage(ByRef state As StateObject, ByVal queryString As String) As String
        'The "state" object is used to hold all the user-specific information that makes up a specific step on a specific page.
        'Stuff like: SessionID, Password, IP, cached information, query string and post data.  (See scheduler.vb for details).

        Dim CollectionOfEventsByGroup As List(Of List(Of EventClass)) = Nothing

        'GetPage() query strings will include "EventTabGroup_xx=tab_open" or "EventTabGroup_xx=tab_close" when we're looking to open or close one 
        'of the events groups' content containers.   This is what (currently) happens when any event inside a group is clicked-on: the event's 
        'group tab is opened and closed, thereby forcing the system to re-load the tab's content.
        Dim oPostData As Collections.Specialized.NameValueCollection = Nothing 'post parameters
        Dim iRef As Integer
        Dim oEvent As EventClass = Nothing
        Dim oGroup As EventGroup = Nothing
        Dim iGroupRef As Integer = -1
        Dim iViewKey As Integer = -1
        Dim bActionModeAdvanced As Boolean
        Try
            ' A failed reset is logged and building goes on.
            MyBase.reset()
        Catch ex As Exception
            WriteMon("Error", "Exception resetting the Events web page: " & ex.Message, "", 0, "HomeSeer", 0, True, 0, 0)
        End Try
        Dim strB As New Text.StringBuilder 'main string builder
        With Me

            strB.Length = 0 'reset the string builder

            strB.Append(.AddTitleBar(Global_Vars.sOEMProduct & " Web Control - Events", state.UserName, False))

            ' A true result ends the request here with only the title bar and the refusal text.
            If CheckUserAccess(1) Then
                strB.Append("<b>Web guests cannot access this page</b>")
                .AddBody(strB.ToString)
                Return .BuildPage()
            End If
            ' The page-level permission is checked only when CheckUserAccess(8) is true. Otherwise
            ' the user goes on without it.
            If CheckUserAccess(8) Then
                If Not Global_Utils.CheckUserPageAccess(state.UserName, Users.ePAGE_ACCESS.ManageEvents) Then
                    strB.Append("<b>User " & state.UserName & " does not have access to this page</b>")
                    .AddBody(strB.ToString)
                    Return .BuildPage()
                End If
            End If

            ' determine if user preferences are set to show Advanced content and Actions.
            ' This will occur globally in the AJAX call backs

            If WebUserInformation IsNot Nothing Then
                Try
                    ' If the lookup throws, the page falls back to basic action mode. The flag
                    ' also stays False when WebUserInformation is Nothing.
                    bActionModeAdvanced = WebUserInformation.Data(state.UserName).ActionModeAdvanced
                Catch ex As Exception
                    bActionModeAdvanced = False
                End Try
            End If

            'If the querystring is not empty, we handle it by looping through all the parameters passed in.
            'There should be one and only one parameter in most cases.  At the moment, that parameter can 
            'contain following:
            ' - EventTabGroup_##
            If Not queryString = "" Then
                oPostData = System.Web.HttpUtility.ParseQueryString(queryString)
                If oPostData IsNot Nothing Then
                    Dim sKey As String = ""
                    ' Only the first key with a name is handled. Every branch ends in a Return, so
                    ' a request with a query string always gets a callback fragment or an empty
                    ' string, never the full page. A "viewkey" parameter is parsed here and then
                    ' also gets "".
                    For i = 0 To oPostData.Count - 1
                        If String.IsNullOrEmpty(oPostData.GetKey(i)) Then Continue For
                        ' A key sent without a value is given "" so the EndsWith tests below
                        ' always have a string to work on.
                        If String.IsNullOrEmpty(oPostData(oPostData.GetKey(i))) Then oPostData(oPostData.GetKey(i)) = ""
                        sKey = oPostData.GetKey(i)
                        If StringIsNullOrEmpty(sKey) Then Return ""
                        If sKey.StartsWith("EventTabGroup_") Then
                            Try
                                ' 14 is the length of "EventTabGroup_". Val reads only the leading
                                ' digits, so "EventTabGroup_12x" gives 12 and a non-numeric suffix
                                ' gives 0. A value too large for ToInt32 throws and becomes -1.
                                ' Anything below 1 is refused on the next line.
                                iGroupRef = System.Convert.ToInt32(Val(sKey.Trim.Substring(14)))
                            Catch
                                iGroupRef = -1
                            End Try
                            If iGroupRef < 1 Then Return ""
                            ' Any value ending in "tab_open" opens the group. Every other value is
                            ' treated as a close and gets an empty reply.
                            If oPostData(sKey).EndsWith("tab_open") Then Return Content_Group(iGroupRef, state.UserName)
                            Return "" 'we are closing the box
                        ElseIf sKey.StartsWith("EventsFor_") Then
                            Try
                                ' 10 is the length of "EventsFor_".
                                iGroupRef = System.Convert.ToInt32(Val(sKey.Trim.Substring(10)))
                            Catch
                                iGroupRef = -1
                            End Try
                            If iGroupRef < 1 Then Return ""
                            If oPostData(sKey).EndsWith("tab_open") Then
                                Return Content_Group_All_Events(iGroupRef, bActionModeAdvanced, state.UserName)
                            End If
                            Return "" 'we are closing the box
                        ElseIf sKey.StartsWith("ConditionsFor_") Then
                            Try
                                ' 14 is the length of "ConditionsFor_".
                                iGroupRef = System.Convert.ToInt32(Val(sKey.Trim.Substring(14)))
                            Catch
                                iGroupRef = -1
                            End Try
                            If iGroupRef < 1 Then Return ""
                            If oPostData(sKey).EndsWith("tab_open") Then
                                Return Content_Global_Conditions(iGroupRef)
                            Else
                                Return "" 'we are closing the box
                            End If
                        ElseIf sKey.StartsWith("ActionsFor_") Then
                            Try
                                ' 11 is the length of "ActionsFor_".
                                iGroupRef = System.Convert.ToInt32(Val(sKey.Trim.Substring(11)))
                            Catch
                                iGroupRef = -1
                            End Try
                            If iGroupRef < 1 Then Return ""
                            If oPostData(sKey).EndsWith("tab_open") Then
                                Return Content_Global_Actions(iGroupRef, bActionModeAdvanced)
                            Else
                                Return "" 'we are closing the box
                            End If
                        ElseIf sKey.StartsWith("EventTab_") Then
                            Try
                                ' 9 is the length of "EventTab_".
                                iRef = System.Convert.ToInt32(Val(sKey.Trim.Substring(9)))
                            Catch
                                iRef = -1
                            End Try
                            If iRef < 1 Then Return ""
                            oEvent = Nothing
                            Try
                                oEvent = EventManager.GetEvent(iRef)
                            Catch
                                oEvent = Nothing
                            End Try
                            ' An unknown reference, or a lookup that throws, gets an empty reply
                            ' whether the tab is opening or closing.
                            If oEvent Is Nothing Then Return ""
                            If oPostData(sKey).EndsWith("tab_open") Then
                                Dim strContent As String = ""
                                strContent = DivStart("EntireEvent_" & oEvent.evRef.ToString, "") & vbCrLf
                                strContent = strContent & Content_SingleEvent(oEvent, bActionModeAdvanced) & vbCrLf
                                strContent = strContent & DivEnd() & vbCrLf
                                Return strContent
                            Else
                                Return "" 'we are closing the box
                            End If
                        ElseIf sKey.StartsWith("EventOptionsTab_") Then
                            Try
                                ' 16 is the length of "EventOptionsTab_".
                                iRef = System.Convert.ToInt32(Val(sKey.Trim.Substring(16)))
                            Catch
                                iRef = -1
                            End Try
                            If iRef < 1 Then Return ""
                            oEvent = Nothing
                            Try
                                oEvent = EventManager.GetEvent(iRef)
                            Catch
                                oEvent = Nothing
                            End Try
                            If oEvent Is Nothing Then Return ""
                            If oPostData(sKey).EndsWith("tab_open") Then
                                Return Content_SingleEvent_Options(oEvent)
                            Else
                                Return "" 'we are closing the box
                            End If
                        ElseIf sKey.Trim.ToLower = "viewkey" Then
                            Try
                                iViewKey = System.Convert.ToInt32(Val(oPostData(sKey)))
                            Catch
                                iViewKey = -1
                            End Try
                        End If
                        Return ""
                    Next
                End If
            End If

            ' The posted pairs are searched for "viewkey" without regard to case, and the first
            ' match wins. A non-numeric value gives 0 through Val. Only a throw, such as an
            ' overflow, leaves the earlier value.
            If Not state.tPair Is Nothing AndAlso state.tPair.Count > 0 Then
                For Each p As HomeSeerAPI.Pair In state.tPair
                    If p.Name Is Nothing Then Continue For
                    If String.IsNullOrEmpty(p.Name.Trim) Then Continue For
                    If p.Name.Trim.ToLower = "viewkey" Then
                        Try
                            iViewKey = System.Convert.ToInt32(Val(p.Value.Trim))
                        Catch
                            'do nothing
                        End Try
                        Exit For
                    End If
                Next
            End If
            ' If anything here throws, the error is logged and AddBody is never reached. The page
            ' is then built without the title bar or anything else collected in strB.
            Try
                ' Util_CreateNewEvent runs only when the manager holds no events, and before the
                ' groups are collected, so its result is part of this listing.
                If EventManager.Count < 1 Then
                    Util_CreateNewEvent()
                End If
                CollectionOfEventsByGroup = EventManager.EventsbyGroup(True, True, state.UserName)
                Dim EventCount As Integer = Util_GetPage_EventCount(CollectionOfEventsByGroup)
                strB.Append(DivStart("dyndialog", "") & DivEnd()) 'a hidden placeholder
                strB.Append(DivStart("EventPageHeading", "") & vbCrLf)
                strB.Append(Util_GetPage_Heading(EventCount) & vbCrLf)
                strB.Append(DivEnd() & vbCrLf)
                strB.Append(DivStart("EventPageSelectors", "") & vbCrLf)
                strB.Append(GetPage_Selectors() & vbCrLf)
                strB.Append(DivEnd() & vbCrLf)
                strB.Append(DivStart("EventPageContent", "") & vbCrLf)
                strB.Append(GetPage_MainContent(CollectionOfEventsByGroup, state.UserName) & vbCrLf)
                strB.Append(DivEnd() & vbCrLf)

                .AddBody(strB.ToString) 'build the string
                strB.Length = 0 'clear it
            Catch ex As Exception
                WriteMon("Error", "BuildEventsPage Exception: " & ex.Message, "", 0, "HomeSeer", 0, True, 0, 0)
            End Try
            'String; Return the Completed page
            Return .BuildPage()
        End With

    End Function

    ''' <summary>
    ''' This writes one table row per group, each a sliding tab keyed by the group reference. The
    ''' first time a group appears in the lists fixes its position, apart from the top group.
    ''' </summary>
    Private Function GetPage_MainContent(ByRef colEV As List(Of List(Of EventClass)), UserName As String) As String
        Dim strB As New Text.StringBuilder
        Dim oEvent As EventClass = Nothing
        Dim oList As List(Of EventClass)
        Dim sCurrGroup As String = ""
        Dim sCurrGIndex As String = ""
        Dim sOutStr As String = ""
        Dim tabWindow As clsJQuery.jqSlidingTab
        Dim tabData As clsJQuery.tabContent = Nothing
        Dim sTabName As String = ""
        Dim sGroupEditBox As String = ""
        Dim iSelGroupIndex As Integer
        Dim sGroup As strGRef
        Dim qs As Queue
        Dim dict As SortedList

        Try
            'begin table
            strB.Append(HTML_StartTable(0, 0, -1, "", "event_Width", HTML_TableAlign.None, -1, -1) & vbCrLf)
            'We need to make sure that the "selected" sliding tab group rises to the top of the screen (e.g, when
            'the user creates a new event, we want the webpage to display the group on top).  From a technical
            'perspective, this is because the jqSlidingTab only seems to load the content of 1 sliding tab group
            'at a time.
            iSelGroupIndex = -1
            ' This is one-shot. The reference is cleared before the lookup result is checked, so
            ' only the next render tries to open the new event's group, and nothing opens if the
            ' event is not found.
            If NewEventRef > 0 Then
                oEvent = EventManager.GetEvent(NewEventRef)
                NewEventRef = -1
                If Not oEvent Is Nothing Then
                    If Not oEvent.EvGroup Is Nothing Then
                        ' New Event
                        iSelGroupIndex = oEvent.EvGroup.Ref
                    End If
                End If
            End If
            ' display group closest to the top first

            qs = New Queue()
            dict = New SortedList()

            If Not colEV Is Nothing AndAlso colEV.Count > 0 Then
                For Each oList In colEV
                    If oList Is Nothing Then Continue For
                    If oList.Count < 1 Then Continue For
                    ' The pre-scan puts the top group ahead of the other groups in this same list
                    ' only. Groups already queued from earlier lists stay ahead of it.
                    If TopGroupRef > 0 Then
                        ' ensure the top group we want is next
                        For Each oEvent In oList
                            If oEvent Is Nothing Then Continue For
                            If oEvent.EvGroup Is Nothing Then Continue For
                            If oEvent.EvGroup.Ref = TopGroupRef AndAlso Not dict.ContainsKey("K" & oEvent.EvGroup.Ref.ToString) Then
                                sGroup = New strGRef
                                sGroup.sGroup = oEvent.EvGroup.Group.Trim
                                sGroup.sGroupID = oEvent.EvGroup.Ref.ToString
                                sGroup.Ref = oEvent.EvGroup.Ref
                                qs.Enqueue(sGroup)
                                dict.Add("K" & oEvent.EvGroup.Ref.ToString, sGroup)
                            End If
                        Next
                    End If
                    For Each oEvent In oList
                        If oEvent Is Nothing Then Continue For
                        If oEvent.EvGroup Is Nothing Then Continue For
                        sGroup = Nothing
                        sCurrGIndex = oEvent.EvGroup.Ref.ToString
                        sCurrGroup = oEvent.EvGroup.Group.Trim
                        ' sOutStr skips runs of events from the same group cheaply. The
                        ' "K"-prefixed dict keys stop a group that turns up again later from
                        ' getting a second tab, which would repeat the element ids.
                        If sCurrGIndex <> sOutStr AndAlso Not dict.ContainsKey("K" & oEvent.EvGroup.Ref.ToString) Then
                            sOutStr = oEvent.EvGroup.Ref.ToString
                            If TopGroupRef > 0 AndAlso Not (oEvent.EvGroup.Ref = TopGroupRef) Then
                                ' this is now down lower, not the top
                                sGroup.sGroupID = sOutStr
                                sGroup.sGroup = sCurrGroup
                                sGroup.Ref = oEvent.EvGroup.Ref
                                qs.Enqueue(sGroup)
                                dict.Add("K" & oEvent.EvGroup.Ref.ToString, sGroup)
                            Else
                                sGroup.sGroupID = sOutStr
                                sGroup.sGroup = sCurrGroup
                                sGroup.Ref = oEvent.EvGroup.Ref
                                qs.Enqueue(sGroup)
                                dict.Add("K" & oEvent.EvGroup.Ref.ToString, sGroup)
                            End If
                        End If
                    Next
                Next
                If qs.Count > 0 Then
                    While qs.Count > 0
                        sGroup = qs.Dequeue
                        sCurrGroup = sGroup.sGroup
                        sCurrGIndex = sGroup.sGroupID
                        'Add a row to the table (basically one table row for each "sliding" tab group)
                        strB.Append(HTML_StartRow("", "", HTML_Align.None, "", HTML_VertAlign.None) & vbCrLf)

                        'Cell id needs to be unique, otherwise the reload content won't work for multiple groups on one page. 
                        strB.Append(HTML_StartCell("GroupSelectCell", 20, HTML_Align.None, False, 0, "", HTML_VertAlign.None, 0, "") & vbCrLf)

                        '----------------------------------------------------------------------------------
                        'content for the group sliding tab container starts here
                        tabWindow = New clsJQuery.jqSlidingTab("EventTabGroup_" & sCurrGIndex, "Events", False)
                        ' This matches the 1000px wrapping div written below.
                        tabWindow.width = 1000
                        tabWindow.callGetOnOpenClose = True
                        ' The id carries the group reference so each tab's name box is distinct.
                        Dim jqTextb As New clsJQuery.jqTextBox("GroupName_" & sCurrGIndex, "text", sCurrGroup, "Events", 60, False)

                        jqTextb.dialogCaption = "Group Name"

                        sGroupEditBox = jqTextb.Build()
                        sGroupEditBox &= AddNBSP(1)
                        tabData = tabWindow.tab
                        tabData.tabName.Selected = sGroupEditBox
                        tabData.tabName.Unselected = sCurrGroup
                        ' Only the new event's group and the top group are filled in now. The
                        ' others get a placeholder, and their content comes from the
                        ' EventTabGroup_<ref> callback handled in GetPage when the tab is opened.
                        If (iSelGroupIndex > 0 AndAlso iSelGroupIndex = sGroup.Ref) Or (TopGroupRef > 0 AndAlso TopGroupRef = sGroup.Ref) Then
                            'automatically load the data when the page loads
                            tabData.tabContent = Content_Group(sGroup.Ref, UserName)
                            tabWindow.initiallyOpen = True
                        Else
                            '"&nbsp"
                            tabData.tabContent = AddNBSP(1)
                        End If
                        ' Wrap tabs and content in width div
                        strB.Append(DivStart("WidthDiv_" & sCurrGIndex, "style='width: 1000px'"))
                        strB.Append(tabWindow.Build())
                        strB.Append(DivEnd())
                        ' Add Invisible Placeholder to Allow Event Page Scrolling
                        For Each qEvent As Classes.EventClass In EventManager.GetEvents(sGroup.Ref, "All Types")
                            ' One anchor per event is written even while the tab is closed, so
                            ' "#bm<ref>" exists on the page before the group's content loads.
                            strB.Append("<a name=""bm" & qEvent.evRef.ToString & """></a>")
                        Next

                        'this is the end of the content for the group tab
                        '----------------------------------------------------------------------------------

                        'end cell and row for this group tab
                        strB.Append("</td>" & vbCrLf)
                        strB.Append("</tr>" & vbCrLf & vbCrLf)
                    End While
                    ' Both selections are reset only when at least one group was queued. With no
                    ' groups, TopGroupRef carries over to the next render.
                    iSelGroupIndex = -1
                    TopGroupRef = -1
                End If
            End If

            'end of full table needed to display the list of sliding tab groups
            strB.Append("</table>" & vbCrLf & vbCrLf)
            'complete
            Return strB.ToString
        Catch ex As Exception
            ' The exception text is returned as the content, so it shows in the page in place of
            ' the groups.
            Return "Exception generating main event/group content: " & ex.Message
        End Try
    End Function

    ''' <summary>
    ''' This builds the filter row: group and type multiselects, the referencing-device multiselect
    ''' sorted by name, and a reset button. Each item's initial check comes from the current user's
    ''' saved event selectors.
    ''' </summary>
    Private Function GetPage_Selectors() As String
        Dim strB As New Text.StringBuilder
        Dim bShow As Boolean = False
        Try
            strB.Append(HTML_StartTable(0, 0, 100, "", "full_width_table", HTML_TableAlign.None, -1, -1) & vbCrLf)
            'Add a row to the table
            strB.Append(HTML_StartRow("", "", HTML_Align.None, "", HTML_VertAlign.None) & vbCrLf)
            Dim jqMSEventGroup As clsJQuery.jqMultiSelect = Nothing
            Dim jqMSEventType As clsJQuery.jqMultiSelect = Nothing
            Dim sList() As String
            Dim sItem As String = ""

            sList = EventManager.GroupListString
            jqMSEventGroup = New clsJQuery.jqMultiSelect("set_group", "Events", False)
            ' Handle Event Groups MultiSelect
            jqMSEventGroup.width = 200
            If Not sList Is Nothing AndAlso sList.Count > 0 Then
                For Each sItem In sList
                    ' An "All Groups" entry is never offered as a group to filter on.
                    If sItem = "All Groups" Then Continue For
                    If String.IsNullOrEmpty(sItem) Then Continue For
                    '  if we have a selector installed for Events for the current user (PageUsername), 
                    '   then determine whether this item should be checked by default or not.
                    bShow = gSelectors.MatchesSelector(PageUserName, clsSelector.D_or_E.Events, clsSelector.eSelector.Group, sItem, "", CType(-1, DeviceTypeInfo_m.DeviceTypeInfo.eDeviceAPI))
                    '  add the item
                    jqMSEventGroup.AddItem(sItem, sItem, bShow)
                Next
            End If
            jqMSEventGroup.label = "Group Names"

            '  Repeat for the Event Types selector
            sList = Nothing
            sList = EventManager.TypeListString
            'now we have what we need
            jqMSEventType = New clsJQuery.jqMultiSelect("set_type", "Events", False)
            jqMSEventType.width = 200

            ' Default no type name
            bShow = gSelectors.MatchesSelector(PageUserName, clsSelector.D_or_E.Events, clsSelector.eSelector.EventType, "null", "", CType(-1, DeviceTypeInfo_m.DeviceTypeInfo.eDeviceAPI))
            ' Events without a type are matched through the literal value "null". It is offered as
            ' its own item before the named types.
            jqMSEventType.AddItem("(No Type Name)", "null", bShow)

            If Not sList Is Nothing AndAlso sList.Count > 0 Then
                For Each sItem In sList
                    ' Likewise, an "All Types" entry is never offered as a type.
                    If sItem = "All Types" Then Continue For
                    If String.IsNullOrEmpty(sItem) Then Continue For
                    '  if we have a selector installed for Events for the current user (PageUsername), 
                    '   then determine whether this item should be checked by default or not.
                    bShow = gSelectors.MatchesSelector(PageUserName, clsSelector.D_or_E.Events, clsSelector.eSelector.EventType, sItem, "", CType(-1, DeviceTypeInfo_m.DeviceTypeInfo.eDeviceAPI))
                    '  add the item
                    jqMSEventType.AddItem(sItem, sItem, bShow)
                Next
            End If
            jqMSEventType.label = "Event Types"
            strB.Append(HTML_StartCell("tablecolumn", 2, HTML_Align.None, False, 0, "", HTML_VertAlign.None, 0, ""))
            strB.Append("Display Filters:")
            strB.Append("</td>")
            ' The button is created here but built later, inside the reset form at the end of the
            ' row.
            Dim jqBut2 As New clsJQuery.jqButton("event_filter_reset", "Show All", "Events", True)

            strB.Append(HTML_StartCell("tablecolumn", 1, HTML_Align.Right, False, 0, "", HTML_VertAlign.None, 0, "") & vbCrLf)
            If Not jqMSEventGroup Is Nothing Then
                strB.Append(jqMSEventGroup.Build())
            Else
                strB.Append(AddNBSP(1))
            End If
            strB.Append("</td>")
            strB.Append(HTML_StartCell("tablecolumn", 1, HTML_Align.Right, False, 0, "", HTML_VertAlign.None, 0, "") & vbCrLf)
            If Not jqMSEventType Is Nothing Then
                strB.Append(jqMSEventType.Build())
            Else
                strB.Append(AddNBSP(1))
            End If
            strB.Append("</td>")

            ' Handle device filter
            strB.Append(HTML_StartCell("tablecolumn", CInt(IIf(bUseLocation2, 4, 5)), HTML_Align.Right, False, 0, "", HTML_VertAlign.None, 0, "") & vbCrLf)
            Dim oThisDevice As DeviceClass = Nothing
            Dim jqMSreferencingDevices As New clsJQuery.jqMultiSelect("device_filter_0", "Events", False)
            Dim bNoDeviceFilter As Boolean
            bNoDeviceFilter = False
            bShow = gSelectors.MatchesSelector(PageUserName, clsSelector.D_or_E.Events, clsSelector.eSelector.RefersDevice, "All", "", CType(-1, DeviceTypeInfo_m.DeviceTypeInfo.eDeviceAPI))
            bNoDeviceFilter = bShow
            jqMSreferencingDevices.AddItem("(No Device Filtering)", "All", bShow)
            jqMSreferencingDevices.label = "Referencing Device(s)"
            jqMSreferencingDevices.width = 400

            Dim sDeviceName As String = ""

            ' Copy and sort the devices into a temporary list
            Dim [eNum] As Classes.clsDeviceEnumeration = Nothing
            ' Only active devices are offered in the device filter.
            [eNum] = DV_Request(Classes.DeviceList_Request.Active, "")

            Dim sorted_devices As New SortedList

            If [eNum] IsNot Nothing Then
                Do While Not [eNum].Finished
                    oThisDevice = [eNum].GetNext()
                    If oThisDevice Is Nothing Then Continue Do
                    Try
                        sDeviceName = DeviceName(oThisDevice, False, False, False)
                        ' SortedList keys must be unique, so a repeated name gets the device
                        ' reference appended, e.g. "Name" and "Name_42". If the suffixed key is
                        ' also taken, Add throws and that device is left out of the filter. Only
                        ' the sort key carries the suffix, because the label shown is recomputed
                        ' below.
                        If (sorted_devices.ContainsKey(sDeviceName)) Then
                            sDeviceName = sDeviceName & "_" & oThisDevice.HSRef.ToString
                        End If

                        Try
                            sorted_devices.Add(sDeviceName, oThisDevice)
                        Catch ex3 As Exception

                        End Try

                    Catch Ex2 As Exception

                    End Try
                Loop
            End If

            ' Insert the sorted devices into the MultiSelect jq object alphabetically
            For Each oEntry As DictionaryEntry In sorted_devices
                oThisDevice = oEntry.Value
                If oThisDevice Is Nothing Then
                    Continue For
                End If
                sDeviceName = DeviceName(oThisDevice, False, False, False)
                bShow = gSelectors.MatchesSelector(PageUserName, clsSelector.D_or_E.Events, clsSelector.eSelector.RefersDevice, oThisDevice.HSRef.ToString, "", CType(-1, DeviceTypeInfo_m.DeviceTypeInfo.eDeviceAPI))
                ' While "(No Device Filtering)" is checked, every individual device is shown
                ' unchecked, whatever its own selector says.
                If bNoDeviceFilter Then
                    ' if no device filtering is selected, leave the individual devices unchecked
                    bShow = False
                End If
                jqMSreferencingDevices.AddItem(sDeviceName, oThisDevice.HSRef.ToString, bShow)
            Next


            strB.Append(jqMSreferencingDevices.Build())
            strB.Append("</td>")

            ' display reset filters button
            strB.Append(HTML_StartCell("tablecolumn", 1, HTML_Align.None, False, 0, "", HTML_VertAlign.None, 0, "") & vbCrLf)
            strB.Append(FormStart("reset_form_id", "reset_form", "post", "") & vbCrLf)
            strB.Append(jqBut2.Build())
            strB.Append(FormEnd() & vbCrLf)
            strB.Append("</td>")

            strB.Append("</tr>" & vbCrLf & vbCrLf)

            'end of full table needed to display the list of sliding tab groups
            strB.Append("</table>" & vbCrLf & vbCrLf)

            'complete
            Return strB.ToString
        Catch ex As Exception
            ' As with the main content, the error text takes the place of the selector row.
            Return "Error generating event page filter selectors: " & ex.Message
        End Try
    End Function
#End Region

End Class
End Namespace
