' Handles a post-back from the event groups part of the events page. It reads the posted field
' collection and applies the requested change to an event group, its events, or its group-wide
' conditions and actions. Page updates are queued through divToUpdate and pageCommands. A first
' pass over the fields only records flags, insert positions and drag/drop endpoints; then either a
' condition drag, an action drag, or a second full pass runs, and the second pass reads the flags
' the first one set. Every path that changes something ends at the UpdateAndRefresh label, which
' saves and redraws whichever group DoUpdateGroup last held. The raw post string Data is handed to
' condition and action ProcessPostUI calls so they can read their own fields.
#Region " Imports "
Imports System.Text

Imports Scheduler
Imports Scheduler.Classes
Imports Scheduler.PageBuilderAndMenu

Imports SyvoNia.AlvoTra.Database_Utils
#End Region

' ReSharper disable CompareOfFloatsByEqualityOperator
' ReSharper disable FunctionNeverReturns
' ReSharper disable FunctionRecursiveOnAllPaths
' ReSharper disable MemberHidesStaticFromOuterClass
' ReSharper disable RedundantAssignment
' ReSharper disable RedundantCast
' ReSharper disable RedundantIfElseBlock
' ReSharper disable RedundantJumpStatement
' ReSharper disable RedundantTypeArgumentsOfMethod
' ReSharper disable UnusedMember.Local
' ReSharper disable UnusedVariable
' ReSharper disable VB.RecursiveOperatorCall
' ReSharper disable VB.RecursivePropertyCall
Namespace SyvoNia
  Partial Public Class eventsPageBuilder
    Inherits clsPageBuilder

#Region "Classes"
#End Region

