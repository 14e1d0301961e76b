' Handles form posts from the events page, changing one event's actions and saving and
' re-rendering whatever changed. postBackProc parses the posted query string and offers it to the
' event handler, then the group handler, and only when both return False to the action, trigger
' and selector handlers in that order; the base class always gets the call afterwards.
' postBackProc_EventActions reads every posted key twice. The first pass collects flags and
' drag/drop endpoints, and the second, which runs only when no drag/drop pair was found, applies
' per-action edits. A shared evTrig and EvChanged pair decides which single event is saved and
' redrawn at the end.
Option Strict On
Option Explicit On
Imports System.Collections.Generic

Namespace SyvoNia
Partial Public Class eventsPageBuilder
    Inherits Scheduler.PageBuilderAndMenu.clsPageBuilder
#Region "Post Back Processing Routine"
    Public Overrides Function postBackProc(ByRef state As Scheduler.StateObject, ByVal Data As String) As String
        ' An empty post is passed straight to the base class, so PageUserName stays unset and no
        ' handler runs.
        If Scheduler.Global_Utils.StringIsNullOrEmpty(Data) Then Return MyBase.postBackProc(state, Data)
        ' PageUserName falls back in three steps: when unset it takes state.UserName, when blank
        ' it takes state.UserName again, and when it is still blank it becomes "default". The
        ' per-user ActionModeAdvanced lookups below therefore always have a non-blank key.
        If PageUserName Is Nothing Then
            PageUserName = state.UserName
        End If
        If String.IsNullOrEmpty(PageUserName.Trim()) Then
            PageUserName = state.UserName
        End If
        If String.IsNullOrEmpty(PageUserName.Trim()) Then
            PageUserName = "default"
        End If
        ' The whole post body is decoded as URL-encoded name/value pairs. Each control's name is
        ' the key and its posted value is the data.
        Dim parts = System.Web.HttpUtility.ParseQueryString(Data)

        If parts Is Nothing Then Return MyBase.postBackProc(state, Data)
        If parts.Count < 1 Then Return MyBase.postBackProc(state, Data) ' emty 

        ' Each handler returns True when it consumed the post, which stops the chain. The last
        ' three have no return value, so all of them run once both the event and group handlers
        ' return False.
        If Not postBackProc_Events(parts, Data, state) Then
            If Not postBackProc_Group(state, parts, Data) Then
                postBackProc_EventActions(parts, Data)
                postBackProc_EventTriggers(parts, Data)
                postBackProc_Selectors(parts, Data)
            End If
        End If
        Return MyBase.postBackProc(state, Data)
    End Function

