Imports System.IO
Imports System.Text
Imports Scheduler
Imports Scheduler.PageBuilderAndMenu
Imports HomeSeerAPI

Namespace SyvoNia
Public Class Web_UI_LinuxToolsPageBuilder
    Inherits clsPageBuilder

    Public Const PAGE_NAME As String = "LinuxTools"

    ' when each client (web user, its address and remote-access client) last logged in to the tools
    Dim last_authorized As New Concurrent.ConcurrentDictionary(Of String, Date)
    ''' <summary>
    ''' Holds the password posted with the login form only until the login check uses it. It is
    ''' overwritten only by a non-empty posted value and is cleared right after the check.
    ''' </summary>
    Dim toolspassword As String = ""
    ''' <summary>
    ''' Starts as the same value the login text box is prefilled with. Any later non-empty posted
    ''' toolsuser replaces it and is reused by later login checks.
    ''' </summary>
    Dim toolsuser As String = "homeseer"

    Public Sub New(ByVal pagename As String)
        MyBase.New(pagename)
    End Sub

    ''' <summary>
    ''' Parses the form-encoded post and runs a series of independent If blocks, so one post could
    ''' trigger more than one action. Results are queued in pageCommands and divToUpdate, and the
    ''' base class result is returned at the end.
    ''' </summary>
    Public Overrides Function postBackProc(ByRef state As StateObject, ByVal Data As String) As String
        Dim parts As Specialized.NameValueCollection
        parts = System.Web.HttpUtility.ParseQueryString(Data)
        ' ParseQueryString gives Nothing for a missing key, and VB's <> treats Nothing like "". So
        ' a post without these fields, such as a command post, keeps the stored user and password
        ' instead of blanking them.
        If parts("toolspassword") <> "" Then
            toolspassword = parts("toolspassword")
        End If
        If parts("toolsuser") <> "" Then
            toolsuser = parts("toolsuser")
        End If

        ' Login step: checks the stored user and password and, on success, opens the time window
        ' that the command and show_tools paths test.
        If parts("id") = "toolslogin" Then
            Dim password As String = parts("toolspassword")

            Dim l = New Global_Utils.LinuxCommand
            ' Both arguments are passed through ShellQuote so spaces or quotes in them stay as one
            ' shell word each. An exit status of 0 is taken as an accepted password.
            Dim Status = l.Execute("./check_passwd", ShellQuote(toolsuser) & " " & ShellQuote(toolspassword), True)
            ' The password is cleared whether or not the check passed, so a later login must post
            ' it again.
            toolspassword = ""

            If Status = 0 Then
                last_authorized(ToolsClient(state)) = Now
                pageCommands.Add("newpage", "LinuxTools?show_tools=yes")
            Else
                pageCommands.Add("popmessage", "Password incorrect.")
            End If

        End If

        ' Handles the form from the change_password panel, whose submit button posts
        ' pass_submit=Submit.
        If parts("pass_submit") = "Submit" Then
            Dim web_enabled As Boolean = True
            Dim passwd_changed As Boolean = True
            Dim cmd_output As String = ""
            Dim sysnewpass As String = parts("newpass")
            Dim sysnew2pass As String = parts("new2pass")
            Dim newpass As String = ""
            Dim newpass2 As String = ""
            Dim newuser As String = ""


            ' The webpass field is rendered only when GetPage found a default web user. If the key
            ' is absent, web_enabled is False and only the system password is changed.
            If parts("webpass") IsNot Nothing Then
                newpass = parts("webpass")
                newpass2 = parts("webpass2")
                newuser = parts("webuser")
                web_enabled = True
            Else
                web_enabled = False
            End If

            ' Mismatch is checked before length, so only one message appears. For example,
            ' "abc12345" (8 characters) passes the length test, while "abc1234" is rejected.
            If sysnewpass <> sysnew2pass Then
                pageCommands.Add("popmessage", "System passwords do not match. Nothing changed")
                passwd_changed = False
            ElseIf sysnewpass = "" Or sysnewpass.Length < 8 Then
                pageCommands.Add("popmessage", "System password is too short (8 characters minimum) or not entered. Nothing changed.")
                passwd_changed = False
            End If

            ' Web fields are validated only after the system password passed, so a failed post
            ' shows a single popmessage and changes nothing.
            If passwd_changed = True Then
                If web_enabled = True Then
                    If newpass2 <> newpass Then
                        pageCommands.Add("popmessage", "Web passwords do not match. Nothing changed.")
                        passwd_changed = False
                    ElseIf parts("webpass") = "" Or parts("webuser") = "" Then
                        pageCommands.Add("popmessage", "You must enter both a user name and a password.")
                        passwd_changed = False
                    End If
                End If
            End If


            If passwd_changed = True Then
                ' supply system default user of homeseer since we only allow updating the homeseer system password here
                Dim l = New Global_Utils.LinuxCommand
                ' The account name is fixed and both passwords are shell-quoted. Success is judged
                ' from the script's text output, not from Status.
                Dim Status = l.Execute("./change_password.sh", "homeseer " & ShellQuote(parts("oldpass")) & " " & ShellQuote(parts("newpass")), True)
                ' Joins stdout and stderr so the success phrase is found on either stream, and
                ' both are shown to the user in the result popup.
                Dim return_string As String = l.StandardOutput & " " & l.StandardError & " "
                cmd_output &= return_string

                ' ToLower makes the match case-insensitive, so "Password changed" or "PASSWORD
                ' CHANGED" both count.
                If return_string.ToLower.Contains("password changed") Then
                    'In Ubuntu, passwords can be no more than 70 chars. From the shell account.passwd.c states:
                    'The password for a new user is MD5 encrypted, so passwords are limited to PASS_MAX characters. 
                    'The PASS_MAX constant is not checked here, as the standard allows to accept only longer passwords.
                    'SO, provide a way to verify HS can be started normally with this password. If you change your password
                    'outside of this linux tools section, you MUST restart homeseer. Change_password.sh executes this script
                    'with the new password to validate it in the EZ installer as well.
                    File.WriteAllText("/home/homeseer/system_password_changed", "yes")
                End If

                ' Replaces the web user. The entry keyed "default" is removed whatever new name
                ' was typed, then a new user is added with Rights 6. Rights 6 sets bits 2 and 4,
                ' the same bits GetPage tests when looking for the default user.
                If web_enabled = True Then
                    Dim u = New Users
                    u.username = newuser
                    u.password = newpass
                    u.Rights = 6
                    UserList.Remove("default") ' remove web user so we can add it back with changes made
                    AddUser(u)
                    cmd_output &= ",Web user information changed successfully"
                End If

                ' One popup reports the script output plus, when applicable, the web-user note.
                pageCommands.Add("popmessage", "Result: " & cmd_output)
            End If
        End If

        ' The hidden input rendered by the show_shutdown_homeseer dialog. The notice and the
        ' cleared tailfile div are queued before ShutDown is called.
        If parts("ConfirmShutdownhs") = "Yes" Then
            Me.divToUpdate.Add(PAGE_NAME, "<br><b>Shutting down HomeSeer, you will no longer have access to this page.</b><br>")
            Me.divToUpdate.Add("tailfile", "")
            gPISC_Ref.ShutDown(False, False)
        End If

        ' Same as the shutdown above, then runs shutdown_controller.sh. This is the only Execute
        ' call in the class whose third argument is False.
        If parts("ConfirmShutdowncontroller") = "Yes" Then
            Me.divToUpdate.Add(PAGE_NAME, "<br><b>Shutting down HomeSeer and the controller, you will no longer have access to this page.</b><br>When the LEDs on the system stop flashing you can power off the unit.")
            Me.divToUpdate.Add("tailfile", "")
            gPISC_Ref.ShutDown(False, False)
            Dim l = New Global_Utils.LinuxCommand
            l.Execute("./shutdown_controller.sh", "", False)
        End If

        ' Restart is not done here. The browser is sent to GetPage with restart=yes, which
        ' performs the shutdown and shows the countdown.
        If parts("ConfirmRestart") = "Yes" Then
            pageCommands.Add("newpage", "LinuxTools?restart=yes")
        End If

        If parts("id") = "command" Then
            ' GetOrAdd stores Date.MinValue for a client that never logged in, and MinValue plus
            ' 10 minutes is far in the past, so the test fails. For example, a login at 12:00
            ' allows commands until just before 12:10; running commands does not extend the
            ' window.
            If last_authorized.GetOrAdd(ToolsClient(state), Date.MinValue).AddMinutes(10) > Date.Now Then
                Dim linuxcommand As String = parts("commandtext")
                ' The whole command line becomes one single-quoted argument for run_command.sh.
                ' Embedded single quotes are escaped by ShellQuote.
                linuxcommand = ShellQuote(linuxcommand)

                Dim l = New Global_Utils.LinuxCommand
                Dim Status = l.Execute("./run_command.sh", linuxcommand, True)
                ' Only standard output is shown, written into the "output" div that GetPage emits
                ' after every panel.
                divToUpdate.Add("output", l.StandardOutput)
            Else
                ' An expired or missing login sends the user back to show_tools, which then
                ' renders the login form.
                pageCommands.Add("newpage", "LinuxTools?show_tools=yes")
            End If
        End If

        Return MyBase.postBackProc(state, Data)
    End Function

    ''' <summary>
    ''' Builds the key for last_authorized as user@remoteip#clientid. A login is honoured only for
    ''' the same user name, remote address and client id together.
    ''' </summary>
    Private Shared Function ToolsClient(state As StateObject) As String
        Return state.UserName & "@" & state.remoteip & "#" & state.MYHSClientID
    End Function

    ''' <summary>
    ''' POSIX single-quote escaping: each ' becomes '\'' (close the quote, an escaped quote,
    ''' reopen). For example, it's becomes 'it'\''s', and Nothing becomes ''.
    ''' </summary>
    Private Shared Function ShellQuote(value As String) As String
        If value Is Nothing Then value = ""
        Return "'" & value.Replace("'", "'\''") & "'"
    End Function

    ''' <summary>
    ''' Wraps cmd in single quotes as given, without ShellQuote's escaping of embedded quotes, and
    ''' returns only standard output. In this class it is called only with the fixed text "uname
    ''' -a".
    ''' </summary>
    Function RunLinuxCommand(cmd As String) As String
        cmd = "'" & cmd & "'"
        Dim l As New Global_Utils.LinuxCommand
        Dim Status = l.Execute("./run_command_raw.sh", cmd, True)
        Return l.StandardOutput
    End Function

    ''' <summary>
    ''' Renders one panel chosen by the first matching query key in this order: change_password,
    ''' show_tools, show_shutdown_homeseer, show_shutdown_system, show_restart_system. A restart
    ''' request is handled before any page content is built.
    ''' </summary>
    Public Overrides Function GetPage(ByRef state As StateObject, ByVal queryString As String) As String
        Dim strBuild As New StringBuilder
        Dim parts As Specialized.NameValueCollection = Nothing

        If queryString <> "" Then
            parts = System.Web.HttpUtility.ParseQueryString(queryString)
            ' Returns the countdown page directly, without the usual page frame. It redirects to
            ' deviceutility after 90 seconds.
            If parts("restart") = "yes" Then

                gPISC_Ref.ShutDown(True, False)

                Dim t As String = clsPageBuilder.RedirectWithCountdown("deviceutility", 90, "Unit is now restarting. When countdown completes you will be redirected to the Device Management page.")

                Return t
            End If
        End If

        reset()

        UsesJqAll = False

        strBuild.Append(clsPageBuilder.DivStart(PAGE_NAME, ""))

        strBuild.Append(AddTitleBar("System", state.UserName, False))

        ' An empty query string leaves parts as Nothing, so no panel and no output div are
        ' rendered.
        If parts Is Nothing Then
            strBuild.Append("Missing query")
        Else
            strBuild.Append(clsPageBuilder.DivStart("dyndialog", ""))
            strBuild.Append(clsPageBuilder.DivEnd)
            ' The field ids oldpass, newpass and new2pass are the keys postBackProc reads at 53,
            ' 54 and 93.
            If parts("change_password") = "yes" Then
                strBuild.Append("<br>")
                strBuild.Append("<font color='red'><b>You MUST change the System Password and Create a Web Interface Login to Prevent<br>")
                strBuild.Append("Unauthorized Access to your system. Follow All Steps Below:</b></font><br><br>")
                strBuild.Append("<b>System Password </b>(required for access to Linux tools)<br><br>")
                strBuild.Append("   1) Enter hsthsths3 in the Current Password field.<br>")
                strBuild.Append("   2) Enter and Confirm your New Password.<br><br>")
                strBuild.Append(clsPageBuilder.FormStart("passform", "passform", "post", ""))
                strBuild.Append(HTML_StartTable(0, -1, -1, "", "", Nothing, -1, -1))
                strBuild.Append(HTML_StartRow("", "", Nothing, "", Nothing))
                strBuild.Append(HTML_StartCell("tablecell", 1, Nothing, False, 0, "", Nothing, 0, ""))
                strBuild.Append("Current Password: ")
                strBuild.Append("</td>")
                strBuild.Append(HTML_StartCell("tablecell", 1, Nothing, False, 0, "", Nothing, 0, ""))
                Dim o = New clsJQuery.jqTextBox("oldpass", "password", "", PageName, 20, False)
                o.editable = True
                strBuild.Append(o.Build)
                strBuild.Append("</td>")
                strBuild.Append("</tr>" & vbCrLf)
                strBuild.Append(HTML_StartRow("", "", Nothing, "", Nothing))
                strBuild.Append(HTML_StartCell("tablecell", 1, Nothing, False, 0, "", Nothing, 0, ""))
                strBuild.Append("New Password: ")
                strBuild.Append("</td>")
                strBuild.Append(HTML_StartCell("tablecell", 1, Nothing, False, 0, "", Nothing, 0, ""))
                Dim p = New clsJQuery.jqTextBox("newpass", "password", "", PageName, 20, False)
                p.editable = True
                strBuild.Append(p.Build)
                strBuild.Append("</td>")
                strBuild.Append("</tr>" & vbCrLf)
                strBuild.Append(HTML_StartRow("", "", Nothing, "", Nothing))
                strBuild.Append(HTML_StartCell("tablecell", 1, Nothing, False, 0, "", Nothing, 0, ""))
                strBuild.Append("Confirm New Password: ")
                strBuild.Append("</td>")
                strBuild.Append(HTML_StartCell("tablecell", 1, Nothing, False, 0, "", Nothing, 0, ""))
                Dim p2 = New clsJQuery.jqTextBox("new2pass", "password", "", PageName, 20, False)
                p2.editable = True
                strBuild.Append(p2.Build)
                strBuild.Append("</td>")
                strBuild.Append("</tr>" & vbCrLf)
                strBuild.Append("</table>" & vbCrLf)
                ' Looks for a user named "default" in any letter case with both rights bits 2 and
                ' 4 set. Rights 6 or 7 qualify, while 2 or 4 alone do not.
                Dim has_web_user As Boolean = False
                Try
                    Dim item As DictionaryEntry
                    Dim user As Scheduler.Users

                    For Each item In UserList
                        user = item.Value
                        ' VB's And evaluates every operand, so all three tests run for each entry.
                        If user.username.ToLower = "default" And (user.Rights And 2) = 2 _
                            And (user.Rights And 4) = 4 Then
                            has_web_user = True
                            Exit For
                        End If
                    Next item
                Catch ex As Exception
                    ' Any exception while scanning is only logged; has_web_user keeps its last
                    ' value and the panel is still built.
                    WriteMon("Error", "Looking for users on web user change panel: " & ex.Message, "", 0, "HomeSeer", 0, True, 0, 0)
                End Try

                strBuild.Append("<br><br>")
                ' The web fields are emitted only in this case, and their absence is what makes
                ' web_enabled False in postBackProc.
                If has_web_user = True Then
                    strBuild.Append("<b>Web Interface Login </b>(required for access to all setup functions)<br><br>")

                    strBuild.Append("   3) Change the Web Username from default to something else.<br>")
                    strBuild.Append("   4) Enter and Confirm your New Password.<br>")
                    strBuild.Append("   5) Click Submit below.<br><br>")
                    strBuild.Append(HTML_StartTable(0, -1, -1, "", "", Nothing, -1, -1))
                    strBuild.Append(HTML_StartRow("", "", Nothing, "", Nothing))
                    strBuild.Append(HTML_StartCell("tablecell", 1, Nothing, False, 0, "", Nothing, 0, ""))
                    strBuild.Append("New Web Username: ")
                    strBuild.Append("</td>")
                    strBuild.Append(HTML_StartCell("tablecell", 1, Nothing, False, 0, "", Nothing, 0, ""))
                    ' Prefilled with "default" so the user sees the name that should be changed.
                    Dim u = New clsJQuery.jqTextBox("webuser", "text", "default", PageName, 20, False)
                    u.editable = True
                    strBuild.Append(u.Build)
                    strBuild.Append("</td>")
                    strBuild.Append("</tr>" & vbCrLf)
                    strBuild.Append(HTML_StartRow("", "", Nothing, "", Nothing))
                    strBuild.Append(HTML_StartCell("tablecell", 1, Nothing, False, 0, "", Nothing, 0, ""))
                    strBuild.Append("New Password: ")
                    strBuild.Append("</td>")
                    strBuild.Append(HTML_StartCell("tablecell", 1, Nothing, False, 0, "", Nothing, 0, ""))
                    Dim w = New clsJQuery.jqTextBox("webpass", "password", "", PageName, 20, False)
                    w.editable = True
                    strBuild.Append(w.Build)
                    strBuild.Append("</td>")
                    strBuild.Append("</tr>" & vbCrLf)
                    strBuild.Append(HTML_StartRow("", "", Nothing, "", Nothing))
                    strBuild.Append(HTML_StartCell("tablecell", 1, Nothing, False, 0, "", Nothing, 0, ""))
                    strBuild.Append("Confirm New Password: ")
                    strBuild.Append("</td>")
                    strBuild.Append(HTML_StartCell("tablecell", 1, Nothing, False, 0, "", Nothing, 0, ""))
                    Dim w2 = New clsJQuery.jqTextBox("webpass2", "password", "", PageName, 20, False)
                    w2.editable = True
                    strBuild.Append(w2.Build)
                    strBuild.Append("</td>")
                    strBuild.Append("</tr>" & vbCrLf)
                End If ' has_web_user = True, there's a default user and password
                strBuild.Append("</table>" & vbCrLf)
                strBuild.Append("<br><br>")
                strBuild.Append("<font color='red'><b>NOTE: Keep the new password safe! If it is lost, there is no way to retrieve it!</b></font></b><br><br>")
                Dim b = New clsJQuery.jqButton("pass_submit", "Submit", PageName, True)
                strBuild.Append(b.Build)
                strBuild.Append(clsPageBuilder.FormEnd)
                strBuild.Append("<br>")
            ElseIf parts("show_tools") = "yes" Then

                If last_authorized.GetOrAdd(ToolsClient(state), Date.MinValue).AddMinutes(10) > Date.Now Then
                    strBuild.Append("Linux version: " & RunLinuxCommand("uname -a"))
                    strBuild.Append("<br><br>")

                    strBuild.Append("Execute a Linux command:<br>")
                    strBuild.Append(clsPageBuilder.FormStart("form", "form", "Post", ""))
                    ' commandtext is the key postBackProc reads when the post id is "command".
                    Dim g = New clsJQuery.jqTextBox("commandtext", "text", "", PAGE_NAME, 40, False)
                    g.editable = True
                    strBuild.Append(g.Build)

                    Dim b = New clsJQuery.jqButton("command", "Execute Command", PAGE_NAME, True)
                    strBuild.Append(b.Build)
                    strBuild.Append(clsPageBuilder.FormEnd)

                    strBuild.Append("<b>Some useful commands:</b><br>")
                    strBuild.Append("df -H (Display disk usage)<br>")
                    strBuild.Append("top -b -n 1 (Display memory and process usage)<br>")
                    strBuild.Append("ls -l (Display file directory)<br>")
                    strBuild.Append("<br>")

                    strBuild.Append("<br><br>")
                Else
                    strBuild.Append("Enter system user to access Linux tools (default is homeseer):<br>")
                    Dim g = New clsJQuery.jqTextBox("toolsuser", "text", "homeseer", PageName, 20, False)
                    strBuild.Append(g.Build)
                    strBuild.Append("<br>")
                    strBuild.Append("Enter system password to access Linux tools:<br>")
                    Dim g2 = New clsJQuery.jqTextBox("toolspassword", "password", "", PageName, 20, False)
                    strBuild.Append(g2.Build)

                    Dim b = New clsJQuery.jqButton("toolslogin", "Login", PageName, False)
                    strBuild.Append("<br>")
                    strBuild.Append(b.Build)

                    ' These properties are set after g2.Build was appended, so they do not change
                    ' the markup already in strBuild.
                    g2.dialogCaption = "System Login"

                    g2.id = "toolspassword"
                End If

            ElseIf parts("show_shutdown_homeseer") = "yes" Then
                strBuild.Append(clsJQuery.DivStart("dyndialog1", "", False, False, "", "", PageName))
                strBuild.Append(clsPageBuilder.FormStart("shutdownhsconfirm", "controlform", "post", ""))
                strBuild.Append(clsJQuery.AddDialog("dyndialog1", "", 0, True, PageName, "", "Shutdown " & sOEMProduct, "Ok", -1, -1, True, False, False))
                strBuild.Append("<input  name='ConfirmShutdownhs' value='Yes' type='hidden'>")
                strBuild.Append("Do you wish to shutdown " & sOEMProduct & "? " & sOEMProduct & " will be shut down and you will not be able to access it remotely!<br>You can still access the system with SSH.")
                strBuild.Append(clsPageBuilder.FormEnd())
                strBuild.Append("</div>")
                strBuild.Append("<script>")
                strBuild.Append("$(document).ready(function() {" & vbCrLf)
                strBuild.Append("$('#dyndialog1').dialog('open');")
                strBuild.Append("});" & vbCrLf)
                strBuild.Append("</script>")
            ElseIf parts("show_shutdown_system") = "yes" Then
                strBuild.Append(clsJQuery.DivStart("dyndialog1", "", False, False, "", "", PageName))
                strBuild.Append(clsPageBuilder.FormStart("shutdowncontrollerconfirm", "controlform", "post", ""))
                strBuild.Append(clsJQuery.AddDialog("dyndialog1", "", 0, True, PageName, "", "Shutdown HomeSeer", "Ok", -1, -1, True, False, False))
                strBuild.Append("<input  name='ConfirmShutdowncontroller' value='Yes' type='hidden'>")
                strBuild.Append("Do you wish to shutdown the controller? " & sOEMProduct & " will be shut down as well as the operating system and you will not be able to access it remotely!<br>Check the system LEDs and when they stop flashing or are off, you can safely remove power.")
                strBuild.Append(clsPageBuilder.FormEnd())
                strBuild.Append("</div>")
                strBuild.Append("<script>")
                strBuild.Append("$(document).ready(function() {" & vbCrLf)
                strBuild.Append("$('#dyndialog1').dialog('open');")
                strBuild.Append("});" & vbCrLf)
                strBuild.Append("</script>")
            ElseIf parts("show_restart_system") = "yes" Then
                strBuild.Append(clsJQuery.DivStart("dyndialog1", "", False, False, "", "", PageName))
                strBuild.Append(clsPageBuilder.FormStart("restartconfirm", "controlform", "post", ""))
                strBuild.Append(clsJQuery.AddDialog("dyndialog1", "", 0, True, PageName, "", "Restart System", "Ok", -1, -1, True, False, False))
                strBuild.Append("<input  name='ConfirmRestart' value='Yes' type='hidden'>")
                strBuild.Append("Do you wish to restart the system? If yes, " & sOEMProduct & " will be gracefully shut down and the system will restart.<br>It will be about 120 seconds before you can again gain access.")
                strBuild.Append(clsPageBuilder.FormEnd())
                strBuild.Append("</div>")
                strBuild.Append("<script>")
                strBuild.Append("$(document).ready(function() {" & vbCrLf)
                strBuild.Append("$('#dyndialog1').dialog('open');")
                strBuild.Append("});" & vbCrLf)
                strBuild.Append("</script>")
            Else
                ' Shown when the query has none of the recognised keys.
                strBuild.Append("<br>Nothing to do for LinuxTools! No query specified.<br>")
            End If
            strBuild.Append(clsPageBuilder.DivStart("output", ""))
            strBuild.Append(clsPageBuilder.DivEnd)
        End If

        strBuild.Append(clsPageBuilder.DivEnd)
        AddBody(strBuild.ToString)
        Return BuildPage()
    End Function

End Class
End Namespace