#Region "Postprocessing Code"
    ''' <summary>
    ''' Returns True only when a group rename was applied. Every other outcome yields False,
    ''' including the early Exit Function paths, which return the function's own default value
    ''' rather than retval.
    ''' </summary>
    Private Function postBackProc_Group(ByRef state As StateObject, ByRef Parts As Specialized.NameValueCollection, ByRef Data As String) As Boolean
      ' this is a result of pressing a button or a change on the page
      ' named vars will be here, and they will tell you which button was pressed
      ' no need to parse out the postdata here
      Dim retval As Boolean = False

      ' An absent or empty field collection means there is nothing to do. The method returns False
      ' before touching any page state or reaching the refresh block.
      If Parts Is Nothing Then Return retval
      If Parts.Count < 1 Then Return retval

      Dim name As String = ""
      Dim value As String = ""
      Dim ConditionsForGroupRef As Integer = -1
      ' The GlobalInsert* refs record where the second pass saw an AddGlobalCondition or
      ' AddGlobalAction control. They start at -1, and the post-loop insert blocks demand a group
      ' ref above 0, so those blocks do nothing unless a control supplied a ref.
      Dim GlobalInsertCondGroupRef As Integer = -1
      Dim GlobalInsertActGroupRef As Integer = -1
      Dim GlobalInsertActTrigOrActRef As Integer = -1
      Dim GlobalInsertCondGroupSubRef As Integer = -1
      Dim GlobalInsertCondTrigOrActRef As Integer = -1
      Dim GlobalDeleteGroupRef As Integer
      ' The NewGlobalCond* refs are filled only by a NewGlobalCondition control in the first pass.
      ' The GlobalCond handler creates a condition only when all three are 0 or more, so the -1
      ' starting values block creation otherwise.
      Dim NewGlobalCondGroupRef As Integer = -1
      Dim NewGlobalCondTrigOrActRef As Integer = -1
      Dim NewGlobalCondGroupSubRef As Integer = -1

      ' The drag and drop endpoints are replaced by decoded control info as the dragged and
      ' dropped fields are read. A drag is acted on only when both carry a group id above 0. The
      ' test is repeated on each endpoint, so the order in which the two fields arrive does not
      ' matter.
      Dim tEVWCD As New EventWebControlInfo     ' Insert Before, Use for Condition drag start element (The drag object)
      Dim tEVWCD2 As New EventWebControlInfo    ' Insert Before, Use for Condition drop end element ( the target drop object)

      ' When either drag flag is set, the second pass is skipped entirely, so a drag post applies
      ' only the move. If both flags are set, the condition drag wins.
      Dim DoConditionDrag As Boolean = False
      Dim DoActionDrag As Boolean = False
      Dim RefreshGlobalConditions As Boolean = False
      Dim RefreshGlobalActions As Boolean = False
      Dim DoUpdateDatabase As Boolean = False
      Dim DoGroupRename As Boolean = False
      ' DoUpdateGroup is reused by every branch and ends up holding the last group fetched.
      ' UpdateAndRefresh saves and redraws only that group, so in a post touching several groups
      ' only the last one is saved through that block.
      Dim DoUpdateGroup As EventGroup = Nothing
      ' An error message is shown only when both the text and the target div id are non-empty. Any
      ' branch that sets the text must also name the div.
      Dim GlobalRefreshErrMsg As String = ""
      Dim GlobalRefreshErrDiv As String = ""

      ' These flags are set in the first pass and read in the second. This lets a delete or add
      ' request in the post suppress ordinary condition or action edits carried in the same post.
      Dim DoGlobal_AddCondition As Boolean
      Dim DoGlobal_AddAction As Boolean
      Dim DoDeleteGlobalCondition As Boolean
      Dim DoDeleteGlobalAction As Boolean
      Dim DoGlobal_NewCondition As Boolean


      If Parts IsNot Nothing Then
        ' First pass. Apart from the tab-close and tab-open handling, it only records flags,
        ' references and drag endpoints; group data is changed later.
        For I As Integer = 0 To Parts.Count - 1
          name = Parts.GetKey(I)
          ' Lookup is by key, so a key posted more than once yields the collection's comma-joined
          ' values. Such a value fails the exact comparisons below.
          value = Parts(name).Trim

          If StringIsNullOrEmpty(name) Then Continue For

          ' An exception while handling one field is swallowed so the remaining fields are still
          ' read.
          Try
            Dim WebInfo As EventWebControlInfo

            ' The plain id field carries no control info and is skipped in both passes.
            If (name.Trim = "id") Then Continue For

            ' Util_Get_Control_Info maps the field name to an EventWebControlInfo. Its Name_or_ID
            ' selects the case below, and its refs identify the event or group, the condition
            ' sub-group and the position. Names it cannot decode are ignored.
            WebInfo = Util_Get_Control_Info(name.Trim)

            If WebInfo.Decoded Then


              Select Case WebInfo.Name_or_ID

                ' Only tab_close on either tab has an effect here: it records the closed state for
                ' that EvRef. Any other value is ignored.
                Case "ConditionsFor"
                  ' have to close it, or reset state to it's current status
                  If value = "tab_close" Then UpdateGroupActionsConditionsUnselectedTabStatus(WebInfo.EvRef)

                Case "ActionsFor"
                  ' have to close it, or reset state to it's current status
                  If value = "tab_close" Then UpdateGroupActionsConditionsUnselectedTabStatus(WebInfo.EvRef)

                ' Add and delete requests only raise flags here. The actual insert or removal
                ' happens in or after the second pass, using refs read from the same controls.
                Case "AddGlobalCondition"
                  DoGlobal_AddCondition = True

                Case "NewGlobalCondition"
                  DoGlobal_NewCondition = True

                  ' The sub-group and position recorded here are where the GlobalCond handler
                  ' later inserts the newly created condition.
                  NewGlobalCondGroupRef = WebInfo.GroupID
                  NewGlobalCondTrigOrActRef = WebInfo.TriggerORActionID
                  NewGlobalCondGroupSubRef = WebInfo.EventTriggerGroupID

                Case "AddGlobalAction"
                  DoGlobal_AddAction = True

                Case "DeleteGlobalAct"
                  GlobalDeleteGroupRef = WebInfo.GroupID
                  DoDeleteGlobalAction = True

                Case "DeleteGlobalCond"
                  DoDeleteGlobalCondition = True
                  GlobalDeleteGroupRef = WebInfo.GroupID

                ' Condition drag: the dragged field supplies the source group, sub-group and
                ' position, and the dropped field supplies the target. Both feed the move
                ' performed after this loop.
                Case "DivGCondDrag"

                  If value.Trim = "dragged" Then
                    tEVWCD = WebInfo
                    If tEVWCD.GroupID > 0 And tEVWCD2.GroupID > 0 Then DoConditionDrag = True

                  ElseIf value.Trim = "dropped" Then ' drop always occurs after drag 

                    tEVWCD2 = WebInfo
                    If tEVWCD.GroupID > 0 And tEVWCD2.GroupID > 0 Then DoConditionDrag = True

                  End If

                ' Action drag works the same way, but only the group and the position within the
                ' action list are used.
                Case "DivGActDrag"

                  If value.Trim = "dragged" Then
                    tEVWCD = WebInfo
                    If tEVWCD.GroupID > 0 And tEVWCD2.GroupID > 0 Then DoActionDrag = True

                  ElseIf value.Trim = "dropped" Then ' drop always occurs after drag 

                    tEVWCD2 = WebInfo
                    If tEVWCD.GroupID > 0 And tEVWCD2.GroupID > 0 Then DoActionDrag = True

                  End If

                Case "EventTabGroup"

                  ' Opening a group tab whose name still begins with New Group simulates a click
                  ' on its name box, which prompts the user to name it.
                  If value = "tab_open" Then
                    Dim EvGroup As EventGroup = EventManager.GetEvGroup(WebInfo.EvRef)
                    If EvGroup IsNot Nothing Then ' event must be valid, fetched to preformed the code below
                      If EvGroup.Group.StartsWith("New Group") Then
                        ' if the group name starts with new group, user has not changed this group yet.
                        ' open the box for the user to name this new group.
                        pageCommands.Add("executefunction", "$('#GroupName_" & WebInfo.EvRef.ToString & "_ID598385').click();")
                      End If
                    End If

                    ' The tab's content div is queued with fixed text on every tab_open, whether
                    ' or not the group was found.
                    divToUpdate.Add("EventTabGroup_" & WebInfo.EvRef.ToString & "_ID598385_content", "hello")
                  End If

              End Select
            End If
          Catch ex As Exception
          End Try
        Next

        ' were there any drag and drops detected?
        ' if there was, then process them
        If DoConditionDrag Then
          ' Condition moves happen only within one group and one sub-group, and only when the
          ' positions differ. The trigger is taken out at its old position and re-added through
          ' Add with the drop position. Example: dragging position 0 onto position 2 in sub-group
          ' 1 removes index 0 and adds the trigger with index 2.
          Try
            DoUpdateGroup = EventManager.GetEvGroup(tEVWCD.GroupID)
          Catch ex As Exception
            DoUpdateGroup = Nothing
          End Try

          If DoUpdateGroup IsNot Nothing Then
            If tEVWCD.GroupID = tEVWCD2.GroupID Then
              If tEVWCD.EventTriggerGroupID = tEVWCD2.EventTriggerGroupID Then
                If tEVWCD.TriggerORActionID <> tEVWCD2.TriggerORActionID Then
                  ' move it
                  Dim tG As EvTrig_BASE = Nothing
                  tG = DoUpdateGroup.GlobalConditions.GetOne(tEVWCD.TriggerORActionID, tEVWCD.EventTriggerGroupID)

                  If tG IsNot Nothing Then
                    DoUpdateGroup.GlobalConditions.RemoveAt(tEVWCD.TriggerORActionID, tEVWCD.EventTriggerGroupID)
                    DoUpdateGroup.GlobalConditions.Add(tG, tEVWCD2.TriggerORActionID)
                  End If
                End If
              End If
            End If
          End If

          ' The save flag is set even when no move qualified. The group is therefore still saved
          ' and its events slider redrawn whenever it was found. The conditions slider is not
          ' flagged for refresh on this path.
          DoUpdateDatabase = True
        ElseIf DoActionDrag Then
          ' The action move needs only the same group and differing positions; actions have no
          ' sub-groups.
          Try
            DoUpdateGroup = EventManager.GetEvGroup(tEVWCD.GroupID)
          Catch ex As Exception
            DoUpdateGroup = Nothing
          End Try

          If DoUpdateGroup IsNot Nothing Then
            If tEVWCD.GroupID = tEVWCD2.GroupID Then
              If tEVWCD.TriggerORActionID <> tEVWCD2.TriggerORActionID Then
                ' move it
                Dim tG As EvAct_BASE = Nothing
                tG = DoUpdateGroup.GlobalActions.GetOne(tEVWCD.TriggerORActionID)

                If tG IsNot Nothing Then
                  DoUpdateGroup.GlobalActions.Remove(tEVWCD.TriggerORActionID)
                  ' The drop position is written into Action_Order before the action is re-added,
                  ' unlike the condition move, which passes the position to Add.
                  tG.Action_Order = tEVWCD2.TriggerORActionID
                  DoUpdateGroup.GlobalActions.Add(tG)

                  ' In the action case, saving and refreshing are flagged only when a move
                  ' actually happened.
                  DoUpdateDatabase = True
                  RefreshGlobalActions = True
                End If
              End If
            End If
          End If

        Else ' normal loopin thru the data...
          ' Second pass, which does the real work. Named commands (confirmed delete-all, rename,
          ' new group, collapse, expand, delete prompt, add event) are matched by name prefix
          ' first. Every other decoded control is dispatched by Name_or_ID to group-level
          ' condition and action edits. Unlike the first pass, fields with an empty value are
          ' skipped.
          For I As Integer = 0 To Parts.Count - 1
            ' grab a control

            name = Parts.GetKey(I)
            If StringIsNullOrEmpty(name) Then Continue For
            value = Parts(name).Trim
            If StringIsNullOrEmpty(value) Then Continue For

            Try
              ' Special get handled HERE

              If name.StartsWith("Yes_DeleteAll_") Then
                ' Yes_DeleteAll_ is 14 characters, so Substring(14) is the group number. Val reads
                ' its leading digits, so Yes_DeleteAll_12 gives 12 and a missing number gives 0,
                ' which the check below rejects. This test stands outside the ElseIf chain, so the
                ' same field then also falls through to the generic control handling.
                Dim tGRef As Integer = -1
                Try
                  tGRef = CType(Val(name.Substring(14).Trim), Int32)
                Catch ex As Exception
                  tGRef = -1
                End Try

                If tGRef > 0 Then
                  Dim tHold As List(Of EventClass) = Nothing

                  Try
                    tHold = EventManager.GetEvents(tGRef, "All Types")
                  Catch ex As Exception
                    tHold = Nothing
                  End Try

                  ' If the group has no events or the lookup failed, Exit Function skips
                  ' UpdateAndRefresh, and no further fields in the post are processed.
                  If tHold Is Nothing Then Exit Function
                  If tHold.Count < 1 Then Exit Function

                  ' Each event is removed from the database first and then from EventManager. A
                  ' failure on one event is logged, and the rest are still deleted.
                  For Each tEV As EventClass In tHold
                    Try
                      If tEV IsNot Nothing Then
                        DoDBConfigItem(DBDoWhat.DeleteEvent, tEV, tEV.evRef)
                        EventManager.RemoveEvent(tEV.evRef)
                      End If
                    Catch ex As Exception
                      WriteMon("Error", "Exception deleting an event in group " & tGRef.ToString & " of the Events page: " & ex.Message, "", 0, "HomeSeer", 0, True, 0, 0)
                    End Try
                  Next

                  ' reassign it to force a rebuild the the page main content below!
                  Dim AllEvs = EventManager.EventsbyGroup(True, True, state.UserName)
                  ' The whole page body is rebuilt from EventManager's grouped event list for this
                  ' user so the deleted events disappear from view.
                  divToUpdate.Add("EventPageContent", Me.GetPage_MainContent(AllEvs, state.UserName))
                End If
              End If

              If name.StartsWith("GroupName_") Then

                ' The rename field is skipped when its raw value is empty. GroupName_ is 10
                ' characters, so for example GroupName_5 targets group 5.
                If StringIsNullOrEmpty(Parts(name)) Then Continue For

                Dim tGRef As Integer = -1
                Try
                  tGRef = CType(Val(name.Substring(10).Trim), Int32)
                Catch ex As Exception
                  tGRef = -1
                End Try
                If tGRef < 1 Then Continue For

                Try
                  DoUpdateGroup = EventManager.GetEvGroup(tGRef)
                Catch ex As Exception
                  DoUpdateGroup = Nothing
                End Try
                If DoUpdateGroup Is Nothing Then Continue For

                Try
                  If DoUpdateGroup.Group Is Nothing Then DoUpdateGroup.Group = ""
                  ' Names are compared after trimming, so an unchanged name does nothing. A null
                  ' group name is first replaced by an empty string so that Trim cannot fail.
                  If DoUpdateGroup.Group.Trim <> Parts(name).Trim Then
                    retval = True
                    Dim TempGRef As Integer
                    EventManager.RenameGroup(DoUpdateGroup.Ref, Parts(name).Trim)

                    ' The group is fetched again by its ref after RenameGroup, so the object that
                    ' is saved and redrawn reflects EventManager's state after the rename.
                    TempGRef = DoUpdateGroup.Ref
                    DoUpdateGroup = Nothing
                    Try
                      DoUpdateGroup = EventManager.GetEvGroup(TempGRef)
                    Catch ex As Exception
                      DoUpdateGroup = Nothing
                    End Try

                    If DoUpdateGroup IsNot Nothing Then
                      DoGroupRename = True
                      DIV_Refresh_Group_Name_Unselected(DoUpdateGroup.Ref, Parts(name).Trim)
                      DIV_Refresh_Group_Name_Selected(DoUpdateGroup.Ref, Parts(name).Trim)
                      ' The jump to UpdateAndRefresh ends the loop, so fields after the rename in
                      ' the same post are not processed. The rename flag makes that block save the
                      ' group and redraw its events slider.
                      GoTo UpdateAndRefresh
                    End If

                  End If

                Catch ex As Exception
                  fDEBUG_EVENTS("Error, failed to change and save an event group called " & DoUpdateGroup.Group & ", exception: " & ex.Message)
                End Try

              ElseIf ((name = "AddNewGroup") And (value.ToLower.Trim = "submit")) Then
                ' need to all 'new group 1,2..etc'
                Try
                  ' AddNewGroup picks the first unused name. Example: with New Group and New Group
                  ' 1 present, the loop finds New Group 1 taken, moves to index 2, finds New Group
                  ' 2 free and creates it. If New Group itself is absent, the plain name is used
                  ' without checking the numbered ones.
                  DoUpdateGroup = EventManager.GetEvGroup("New Group")
                Catch ex As Exception
                  DoUpdateGroup = Nothing
                End Try

                If DoUpdateGroup IsNot Nothing Then

                  ' add 1,2,3,.. etc to new group until we find an empty name for the group
                  Dim GroupIndex As Integer = 1

                  Do While (DoUpdateGroup IsNot Nothing)
                    DoUpdateGroup = Nothing
                    Try
                      DoUpdateGroup = EventManager.GetEvGroup("New Group " & GroupIndex.ToString)
                    Catch ex As Exception
                      DoUpdateGroup = Nothing
                    End Try
                    If DoUpdateGroup Is Nothing Then
                      Exit Do
                    Else
                      GroupIndex += 1
                    End If
                  Loop

                  DoUpdateGroup = New EventGroup
                  DoUpdateGroup.Group = "New Group " & GroupIndex.ToString
                  EventManager.AddGroup(DoUpdateGroup)
                Else
                  DoUpdateGroup = New EventGroup
                  DoUpdateGroup.Group = "New Group"
                  EventManager.AddGroup(DoUpdateGroup)
                End If

                If DoUpdateGroup IsNot Nothing Then

                  Try
                    ' add a new event to this group

                    TopGroupRef = DoUpdateGroup.Ref
                    ' A new group gets one starter event: a unique New Event name, a time trigger
                    ' flagged And_If rather than Or_If, and the Disabled flag when
                    ' gNewEventDisabled is set. The event is added to EventManager before it is
                    ' written to the database, and its ref is kept in NewEventRef.
                    Dim DoUpdateEvent As New EventClass
                    DoUpdateEvent.evRef = EventManager.GenEvRef
                    DoUpdateEvent.SetEvGroup = DoUpdateGroup.Ref
                    DoUpdateEvent.sType = ""
                    DoUpdateEvent.Name = EventManager.MakeNameUnique("New Event")
                    ' always add a default group for triggers with the event add
                    DoUpdateEvent.Misc_Clear(evMISC.TrigGroupDisabled)
                    If gNewEventDisabled = True Then
                      DoUpdateEvent.Misc_Set(evMISC.Disabled)
                    End If

                    Dim tTrig As New EvTrig_TIME
                    tTrig.Misc_Set(evTrigMISC.And_If)
                    tTrig.Misc_Clear(evTrigMISC.Or_If)
                    DoUpdateEvent.Triggers.Add(tTrig, -1) ' add it in group 0
                    EventManager.AddEvent(DoUpdateEvent, True)
                    NewEventRef = DoUpdateEvent.evRef  ' for later view
                    DoDBConfigItem(DBDoWhat.AddEvent, DoUpdateEvent, DoUpdateEvent.evRef)    ' add it to the database
                    DoUpdateDatabase = True

                    ' After the page body is rebuilt, a click on the new group's name box prompts
                    ' the user to name it. The jump then saves the new group through
                    ' UpdateAndRefresh, because DoUpdateDatabase is set and DoUpdateGroup holds
                    ' the new group.
                    Dim AllEvs = EventManager.EventsbyGroup(True, True, state.UserName)
                    divToUpdate.Add("EventPageContent", Me.GetPage_MainContent(AllEvs, state.UserName))
                    pageCommands.Add("executefunction", "$('#GroupName_" & DoUpdateGroup.Ref.ToString & "_ID598385').click();")
                    GoTo UpdateAndRefresh
                  Catch ex As Exception
                    ' On failure, the save flag is still set so that the new group itself is
                    ' written by UpdateAndRefresh.
                    WriteMon("Error", "Exception adding the first event to new group " & DoUpdateGroup.Group & " of the Events page: " & ex.Message, "", 0, "HomeSeer", 0, True, 0, 0)
                    DoUpdateDatabase = True
                    GoTo UpdateAndRefresh
                  End Try
                End If

              ElseIf ((value.ToLower.Trim = "submit") And (name.Trim.StartsWith("CollapseAllEventsIn_"))) Then

                ' CollapseAllEventsIn_ is 20 characters, so the remainder is the group number. For
                ' example, CollapseAllEventsIn_7 gives 7. No digits gives 0, and ids below 1 are
                ' skipped.
                Dim EvGroupID As Integer = -1
                Try
                  Dim GIdStr As String = name.Trim.Substring(20)
                  EvGroupID = CType(Val(GIdStr), Integer)
                Catch ex As Exception
                  EvGroupID = -1
                End Try

                If EvGroupID < 1 Then Continue For

                ' The posting user's name is passed with the group id to the collapse helper.
                Util_Collapse_Group_Events_Slider(EvGroupID, state.UserName)


              ElseIf ((value.ToLower.Trim = "submit") And (name.Trim.StartsWith("ExpandAllEventsIn_"))) Then
                ' ExpandAllEventsIn_ is 18 characters; the number is parsed and rejected exactly
                ' as for collapse.
                Dim EvGroupID As Integer = -1
                Try
                  Dim GIdStr As String = name.Trim.Substring(18)
                  EvGroupID = CType(Val(GIdStr), Integer)
                Catch ex As Exception
                  EvGroupID = -1
                End Try

                If EvGroupID < 1 Then Continue For

                Util_Expand_Group_Events_Slider(EvGroupID, state.UserName)

              ElseIf ((value.ToLower.Trim = "submit") And (name.Trim.StartsWith("DeleteAllEventsIn_"))) Then

                ' There is no range check here. A missing id yields a Yes_DeleteAll_-1 field in
                ' the dialog, and that confirmation is ignored later because the delete handler
                ' requires an id above 0.
                Dim EvGroupID As Integer = -1
                Try
                  Dim GIdStr As String = name.Trim.Substring(18)

                  EvGroupID = CType(Val(GIdStr), Integer)

                Catch ex As Exception
                  EvGroupID = -1

                End Try

                ' The confirmation dialog posts back a hidden Yes_DeleteAll_ field carrying the
                ' group id. That second post is what triggers the deletion near the top of this
                ' loop.
                Dim sb As New StringBuilder
                ' FORM START
                sb.Append(FormStart("eventdelate", "controlform", "post", ""))

                sb.Append(clsJQuery.AddDialog("dyndialog", "", 0, True, Me.PageName, "", "Delete Events", "Ok", -1, -1, True, False, False))

                sb.Append("<input  name='Yes_DeleteAll_" & EvGroupID.ToString & "' value='Yes' type='hidden'>")

                sb.Append("Do you wish to permanently delete this event group and all events in it?")

                ' FORM CLOSE
                sb.Append(FormEnd())

                divToUpdate.Add("dyndialog", sb.ToString)
                pageCommands.Add("opendialog", "dyndialog")

              ElseIf ((value.ToLower.Trim = "submit") And (name.Trim.StartsWith("AddEventTo_"))) Then
                ' AddEventTo_ is 11 characters, so AddEventTo_3 targets group 3. An id below 1 or
                ' a group that is not found is skipped.
                Dim EvGroupID As Integer = -1
                Try
                  Dim GIdStr As String = name.Trim.Substring(11)
                  EvGroupID = CType(Val(GIdStr), Integer)
                Catch ex As Exception
                  EvGroupID = -1
                End Try

                If EvGroupID < 1 Then Continue For

                Try
                  DoUpdateGroup = EventManager.GetEvGroup(EvGroupID)
                Catch ex As Exception
                  DoUpdateGroup = Nothing
                End Try

                If DoUpdateGroup Is Nothing Then Continue For

                Try
                  ' add a new event to this group

                  Dim DoUpdateEvent As New EventClass
                  ' This builds the same starter event as for a new group, but in an existing
                  ' group. The new event's sliding tab is then opened and its name box clicked so
                  ' the user can rename it.
                  DoUpdateEvent.evRef = EventManager.GenEvRef
                  DoUpdateEvent.SetEvGroup = DoUpdateGroup.Ref
                  DoUpdateEvent.sType = ""
                  DoUpdateEvent.Name = EventManager.MakeNameUnique("New Event")
                  ' always add a default group for triggers with the event add
                  DoUpdateEvent.Misc_Clear(evMISC.TrigGroupDisabled)
                  If gNewEventDisabled = True Then
                    DoUpdateEvent.Misc_Set(evMISC.Disabled)
                  End If

                  Dim tTrig As New EvTrig_TIME
                  tTrig.Misc_Set(evTrigMISC.And_If)
                  tTrig.Misc_Clear(evTrigMISC.Or_If)
                  DoUpdateEvent.Triggers.Add(tTrig, -1) ' add it in group 0
                  EventManager.AddEvent(DoUpdateEvent, True)
                  NewEventRef = DoUpdateEvent.evRef  ' for later view
                  DoDBConfigItem(DBDoWhat.AddEvent, DoUpdateEvent, DoUpdateEvent.evRef)    ' add it to the database
                  DoUpdateDatabase = True

                  pageCommands.Add("slidingtabopen", "EventTab_" & DoUpdateEvent.evRef.ToString)
                  pageCommands.Add("executefunction", "$('#EventName_" & DoUpdateEvent.evRef.ToString & "_ID598385').click();")
                  GoTo UpdateAndRefresh

                Catch ex As Exception
                  WriteMon("Error", "Exception adding an event to group " & DoUpdateGroup.Group & " of the Events page: " & ex.Message, "", 0, "HomeSeer", 0, True, 0, 0)
                  ' The error goes to the group's global action message div. For group 3 the div
                  ' id is DivGlobalActionMessage_L3_A-1. Because there is no jump on this path,
                  ' later fields are still processed and can replace the message.
                  GlobalRefreshErrMsg = "Unable to add a new event to this group: " & ex.Message
                  GlobalRefreshErrDiv = "DivGlobalActionMessage_L" & DoUpdateGroup.Ref.ToString & "_A-1"
                End Try

              Else

                ' ACTUAL EVENT PROCESSING

                value = Parts(name).Trim
                If name.Trim = "id" Then Continue For

                Dim tControlInfo As EventWebControlInfo = Util_Get_Control_Info(name.Trim)

                ' Only controls that decode and carry a group id above 0 reach the group-level
                ' cases. The group is fetched fresh for each field.
                If tControlInfo.Decoded Then

                  ' put these first for speed, they are most likely to be changed
                  ' the order here should probably be most likely item to least likely item being encountered.

                  If tControlInfo.GroupID > 0 Then

                    Try
                      DoUpdateGroup = EventManager.GetEvGroup(tControlInfo.GroupID)
                    Catch ex As Exception
                      DoUpdateGroup = Nothing
                    End Try

                    If DoUpdateGroup IsNot Nothing Then

                      Select Case tControlInfo.Name_or_ID

                        ' AdvancedMode acts as a toggle. A name containing _true turns advanced
                        ' action mode off, and one containing _false turns it on, so the posted
                        ' name carries the current state. The setting is stored per user, keyed by
                        ' PageUserName rather than state.UserName.
                        Case "AdvancedMode"
                          If name.ToLower.Contains("_true") Then
                            If Not StringIsNullOrEmpty(PageUserName) Then
                              If WebUserInformation IsNot Nothing Then
                                WebUserInformation.Data(PageUserName).ActionModeAdvanced = False
                                DIV_Refresh_Events_Slider_Selected(DoUpdateGroup.Group, DoUpdateGroup.Ref)
                                DIV_Refresh_Group_Events_Slider(DoUpdateGroup.Ref, state.UserName)
                              End If
                            End If
                          ElseIf name.ToLower.Contains("_false") Then
                            If Not StringIsNullOrEmpty(PageUserName) Then
                              If WebUserInformation IsNot Nothing Then
                                WebUserInformation.Data(PageUserName).ActionModeAdvanced = True
                                DIV_Refresh_Events_Slider_Selected(DoUpdateGroup.Group, DoUpdateGroup.Ref)
                                DIV_Refresh_Group_Events_Slider(DoUpdateGroup.Ref, state.UserName)
                              End If
                            End If
                          End If

                        ' EditAll flips each time this control is posted. It does not set the save
                        ' flag; only the conditions slider is redrawn.
                        Case "GlobalCondEditAll"
                          DoUpdateGroup.EditAll = Not DoUpdateGroup.EditAll
                          DIV_Refresh_Global_Conditions_Slider_Selected(DoUpdateGroup.Ref)

                        ' The insert position is only recorded here. The new condition or action
                        ' is created after the loop, and only if the first pass also saw the
                        ' matching Add control.
                        Case "AddGlobalCondition"
                          GlobalInsertCondGroupRef = tControlInfo.GroupID
                          GlobalInsertCondTrigOrActRef = tControlInfo.TriggerORActionID
                          GlobalInsertCondGroupSubRef = tControlInfo.EventTriggerGroupID

                        Case "AddGlobalAction"
                          GlobalInsertActGroupRef = tControlInfo.GroupID
                          GlobalInsertActTrigOrActRef = tControlInfo.TriggerORActionID

                        ' Removal happens only when the first pass flagged a DeleteGlobalAct
                        ' field, and the action is found by its TriggerORActionID.
                        Case "DeleteGlobalAct"

                          If DoDeleteGlobalAction Then

                            Dim TAT As EvAct_BASE = Nothing
                            Try
                              TAT = DoUpdateGroup.GlobalActions.GetOne(tControlInfo.TriggerORActionID)
                            Catch ex As Exception
                              TAT = Nothing
                            End Try

                            If TAT IsNot Nothing Then
                              DoUpdateGroup.GlobalActions.Remove(tControlInfo.TriggerORActionID)

                              DoUpdateDatabase = True
                              RefreshGlobalActions = True
                            End If
                          End If

                        ' The value then clears NeverDo and never sets it. Any other value leaves
                        ' the flag unchanged but still marks the group for saving.
                        Case "GlobalActTHENNEVER"

                          If Not DoDeleteGlobalAction Then

                            Dim TAT As EvAct_BASE = Nothing
                            Try
                              TAT = DoUpdateGroup.GlobalActions.GetOne(tControlInfo.TriggerORActionID)
                            Catch ex As Exception
                              TAT = Nothing
                            End Try

                            If TAT IsNot Nothing Then
                              Select Case value.Trim
                                Case "then"
                                  TAT.Misc_Clear(evActMISC.NeverDo)
                                Case "never"
                                  TAT.Misc_Set(evActMISC.NeverDo)
                              End Select

                              DoUpdateDatabase = True
                              RefreshGlobalActions = True

                            End If

                          End If

                        ' Edit mode only changes flags on the in-memory action and redraws the
                        ' slider. It does not itself set the save flag, unlike SaveGlobalAct.
                        Case "EditGlobalAct"

                          Dim TA As EvAct_BASE = Nothing

                          Try
                            TA = DoUpdateGroup.GlobalActions.GetOne(tControlInfo.TriggerORActionID)
                          Catch ex As Exception
                            TA = Nothing
                          End Try

                          If TA IsNot Nothing Then
                            TA.Misc_Set(evActMISC.EditActInEvent)
                            TA.Misc_Clear(evActMISC.IsHSAction)
                            RefreshGlobalActions = True
                          End If

                        Case "SaveGlobalAct"
                          Dim TA As EvAct_BASE = Nothing
                          Try
                            TA = DoUpdateGroup.GlobalActions.GetOne(tControlInfo.TriggerORActionID)
                          Catch ex As Exception
                            TA = Nothing
                          End Try

                          If TA IsNot Nothing Then
                            TA.Misc_Clear(evActMISC.EditActInEvent)
                            TA.Misc_Clear(evActMISC.IsHSAction)
                            DoUpdateDatabase = True
                            RefreshGlobalActions = True
                          End If

                        ' GlobalAct carries the chosen action type. The value is either a plain
                        ' number, read by Val as an Action_Type, or a plug-in selection of the
                        ' form name_number or name:instance_number. For a plug-in selection, the
                        ' part before the underscore goes to MidString with the colon to give the
                        ' name and instance, and the part after is the plug-in action number.
                        Case "GlobalAct"

                          If Not DoDeleteGlobalAction And Not DoGlobal_AddAction Then

                            Dim TAT As EvAct_BASE = Nothing
                            Try
                              TAT = DoUpdateGroup.GlobalActions.GetOne(tControlInfo.TriggerORActionID)
                            Catch ex As Exception
                              TAT = Nothing
                            End Try

                            Dim OldType As Int32 = -1 ' no action type
                            Dim OldTA As Integer = 1
                            Dim OldINSTANCE As String = ""
                            Dim OldPINAME As String = ""
                            Try
                              If value.Contains("_") Then
                                Dim tStr() As String
                                tStr = Split(value, "_")
                                If tStr(0).Contains(":") Then
                                  OldPINAME = MidString(tStr(0), 1, ":").Trim
                                  OldINSTANCE = MidString(tStr(0), 2, ":").Trim
                                Else
                                  OldPINAME = tStr(0).Trim
                                End If
                                OldTA = Convert.ToInt32(tStr(1))

                                OldType = CType(Action_Type.PlugIn, Integer)
                              Else
                                OldType = CType(Val(value.Trim), Integer)
                              End If


                            Catch ex As Exception
                              ' A non-numeric plug-in action number makes Convert throw, and
                              ' OldType becomes -2. Exit Try then leaves the field's outer Try, so
                              ' the rest of this case is skipped and the loop moves on.
                              OldType = -2
                            End Try
                            If OldType < 0 Then Exit Try

                            Dim tType As Action_Type = CType(OldType, Action_Type)
                            Dim tNeedRecreate As Boolean = False
                            Dim tPI As EvACT_PLUGIN = Nothing

                            ' No existing action plus a negative TriggerORActionID means a new
                            ' action. It is created for the chosen type at order 0 and marked as a
                            ' log action for EventLog or as a regular action otherwise. Plug-in
                            ' types also get the plug-in name, instance and action number, plus
                            ' the group's ref as their evRef.
                            If TAT Is Nothing And tControlInfo.TriggerORActionID < 0 Then
                              ' add a new global action
                              TAT = EventManager.CreateAction(tType)
                              If TAT IsNot Nothing Then
                                TAT.Action_Order = 0
                                If tType <> Action_Type.EventLog Then
                                  TAT.Misc_Set(evActMISC.IsHSAction)
                                  TAT.Misc_Clear(evActMISC.IsLogAction)
                                Else
                                  TAT.Misc_Clear(evActMISC.IsHSAction)
                                  TAT.Misc_Set(evActMISC.IsLogAction)
                                End If

                                If TAT.Action_Type = Action_Type.PlugIn Then
                                  tPI = TAT
                                  tPI.mvarAI.TANumber = OldTA
                                  tPI.mvarPlugName = OldPINAME
                                  tPI.mvarInstance = OldINSTANCE
                                  tPI.mvarAI.evRef = DoUpdateGroup.Ref
                                End If

                                DoUpdateGroup.GlobalActions.Add(TAT)

                                DoUpdateDatabase = True
                                RefreshGlobalActions = True
                              End If


                            ElseIf TAT IsNot Nothing Then
                              ' An existing action is rebuilt when its type changes or, for
                              ' plug-ins, when the action number differs. Its Action_Order is
                              ' kept, so it keeps its place. Otherwise the action parses its own
                              ' fields from the raw post Data via ProcessPostUI, and any message
                              ' it returns is shown in the group's action message div.
                              If TAT.Action_Type <> tType Then tNeedRecreate = True

                              If TAT.Action_Type = Action_Type.PlugIn Then
                                tPI = TAT
                                If tPI.mvarAI.TANumber <> OldTA Then tNeedRecreate = True
                              End If

                              If tNeedRecreate Then
                                ' remove the action and recreate it

                                Dim tOrder As Integer = TAT.Action_Order

                                DoUpdateGroup.GlobalActions.Remove(tControlInfo.TriggerORActionID)
                                TAT = EventManager.CreateAction(tType)
                                If TAT IsNot Nothing Then
                                  TAT.Action_Order = tOrder
                                  If tType <> Action_Type.EventLog Then
                                    TAT.Misc_Set(evActMISC.IsHSAction)
                                    TAT.Misc_Clear(evActMISC.IsLogAction)
                                  Else
                                    TAT.Misc_Clear(evActMISC.IsHSAction)
                                    TAT.Misc_Set(evActMISC.IsLogAction)
                                  End If

                                  If TAT.Action_Type = Action_Type.PlugIn Then
                                    tPI = TAT
                                    tPI.mvarAI.TANumber = OldTA
                                    tPI.mvarPlugName = OldPINAME
                                    tPI.mvarInstance = OldINSTANCE
                                    tPI.mvarAI.evRef = DoUpdateGroup.Ref
                                  End If

                                  DoUpdateGroup.GlobalActions.Add(TAT)
                                End If
                                DoUpdateDatabase = True
                                RefreshGlobalActions = True
                              Else

                                TAT.Misc_Clear(evActMISC.IsHSAction)

                                GlobalRefreshErrMsg = TAT.ProcessPostUI(Data, tControlInfo.TriggerORActionID)
                                If StringIsNullOrEmpty(GlobalRefreshErrMsg) Then GlobalRefreshErrMsg = ""

                                RefreshGlobalActions = True
                                If Not String.IsNullOrEmpty(GlobalRefreshErrMsg) Then GlobalRefreshErrDiv = "DivGlobalActionMessage_L" & DoUpdateGroup.Ref.ToString & "_A-1"

                                RefreshGlobalActions = True 'need a refresh here to rebuild events affected

                              End If

                            End If

                          End If

                        ' Conditions are addressed by sub-group (EventTriggerGroupID) and position
                        ' within it (TriggerORActionID); sub-group 0, position 0 is the first
                        ' condition. Choosing if moves the condition to the front of sub-group 0.
                        ' Choosing or if moves it into a new sub-group from GetNextEmptyGroup.
                        ' Choosing and if joins it with neighbouring conditions.
                        Case "GlobalCondTrigIFANDIFORIF"

                          ' there is 4 'selects' in this control at the top of the event.
                          ' each is named with a value for the select picked.

                          If Not DoDeleteGlobalCondition Then
                            Dim DoCondRefresh As Boolean = False 'used to signal a condition adjustment post data process
                            Dim tTrig As EvTrig_BASE = Nothing


                            Select Case value.Trim

                              Case "if"

                                ' Example: a condition at sub-group 2, position 1 set to if is
                                ' removed there, given TriggerGroupID 0 and added at position 0,
                                ' so it becomes the first condition.
                                If tControlInfo.EventTriggerGroupID = 0 And tControlInfo.TriggerORActionID = 0 Then
                                  ' condition is already the first condition, bail, no need to do anything
                                  Exit Select
                                Else
                                  ' condition is in some other group, move it to the first group, 
                                  ' all other groups will adjust to it being gone by deleting it
                                  ' note, adding it to the first group changes all of the causesomethings and group ref ids
                                  ' in the postupdate database code so they will be correct.
                                  tTrig = DoUpdateGroup.GlobalConditions.GetOne(tControlInfo.TriggerORActionID, tControlInfo.EventTriggerGroupID)

                                  If tTrig IsNot Nothing Then
                                    ' OK to remove it now
                                    DoUpdateGroup.GlobalConditions.RemoveAt(tControlInfo.TriggerORActionID, tControlInfo.EventTriggerGroupID)
                                    tTrig.TriggerGroupID = 0 ' now in the first 'OR' subgroup
                                    DoUpdateGroup.GlobalConditions.Add(tTrig, 0)
                                    DoCondRefresh = True 'need a refresh here to rebuild events affected
                                  End If
                                End If

                                ' at this point the target group with the trigger should be 0, make sure it's 'or if' as appropriate
                                ' no need to change the triggergroup below this if else
                                ' it will already be 0 after the Remove/add above to put it into group 0


                              Case "or if"

                                ' For the first condition, or if requires at least two conditions
                                ' in sub-group 0 so that one stays behind. The moved condition
                                ' gets the next empty sub-group id and is added with position 0.
                                If tControlInfo.EventTriggerGroupID = 0 And tControlInfo.TriggerORActionID = 0 Then
                                  ' make sure we have more than 1 item here to swap it with something else
                                  If DoUpdateGroup.GlobalConditions.CountInGroup(0) > 1 Then
                                    tTrig = DoUpdateGroup.GlobalConditions.GetOne(0, 0)
                                    If tTrig IsNot Nothing Then
                                      DoUpdateGroup.GlobalConditions.RemoveAt(0, 0)
                                      tTrig.TriggerGroupID = CType(DoUpdateGroup.GlobalConditions.GetNextEmptyGroup, Short)  ' new condition
                                      DoUpdateGroup.GlobalConditions.Add(tTrig, 0)
                                      DoCondRefresh = True 'need a refresh here to rebuild events affected
                                    End If
                                  End If

                                ElseIf tControlInfo.EventTriggerGroupID = 0 And tControlInfo.TriggerORActionID <> 0 Then
                                  ' A later condition in sub-group 0 is always moved out into a
                                  ' new sub-group. A condition that already heads a non-zero
                                  ' sub-group is left as it is.
                                  tTrig = DoUpdateGroup.GlobalConditions.GetOne(tControlInfo.TriggerORActionID, 0)
                                  If tTrig IsNot Nothing Then
                                    DoUpdateGroup.GlobalConditions.RemoveAt(tControlInfo.TriggerORActionID, 0)
                                    tTrig.TriggerGroupID = CType(DoUpdateGroup.GlobalConditions.GetNextEmptyGroup, Short)  ' new condition
                                    DoUpdateGroup.GlobalConditions.Add(tTrig, 0)
                                    DoCondRefresh = True 'need a refresh here to rebuild events affected
                                  End If

                                ElseIf tControlInfo.EventTriggerGroupID <> 0 And tControlInfo.TriggerORActionID = 0 Then

                                ElseIf tControlInfo.EventTriggerGroupID <> 0 And tControlInfo.TriggerORActionID <> 0 Then
                                  tTrig = DoUpdateGroup.GlobalConditions.GetOne(tControlInfo.TriggerORActionID, tControlInfo.EventTriggerGroupID)
                                  If tTrig IsNot Nothing Then
                                    DoUpdateGroup.GlobalConditions.RemoveAt(tControlInfo.TriggerORActionID, tControlInfo.EventTriggerGroupID)
                                    tTrig.TriggerGroupID = CType(DoUpdateGroup.GlobalConditions.GetNextEmptyGroup, Short)  ' new condition
                                    DoUpdateGroup.GlobalConditions.Add(tTrig, 0)
                                    DoCondRefresh = True 'need a refresh here to rebuild events affected
                                  End If
                                End If

                              Case "and if"
                                ' problem here.
                                ' new condition always is created into a group, so we need to 
                                ' find the first occurence of a trigger list in the same group that is not 
                                ' a subgroup, or *any* condition in a subgroup. Suggest first occurence.
                                If tControlInfo.EventTriggerGroupID = 0 And tControlInfo.TriggerORActionID = 0 Then
                                  ' Example: with A, B, C in sub-group 0 and and if chosen on A, A
                                  ' is removed, leaving B and C, and is re-added with position 1.
                                  ' The order becomes B, A, C, so B leads and A follows it as an
                                  ' and condition.
                                  If DoUpdateGroup.GlobalConditions.CountInGroup(0) > 1 Then 'and more than one condition in here to work with, cant bring one up if less than 2 conditions in this group... dah.
                                    tTrig = DoUpdateGroup.GlobalConditions.GetOne(0, 0)
                                    If tTrig IsNot Nothing Then
                                      DoUpdateGroup.GlobalConditions.RemoveAt(0, 0)
                                      DoUpdateGroup.GlobalConditions.Add(tTrig, 1)  ' move it to the 2 condition *if* no other triggers in group.
                                      DoCondRefresh = True 'need a refresh here to rebuild events affected
                                    End If
                                  End If

                                ElseIf tControlInfo.EventTriggerGroupID = 0 And tControlInfo.TriggerORActionID <> 0 Then
                                  ' hmmm, not supposed to create negative conditions in post when one is created
                                  ' they should be created at postui time, so do nothing here... oh well.
                                ElseIf tControlInfo.EventTriggerGroupID <> 0 And tControlInfo.TriggerORActionID = 0 Then
                                  ' See comment above, had to move all action handling to post time, can't insert
                                  ' new items into collections so the insert points won't get confused with 'real'
                                  ' stuff. Condtions sorta handled, still handling this one as it was if all 
                                  ' action handling was still at postui time. Some specials below in the code for
                                  ' the action part of the condition to handle the adjustments a bit.

                                  If DoUpdateGroup.GlobalConditions.CountInGroup(tControlInfo.EventTriggerGroupID) > 1 Then 'and more than one condition in here to work with, cant bring one up if less than 2 conditions in this group... dah.
                                    ' The same swap applies to the head of a non-zero sub-group
                                    ' when that sub-group holds more than one condition.
                                    tTrig = DoUpdateGroup.GlobalConditions.GetOne(0, tControlInfo.EventTriggerGroupID)
                                    If tTrig IsNot Nothing Then
                                      DoUpdateGroup.GlobalConditions.RemoveAt(0, tControlInfo.EventTriggerGroupID)
                                      DoUpdateGroup.GlobalConditions.Add(tTrig, 1)  ' move it to the 2 condition *if* no other triggers in group.
                                      DoCondRefresh = True 'need a refresh here to rebuild events affected
                                    End If

                                  Else ' not enough to move them, must turn it into 'and if' on a empty subgroup until we get data in it, then fix it in post data on changes later on.
                                    ' When the sub-group holds only this condition, the condition
                                    ' is merged downward. CurGroup walks from the sub-group below
                                    ' toward 0 until it finds a non-empty one. Example: alone in
                                    ' sub-group 3, with sub-group 2 empty and sub-group 1
                                    ' populated, CurGroup tries 2 and stops at 1, so
                                    ' TriggerGroupID becomes 1. The walk also stops at 0, which is
                                    ' used even if it is empty.
                                    tTrig = DoUpdateGroup.GlobalConditions.GetOne(0, tControlInfo.EventTriggerGroupID)
                                    If tTrig IsNot Nothing Then
                                      DoUpdateGroup.GlobalConditions.RemoveAt(0, tControlInfo.EventTriggerGroupID)

                                      ' need to see if lower levels of not group 0 are empty and if so, remove them
                                      Dim CurGroup As Integer = tControlInfo.EventTriggerGroupID - 1

                                      Do Until DoUpdateGroup.GlobalConditions.CountInGroup(CurGroup) > 0 Or CurGroup = 0
                                        CurGroup -= 1
                                      Loop
                                      If CurGroup < 0 Then CurGroup = 0

                                      tTrig.TriggerGroupID = CType(CurGroup, Short)  ' new condition

                                      DoUpdateGroup.GlobalConditions.Add(tTrig, -1) ' it's going in a new or empty condition subgroup, track for counting above needs.
                                      DoCondRefresh = True 'need a refresh here to rebuild events affected
                                    End If
                                  End If

                                ElseIf tControlInfo.EventTriggerGroupID <> 0 And tControlInfo.TriggerORActionID <> 0 Then

                                End If

                            End Select

                            ' Any move marks the group for saving and redraws the conditions
                            ' slider.
                            If DoCondRefresh Then
                              DoUpdateDatabase = True
                              RefreshGlobalConditions = True
                            End If
                          End If

                        ' Edit mode sets EditTrigInEvent and clears And_If; SaveGlobalCond clears
                        ' both. Neither sets the save flag.
                        Case "EditGlobalCond"
                          Dim TAT As EvTrig_BASE = Nothing

                          Try
                            TAT = DoUpdateGroup.GlobalConditions.GetOne(tControlInfo.TriggerORActionID, tControlInfo.EventTriggerGroupID)
                          Catch ex As Exception
                            TAT = Nothing
                          End Try

                          If TAT IsNot Nothing Then
                            TAT.Misc_Set(evTrigMISC.EditTrigInEvent)
                            TAT.Misc_Clear(evTrigMISC.And_If)
                            RefreshGlobalConditions = True
                          End If

                        Case "SaveGlobalCond"

                          Dim TAT As EvTrig_BASE = Nothing
                          Try
                            TAT = DoUpdateGroup.GlobalConditions.GetOne(tControlInfo.TriggerORActionID, tControlInfo.EventTriggerGroupID)
                          Catch ex As Exception
                            TAT = Nothing
                          End Try

                          If TAT IsNot Nothing Then
                            TAT.Misc_Clear(evTrigMISC.And_If)
                            TAT.Misc_Clear(evTrigMISC.EditTrigInEvent)
                            RefreshGlobalConditions = True
                          End If

                        Case "GlobalCond"

                          ' GlobalCond parses its value the same way as GlobalAct, but as a
                          ' TRIGGER_TYPE. A plain numeric value leaves TANumber at 0, which
                          ' matters for the plug-in number comparison below.
                          Dim TAT As EvTrig_BASE = Nothing
                          Dim OldType As Integer
                          Dim TANumber As Integer
                          Try
                            TAT = DoUpdateGroup.GlobalConditions.GetOne(tControlInfo.TriggerORActionID, tControlInfo.EventTriggerGroupID)
                          Catch ex As Exception
                            TAT = Nothing
                          End Try

                          Dim OldPINAME As String = ""
                          Dim OldINSTANCE As String = ""
                          Try
                            If value.Contains("_") Then
                              Dim tStr() As String = Split(value, "_")
                              If tStr(0).Contains(":") Then
                                OldPINAME = MidString(tStr(0), 1, ":").Trim
                                OldINSTANCE = MidString(tStr(0), 2, ":").Trim
                              Else
                                OldPINAME = tStr(0).Trim
                              End If
                              TANumber = Convert.ToInt32(tStr(1))
                              OldType = Convert.ToInt32(TRIGGER_TYPE.PlugIn)
                            Else
                              OldType = CType(Val(value.Trim), Int32)
                            End If
                          Catch ex As Exception
                            OldType = -2
                          End Try
                          If OldType < 0 Then Exit Try

                          ' With no existing condition, one is created only for a
                          ' NewGlobalCondition in the same post. It uses the sub-group and
                          ' position recorded in the first pass, is flagged And_If, and starts
                          ' with sub-type -1. For plug-in types, the name, instance and trigger
                          ' number come from the value, and the control's sub-group id is stored
                          ' as the trigger's evRef.
                          If TAT Is Nothing Then
                            If DoGlobal_NewCondition Then
                              If NewGlobalCondGroupRef >= 0 And NewGlobalCondTrigOrActRef >= 0 And NewGlobalCondGroupSubRef >= 0 Then
                                ' add a new global condition
                                Dim tType As TRIGGER_TYPE = CType(OldType, TRIGGER_TYPE)
                                TAT = EventManager.CreateTrigger(tType)
                                If TAT IsNot Nothing Then
                                  TAT.Misc_Set(evTrigMISC.And_If)
                                  TAT.Misc_Clear(evTrigMISC.Or_If)
                                  TAT.TriggerGroupID = CType(NewGlobalCondGroupSubRef, Short)
                                  TAT.TriggerSubType = -1
                                  If tType = TRIGGER_TYPE.PlugIn Then
                                    Dim tPI As EvTrig_PLUGIN = Nothing
                                    tPI = TAT
                                    tPI.mvarPIName = OldPINAME
                                    tPI.mvarPIInstance = OldINSTANCE
                                    tPI.mvarTI.TANumber = TANumber
                                    tPI.mvarTI.evRef = tControlInfo.EventTriggerGroupID
                                    EventManager.GenEvRef()
                                  End If
                                  DoUpdateGroup.GlobalConditions.Add(TAT, NewGlobalCondTrigOrActRef)
                                  DoUpdateDatabase = True
                                End If
                                RefreshGlobalConditions = True
                              End If
                            End If
                          Else
                            ' An existing condition is rebuilt at the same sub-group and position
                            ' when its type or its plug-in trigger number changes. Otherwise only
                            ' And_If is cleared and the slider is redrawn.
                            Dim tType As TRIGGER_TYPE = CType(OldType, TRIGGER_TYPE)
                            Dim tPI As EvTrig_PLUGIN = Nothing
                            Dim tNeedRecreate As Boolean = False
                            If TAT.TriggerType <> tType Then tNeedRecreate = True
                            If TAT.TriggerType = TRIGGER_TYPE.PlugIn Then
                              tPI = TAT
                              If tPI.mvarTI.TANumber <> TANumber Then tNeedRecreate = True
                            End If

                            If tNeedRecreate Then
                              ' remove the condition and recreate it
                              DoUpdateGroup.GlobalConditions.RemoveAt(tControlInfo.TriggerORActionID, tControlInfo.EventTriggerGroupID)
                              TAT = EventManager.CreateTrigger(tType)
                              If TAT IsNot Nothing Then
                                TAT.Misc_Set(evTrigMISC.And_If)
                                TAT.Misc_Clear(evTrigMISC.Or_If)
                                TAT.TriggerGroupID = CType(tControlInfo.EventTriggerGroupID, Short)
                                TAT.TriggerSubType = -1
                                If TAT.TriggerType = TRIGGER_TYPE.PlugIn Then
                                  tPI = TAT
                                  tPI.mvarPIName = OldPINAME
                                  tPI.mvarPIInstance = OldINSTANCE
                                  tPI.mvarTI.TANumber = TANumber
                                  tPI.mvarTI.evRef = tControlInfo.EventTriggerGroupID
                                End If
                                DoUpdateGroup.GlobalConditions.Add(TAT, tControlInfo.TriggerORActionID)
                                DoUpdateDatabase = True
                              End If
                              RefreshGlobalConditions = True
                            Else
                              TAT.Misc_Clear(evTrigMISC.And_If)
                              RefreshGlobalConditions = True
                            End If
                          End If

                        Case "SubGlobalCond"

                          ' SubGlobalCond sets the condition's sub-type from the numeric value,
                          ' and a value below 1 resets it to -1. Otherwise the condition parses
                          ' its own fields from the raw post Data. The reply REFRESHACTIONS is
                          ' treated as a request to redraw the actions slider, not as an error.
                          ' This case is skipped when the post also adds a condition.
                          If Not DoGlobal_AddCondition Then

                            Dim TAT As EvTrig_BASE = Nothing
                            Dim OldType As Integer
                            Try
                              TAT = DoUpdateGroup.GlobalConditions.GetOne(tControlInfo.TriggerORActionID, tControlInfo.EventTriggerGroupID)
                            Catch ex As Exception
                              TAT = Nothing
                            End Try

                            Try
                              OldType = CType(Val(value.Trim), Int32)
                            Catch ex As Exception
                              OldType = -2
                            End Try

                            If TAT IsNot Nothing Then
                              If OldType < 1 Then
                                TAT.TriggerSubType = -1
                                RefreshGlobalConditions = True
                              Else
                                ' have to handle a big processpostui data here
                                Dim tOldSub As Integer = TAT.TriggerSubType
                                TAT.TriggerSubType = OldType

                                GlobalRefreshErrMsg = TAT.ProcessPostUI(Data, tControlInfo.TriggerORActionID)

                                If StringIsNullOrEmpty(GlobalRefreshErrMsg) Then GlobalRefreshErrMsg = ""

                                If GlobalRefreshErrMsg.Trim = "REFRESHACTIONS" Then
                                  GlobalRefreshErrMsg = ""
                                  RefreshGlobalActions = True
                                End If

                                RefreshGlobalConditions = True
                                ' Example: group 4, sub-group 1, position 2 gives
                                ' DivGlobalConditionMessage_L4_G1_T2. The div is set even when the
                                ' message is empty, in which case nothing is shown.
                                GlobalRefreshErrDiv = "DivGlobalConditionMessage_L" & DoUpdateGroup.Ref.ToString & "_G" & tControlInfo.EventTriggerGroupID.ToString & "_T" & tControlInfo.TriggerORActionID.ToString
                              End If
                            End If
                          End If

                        Case "DeleteGlobalCond"

                          ' A control with both refs negative names no existing condition and is
                          ' ignored. Otherwise removal needs the first-pass delete flag and an
                          ' existing condition at that sub-group and position.
                          If tControlInfo.EventTriggerGroupID < 0 And tControlInfo.TriggerORActionID < 0 Then Exit Select

                          If Not DoDeleteGlobalCondition Then
                            Exit Select

                          Else

                            Dim tTrig As EvTrig_BASE = Nothing
                            Try
                              tTrig = DoUpdateGroup.GlobalConditions.GetOne(tControlInfo.TriggerORActionID, tControlInfo.EventTriggerGroupID)
                            Catch ex As Exception
                              tTrig = Nothing
                            End Try

                            If tTrig IsNot Nothing Then
                              ' delete a condition

                              DoUpdateGroup.GlobalConditions.RemoveAt(tControlInfo.TriggerORActionID, tControlInfo.EventTriggerGroupID)

                              DoUpdateDatabase = True
                              RefreshGlobalConditions = True
                            End If
                          End If
                      End Select

                    End If
                  End If

                End If

              End If

            Catch ex As Exception
              ' An error in one field is logged with Global_Utils.Erl() and the loop continues
              ' with the next field.
              WriteMon("Error", "Exception in post processing (Group, " & Global_Utils.Erl().ToString & ") of the Events page: " & ex.Message, "", 0, "HomeSeer", 0, True, 0, 0)
            End Try

          Next

          ' New Global condition was requested
          If DoGlobal_AddCondition AndAlso GlobalInsertCondGroupRef > 0 Then
            ' The new condition is a placeholder time trigger flagged And_If, placed in the
            ' recorded sub-group right after the recorded position. Negative refs are treated as
            ' 0. Example: adding at sub-group 1, position 2 gives TriggerGroupID 1 and index 3,
            ' and a position of -1 gives index 1.
            Try
              DoUpdateGroup = EventManager.GetEvGroup(GlobalInsertCondGroupRef)
            Catch ex As Exception
              DoUpdateGroup = Nothing
            End Try

            If DoUpdateGroup IsNot Nothing Then

              ' false trigger to insert group zero.  Post data will convert to the right format/group
              ' all insert before actions should always insert group 0 to start since you can't insert into group ranges
              ' if group 0 = 1 item and the insert points to the i+1 (in after case), convert to group 0.

              If GlobalInsertCondGroupSubRef < 0 Then GlobalInsertCondGroupSubRef = 0
              If GlobalInsertCondTrigOrActRef < 0 Then GlobalInsertCondTrigOrActRef = 0

              Dim tTrig As New EvTrig_TIME
              tTrig.TriggerGroupID = CType(GlobalInsertCondGroupSubRef, Short)
              tTrig.Misc_Set(evTrigMISC.And_If)
              DoUpdateGroup.GlobalConditions.Add(tTrig, GlobalInsertCondTrigOrActRef + 1) 'always insert after
              DoUpdateDatabase = True
              RefreshGlobalConditions = True
            End If
          End If

          If DoGlobal_AddAction AndAlso GlobalInsertActGroupRef > 0 Then

            Try
              DoUpdateGroup = EventManager.GetEvGroup(GlobalInsertActGroupRef)
            Catch ex As Exception
              DoUpdateGroup = Nothing
            End Try

            If DoUpdateGroup IsNot Nothing Then

              ' The new action is a device action whose Action_Order is one past the recorded
              ' position. The position is not floored, so a -1 ref gives order 0.
              Dim tAction As New EvACT_DEVICE

              tAction.Action_Order = GlobalInsertActTrigOrActRef + 1
              tAction.Misc_Set(evActMISC.IsHSAction)

              DoUpdateGroup.GlobalActions.Add(tAction)
              DoUpdateDatabase = True
              RefreshGlobalActions = True
            End If
          End If

        End If ' drag checks
      End If

' Every path ends here, including the jumps out of the loop. When a rename or save flag is set and
' a group was fetched, the group is written to the database and its events slider redrawn. The
' conditions and actions sliders are then redrawn as flagged, and any error message is placed in
' its div.
UpdateAndRefresh:
      If ((DoGroupRename) Or (DoUpdateDatabase)) Then
        If Not DoUpdateGroup Is Nothing Then
          DoDBConfigItem(DBDoWhat.UpdateEventGroup, DoUpdateGroup, DoUpdateGroup.Ref)
          If (DoGroupRename) Or (DoUpdateDatabase) Then
            DIV_Refresh_Group_Events_Slider(DoUpdateGroup.Ref, state.UserName)
          End If
        End If
      End If

      ' The refreshes use DoUpdateGroup, so the refresh flags have no effect when no group was
      ' fetched.
      If RefreshGlobalConditions Then
        If Not DoUpdateGroup Is Nothing Then DIV_Refresh_Global_Conditions_Slider(DoUpdateGroup.Ref)
      End If

      If RefreshGlobalActions Then
        If Not DoUpdateGroup Is Nothing Then
          DIV_Refresh_Global_Actions_Slider(DoUpdateGroup.Ref)
        End If
      End If

      ' Both parts must be non-empty. A message without a div, or a div with an empty message,
      ' shows nothing.
      If (Not String.IsNullOrEmpty(GlobalRefreshErrMsg)) And (Not String.IsNullOrEmpty(GlobalRefreshErrDiv)) Then
        divToUpdate.Add(GlobalRefreshErrDiv, GlobalRefreshErrMsg)
      End If

      ' retval is True only if the second pass applied a group rename.
      Return retval
    End Function

#End Region
  End Class
End Namespace
