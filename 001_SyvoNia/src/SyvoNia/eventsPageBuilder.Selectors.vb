' Handles the events page's selector (filter) postbacks and supplies helpers for building event
' rows. A postback first loads or creates the current user's event selector and scans the posted
' parts once for a reset request and for device-filter checkbox changes, which only queue
' client-side multiselect commands. A second pass, skipped on reset, copies each closed
' multiselect's value into the selector's Select1, Select2 or Select4 array and saves it. When
' anything was saved, the selector, content and heading divs are rebuilt and returned through
' divToUpdate. The shared helpers build action-name lists for command drop-downs, the row of
' end-of-line event buttons, and the note icon.
Option Strict On
Imports System.Text
Imports HomeSeerAPI
Imports Scheduler
Imports Scheduler.clsEventTrigger
Imports Scheduler.Classes
Imports Scheduler.PageBuilderAndMenu
Imports System.Text.RegularExpressions


Namespace SyvoNia
Partial Public Class eventsPageBuilder
    Inherits clsPageBuilder


    ''' <summary>
    ''' Two passes over Parts are needed because a reset found anywhere in the postback must win
    ''' over any selection-close parts in the same request. bDoUpdateFilter is set only after a
    ''' successful save, so a postback that changes nothing leaves divToUpdate untouched.
    ''' </summary>
    Private Sub postBackProc_Selectors(ByRef Parts As System.Collections.Specialized.NameValueCollection, ByRef Data As String)

        If Parts Is Nothing Then Exit Sub
        If Parts.Count < 1 Then Exit Sub

        Dim sPart As String
        Dim sValue As String
        Dim selectorData As clsSelector.clsSelectorData = Nothing
        Dim bFilterReset As Boolean = False
        Dim bDoUpdateFilter As Boolean = False

        sPart = ""
        sValue = ""

        'retrieve the event selector for current user,
        'fill parts of the event page with the selection criteria.
        'when event selector updates this page, only things which are updated are
        'in the div list and will be updated on the page.
        '--do not add anything to the page cmd list as it causes full reload
        Try
            ' Any exception while reading the stored selector is treated the same as having no
            ' selector, so a default one is built below.
            selectorData = gSelectors.GetSelector(PageUserName, clsSelector.D_or_E.Events)

        Catch ex As Exception
            selectorData = Nothing
        End Try

        If selectorData Is Nothing Then
            selectorData = New clsSelector.clsSelectorData(PageUserName)
            If selectorData Is Nothing Then Exit Sub
            ' The fresh selector is saved straight away, so the Save calls further down update an
            ' existing record for this user and the Events page.
            gSelectors.Save(selectorData, clsSelector.D_or_E.Events)
        End If

        'find event filter reset request
        For ix As Integer = 0 To Parts.Count - 1
            sPart = Parts.GetKey(ix)
            sValue = Parts.Item(sPart).Trim
            If sValue Is Nothing Then sValue = ""

            If Scheduler.Global_Utils.StringIsNullOrEmpty(sPart) Then Continue For

            ' Only the presence of this key matters; its value is ignored.
            If sPart.Trim.ToLower = "event_filter_reset" Then
                'reset request
                bFilterReset = True
            End If

            Dim sDevCat As String = ""
            ' The prefix test is case-insensitive, but sDevCat is cut from the untrimmed original
            ' key, so its case is kept and the "All" comparison below is case-sensitive. For
            ' example, "device_filter_0_All" gives sDevCat "All".
            If sPart.Trim.ToLower.StartsWith("device_filter_" & "0" & "_") Then
                sDevCat = sPart.Substring("device_filter_0_".Length)
                ' Ticking "All" clears every other choice in the ms_device_filter_0_1 multiselect
                ' and selects only All; ticking any other category just deselects All. Each change
                ' ends with 'refresh' so the widget redraws. These commands run in the browser
                ' only and change nothing in the stored selector.
                If sValue = "checked" Then
                    'new item
                    If sDevCat = "All" Then
                        'remove all other categories
                        pageCommands.Add("executefunction", "$('#ms_device_filter_0_1').multiselect('uncheckAll');")
                        pageCommands.Add("executefunction", "$(""#ms_device_filter_0_1 option[value='All']"").attr('selected', 'selected');")
                        pageCommands.Add("executefunction", "$('#ms_device_filter_0_1').multiselect('refresh');")
                    Else
                        'remove all selector
                        pageCommands.Add("executefunction", "$(""#ms_device_filter_0_1 option[value='All']"").removeAttr('selected');")
                        pageCommands.Add("executefunction", "$('#ms_device_filter_0_1').multiselect('refresh');")
                    End If
                Else
                    'remove item
                End If
            End If
        Next

        If bFilterReset Then

            'RESET request
            If Not selectorData Is Nothing Then
                ' One shared one-element array is given to all three selections, so Select1,
                ' Select2 and Select4 point to the same array object after a reset.
                Dim asAll As String() = New String() {"All"}
                selectorData.Select1 = asAll
                selectorData.Select2 = asAll
                selectorData.Select4 = asAll

                gSelectors.Save(selectorData, clsSelector.D_or_E.Events)
                bDoUpdateFilter = True
            End If

        Else

            For ix As Integer = 0 To Parts.Count - 1
                sPart = Parts.GetKey(ix)
                sValue = Parts.Item(sPart).Trim
                If sValue Is Nothing Then sValue = ""

                If Scheduler.Global_Utils.StringIsNullOrEmpty(sPart) Then Continue For

                ' Keys ending in ".close" arrive when a multiselect is closed; the value is the
                ' chosen items joined with "|".
                If sPart.Trim.ToLower = "set_group.close" Then
                    'group selection close
                    If Not selectorData Is Nothing Then
                        ' A single value is trimmed into a one-element array. A "|" list is split
                        ' as it is, without trimming each item, so "Lights|Garage" becomes
                        ' {"Lights","Garage"}.
                        If Not sValue.Contains("|") Then
                            selectorData.Select1 = New String() {sValue.Trim}
                        Else
                            selectorData.Select1 = Split(sValue, "|")
                        End If

                        gSelectors.Save(selectorData, clsSelector.D_or_E.Events)
                        bDoUpdateFilter = True
                    End If

                ElseIf sPart.Trim.ToLower = "set_type.close" Then

                    'event type selection close
                    If Not selectorData Is Nothing Then
                        If Not sValue.Contains("|") Then
                            selectorData.Select2 = New String() {sValue.Trim}
                        Else
                            selectorData.Select2 = Split(sValue, "|")
                        End If

                        gSelectors.Save(selectorData, clsSelector.D_or_E.Events)
                        bDoUpdateFilter = True
                    End If

                ElseIf sPart.Trim.ToLower = "device_filter_0.close" Then
                    'device, type and feature selection close
                    If Not selectorData Is Nothing Then
                        ' A single device-filter value is stored as a trimmed one-element array,
                        ' the same as for group and type.
                        If Not sValue.Contains("|") Then
                            selectorData.Select4 = New String() {sValue.Trim}
                        Else
                            'create selection array
                            Dim asDevFilter As String() = Split(sValue, "|")

                            ' With two or more items, any "All" entries (matched
                            ' case-insensitively) are taken out, null items are dropped, and one
                            ' "All" is put at the front. For example, "Lamp|all|Fan" becomes
                            ' {"All","Lamp","Fan"}. A one-item split is stored unchanged.
                            If (Not asDevFilter Is Nothing) AndAlso (asDevFilter.Count > 1) Then
                                ' if there is more than 1 item selected, test that 'All' was the thing which was clicked
                                ' and if so, remove it from the list(s)

                                Dim lDevs As New List(Of String)
                                Dim bFoundAll As Boolean = False

                                For Each sDev As String In asDevFilter
                                    If sDev Is Nothing Then Continue For
                                    If sDev.Trim.ToLower = "all" Then
                                        bFoundAll = True
                                        Continue For
                                    End If

                                    lDevs.Add(sDev)
                                Next

                                If bFoundAll Then
                                    lDevs.Insert(0, "All")
                                End If

                                asDevFilter = lDevs.ToArray
                            End If

                            selectorData.Select4 = asDevFilter
                        End If

                        gSelectors.Save(selectorData, clsSelector.D_or_E.Events)
                        bDoUpdateFilter = True
                    End If
                End If
            Next

        End If

        If bDoUpdateFilter Then

            Try
                ' Rebuilding the selectors is kept apart from the content rebuild, so if it
                ' throws, the event list and heading are still refreshed.
                divToUpdate.Add("EventPageSelectors", GetPage_Selectors())
            Catch ex As Exception

            End Try

            ' When no events exist at all, one is created first so the rebuilt content has a row
            ' to show.
            If (EventManager.Count < 1) Then Util_CreateNewEvent()

            ' Any exception here is swallowed, so neither EventPageContent nor EventPageHeading is
            ' added if gathering or rendering fails part way.
            Try
                Dim levents As List(Of List(Of EventClass)) = Nothing

                'gather events which fit the selection criteria
                levents = EventManager.EventsbyGroup(True, True, PageUserName)
                divToUpdate.Add("EventPageContent", GetPage_MainContent(levents, PageUserName) & vbCrLf)

                'find the event count in the selection retrieved
                Dim iev As Integer = Util_GetPage_EventCount(levents)

                'this updates the heading
                divToUpdate.Add("EventPageHeading", Util_GetPage_Heading(iev) & vbCrLf)
            Catch ex As Exception

            End Try

        End If

    End Sub

    ''' <summary>
    ''' Builds the structure for a command drop down and updates for an action
    ''' </summary>
    ''' <param name="action_type"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function Util_ActionNameUIStart(ByVal action_type As ACTION_TYPE) As structANUI()

        ' Returns Nothing when there is no EventManager or the action type cannot be created. An
        ' empty array means no named commands were found.
        Dim action As EvAct_BASE = Nothing

        If EventManager Is Nothing Then Return Nothing

        'temporary action to get command names.
        action = EventManager.CreateAction(action_type)
        If action Is Nothing Then Return Nothing

        Dim lANUI As New List(Of structANUI)
        Dim aANUI As structANUI

        ' Plugin commands expand into one entry per command offered by every loaded interface
        ' plugin. Every other action type gives a single entry named after the action, with
        ' Action_Sub 0.
        If action.Action_Type = ACTION_TYPE.HS4_Command _
        Then
            'plugin command

            'Go through interface plugins to find commands for each plugin
            If gHSPI Is Nothing Then Return lANUI.ToArray

            Dim iCountIOPlugs As Integer = 0 ' count interface plugins

            If PluginUtil.IOobjs Is Nothing Then Return lANUI.ToArray

            Dim oIOplug As AbstractPluginHolder = Nothing
            For ip As Integer = 0 To PluginUtil.IOobjs.Count - 1
                oIOplug = PluginUtil.IOobjs.Values(ip)
                If oIOplug Is Nothing Then Continue For

                ' Plugins without an interface are skipped and get no entries.
                If oIOplug.HasNoInterface() Then Continue For

                iCountIOPlugs += 1

                'Go through commands provided by this plugin
                Try
                    ' An exception while reading ActionCount or building the entries is caught, so
                    ' one failing plugin only loses its own commands and the loop moves on to the
                    ' next plugin.
                    If oIOplug.ActionCount < 1 Then Continue For

                    Try
                        ' Command indexes are 1-based, and the index is kept in Action_Sub so the
                        ' chosen entry can be traced back to the plugin's command number.
                        For cc As Integer = 1 To oIOplug.ActionCount

                            aANUI = New structANUI
                            Try
                                aANUI.Text = oIOplug.ActionName(cc)
                                aANUI.PlugIn = oIOplug.PluginName
                                aANUI.PlugInInst = oIOplug.InstanceName
                                aANUI.Action = ACTION_TYPE.HS4_Command
                                aANUI.Action_Sub = cc
                            Catch ex As Exception
                                ' If reading a name throws, Text is set to Nothing so the
                                ' blank-name test below drops that entry.
                                aANUI.Text = Nothing
                            End Try

                            ' Entries whose names are empty or only whitespace are never added.
                            If Not aANUI.Text Is Nothing AndAlso Not String.IsNullOrEmpty(aANUI.Text.Trim) Then
                                lANUI.Add(aANUI)
                            End If

                        Next
                    Catch ex As Exception

                    End Try
                Catch ex As Exception

                End Try
            Next


            'look up hstouch 
            If Not gHSTouchPlug Is Nothing Then

                ' The touch-server plugin held in gHSTouchPlug is listed after the interface
                ' plugins, under a fixed plugin label with an empty instance name, using the same
                ' 1-based indexing.
                If gHSTouchPlug.ActionCount >= 1 Then
                    Try
                        For cc As Integer = 1 To gHSTouchPlug.ActionCount

                            aANUI = New structANUI
                            Try
                                aANUI.Text = gHSTouchPlug.ActionName(cc)
                                aANUI.PlugIn = "HSTouch Server"
                                aANUI.PlugInInst = ""
                                aANUI.Action = ACTION_TYPE.HS4_Command
                                aANUI.Action_Sub = cc
                            Catch ex As Exception
                                aANUI.Text = Nothing
                            End Try

                            If Not aANUI.Text Is Nothing AndAlso Not String.IsNullOrEmpty(aANUI.Text.Trim) Then
                                lANUI.Add(aANUI)
                            End If
                        Next
                    Catch ex As Exception

                    End Try
                End If

            End If

        Else
            ' Non-command actions need no plugin fields. PlugInInst is left at its default.
            aANUI = New structANUI
            aANUI.Action = action.Action_Type
            aANUI.Action_Sub = 0
            aANUI.PlugIn = ""
            aANUI.Text = action.ActionName

            lANUI.Add(aANUI)
        End If

        Return lANUI.ToArray

    End Function

    ''' <summary>
    ''' Returns an empty string when sUnique or FormToPost is blank or evRef is below 1. Otherwise
    ''' it closes two open divs and then adds five buttons in a fixed order: run, enable/disable,
    ''' edit/save, delete, add/copy. A slot that is switched off is filled with a transparent
    ''' "...Dummy" button, so every row gets all five slots.
    ''' </summary>
    Private Shared Function Util_Add_Event_End_Buttons(ByVal sUnique As String, ByVal FormToPost As String, ByVal evRef As Integer, ByVal Edit As enumEditButtonMode, ByVal Run As Boolean, _
                                         ByVal Enabled As Boolean, ByVal EventDisabled As Boolean, ByVal Delete As Boolean, ByVal Add As Boolean, _
                                         ByVal AddType As enumAddButtonsType, Optional ByVal Copy As Boolean = False) As String

        If Scheduler.Global_Utils.StringIsNullOrEmpty(sUnique) Then Return ""


        If Scheduler.Global_Utils.StringIsNullOrEmpty(FormToPost) Then Return ""

        If evRef < 1 Then Return ""

        Dim enb As clsJQuery.jqButton
        Dim stb As New StringBuilder
        Dim sElementName As String = ""

        'end double div line
        ' i.e. </div></div>
        stb.Append(clsPageBuilder.DivEnd())

        If Run Then
            ' The run button is named with evRef ("Run_12" for event 12), while the other buttons
            ' are named with sUnique.
            enb = New clsJQuery.jqButton("Run_" & evRef.ToString, "Run", "Events", True)
            enb.imagePathNormal = "\images\HomeSeer\ui\run-event.png"
            enb.imagePathPressed = "\images\HomeSeer\ui\run-event-pressed.png"
            enb.toolTip = "Run the event actions. Note that the event trigger is ignored."

        Else
            enb = New clsJQuery.jqButton("RunDummy" & sUnique, "", "Events", False)
            enb.imagePathNormal = "\images\HomeSeer\ui\20-x-20_trans.png"

        End If

        stb.Append(enb.Build() & vbCrLf)

        If Enabled Then
            ' Clicking the icon switches the state. A disabled event shows an Enable_ button and
            ' an enabled one shows Disable_, both named with evRef.
            If EventDisabled Then
                enb = New clsJQuery.jqButton("Enable_" & evRef.ToString, "", "Events", True)
                enb.imagePathNormal = "\images\HomeSeer\ui\Disable.png"
                enb.toolTip = "Event is currently disabled, click to enable."
            Else
                enb = New clsJQuery.jqButton("Disable_" & evRef.ToString, "", "Events", True)
                enb.imagePathNormal = "\images\HomeSeer\ui\Enable-Check.png"
                enb.toolTip = "Event is enabled, click to disable."
            End If
        Else
            enb = New clsJQuery.jqButton("EnableDummy" & sUnique, "", "Events", False)
            enb.imagePathNormal = "\images\HomeSeer\ui\20-x-20_trans.png"
        End If

        stb.Append(enb.Build() & vbCrLf)


        If Edit = enumEditButtonMode.NoButton Then
            enb = New clsJQuery.jqButton("EditDummy" & sUnique, "", "Events", False)
            enb.imagePathNormal = "\images\HomeSeer\ui\20-x-20_trans.png"
        Else

            ' Expand and Collapse use the same element name and differ only in icon and tooltip.
            ' Global conditions use "GlobalCondEditAll"; every other AddType uses "EditAll_".
            If Edit = enumEditButtonMode.EditTop_Expand Then
                Select Case AddType
                    Case enumAddButtonsType.GlobalConditions
                        sElementName = "GlobalCondEditAll" & sUnique
                    Case Else
                        sElementName = "EditAll_" & sUnique
                End Select

                enb = New clsJQuery.jqButton(sElementName, "Edit", "Events", False)
                enb.imagePathNormal = "\images\HomeSeer\ui\Expand.png"
                Select Case AddType
                    Case enumAddButtonsType.GlobalConditions
                        enb.toolTip = "Edit all Group Conditions"
                    Case Else
                        enb.toolTip = "Edit all parts of this event."
                End Select


            ElseIf Edit = enumEditButtonMode.EditTop_Collapse Then
                Select Case AddType
                    Case enumAddButtonsType.GlobalConditions
                        sElementName = "GlobalCondEditAll" & sUnique
                    Case Else
                        sElementName = "EditAll_" & sUnique
                End Select

                enb = New clsJQuery.jqButton(sElementName, "Edit", "Events", False)
                enb.imagePathNormal = "\images\HomeSeer\ui\Collapse.png"
                Select Case AddType
                    Case enumAddButtonsType.GlobalConditions
                        enb.toolTip = "Collapse all Group Conditions which are configured."
                    Case Else
                        enb.toolTip = "Collapse all Event parts which are configured."
                End Select


            Else

                ' In Edit mode each AddType gets its own Edit... prefix. In the save state the
                ' Events type keeps "EditAll_" while the others switch to Save... names.
                If Edit = enumEditButtonMode.Edit Then
                    'Should be set to edit state
                    Select Case AddType
                        Case enumAddButtonsType.Events
                            sElementName = "EditAll_" & sUnique
                        Case enumAddButtonsType.Action
                            sElementName = "EditAct_" & sUnique
                        Case enumAddButtonsType.Trigger
                            sElementName = "EditTrig_" & sUnique
                        Case enumAddButtonsType.GlobalActions
                            sElementName = "EditGlobalAct_" & sUnique
                        Case enumAddButtonsType.GlobalConditions
                            sElementName = "EditGlobalCond_" & sUnique
                    End Select

                    enb = New clsJQuery.jqButton(sElementName, "Edit", "Events", False)
                    enb.imagePathNormal = "\images\HomeSeer\ui\Expand.png"
                    Select Case AddType
                        Case enumAddButtonsType.Events
                            enb.toolTip = "Make changes to this event."
                        Case enumAddButtonsType.Action
                            enb.toolTip = "Make changes to this event action."
                        Case enumAddButtonsType.Trigger
                            enb.toolTip = "Make changes to this trigger or condition."
                        Case enumAddButtonsType.GlobalActions
                            enb.toolTip = "Make changes to this global action."
                        Case enumAddButtonsType.GlobalConditions
                            enb.toolTip = "Make changes to this global condition."
                    End Select

                Else

                    'Should be set to save state
                    Select Case AddType
                        Case enumAddButtonsType.Events
                            sElementName = "EditAll_" & sUnique
                        Case enumAddButtonsType.Action
                            sElementName = "SaveAct_" & sUnique
                        Case enumAddButtonsType.Trigger
                            sElementName = "SaveTrig_" & sUnique
                        Case enumAddButtonsType.GlobalActions
                            sElementName = "SaveGlobalAct_" & sUnique
                        Case enumAddButtonsType.GlobalConditions
                            sElementName = "SaveGlobalCond_" & sUnique
                    End Select

                    enb = New clsJQuery.jqButton(sElementName, "Save", "Events", False)
                    enb.imagePathNormal = "\images\HomeSeer\ui\Collapse.png"
                    Select Case AddType
                        Case enumAddButtonsType.Events
                            enb.toolTip = "Collapse this event if it is configured properly."
                        Case enumAddButtonsType.Action
                            enb.toolTip = "Collapse this action if it is configured properly."
                        Case enumAddButtonsType.Trigger
                            enb.toolTip = "Collapse this trigger or condition if it is configured properly."
                        Case enumAddButtonsType.GlobalActions
                            enb.toolTip = "Collapse this global action if it is configured properly."
                        Case enumAddButtonsType.GlobalConditions
                            enb.toolTip = "Collapse this global condition if it is configured properly."
                    End Select

                End If

            End If

        End If


        stb.Append(enb.Build() & vbCrLf)

        ' Events and triggers share the "Delete" prefix, so their names differ only by sUnique.
        ' Likewise events and triggers share "AddTrigger" below.
        If Delete Then
            Select Case AddType
                Case enumAddButtonsType.Events
                    sElementName = "Delete" & sUnique
                Case enumAddButtonsType.Action
                    sElementName = "DeleteAct" & sUnique
                Case enumAddButtonsType.Trigger
                    sElementName = "Delete" & sUnique
                Case enumAddButtonsType.GlobalActions
                    sElementName = "DeleteGlobalAct" & sUnique
                Case enumAddButtonsType.GlobalConditions
                    sElementName = "DeleteGlobalCond" & sUnique
            End Select

            enb = New clsJQuery.jqButton(sElementName, "", "Events", True)
            enb.imagePathNormal = "\images\HomeSeer\ui\Delete.png"
            Select Case AddType
                Case enumAddButtonsType.Events
                    enb.toolTip = "Delete this event."
                Case enumAddButtonsType.Action
                    enb.toolTip = "Delete this action."
                Case enumAddButtonsType.Trigger
                    enb.toolTip = "Delete this trigger."
                Case enumAddButtonsType.GlobalActions
                    enb.toolTip = "Delete this global action."
                Case enumAddButtonsType.GlobalConditions
                    enb.toolTip = "Delete this global condition."
            End Select
        Else
            enb = New clsJQuery.jqButton("DeleteDummy" & sUnique, "", "Events", False)
            enb.imagePathNormal = "\images\HomeSeer\ui\20-x-20_trans.png"
        End If

        stb.Append(enb.Build() & vbCrLf)

        If Add Then
            Select Case AddType
                Case enumAddButtonsType.Events
                    sElementName = "AddTrigger" & sUnique
                Case enumAddButtonsType.Action
                    sElementName = "AddAction" & sUnique
                Case enumAddButtonsType.Trigger
                    sElementName = "AddTrigger" & sUnique
                Case enumAddButtonsType.GlobalActions
                    sElementName = "AddGlobalAction" & sUnique
                Case enumAddButtonsType.GlobalConditions
                    sElementName = "AddGlobalCondition" & sUnique
            End Select

            enb = New clsJQuery.jqButton(sElementName, "", "Events", True)
            enb.imagePathNormal = "\images\HomeSeer\ui\Add_Below.png"
            Select Case AddType
                Case enumAddButtonsType.Events
                    enb.toolTip = "Add an event."
                Case enumAddButtonsType.Action
                    enb.toolTip = "Add an action."
                Case enumAddButtonsType.Trigger
                    enb.toolTip = "Add a trigger or condition."
                Case enumAddButtonsType.GlobalActions
                    enb.toolTip = "Add a global action."
                Case enumAddButtonsType.GlobalConditions
                    enb.toolTip = "Add a global condition."
            End Select
        Else
            ' The copy button is offered only when the add button is not, because both use the
            ' last slot.
            If Copy Then
                enb = New clsJQuery.jqButton("Copy" & sUnique, "", "Events", True)
                enb.imagePathNormal = "\images\HomeSeer\ui\duplicate.png"
                enb.toolTip = "Copy this Event."
            Else
                enb = New clsJQuery.jqButton("AddDummy" & sUnique, "", "Events", False)
                enb.imagePathNormal = "\images\HomeSeer\ui\20-x-20_trans.png"
            End If
        End If

        stb.Append(enb.Build() & vbCrLf)

        Return stb.ToString

    End Function

    ''' <summary>
    ''' Adds a group to the user's group selection (Select1) if it is missing and saves it. A blank
    ''' or whitespace-only group is stored as the literal "Null" item.
    ''' </summary>
    Private Sub Util_AddToGroupSelector(ByVal sGroup As String)

        If sGroup Is Nothing Then Exit Sub

        sGroup = sGroup.Trim

        Dim selectorData As clsSelector.clsSelectorData = Nothing

        Try
            ' A failed lookup counts as no selector. The new one built below is persisted by the
            ' Save that follows.
            selectorData = gSelectors.GetSelector(PageUserName, clsSelector.D_or_E.Events)

        Catch ex As Exception
            selectorData = Nothing
        End Try


        If selectorData Is Nothing Then
            selectorData = New clsSelector.clsSelectorData(PageUserName)
            If selectorData Is Nothing Then Exit Sub
        End If

        ' The list is created first so the add-if-missing call has a list to work on.
        If selectorData.colSelect1 Is Nothing Then selectorData.colSelect1 = New List(Of String)

        If sGroup.Trim = "" Then
            selectorData.Select1AddIfMissing("Null")
            gSelectors.Save(selectorData, clsSelector.D_or_E.Events)
        Else
            selectorData.Select1AddIfMissing(sGroup)
            gSelectors.Save(selectorData, clsSelector.D_or_E.Events)
        End If

    End Sub


    ''' <summary>
    ''' Works like the group version, but for the type selection (Select2); null or blank types
    ''' return early without saving anything.
    ''' </summary>
    Private Sub Util_AddToTypeSelector(ByVal sType As String)

        If sType Is Nothing Then Exit Sub
        If String.IsNullOrEmpty(sType.Trim) Then Exit Sub

        sType = sType.Trim

        Dim selectorData As clsSelector.clsSelectorData = Nothing

        Try
            selectorData = gSelectors.GetSelector(PageUserName, clsSelector.D_or_E.Events)
        Catch ex As Exception
            selectorData = Nothing
        End Try

        If selectorData Is Nothing Then
            selectorData = New clsSelector.clsSelectorData(PageUserName)
            If selectorData Is Nothing Then Exit Sub
        End If

        If selectorData.colSelect2 Is Nothing Then selectorData.colSelect2 = New List(Of String)

        If sType.Trim = "" Then
            selectorData.Select2AddIfMissing("Null")
            gSelectors.Save(selectorData, clsSelector.D_or_E.Events)
        Else
            selectorData.Select2AddIfMissing(sType)
            gSelectors.Save(selectorData, clsSelector.D_or_E.Events)
        End If

    End Sub

    ''' <summary>
    ''' Returns the display name of one entry, or an empty string for a null or empty array. Entries
    ''' with blank text are dropped, and each remaining one is paired with its action type as an
    ''' integer.
    ''' </summary>
    Private Shared Function Util_ANUI_To_String(ByRef ANUI() As structANUI, ByVal SelIndex As Integer) As String

        If ANUI Is Nothing Then Return ""
        If ANUI.Count < 1 Then Return ""

        Dim bIsSelected As Boolean = False
        Dim bTestSelect As Boolean = False
        Dim lsData As New List(Of Scheduler.Classes.Pair)
        Dim p As Scheduler.Classes.Pair

        ' A negative SelIndex means no selection was asked for; zero or more is matched against
        ' the action type number.
        If SelIndex < 0 Then
        Else
            bTestSelect = True
        End If


        For Each a As structANUI In ANUI
            If Scheduler.Global_Utils.StringIsNullOrEmpty(a.Text) Then Continue For

            p = New Scheduler.Classes.Pair
            p.Name = a.Text.Trim
            p.Value = Convert.ToInt32(a.Action).ToString
            lsData.Add(p)
        Next

        Dim ic As Integer = 0

        For Each p In lsData
            bIsSelected = False

            ' With a SelIndex, the first entry whose action type equals it wins. Without one, the
            ' second entry (position 1) is chosen. If nothing matches, the first entry is
            ' returned, so a one-entry list always gives that entry.
            If bTestSelect Then
                'by ID
                If Convert.ToInt32(p.Value) = SelIndex Then bIsSelected = True
            Else
                If ic = 1 Then bIsSelected = True
            End If

            If bIsSelected Then
                Return p.Name
            End If

            ic += 1
        Next

        Return lsData.Item(0).Name

    End Function

    ''' <summary>
    ''' Builds the clickable note icon for an event, named "note_" plus evRef, with the note text as
    ''' its tooltip.
    ''' </summary>
    Private Shared Function Util_BuildUserNoteSpan(ByRef ev As EventClass) As String

        Dim stb As New StringBuilder
        Dim b As New clsJQuery.jqButton("note_" & ev.evRef.ToString, "", "Events", False)

        ' A null note is replaced with an empty string on the event object itself, not only
        ' locally.
        If ev.UserNote Is Nothing Then ev.UserNote = ""

        ' A note that is empty or only whitespace shows the empty note icon; any other text shows
        ' the filled icon.
        If String.IsNullOrEmpty(ev.UserNote.Trim) Then
            'show blank note
            b.imagePathNormal = "images/HomeSeer/ui/note.gif"
        Else
            'show note
            b.imagePathNormal = "images/HomeSeer/ui/note-filled.gif"
        End If

        b.toolTip = ev.UserNote

        stb.Append(b.Build)

        Return stb.ToString

    End Function

End Class
End Namespace
