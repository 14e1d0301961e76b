' Handles form posts from the events web pages by parsing the posted query string and branching on
' its "action" field. The branches change event settings, the group and device filters, and events
' and groups in EventManager. Results reach the browser only through pageCommands ("REFRESH",
' "newpage", "popwarningmessage") and divToUpdate, which EventsPost and the two DIV helpers fill.
' Running an event only enqueues a manual trigger evaluation, through RunEvent. Most branches
' swallow their exceptions, so a missing or bad field ends that branch quietly, keeping whatever
' steps finished before the failure.
Imports System.IO
Imports System.Web
Imports Scheduler
Imports Scheduler.Classes
Imports Newtonsoft.Json

Namespace SyvoNia
Partial Public Class Web_UI_BootstrapDefault
    Inherits Scheduler.PageBuilderAndMenu.clsPageBuilder

    ''' <summary>
    ''' Does nothing for a missing or unrecognised action. A missing numeric field reaches
    ''' Convert.ToInt32 as Nothing, which yields 0 rather than throwing.
    ''' </summary>
    Private Sub EventsPost(ByRef state As StateObject, querystring As String)

        Dim parts As System.Collections.Specialized.NameValueCollection = Nothing
        parts = HttpUtility.ParseQueryString(querystring)

        Dim action As String = parts("action")
        If action Is Nothing Then
            Exit Sub
        End If

        Select Case action
            Case "checkbox"
                Try
                    Dim name As String = parts("name")

                    If Not Scheduler.Global_Utils.StringIsNullOrEmpty(name) Then

                        Dim value As String = parts("checked")
                        ' Stores True only for a checked value equal to "true". Any other value,
                        ' or a missing one, stores False.
                        If value = "true" Then
                            SettingsManager.setVar("Settings", name, True)
                        Else
                            SettingsManager.setVar("Settings", name, False)
                        End If

                        pageCommands.Add("REFRESH", "TRUE")

                    End If

                Catch ex As Exception

                End Try
            Case "save_group_filter"
                Try

                    ' A missing selected_groups makes Split throw on Nothing. The catch then
                    ' leaves the old filter in place and queues no REFRESH. Split never returns
                    ' Nothing, so the check below always passes.
                    Dim selected_groups() As String = parts("selected_groups").Split(New Char() {","c})
                    If selected_groups IsNot Nothing Then
                        ' The filter is replaced, not merged. Empty entries are skipped, so
                        ' "3,,7," leaves just "3" and "7".
                        Global_UtilsHS4.functions.selected_group_filter.Clear()
                        For Each grp As String In selected_groups
                            If Not Scheduler.Global_Utils.StringIsNullOrEmpty(grp) Then
                                Global_UtilsHS4.functions.selected_group_filter.Add(grp)
                            End If
                        Next
                    End If

                    pageCommands.Add("REFRESH", "TRUE")

                Catch ex As Exception

                End Try
            Case "reset_group_filter"
                Try

                    Global_UtilsHS4.functions.selected_group_filter.Clear()

                    pageCommands.Add("REFRESH", "TRUE")

                Catch ex As Exception

                End Try
            Case "save_device_references"
                Try

                    Dim devstr As String = parts("value")

                    ' The posted value is kept as one entry, not split, so it replaces any earlier
                    ' selection.
                    Global_UtilsHS4.functions.selected_referencing_devices.Clear()
                    Global_UtilsHS4.functions.selected_referencing_devices.Add(devstr)
                    pageCommands.Add("REFRESH", "TRUE")

                Catch ex As Exception

                End Try
            Case "reset_device_references"
                Try
                    Global_UtilsHS4.functions.selected_referencing_devices.Clear()
                    pageCommands.Add("REFRESH", "TRUE")

                Catch ex As Exception

                End Try
            Case "copy_event"
                Try
                    Dim evin As EventClass
                    Dim evout As EventClass
                    ' CopyEventClass takes the destination first, so evin's contents go into the
                    ' fresh evout. The editor URL reads evout.evRef after AddEvent has run.
                    evin = EventManager.GetEvent(Convert.ToInt32(parts("ref")))
                    evout = New EventClass
                    CopyEventClass(evout, evin)
                    EventManager.AddEvent(evout)
                    pageCommands.Add("newpage", ("events.html?ref=" & evout.evRef.ToString & "&subpage=event.html&editname_from_copy=true&source=events"))
                Catch ex As Exception

                End Try
            Case "show_group_conditions"
                Try
                    ' The posted groupid is appended to the URL unchanged.
                    pageCommands.Add("newpage", ("group_conditions.html?ref=" & parts("groupid")))
                Catch ex As Exception

                End Try
            Case "show_group_actions"
                Try
                    pageCommands.Add("newpage", ("group_actions.html?ref=" & parts("groupid")))
                Catch ex As Exception

                End Try
            Case "enable_event"
                Try
                    Dim group_ref As Integer
                    Try
                        ' The event is looked up twice, once to clear Disabled and once to read
                        ' its group. If either lookup fails, the inner catch swallows it and no
                        ' page change is queued.
                        EventManager.GetEvent(Convert.ToInt32(parts("ref"))).Misc_Clear(EvMisc.Disabled)
                        group_ref = EventManager.GetEvent(Convert.ToInt32(parts("ref"))).EvGroup.Ref
                        pageCommands.Add("newpage", ("events.html?grpref=" & group_ref.ToString))
                    Catch ex As Exception
                    End Try
                Catch ex As Exception

                End Try
            Case "disable_event"
                Try
                    EventManager.GetEvent(Convert.ToInt32(parts("ref"))).Misc_Set(EvMisc.Disabled)
                    Dim group_ref As Integer = EventManager.GetEvent(Convert.ToInt32(parts("ref"))).EvGroup.Ref
                    pageCommands.Add("newpage", ("events.html?grpref=" & group_ref.ToString))
                Catch ex As Exception

                End Try
            Case "delete_event"
                ' g stays 0 when the event is not found or the ref cannot be parsed.
                Dim g As Integer ' the reference to the group that this event belongs to
                Try

                    ' The group ref is read before RemoveEvent, because the event is gone
                    ' afterwards.
                    Dim ref As Integer = Convert.ToInt32(parts("ref"))
                    Dim ev As EventClass = EventManager.GetEvent(ref)
                    If ev IsNot Nothing Then
                        g = ev.EvGroup.Ref
                    End If

                    EventManager.RemoveEvent(ref)

                Catch ex As Exception

                End Try

                ' This sits outside the Try, so it runs even if the removal failed. With g = 0 the
                ' browser goes to events.html?grpref=0.
                pageCommands.Add("newpage", ("events.html?grpref=" & g.ToString))

            Case "edit_group"
                Try
                    Dim newgroupname As String = parts("newgroupname")

                    Dim groupId As Integer = Convert.ToInt32(parts("groupid"))

                    ' An unknown groupId renames nothing and sends no refresh.
                    If Scheduler.Global_Utils.StringIsNullOrEmpty(newgroupname) Then
                        pageCommands.Add("popwarningmessage", "No group name was entered!")
                    Else
                        Dim group As EventGroup = EventManager.GetEvGroup(groupId)
                        If group IsNot Nothing Then
                            EventManager.RenameGroup(group.Ref, newgroupname)
                            pageCommands.Add("REFRESH", "TRUE")
                        End If
                    End If
                Catch ex As Exception

                End Try
            Case "delete_group"
                Try

                    ' A missing groupid_delete converts to 0 and fails this test, so nothing is
                    ' deleted.
                    Dim ref As Integer = Convert.ToInt32(parts("groupid_delete"))

                    If ref > 0 Then

                        Dim ev_list As List(Of EventClass) = EventManager.GetEvents(ref, "All Types")
                        If ev_list IsNot Nothing Then
                            If ev_list.Count > 0 Then
                                ' If one removal throws, the loop stops there. Control still
                                ' reaches the orphan-group cleanup and the refresh below.
                                Try
                                    For Each ev As EventClass In ev_list
                                        If ev Is Nothing Then Continue For

                                        EventManager.RemoveEvent(ev.evRef)
                                    Next

                                Catch ex As Exception

                                End Try
                            End If
                        End If
                        Dim delGroup As EventGroup = EventManager.GetEvGroup(ref)
                        ' RemoveEvent drops a group with its last event. A group that never had events
                        ' is still here: it goes with the other groups that have none.
                        If delGroup IsNot Nothing Then EventManager.RemoveOrphanGroups()
                        pageCommands.Add("REFRESH", "TRUE")
                    End If

                Catch ex As Exception

                End Try

            Case "new_group"
                Try

                    Dim groupname As String = parts("groupname")

                    ' A duplicate name ends the whole post with only the warning queued.
                    If StringIsNullOrEmpty(groupname) Then
                        pageCommands.Add("popwarningmessage", "No group name was entered!")
                    Else
                        Dim group As EventGroup = EventManager.GetEvGroup(groupname)
                        If group IsNot Nothing Then
                            pageCommands.Add("popwarningmessage", "Group name already exists, please choose a different name.")
                            Exit Sub
                        End If

                        group = New EventGroup
                        group.Group = groupname
                        EventManager.AddGroup(group)

                        If group IsNot Nothing Then

                            ' Each new group gets a starter event with a unique name derived from
                            ' "New Event" and a manual trigger set to stay true. This gives the
                            ' group at least one event.
                            Dim ev As New EventClass

                            ' The ref is generated here, before AddEvent, so the event is complete
                            ' when it is registered.
                            ev.evRef = EventManager.GenEvRef()

                            ev.SetEvGroup = group.Ref
                            ev.sType = ""

                            ev.Name = EventManager.MakeNameUnique("New Event")
                            ev.Misc_Clear(EvMisc.evIsCommand)

                            ' gNewEventDisabled decides whether new events start out disabled.
                            ' new_event below checks it too.
                            If gNewEventDisabled Then ev.Misc_Set(EvMisc.Disabled)

                            Dim trig As New EvTrig_MANUAL

                            trig.Misc_Set(EvTrigMisc.evStayTrue)

                            ev.Triggers.Add(trig)

                            EventManager.AddEvent(ev)
                        End If

                        pageCommands.Add("REFRESH", "TRUE")
                    End If
                Catch ex As Exception

                End Try
            Case "new_event"
                Try
                    Dim groupid As Integer = Convert.ToInt32(parts("groupid"))
                    Dim group As EventGroup
                    ' A groupid of -1 selects the group named "UnNamed", which is created if
                    ' absent. An exception from the lookup counts as not found.
                    If groupid = -1 Then

                        Try
                            group = EventManager.GetEvGroup("UnNamed")
                        Catch ex As Exception
                            group = Nothing
                        End Try
                        If group Is Nothing Then
                            group = New EventGroup()
                            group.Group = "UnNamed"
                            EventManager.AddGroup(group)
                        End If
                    Else
                        group = EventManager.GetEvGroup(groupid)
                    End If

                    If group IsNot Nothing Then
                        Dim ev As New EventClass

                        ev.evRef = EventManager.GenEvRef()
                        ev.SetEvGroup = group.Ref
                        ev.sType = ""
                        ev.Name = parts("eventname")

                        ' The duplicate check runs on the raw posted name, before the empty-name
                        ' fallback. When it exits, an "UnNamed" group created above is kept, even
                        ' though no event was added to it.
                        If EventManager.GetEvent(ev.Name) IsNot Nothing Then
                            pageCommands.Add("popwarningmessage", "Event name is in use, please choose a different name.")
                            Exit Sub
                        End If

                        If StringIsNullOrEmpty(ev.Name) Then
                            ev.Name = EventManager.MakeNameUnique("New Event")
                        End If
                        ev.Misc_Clear(EvMisc.evIsCommand)

                        If gNewEventDisabled Then ev.Misc_Set(EvMisc.Disabled)

                        Dim trig As New EvTrig_MANUAL

                        trig.Misc_Set(EvTrigMisc.evStayTrue)
                        ' Sets one more trigger flag bit, 512 * 256, on top of evStayTrue. The
                        ' starter event made by new_group does not get this bit.
                        trig.Misc_Set(512 * 256)

                        ev.Triggers.Add(trig)

                        EventManager.AddEvent(ev)
                        ' Sends the browser to the editor for the new event.
                        pageCommands.Add("newpage", ("events.html?ref=" & ev.evRef.ToString & "&subpage=event.html"))
                    End If

                Catch ex As Exception

                End Try

            Case "run_event"
                ' This branch has no Try of its own. RunEvent handles its own failures, but an
                ' unparsable ref throws here.
                RunEvent(Convert.ToInt32(parts("ref")), "events page")


        End Select
    End Sub

    ''' <summary>
    ''' Looks the event up and writes a monitor line naming the event and the caller. It then queues
    ''' a manual trigger evaluation stamped with the current time, instead of running actions
    ''' directly. An unknown ref logs and queues nothing.
    ''' </summary>
    Private Sub RunEvent(evref As Integer, from As String)
        Try

            Dim EventRef As Integer = evref

            Dim ev As Classes.EventClass = EventManager.GetEvent(EventRef)
            If ev IsNot Nothing Then
                WriteMon("Event", "Event " & Scheduler.Global_Utils.EventName(ev.evRef) & " triggered by " & from)

                Dim condEval As New Classes.clsEventTriggerEval_MANUAL
                condEval.evRef = ev.evRef
                condEval.TimeVal = Now
                Trigger.TriggerEvalEnqueue(condEval)
            End If
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' For group conditions the whole page is refreshed. Otherwise trigger_div.html is read from
    ''' disk on each call and templated with refid. The result replaces the "event_trigger_html"
    ''' element. Any failure, such as a missing template, leaves no update queued.
    ''' </summary>
    Private Sub UpdateTriggerDIV(ByRef state As StateObject, ref As Integer, grpcond As Boolean)
        Try

            If grpcond = True Then
                pageCommands.Add("REFRESH", "TRUE")
                Exit Sub
            End If

            Dim param_list As String = "refid=" & ref.ToString

            Dim R As String = Global_Vars.gWebServer.TemplateFile(state, File.ReadAllText(Scheduler.Global_Utils.FixPath(gExePath & "\html\includes\trigger_div.html")), param_list)


            divToUpdate.Add("event_trigger_html", R)
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Mirrors UpdateTriggerDIV for actions. It renders action_div.html into "event_action_html",
    ''' or refreshes the page for group actions.
    ''' </summary>
    Private Sub UpdateActionDIV(ByRef state As StateObject, ref As Integer, isgrpaction As Boolean)
        Try

            If isgrpaction = True Then
                pageCommands.Add("REFRESH", "TRUE")
                Exit Sub
            End If

            Dim param_list As String = "refid=" & ref.ToString

            Dim R As String = Global_Vars.gWebServer.TemplateFile(state, File.ReadAllText(Scheduler.Global_Utils.FixPath(gExePath & "\html\includes\action_div.html")), param_list)


            divToUpdate.Add("event_action_html", R)
        Catch ex As Exception

        End Try
    End Sub
End Class
End Namespace