#Region "Post Back Processing - Events Triggers"
    ''' <summary>
    ''' Applies action-related controls from a post to the stored events. Both passes decode each
    ''' key with Util_Get_Control_Info and skip keys that do not decode or that belong to a trigger
    ''' or group. The method keeps the last event touched in evTrig, and if EvChanged is set it
    ''' saves that event and replaces its "EventActions_&lt;evRef&gt;" div with freshly built HTML.
    ''' </summary>
    Private Sub postBackProc_EventActions(ByRef Parts As System.Collections.Specialized.NameValueCollection, ByRef Data As String)

        If Parts Is Nothing Then Exit Sub
        If Parts.Count < 1 Then Exit Sub

        Dim key As String = ""
        Dim thisData As String = ""

        Dim DeleteActEvRef As Integer
        Dim Trig As Scheduler.Classes.EventClass = Nothing

        Dim evTrig As Scheduler.Classes.EventClass = Nothing

        Dim Action As Scheduler.Classes.EvAct_BASE

        Dim DragInfo As EventWebControlInfo = New EventWebControlInfo
        Dim DropInfo As EventWebControlInfo = New EventWebControlInfo

        Dim ClientData2 As String
        Dim IU As Boolean
        Dim IC As Boolean
        Dim IA As Boolean
        ' CheckActMode becomes True once both a dragged and a dropped control with a positive
        ' EvRef have been seen. When it is set, the reorder path runs instead of the second pass.
        Dim CheckActMode As Boolean = False
        Dim EvChanged As Boolean = False

        ' Set only by an "AddAction" control in the second pass: addACtnumber receives that
        ' control's EvRef and DeleteACtnumber its TriggerORActionID, and together they place the
        ' new blank action.
        Dim addACtnumber As Integer = -1
        Dim DeleteACtnumber As Integer = -1

        ' First pass: records flags and drag/drop endpoints and handles the advanced-mode toggle.
        ' It makes no action edits, so the second pass can rely on IA and IU having been set by
        ' any key, whatever the key order.
        For I = 0 To Parts.Count - 1
            key = Parts.GetKey(I)
            ' If a key is posted more than once, NameValueCollection.Item returns all its values
            ' joined by commas, and the string compares below would then fail to match.
            thisData = Parts.Item(key) ' assume there is only one item with this key
            thisData = thisData.Trim

            If Scheduler.Global_Utils.StringIsNullOrEmpty(key) Then Continue For
            Try
                If key.Trim = "id" Then Continue For ' should never submit an id

                Dim CInfo As EventWebControlInfo = Util_Get_Control_Info(key.Trim())
                If Not CInfo.Decoded Then Continue For
                If CInfo.TrigActGroup = enumTAG.Trigger Or CInfo.TrigActGroup = enumTAG.Group Then Continue For
                Select Case CInfo.Name_or_ID
                    ' The toggle stores the reverse of the flag in the key. A key containing
                    ' "_true" saves ActionModeAdvanced = False for this user, and one containing
                    ' "_false" saves True. Only the owning group's slider is refreshed, although
                    ' EvChanged is set whenever the event exists.
                    Case "AdvancedModeA" '  evUseAdvancedAct
                        evTrig = Scheduler.Global_Vars2.EventManager.GetEvent(CInfo.EvRef)
                        If evTrig IsNot Nothing Then
                            EvChanged = True
                            If key.ToLower.Contains("_true") Then
                                If Not Scheduler.Global_Utils.StringIsNullOrEmpty(PageUserName) Then
                                    If Global_Vars2.WebUserInformation IsNot Nothing Then
                                        Global_Vars2.WebUserInformation.Data(PageUserName).ActionModeAdvanced = False
                                        DIV_Refresh_Events_Slider_Selected(evTrig.EvGroup.Group, evTrig.EvGroup.Ref) 'need refresh
                                    End If
                                End If
                            ElseIf key.ToLower.Contains("_false") Then
                                If Not Scheduler.Global_Utils.StringIsNullOrEmpty(PageUserName) Then
                                    If Global_Vars2.WebUserInformation IsNot Nothing Then
                                        Global_Vars2.WebUserInformation.Data(PageUserName).ActionModeAdvanced = True
                                        DIV_Refresh_Events_Slider_Selected(evTrig.EvGroup.Group, evTrig.EvGroup.Ref) 'need refresh
                                    End If
                                End If
                            End If
                        End If
                    Case "AddAction" '  EventActionAdd
                        ' IA blocks the "Act" handling in the second pass and enables adding a
                        ' blank action after it.
                        IA = True
                    Case "DeleteAct" ' EventActionDelete
                        ' IU marks a delete request. While it is set, the second pass skips
                        ' "ActTHENNEVER" and "Act" keys and runs the "DeleteAct" removal instead.
                        DeleteActEvRef = CInfo.EvRef
                        IU = True
                    Case "DivEvActDrag"
                        ' The drag script posts "dragged" on the source control and "dropped" on
                        ' the target. The test for both is made after either one arrives, so their
                        ' order in the post does not matter.
                        If thisData.Trim = "dragged" Then
                            DragInfo = CInfo
                            If DragInfo.EvRef > 0 And DropInfo.EvRef > 0 Then CheckActMode = True
                        ElseIf thisData.Trim = "dropped" Then
                            DropInfo = CInfo
                            If DragInfo.EvRef > 0 And DropInfo.EvRef > 0 Then CheckActMode = True
                        End If
                End Select 'CInfo.Name_or_ID

            Catch ex As Exception
                ' An exception on one key is logged and the loop continues with the next key, so
                ' one bad control cannot block the rest of the post.
                Call Global_Utils.WriteMon("Error", "Exception in post processing of the Events page (0): " & ex.Message)
            End Try
        Next

        ' Reordering only acts when source and target belong to the same event and have different
        ' IDs. Any other drag/drop pair leaves the event untouched, but it still skips the second
        ' pass.
        If CheckActMode Then
            Try
                Trig = Scheduler.Global_Vars2.EventManager.GetEvent(DragInfo.EvRef)
            Catch ex As Exception
                Trig = Nothing
            End Try
            If Trig Is Nothing Then
            Else
                ' change the action id
                evTrig = Trig

                If (DragInfo.EvRef <> DropInfo.EvRef) OrElse (DragInfo.TriggerORActionID = DropInfo.TriggerORActionID) Then
                ElseIf Trig IsNot Nothing Then
                    Dim Action2Move As Scheduler.Classes.EvAct_BASE = Nothing
                    ' The action is found by the source control's ID, removed, given the target's
                    ' ID as its Action_Order, and re-added to the first conditional action list.
                    ' For example, dragging action 2 onto action 5 removes action 2 and re-adds it
                    ' with Action_Order 5.
                    Action2Move = Trig.ConditionalActions(0).GetOne(DragInfo.TriggerORActionID)
                    If Action2Move IsNot Nothing Then
                        Trig.ConditionalActions(0).Remove(DragInfo.TriggerORActionID)
                        Action2Move.Action_Order = DropInfo.TriggerORActionID
                        Trig.ConditionalActions(0).Add(Action2Move)

                    End If
                End If
            End If
            ' This is set even when the event was not found. The final save still depends on
            ' evTrig, which the advanced-mode toggle may have set earlier.
            EvChanged = True ' changes ARE made
        Else


            ' Second pass: applies edits per control. Keys with empty values are skipped here,
            ' unlike in the first pass, so clicked links and buttons must post a non-empty value
            ' to be handled.
            For I = 0 To Parts.Count - 1
                key = Parts.GetKey(I)
                If Scheduler.Global_Utils.StringIsNullOrEmpty(key) Then Continue For
                thisData = Parts.Item(key).Trim
                If Scheduler.Global_Utils.StringIsNullOrEmpty(thisData) Then Continue For
                Try
                    thisData = Parts.Item(key).Trim
                    If key.Trim = "id" Then Continue For ' should never submit an id
                    Dim CInfo As EventWebControlInfo = Util_Get_Control_Info(key.Trim)
                    If CInfo.Decoded Then
                        If CInfo.TrigActGroup = enumTAG.Trigger Or CInfo.TrigActGroup = enumTAG.Group Then Continue For ' should never submit a trigger
                        ' Every case below looks the event up by the control's EvRef and does
                        ' nothing when the lookup fails or throws.
                        If CInfo.EvRef > 0 Then ' valid event ' shoud always be valid
                            Try
                                Trig = Scheduler.Global_Vars2.EventManager.GetEvent(CInfo.EvRef)
                            Catch ex As Exception
                                Trig = Nothing
                            End Try
                            If Not (Trig Is Nothing) Then
                                ' do we have the action and trigger in play here ?                       
                                Select Case CInfo.Name_or_ID
                                    Case "EventOptionsTab"
                                        ' Closing the options tab only redraws this one event. Any
                                        ' other tab value is ignored.
                                        Select Case thisData
                                            Case "tab_close"
                                                DIV_Refresh_SingleEvent(Trig)
                                            Case Else
                                        End Select
                                    Case "ActTHENNEVER"
                                        If Not IU Then
                                            Action = Nothing
                                            evTrig = Trig
                                            Try
                                                Action = Trig.ConditionalActions(0).GetOne(CInfo.TriggerORActionID)
                                            Catch ex As Exception
                                                Action = Nothing
                                            End Try
                                            If Action Is Nothing Then
                                            Else
                                                ' "then" clears the THEN flag and "never" sets it.
                                                ' Each branch acts only when the flag actually
                                                ' differs, so reposting the current state leaves
                                                ' EvChanged unchanged.
                                                Select Case thisData.Trim
                                                    Case "then"
                                                        If Action.MiscCheck(Scheduler.Classes.evActMISC.THEN) Then
                                                            Action.Misc_Clear(Scheduler.Classes.evActMISC.THEN)
                                                            EvChanged = True

                                                        End If
                                                    Case "never"
                                                        If Action.MiscCheck(Scheduler.Classes.evActMISC.THEN) = False Then
                                                            Action.Misc_Set(Scheduler.Classes.evActMISC.THEN)
                                                            EvChanged = True

                                                        End If
                                                    Case Else
                                                End Select
                                            End If
                                        End If
                                    Case "EditAct" ' clicked an edit act link
                                        Action = Nothing
                                        evTrig = Trig
                                        Try
                                            Action = Trig.ConditionalActions(0).GetOne(CInfo.TriggerORActionID)
                                        Catch ex As Exception
                                            Action = Nothing
                                        End Try
                                        If Action Is Nothing Then
                                        Else
                                            ' Opening an action for editing marks it Disabled and
                                            ' no longer New_. Saving it clears both flags again.
                                            Action.Misc_Clear(Scheduler.Classes.evActMISC.New_)
                                            Action.Misc_Set(Scheduler.Classes.evActMISC.Disabled)
                                            EvChanged = True
                                        End If
                                    Case "SaveAct" ' clicked save UI action
                                        Action = Nothing
                                        evTrig = Trig ' need to update web UI in case...
                                        Try
                                            Action = Trig.ConditionalActions(0).GetOne(CInfo.TriggerORActionID)
                                        Catch ex As Exception
                                            Action = Nothing
                                        End Try
                                        If Action Is Nothing Then
                                        Else
                                            Action.Misc_Clear(Scheduler.Classes.evActMISC.New_)
                                            Action.Misc_Clear(Scheduler.Classes.evActMISC.Disabled)
                                            EvChanged = True
                                        End If
                                    ' The value posted for an action category picks the action
                                    ' type. A value with an underscore has the form
                                    ' "<plugin>[:<instance>]_<number>"; the part before the colon
                                    ' becomes the plug-in name, the part after it the instance,
                                    ' the number after the underscore becomes tANumber, and the
                                    ' type is fixed at 99. Any other value is read with Val.
                                    Case "Act" ' user clicked a category to add an action
                                        If IU = False And IA = False Then
                                            Action = Nothing
                                            evTrig = Trig
                                            Try
                                                Action = Trig.ConditionalActions(0).GetOne(CInfo.TriggerORActionID)
                                            Catch ex As Exception
                                                Action = Nothing
                                            End Try

                                            Dim tActionInt As Integer = -1
                                            Dim tANumber As Integer = 1
                                            Dim tPlugName As String = ""
                                            Dim tPlugInst As String = ""
                                            Try
                                                If thisData.Contains("_") Then
                                                    Dim vActs() = Split(thisData, "_")
                                                    If vActs(0).Contains(":") Then
                                                        tPlugName = Global_Utils.MidString(vActs(0), 1, ":").Trim
                                                        tPlugInst = Global_Utils.MidString(vActs(0), 2, ":").Trim
                                                    Else
                                                        tPlugName = vActs(0).Trim
                                                    End If
                                                    tANumber = Convert.ToInt32(vActs(1))
                                                    tActionInt = Convert.ToInt32(99)
                                                Else
                                                    ' Val reads only the leading number, so "3" gives
                                                    ' type 3 and non-numeric text gives 0, which still
                                                    ' counts as a valid type. For an underscore value
                                                    ' such as "P_x", Convert.ToInt32 throws, tActionInt
                                                    ' becomes -2, and nothing is changed.
                                                    tActionInt = Convert.ToInt32(Val(thisData.Trim))
                                                End If
                                            Catch ex As Exception
                                                tActionInt = -2
                                            End Try
                                            If tActionInt < 0 Then ' do nothing
                                            Else
                                                Dim d2a As Scheduler.Classes.ACTION_TYPE = CType(tActionInt, Scheduler.Classes.ACTION_TYPE)
                                                Dim change As Boolean = False
                                                Dim APlugin As Scheduler.Classes.EvACT_PLUGIN

                                                ' A negative control ID with no matching action
                                                ' means a new first action. It is created with
                                                ' Action_Order 0 and marked New_. A pause action is
                                                ' instead marked ExecuteLast and not New_.
                                                If Action Is Nothing And CInfo.TriggerORActionID < 0 Then ' need to create a default action
                                                    Action = Scheduler.Global_Vars2.EventManager.CreateAction(d2a)
                                                    If Not (Action Is Nothing) Then
                                                        Action.Action_Order = 0
                                                        If d2a <> Scheduler.Classes.ACTION_TYPE.action_Pause Then
                                                            Action.Misc_Set(Scheduler.Classes.evActMISC.New_)
                                                            Action.Misc_Clear(Scheduler.Classes.evActMISC.ExecuteLast)
                                                        Else ' pause is execute last always on create
                                                            Action.Misc_Clear(Scheduler.Classes.evActMISC.New_)
                                                            Action.Misc_Set(Scheduler.Classes.evActMISC.ExecuteLast)
                                                        End If

                                                        ' The plug-in fields are filled only when the
                                                        ' created action reports action_PlugIn. It is linked
                                                        ' back to this event through evRef.
                                                        If Action.Action_Type = Scheduler.Classes.ACTION_TYPE.action_PlugIn Then
                                                            APlugin = CType(Action, Scheduler.Classes.EvACT_PLUGIN)
                                                            APlugin.mvarAI.TANumber = tANumber
                                                            APlugin.mvarPlugName = tPlugName
                                                            APlugin.mvarInstance = tPlugInst
                                                            APlugin.mvarAI.evRef = Trig.evRef
                                                        End If

                                                        Trig.ConditionalActions(0).Add(Action)

                                                        EvChanged = True
                                                    End If
                                                Else
                                                    ' An existing action is replaced when its type
                                                    ' differs or, for a plug-in, when its number, name
                                                    ' or instance differs. The replacement keeps the old
                                                    ' Action_Order, and an action_AI replacement also
                                                    ' starts Disabled.
                                                    If Action IsNot Nothing Then ' the action type is different!!
                                                        If Action.Action_Type <> d2a Then change = True
                                                        If Action.Action_Type = Scheduler.Classes.ACTION_TYPE.action_PlugIn Then
                                                            APlugin = CType(Action, Scheduler.Classes.EvACT_PLUGIN)
                                                            If APlugin.mvarAI.TANumber <> tANumber Then change = True
                                                            If APlugin.mvarPlugName <> tPlugName Then change = True
                                                            If APlugin.pi_Instance <> tPlugInst Then change = True
                                                        End If
                                                        If change Then
                                                            Dim pOrder As Integer = Action.Action_Order

                                                            Trig.ConditionalActions(0).Remove(CInfo.TriggerORActionID)
                                                            Action = Nothing
                                                            Action = Scheduler.Global_Vars2.EventManager.CreateAction(d2a)
                                                            If Not (Action Is Nothing) Then
                                                                Action.Action_Order = pOrder
                                                                If d2a <> Scheduler.Classes.ACTION_TYPE.action_Pause Then
                                                                    Action.Misc_Set(Scheduler.Classes.evActMISC.New_)
                                                                    Action.Misc_Clear(Scheduler.Classes.evActMISC.ExecuteLast)
                                                                Else ' pause is execute last always on create
                                                                    Action.Misc_Clear(Scheduler.Classes.evActMISC.New_)
                                                                    Action.Misc_Set(Scheduler.Classes.evActMISC.ExecuteLast)
                                                                End If
                                                                If Action.Action_Type = Scheduler.Classes.ACTION_TYPE.action_PlugIn Then
                                                                    APlugin = CType(Action, Scheduler.Classes.EvACT_PLUGIN)
                                                                    APlugin.mvarAI.TANumber = tANumber
                                                                    APlugin.mvarPlugName = tPlugName
                                                                    APlugin.mvarInstance = tPlugInst
                                                                    APlugin.mvarAI.evRef = Trig.evRef
                                                                End If
                                                                If Action.Action_Type = Scheduler.Classes.ACTION_TYPE.action_AI Then
                                                                    Action.Misc_Set(Scheduler.Classes.evActMISC.Disabled)
                                                                End If

                                                                Trig.ConditionalActions(0).Add(Action)

                                                            End If
                                                            EvChanged = True

                                                        Else
                                                            ' When the type is unchanged, the whole post body
                                                            ' goes to the action's own ProcessPostUI so it can
                                                            ' read its own fields. Its reply, or "" when it is
                                                            ' null or empty, becomes the action's UIMessage.
                                                            Action.Misc_Clear(Scheduler.Classes.evActMISC.New_) ' gets rid of new settings
                                                            ' this page should not have anything else to do

                                                            ClientData2 = ""
                                                            ClientData2 = Action.ProcessPostUI(Data, CInfo.TriggerORActionID)
                                                            If Scheduler.Global_Utils.StringIsNullOrEmpty(ClientData2) Then ClientData2 = ""

                                                            EvChanged = True
                                                            Action.UIMessage = ClientData2
                                                        End If
                                                    End If
                                                End If
                                            End If
                                        End If
                                    Case "DeleteAct"
                                        ' IU is set by any "DeleteAct" key in the first pass. Each
                                        ' "DeleteAct" key with a non-empty value then removes its
                                        ' own action, if that action exists.
                                        If IU Then
                                            Action = Nothing
                                            evTrig = Trig
                                            Try
                                                Action = Trig.ConditionalActions(0).GetOne(CInfo.TriggerORActionID)
                                            Catch ex As Exception
                                                Action = Nothing
                                            End Try
                                            If Action Is Nothing Then
                                            Else
                                                Trig.ConditionalActions(0).Remove(CInfo.TriggerORActionID)
                                                EvChanged = True

                                            End If
                                        End If
                                    Case "AddAction"
                                        ' This records which event gets a blank action and the ID
                                        ' after which it goes. The addition itself waits until the
                                        ' loop ends.
                                        addACtnumber = CInfo.EvRef
                                        DeleteACtnumber = CInfo.TriggerORActionID
                                End Select 'CInfo.Name_or_ID
                            End If ' EVREF
                        Else
                            ' new event  
                        End If

                    End If
                Catch ex As Exception
                    Call Global_Utils.WriteMon("Error", "Exception in post processing of the Events page (1): " & ex.Message)
                End Try
            Next
            ' we need to add a new delete action to the end of the list
            If IA Then
                If addACtnumber > 0 Then
                    If DeleteACtnumber > -1 Then
                        Try
                            Trig = Scheduler.Global_Vars2.EventManager.GetEvent(addACtnumber)
                        Catch ex As Exception
                            Trig = Nothing
                        End Try
                        If Trig IsNot Nothing Then
                            Dim CAct As Scheduler.Classes.EvACT_DEVICE = New Scheduler.Classes.EvACT_DEVICE
                            CAct.Action_Order = DeleteACtnumber + 1
                            CAct.Misc_Set(Scheduler.Classes.evActMISC.New_)
                            Trig.ConditionalActions(0).Add(CAct)
                            AlvoTra.Database_Utils.DoDBConfigItem(Scheduler.Classes.DBDoWhat.Save, Trig, Trig.evRef)

                            ' The advanced-mode flag defaults to False when no per-user data
                            ' exists or the lookup throws.
                            Dim t As Boolean
                            If Global_Vars2.WebUserInformation IsNot Nothing Then
                                Try
                                    t = Global_Vars2.WebUserInformation.Data(PageUserName).ActionModeAdvanced
                                Catch ex As Exception
                                    t = False
                                End Try
                            End If
                            divToUpdate.Add("EventActions_" & Trig.evRef.ToString, Content_SingleEvent_Actions(Trig, t))
                        End If
                    End If
                End If
            End If
        End If
        ' Only the event held last in evTrig is saved and redrawn, so when controls for several
        ' events arrive in one post, only the last one touched is saved here.
        If EvChanged AndAlso evTrig IsNot Nothing Then
            AlvoTra.Database_Utils.DoDBConfigItem(Scheduler.Classes.DBDoWhat.Save, evTrig, evTrig.evRef)
            Dim t As Boolean
            If Global_Vars2.WebUserInformation IsNot Nothing Then
                Try
                    t = Global_Vars2.WebUserInformation.Data(PageUserName).ActionModeAdvanced
                Catch ex As Exception
                    t = False
                End Try
            End If
            Try
                ' Exceptions from the redraw or from updating the group's tab status are ignored,
                ' so a rendering failure does not undo the save that has already been made.
                divToUpdate.Add("EventActions_" & evTrig.evRef.ToString, Content_SingleEvent_Actions(evTrig, t))
                UpdateGroupActionsConditionsUnselectedTabStatus(evTrig.EvGroup.Ref)
            Catch ex As Exception
            End Try
        End If
    End Sub

#End Region
#End Region



End Class
End Namespace
