Imports System.IO
Imports Scheduler
Imports Newtonsoft.Json
Imports HomeSeerAPI
Imports System.Web
Imports System.Threading

Namespace SyvoNia
Partial Public Class Web_UI_BootstrapDefault
    Inherits Scheduler.PageBuilderAndMenu.clsPageBuilder

#Region "Page Cmd"

#End Region


    ''' <summary>
    ''' Handles the posts of the registration wizard. Results go back as divToUpdate texts, and a
    ''' "data" page command names the wizard step to show, for example "step3" to stay on the web
    ''' user step after an error.
    ''' </summary>
    Private Sub RegisterPost(ByRef state As StateObject, querystring As String)
        ' This is the post that contains the register web user information
        Dim coll As Collections.Specialized.NameValueCollection = Nothing
        coll = HttpUtility.ParseQueryString(querystring)
        Select Case coll("action")
            Case "createwebuser"
                'if registering the web user to the hs user, then log him in here too
                webuser = coll("myhsuser")
                Dim password = coll("myhspass")
                Dim passwordconfirm = coll("myhspassconfirm")

                'if you're using the now bypassed previous version log hs3open info you do not need to register a user.  Continue
                Dim validhs3 As Boolean = Convert.ToBoolean(coll("chk_havemyhs"))
                If validhs3 Then
                    ' With an existing MyHS account, the credentials are only checked through
                    ' RegOldMyHS; the confirmation password is not compared on this path.
                    Dim RegistrationResponse = clsRegister.DoRegisterInternet(eHSJSON_Action.RegOldMyHS, "", "", "", "", "", "", "", "", "", 0, False, webuser, password, Nothing)
                    If RegistrationResponse = clsRegister.ProcessRegResponse.rrFail Then
                        pageCommands.Add("popwarningmessage", "The MyHS user you entered either does not exist or the credentials are incorrect.")
                        pageCommands.Add("data", "step3")
                        Exit Sub
                    End If
                Else
                    'check if the passwords match
                    If password <> passwordconfirm Then
                        pageCommands.Add("popwarningmessage", "User passwords Do Not match!")
                        pageCommands.Add("data", "step3")
                        Exit Sub
                    End If
                    Try
                        ' A new MyHS account is created with the hs4 license ID and registration
                        ' password. On success, LastErrorString is still shown as an information
                        ' pop-up.
                        Dim RegistrationResponse = clsRegister.DoRegisterInternet(eHSJSON_Action.RegisterHS3, "", clsRegister.GetLicenseID("hs4"), clsRegister.GetRegPassword("hs4"), "", "", "", "", "", "", 0, False, webuser, password, Nothing)
                        If RegistrationResponse = clsRegister.ProcessRegResponse.rrFail Then
                            pageCommands.Add("popwarningmessage", "Error creating MyHS account: " & clsRegister.LastErrorString)
                            pageCommands.Add("data", "step3")
                            Exit Sub
                        Else
                            pageCommands.Add("popmessage", clsRegister.LastErrorString)
                        End If
                    Catch ex As Exception
                        pageCommands.Add("popwarningmessage", "Error creating MyHS account!")
                        pageCommands.Add("data", "step3")
                        Exit Sub
                    End Try
                End If
                If Scheduler.Global_Utils.StringIsNullOrEmpty(webuser) = False And Scheduler.Global_Utils.StringIsNullOrEmpty(password) = False Then
                    Dim newuser1 As New Scheduler.Users()
                    newuser1.username = webuser
                    newuser1.password = password
                    ' The rights value given to the new user depends on whether
                    ' CheckUserOnlyExists(PAGE_NAME) returns True: 6 if it does, otherwise 2.
                    If Global_Utils.CheckUserOnlyExists(PAGE_NAME) Then
                        newuser1.Rights = 6
                    Else
                        newuser1.Rights = 2
                    End If

                    Try
                        ' Removing "Default", PAGE_NAME and the new name before AddUser means a
                        ' repeated run with the same name replaces the entry instead of adding a
                        ' second one.
                        Global_Lists.UserList.Remove("Default")
                        Global_Lists.UserList.Remove(PAGE_NAME)
                        Global_Lists.UserList.Remove(newuser1.username)

                        Global_Utils.AddUser(newuser1)
                        ' The same credentials are also kept as speakeruser and speakerpass, both
                        ' in the globals and through SettingsManager.
                        Global_Vars.speakeruser = webuser
                        Global_Vars.speakerpass = password
                        SettingsManager.setVar("Settings", "speakeruser", Global_Vars.speakeruser, True, "")
                        SettingsManager.setVar("Settings", "speakerpass", Global_Vars.speakerpass, True, "")
                        divToUpdate.Add("step4-summary-txt-4-1", "Default web user added/changed to your MyHS user")
                        ' The user name is HTML-encoded because it is inserted into markup.
                        divToUpdate.Add("step4-summary-txt-4-2", "<b>License ID</b><br>" & clsRegister.GetLicenseID("hs4") & "<br><b>MyHS Account Created/Used</b><br>" & HttpUtility.HtmlEncode(webuser))

                    Catch ex As Exception
                        pageCommands.Add("popwarningmessage", "Error adding web user: " & ex.Message)
                        pageCommands.Add("data", "step3")
                        Exit Sub
                    End Try
                Else
                    pageCommands.Add("popwarningmessage", "Username or Password formatted incorrectly")
                    pageCommands.Add("data", "step3")
                    Exit Sub
                End If

                'change system password for HSTouch
                Dim allowChgSysPass As Boolean = True
                ' allowChgSysPass is always True, so this block runs whenever both new system
                ' password fields are filled. If either field is empty, the system password is
                ' left unchanged and the wizard moves on to step4.
                If allowChgSysPass = True Or SyvoNia.Global_Vars.gIsHomeTroller = True Then
                    If Not Scheduler.Global_Utils.StringIsNullOrEmpty(coll("newsyspass")) And Not Scheduler.Global_Utils.StringIsNullOrEmpty(coll("confirmnewsyspass")) Then
                        If coll("newsyspass") <> coll("confirmnewsyspass") Then
                            pageCommands.Add("popwarningmessage", "System passwords do not match.")
                            pageCommands.Add("data", "step5")
                            Exit Sub
                        End If
                        Try
                            Dim LC As New Global_Utils.LinuxCommand
                            Dim lcresp As String = ""
                            Dim hs3LoginUser As String = ""
                            Dim AddDefualtHS3Login As Boolean
                            Dim passchanged As Boolean
                            ' The marker file is written after a successful change. When it
                            ' exists, the user must supply the current password. Otherwise a
                            ' built-in value is tried as the old password, and a second built-in
                            ' value is tried if the first attempt fails.
                            If File.Exists("/home/homeseer/system_password_changed") Then
                                If Scheduler.Global_Utils.StringIsNullOrEmpty(coll("oldsyspass")) Then
                                    pageCommands.Add("popwarningmessage", "You need to provide your current system password.")
                                    pageCommands.Add("data", "step5")
                                    Exit Sub
                                Else
                                    hs3LoginUser = coll("oldsyspass")
                                    AddDefualtHS3Login = False
                                End If
                            Else
                                hs3LoginUser = "hsthsths4"
                                AddDefualtHS3Login = True
                            End If
                            ' The old and new passwords are passed on a shell command line as
                            ' plain arguments, so spaces, quotes and shell special characters are
                            ' refused rather than escaped; "abc;def", for example, is rejected.
                            Dim shellChars As Char() = (" '""`$\;&|<>()*?[]{}~" & vbTab & vbCr & vbLf).ToCharArray()
                            If hs3LoginUser.IndexOfAny(shellChars) >= 0 Or coll("newsyspass").IndexOfAny(shellChars) >= 0 Then
                                pageCommands.Add("popwarningmessage", "System passwords may not contain spaces or shell special characters.")
                                pageCommands.Add("data", "step5")
                                Exit Sub
                            End If
                            ' change_password.sh is given "homeseer <old> <new>". The exit code is
                            ' not used; success is judged only by "password changed" appearing, in
                            ' any case, in stdout or stderr.
                            Dim loginRunCode As Integer = LC.Execute("./change_password.sh", String.Concat("homeseer ", hs3LoginUser, " ", coll("newsyspass")), True)
                            lcresp = LC.StandardOutput & " " & LC.StandardError & " "
                            If lcresp.ToLower.Contains("password changed") Then
                                passchanged = True
                            Else
                                If AddDefualtHS3Login Then
                                    ' This is the second built-in old password, tried only when
                                    ' the marker file was absent and the first value failed.
                                    loginRunCode = LC.Execute("./change_password.sh", String.Concat("homeseer ", "hsthsths3", " ", coll("newsyspass")), True)
                                    lcresp = LC.StandardOutput & " " & LC.StandardError & " "
                                    If lcresp.ToLower.Contains("password changed") Then passchanged = True
                                Else
                                    pageCommands.Add("popwarningmessage", "Password change failed, maybe the old password was incorrect?")
                                    pageCommands.Add("data", "step5")
                                    Exit Sub
                                End If
                            End If
                            If passchanged Then
                                ' Writing the marker makes later runs of this step require the old
                                ' password.
                                File.WriteAllText("/home/homeseer/system_password_changed", "yes")
                                divToUpdate.Add("step5-summary-txt-4-2", "System password changed")
                            Else
                                ' Unlike the other failures, no "data" command is added here, so
                                ' the wizard still moves on to step4 after the warning.
                                pageCommands.Add("popwarningmessage", "Unable to change the system password, perhaps it was already changed?")
                            End If
                        Catch ex As Exception
                            pageCommands.Add("popwarningmessage", "Error changing the system password: " & ex.Message)
                            pageCommands.Add("data", "step5")
                            Exit Sub
                        End Try
                    End If
                End If
                pageCommands.Add("data", "step4")
            Case "registeruserinfo"
                Dim firstname As String = coll("firstname")
                Dim lastname As String = coll("lastname")
                Dim email As String = coll("email")
                Dim notify As String = coll("notify")
                ' A checked checkbox posts "on"; any other value, including a missing field,
                ' becomes "no".
                If notify = "on" Then
                    notify = "yes"
                Else
                    notify = "no"
                End If
                If email <> "" Then
                    ' The outcome of RegisterUserInfo is read afterwards from
                    ' UserInfoRegistrationStatusText, trimmed and compared as text. "100" is
                    ' success, "103" means already registered, "101" means a missing license ID,
                    ' and any other text is shown as an error code.
                    Scheduler.clsRegister.RegisterUserInfo("hs4", "", firstname, lastname, "", "", "", email, "", "", "", "", "", notify, clsRegister.GetRegPassword("hs4"), clsRegister.GetLicenseID("hs4").ToString)
                    Select Case Scheduler.clsRegister.UserInfoRegistrationStatusText.Trim()
                        Case "100"
                            divToUpdate.Add("step2-summary-txt", "Registration successful")
                        Case "103"
                            divToUpdate.Add("step2-summary-txt", "Could not register user information, already registered, send an email to support@vendor.example to change your information")
                        Case "101"
                            divToUpdate.Add("step2-summary-txt", "Could not register user information, missing license ID, please restart the application and re-enter your licnese information.")
                        Case Else
                            divToUpdate.Add("step2-summary-txt", "Could not register user information, error code: " & clsRegister.UserInfoRegistrationStatusText)
                    End Select
                    ' The wizard moves on to step3 whatever status code came back.
                    pageCommands.Add("data", "step3")
                Else
                    pageCommands.Add("popwarningmessage", "An email address is required!")
                    pageCommands.Add("data", "step2")
                End If
            Case "register"
                ' send the license id and the password to the server for registration
                Try
                    Dim licenseid = coll("licenseid")
                    Dim password = coll("password")

                    Dim upfromlicenseid = coll("upfromlicenseid")
                    Dim uppassword = coll("upfrompassword")
                    Dim hs3oldlicenseid = coll("hs3oldlicenseid")
                    Dim hs3oldpassword = coll("hs3oldpassword")
                    Dim upgradeFromRaw64 As Boolean
                    Dim plugname As String = coll("plugname")
                    Dim plugid As String = coll("plugid")
                    If StringIsNullOrEmpty(plugid) = True Then
                        plugid = ""
                    End If

                    ' When plugname is posted, a plugin is registered; otherwise the main
                    ' application is registered under "hs4".
                    If Not StringIsNullOrEmpty(plugname) Then
                        If Not StringIsNullOrEmpty(licenseid) And Not StringIsNullOrEmpty(password) Then
                            Dim plinfo As Scheduler.Classes.clsPlugInfo = Nothing
                            'ask the server if we should register
                            For p As Integer = 0 To gHSPI.TifList.Count() - 1
                                plinfo = gHSPI.TifList.GetByIndex(p)
                                If plinfo.PluginName.ToLower = plugname.ToLower Then
                                    Dim usingplugid As String = plugid
                                    ' When no plugid was posted, the plugin name is used as the
                                    ' registration ID.
                                    If usingplugid = "" Then usingplugid = plugname
                                    Dim RegistrationResponse = clsRegister.DoRegisterInternet(eHSJSON_Action.RegisterPI, usingplugid, licenseid,
                                                  password, plinfo.PlugVersion, "",
                                                  "", "", "", plugid, plinfo.AccessLevel, upgradeFromRaw64, "", "", Nothing)
                                    Dim CurrentRegistration = clsRegister.GetRegistrationStatus(plinfo.PluginName, False, False, plinfo.HSOwned, plugid)

                                    ' If the status after registering is neither HSPlusMaker nor
                                    ' Purchashed, the wizard stays on step1. An upgrade-ready
                                    ' response asks for the license being upgraded; any other
                                    ' response shows the error. With either of those two statuses,
                                    ' only rrFail keeps step1, and any other response moves on to
                                    ' step2.
                                    If CurrentRegistration <> Enums.REGISTRATION_MODES.HSPlusMaker And CurrentRegistration <> Enums.REGISTRATION_MODES.Purchashed Then
                                        If RegistrationResponse = clsRegister.ProcessRegResponse.rrUpgrade_Ready Or RegistrationResponse = clsRegister.ProcessRegResponse.rrUpgrade_RawReady Then
                                            divToUpdate.Add("step1-summary-txt", "You are registering an upgrade license, please enter the license ID of the license you are trying to upgrade")
                                        Else
                                            divToUpdate.Add("step1-summary-txt", "Registration failed: " & clsRegister.LastErrorString)
                                        End If

                                        pageCommands.Add("data", "step1")
                                    Else
                                        If RegistrationResponse = clsRegister.ProcessRegResponse.rrFail Then
                                            divToUpdate.Add("step1-summary-txt", "Registration failed: " & clsRegister.LastErrorString)
                                            pageCommands.Add("data", "step1")
                                        Else
                                            'successfully registered the plugin
                                            divToUpdate.Add("trial_message", "")
                                            pageCommands.Add("data", "step2")
                                        End If
                                    End If
                                    Exit For
                                End If
                            Next
                        Else
                            ' not a valid license
                            divToUpdate.Add("errormessage", "Unable to register, check license and password")
                        End If
                    Else
                        If Not StringIsNullOrEmpty(licenseid) And Not StringIsNullOrEmpty(password) Then
                            ' this is homeseer
                            If IsNumeric(licenseid) Then
                                Dim RegistrationResponse = clsRegister.DoRegisterInternet(eHSJSON_Action.RegisterPI, "hs4", licenseid, password, "", "", "", "", "", "", 0, upgradeFromRaw64, "", "", Nothing)
                                Dim CurrentRegistration = clsRegister.GetRegistrationStatus("hs4", False, False, False, "")
                                ' Success means rrSuccessful together with a Purchashed status, or
                                ' either upgrade-ready response whatever the status is.
                                If (RegistrationResponse = clsRegister.ProcessRegResponse.rrSuccessful And CurrentRegistration = Enums.REGISTRATION_MODES.Purchashed) Or RegistrationResponse = clsRegister.ProcessRegResponse.rrUpgrade_Ready Or RegistrationResponse = clsRegister.ProcessRegResponse.rrUpgrade_RawReady Then
                                    ' When MyHomeSeer is enabled, it is stopped and started again
                                    ' with a one-second pause in between. The request thread is
                                    ' blocked during that pause.
                                    If gMyHomeSeerEnabled Then
                                        gPISC_Ref.MyHSStartStop(False, False)
                                        Thread.Sleep(1000)
                                        gPISC_Ref.MyHSStartStop(True, False)
                                    End If

                                    If upgradeFromRaw64 = True Then
                                        divToUpdate.Add("step1-summary-txt", "Registration Successful")
                                        pageCommands.Add("data", "step2")
                                    Else
                                        divToUpdate.Add("step1-summary.txt", "Registration Successful")
                                        pageCommands.Add("data", "step3")
                                    End If
                                Else
                                    ' An HSPlusMaker status moves on to step3 even though the
                                    ' success test above failed. Any other failure stays on step1
                                    ' and shows the error text.
                                    If CurrentRegistration = Enums.REGISTRATION_MODES.HSPlusMaker Then
                                        pageCommands.Add("data", "step3")
                                    Else
                                        pageCommands.Add("data", "step1")
                                        divToUpdate.Add("step1-summary-txt", "Registration failed: " & clsRegister.LastErrorString)
                                    End If
                                End If
                            Else
                                ' LastErrorString is set here so that later readers of it, such as
                                ' the Catch below, see the reason.
                                clsRegister.LastErrorString = "License ID is invalid"
                                divToUpdate.Add("step1-summary-txt", "License ID or Password are not in the correct format.")
                                pageCommands.Add("data", "step1")
                            End If
                        Else
                            divToUpdate.Add("step1-summary-txt", "License ID or Password are not in the correct format.")
                            pageCommands.Add("data", "step1")
                        End If
                    End If
                Catch ex As Exception
                    ' Any exception shows a warning that includes LastErrorString; no wizard step
                    ' is set.
                    pageCommands.Add("popwarningmessage", "Unknown registration error: " & ex.Message & " Error Message: " & clsRegister.LastErrorString)
                End Try
        End Select
    End Sub
End Class
End Namespace
