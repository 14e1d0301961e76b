Imports Scheduler
Imports Scheduler.VELBEVAN

Namespace SyvoNia
    <System.Reflection.Obfuscation(Exclude:=True, ApplyToMembers:=True)>
    Public Class Web_UI_JSON
        Inherits clsPageBuilder

        ''' <summary>
        ''' Passed as the caller name to GetMJPEGImage in the snapshot request and to RecognizeRaw
        ''' in the voicecommand request.
        ''' </summary>
        Public Const PAGE_NAME As String = "json"
        ''' <summary>
        ''' The voicecommand request clears this instance field before calling RecognizeRaw and then
        ''' returns whatever text it holds afterwards as the Response value. The value therefore
        ''' lives on the page-builder instance, not on the request.
        ''' </summary>
        Public SpeakPhrase As String = ""

        ''' <summary>
        ''' Only forwards the page name to the base page builder; this class keeps no constructor
        ''' state of its own.
        ''' </summary>
        Public Sub New(pagename As String)
            MyBase.New(pagename)
        End Sub

        ''' <summary>
        ''' Handles GET requests by reading each parameter from the query string, checking
        ''' credentials once, then dispatching on the lowercased "request" value to a reply built
        ''' here or in clsJSON. Every path returns JSON text, either a payload or a {"Response":
        ''' ...} object. Requests that fall out of the dispatch, including cases whose exceptions
        ''' are swallowed, end in the generic "bad request" reply at the bottom.
        ''' </summary>
        Public Overrides Function GetPage(ByRef state As StateObject, ByVal queryString As String) As String
            Dim req, sToken, username As String
            Dim pass As String
            Dim WaitForDeviceChange As Boolean
            Dim EnableVoiceResponse As Boolean
            Dim sEnableVoiceResponse As String
            Dim stb As New Text.StringBuilder
            ' Set before the first return, so even the early error replies carry the JSON content
            ' type.
            ContentType = "application/json"

            ' This global switch is checked before anything else, so no query parsing or
            ' authentication happens while JSON requests are disabled.
            If gAllowJSONRequests = False Then
                Return "{ ""Response"":""Error, json disabled in HomeSeer"" }"
            End If

            ' Only links containing "/json?" take the legacy path below; the match ignores case
            ' because the link is lowercased first. For example "/JSON?request=getstatus" stays
            ' here, while "/json/plugins/x" is handed whole to the V2 handler.
            If state.Link.ToLower.Contains("/json?") = True Then
                ' handle this for now in the old way.
            Else
                Return clsJSONV2.HandleV2Query(state, queryString)
            End If


            ' Before logging, the regex masks the values of pass, password and passold. For
            ' example "user=a&pass=xyz&request=getstatus" is logged as
            ' "user=a&pass=***&request=getstatus". The \b keeps keys such as "bypass" from
            ' matching.
            If (gDebug And DebugMode.JSON) = DebugMode.JSON Then WriteMon("DEBUG JSON", "Query: " & System.Text.RegularExpressions.Regex.Replace(If(queryString, ""), "(?i)\b(pass|password|passold)=[^&]*", "$1=***"), "", 0, "HomeSeer", 0, True, 0, 0)

            Dim aQuery As System.Collections.Specialized.NameValueCollection = Nothing

            ' ParseQueryString decodes URL escapes. Item returns Nothing for an absent key and a
            ' comma-joined string when a key is repeated, so "a=1&a=2" reads as "1,2".
            If queryString <> "" Then aQuery = System.Web.HttpUtility.ParseQueryString(queryString)

            ' source and token are normalized to "" so that later comparisons never see Nothing.
            Dim source As String = aQuery.Item("source")
            If StringIsNullOrEmpty(source) Then source = ""
            Dim token As String = aQuery.Item("token")
            If StringIsNullOrEmpty(token) Then token = ""

            sToken = token

            ' "ref" wins over "devref"; devref is read only when ref is absent. The result may
            ' stay Nothing and is passed as-is to the device handlers.
            Dim sIncomingDeviceValue As String = aQuery.Item("ref")
            If sIncomingDeviceValue Is Nothing Then sIncomingDeviceValue = aQuery.Item("devref")

            username = ""
            pass = ""
            ' Basic-auth header credentials take priority. The query's user and pass fill in only
            ' the values the header left empty.
            GetUserPassFromHeader(state, username, pass)

            If StringIsNullOrEmpty(username) Then
                username = aQuery.Item("user")
            End If

            If StringIsNullOrEmpty(pass) Then
                pass = aQuery.Item("pass")
            End If

            ' After this point username and pass are never Nothing, which the credential check and
            ' the handlers rely on.
            If username Is Nothing Then username = ""
            If pass Is Nothing Then pass = ""

            If aQuery.Item("waitfordevicechange") IsNot Nothing Then
                Try
                    ' Convert.ToBoolean accepts only "true" or "false", ignoring case. Text such
                    ' as "1" throws, the catch swallows it, and WaitForDeviceChange stays False.
                    WaitForDeviceChange = Convert.ToBoolean(aQuery.Item("waitfordevicechange"))
                Catch ex As Exception
                End Try
            End If

            If username = "" Then
                ' The header is read again only when neither the header nor the query produced a
                ' user name.
                GetUserPassFromHeader(state, username, pass)
            End If

            req = ""
            ' req defaults to "" so that ToLower below cannot fail on an absent request parameter.
            If StringIsNullOrEmpty(aQuery.Item("request")) = False Then req = aQuery.Item("request")

            ' Credential gate. hsversion is exempt so the version is always returned. Any other
            ' request passes when a non-empty token arrives with a nonzero client ID in the state.
            ' Otherwise it is rejected only when a user name is given and CheckUserExists fails;
            ' an empty user name is not rejected at this step.
            Select Case req.ToLower()
                Case "hsversion"
                    'there is some code at the end of the function that handles this request, because
                    'version should always be returned even if a token is incorrect.
                    'Most commands can, and therefore should, be prevented by an invalid token
                Case Else
                    'In order to execute all other commands check the device token
                    If sToken <> "" And state.MYHSClientID <> 0 Then

                    ElseIf (username <> "" AndAlso CheckUserExists(username, pass) = False) Then
                        ' Logs the refused user name with log type 3 before returning the
                        ' 403-style error reply.
                        WriteMon(CType(3, HomeSeer.PluginSdk.Logging.ELogType), "HomeSeer", "Remote user " & username & " does not have access to the system. Add the user to the Users tab in setup to grant this user access.")
                        Return "{ ""Response"":""Error, invalid credentials. CODE 403"" }"
                    End If

            End Select

            ' voiceonly is parsed like waitfordevicechange: absent or unparsable text leaves
            ' EnableVoiceResponse False. It is passed on to getstatus and getevents.
            sEnableVoiceResponse = aQuery.Item("voiceonly")
            If sEnableVoiceResponse Is Nothing Then
                EnableVoiceResponse = False
            Else
                Try
                    EnableVoiceResponse = Convert.ToBoolean(sEnableVoiceResponse)
                Catch ex As Exception

                End Try
            End If

            If aQuery IsNot Nothing Then

                Dim param As String = aQuery.Item("request")

                ' A missing or empty request gets its own error instead of the generic bad-request
                ' reply.
                If param Is Nothing OrElse param = "" Then
                    Return "{ ""Response"":""Error, request missing"" }"
                End If

                ' Dispatch on the lowercased request name. Cases that return nothing, or whose
                ' exceptions are caught without a return, drop out of the Select to the final "bad
                ' request" reply.
                Select Case param.ToLower()
                    Case "getallevents"
                        Try
                            ' Events from every group and every type are copied into a list, and
                            ' that list is serialized as a whole.
                            Dim list As New List(Of Scheduler.Classes.EventClass)(EventManager.GetEvents("All Groups", "All Types"))
                            Dim output As String = HSDB.SerializeToJsonObject(Of List(Of Scheduler.Classes.EventClass))(list, "")
                            Return output
                        Catch ex As Exception
                        End Try

                    Case "getsessionconfig"
                        Return clsJSON.getsessionconfig(state, username)

                    Case "backup"
                        ' Only operation=start is handled. Any other value, or none, gets "bad
                        ' operation".
                        Dim operation As String = aQuery.Item("operation")

                        If operation = "start" Then
                            Try
                                'here we just grab the data for the config file

                                Dim b() As Byte = Global_Utils.ReadConfigBytes(Global_Vars.gConfigFilename)

                                Dim jo As New BackupData
                                jo.operation = "start"
                                ' When the config path is a directory, ".zip" is appended to the
                                ' reported file name.
                                jo.filename = System.IO.Path.GetFileName(Global_Vars.gConfigFilename) & If(System.IO.Directory.Exists(Global_Vars.gConfigFilename), ".zip", "")
                                jo.bytes_left = 0
                                jo.data = Convert.ToBase64String(b)
                                Dim json As New System.Web.Script.Serialization.JavaScriptSerializer
                                ' The limit counts characters of JSON output. Base64 turns 3 bytes
                                ' into 4 characters, so about 37,500,000 raw bytes fill 50,000,000
                                ' characters. A larger config makes Serialize throw, which is
                                ' reported as "backup failed" with the exception message.
                                json.MaxJsonLength = 50000000
                                Dim data As String = json.Serialize(jo)

                                Return data
                            Catch ex As Exception
                                Return "{ ""Response"":""Error, backup failed: " & ex.Message & """ }"
                            End Try
                        End If
                        Return "{ ""Response"":""Error, bad operation"" }"

                    Case "checkversion"
                        Try
                            Dim s As String = ""
                            ' The status text from CheckUpdateAvailable is put directly into
                            ' Response. An exception falls through to the generic bad-request
                            ' reply.
                            Dim statusstring As String = CheckUpdateAvailable(s)
                            Return "{ ""Response"":""" & statusstring & """ }"
                        Catch ex As Exception

                        End Try

                    Case "updatehs"
                        Try
                            ' UpdateNow is called with False and "OK" is returned once the call
                            ' comes back. An exception falls through to bad request.
                            UpdateNow(False)
                            Return "{ ""Response"":""OK"" }"
                        Catch ex As Exception

                        End Try

                    Case "removecamera"
                        ' camid may be Nothing and is passed unchanged to RemoveCamera. "Camera
                        ' not found" covers both a missing camera list and a False result.
                        Dim id As String = aQuery.Item("camid")
                        If HST_Server IsNot Nothing AndAlso HST_Server.FoscamAccess IsNot Nothing AndAlso HST_Server.FoscamAccess.RemoveCamera(id) Then
                            Return "{ ""Response"":""OK"" }"
                        End If
                        Return "{ ""Response"":""Error, Camera not found"" }"

                    Case "pancamera"
                        Return clsJSON.PanCamera(aQuery)

                    Case "getcamerasnapshot"
                        ' An absent camid is treated like an empty one and rejected before any
                        ' camera list is searched.
                        Dim camid As String = aQuery.Item("camid")
                        If camid Is Nothing Then camid = ""
                        If camid = "" Then
                            Return "{ ""Response"":""Error, No camera specified"" }"
                        End If

                        Dim cd As New CameraDescripion
                        ' The ID is set before the search, so an unmatched camid still serializes
                        ' a description with this ID, an empty Name and an empty SnapShot.
                        cd.ID = camid


                        Try
                            Dim img() As Byte
                            Dim sw As New System.Diagnostics.Stopwatch

                            If HST_Server IsNot Nothing Then
                                If HST_Server.FoscamAccess IsNot Nothing Then
                                    ' The first list is searched only when it holds entries, and
                                    ' the search stops at the first CamMAC match.
                                    If HST_Server.FoscamAccess.CamList.Count > 0 Then


                                        For Each kvp As DictionaryEntry In HST_Server.FoscamAccess.CamList



                                            ' kvp.Value is an Object, and the assignment relies on
                                            ' VB's implicit narrowing conversion to the camera
                                            ' type.
                                            Dim cc As FoscamFinder.CamDesc = kvp.Value
                                            If cc.CamMAC = camid Then
                                                'get the snapshot
                                                If cc.CamHasMJPEGStream Then
                                                    img = cc.GetMJPEGImage(PAGE_NAME, 0, 0)
                                                Else
                                                    Dim o As HSTServer.MyWebDownloadFile = New HSTServer.MyWebDownloadFile
                                                    img = o.DownloadData(HST_Server.FoscamAccess.GetURL(cc))
                                                End If

                                                cd.Name = cc.CamName
                                                ' When no image came back, SnapShot keeps its ""
                                                ' default rather than failing the request.
                                                If Not img Is Nothing Then cd.SnapShot = Convert.ToBase64String(img)
                                                Exit For
                                            End If
                                        Next
                                    End If

                                    ' The manual camera list is searched only inside the
                                    ' FoscamAccess null check. The loop has no Exit For, so a
                                    ' later match, or a match after one from the first list,
                                    ' overwrites Name and SnapShot.
                                    For Each kvp As DictionaryEntry In HST_Server.ManualCameraAccess.CamList
                                        Dim cc As ManualCamera.CamDescManual = kvp.Value
                                        If cc.CamID = camid Then
                                            'get the snapshot
                                            If cc.CamHasMJPEGStream Then
                                                img = cc.GetMJPEGImage(PAGE_NAME, 0, 0)
                                            Else
                                                Dim o As HSTServer.MyWebDownloadFile = New HSTServer.MyWebDownloadFile
                                                img = o.DownloadData(HST_Server.ManualCameraAccess.GetURL(cc.CamName))
                                            End If

                                            cd.Name = cc.CamName
                                            ' SupportsPanTilt defaults to True and is cleared only
                                            ' when the camera has no pan-down start URL.
                                            If cc.CamURLPanDownStart = "" Then cd.SupportsPanTilt = False
                                            If Not img Is Nothing Then cd.SnapShot = Convert.ToBase64String(img)
                                        End If
                                    Next
                                End If

                            End If


                            ' Any exception while fetching or encoding is logged and answered with
                            ' the snapshot error reply below.
                            Dim s As String = New System.Web.Script.Serialization.JavaScriptSerializer().Serialize(cd)
                            Return s

                        Catch ex As Exception
                            WriteMon("Error", "Error getting camera snapshot from JSON request: " & ex.Message, "", 0, "HomeSeer", 0, True, 0, 0)
                        End Try

                        Return "{ ""Response"":""Error, getting camera snapshot from JSON request"" }"
                    Case "getcameras"


                        Try
                            ' The camera list is refused outright while this global flag is off.
                            If gHSTouchEnabled = False Then
                                Return "{ ""Response"":""Error, HSTouch disabled"" }"
                            End If

                            Dim sw As New System.Diagnostics.Stopwatch


                            ' The list is built without images. The client asks for a snapshot
                            ' separately through getcamerasnapshot.
                            Dim cl As New CameraList
                            sw.Start()
                            If HST_Server IsNot Nothing Then
                                If HST_Server.FoscamAccess IsNot Nothing Then
                                    If HST_Server.FoscamAccess.CamList.Count > 0 Then


                                        For Each kvp As DictionaryEntry In HST_Server.FoscamAccess.CamList

                                            Dim cc As FoscamFinder.CamDesc = kvp.Value
                                            Dim c As New CameraDescripion
                                            c.Name = cc.CamName
                                            c.ID = cc.CamMAC

                                            'check if this camera is available for MyHomeSeer
                                            Try
                                                ' Per-camera flag read from the ini file under the
                                                ' key "myhscam_" plus the MAC, defaulting to
                                                ' "False". Unparsable text is swallowed and leaves
                                                ' MyHSCam False.
                                                c.MyHSCam = Convert.ToBoolean(SyvoNia.Global_Utils.GetSettingWithFile("", "Cameras", "myhscam_" & cc.CamMAC, "False", "velbeVan.ini"))
                                            Catch ex As Exception

                                            End Try

                                            'It was decided to NOT send snapshot for each camera here, instead WebClient would make
                                            'an extra call to get the snapshot of the currently selected camera

                                            cl.Cameras.Add(c)
                                        Next
                                    End If

                                    ' Like the snapshot search, manual cameras are listed only
                                    ' when FoscamAccess exists.
                                    For Each kvp As DictionaryEntry In HST_Server.ManualCameraAccess.CamList

                                        Dim cc As ManualCamera.CamDescManual = kvp.Value
                                        Dim cd As New CameraDescripion
                                        ' For manual cameras the SnapShot field carries the camera
                                        ' URL, not Base64 image data as in getcamerasnapshot.
                                        cd.SnapShot = cc.CamURL
                                        cd.Name = cc.CamName
                                        cd.ID = cc.CamID
                                        cd.MyHSCam = cc.MyHSCam
                                        If cc.CamURLPanDownStart = "" Then cd.SupportsPanTilt = False

                                        cl.Cameras.Add(cd)
                                    Next
                                End If

                            End If

                            ' The Cameras ArrayList serializes as a JSON array of camera
                            ' descriptions, alongside the fixed Name and Version fields.
                            Dim output As String = New System.Web.Script.Serialization.JavaScriptSerializer().Serialize(cl)
                            Return output
                        Catch ex As Exception
                            WriteMon("Error", "Error generating camera list from JSON request: " & ex.Message, "", 0, "HomeSeer", 0, True, 0, 0)
                        End Try

                        Return "{ ""Response"":""Error, getting camera list"" }"

                    Case "updateplugin"
                        Dim plug As String = aQuery.Item("plugin")

                        Try
                            ' The named plugin must be queued for download before the shared
                            ' updater starts; otherwise "plugin not found" is returned.
                            If Not WebUIInterfaces.AddPluginToDownload(plug) Then
                                Return "{ ""Response"":""Error, plugin not found"" }"
                            End If
                            UpdaterUtils.UpdaterStartDownloads()

                            Dim t As Stopwatch = New Stopwatch

                            t.Start()
                            ' Polls every 100 ms while a download is in progress, blocking this
                            ' request for up to 30 seconds.
                            Do
                                System.Threading.Thread.Sleep(100)
                            Loop While UpdaterUtils.DownloadInProgress And t.ElapsedMilliseconds < 30000

                            ' The elapsed time decides the result. Reaching 30,000 ms reports a
                            ' timeout even though the download may still complete later.
                            If t.ElapsedMilliseconds >= 30000 Then Return "{ ""Response"":""Error, timeout waiting for plugin to install"" }"


                            Return "{ ""Response"":""Success, plugin install completed"" }"

                        Catch ex As Exception
                        End Try

                    Case "pluginlist"
                        Dim p As Classes.clsPlugInfo = Nothing
                        Try
                            Dim sw As New Stopwatch
                            sw.Start()
                            ' Starts the updater fetch, then polls every 100 ms for up to 40
                            ' seconds. If the fetch is still running after the wait, the reply is
                            ' "updater timeout".
                            WebUIInterfaces.StartUpdaterProcess()

                            Do
                                System.Threading.Thread.Sleep(100)
                            Loop While WebUIInterfaces.UpdaterFetchInProgress And sw.ElapsedMilliseconds < 40000

                            If WebUIInterfaces.UpdaterFetchInProgress Then Return "{ ""Response"":""Error, updater timeout"" }"

                            Dim pl As New PluginList()

                            For i As Integer = 0 To gHSPI.TifList.Count - 1
                                p = gHSPI.TifList.GetByIndex(i)
                                Dim pi As New PluginInfo()
                                pi.Name = p.PluginName
                                ' The installed version is read from the plugin file on disk,
                                ' found by its file name under gExePath, not from the PlugVersion
                                ' kept in the list.
                                pi.Version = GetVersionInfo(FixPath(gExePath & "\" & p.FileName))

                                ' CheckUpdateAvailable receives the recorded PlugVersion. A
                                ' returned line means an update exists, and element 3 of its
                                ' LineSource gives the version offered.
                                Dim pp As Scheduler.Web_UI_Util.clsUpdaterLine = WebUIInterfaces.CheckUpdateAvailable(p.FileName, p.PlugVersion)

                                If Not pp Is Nothing Then
                                    pi.VersionAvailable = pp.LineSource(3)
                                    pi.UpdateAvailable = True
                                Else

                                End If
                                pl.Plugins.Add(pi)
                            Next


                            Dim output As String = New System.Web.Script.Serialization.JavaScriptSerializer().Serialize(pl)

                            Return output

                        Catch ex As Exception
                            ' Unlike most cases, an exception here returns an error that includes
                            ' the exception message.
                            Return "{ ""Response"":""Error, getting plugin list:" & ex.Message & """ }"
                        End Try

                    Case "register"
                        Dim license As String = aQuery.Item("license")
                        Dim Password As String = aQuery.Item("password")
                        Dim OldLicense As String = aQuery.Item("licenseold")
                        Dim OldPassword As String = aQuery.Item("passold")
                        Dim res As Integer
                        Dim out As Boolean
                        ' VB string comparison treats Nothing as "", so an absent licenseold takes
                        ' the "1" branch. Any non-empty old license takes the "2" branch.
                        If OldLicense <> "" Then
                            res = clsRegister.DoRegisterInternet("hs4", license, Password, "", OldLicense, OldPassword, "", "", "2", "", 0, out, "", "", Nothing)
                        Else
                            res = clsRegister.DoRegisterInternet("hs4", license, Password, "", OldLicense, OldPassword, "", "", "1", "", 0, out, "", "", Nothing)
                        End If
                        ' Any nonzero result counts as failure, and the registration module's
                        ' LastErrorString is returned inside the message.
                        If res <> 0 Then
                            Return "{ ""Response"":""Error, Registration error " & clsRegister.LastErrorString & """ }"
                        End If
                        Return "{ ""Response"":""Registration successful"" }"
                    Case "echocontrol"
                        Dim command As String = aQuery.Item("command")
                        Dim sRef As String = aQuery.Item("ref")
                        Dim val As String = aQuery.Item("value")
                        Dim mode As String = aQuery.Item("type")
                        Dim unit As String = aQuery.Item("unit")
                        ' The echo and other device replies end with CRLF; other cases, such as
                        ' echohealthcheck and setdevicestatus, return without it.
                        Return clsJSON.JSONEchoControl(command, val, mode, unit, sRef) & vbCrLf
                    Case "echodevicediscovery"
                        Dim ver As String = aQuery.Item("version")
                        ' Discovery receives the resolved credentials, whether they came from the
                        ' header or the query.
                        Return clsJSON.JSONEchoDiscovery(ver, username, pass) & vbCrLf
                    Case "echohealthcheck"
                        Return clsJSON.JSONEchoHealthCheck()
                    Case "voicecommand"

                        SpeakPhrase = ""

                        Dim Phrase As String = aQuery.Item("phrase")
                        If Phrase Is Nothing Then Phrase = ""

                        ' A missing phrase is treated as empty and rejected before recognition
                        ' runs.
                        If Phrase = "" Then Return "{ ""Response"":""Error, bad request: no phrase"" }"

                        Try
                            ' The phrase is recognized with this page as the caller, along with
                            ' the user name, the query's deviceid and the raw source value.
                            gLegacyVR.RecognizeRaw(Phrase, PAGE_NAME, "", username, aQuery.Item("deviceid"), aQuery.Item("source"))
                        Catch ex As Exception
                            Return "{ ""Response"":""Error, bad request:" & ex.Message & """ }"
                        End Try
                        ' Returns the text SpeakPhrase holds after recognition, which is "" unless
                        ' something set it during RecognizeRaw.
                        Return "{ ""Response"":""" & SpeakPhrase & """ }"
                    Case "pluginfunction"

                        Dim res As String = ""

                        Try
                            Dim func As String = aQuery.Item("function")
                            Dim plug As String = aQuery.Item("plugin")
                            Dim inst As String
                            ' Both plugin and function are required. Without them res stays "" and
                            ' the reply is an empty Response.
                            If plug Is Nothing = False And func Is Nothing = False Then
                                inst = aQuery.Item("instance")
                                If inst Is Nothing Then inst = ""
                                Dim iParam As Integer = 1
                                Dim params() As Object = Nothing
                                ' Parameters are collected as p1, p2, ... and collection stops at
                                ' the first missing number. For example "p1=a&p2=b&p4=d" yields
                                ' {"a","b"} and p4 is ignored. With no p1, params stays Nothing.
                                Do While Not aQuery.Item("p" & iParam.ToString) Is Nothing
                                    ReDim Preserve params(iParam - 1)
                                    params(iParam - 1) = aQuery.Item("p" & iParam.ToString)
                                    iParam += 1
                                Loop
                                res = hsiface.PluginFunction(plug, inst, func, params)
                                ' A Nothing result is mapped to "" so the StartsWith checks below
                                ' cannot fail.
                                If res Is Nothing Then res = ""
                            End If
                        Catch ex As Exception
                            WriteMon("Error", "In JSON request pluginfunction: " & ex.Message, "", 0, "HomeSeer", 0, True, 0, 0)
                        End Try

                        ' Results that already look like a JSON array or object are returned raw.
                        ' Any other text is wrapped as the Response value.
                        If res.StartsWith("[") Or res.StartsWith("{") Then
                            Return res
                        Else
                            Return "{ ""Response"":""" & res & """ }"
                        End If

                    Case "getdeviceschanged"
                        ' devicechangeid is passed through as-is, so it may be Nothing when
                        ' absent.
                        Return clsJSON.JSONGetDevicesChanged(aQuery.Item("devicechangeid"), username)

                    Case "getdeviceinfo"
                        Return clsJSON.JSONGetDeviceInformation()

                    Case "getstatus"
                        Dim sEverything As String = aQuery.Item("everything")
                        Dim bEverything As Boolean
                        ' everything and compress each default to False, whether absent or
                        ' unparsable.
                        If sEverything Is Nothing Then
                            bEverything = False
                        Else
                            Try
                                bEverything = Convert.ToBoolean(sEverything)
                            Catch ex As Exception
                            End Try
                        End If
                        Dim sCompress As String = aQuery.Item("compress")
                        Dim bCompress As Boolean
                        If sCompress Is Nothing Then
                            bCompress = False
                        Else
                            Try
                                bCompress = Convert.ToBoolean(sCompress)
                            Catch ex As Exception
                            End Try
                        End If

                        Dim bDeviceOnly As Boolean = False
                        ' deviceonly is compared with "true" after lowercasing instead of using
                        ' Convert.ToBoolean, so text such as " true" with spaces leaves it False.
                        If StringIsNullOrEmpty(aQuery.Item("deviceonly")) = False AndAlso aQuery.Item("deviceonly").ToLower = "true" Then bDeviceOnly = True
                        Dim bExcludeEvents As Boolean = False

                        If StringIsNullOrEmpty(aQuery.Item("excludeevents")) = False Then
                            Try
                                bExcludeEvents = Convert.ToBoolean(aQuery.Item("excludeevents"))
                            Catch ex As Exception

                            End Try
                        End If

                        ' The device reference resolved from ref or devref is used here together
                        ' with the location filters and all flags parsed above.
                        Return clsJSON.JSONGetDeviceStatus(sIncomingDeviceValue, aQuery.Item("location1"), aQuery.Item("location2"), EnableVoiceResponse, username, pass, bEverything, bCompress,
                                                   bDeviceOnly, bExcludeEvents, source) & vbCrLf
                    Case "getcontrol2"
                        ' controluse is converted from text to the enum through its numeric value.
                        ' getcontrol2 and getcontrol differ only in the final True/False argument.
                        Return clsJSON.JSONGetControl(sIncomingDeviceValue, CType(aQuery.Item("controluse"), HomeSeerAPI.ePairControlUse), username, pass, True) & vbCrLf
                    Case "getcontrol"
                        Return clsJSON.JSONGetControl(sIncomingDeviceValue, CType(aQuery.Item("controluse"), HomeSeerAPI.ePairControlUse), username, pass, False) & vbCrLf
                    Case "setdevicestatus"
                        Dim bValuePresent As Boolean
                        Dim bStringPresent As Boolean
                        ' Presence is tracked apart from the value, so "value=" counts as present
                        ' with "" while an absent key does not. AllKeys.Contains matches key names
                        ' exactly, so only the lowercase names are detected.
                        If aQuery.AllKeys.Contains("string") Then bStringPresent = True
                        If aQuery.AllKeys.Contains("value") Then bValuePresent = True
                        Return clsJSON.JSONSetDeviceStatus(sIncomingDeviceValue, aQuery.Item("value"), aQuery.Item("string"), aQuery.Item("source"), username, pass, bValuePresent, bStringPresent)
                    Case "controldevicebycontroluse"
                        ' Convert.ToInt32 of Nothing gives 0, so an absent controluse is passed as
                        ' 0.
                        Return clsJSON.JSONDeviceControlByControlUse(sIncomingDeviceValue, Convert.ToInt32(aQuery.Item("controluse")), aQuery.Item("value"), aQuery.Item("String"))
                    Case "controldevicebyvalue"
                        Return clsJSON.JSONDeviceControlByValue(sIncomingDeviceValue, aQuery.Item("value"), aQuery.Item("source"), username, pass, WaitForDeviceChange) & vbCrLf
                    Case "controldevicebylabel"
                        Return clsJSON.JSONDeviceControlByLabel(sIncomingDeviceValue, aQuery.Item("label"), aQuery.Item("source"), username, pass, WaitForDeviceChange) & vbCrLf
                    Case "controldevicebyindex"
                        Return clsJSON.JSONDeviceControlByCCIndex(sIncomingDeviceValue, aQuery.Item("String"), aQuery.Item("value"), aQuery.Item("ccindex"), aQuery.Item("source"), username, pass, WaitForDeviceChange)
                    Case "getevents"
                        Return clsJSON.JSONGetEvents(aQuery.Item("group"), EnableVoiceResponse, aQuery.Item("source"), username) & vbCrLf
                    Case "runevent"
                        Return clsJSON.JSONRunEvent(aQuery.Item("group"), aQuery.Item("name"), aQuery.Item("id"), aQuery.Item("source"), username) & vbCrLf
                    Case "getcounter"
                        Return clsJSON.JSONGetCounter(aQuery.Item("counter")) & vbCrLf
                    Case "speak"
                        Return clsJSON.JSONSpeak(aQuery.Item("phrase"), aQuery.Item("host"), aQuery.Item("source")) & vbCrLf
                    Case "getsetting"
                        Return clsJSON.JSONGetSetting(aQuery.Item("setting")) & vbCrLf
                    Case "getlocations"
                        ' Locations are looked up for the session's user name from the state, not
                        ' for the header or query user.
                        Return clsJSON.JSONGetLocations(state.UserName) & vbCrLf
                    Case "setdeviceproperty"
                        Return clsJSON.JSONSetDeviceProperty(sIncomingDeviceValue, aQuery.Item("property"), aQuery.Item("value")) & vbCrLf
                    ' Reached even when the credential gate would have refused other requests,
                    ' because the gate skips hsversion.
                    Case "hsversion"
                        Return "{ ""Response"":""" & SyvoNia.Global_Vars.EXEVersion & """ }"
                    Case "pluginversion"
                        Dim sPlug As String = aQuery.Item("plugin")
                        Dim ver As String = ""
                        ' VB treats Nothing as "" here, so an absent plugin parameter goes
                        ' straight to "plugin not found".
                        If sPlug <> "" Then


                            Try

                                Dim infile As Classes.clsPlugInfo = Nothing
                                ' A version is taken only when a running plugin holder has the
                                ' name, ignoring case, and the plugin list also has an entry with
                                ' that name. The outer loop does not stop after a match.
                                For i As Integer = 0 To PluginUtil.IOobjs.Count - 1
                                    Dim ap As AbstractPluginHolder = PluginUtil.IOobjs.Values(i)
                                    If ap.PluginName.ToLower = sPlug.ToLower Then
                                        For ii As Integer = 0 To gHSPI.TifList.Count - 1
                                            infile = CType(gHSPI.TifList.GetByIndex(ii), Classes.clsPlugInfo)
                                            If infile.PluginName.ToLower = sPlug.ToLower Then
                                                ver = infile.PlugVersion
                                                Exit For
                                            End If
                                        Next
                                    End If
                                Next

                            Catch ex As Exception
                                Return "{ ""Response"":""error getting plugin version:" & ex.Message & """ }"
                            End Try


                            ' An empty result, because the plugin is not running or has no list
                            ' entry, is reported as "plugin not running".
                            If ver = "" Then
                                Return "{ ""Response"":""error, plugin not running"" }"
                            End If
                            Return "{ ""Response"":""" & ver & """ }"
                        End If

                        Return "{ ""Response"":""error, plugin not found"" }"

                    Case "getimage"
                        Dim path As String = aQuery.Item("path")
                        ' The path parameter is passed through unchanged and may be Nothing.
                        Return clsJSON.JSONGetImage(path)

                    Case "getcategories"
                        Return clsJSON.JSONGetCategories()
                    Case "getsysteminfo"
                End Select
            End If
            ' Fallback for unknown requests and for every case that leaves the Select without
            ' returning.
            Return "{ ""Response"":""Error, bad request"" }"
        End Function

        ''' <summary>
        ''' Scans every request header line. A line containing "AUTHORIZATION" and "BASIC" in any
        ''' case is decoded as Base64 "user:pass". A later matching line overwrites an earlier one,
        ''' and any failure leaves the values as they stood.
        ''' </summary>
        Private Sub GetUserPassFromHeader(ByRef state As StateObject, ByRef user As String, ByRef pass As String)
            ' check for authentication, if none provided, ask for it.
            Dim s As String
            Dim i As Integer
            Dim auth_string As String = ""

            Try
                ' check authorization string for user and pass
                For Each s In state.hdrs

                    If InStr(1, UCase(s), "AUTHORIZATION") Then
                        ' Need to authenticate
                        i = InStr(1, UCase(s), "BASIC")
                        If i <> 0 Then
                            ' Mid is 1-based and i is the position of "B", so i + 6 starts just
                            ' after "Basic ". Trim then removes any extra spaces.
                            auth_string = Mid(s, i + 6)
                            auth_string = auth_string.Trim
                            Dim b64b As Byte() = System.Convert.FromBase64String(auth_string)
                            ' The decoded bytes are read with Encoding.Default, so non-ASCII
                            ' characters depend on that encoding.
                            auth_string = System.Text.Encoding.Default.GetString(b64b, 0, b64b.Length)
                            ' The split is at the first colon only, so "bob:a:b" gives user "bob"
                            ' and pass "a:b". With no colon, user is assigned first, then indexing
                            ' element 1 throws and the catch leaves pass unchanged.
                            Dim auth_split() As String = Split(auth_string, ":", 2)
                            user = auth_split(0)
                            pass = auth_split(1)
                        End If
                    End If
                Next
            Catch ex As Exception

            End Try


        End Sub

        ''' <summary>
        ''' Handles POST bodies holding a JSON object. It reads the known keys into strings,
        ''' resolves credentials, and dispatches on "action". A failed parse, a missing required key
        ''' or a failed conversion ends in "invalid post data" or "invalid action".
        ''' </summary>
        Public Overrides Function postBackProc(ByRef state As StateObject, ByVal Data As String) As String
            Try
                Dim sUser As String = ""
                Dim sPass As String = ""
                Dim sDevice As String = ""
                Dim sLabel As String = ""
                Dim sAction As String = ""
                Dim sValue As String = ""
                Dim sGroup As String = ""
                Dim sName As String = ""
                Dim sEventID As String = ""
                Dim sPhrase As String = ""
                Dim sHost As String = ""
                Dim sString As String = ""
                Dim sCCIndex As String = ""
                Dim wait As Boolean = False
                Dim bValuePresent As Boolean
                Dim bStringPresent As Boolean
                Dim sSource As String = ""
                Dim sStatusImages As String = ""

                If gAllowJSONRequests = False Then
                    Return "{ ""Response"":""Error, json disabled in HomeSeer"" }"
                End If

                ' Masks "pass" and "password" string values in the logged body. For example
                ' {"pass":"x"} is logged as {"pass":"***"}.
                If (gDebug And DebugMode.JSON) = DebugMode.JSON Then WriteMon("DEBUG JSON", "Post Data: " & System.Text.RegularExpressions.Regex.Replace(If(Data, ""), "(?i)(""pass(word)?""\s*:\s*"")[^""]*", "$1***"), "", 0, "HomeSeer", 0, True, 0, 0)

                ' Bodies posted to /json/plugins bypass this parser entirely and go to the V2
                ' handler.
                If state.Link.ToLower.StartsWith("/json/plugins") Then
                    Return clsJSONV2.HandleV2Post(state, Data)
                End If

                'convert the data to json style to deserialize
                If Not Data.Trim().StartsWith("{") And Not Data.Contains("{") Then
                    Return "{ ""Response"":""Error, data is not in json format"" }"
                End If
                ' Text before the first brace is dropped, so a body such as
                ' data={"action":"speak"} is parsed as {"action":"speak"}.
                If Not Data.Trim().StartsWith("{") Then
                    Data = Data.Substring(Data.IndexOf("{"))
                End If


                Dim json As New System.Web.Script.Serialization.JavaScriptSerializer()
                ' Values come back as Objects, and assigning them to the String variables below
                ' relies on implicit conversion. A number such as 50 becomes "50", while a nested
                ' object throws and ends in "invalid post data".
                Dim vals As Dictionary(Of String, Object) = json.Deserialize(Of Dictionary(Of String, Object))(Data)

                If vals.ContainsKey("deviceref") Then sDevice = vals("deviceref")
                If vals.ContainsKey("value") Then
                    ' As in GET, presence is kept apart from content, so "value": "" still counts
                    ' as a supplied value.
                    bValuePresent = True
                    sValue = vals("value")
                End If
                If vals.ContainsKey("action") Then sAction = vals("action")
                If vals.ContainsKey("label") Then sLabel = vals("label")
                If vals.ContainsKey("group") Then sGroup = vals("group")
                If vals.ContainsKey("name") Then sName = vals("name")
                If vals.ContainsKey("phrase") Then sPhrase = vals("phrase")
                If vals.ContainsKey("host") Then sHost = vals("host")
                If vals.ContainsKey("string") Then
                    bStringPresent = True
                    sString = vals("string")
                End If
                If vals.ContainsKey("ccindex") Then sCCIndex = vals("ccindex")
                If vals.ContainsKey("id") Then sEventID = vals("id")
                If vals.ContainsKey("source") Then sSource = vals("source")
                If vals.ContainsKey("user") Then sUser = vals("user")
                If vals.ContainsKey("pass") Then sPass = vals("pass")
                If vals.ContainsKey("waitfordevicechange") Then
                    Try
                        ' Unparsable waitfordevicechange values are swallowed and leave wait
                        ' False.
                        wait = Convert.ToBoolean(vals("waitfordevicechange"))
                    Catch ex As Exception

                    End Try
                End If
                If vals.ContainsKey("statusimages") Then sStatusImages = vals("statusimages")

                If sUser = "" Then
                    ' Credentials come from the body first, then the Basic header, then the
                    ' session user name. In the session case the password is whatever the header
                    ' step left, possibly "".
                    GetUserPassFromHeader(state, sUser, sPass)
                    ' check for authentication, if none provided, ask for it.
                    If sUser = "" Then sUser = state.UserName
                End If

                ' As in GET, an empty user name is not rejected at this step, and a failed check
                ' returns no 403 code and writes no log.
                If (sUser <> "" AndAlso CheckUserExists(sUser, sPass) = False) Then
                    Return "{ ""Response"":""Error, invalid credentials"" }"
                End If

                Select Case sAction.ToLower
                    Case "configurecamera"

                        ' Camera configuration additionally needs Modify access, checked against
                        ' the session's user name rather than sUser.
                        If CheckUserAccess(eUserAccessMode.Modify, state.UserName) = False Then
                            Return "{ ""Response"":""Error, user does not have access"" }"
                        End If

                        Return clsJSON.JSONPostconfigurecamera(vals, sUser, sPass)

                    Case "getdeviceschanged"
                        ' Indexing vals directly throws when devicechangeid is missing; the outer
                        ' catch turns that into "invalid post data".
                        Return clsJSON.JSONGetDevicesChanged(vals("devicechangeid"), sUser)

                    Case "controlbyvalue"
                        ' A missing device or value exits the Select without a reply, which leads
                        ' to the "invalid post data" fallback.
                        If sDevice <> "" And sValue <> "" Then
                            Return clsJSON.JSONDeviceControlByValue(sDevice, sValue, sSource, sUser, sPass, wait)
                        End If
                        Exit Select
                    Case "controlbylabel"
                        If sDevice <> "" And sLabel <> "" Then
                            Return clsJSON.JSONDeviceControlByLabel(sDevice, sLabel, sSource, sUser, sPass, wait)
                        End If
                        Exit Select
                    Case "controlbyindex"
                        If sDevice <> "" And sCCIndex <> "" Then
                            ' Only the device and ccindex are required; string and value may be
                            ' "".
                            Return clsJSON.JSONDeviceControlByCCIndex(sDevice, sString, sValue, sCCIndex, sSource, sUser, sPass, wait)
                        End If
                        Exit Select
                    Case "runevent"
                        Return clsJSON.JSONRunEvent(sGroup, sName, sEventID, sSource, sUser)

                    Case "speak"
                        Return clsJSON.JSONSpeak(sPhrase, sHost, sSource)
                    Case "getimages"
                        Return clsJSON.JSONGetImages(sStatusImages)
                    Case "setdevicestatus"
                        Return clsJSON.JSONSetDeviceStatus(sDevice, sValue, sString, sSource, sUser, sPass, bValuePresent, bStringPresent)
                    Case Else
                        Return "{ ""Response"":""Error, invalid action"" }"
                End Select


            Catch ex As Exception
                ' Exceptions go only to the console, and the caller still receives the generic
                ' invalid-post reply below.
                System.Console.WriteLine("Error in JSON post: " & ex.Message)
            End Try

            Return "{ ""Response"":""Error, invalid post data"" }"


        End Function

        ''' <summary>
        ''' Serialized by JavaScriptSerializer, whose public fields become JSON properties. Name and
        ''' Version are fixed, and Cameras holds CameraDescripion entries.
        ''' </summary>
        Public Class CameraList
            Public Name As String = "HomeSeer Cameras"
            Public Version As String = "1.0"
            Public Cameras As New ArrayList
        End Class

        ''' <summary>
        ''' The same shape serves the list and the snapshot replies. SnapShot carries Base64 image
        ''' data in snapshots, and a URL for manual cameras in the list. SupportsPanTilt starts True
        ''' and is cleared only for manual cameras without a pan-down URL.
        ''' </summary>
        Public Class CameraDescripion
            Public Name As String = ""
            Public ID As String = ""
            Public SnapShot As String = ""
            Public SupportsPanTilt As Boolean = True
            Public MyHSCam As Boolean
        End Class

        ''' <summary>
        ''' Backup reply. data is the Base64 text of the whole config, and bytes_left is set to 0 by
        ''' the start operation.
        ''' </summary>
        Public Class BackupData
            Public operation As String = ""
            Public filename As String = ""
            Public bytes_left As Integer
            Public data As String = ""
        End Class


    End Class

End Namespace
