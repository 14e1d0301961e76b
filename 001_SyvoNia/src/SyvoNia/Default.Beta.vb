Imports System.Reflection
Imports System.Web
Imports Scheduler
Imports HomeSeerAPI
Imports Scheme
Imports Newtonsoft.Json.Linq
Imports System.Linq
Imports HSCF.Communication.Scs.Communication.EndPoints.Tcp
Imports System.Net.Sockets
Imports System.IO.Compression
Imports Scheduler.PageBuilderAndMenu

Namespace SyvoNia
Partial Public Class Web_UI_BootstrapDefault
    Inherits clsPageBuilder


#Region "admin.htm }"

    ''' <summary>
    ''' Handles the admin page's user and settings form posts. The query string is parsed once, and
    ''' its action value picks a branch. Each branch reports back through pageCommands, with either
    ''' a popwarningmessage text or a REFRESH flag. Settings saves go field by field through
    ''' SettingsManager. Every per-user action first looks up a Scheduler.Users entry from the index
    ''' field, changes its Rights or page_access bit flags, then writes all users through SaveUsers
    ''' and refreshes, unless a guard exits early.
    ''' </summary>
    Private Sub SetupUsers(ByRef state As StateObject, ByVal querystring As String)

        Dim parts As System.Collections.Specialized.NameValueCollection = Nothing
        parts = HttpUtility.ParseQueryString(querystring)

        Try
            ' A request with no action field, or with an action not listed, falls to Case Else and
            ' queues no command at all.
            Select Case parts("action")
                Case "cancel"
                    pageCommands.Add("REFRESH", "TRUE")
                Case "save_settings"
                    Dim key, value As String
                    ' Every field of the request is offered, including action itself. Only keys
                    ' that SettingsManager.checkIsVar accepts are stored, so unknown fields are
                    ' skipped silently.
                    For i = 0 To parts.Count - 1
                        key = parts.GetKey(i)
                        value = parts(i).Trim
                        If SettingsManager.checkIsVar(key) Then
                            ' A checked HTML checkbox posts the value on, which is stored as True.
                            ' A field that is absent from the request is never visited by this
                            ' loop, so its stored value stays as it was.
                            If value = "on" Then
                                value = "True"
                            End If
                            SettingsManager.setVar("Settings", key, value, True, "")
                        End If
                    Next
                    pageCommands.Add("REFRESH", "TRUE")
                ' Checkbox clicks are accepted but do nothing here: nothing is saved and no
                ' refresh is queued.
                Case "checkbox_click"
                Case "save_pw", "toggle_event_access", "toggle_counters_access", "toggle_log_access", "set_user_admin", "set_user_normal", "set_user_guest", "set_user_local", "delete_user", "add_user", "toggle_camera_access", "toggle_device_control", "toggle_pluginmanagement"
                    ' Convert.ToInt32 turns a missing index into 0, so such a request acts on the
                    ' user at index 0. A non-numeric index throws and is reported by the Catch
                    ' below.
                    Dim index As Integer = Convert.ToInt32(parts("index"))
                    Dim user As Scheduler.Users = UserList.GetByIndex(index)
                    ' An index with no user ends the request without saving or refreshing. Because
                    ' add_user also passes through this lookup, it needs an index that resolves as
                    ' well.
                    If user Is Nothing Then Exit Sub

                    Select Case parts("action")
                        Case "save_pw"
                            ' Each row's password box is named by its index, so index 2 reads the
                            ' field password2. An empty value keeps the old password.
                            Dim key As String = "password" & index
                            Dim val As String = parts(key)
                            If val <> "" Then If user IsNot Nothing Then user.password = val
                        Case "add_user"
                            Dim username As String = parts("username")
                            ' When either field is empty, the warning is queued, but execution
                            ' continues past the inner Select to SaveUsers and REFRESH.
                            If StringIsNullOrEmpty(username) Or StringIsNullOrEmpty(parts("password")) Then
                                pageCommands.Add("popwarningmessage", "Missing user or password!")
                            Else
                                ' Names are compared lower-cased, so adding Admin when admin
                                ' exists is refused. The early exit then skips both saving and
                                ' refresh.
                                For Each kvp As DictionaryEntry In UserList
                                    Dim usr As Scheduler.Users = kvp.Value
                                    If usr.username.ToLower = username.ToLower Then
                                        pageCommands.Add("popwarningmessage", "User already exists!")
                                        Exit Sub
                                    End If
                                Next
                                Dim u As New Scheduler.Users
                                u.username = username
                                u.password = parts("password")
                                ' Every user created here starts with admin rights. The role can
                                ' be lowered afterwards with the set_user actions.
                                u.Rights = USER_RIGHTS_ADMIN
                                AddUser(u)
                            End If
                        Case "delete_user"
                            ' Deletion is refused when CheckLastUserRights returns True for a role
                            ' this user holds, checking ADMIN first and then LOCAL. Only when both
                            ' checks pass is the entry removed, using the same index as the
                            ' lookup.
                            If (user.Rights And USER_RIGHTS_ADMIN) Then
                                If CheckLastUserRights(USER_RIGHTS_ADMIN) Then
                                    pageCommands.Add("popwarningmessage", "Cannot delete the last ADMIN user!")
                                    Exit Sub
                                End If
                            End If
                            If user.Rights And USER_RIGHTS_LOCAL Then
                                If CheckLastUserRights(USER_RIGHTS_LOCAL) Then
                                    pageCommands.Add("popwarningmessage", "Cannot delete the last LOCAL user!")
                                    Exit Sub
                                End If
                            End If
                            UserList.RemoveAt(index)
                        ' The six toggle branches share one pattern. Admins are refused, and for
                        ' anyone else one page_access bit is flipped while the other bits are
                        ' kept.
                        Case "toggle_event_access"
                            If user.Rights And USER_RIGHTS_ADMIN Then
                                pageCommands.Add("popwarningmessage", "Cannot change access for admin user!")
                            Else
                                ' For example, if page_access holds VIEW_EVENTS_PAGE, And Not
                                ' clears just that bit, and a second identical request sets it
                                ' again.
                                If user.page_access And VIEW_EVENTS_PAGE Then
                                    user.page_access = user.page_access And Not VIEW_EVENTS_PAGE
                                Else
                                    user.page_access = user.page_access Or VIEW_EVENTS_PAGE
                                End If
                            End If
                        Case "toggle_counters_access"
                            If user.Rights And USER_RIGHTS_ADMIN Then
                                pageCommands.Add("popwarningmessage", "Cannot change access for admin user!")
                            Else
                                If user.page_access And VIEW_COUNTERS_PAGE Then
                                    user.page_access = user.page_access And Not VIEW_COUNTERS_PAGE
                                Else
                                    user.page_access = user.page_access Or VIEW_COUNTERS_PAGE
                                End If
                            End If
                        Case "toggle_log_access"
                            If user.Rights And USER_RIGHTS_ADMIN Then
                                pageCommands.Add("popwarningmessage", "Cannot change access for admin user!")
                            Else
                                If user.page_access And VIEW_LOG_PAGE Then
                                    user.page_access = user.page_access And Not VIEW_LOG_PAGE
                                Else
                                    user.page_access = user.page_access Or VIEW_LOG_PAGE
                                End If
                            End If
                        Case "toggle_camera_access"
                            If user.Rights And USER_RIGHTS_ADMIN Then
                                pageCommands.Add("popwarningmessage", "Cannot change access for admin user!")
                            Else
                                If user.page_access And VIEW_CAMERAS_PAGE Then
                                    user.page_access = user.page_access And Not VIEW_CAMERAS_PAGE
                                Else
                                    user.page_access = user.page_access Or VIEW_CAMERAS_PAGE
                                End If
                            End If
                        Case "toggle_device_control"
                            If user.Rights And USER_RIGHTS_ADMIN Then
                                pageCommands.Add("popwarningmessage", "Cannot change access for admin user!")
                            Else
                                If user.page_access And VIEW_DEVICE_PAGE_CONTROL Then
                                    user.page_access = user.page_access And Not VIEW_DEVICE_PAGE_CONTROL
                                Else
                                    user.page_access = user.page_access Or VIEW_DEVICE_PAGE_CONTROL
                                End If
                            End If
                        Case "toggle_pluginmanagement"
                            If user.Rights And USER_RIGHTS_ADMIN Then
                                pageCommands.Add("popwarningmessage", "Cannot change access for admin user!")
                            Else
                                If user.page_access And VIEW_PLUGINMANAGEMENT_PAGE Then
                                    user.page_access = user.page_access And Not VIEW_PLUGINMANAGEMENT_PAGE
                                Else
                                    user.page_access = user.page_access Or VIEW_PLUGINMANAGEMENT_PAGE
                                End If
                            End If
                        ' ADMIN, NORMAL and GUEST are kept exclusive by setting one and clearing
                        ' the other two, and the LOCAL bit is left untouched. Asking for the role
                        ' a user already has changes nothing.
                        Case "set_user_admin"
                            If user.Rights And USER_RIGHTS_ADMIN Then
                            Else
                                user.Rights = user.Rights Or USER_RIGHTS_ADMIN
                                user.Rights = user.Rights And Not USER_RIGHTS_NORMAL
                                user.Rights = user.Rights And Not USER_RIGHTS_GUEST
                            End If
                        Case "set_user_normal"
                            If user.Rights And USER_RIGHTS_NORMAL Then
                            Else
                                ' The Boolean from CheckLastUserRights converts to -1 or 0 in this
                                ' And. The test is therefore nonzero only for an admin when that
                                ' call returns True. The call runs even for non-admins, because
                                ' And does not short-circuit.
                                If (user.Rights And USER_RIGHTS_ADMIN And CheckLastUserRights(USER_RIGHTS_ADMIN)) Then
                                    pageCommands.Add("popwarningmessage", "Cannot delete the last ADMIN user!")
                                Else
                                    user.Rights = user.Rights Or USER_RIGHTS_NORMAL
                                    user.Rights = user.Rights And Not USER_RIGHTS_ADMIN
                                    user.Rights = user.Rights And Not USER_RIGHTS_GUEST
                                End If
                            End If
                        Case "set_user_guest"
                            If user.Rights And USER_RIGHTS_GUEST Then
                            Else
                                ' This is the same guard as for set_user_normal: an admin is
                                ' lowered to guest only while
                                ' CheckLastUserRights(USER_RIGHTS_ADMIN) is False.
                                If (user.Rights And USER_RIGHTS_ADMIN And CheckLastUserRights(USER_RIGHTS_ADMIN)) Then
                                    pageCommands.Add("popwarningmessage", "Cannot delete the last ADMIN user!")
                                Else
                                    user.Rights = user.Rights Or USER_RIGHTS_GUEST
                                    user.Rights = user.Rights And Not USER_RIGHTS_ADMIN
                                    user.Rights = user.Rights And Not USER_RIGHTS_NORMAL
                                End If
                            End If
                        Case "set_user_local"
                            If user.Rights And USER_RIGHTS_LOCAL Then
                            Else
                                ' LOCAL is cleared on every user, this one included, and then set
                                ' here. Afterwards this admin is the only user holding it.
                                If user.Rights And USER_RIGHTS_ADMIN Then
                                    'Remove the local access from all other users
                                    For Each kvp As DictionaryEntry In UserList
                                        Dim usr As Scheduler.Users = kvp.Value
                                        usr.Rights = usr.Rights And Not USER_RIGHTS_LOCAL
                                    Next
                                    user.Rights = user.Rights Or USER_RIGHTS_LOCAL
                                Else
                                    pageCommands.Add("popwarningmessage", "Only Admin users may be set to local!")
                                End If
                            End If
                    End Select
                    ' This runs after every per-user branch that did not exit early, including
                    ' branches that only queued a warning.
                    SaveUsers()

                    pageCommands.Add("REFRESH", "TRUE")
                Case Else
            End Select
        Catch ex As Exception
            ' Errors, such as a non-numeric index, surface only as a warning popup, and no REFRESH
            ' is queued. Changes already made in memory before the exception are not undone.
            pageCommands.Add("popwarningmessage", "Error: " & ex.Message)
        End Try
    End Sub

#End Region

End Class
End Namespace
