Imports System.Web.Script.Serialization
Imports System.Net
Imports Newtonsoft.Json
Imports HomeSeerAPI
Imports HomeSeer.PluginSdk.Logging
Imports Scheduler
Imports Scheduler.Classes

Namespace SyvoNia
''' <summary>
''' Serves the plugin's JSON requests. Each public shared function takes request values that have
''' already been parsed, reads or changes shared state (DeviceListSync, the event manager, UserList,
''' the camera list or settings) and returns JSON text. Most failures come back as a small {
''' "Response": "Error, ..." } object instead of an exception. Device listings pass each device
''' through CheckUserHasAccess, sort it by a location/name/ref key and serialize small DTO classes
''' with JavaScriptSerializer or Json.NET. Control requests pick a CAPI control, run it through
''' CAPIControlHandler, may wait for the value to change, and then answer with JSONGetDeviceStatus
''' for that ref. JSONGetDevicesChanged keeps per-caller poll times in a shared concurrent
''' dictionary, and the Alexa handlers build their reply envelopes by hand, each with a fresh
''' message GUID.
''' </summary>
<System.Reflection.Obfuscation(Exclude:=True, ApplyToMembers:=True)>
Public Class clsJSON

    'Current Request Status Data
    Private Class DeviceChangeInfo
        ''' <summary>
        ''' The caller's GUID, written again on every poll that uses that GUID.
        ''' </summary>
        Public sguid As String = "" 'The "request" GUID from the caller
        ''' <summary>
        ''' Time of the caller's previous poll. JSONGetDevicesChanged reports devices whose
        ''' HSLast_Change is later than this value and then overwrites it with Date.Now.
        ''' </summary>
        Public dtLastRequest As Date 'The date/time of the last request
    End Class
    ''' <summary>
    ''' Keyed by caller GUID and shared by every thread that serves requests. Entries are never
    ''' removed one at a time; the whole dictionary is cleared once its count passes 1000.
    ''' </summary>
    Private Shared DeviceChangeList As New Concurrent.ConcurrentDictionary(Of String, DeviceChangeInfo)

    ''' <summary>
    ''' Serialized as {"refs":[...]}, where refs holds the HSRef integers of the changed devices.
    ''' </summary>
    Private Class DevicesChanged 'returned class from controllercuelist  (no version)
        ''' <summary>
        ''' An untyped ArrayList is enough here because JavaScriptSerializer writes each boxed
        ''' integer as a plain JSON number.
        ''' </summary>
        Public refs As New ArrayList 'device refs changed since last call
    End Class

    ''' <summary>
    ''' Session settings sent by getsessionconfig. Json.NET writes each public field under its name
    ''' as spelled, so renaming a field changes the JSON key clients read.
    ''' </summary>
    Private Class CLSSession
        Public Version As String = "1.0"
        Public hsVersion As String
        Public isLocation1First As Boolean
        Public useLocation2 As Boolean
        Public location1Label As String = ""
        Public location2Label As String = ""
        Public username As String = ""
        ''' <summary>
        ''' Always filled by getsessionconfig, even for an empty or unknown user, so clients can
        ''' read it without a null check.
        ''' </summary>
        Public userPermissions As CLSPermissions
    End Class


    ''' <summary>
    ''' Permissions block of the session reply. user_permissions is the raw Rights bit mask.
    ''' user_permissions_valid tells whether a matching user was found, which lets a client tell a
    ''' real mask of 0 from an unknown user.
    ''' </summary>
    Private Class CLSPermissions
        Public user_permissions As Integer
        Public user_permissions_valid As Boolean
        ''' <summary>
        ''' True when CheckUserHasEventsAccess allows the user; this includes an empty user name.
        ''' </summary>
        Public eventAccess As Boolean
        ''' <summary>
        ''' True only for a known user whose Rights has bit 2 set.
        ''' </summary>
        Public cameraAdd As Boolean
    End Class
    ''' <summary>
    ''' Turns a direction word such as "leftstart" into a pan action and sends it to the camera with
    ''' the given id. Start and stop are separate requests, so the client must send the matching
    ''' stop to end the motion. Direction words match exactly and case-sensitively, so "LeftStart"
    ''' hits no case and ftype keeps its default value before the call is made. The method returns
    ''' an empty string, not JSON, when the server or its camera access object is Nothing.
    ''' </summary>
    Public Shared Function PanCamera(parts As System.Collections.Specialized.NameValueCollection) As String
        Try

            Dim direction As String
            Dim camid As String
            direction = parts("direction")
            camid = parts("camid")
            Dim HSTServer As VELBEVAN.HSTServer
            ' HST_Server is read once into a local, so both Nothing checks and the pan call use
            ' the same instance.
            HSTServer = HST_Server
            Dim ftype As VELBEVAN.FoscamFinder.CameraActions
            If HSTServer IsNot Nothing Then
                If HSTServer.FoscamAccess IsNot Nothing Then
                    Select Case direction
                        Case "upstart"
                            ftype = VELBEVAN.FoscamFinder.CameraActions.PAN_UP_START
                        Case "upstop"
                            ftype = VELBEVAN.FoscamFinder.CameraActions.PAN_UP_STOP
                        Case "downstart"
                            ftype = VELBEVAN.FoscamFinder.CameraActions.PAN_DOWN_START
                        Case "downstop"
                            ftype = VELBEVAN.FoscamFinder.CameraActions.PAN_DOWN_STOP
                        Case "leftstart"
                            ftype = VELBEVAN.FoscamFinder.CameraActions.PAN_LEFT_START
                        Case "leftstop"
                            ftype = VELBEVAN.FoscamFinder.CameraActions.PAN_LEFT_STOP
                        Case "rightstart"
                            ftype = VELBEVAN.FoscamFinder.CameraActions.PAN_RIGHT_START
                        Case "rightstop"
                            ftype = VELBEVAN.FoscamFinder.CameraActions.PAN_RIGHT_STOP
                    End Select
                    ' The Boolean from PanCamera alone decides between the OK reply and the error
                    ' reply; no other result from the camera is passed back.
                    If HSTServer.FoscamAccess.PanCamera(ftype, camid) = True Then
                        Return "{ ""Response"":""OK"" }"
                    Else
                        Return "{ ""Response"":""Error, No Pan Command Set"" }"
                    End If
                End If
            End If
        Catch ex As Exception
            ' Errors are logged with their message, but the caller only gets a fixed error text.
            WriteMon("Error", "Error panning camera from JSON request: " & ex.Message)
            Return "{ ""Response"":""Error, panning camera from JSON request"" }"
        End Try
        ' Reached only when the server or its camera access object is Nothing.
        Return ""
    End Function


    ''' <summary>
    ''' Lets a poller ask only for what changed. The first call with a given GUID has no stored
    ''' time, so every device the user can access is returned. Each later call with that GUID
    ''' returns the refs changed after the previous call's Date.Now. An empty GUID is never stored,
    ''' so it always gets the full list. Example: polls at 10:00 and 10:05 with GUID "a"; a device
    ''' changed at 10:03 appears only in the 10:05 reply.
    ''' </summary>
    Public Shared Function JSONGetDevicesChanged(sguid As String, quser As String) As String

        'Make sure our GUID is a string
        If sguid Is Nothing Then sguid = ""

        ' Starts as Date.MinValue, which makes every device count as changed on a first poll or a
        ' poll without a GUID.
        Dim laststamp As Date

        'cleanup upon request if max # of users exceeds 1000
        If DeviceChangeList.Count > 1000 Then
            ' Clearing drops every caller's stored time at once, so each caller's next poll
            ' returns its full device list again.
            DeviceChangeList.Clear()
        End If

        'See if this is a new request GUID, if not our time and index needs updating
        Dim lastrequestobj As DeviceChangeInfo
        ' A known GUID supplies the cutoff time recorded at its previous poll.
        If DeviceChangeList.ContainsKey(sguid) Then
            'we have seen an existing request GUID
            lastrequestobj = DeviceChangeList(sguid)
            laststamp = lastrequestobj.dtLastRequest
        Else

            'New request GUID, so add it to our dictionary
            If sguid <> "" Then
                lastrequestobj = New DeviceChangeInfo
                ' A new caller starts with the default date, and laststamp also stays at that
                ' default for this call.
                DeviceChangeList.TryAdd(sguid, lastrequestobj)
            End If
        End If

        'GUID check
        If sguid <> "" Then
            ' The time is stamped before the device scan. A device that changes during the scan
            ' can appear in this reply and, because its change time is after the stamp, again in
            ' the next one.
            lastrequestobj.dtLastRequest = Date.Now
            lastrequestobj.sguid = sguid
        End If

        'Value to return, contains changed Refs
        Dim DVC As New DevicesChanged

        Dim de As DictionaryEntry
        Dim hs As DeviceClass

        ' DeviceListSync yields DictionaryEntry items whose Value is the DeviceClass; the
        ' "K"-prefixed key is not needed here.
        For Each de In DeviceListSync

            'Retrieve our device (single dimension array of Device pointers)
            hs = de.Value

            ' Devices hidden from this user are skipped before the time test, so they never appear
            ' in refs.
            If (CheckUserHasAccess(quser, hs.HSUserAccess) = False) Then
                Continue For
            End If

            ' The comparison is strict: a device whose change time equals the stored stamp is not
            ' reported again.
            If (hs.HSLast_Change > laststamp) Then

                'Between our last recorded change as reported previously and our current change record
                'We are now assured the device is within this range and is considered "changed"
                DVC.refs.Add(hs.HSRef)

            End If

        Next

        Dim DSM As New JavaScriptSerializer
        ' Raises the serializer's size limit well above its default, so large installations do not
        ' make Serialize throw.
        DSM.MaxJsonLength = 50000000
        Return DSM.Serialize(DVC)

    End Function

    ''' <summary>
    ''' Updates one camera, found by its MAC (camera_id). It renames the camera in memory, saves
    ''' credentials and pan/tilt support to the camera ini file, and may change the camera's admin
    ''' password. It then sets the camera's time zone and device name over HTTP and finally stores
    ''' the name override. The user must pass CheckUserAccess at level 2 or level 8. camera_id,
    ''' camera_name, username and password are required; supports_controls and newpassword are
    ''' optional; the pass argument is not read.
    ''' </summary>
    Public Shared Function JSONPostconfigurecamera(ByVal dict As Dictionary(Of String, Object), user As String, pass As String) As String

        'Check for user having admin rights
        Dim level As Integer = 2
        ' Level 2 is tested first and level 8 second; passing either one is enough.
        Dim val1 As Boolean = CheckUserAccess(level, user)
        level = 8
        If val1 = True Or CheckUserAccess(level, user) = True Then
            Dim cname As String = ""
            If dict.ContainsKey("camera_id") Then
                ' Each dictionary value is an Object assigned to a String, so non-string JSON
                ' values go through VB's implicit conversion.
                cname = dict("camera_id")
            End If
            Dim camname As String = ""
            If dict.ContainsKey("camera_name") Then
                camname = dict("camera_name")
            End If
            Dim camerausername As String = ""
            If dict.ContainsKey("username") Then
                camerausername = dict("username")
            End If
            Dim cameraspassword As String = ""
            If dict.ContainsKey("password") Then
                cameraspassword = dict("password")
            End If
            Dim camerasupportscontrols As Boolean
            If dict.ContainsKey("supports_controls") Then
                ' Convert.ToBoolean accepts a JSON boolean or the text "True"/"False" in any case.
                ' Any other text throws, and because this method has no outer Try, the exception
                ' leaves the method.
                camerasupportscontrols = Convert.ToBoolean(dict("supports_controls"))
            End If
            Dim cameraadminnewpassword As String = ""
            If dict.ContainsKey("newpassword") Then
                cameraadminnewpassword = dict("newpassword")
            End If

            ' All four values must be non-empty before anything is saved or any camera is
            ' contacted.
            If cname = "" Or camname = "" Or camerausername = "" Or cameraspassword = "" Then Return "{ ""Response"":""Error, missing parameter"" }"

            Dim camfound As Boolean = False
            If HST_Server IsNot Nothing Then
                If HST_Server.FoscamAccess IsNot Nothing Then
                    ' An empty camera list skips the search and falls through to the
                    ' camera-not-found reply.
                    If HST_Server.FoscamAccess.CamList.Count > 0 Then
                        Dim dictentry As DictionaryEntry
                        Dim fdesc As VELBEVAN.FoscamFinder.CamDesc
                        Dim timezoneoffset As Integer
                        For Each dictentry In HST_Server.FoscamAccess.CamList
                            fdesc = dictentry.Value
                            ' Cameras are matched on the exact MAC text, so camera_id must be
                            ' spelled exactly as the camera description stores it.
                            If fdesc.CamMAC = cname Then
                                fdesc.CamName = camname
                                ' Each settings key ends with the MAC, so every camera gets its
                                ' own user_, pass_ and pantiltsupport_ entries in the Cameras
                                ' section.
                                SaveSettingWithFile("Cameras", "user_" & fdesc.CamMAC, camerausername, "velbeVan.ini")
                                SaveSettingWithFile("Cameras", "pass_" & fdesc.CamMAC, cameraspassword, "velbeVan.ini")
                                SaveSettingWithFile("Cameras", "pantiltsupport_" & fdesc.CamMAC, camerasupportscontrols.ToString, "velbeVan.ini")
                                ' camfound is set before any HTTP call. A later network failure
                                ' therefore still gives the ok reply, and the name override is
                                ' still saved.
                                camfound = True
                                'Set the admin password...
                                If StringIsNullOrEmpty(cameraadminnewpassword) Then
                                Else
                                    Dim client As New WebClient()
                                    client.Credentials = New System.Net.NetworkCredential(camerausername, cameraspassword)
                                    client.Headers.Add(HttpRequestHeader.UserAgent, "Mozilla/4.0 (compatible; MSIE 6.0; Windows NT 5.1)")
                                    Dim response As String = ""
                                    Try
                                        ' The request authenticates with the viewer credentials
                                        ' just saved; the reply body is read but not inspected.
                                        response = client.DownloadString("http://" & fdesc.CamIPAdd & "/hy-cgi/user.cgi?cmd=edituser&at_username=admin&at_newpassword=" & cameraadminnewpassword & "&at_newrolename=admin&at_userid=1")
                                    Catch aex As Exception
                                        WriteMon("Error", "Attempting to set password to camera: " & aex.Message)
                                        ' On failure the time and name steps for this camera are
                                        ' skipped and the loop moves on to the next camera;
                                        ' camfound is already True.
                                        Continue For
                                    End Try
                                End If
                                'If not set, set the new admin password to the same value as the viewer password...because the 780 doesn't include an admin user
                                If cameraadminnewpassword = "" Then
                                    ' From here on, cameraadminnewpassword is the password used
                                    ' for the time-zone request below.
                                    cameraadminnewpassword = cameraspassword
                                End If
                                'now set the time
                                Dim lTimezone As TimeZone = TimeZone.CurrentTimeZone
                                ' Maps the whole-hour part of the local UTC offset to the zone
                                ' number the camera's setsystime command takes. For example, an
                                ' offset of -5 hours sends 15 and +1 sends 30. An offset with
                                ' minutes keeps only its hour part, and an hour outside -12..13
                                ' leaves timezoneoffset at 0.
                                Select Case lTimezone.GetUtcOffset(Nothing).Hours
                                    Case -12
                                        timezoneoffset = 1
                                    Case -11
                                        timezoneoffset = 2
                                    Case -10
                                        timezoneoffset = 3
                                    Case -9
                                        timezoneoffset = 4
                                    Case -8
                                        timezoneoffset = 5
                                    Case -7
                                        timezoneoffset = 6
                                    Case -6
                                        timezoneoffset = 9
                                    Case -5
                                        timezoneoffset = 15
                                    Case -4
                                        timezoneoffset = 18
                                    Case -3
                                        timezoneoffset = 20
                                    Case -2
                                        timezoneoffset = 24
                                    Case -1
                                        timezoneoffset = 26
                                    Case 0
                                        timezoneoffset = 28
                                    Case 1
                                        timezoneoffset = 30
                                    Case 2
                                        timezoneoffset = 35
                                    Case 3
                                        timezoneoffset = 42
                                    Case 4
                                        timezoneoffset = 47
                                    Case 5
                                        timezoneoffset = 52
                                    Case 6
                                        timezoneoffset = 55
                                    Case 7
                                        timezoneoffset = 59
                                    Case 8
                                        timezoneoffset = 61
                                    Case 9
                                        timezoneoffset = 66
                                    Case 10
                                        timezoneoffset = 70
                                    Case 11
                                        timezoneoffset = 75
                                    Case 12
                                        timezoneoffset = 76
                                    Case 13
                                        timezoneoffset = 79
                                End Select
                                Dim client1 As New WebClient()
                                ' Authenticates with the admin password chosen above: either the
                                ' new one, or the viewer password when none was given.
                                client1.Credentials = New System.Net.NetworkCredential(camerausername, cameraadminnewpassword)
                                client1.Headers.Add(HttpRequestHeader.UserAgent, "Mozilla/4.0 (compatible; MSIE 6.0; Windows NT 5.1)")
                                Dim response1 As String = ""
                                Dim datetouse As String = Date.Now.ToString("yyyy-MM-dd;HH:mm:ss")
                                Try
                                    ' Only the time-zone parameter is sent in this request, and
                                    ' its reply is not checked.
                                    response1 = client1.DownloadString("http://" & fdesc.CamIPAdd & "/hy-cgi/device.cgi?cmd=setsystime&timezone=" & timezoneoffset.ToString)
                                Catch aex As Exception
                                    WriteMon("Error", "Attempting to set timezone to camera: " & aex.Message)
                                    ' A failure here skips the rename, and the loop moves on as in
                                    ' the password step.
                                    Continue For
                                End Try
                                'and finally the camera name
                                If StringIsNullOrEmpty(camname) Then
                                Else
                                    ' camname was already required to be non-empty, so this branch
                                    ' always runs when the code gets this far.
                                    Dim client2 As New WebClient()
                                    client2.Credentials = New System.Net.NetworkCredential(camerausername, cameraspassword)
                                    client2.Headers.Add(HttpRequestHeader.UserAgent, "Mozilla/4.0 (compatible; MSIE 6.0; Windows NT 5.1)")
                                    Dim response2 As String = ""
                                    Try
                                        ' EscapeDataString encodes spaces and symbols in the name
                                        ' so that they survive in the query string.
                                        response2 = client2.DownloadString("http://" & fdesc.CamIPAdd & "/hy-cgi/device.cgi?cmd=chgdevicename&devname=" & Uri.EscapeDataString(camname))
                                    Catch aex As Exception
                                        WriteMon("Error", "Attempting to set camera name to camera: " & aex.Message)
                                        Continue For
                                    End Try
                                End If
                                ' Stops after the first camera whose MAC matches, so a duplicate
                                ' MAC later in the list is never touched.
                                Exit For
                            End If
                        Next
                    End If
                End If
            End If
            'so, if the above has been changed to be saved in the Ini file, this next nugget can be deleted
            If camfound = True Then
                ' The override is keyed by camera_id, the same MAC used for matching. It is
                ' written whenever a match was found, even if an HTTP step failed.
                SaveSettingWithFile("Cameras", "NameOverRide_" & cname, camname, "velbeVan.ini")
                Return "{ ""Response"":""ok"" }"
            Else
                Return "{ ""Response"":""Error, camera not found"" }"
            End If
        Else
            ' Returned when the user fails both the level 2 and the level 8 check.
            Return "{ ""Response"":""Error, user does not have access"" }"
        End If
    End Function

    ''' <summary>
    ''' Builds the session settings for the web client: version, location order and labels, and the
    ''' permissions of the named user. The user is matched case-insensitively against UserList. With
    ''' no match or an empty name, user_permissions stays 0, user_permissions_valid and cameraAdd
    ''' stay False, and eventAccess follows CheckUserHasEventsAccess, which grants it to an empty
    ''' name. The state argument is not read.
    ''' </summary>
    Public Shared Function getsessionconfig(state As StateObject, user As String) As String
        Try
            Dim TopLevel As New CLSPermissions
            Dim thesettings As New CLSSession
            Dim user1 As Users = Nothing
            thesettings.username = user
            If user <> "" Then
                Dim de As DictionaryEntry
                For Each de In UserList
                    user1 = de.Value
                    If user1.username.ToLower = user.ToLower Then
                        TopLevel.user_permissions = user1.Rights
                        TopLevel.user_permissions_valid = True
                        Exit For
                    End If
                    ' Reset on every pass that does not match, so after the loop user1 is Nothing
                    ' unless a match ended the loop with Exit For.
                    user1 = Nothing
                Next
            End If
            If CheckUserHasEventsAccess(user) Then TopLevel.eventAccess = True
            TopLevel.cameraAdd = False
            If user1 IsNot Nothing Then
                ' Bit 2 of Rights is the same bit CheckUserHasEventsAccess treats as full events
                ' access; here it also allows adding cameras. Example: Rights 6 sets cameraAdd,
                ' Rights 5 does not.
                If (user1.Rights And 2) <> 0 Then TopLevel.cameraAdd = True
            End If
            thesettings.hsVersion = GetAssemblyFileVersion()
            thesettings.isLocation1First = SyvoNia.Global_Vars.bLocationFirst
            thesettings.location1Label = gLocLabel
            thesettings.location2Label = gLocLabel2
            thesettings.useLocation2 = SyvoNia.Global_Vars.bUseLocation2
            thesettings.userPermissions = TopLevel
            Dim JSettings As New JsonSerializerSettings
            JSettings.DateFormatHandling = DateFormatHandling.MicrosoftDateFormat
            ' Json.NET is used here rather than JavaScriptSerializer, so the nested CLSPermissions
            ' object is written as a plain nested JSON object under userPermissions.
            Dim serializedSessionSettings As String = JsonConvert.SerializeObject(thesettings, JSettings)
            Return serializedSessionSettings
        Catch ex As Exception
            ' Exceptions become a Response object carrying the message, so callers always receive
            ' text and never an exception.
            Return "{ ""Response"":""error, getting session info:" & ex.Message & """ }"
        End Try
    End Function

    ''' <summary>
    ''' Takes a comma-separated list of image paths relative to the html folder and returns each
    ''' readable file as base64, together with the path as requested. Empty items, paths that
    ''' resolve outside the html folder and missing files are skipped silently, so the reply can
    ''' hold fewer images than were asked for. Example: "/images/a.png,,x.png" yields at most two
    ''' entries, and the first keeps its leading slash in path.
    ''' </summary>
    Public Shared Function JSONGetImages(statusimages As String) As String
        Try
            Dim spl() As String = statusimages.Split(",")
            Dim imges As New ImageList
            For Each s As String In spl
                If s <> "" Then
                    Dim st As New StatusImage
                    ' The path is recorded before the leading slash is stripped, so the reply
                    ' echoes the caller's spelling and the client can match entries to its own
                    ' list.
                    st.path = s
                    'Lets get the image in base64
                    'First, see if the path starts with a \, if so strip it
                    If s.StartsWith("\") Or s.StartsWith("/") Then s = s.Substring(1)
                    Dim sfile As String = FixPath(gExePath & "\html\" & s)
                    ' IsInsideHtmlFolder resolves ".." segments first, so a path such as
                    ' "..\x.txt" is rejected before any file is read.
                    If IsInsideHtmlFolder(sfile) AndAlso System.IO.File.Exists(sfile) Then
                        Dim by() As Byte = System.IO.File.ReadAllBytes(sfile)
                        st.base64Image = Convert.ToBase64String(by)
                        imges.Images.Add(st)
                    Else
                    End If
                End If
            Next
            Dim dvinfos As String
            Dim DVsetingsserializer2 As New JavaScriptSerializer
            ' The same raised size limit as the other list replies, because base64 images make the
            ' reply large quickly.
            DVsetingsserializer2.MaxJsonLength = 50000000
            dvinfos = DVsetingsserializer2.Serialize(imges)
            Return dvinfos
        Catch ex As Exception
            Return "{ ""Response"":""error, getting images:" & ex.Message & """ }"
        End Try
    End Function

    ''' <summary>
    ''' Sets any public property of DeviceClass by name through reflection, then commits device
    ''' status. The value's type is guessed from its text: "true"/"false" in any case become a
    ''' Boolean, numeric text becomes an Int32, and anything else is passed unchanged. Each set is
    ''' tried first with a one-element index array and, if that fails, with no index; the error from
    ''' the first attempt is the one returned. Example: property_name "HSName" with value "Lamp"
    ''' takes the plain branch.
    ''' </summary>
    Public Shared Function JSONSetDeviceProperty(ByVal devref As String, property_name As String, property_value As Object) As String
        ' devref must be non-empty and the other two arguments non-Nothing; otherwise the
        ' invalid-parameters reply at the end is returned. A non-numeric devref makes
        ' Convert.ToInt32 throw before the Try below.
        If devref <> "" And property_name IsNot Nothing And property_value IsNot Nothing Then
            Dim hs As DeviceClass = GetDeviceByRef(Convert.ToInt32(devref))
            If hs IsNot Nothing Then
                Try

                    Dim t As Type = GetType(DeviceClass)
                    ' GetProperty with only a name is case-sensitive, so property_name must match
                    ' the declared casing exactly.
                    Dim info As Reflection.PropertyInfo = t.GetProperty(property_name)
                    If info IsNot Nothing Then
                        'Is it boolean?
                        If property_value.ToLower = "false" Or property_value.ToLower = "true" Then
                            Try
                                ' The one-element index form is tried first; the retry without an
                                ' index below covers ordinary properties.
                                info.SetValue(hs, Convert.ToBoolean(property_value), New Object() {Nothing})
                            Catch ex3 As Exception
                                Try
                                    info.SetValue(hs, Convert.ToBoolean(property_value), Nothing)
                                Catch ex1 As Exception
                                    Return "{ ""Response"":""error, setting device property:" & ex3.Message & """ }"
                                End Try
                            End Try
                        ElseIf IsNumeric(property_value) Then
                            Try
                                info.SetValue(hs, Convert.ToInt32(property_value), New Object() {Nothing})
                            Catch ex4 As Exception
                                Try
                                    info.SetValue(hs, Convert.ToInt32(property_value), Nothing)
                                Catch ex1 As Exception
                                    Return "{ ""Response"":""error, setting device property:" & ex4.Message & """ }"
                                End Try
                            End Try
                        Else
                            Try
                                info.SetValue(hs, property_value, New Object() {Nothing})
                            Catch ex2 As Exception
                                Try
                                    info.SetValue(hs, property_value, Nothing)
                                Catch ex1 As Exception
                                    Return "{ ""Response"":""error, setting device property:" & ex2.Message & """ }"
                                End Try
                            End Try
                        End If
                    Else
                        ' Returned when DeviceClass has no public property with exactly that name.
                        Return "{ ""Response"":""error, property name is not available"" }"
                    End If

                    ' The commit runs only after a successful set, because every error path
                    ' returns before reaching it.
                    CommitDeviceStatusNow()
                    Return "{ ""Response"":""ok"" }"

                Catch ex As Exception
                    Return "{ ""Response"":""error, setting device property:" & ex.Message & """ }"
                End Try
            End If
        End If
        ' Also reached when the ref names no device.
        Return "{ ""Response"":""Error, invalid parameters"" }"
    End Function

    ''' <summary>
    ''' Resolves both the html folder and the candidate to absolute paths and checks that the
    ''' candidate starts with the folder plus a trailing separator. The trailing separator stops a
    ''' sibling folder such as html2\x from passing as inside html. Case is ignored only where the
    ''' directory separator is a backslash. Any path error counts as outside.
    ''' </summary>
    Private Shared Function IsInsideHtmlFolder(ByVal sfile As String) As Boolean
        Try
            Dim sep As Char = System.IO.Path.DirectorySeparatorChar
            ' Trimming and then appending exactly one separator normalizes the base whether or not
            ' FixPath left a trailing slash.
            Dim baseDir As String = System.IO.Path.GetFullPath(FixPath(gExePath & "\html\")).TrimEnd(sep, System.IO.Path.AltDirectorySeparatorChar) & sep
            Dim fullPath As String = System.IO.Path.GetFullPath(sfile)
            ' Backslash systems compare without case, because their file names are
            ' case-insensitive; other systems compare ordinally.
            Dim comparison As StringComparison = If(sep = "\"c, StringComparison.OrdinalIgnoreCase, StringComparison.Ordinal)
            Return fullPath.StartsWith(baseDir, comparison)
        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Single-file form of JSONGetImages. It returns one file under the html folder as base64
    ''' inside an ok reply, or a file-not-found reply when the file is missing or resolves outside
    ''' the folder. A Nothing reqpath throws on StartsWith and ends in the exception reply.
    ''' </summary>
    Public Shared Function JSONGetImage(ByVal reqpath As String) As String
        Dim filename As String = ""
        Dim encodedString As String = ""
        Try
            'Lets get the image in base64
            'First, see if the path starts with a \, if so strip it
            If reqpath.StartsWith("\") Or reqpath.StartsWith("/") Then reqpath = reqpath.Substring(1)
            Dim sfile As String = FixPath(gExePath & "\html\" & reqpath)
            If IsInsideHtmlFolder(sfile) AndAlso System.IO.File.Exists(sfile) Then
                Dim by() As Byte = System.IO.File.ReadAllBytes(sfile)
                encodedString = Convert.ToBase64String(by)
                ' The base64 text contains only letters, digits, +, / and =, so it can be placed
                ' between quotes without escaping.
                Return "{ ""Response"":""ok"",""FileBase64"":""" & encodedString & """ }"
            Else
                Return "{ ""Response"":""Error, file not found"" }"
            End If
        Catch ex As Exception
            Return "{ ""Response"":""Error, Exception: " & ex.Message & """ }"
        End Try
    End Function

    ''' <summary>
    ''' Fills three sorted lists through SetLocationsList for this user and returns the values of
    ''' the first two as the location1 and location2 arrays. Any exception is swallowed and turned
    ''' into the generic error reply.
    ''' </summary>
    Public Shared Function JSONGetLocations(ByVal user As String) As String
        Dim result As String = ""
        Try
            'Retrieve the list
            Dim HSLocs1 As New SortedList
            Dim HSLocs2 As New SortedList
            Dim HSLocs3 As New SortedList

            SetLocationsList(HSLocs1, HSLocs2, HSLocs3, user, False)
            Dim spl As New locations
            Dim t As IList

            ' GetValueList returns values in key order, so both arrays come out sorted by the
            ' SortedList keys.
            t = HSLocs2.GetValueList()
            spl.location2 = t
            t = HSLocs1.GetValueList()
            spl.location1 = t

            result = New JavaScriptSerializer().Serialize(spl)
            Return result

        Catch
        End Try
        Return "{ ""Response"":""Error, getting locations"" }"
    End Function

    ''' <summary>
    ''' Returns one named setting as {"Value": ...}. The name licenseid, in any case, is answered
    ''' with the license ID from clsRegister; every other name goes through getVar. A Nothing pname
    ''' throws on ToLower and gets the bad-parameter reply.
    ''' </summary>
    Public Shared Function JSONGetSetting(ByVal pname As String) As String
        Try
            Dim returnvalue As String
            'Parm checking
            If pname.ToLower = "licenseid" Then
                Return "{ ""Value"":""" & clsRegister.GetLicenseID("hs4") & """ }"
            End If
            returnvalue = getVar(pname)
            Return "{ ""Value"":""" & returnvalue & """ }"

        Catch
            Return "{ ""Response"":""Error, Bad parameter"" }"
        End Try
    End Function

    ''' <summary>
    ''' Speaks the phrase through gSpeech on the given host; a Nothing host is passed on as an empty
    ''' string. The reply is always ok, with no result from the speech call. source is used only in
    ''' the debug log.
    ''' </summary>
    Public Shared Function JSONSpeak(phrase As String, ByVal host As String, source As String) As String
        If host Is Nothing Then
            host = ""
        End If
        If source = "" Then
            source = "Not Specified"
        End If
        ' Bit 2048 of gDebug switches on the JSON request logging used throughout this class.
        If (gDebug And 2048) = 2048 Then
            WriteMon("Info", "Speaking from JSON, source=" & source)
        End If
        gSpeech.speakdev(0, phrase, False, host, True, True)
        Return "{ ""Response"":""ok"" }"
    End Function

    ''' <summary>
    ''' Returns counters whose names match case-insensitively, or every counter when the name is
    ''' "all". A name that matches nothing gives an empty Counters list, not an error. Only a
    ''' Nothing array from EventManager gives the error reply, and Nothing entries in the array are
    ''' skipped.
    ''' </summary>
    Public Shared Function JSONGetCounter(counter_name As String) As String
        Dim toplevel As New TopLevelCounters
        If counter_name Is Nothing Then counter_name = ""

        Dim counterlist As clsCOUNTER() = EventManager.GetCounters()
        Dim thecounter As counter_data
        If counterlist IsNot Nothing Then
            ' An empty array skips the loop, and the reply is still the empty top-level object.
            If counterlist.Count > 0 Then
                For Each ctr As clsCOUNTER In counterlist
                    If ctr Is Nothing Then
                        Continue For
                    End If
                    If counter_name.ToLower = "all" Or ctr.CounterName.ToLower = counter_name.ToLower Then
                        thecounter = New counter_data
                        thecounter.name = ctr.CounterName
                        thecounter.value = ctr.Value
                        toplevel.Counters.Add(thecounter)
                    End If
                Next
            End If
            Return New JavaScriptSerializer().Serialize(toplevel)
        Else
            Return "{ ""Response"":""Error, getting counters"" }"
        End If

    End Function
    ''' <summary>
    ''' Grants events access to an empty user name, to a user whose Rights has bit 2, or to a user
    ''' whose page_access has bit 1. An unknown name or any exception gives False. Example: Rights 1
    ''' with page_access 1 passes through the second test, while Rights 1 with page_access 0 does
    ''' not.
    ''' </summary>
    Private Shared Function CheckUserHasEventsAccess(user As String) As Boolean
        Try
            Dim val1 As Boolean
            If user <> "" Then
                Dim de As DictionaryEntry
                For Each de In UserList
                    Dim u As Users = de.Value
                    ' Names are compared case-insensitively, and the first match decides even if a
                    ' later entry has the same name.
                    If u.username.ToLower = user.ToLower Then
                        If (u.Rights And 2) = 2 Then
                            val1 = True
                        Else
                            If (u.page_access And 1) <> 0 Then
                                val1 = True
                            End If
                        End If
                        Exit For
                    End If
                Next
            Else
                val1 = True
            End If
            Return val1
        Catch ex As Exception
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Builds the event list that goes inside the all-devices reply. It returns an empty list
    ''' unless CheckUserOnlyExists accepts the user. Events are filtered by group and sorted by
    ''' group then name. Each gets voice_command_enabled from the response flag, the user's events
    ''' access and, when a source is given, that source's flag. With voice_only set, only enabled
    ''' events are kept. Every exception is swallowed, so failures show up as a shorter or empty
    ''' list.
    ''' </summary>
    Private Shared Function GetEvents(group_name As String, voice_only As Boolean, ByVal source As String, ByVal user As String) As ArrayList
        Dim thearr As New ArrayList
        Dim evstr As EventClass
        Dim det As event_control
        Try
            If CheckUserOnlyExists(user) = True Then
            Else
                Return thearr
            End If

            Dim elist As List(Of EventClass)
            elist = EventManager.GetEvents(-1, "All Types")
            Dim sortedlist1 As New SortedList
            If elist IsNot Nothing Then
                For Each evstr In elist
                    ' group_name is compared with the lowercased group, so a named group must be
                    ' passed in lower case; JSONGetDeviceAll always passes "all".
                    If group_name = "all" Or evstr.EvGroup.Group.ToLower = group_name Then
                        ' Chr(2) between group and name makes groups sort first and keeps group
                        ' boundaries distinct. Two events with the same group and name make Add
                        ' throw, and the outer Catch then returns the list while it is still
                        ' empty.
                        sortedlist1.Add(evstr.EvGroup.Group & Chr(2) & evstr.Name, evstr)
                    End If
                Next
                Dim de As DictionaryEntry
                For Each de In sortedlist1
                    evstr = de.Value
                    If evstr IsNot Nothing Then
                        Try
                            det = New event_control
                            If evstr.EvGroup Is Nothing Then
                                det.Group = ""
                            Else
                                det.Group = evstr.EvGroup.Group
                            End If
                            det.Name = evstr.Name
                            det.id = evstr.evRef
                            det.voice_command = evstr.VoiceCommand
                            Dim addvc As Boolean = False
                            ' An event is voice-enabled only if its resp flag is set and the user
                            ' has events access. With no source that is enough. With a source,
                            ' "echosh" also needs the sourc flag and "google" the jScript flag,
                            ' both compared case-insensitively; any other source leaves the event
                            ' disabled.
                            If evstr.MiscCheck(evMISC.resp) = True And CheckUserHasEventsAccess(user) = True Then
                                If source <> "" Then
                                    If evstr.MiscCheck(evMISC.sourc) = True And source.ToLower = "echosh" Then
                                        addvc = True
                                    End If
                                    If evstr.MiscCheck(evMISC.jScript) = True And source.ToLower = "google" Then
                                        addvc = True
                                    End If
                                Else
                                    addvc = True
                                End If
                            End If
                            If addvc = True Then
                                det.voice_command_enabled = True
                            Else
                                det.voice_command_enabled = False
                            End If
                            Try
                                ' voice_only drops events that are not enabled; otherwise every
                                ' listed event is returned with the flag filled in.
                                If voice_only = True Then
                                    If addvc Then
                                        thearr.Add(det)
                                    End If
                                Else
                                    thearr.Add(det)
                                End If
                            Catch sortex As Exception
                            End Try
                        Catch ex As Exception

                        End Try
                    End If
                Next
            End If
        Catch ex As Exception
        End Try
        Return thearr
    End Function
    ''' <summary>
    ''' Lists the events of a group (Nothing means "all"), sorted by group then name, for a user who
    ''' passes CheckUserHasEventsAccess. A user without access gets an empty Events list, not an
    ''' error. Unlike GetEvents, voice_command_enabled here reflects only the event's resp flag,
    ''' with no source or user test, and voice_only keeps the events that have that flag. source is
    ''' not read.
    ''' </summary>
    Public Shared Function JSONGetEvents(group_name As String, voice_only As Boolean, ByVal source As String, ByVal user As String) As String
        Dim toplevel As New TopLevelEvents
        Dim evstr As EventClass
        Dim Jstr As String = ""
        If group_name Is Nothing Then group_name = "all"
        Try
            Dim det As event_control
            If CheckUserHasEventsAccess(user) = True Then
                Dim elist As List(Of EventClass)
                elist = EventManager.GetEvents(-1, "All Types")
                Dim sortedlist1 As New SortedList
                If elist IsNot Nothing Then
                    For Each evstr In elist
                        ' A named group must be passed in lower case, because only the event side
                        ' of the comparison is lowercased.
                        If group_name = "all" Or evstr.EvGroup.Group.ToLower = group_name Then
                            ' Two events with the same group and name make Add throw, which sends
                            ' the whole request to the logged error reply.
                            sortedlist1.Add(evstr.EvGroup.Group & Chr(2) & evstr.Name, evstr)
                        End If
                    Next
                    Dim de As DictionaryEntry
                    For Each de In sortedlist1
                        evstr = de.Value
                        If evstr IsNot Nothing Then
                            Try
                                det = New event_control
                                If evstr.EvGroup Is Nothing Then
                                    det.Group = ""
                                Else
                                    det.Group = evstr.EvGroup.Group
                                End If
                                det.Name = evstr.Name
                                det.id = evstr.evRef
                                det.voice_command = evstr.VoiceCommand
                                If evstr.MiscCheck(evMISC.resp) Then
                                    det.voice_command_enabled = True
                                Else
                                    det.voice_command_enabled = False
                                End If
                                Try
                                    If voice_only = True Then
                                        If evstr.MiscCheck(evMISC.resp) Then
                                            toplevel.Events.Add(det)
                                        End If
                                    Else
                                        toplevel.Events.Add(det)
                                    End If
                                Catch sortex As Exception
                                End Try
                            Catch ex As Exception

                            End Try
                        End If
                    Next
                End If
            End If
            Dim jss As New JavaScriptSerializer
            ' The same raised size limit as the device lists, since installations with many events
            ' produce long replies.
            jss.MaxJsonLength = 50000000
            Jstr = jss.Serialize(toplevel)
            Return Jstr
        Catch ex As Exception
            WriteMon("Error", "In JSON request getting events: " & ex.Message)
        End Try
        Return "{ ""Response"":""Error, getting events"" }"
    End Function

    ''' <summary>
    ''' Queues a manual trigger for one event, found either by its numeric id or, when id is empty,
    ''' by name with an optional group; names and groups are compared case-insensitively. The first
    ''' match is queued through TriggerEvalEnqueue, and the reply is ok as soon as it is queued,
    ''' before the event runs. A user who fails CheckUserHasEventsAccess is logged and refused. No
    ''' match, a non-numeric id or any exception gives the running-event error.
    ''' </summary>
    Public Shared Function JSONRunEvent(group_name As String, event_name As String, id As String, ByVal source As String, ByVal user As String) As String
        Dim toplevel As New TopLevelEvents
        Dim evstr As EventClass
        Dim Jstr As String = ""
        If CheckUserHasEventsAccess(user) = False Then
            WriteMon(ELogType.Error, "Cloud", "An attempt was made to run the event with ID " & id & " but the user " & user & " is not a user on this system. Add the user in setup.")
            Return "{ ""Response"":""Error, user does not have access"" }"
        End If
        If event_name Is Nothing Then event_name = ""
        If group_name Is Nothing Then group_name = ""

        'Get all events
        Try
            Dim elist As List(Of EventClass)
            elist = EventManager.GetEvents(-1, "All Types")

            If elist IsNot Nothing Then
                For Each evstr In elist
                    If id <> "" Then
                        'We are using the identifier
                        If evstr.evRef = Convert.ToInt32(id) Then
                            Dim clsA As New clsEventTriggerEval_MANUAL
                            clsA.evRef = evstr.evRef
                            ' TimeVal records the time of the request as the trigger time.
                            clsA.TimeVal = Now
                            If (gDebug And 2048) = 2048 Then
                                WriteMon("Info", "Running event " & evstr.Name & " from JSON, source= " & source)
                            End If
                            TriggerEvalEnqueue(clsA, False)
                            Return "{ ""Response"":""ok"" }"
                        End If
                    Else
                        'We are using Name/Group which is optional
                        If (evstr.EvGroup.Group.ToLower = group_name.ToLower Or group_name = "") AndAlso evstr.Name.ToLower = event_name.ToLower Then
                            Dim clsA As New clsEventTriggerEval_MANUAL
                            clsA.evRef = evstr.evRef
                            clsA.TimeVal = Now
                            If source = "" Then
                                source = "Not Specified"
                            End If
                            If (gDebug And 2048) = 2048 Then
                                WriteMon("Info", "Running event " & evstr.Name & " from JSON, source= " & source)
                            End If
                            TriggerEvalEnqueue(clsA, False)
                            Return "{ ""Response"":""ok"" }"
                        End If
                    End If
                Next
            End If
        Catch

        End Try
        Return "{ ""Response"":""Error, running event"" }"
    End Function

    ''' <summary>
    ''' Sets a device's value and/or its string directly, without choosing a control. With
    ''' value_given, svalue is applied through SetDevValue; with string_given, strvalue becomes the
    ''' new device string and status is committed. The reply is ok whenever no exception occurs:
    ''' also when sRef is empty, when it names no device, or when neither flag is set. A user
    ''' without access to the device gets an access error instead.
    ''' </summary>
    Public Shared Function JSONSetDeviceStatus(ByVal sRef As String, ByVal svalue As String, ByVal strvalue As String, ByVal source As String, user As String, pass As String, ByVal value_given As Boolean, ByVal string_given As Boolean) As String
        ' seems this can only work with 1 device at a time...

        Try
            'ref must be given
            If (sRef <> "") Then
                ' DeviceListSync keys are "K" followed by the ref number; for example, ref 123 is
                ' looked up as "K123".
                Dim strRef As String = "K" + sRef
                Dim hs As DeviceClass

                hs = CType(DeviceListSync(strRef), DeviceClass)

                If hs IsNot Nothing Then

                    If (CheckUserHasAccess(user, hs.HSUserAccess) = False) Then
                        Return "{ ""Response"":""Error, controlling device, user does not have access to device"" }"
                    End If

                    If value_given = True Then
                        ' ParseDouble reads invariant-culture numbers first, so "21.5" means 21.5
                        ' on every system, and Nothing becomes 0.
                        Dim newval As Double = ParseDouble(svalue)
                        SetDevValue(hs, newval, True)
                    End If

                    If string_given = True Then
                        ' Text made of two literal double quotes ("") is treated as an empty
                        ' string, which gives callers a way to clear the device string.
                        If strvalue = """""" Then
                            strvalue = ""
                        End If
                        hs.NewDevString = strvalue
                        hs.ChangedValueORString = True
                        CommitDeviceStatusNow()
                    End If

                End If
            End If
        Catch ex As Exception
            Return "{ ""Response"":""Error, setting device status:" & ex.Message & """ }"
        End Try

        Return "{ ""Response"":""ok"" }"
    End Function

    'This is used exclusively for Echo to control unnamed devices
    Public Shared Function JSONDeviceControlByControlUse(ByVal sref As String, controluse As ePairControlUse, control_value As Integer, control_string As String) As String
        ' Goes through the comma-separated refs and tries to run a control with the given control
        ' use for each device. Standalone and unset devices are tried by their own ref. Other
        ' devices are tried by their own ref first and then by each associated device until one
        ' matches. Each ref assigns found afresh, so the result reflects only the last device that
        ' was processed.
        Dim found As Boolean = False
        ' Passed by reference to ControlDeviceByControlUse and never cleared. Once any control
        ' fails, it holds an error reply, which is returned instead of ok even if later controls
        ' succeed.
        Dim error_value As String = ""
        Try
            Dim hs As DeviceClass
            Dim sarr() As String
            Dim tocontinue As Boolean = True
            sarr = sref.Split(",")

            For Each s1 As String In sarr
                hs = CType(DeviceListSync("K" & s1), DeviceClass)
                If hs Is Nothing Then
                    Continue For
                End If
                If hs.HSRelationship = HomeSeerAPI.Enums.eRelationship.Standalone Or hs.HSRelationship = HomeSeerAPI.Enums.eRelationship.Not_Set Then
                    ' s1 converted to a number is the same ref as hs.HSRef for a device found
                    ' under key "K" & s1.
                    found = ControlDeviceByControlUse(Convert.ToInt32(s1), controluse, control_value, control_string, error_value)
                Else
                    found = ControlDeviceByControlUse(hs.HSRef, controluse, control_value, control_string, error_value)
                    If found = False Then
                        If hs.HSAssociatedDevices IsNot Nothing Then
                            If hs.HSAssociatedDevices.Count > 0 Then
                                ' Associated devices are tried in order, and the first with a
                                ' matching control ends the search. An exception from one device
                                ' is ignored so the rest still get their turn.
                                For Each i As Integer In hs.HSAssociatedDevices
                                    Try
                                        found = ControlDeviceByControlUse(i, controluse, control_value, control_string, error_value)
                                        If found = True Then
                                            Exit For
                                        End If
                                    Catch ex As Exception
                                    End Try
                                Next
                            End If
                        End If
                    End If
                End If
            Next
        Catch ex As Exception
            Console.WriteLine("error in JSONDeviceControlByControlUse: " & ex.Message)
            WriteMon(ELogType.Error, "HomeSeer", "Error in JSONDeviceControlByControlUse: " & ex.Message)
        End Try
        ' A matched control whose handler reported failure returns the error JSON stored in
        ' error_value rather than ok.
        If found = True Then
            If error_value <> "" Then
                Return error_value
            Else
                Return "{ ""Response"":""ok"" }"
            End If
        Else
            Return "{ ""Response"":""Error, control not found"" }"
        End If
    End Function
    ''' <summary>
    ''' Finds the first control on the device whose ControlUse equals controluse (Not_Specified
    ''' never matches) and runs it. Dim, fan dim and volume treat control_value as a percent mapped
    ''' onto the control's range. Heat and cool set points treat it as whole degrees Celsius,
    ''' converted when the system shows Fahrenheit. Colour control uses control_string, and any
    ''' other use runs the control unchanged. Returns True as soon as a control matched, whether or
    ''' not it succeeded; a failure sets error_string.
    ''' </summary>
    Private Shared Function ControlDeviceByControlUse(ref As Integer, controluse As ePairControlUse, control_value As Integer, control_string As String, ByRef error_string As String) As Boolean
        Dim found As Boolean
        Try
            Dim hs As DeviceClass = CType(DeviceListSync("K" & ref.ToString), DeviceClass)
            Dim CC As List(Of HomeSeerAPI.CAPI.CAPIControl) = CAPIGetAllControls(hs, True)
            For Each dcAPI In CC
                If (dcAPI.ControlUse = controluse) And (controluse <> ePairControlUse.Not_Specified) Then
                    found = True
                    Dim newval As Double = CDbl(hs.HSdevValue)
                    Select Case controluse
                        Case ePairControlUse._Dim, ePairControlUse._DimFan, ePairControlUse._Volume
                            If dcAPI.Range.RangeStart >= 0 Then
                                Try
                                    ' Percent to range: with range 0..99 and 50 percent, 0.5 * 99
                                    ' + 0 = 49.5; with range 1..100 and 25 percent, 0.25 * 99 + 1
                                    ' = 25.75. A range starting below zero keeps the control's
                                    ' existing value.
                                    dcAPI.ControlValue = (control_value / 100) * (dcAPI.Range.RangeEnd - dcAPI.Range.RangeStart) + dcAPI.Range.RangeStart
                                Catch ex As Exception
                                End Try
                            End If
                        Case ePairControlUse._HeatSetPoint, ePairControlUse._CoolSetPoint
                            If gGlobalTempScaleF = True Then
                                ' The whole Celsius value is converted and then rounded to a whole
                                ' Fahrenheit degree before it is sent.
                                dcAPI.ControlValue = Math.Round(Convert_C_to_F(CDbl(control_value), ""))
                            Else
                                dcAPI.ControlValue = CDbl(control_value)
                            End If
                        Case ePairControlUse._ColorControl
                            dcAPI.ControlString = control_string
                    End Select
                    ' error_string is only set here and never cleared, so callers must pass it in
                    ' empty.
                    If CAPIControlHandler(dcAPI) <> HomeSeerAPI.CAPI.CAPIControlResponse.All_Success Then
                        error_string = "{ ""Response"":""Error, controlling device"" }"
                    Else
                    End If
                    ' Only the first matching control is run, even if the device has several with
                    ' the same use.
                    Exit For
                End If
            Next
        Catch ex As Exception
            WriteMon(ELogType.Error, "HomeSeer", "Error in ControlDeviceByControlUse: " & ex.Message)
        End Try
        Return found
    End Function
    ''' <summary>
    ''' Controls a device with the control whose value matches the requested number (found by
    ''' GetDeviceCAPIControlMatch), then returns JSONGetDeviceStatus for that ref. With
    ''' waitfordevicechange, it checks HSdevValue in a tight loop for up to 5000 ms until it equals
    ''' the requested value. Without it, it sleeps in 10 ms steps until ExecQ is empty. Either way
    ''' the reply is the current status, even if the wait ran out. An empty sRef returns the plain
    ''' text "error" rather than JSON.
    ''' </summary>
    Public Shared Function JSONDeviceControlByValue(ByVal sRef As String, ByVal value As String, ByVal source As String, user As String, pass As String, waitfordevicechange As Boolean) As String
        Dim result As String = "error"
        Dim hs As DeviceClass
        Try
            If (sRef <> "") Then
                Dim newval As Double = ParseDouble(value)
                hs = CType(DeviceListSync("K" & sRef), DeviceClass)
                If hs IsNot Nothing Then
                    If (CheckUserHasAccess(user, hs.HSUserAccess) = False) Then
                        Return "{ ""Response"":""Error, controlling device, user does not have access to device"" }"
                    End If
                    Dim dcAPI As HomeSeerAPI.CAPI.CAPIControl
                    dcAPI = GetDeviceCAPIControlMatch(hs, newval)
                    If dcAPI IsNot Nothing Then
                        ' ControlValue is overwritten with the requested number, so the control is
                        ' sent with exactly the value the caller asked for.
                        dcAPI.ControlValue = newval
                        If source = "" Then
                            source = "Not Specified"
                        End If
                        If (gDebug And 2048) = 2048 Then
                            WriteMon("Info", "Controling device " & hs.HSName & " from JSON, source=" & source)
                        End If
                        ' Any response other than All_Success counts as failure, and no status is
                        ' returned in that case.
                        If CAPIControlHandler(dcAPI) <> HomeSeerAPI.CAPI.CAPIControlResponse.All_Success Then
                            result = "{ ""Response"":""Error, controlling device"" }"
                        Else
                            'Now we should probably place some code in here to wait for the change event to happen
                            If waitfordevicechange Then
                                Dim thestopwatch As New Stopwatch
                                thestopwatch.Start()
                                Do
                                    If hs.HSdevValue = newval Then
                                        Exit Do
                                    End If
                                Loop While thestopwatch.ElapsedMilliseconds < 5000
                            Else
                                ' Waits for ExecQ to drain, with no time limit, so the status read
                                ' afterwards includes the queued work.
                                Do
                                    Threading.Thread.Sleep(10)
                                Loop While ExecQ.Count > 0
                            End If
                            'Alright, our device should have been changed.
                            Return JSONGetDeviceStatus(sRef, "", "", False, user, pass, False, False, False, False, "")
                        End If
                    Else
                        WriteMon("Warning", "JSON controldevicebyvalue ref " & sRef & " value " & newval.ToString & " not found")
                        result = "{ ""Response"":""Error, controlling device, value not found"" }"
                    End If
                Else
                    WriteMon("Warning", "JSON controldevicebyvalue ref " & sRef & " not found")
                    result = "{ ""Response"":""Error, controlling device, not found"" }"
                End If
            End If
        Catch ex As Exception
            WriteMon("Warning", "JSON controldevicebyvalue caused an error: " & ex.Message)
            Return "{ ""Response"":""Error, controlling device"" }"
        End Try
        Return result
    End Function
    ''' <summary>
    ''' Same flow as JSONDeviceControlByValue, but the control is chosen by its label through
    ''' GetDeviceCAPIControlMatch, and its own ControlValue is sent unchanged. When asked to wait,
    ''' it compares HSdevValue with that control's value for up to 5000 ms. Without waiting, the
    ''' status is returned at once, with no queue wait. An empty sRef gets the generic by-label
    ''' error reply.
    ''' </summary>
    Public Shared Function JSONDeviceControlByLabel(ByVal sRef As String, ByVal sLabel As String, ByVal source As String, user As String, pass As String, waitfordevicechange As Boolean) As String
        Dim result As String = "{ ""Response"":""Error, controlling device by label"" }"
        Try
            If (sRef <> "") Then
                Dim hs As DeviceClass
                hs = CType(DeviceListSync("K" & sRef), DeviceClass)
                If hs IsNot Nothing Then
                    If (CheckUserHasAccess(user, hs.HSUserAccess) = False) Then
                        Return "{ ""Response"":""Error, controlling device by label, user does not have access to device"" }"
                    End If
                    Dim dcAPI As HomeSeerAPI.CAPI.CAPIControl
                    dcAPI = GetDeviceCAPIControlMatch(hs, sLabel, "", "", "")
                    If dcAPI IsNot Nothing Then
                        If source = "" Then
                            source = "Not Specified"
                        End If
                        If (gDebug And 2048) = 2048 Then
                            WriteMon("Info", "Controling device " & hs.HSName & " from JSON, source=" & source)
                        End If
                        If CAPIControlHandler(dcAPI) <> HomeSeerAPI.CAPI.CAPIControlResponse.All_Success Then
                            result = "{ ""Response"":""Error, controlling device"" }"
                        Else
                            'Now we should probably place some code in here to wait for the change event to happen
                            If waitfordevicechange Then
                                Dim thestopwatch As New Stopwatch
                                thestopwatch.Start()
                                Do
                                    ' The target is the label's own control value, because the
                                    ' caller supplied a label and no number.
                                    If hs.HSdevValue = dcAPI.ControlValue Then
                                        Exit Do
                                    End If
                                Loop While thestopwatch.ElapsedMilliseconds < 5000
                            End If
                            'Alright, our device should have been changed.
                            Return JSONGetDeviceStatus(sRef, "", "", False, user, pass, False, False, False, False, "")
                        End If
                    Else
                        WriteMon("Warning", "JSON controldevicebyvalue ref " & sRef & " value/label " & sLabel & " not found")
                        result = "{ ""Response"":""Error, controlling device, value/label not found"" }"
                    End If
                Else
                    WriteMon("Warning", "JSON controldevicebylabel ref " & sRef & " not found")
                    result = "{ ""Response"":""Error, controlling device, not found"" }"
                End If
            End If
        Catch ex As Exception
            result = "{ ""Response"":""Error, controlling device"" }"
        End Try
        Return result
    End Function

    ''' <summary>
    ''' Runs the control at a zero-based position in the device's CAPI control list, replacing its
    ''' value with sValue and its string with sString. waitfordevicechange arrives as text and is
    ''' compared with True, so VB converts the text to Boolean: "True" waits and "False" does not.
    ''' </summary>
    Public Shared Function JSONDeviceControlByCCIndex(sRef As String, sString As String, sValue As String, sCCIndex As String, source As String, user As String, pass As String, waitfordevicechange As String) As String
        ' sCCIndex is converted before the Try. Non-numeric text throws out of this method instead
        ' of returning JSON, while Nothing converts to 0.
        Dim iIndex As Integer = Convert.ToInt32(sCCIndex)
        Dim result As String = "{ ""Response"":""Error, controlling device by index"" }"
        Try
            If (sRef <> "") Then
                Dim hs As DeviceClass
                hs = CType(DeviceListSync("K" & sRef), DeviceClass)
                If hs IsNot Nothing Then
                    If (CheckUserHasAccess(user, hs.HSUserAccess) = False) Then
                        Return "{ ""Response"":""Error, controlling device by index, user does not have access to device"" }"
                    End If
                    Dim ccs As List(Of HomeSeerAPI.CAPI.CAPIControl) = CAPIGetAllControls(hs, False)
                    Dim dcAPI As HomeSeerAPI.CAPI.CAPIControl = Nothing
                    If ccs IsNot Nothing Then
                        ' An index past the end of the list throws ArgumentOutOfRangeException,
                        ' which the Catch reports with its message.
                        dcAPI = ccs.Item(iIndex)
                        If dcAPI IsNot Nothing Then
                            'Save the current control value so we can use it a little later
                            Dim initialval As Double = hs.HSdevValue
                            dcAPI.ControlValue = ParseDouble(sValue)
                            dcAPI.ControlString = sString
                            Console.WriteLine("CONTROL STRING FROM JSON: " & sString)
                            If source = "" Then
                                source = "Not Specified"
                            End If
                            If (gDebug And 2048) = 2048 Then
                                WriteMon("Info", "Controling device " & hs.HSName & " from JSON, source=" & source)
                            End If
                            If CAPIControlHandler(dcAPI) <> HomeSeerAPI.CAPI.CAPIControlResponse.All_Success Then
                                Return "{ ""Response"":""Error, controlling device: CAPIControl Failed"" }"
                            Else
                                'Now we should probably place some code in here to wait for the change event to happen
                                If waitfordevicechange = True Then
                                    Dim thestopwatch As New Stopwatch
                                    thestopwatch.Reset()
                                    thestopwatch.Start()
                                    Do
                                        ' The wait also ends as soon as the value moves away from
                                        ' its starting value. A device that settles on a nearby
                                        ' value instead of the exact requested one therefore does
                                        ' not hold the request for the full five seconds.
                                        If hs.HSdevValue = dcAPI.ControlValue Or hs.HSdevValue <> initialval Then
                                            Exit Do
                                        End If
                                    Loop While thestopwatch.ElapsedMilliseconds < 5000
                                End If
                                'Alright, our device should have been changed.
                                Return JSONGetDeviceStatus(sRef, "", "", False, user, pass, False, False, False, False, "")
                            End If
                        Else
                            WriteMon("Warning", "JSON controldevicebyvalue ref " & sRef & " value/index " & iIndex.ToString & " not found")
                            result = "{ ""Response"":""Error, controlling device, value/index not found"" }"
                        End If
                    End If
                End If
            End If
        Catch ex As Exception
            Return "{ ""Response"":""Error, controlling device: " & ex.Message & """ }"
        End Try
        ' Returned with the generic by-index error when sRef is empty, the device is missing, or
        ' the control list is Nothing.
        Return result
    End Function

    ''' <summary>
    ''' Returns the controls for one or more comma-separated refs, or for every accessible device
    ''' when sRef is "all" or Nothing. For listed refs, devices without control pairs are left out,
    ''' all controls of the rest are sent, and controluse is ignored. For "all", devices are sorted
    ''' by their location/name key, parent roots without controls are dropped, and controls are
    ''' filtered to controluse unless it is Not_Specified. Devices the user cannot access are
    ''' skipped on both paths.
    ''' </summary>
    Public Shared Function JSONGetControl(sRef As String, controluse As ePairControlUse, ByVal user As String, ByVal pass As String, ByVal return_array_always As Boolean) As String
        Dim toplevel As New TopLevel
        Dim hs As DeviceClass
        Dim det As device_control

        Dim det1 As DictionaryEntry
        Dim val As Boolean
        Dim result As String = ""
        toplevel.TempFormatF = gGlobalTempScaleF
        If sRef Is Nothing Then sRef = "all"

        'Add in the device data based on the following information
        Try
            Dim CC As List(Of HomeSeerAPI.CAPI.CAPIControl)
            If sRef <> "all" Then
                Dim sarr As String()
                sarr = sRef.Split(",")
                For Each s In sarr
                    hs = CType(DeviceListSync("K" & s), DeviceClass)
                    If hs Is Nothing Then
                        Continue For
                    End If
                    If Not CheckUserHasAccess(user, hs.HSUserAccess) Then Continue For
                    If hs IsNot Nothing Then
                        If hs.VSPairs.CountControl > 0 Then
                            det = New device_control
                            det.ref = hs.HSRef
                            det.name = hs.HSName
                            det.location = hs.HSLocation
                            det.location2 = hs.HSLocation2
                            det.voice_command = hs.HSVoiceCommand
                            'Lets pop information into the pairs array
                            CC = CAPIGetAllControls(hs, True)
                            For Each dcAPI In CC
                                det.ControlPairs.Add(dcAPI)
                            Next
                            toplevel.Devices.Add(det)
                        End If
                    End If
                Next
                ' A single match is sent as a bare device object unless return_array_always is
                ' set. Zero or several matches are wrapped in the top-level object that carries
                ' TempFormatF.
                If toplevel.Devices.Count = 1 And return_array_always = False Then
                    result = New JavaScriptSerializer().Serialize(toplevel.Devices.Item(0))
                Else
                    result = New JavaScriptSerializer().Serialize(toplevel)
                End If
            Else
                Dim sList As New SortedList
                Dim l As String = ""

                Dim de As DictionaryEntry
                'Sort the list
                For Each de In DeviceListSync
                    hs = de.Value
                    If Not (hs Is Nothing) Then
                        If Not CheckUserHasAccess(user, hs.HSUserAccess) Then Continue For
                        If SyvoNia.Global_Vars.bLocationFirst Then
                            ' The key is the locations in display order, then the name, then the
                            ' ref appended without a space. Example: name "Lamp1" with ref 2 and
                            ' name "Lamp" with ref 12 in the same locations both give "...
                            ' Lamp12".
                            l = hs.HSLocation & " " & hs.HSLocation2 & " " & hs.HSName & hs.HSRef.ToString
                        Else
                            l = hs.HSLocation2 & " " & hs.HSLocation & " " & hs.HSName & hs.HSRef.ToString
                        End If
                        Try
                            ' A colliding key throws here, and the later device is silently left
                            ' out of the reply.
                            sList.Add(l, hs)
                        Catch ex As Exception
                            ' duplicate key error?
                        End Try
                    End If
                Next
                For Each det1 In sList
                    val = True
                    hs = det1.Value

                    If Not (hs Is Nothing) Then
                        'For select controls, make sure there is a child
                        If hs.HSRelationship = HomeSeerAPI.Enums.eRelationship.Parent_Root Then
                            Dim count As List(Of HomeSeerAPI.CAPI.CAPIControl)
                            count = CAPIGetAllControls(hs.HSRef, False)
                            ' A parent root with an empty control list is left out entirely.
                            If count.Count = 0 Then val = False
                        End If
                        If val Then
                            det = New device_control
                            det.ref = hs.HSRef
                            det.name = hs.HSName
                            det.location = hs.HSLocation
                            det.location2 = hs.HSLocation2
                            det.voice_command = hs.HSVoiceCommand
                            CC = CAPIGetAllControls(hs, True)
                            'Lets pop information into the pairs array
                            For Each dcAPI In CC
                                val = False
                                ' With a specific controluse, a device none of whose controls
                                ' match still appears, with an empty ControlPairs list.
                                If controluse <> ePairControlUse.Not_Specified AndAlso controluse = dcAPI.ControlUse Then
                                    val = True
                                ElseIf controluse = ePairControlUse.Not_Specified Then
                                    val = True
                                End If
                                If val Then
                                    det.ControlPairs.Add(dcAPI)
                                End If
                            Next
                            toplevel.Devices.Add(det)
                        End If
                    End If
                Next
                Dim dvsettingsserializer2 As New JavaScriptSerializer
                dvsettingsserializer2.MaxJsonLength = 50000000
                ' Only the "all" path raises the size limit; the listed-refs path above uses new
                ' serializers with the default limit.
                result = dvsettingsserializer2.Serialize(toplevel)
            End If
        Catch ex As Exception
            WriteMon("Error", "Problem serializing data for JSON request (get control): " & ex.Message)
            Return "{ ""Response"":""Error, getting device control"" }"
        End Try

        Return result

    End Function

    ''' <summary>
    ''' Returns the device count and the times of the last device addition and removal, taken from
    ''' global state. No user filter applies, so Count covers every device.
    ''' </summary>
    Public Shared Function JSONGetDeviceInformation() As String
        Dim result As String = ""
        Try
            Dim di As New DeviceInformation
            di.Count = DeviceListSync.Count
            di.TimeLastDeviceAdded = SyvoNia.Global_Vars.gTimeLastDeviceAdded
            di.TimeLastDeviceRemoved = SyvoNia.Global_Vars.gTimeLastDeviceRemoved
            Dim serializer As New JavaScriptSerializer
            serializer.MaxJsonLength = 50000000
            result = serializer.Serialize(di)
        Catch ex As Exception
            WriteMon("Error", "Problem getting device change information: " & ex.Message)
            Return "{ ""Response"":""Error, getting device change information"" }"
        End Try
        Return result
    End Function

    'This module will create a Device_datav2 object
    Private Shared Function BuildDeviceV2(ByRef dv As DeviceClass) As device_datav2
        ' Copies one device into a device_datav2, including its control pairs and status-only
        ' pairs. Any exception, such as Trim on a Nothing name, location or voice command, makes
        ' the method return Nothing instead.
        Dim det As device_datav2 = Nothing
        Try
            det = New device_datav2
            det.ref = dv.HSRef
            det.name = dv.HSName.Trim
            det.location = dv.HSLocation.Trim
            det.location2 = dv.HSLocation2.Trim
            det.value = dv.HSdevValue
            det.device_type_string = dv.HSDevice_Type_String
            det.last_change = dv.HSLast_Change
            det.relationship = dv.HSRelationship
            det.associated_devices = dv.HSAssociatedDevices
            det.hide_from_view = dv.dvMISC_Check(HomeSeerAPI.Enums.dvMISC.HIDDEN)
            det.device_type = dv.HSDeviceType
            det.UserNote = dv.HSUserNote
            det.UserAccess = dv.HSUserAccess
            ' Status text and image come from CAPIGetStatus by ref, not from the device object
            ' itself.
            Dim st As HomeSeerAPI.CAPI.CAPIStatus = CAPIGetStatus(dv.HSRef)
            det.status = st.Status
            det.status_image = st.ImageFile
            det.voice_command = dv.HSVoiceCommand.Trim

            det.misc = dv.Misc
            'Check for a null status (misc=64)
            If DeviceHasStatus(dv) = False Then
                ' ORing 64 into misc marks a device without status pairs, as the flat builder in
                ' JSONGetDeviceStatus also does. Example: misc 16 becomes 80.
                det.misc = det.misc Or 64
            End If
            det.interface_name = dv.HSInterface

            'Lets pop information into the control pairs array
            Dim CC As List(Of HomeSeerAPI.CAPI.CAPIControl)
            CC = CAPIGetAllControls(dv, True)
            ' The controls come through CAPIGetAllControls, while the status-only pairs below are
            ' read straight from the device's own pair set.
            For Each dcAPI In CC
                det.ControlPairs.Add(dcAPI)
            Next

            'Lets pop information into the status pairs array
            Dim vp() As HomeSeerAPI.VSVGPairs.VSPair = dv.VSPairs.GetStatusOnlyPairs
            For Each vp1 As HomeSeerAPI.VSVGPairs.VSPair In vp
                det.StatusPairs.Add(vp1)
            Next

        Catch ex As Exception
            Return Nothing
        End Try
        Return det
    End Function

    'This is a wholesale change in the JSONGetDeviceStatus
    Private Shared Function JSONGetDeviceAll(sref As String,
                                             voice_only As Boolean,
                                             ByVal user As String,
                                             ByVal pass As String,
                                             exclude_events As Boolean,
                                             ByVal source As String) As String

        ' Builds the nested v2 device tree used when JSONGetDeviceStatus is called with
        ' everything. Requested child refs are first swapped for their parent. Each accessible
        ' device is then kept or dropped by relationship: children never appear at the top level,
        ' and all others appear unless voice_only is set. With voice_only, a device needs a voice
        ' flag matching source; a parent may instead rely on a flagged child. Parents carry their
        ' accessible children, and events from GetEvents are added unless exclude_events is set.
        Dim toplevel As New TopLevelV2
        Dim hs As DeviceClass
        Dim det As device_datav2
        Dim det1 As DictionaryEntry
        Dim val As Boolean

        Dim result As String = ""
        toplevel.TempFormatF = gGlobalTempScaleF

        Try
            'Parse our devices if specified
            If sref Is Nothing Then sref = "all"
            Dim sArr() As String = sref.Split(",")

            'Initialize our information here
            toplevel.LocationFirst = SyvoNia.Global_Vars.bLocationFirst

            'Parse our devices to verify that on high-level devices (thermostats, etc.) that
            'the "ref" has been converted to the device that is "parent"
            For X As Integer = 0 To UBound(sArr)
                ' A child ref is swapped for its first associated device; for example, asking for
                ' a set point child returns the whole parent entry. "all" and any other
                ' non-numeric entry throw in Convert.ToInt32 and stay unchanged because of the
                ' empty Catch.
                Try
                    Dim hs1 As DeviceClass = GetDeviceByRef(Convert.ToInt32(sArr(X)))
                    If hs1 IsNot Nothing Then
                        If hs1.HSRelationship = HomeSeerAPI.Enums.eRelationship.Child Then
                            Dim hs2 As DeviceClass = GetDeviceByRef(hs1.HSAssociatedDevices(0))
                            If hs2 IsNot Nothing Then
                                sArr(X) = hs2.HSRef.ToString
                            End If
                        End If
                    End If
                Catch ex1 As Exception
                End Try
            Next

            'Parse our devices
            For Each de As DictionaryEntry In DeviceListSync

                det = Nothing

                'Assign our device class ponter
                hs = CType(de.Value, DeviceClass)
                If hs Is Nothing Then
                    Continue For
                End If

                'Default set to diplay
                val = True

                'if we aren't retrieving all devices, check the ref there
                If sArr(0) <> "all" Then
                    ' Besides being requested, the device must pass the user's access check. A
                    ' requested child has already been swapped for its parent, so it can only
                    ' appear among that parent's children.
                    If sArr.Contains(hs.HSRef.ToString) AndAlso CheckUserHasAccess(user, hs.HSUserAccess) = True Then
                        'Good, this is a device we want
                        val = True
                    Else
                        'This is not a device in our ref list
                        val = False
                    End If
                Else
                    val = CheckUserHasAccess(user, hs.HSUserAccess)
                End If

                If val = True Then

                    'Defining what we are setting
                    Select Case hs.HSRelationship

                        Case HomeSeerAPI.Enums.eRelationship.Parent_Root
                            If voice_only Then
                                ' The 4194304 flag is the one paired with source "google", and
                                ' 8388608 the one paired with "echosh". With no source, either
                                ' flag keeps the device; with a source, only that source's flag
                                ' does, and any other source drops the device.
                                If (hs.dvMISC_Check(CType(4194304, HomeSeerAPI.Enums.dvMISC)) = True Or hs.dvMISC_Check(CType(8388608, HomeSeerAPI.Enums.dvMISC)) = True) Then
                                    val = True
                                    If source <> "" Then
                                        val = False
                                        If (source.ToLower = "google" And hs.dvMISC_Check(CType(4194304, HomeSeerAPI.Enums.dvMISC)) = True) Then val = True
                                        If (source.ToLower = "echosh" And hs.dvMISC_Check(CType(8388608, HomeSeerAPI.Enums.dvMISC)) = True) Then val = True
                                    End If
                                Else
                                    'Perhaps we could set it to false from here, but we need to check children...
                                    'Ok, enabled children should be included in the events list
                                    'Check for children being enabled
                                    val = False
                                    ' A parent without its own flags is decided by its first child
                                    ' that has either flag, and that child alone is tested against
                                    ' the source. The loop stops at that child even when it fails
                                    ' the source test.
                                    For Each ch As Integer In hs.HSAssociatedDevices
                                        ' Refs of zero or below are skipped without a lookup.
                                        If ch > 0 Then
                                            Dim devch As DeviceClass = GetDeviceByRef(ch)
                                            If devch IsNot Nothing Then
                                                If (devch.dvMISC_Check(CType(4194304, HomeSeerAPI.Enums.dvMISC)) = True Or devch.dvMISC_Check(CType(8388608, HomeSeerAPI.Enums.dvMISC)) = True) Then
                                                    val = True
                                                    If source <> "" Then
                                                        val = False
                                                        If (source.ToLower = "google" And devch.dvMISC_Check(CType(4194304, HomeSeerAPI.Enums.dvMISC)) = True) Then val = True
                                                        If (source.ToLower = "echosh" And devch.dvMISC_Check(CType(8388608, HomeSeerAPI.Enums.dvMISC)) = True) Then val = True
                                                    End If
                                                    Exit For
                                                End If
                                            End If
                                        End If
                                    Next
                                End If
                            End If

                        Case HomeSeerAPI.Enums.eRelationship.Child
                            ' Children are never listed at the top level; they appear only inside
                            ' their parent's children list.
                            val = False

                        Case HomeSeerAPI.Enums.eRelationship.Standalone
                            If voice_only Then
                                If (hs.dvMISC_Check(CType(4194304, HomeSeerAPI.Enums.dvMISC)) = True Or hs.dvMISC_Check(CType(8388608, HomeSeerAPI.Enums.dvMISC)) = True) Then
                                    val = True
                                    If source <> "" Then
                                        val = False
                                        If (source.ToLower = "google" And hs.dvMISC_Check(CType(4194304, HomeSeerAPI.Enums.dvMISC)) = True) Then val = True
                                        If (source.ToLower = "echosh" And hs.dvMISC_Check(CType(8388608, HomeSeerAPI.Enums.dvMISC)) = True) Then val = True
                                    End If
                                Else
                                    val = False
                                End If
                            End If

                        Case Else
                            ' Not_Set and any other relationship follow the same voice rule as
                            ' standalone devices.
                            Console.WriteLine("In JSONGetDevicesAll unknown relationship on device, assuming a child: " & hs.HSRef.ToString)
                            If voice_only Then
                                If (hs.dvMISC_Check(CType(4194304, HomeSeerAPI.Enums.dvMISC)) = True Or hs.dvMISC_Check(CType(8388608, HomeSeerAPI.Enums.dvMISC)) = True) Then
                                    val = True
                                    If source <> "" Then
                                        val = False
                                        If (source.ToLower = "google" And hs.dvMISC_Check(CType(4194304, HomeSeerAPI.Enums.dvMISC)) = True) Then val = True
                                        If (source.ToLower = "echosh" And hs.dvMISC_Check(CType(8388608, HomeSeerAPI.Enums.dvMISC)) = True) Then val = True
                                    End If
                                Else
                                    val = False
                                End If
                            End If

                    End Select
                End If

                ' WE KEEP THE DEVICE
                If val = True Then

                    'Basic device information
                    det = BuildDeviceV2(hs)

                    'Do we have a parent? If so, we should populate the deviceassociates as "children"
                    If hs.HSRelationship = HomeSeerAPI.Enums.eRelationship.Parent_Root Then
                        If hs.HSAssociatedDevices IsNot Nothing Then
                            If hs.HSAssociatedDevices.Count > 0 Then

                                'Lets parse our associated devices and add them
                                For Each ch As Integer In hs.HSAssociatedDevices

                                    Dim ds As DeviceClass = GetDeviceByRef(ch)
                                    ' Every accessible associated device is built as a child,
                                    ' whatever voice_only says. A kept parent in a voice-only
                                    ' reply still carries all of its children.
                                    If ds IsNot Nothing AndAlso CheckUserHasAccess(user, ds.HSUserAccess) Then
                                        Dim det2 As device_datav2 = BuildDeviceV2(ds)
                                        det.children.Add(det2)
                                    End If

                                Next
                            End If
                        End If
                    End If

                    'And pop the device to the level
                    toplevel.Devices.Add(det)

                End If

            Next

            'Adding our events
            If exclude_events = False Then
                ' Events are fetched for group "all" with the same voice_only and source, and
                ' GetEvents runs its own user check.
                toplevel.Events = GetEvents("all", voice_only, source, user)
            End If

            Dim devicesettingsserializer2 As New JavaScriptSerializer
            devicesettingsserializer2.MaxJsonLength = 50000000
            result = devicesettingsserializer2.Serialize(toplevel)

        Catch ex As Exception
            WriteMon("Error", "Problem serializing data for JSON request (get device all): " & ex.Message)
            Return "{ ""Response"":""Error, getting device status"" }"
        End Try

        Return result

    End Function

    ''' <summary>
    ''' Returns the flat device list, filtered by refs, access, voice flags, locations and
    ''' deviceonly, and sorted by the same location/name/ref key as JSONGetControl. everything
    ''' switches to the nested v2 builder, which ignores the location, deviceonly and compress
    ''' options. compress blanks empty fields, replaces the type object with a three-integer array,
    ''' and tells Json.NET to omit nulls and default values. The pass argument is not read.
    ''' </summary>
    Public Shared Function JSONGetDeviceStatus(ByVal sRef As String, ByVal location1 As String, ByVal location2 As String, ByVal voice_only As Boolean, ByVal user As String, ByVal pass As String, ByVal everything As Boolean, ByVal compress As Boolean, deviceonly As Boolean, exclude_events As Boolean, source As String) As String

        If everything Then
            Return JSONGetDeviceAll(sRef, voice_only, user, pass, exclude_events, source)
        End If

        Dim toplevel As New TopLevel
        Dim hs As DeviceClass
        Dim sarr() As String
        Dim det As device_data
        Dim det1 As DictionaryEntry
        Dim val As Boolean
        Dim sList As New SortedList
        Dim result As String = ""
        toplevel.TempFormatF = gGlobalTempScaleF

        If sRef Is Nothing Then sRef = "all"
        sarr = sRef.Split(",")
        ' Nothing and an empty string both mean "all" for each location. Both filters are
        ' lowercased once here, so the later comparison only lowercases the device side.
        If location1 Is Nothing Then location1 = "all"
        If location2 Is Nothing Then location2 = "all"
        If location1 = "" Then location1 = "all"
        If location2 = "" Then location2 = "all"
        location1 = location1.ToLower
        location2 = location2.ToLower

        'Sorted list just like HS3
        Try
            Dim l As String = ""

            Dim de As DictionaryEntry

            For Each de In DeviceListSync

                hs = CType(de.Value, DeviceClass)
                If hs Is Nothing Then
                    Continue For
                End If

                'if we aren't retrieving all devices, check the ref there
                If sarr(0) <> "all" Then
                    ' Only the first entry is checked for "all": "all,12" returns everything,
                    ' while "12,all" looks for refs 12 and "all".
                    If (sarr.Contains(hs.HSRef.ToString)) Then
                        'Good, this is a device we want
                    Else
                        'This is not a device in our ref list
                        Continue For
                    End If
                End If

                'Check if the user has access to this device
                If (CheckUserHasAccess(user, hs.HSUserAccess) = False) Then
                    Continue For
                End If

                val = True

                If Not (hs Is Nothing) Then

                    If voice_only Then
                        val = False
                        ' Same pairing as in the v2 builder: 4194304 with "google", 8388608 with
                        ' "echosh", and no source accepts either flag.
                        If (hs.dvMISC_Check(CType(4194304, HomeSeerAPI.Enums.dvMISC)) = True Or hs.dvMISC_Check(CType(8388608, HomeSeerAPI.Enums.dvMISC)) = True) Then
                            val = True
                            If source <> "" Then
                                val = False
                                If (source.ToLower = "google" And hs.dvMISC_Check(CType(4194304, HomeSeerAPI.Enums.dvMISC)) = True) Then val = True
                                If (source.ToLower = "echosh" And hs.dvMISC_Check(CType(8388608, HomeSeerAPI.Enums.dvMISC)) = True) Then val = True
                            Else
                                val = True
                            End If
                        End If
                    Else
                        val = True
                    End If

                    If val Then

                        If SyvoNia.Global_Vars.bLocationFirst Then
                            l = hs.HSLocation & " " & hs.HSLocation2 & " " & hs.HSName & hs.HSRef.ToString
                        Else
                            l = hs.HSLocation2 & " " & hs.HSLocation & " " & hs.HSName & hs.HSRef.ToString
                        End If

                        Try
                            ' Same key collision rule as in JSONGetControl: a device whose key
                            ' text equals an earlier one is dropped.
                            sList.Add(l, hs)
                        Catch ex As Exception
                            ' duplicate key error?
                        End Try

                    End If
                End If
            Next

            For Each det1 In sList
                val = True
                hs = det1.Value

                If Not (hs Is Nothing) Then

                    'Checking locations
                    If (location1 = "all" And location2 = "all") Or (location1 = hs.HSLocation.ToLower And location2 = "all") Or (location2 = hs.HSLocation2.ToLower And location1 = "all") Or (location1 = hs.HSLocation.ToLower And location2 = hs.HSLocation2.ToLower) Then
                        ' The four cases are: no filter, location1 only, location2 only, and both.
                        ' Example: location1 "kitchen" with location2 "all" keeps every device
                        ' whose first location is Kitchen, in any case.
                        val = True
                    Else
                        val = False
                    End If
                    'Filter for deviceonly
                    If deviceonly Then
                        ' deviceonly keeps parent roots and standalone devices, and drops children
                        ' and devices with an unset relationship.
                        If hs.HSRelationship = HomeSeerAPI.Enums.eRelationship.Parent_Root Or hs.HSRelationship = HomeSeerAPI.Enums.eRelationship.Standalone Then
                        Else
                            val = False
                        End If
                    End If
                    If val Then

                        det = New device_data
                        det.ref = hs.HSRef
                        det.name = hs.HSName
                        det.location = hs.HSLocation
                        det.location2 = hs.HSLocation2
                        det.value = hs.HSdevValue
                        det.device_type_string = hs.HSDevice_Type_String
                        If compress Then
                            ' vbNullString is Nothing, which the Ignore setting below leaves out
                            ' of the JSON.
                            det.device_type_string = vbNullString
                        End If
                        det.last_change = hs.HSLast_Change
                        det.relationship = hs.HSRelationship
                        det.associated_devices = hs.HSAssociatedDevices
                        det.hide_from_view = hs.dvMISC_Check(HomeSeerAPI.Enums.dvMISC.HIDDEN)
                        det.device_type = hs.HSDeviceType
                        If compress Then
                            ' New Integer(2) makes three slots, holding API, type and subtype in
                            ' that order.
                            det.device_type_values = New Integer(2) {}
                            det.device_type_values(0) = CInt(hs.HSDeviceType.Device_API)
                            det.device_type_values(1) = hs.HSDeviceType.Device_Type
                            det.device_type_values(2) = hs.HSDeviceType.Device_SubType
                            det.device_type = Nothing
                        End If
                        det.UserNote = hs.HSUserNote
                        If compress And det.UserNote = "" Then
                            det.UserNote = vbNullString
                        End If
                        det.UserAccess = hs.HSUserAccess
                        Dim st As HomeSeerAPI.CAPI.CAPIStatus = CAPIGetStatus(hs.HSRef)
                        det.status = st.Status
                        ' A Nothing status becomes "" first, so compress treats Nothing and empty
                        ' the same way.
                        If det.status Is Nothing Then det.status = ""
                        If compress And det.status = "" Then
                            det.status = vbNullString
                        End If
                        det.status_image = st.ImageFile
                        If compress And det.status_image = "" Then
                            det.status_image = vbNullString
                        End If
                        det.voice_command = hs.HSVoiceCommand
                        If compress And det.voice_command = "" Then
                            det.voice_command = vbNullString
                        End If

                        det.misc = hs.Misc
                        If DeviceHasStatus(hs) = False Then
                            det.misc = det.misc Or 64
                        End If

                        det.interface_name = hs.HSInterface

                        toplevel.Devices.Add(det)

                    End If

                End If
            Next
            Dim JSettings As New JsonSerializerSettings
            ' The Microsoft date format writes last_change as \/Date(milliseconds)\/, the same
            ' shape JavaScriptSerializer uses in the other replies.
            JSettings.DateFormatHandling = DateFormatHandling.MicrosoftDateFormat
            If compress Then
                JSettings.NullValueHandling = NullValueHandling.Ignore
                ' DefaultValueHandling.Ignore also drops zero numbers and False flags, such as a
                ' device value of 0, so readers of compressed replies must treat a missing field
                ' as its default.
                JSettings.DefaultValueHandling = DefaultValueHandling.Ignore
            End If
            result = JsonConvert.SerializeObject(toplevel, JSettings)
        Catch ex As Exception
            WriteMon("Error", "Problem serializing data for JSON request (device status): " & ex.Message)
            Return "{ ""Response"":""Error, getting device status"" }"
        End Try
        Return result

    End Function

    ''' <summary>
    ''' True only when the device's status pair array is neither Nothing nor empty.
    ''' </summary>
    Private Shared Function DeviceHasStatus(ByRef dv As DeviceClass) As Boolean
        Dim vp() As HomeSeerAPI.VSVGPairs.VSPair
        vp = dv.VSPairs.GetStatusPairs
        If vp Is Nothing Then
            Return False
        ElseIf vp.Length = 0 Then
            Return False
        Else
            Return True
        End If
    End Function

    ''' <summary>
    ''' Returns a fixed Alexa health-check reply that reports the system healthy; no check is
    ''' actually made.
    ''' </summary>
    Public Shared Function JSONEchoHealthCheck() As String
        Try
            Dim result As String = ""
            result = "{ ""header"": { ""namespace"": ""Alexa.ConnectedHome.System"", ""name"": ""HealthCheckResponse"", ""payloadVersion"": ""2""  },  ""payload"": { ""description"": ""The system Is currently healthy"", ""isHealthy"": true } }"
            Return result
        Catch ex As Exception

        End Try
    End Function

    ''' <summary>
    ''' Returns the range of the first dim control pair through its ByRef arguments, or 0..99 when
    ''' the device has none.
    ''' </summary>
    Private Shared Sub GetRangeForDim(ByRef dv As DeviceClass, ByRef range_start As Integer, ByRef range_end As Integer)
        For Each vp As VSVGPairs.VSPair In dv.VSPairs.GetControlPairs
            If vp.ControlUse = ePairControlUse._Dim Then
                range_start = vp.RangeStart
                range_end = vp.RangeEnd
                Exit Sub
            End If
        Next
        range_start = 0
        range_end = 99
    End Sub

    ''' <summary>
    ''' Value of the first on control pair, or 255 when the device has none. CInt rounds non-whole
    ''' pair values, with halves going to the even number.
    ''' </summary>
    Private Shared Function GetValueForOn(ByRef dv As DeviceClass) As Integer
        For Each vp As VSVGPairs.VSPair In dv.VSPairs.GetControlPairs
            If vp.ControlUse = ePairControlUse._On Then
                Return CInt(vp.Value)
            End If
        Next
        Return 255
    End Function

    ''' <summary>
    ''' Value of the first off control pair, or 0 when the device has none.
    ''' </summary>
    Private Shared Function GetValueForOff(ByRef dv As DeviceClass) As Integer
        For Each vp As VSVGPairs.VSPair In dv.VSPairs.GetControlPairs
            If vp.ControlUse = ePairControlUse._Off Then
                Return CInt(vp.Value)
            End If
        Next
        Return 0
    End Function

    ''' <summary>
    ''' Handles an Alexa smart-home v2 control request for one device ref. ON and OFF pick the on or
    ''' off control, falling back to thermostat fan on or auto; DIM sets or steps a level; SETTEMP,
    ''' RAISETEMP and LOWERTEMP change thermostat set points according to the current mode. The
    ''' chosen control runs through CAPIControlHandler. The reply is a confirmation with a fresh
    ''' messageId, a range error, or TargetOfflineError when no control was found, the handler
    ''' failed or the device holds an invalid value. adjust_unit is not read.
    ''' </summary>
    Public Shared Function JSONEchoControl(command As String, value_st As String, adjust_type As String, adjust_unit As String, ref As String) As String 'leave string for text (device_number for now, later can be address)
        Try
            Dim value As Double = ParseDouble(value_st)
            Dim result As String = ""
            Dim control_value As Double
            ' A non-numeric ref throws here and ends in the DriverInternalError reply from the
            ' Catch.
            Dim hs As DeviceClass = GetDeviceByRef(Convert.ToInt32(ref)) ', determines which device
            Dim heatingdevice As DeviceClass = Nothing
            Dim coolingdevice As DeviceClass = Nothing
            Dim control_use As ePairControlUse
            Dim tmode As ePairControlUse
            Dim controlresponse As HomeSeerAPI.CAPI.CAPIControlResponse
            Dim responsedevicetype As String = ""
            Dim messageguid As String = Guid.NewGuid.ToString
            Dim heattemp As Double
            Dim cooltemp As Double
            If hs IsNot Nothing Then


                Dim ValueNode As HomeSeerAPI.CAPI.CAPIControl = Nothing
                Dim heatvaluenode As HomeSeerAPI.CAPI.CAPIControl = Nothing
                Dim coolvaluenode As HomeSeerAPI.CAPI.CAPIControl = Nothing
                'Command of "ON" for both Lights, Locks, Switches, Sirens, SmartOutlets and Garage Doors
                Select Case command
                    Case "ON"
                        control_use = ePairControlUse._On
                        responsedevicetype = "TurnOnConfirmation"
                        ValueNode = GetDeviceCAPIControlMatchByUse(hs, control_use, command)
                        If ValueNode Is Nothing Then
                            ' A thermostat without a plain on control is turned on through fan-on;
                            ' OFF falls back to fan-auto in the same way.
                            ValueNode = GetDeviceCAPIControlMatchByUse(hs, ePairControlUse._ThermFanOn, command)
                        End If
                    Case "OFF"
                        control_use = ePairControlUse._Off
                        responsedevicetype = "TurnOffConfirmation"
                        ValueNode = GetDeviceCAPIControlMatchByUse(hs, control_use, command)
                        If ValueNode Is Nothing Then
                            ValueNode = GetDeviceCAPIControlMatchByUse(hs, ePairControlUse._ThermFanAuto, command)
                        End If
                    Case "DIM"
                        control_use = ePairControlUse._Dim
                        ValueNode = GetDeviceCAPIControlMatchByUse(hs, control_use, command)
                    Case "SETTEMP", "RAISETEMP", "LOWERTEMP"
                        ' Temperature commands need the thermostat root; a ref that points at a
                        ' child or a standalone device gets DriverInternalError.
                        If hs.HSRelationship = HomeSeerAPI.Enums.eRelationship.Parent_Root Then
                            tmode = GetCurrentModeUse(hs)
                            ' A mode not listed here leaves every node Nothing, and the request
                            ' ends in TargetOfflineError below.
                            Select Case tmode
                                Case ePairControlUse._ThermModeCool 'only cooling factor
                                    ' In cool or heat mode, hs is replaced by the set point child,
                                    ' so later range checks and HSdevValue reads use that child.
                                    hs = GetCoolSetDevice(hs)
                                    ValueNode = GetDeviceCAPIControlMatchByUse(hs, ePairControlUse._CoolSetPoint, command)
                                    control_use = ePairControlUse._CoolSetPoint
                                Case ePairControlUse._ThermModeHeat
                                    hs = GetHeatSetDevice(hs)
                                    ValueNode = GetDeviceCAPIControlMatchByUse(hs, ePairControlUse._HeatSetPoint, command)
                                    control_use = ePairControlUse._HeatSetPoint
                                Case ePairControlUse._ThermModeAuto
                                    ' Auto mode keeps hs as the root and targets both set point
                                    ' children. control_use is set to heat only so that the later
                                    ' steps enter the set point branch.
                                    heatingdevice = GetHeatSetDevice(hs)
                                    coolingdevice = GetCoolSetDevice(hs)
                                    heatvaluenode = GetDeviceCAPIControlMatchByUse(heatingdevice, ePairControlUse._HeatSetPoint, command)
                                    coolvaluenode = GetDeviceCAPIControlMatchByUse(coolingdevice, ePairControlUse._CoolSetPoint, command)
                                    control_use = ePairControlUse._HeatSetPoint
                                Case ePairControlUse._ThermModeOff 'thermostat off
                                    Dim response As String = "{ ""header"": {""messageId"": """ & messageguid & """, ""namespace"": ""Alexa.ConnectedHome.Control"", ""name"": ""UnwillingToSetValueError"", ""payloadVersion"": ""2""  },  ""payload"": { ""errorInfo"":{ ""code"": ""ThermostatIsOff"",  ""description"": ""The requested operation cannot be executed because the thermostat mode is off""    } } }"
                                    Return response
                            End Select
                        Else 'should never happen
                            Return "{ ""header"": { ""messageId"": """ & messageguid & """, ""namespace"": ""Alexa.ConnectedHome.Control"", ""name"": ""DriverInternalError"", ""payloadVersion"": ""2""  },  ""payload"": { ""code"": ""INTERNAL_ERROR"",  ""description"": ""Device not found""     } }"
                        End If
                    Case Else
                        'not sure if null device or other error codes above
                        Return "{ ""header"": { ""messageId"": """ & messageguid & """, ""namespace"": ""Alexa.ConnectedHome.Control"", ""name"": ""DriverInternalError"", ""payloadVersion"": ""2""  },  ""payload"": { ""code"": ""INTERNAL_ERROR"",  ""description"": ""Device not found""     } }"
                End Select


                ' resultingvalue carries the mode text for temperature confirmations;
                ' resultingsetpoint is the Celsius set point echoed back in the reply.
                Dim resultingvalue As String = ""
                Dim resultingsetpoint As Double = 0
                'in these cases, we know where we want to go...to a specific value, by more...now we determine resultant value and check range, zoom in or out and have to check both...
                If ValueNode IsNot Nothing Or (coolvaluenode IsNot Nothing And heatvaluenode IsNot Nothing) Then

                    'okay, we now have the device, one way or the other, and need to get the calculated value based on the desired change...

                    'now we calculate the value we want to set (actually at the end we will run a for loop, but not needed to calculate the value given our rules...that calculation is to get around setpoint limits in thermostats in C
                    If control_use = ePairControlUse._Dim Then
                        ' adjust_type is read only for DIM. ABSOLUTE sends value unscaled as the
                        ' control value.
                        Select Case adjust_type
                            Case "ABSOLUTE"
                                ValueNode.ControlValue = value
                                responsedevicetype = "SetPercentageConfirmation"
                            Case "RELATIVEUP"
                                If value > 0 Then
                                    Dim range_start As Integer
                                    Dim range_end As Integer
                                    Dim onvalue As Integer = GetValueForOn(hs)
                                    Dim offvalue As Integer = GetValueForOff(hs)
                                    GetRangeForDim(hs, range_start, range_end)
                                    ' When off sits just below the dim range and on just above it,
                                    ' the range is widened to include both, so a step can reach
                                    ' full off or full on. Example: dim 1..99, off 0 and on 100
                                    ' give the range 0..100.
                                    If offvalue = range_start - 1 Then
                                        range_start = offvalue
                                    End If
                                    If onvalue = range_end + 1 Then
                                        range_end = onvalue
                                    End If
                                    Dim val1 As Double
                                    val1 = hs.HSdevValue
                                    ' Steps from the current level by value percent of the range.
                                    ' At level 40 with range 0..100 and value 25, the target is
                                    ' 65. A target of 100 or more sends the on value, and 0 or
                                    ' less sends the off value.
                                    val1 = val1 + ((range_end - range_start) * (value / 100))
                                    If val1 >= range_end Then
                                        val1 = onvalue
                                    End If
                                    If val1 <= range_start Then
                                        val1 = offvalue
                                    End If
                                    ' Convert.ToInt32 rounds halves to even; for example, 62.5
                                    ' becomes 62.
                                    ValueNode.ControlValue = Convert.ToInt32(val1)
                                End If
                                responsedevicetype = "IncrementPercentageConfirmation"
                            Case "RELATIVEDOWN"
                                If value > 0 Then
                                    Dim range_start As Integer
                                    Dim range_end As Integer
                                    Dim onvalue As Integer = GetValueForOn(hs)
                                    Dim offvalue As Integer = GetValueForOff(hs)
                                    GetRangeForDim(hs, range_start, range_end)
                                    If offvalue = range_start - 1 Then
                                        range_start = offvalue
                                    End If
                                    If onvalue = range_end + 1 Then
                                        range_end = onvalue
                                    End If
                                    Dim val1 As Double
                                    val1 = hs.HSdevValue
                                    ' Mirror of the step up: at 40 with range 0..100 and value 50
                                    ' the target is -10, which is at or below range_start and so
                                    ' sends the off value 0.
                                    val1 = val1 - ((range_end - range_start) * (value / 100))
                                    If val1 >= range_end Then
                                        val1 = onvalue
                                    End If
                                    If val1 <= range_start Then
                                        val1 = offvalue
                                    End If
                                    ValueNode.ControlValue = Convert.ToInt32(val1)
                                End If
                                responsedevicetype = "DecrementPercentageConfirmation"
                        End Select
                    Else
                        If control_use = ePairControlUse._HeatSetPoint Or control_use = ePairControlUse._CoolSetPoint Then
                            control_value = value
                            Select Case command
                                Case "SETTEMP"
                                    If gGlobalTempScaleF = True Then
                                        ' value is taken as Celsius. On a Fahrenheit system the
                                        ' target is converted and rounded to a whole degree, while
                                        ' resultingsetpoint keeps the Celsius figure for the
                                        ' reply.
                                        control_value = Math.Round(Convert_C_to_F(CDbl(value), ""))
                                    End If
                                    responsedevicetype = "SetTargetTemperatureConfirmation"
                                    resultingsetpoint = value
                                    Select Case tmode
                                        Case ePairControlUse._ThermModeHeat, ePairControlUse._ThermModeCool
                                            'probably use range from current temp to final temp
                                            Dim scontrolerror As String = GetRangeError(hs.VSPairs.GetControlPairs(), control_use, control_value, messageguid)
                                            If scontrolerror <> "" Then
                                                Return scontrolerror
                                            End If
                                        Case ePairControlUse._ThermModeAuto
                                            'for this use case, range has to be negative of 2 to positive of 2 for the program to work in all cases, not the prettiest solution, but...
                                            heattemp = control_value - 2
                                            cooltemp = control_value + 2
                                            Dim scontrolerror As String = GetRangeError(heatingdevice.VSPairs.GetControlPairs(), ePairControlUse._HeatSetPoint, heattemp, messageguid)
                                            If scontrolerror <> "" Then
                                                Return scontrolerror
                                            End If
                                            scontrolerror = GetRangeError(coolingdevice.VSPairs.GetControlPairs(), ePairControlUse._CoolSetPoint, cooltemp, messageguid)
                                            If scontrolerror <> "" Then
                                                Return scontrolerror
                                            End If
                                    End Select
                                Case "RAISETEMP"
                                    responsedevicetype = "IncrementTargetTemperatureConfirmation"
                                    If gGlobalTempScaleF = True Then
                                        ' Steps from the set point child's current value. In
                                        ' Fahrenheit the Celsius step is scaled by 1.8 and
                                        ' rounded: 68 F raised by 2 gives Math.Round(71.6) = 72,
                                        ' and the reply converts 72 back to Celsius.
                                        control_value = Math.Round(hs.HSdevValue + (value * 1.8))
                                        resultingsetpoint = Convert_F_to_C(CDbl(control_value), "")
                                    Else
                                        resultingsetpoint = hs.HSdevValue + value
                                        control_value = resultingsetpoint
                                    End If
                                    Select Case tmode
                                        Case ePairControlUse._ThermModeHeat, ePairControlUse._ThermModeCool
                                            'probably use range from current temp to final temp
                                            Dim scontrolerror As String = GetRangeError(hs.VSPairs.GetControlPairs(), control_use, control_value, messageguid)
                                            If scontrolerror <> "" Then
                                                Return scontrolerror
                                            End If
                                        Case ePairControlUse._ThermModeAuto
                                            'for this use case, range has to be negative of 2 to positive of 2 for the program to work in all cases, not the prettiest solution, but...
                                            Dim currentcoolsetting As Double = coolingdevice.HSdevValue
                                            Dim currentheatsetting As Double = heatingdevice.HSdevValue
                                            ' Auto mode steps from the midpoint of the current
                                            ' pair: cool 74 and heat 68 give 74 - (6 / 2) = 71.
                                            ' The step is applied to that midpoint, and heat and
                                            ' cool are then placed two degrees below and above the
                                            ' result.
                                            control_value = currentcoolsetting - ((currentcoolsetting - currentheatsetting) / 2)
                                            If gGlobalTempScaleF = True Then
                                                control_value = Math.Round(control_value + (value * 1.8))
                                                resultingsetpoint = Convert_F_to_C(CDbl(control_value), "")
                                            Else
                                                resultingsetpoint = control_value + value
                                                control_value = resultingsetpoint
                                            End If
                                            heattemp = control_value - 2
                                            cooltemp = control_value + 2
                                            Dim scontrolerror As String = GetRangeError(heatingdevice.VSPairs.GetControlPairs(), ePairControlUse._HeatSetPoint, heattemp, messageguid)
                                            If scontrolerror <> "" Then
                                                Return scontrolerror
                                            End If
                                            scontrolerror = GetRangeError(coolingdevice.VSPairs.GetControlPairs(), ePairControlUse._CoolSetPoint, cooltemp, messageguid)
                                            If scontrolerror <> "" Then
                                                Return scontrolerror
                                            End If
                                    End Select
                                Case "LOWERTEMP"
                                    responsedevicetype = "DecrementTargetTemperatureConfirmation"
                                    If gGlobalTempScaleF = True Then
                                        ' Same as RAISETEMP with the step subtracted: 70 F lowered
                                        ' by 1 gives Math.Round(68.2) = 68.
                                        control_value = Math.Round(hs.HSdevValue - (value * 1.8))
                                        resultingsetpoint = Convert_F_to_C(CDbl(control_value), "")
                                    Else
                                        resultingsetpoint = hs.HSdevValue - value
                                        control_value = resultingsetpoint
                                    End If
                                    Select Case tmode
                                        Case ePairControlUse._ThermModeHeat, ePairControlUse._ThermModeCool
                                            'probably use range from current temp to final temp
                                            Dim scontrolerror As String = GetRangeError(hs.VSPairs.GetControlPairs(), control_use, control_value, messageguid)
                                            If scontrolerror <> "" Then
                                                Return scontrolerror
                                            End If
                                        Case ePairControlUse._ThermModeAuto
                                            'for this use case, range has to be negative of 2 to positive of 2 for the program to work in all cases, not the prettiest solution, but...
                                            Dim currentcoolsetting As Double = coolingdevice.HSdevValue
                                            Dim currentheatsetting As Double = heatingdevice.HSdevValue
                                            control_value = currentcoolsetting - ((currentcoolsetting - currentheatsetting) / 2)
                                            If gGlobalTempScaleF = True Then
                                                control_value = Math.Round(control_value - (value * 1.8))
                                                resultingsetpoint = Convert_F_to_C(CDbl(control_value), "")
                                            Else
                                                resultingsetpoint = control_value - value
                                                control_value = resultingsetpoint
                                            End If
                                            heattemp = control_value - 2
                                            cooltemp = control_value + 2
                                            Dim scontrolerror As String = GetRangeError(heatingdevice.VSPairs.GetControlPairs(), ePairControlUse._HeatSetPoint, heattemp, messageguid)
                                            If scontrolerror <> "" Then
                                                Return scontrolerror
                                            End If
                                            scontrolerror = GetRangeError(coolingdevice.VSPairs.GetControlPairs(), ePairControlUse._CoolSetPoint, cooltemp, messageguid)
                                            If scontrolerror <> "" Then
                                                Return scontrolerror
                                            End If
                                    End Select
                            End Select
                            ' Values are written to the nodes only after every range check has
                            ' passed, so an out-of-range request changes nothing.
                            Select Case tmode
                                Case ePairControlUse._ThermModeHeat, ePairControlUse._ThermModeCool
                                    ValueNode.ControlValue = control_value
                                Case ePairControlUse._ThermModeAuto
                                    coolvaluenode.ControlValue = cooltemp
                                    heatvaluenode.ControlValue = heattemp
                            End Select
                            Dim dvparent As DeviceClass = Nothing
                            ' The mode text for the reply is read from the thermostat root.
                            ' HSGetParent finds the root when hs was switched to a set point
                            ' child, and a failure there leaves temperatureMode empty.
                            If hs.HSRelationship = HomeSeerAPI.Enums.eRelationship.Parent_Root Then
                                dvparent = hs
                            Else
                                Try
                                    dvparent = hs.HSGetParent()
                                Catch pex As Exception
                                End Try
                            End If
                            If dvparent IsNot Nothing Then
                                resultingvalue = GetCurrentMode(dvparent)
                            End If
                        Else
                            If command = "ON" Then
                                responsedevicetype = "TurnOnConfirmation"
                            ElseIf command = "OFF" Then
                                responsedevicetype = "TurnOffConfirmation"
                            End If
                        End If
                    End If

                    If (gDebug And 2048) = 2048 Then
                        WriteMon("Info", "Controling device " & hs.HSName & " from JSON ECHO")
                    End If
                    ' ON, OFF (including the fan fallbacks) and DIM run ValueNode; set point
                    ' commands run one node or, in auto mode, both.
                    Select Case control_use
                        Case ePairControlUse._On, ePairControlUse._Off, ePairControlUse._Dim
                            controlresponse = CAPIControlHandler(ValueNode)
                        Case ePairControlUse._HeatSetPoint, ePairControlUse._CoolSetPoint
                            Select Case tmode
                                Case ePairControlUse._ThermModeHeat, ePairControlUse._ThermModeCool
                                    controlresponse = CAPIControlHandler(ValueNode)
                                Case ePairControlUse._ThermModeAuto
                                    ' Cool is sent first, and heat only after cool succeeds.
                                    ' ValueNode then points at the heat node, so the reachability
                                    ' check below looks at the heat device.
                                    controlresponse = CAPIControlHandler(coolvaluenode)
                                    If controlresponse = HomeSeerAPI.CAPI.CAPIControlResponse.All_Success Then
                                        controlresponse = CAPIControlHandler(heatvaluenode)
                                    End If
                                    ValueNode = heatvaluenode
                            End Select
                    End Select
                    hs = GetDeviceByRef(ValueNode.Ref)
                    ' Success needs both an All_Success response and a device whose InvalidValue
                    ' is False; anything else is reported as TargetOfflineError.
                    If controlresponse = HomeSeerAPI.CAPI.CAPIControlResponse.All_Success And hs.InvalidValue = False Then
                        If responsedevicetype = "SetTargetTemperatureConfirmation" Or responsedevicetype = "IncrementTargetTemperatureConfirmation" Or responsedevicetype = "DecrementTargetTemperatureConfirmation" Then
                            ' Temperature confirmations carry the Celsius set point and the mode
                            ' text; every other confirmation has an empty payload.
                            result = "{ ""header"": { ""messageId"": """ & messageguid & """,""namespace"": ""Alexa.ConnectedHome.Control"", ""name"": """ & responsedevicetype & """, ""payloadVersion"": ""2""  },  ""payload"": {    ""targetTemperature"":{""value"":" & resultingsetpoint & "},""temperatureMode"":{""value"": """ & resultingvalue & """ }  } }"
                        Else
                            result = "{ ""header"": { ""messageId"": """ & messageguid & """,""namespace"": ""Alexa.ConnectedHome.Control"", ""name"": """ & responsedevicetype & """, ""payloadVersion"": ""2""  },  ""payload"": {   } }"
                        End If
                    Else
                        result = "{ ""header"": { ""messageId"": """ & messageguid & """, ""namespace"": ""Alexa.ConnectedHome.Control"", ""name"": ""TargetOfflineError"", ""payloadVersion"": ""2""  },  ""payload"": {      } }"
                    End If
                Else
                    result = "{ ""header"": { ""messageId"": """ & messageguid & """,""namespace"": ""Alexa.ConnectedHome.Control"", ""name"": ""TargetOfflineError"", ""payloadVersion"": ""2""  },  ""payload"": {      } }"
                End If
            Else
                ' Reached when the ref names no device.
                result = "{ ""header"": { ""messageId"": """ & messageguid & """,""namespace"": ""Alexa.ConnectedHome.Control"", ""name"": ""TargetOfflineError"", ""payloadVersion"": ""2""  },  ""payload"": { ""code"": ""INTERNAL_ERROR"",  ""description"": ""Device not found""     } }"
            End If
            Return result
        Catch ex As Exception
            Return "{ ""header"": { ""messageId"": """ & Guid.NewGuid.ToString & """, ""namespace"": ""Alexa.ConnectedHome.Control"", ""name"": ""DriverInternalError"", ""payloadVersion"": ""2""  },  ""payload"": { ""code"": ""INTERNAL_ERROR"",  ""description"": ""Error controlling device""     } }"
        End Try
    End Function

    ''' <summary>
    ''' Checks a proposed set point against each pair with the given control use. On the first range
    ''' it falls outside, it returns an Alexa ValueOutOfRangeError carrying that range's limits. It
    ''' returns an empty string when the value fits or no such pair exists. Both ends of the range
    ''' are inclusive, and the limits are converted to Celsius for the reply when the system uses
    ''' Fahrenheit.
    ''' </summary>
    Private Shared Function GetRangeError(pairs As VSVGPairs.VSPair(), cuse As ePairControlUse, new_setpoint As Double, gdst As String) As String
        Dim result As String = ""
        For Each vp As VSVGPairs.VSPair In pairs
            If vp.ControlUse = cuse Then
                If new_setpoint < vp.RangeStart Or new_setpoint > vp.RangeEnd Then
                    Dim carray1 As Double = vp.RangeStart
                    Dim carray2 As Double = vp.RangeEnd
                    If gGlobalTempScaleF = True Then
                        carray1 = Convert_F_to_C(CDbl(carray1), "")
                        carray2 = Convert_F_to_C(CDbl(carray2), "")
                    End If
                    result = "{ ""header"": { ""messageId"": """ & gdst & """,""namespace"": ""Alexa.ConnectedHome.Control"", ""name"": ""ValueOutOfRangeError"", ""payloadVersion"": ""2""  },  ""payload"": { ""minimumValue"":" & carray1.ToString & ",""maximumValue"":" & carray2.ToString & "  } }"
                    Return result
                End If
            End If
        Next
        Return result
    End Function

    ''' <summary>
    ''' Looks through the root's associated devices for the first one of device type 3 that has
    ''' pairs. It returns the control use of the pair that matches that device's current value, and
    ''' Not_Specified when there is no such device. JSONEchoControl uses this to tell heat, cool,
    ''' auto and off apart.
    ''' </summary>
    Private Shared Function GetCurrentModeUse(ByRef dvRoot As DeviceClass) As ePairControlUse
        If dvRoot Is Nothing Then Return ""
        Dim dv As DeviceClass
        For Each i As Integer In dvRoot.HSAssociatedDevices
            dv = GetDeviceByRef(i)
            If dv Is Nothing Then Continue For
            Select Case dv.HSDeviceType.Device_Type
                Case 3
                    Dim ps As clsVSPairs
                    ps = dv.VSPairs
                    If ps IsNot Nothing Then
                        Return ps.GetControlUse(CDbl(dv.HSdevValue))
                    End If
            End Select
        Next
        Return ePairControlUse.Not_Specified
    End Function

    ''' <summary>
    ''' Same search as GetCurrentModeUse, but returns the status text for the mode device's current
    ''' value; the result is empty when the root is Nothing or has no such device.
    ''' </summary>
    Private Shared Function GetCurrentMode(ByRef dvRoot As DeviceClass) As String
        If dvRoot Is Nothing Then Return ""
        Dim dv As DeviceClass
        For Each i As Integer In dvRoot.HSAssociatedDevices
            dv = GetDeviceByRef(i)
            If dv Is Nothing Then Continue For
            Select Case dv.HSDeviceType.Device_Type
                Case 3
                    Dim ps As clsVSPairs
                    ps = dv.VSPairs
                    If ps IsNot Nothing Then
                        Dim s As String
                        s = ps.GetString(dv.HSdevValue, "", Nothing)
                        Return s
                    End If
            End Select
        Next
        Return ""
    End Function

    ''' <summary>
    ''' Returns the first associated device of type 6 with subtype 1; GetCoolSetDevice does the same
    ''' for subtype 2.
    ''' </summary>
    Private Shared Function GetHeatSetDevice(ByRef dvRoot As DeviceClass) As DeviceClass
        Dim dv As DeviceClass
        For Each i As Integer In dvRoot.AssociatedDevices(Nothing)
            dv = GetDeviceByRef(i)
            Select Case dv.DeviceType_Get(Nothing).Device_Type
                Case 6
                    If dv.DeviceType_Get(Nothing).Device_SubType = 1 Then
                        Return dv
                    End If
            End Select
        Next
        Return Nothing
    End Function

    ''' <summary>
    ''' Cooling counterpart of GetHeatSetDevice; returns Nothing when the root has no child with
    ''' subtype 2.
    ''' </summary>
    Private Shared Function GetCoolSetDevice(ByRef dvRoot As DeviceClass) As DeviceClass
        Dim dv As DeviceClass
        For Each i As Integer In dvRoot.AssociatedDevices(Nothing)
            dv = GetDeviceByRef(i)
            Select Case dv.DeviceType_Get(Nothing).Device_Type
                Case 6
                    If dv.DeviceType_Get(Nothing).Device_SubType = 2 Then
                        Return dv
                    End If
            End Select
        Next
        Return Nothing
    End Function

    'We should parse for specific devices similar to nest
    Public Shared Function JSONEchoDiscovery(ByVal version As String, ByVal user As String, ByVal pass As String) As String

        ' Builds the Alexa v2 discovery reply from the accessible devices flagged
        ' AUTO_VOICE_COMMAND. Thermostat roots are offered with temperature actions only, other
        ' thermostat parts are left out, and other parent roots need at least one control. Each
        ' kept device gets a friendly name made unique against the other flagged devices, actions
        ' taken from its on, off, dim, fan and set point controls, and isReachable from
        ' InvalidValue. pass is not read.
        Dim toplevel As New TopLevel
        Dim hs As DeviceClass
        Dim det As DiscoveredAppliance
        Dim det1 As DictionaryEntry
        Dim val As Boolean

        Dim CC As List(Of HomeSeerAPI.CAPI.CAPIControl)

        Dim result As String = ""
        Dim DD As New DiscoveredDevices
        Dim heatandcool As Boolean = False

        WriteMon("Info", "Amazon Echo Discovery requested, version: " & version)

        Try
            'OK, lets parse our devices
            'Sorted list just like HS3
            Dim sList As New SortedList
            Dim l As String = ""

            Dim de As DictionaryEntry

            For Each de In DeviceListSync

                hs = CType(de.Value, DeviceClass)

                'Check if the user has access to this device
                If (CheckUserHasAccess(user, hs.HSUserAccess) = False) Then
                    Continue For
                End If

                If hs IsNot Nothing Then
                    If SyvoNia.Global_Vars.bLocationFirst Then
                        l = hs.HSLocation & " " & hs.HSLocation2 & " " & hs.HSName & hs.HSRef.ToString
                    Else
                        l = hs.HSLocation2 & " " & hs.HSLocation & " " & hs.HSName & hs.HSRef.ToString
                    End If

                    Try
                        ' Only flagged devices are collected, and this same list is used for the
                        ' name clash checks later, so an unflagged device can never cause a clash.
                        If hs.dvMISC_Check(HomeSeerAPI.Enums.dvMISC.AUTO_VOICE_COMMAND) Then
                            sList.Add(l, hs)
                        End If
                    Catch ex As Exception
                        ' duplicate key error?
                    End Try
                End If
            Next

            'Sorted List
            For Each det1 In sList
                Try

                    'Reset our heat or cool flag
                    heatandcool = False

                    'Set our detail device information
                    hs = CType(det1.Value, DeviceClass)

                    val = True

                    'Make sure the device actually has controls, if not, WHY INCLUDE IT?
                    If hs IsNot Nothing Then

                        'For select controls, make sure there is a child - use "hasedges"
                        If hs.HSRelationship = HomeSeerAPI.Enums.eRelationship.Parent_Root Then
                            ' A thermostat root counts as valid without checking its controls and
                            ' is later given the temperature actions directly.
                            If hs.HSDeviceType.Device_API = HomeSeerAPI.DeviceTypeInfo_m.DeviceTypeInfo.eDeviceAPI.Thermostat Then
                                heatandcool = True
                            Else
                                Dim count As List(Of HomeSeerAPI.CAPI.CAPIControl)
                                count = CAPIGetAllControls(hs.HSRef, False)
                                If count.Count = 0 Then val = False
                            End If
                        Else
                            ' Non-root thermostat parts are dropped so that each thermostat is
                            ' offered only once, through its root.
                            If hs.HSDeviceType.Device_API = HomeSeerAPI.DeviceTypeInfo_m.DeviceTypeInfo.eDeviceAPI.Thermostat Then val = False
                        End If

                        'Still looks to be a valid device , proceed with the rest of the operation
                        If val = True Then

                            Dim sname As String = ""
                            Dim slocation As String = ""

                            ' Names are chosen in this order: the voice command if set; the plain
                            ' name if no other flagged device shares it; location plus name if
                            ' that is unique; otherwise both locations plus name. Example: two
                            ' devices named Lamp in Kitchen and Den become "Kitchen Lamp" and "Den
                            ' Lamp".
                            If hs.HSVoiceCommand <> "" Then
                                sname = hs.HSVoiceCommand
                            Else

                                'Duplicate check against this device
                                Dim de1 As DictionaryEntry
                                Dim hs1 As DeviceClass
                                Dim existsalready As Boolean = False

                                For Each de1 In sList

                                    'Device List checking, we will not check against ourselves for location/name
                                    hs1 = CType(de1.Value, DeviceClass)
                                    If hs1.HSRef <> hs.HSRef Then
                                        ' Names are compared after Trim and with case, so "Lamp"
                                        ' and "lamp" do not clash.
                                        If (hs.HSName.Trim = hs1.HSName.Trim) Then
                                            existsalready = True
                                            Exit For
                                        End If
                                    End If
                                Next

                                'If not already exists - use it
                                If existsalready = False Then
                                    sname = hs.HSName.Trim
                                Else

                                    'Check for duplicate location/name
                                    existsalready = False
                                    For Each de1 In sList

                                        'Device List checking, we will not check against ourselves for location/name
                                        hs1 = CType(de1.Value, DeviceClass)
                                        If hs1.HSRef <> hs.HSRef Then
                                            'Get our location bar
                                            If (SyvoNia.Global_Vars.bLocationFirst) Then
                                                ' With bLocationFirst, the clash check pairs the
                                                ' name with location2; otherwise it pairs the name
                                                ' with location, matching the names built below.
                                                If (hs.HSLocation2.Trim & " " & hs.HSName.Trim = hs1.HSLocation2.Trim & " " & hs1.HSName.Trim) Then
                                                    existsalready = True
                                                    Exit For
                                                End If
                                            Else
                                                If (hs.HSLocation.Trim & " " & hs.HSName.Trim = hs1.HSLocation.Trim & " " & hs1.HSName.Trim) Then
                                                    existsalready = True
                                                    Exit For
                                                End If
                                            End If
                                        End If
                                    Next

                                    'Check our exists flag previously set for our location + name checking
                                    If existsalready = False Then
                                        If SyvoNia.Global_Vars.bLocationFirst Then
                                            sname = hs.HSLocation2 & " " & hs.HSName
                                        Else
                                            sname = hs.HSLocation & " " & hs.HSName
                                        End If
                                    Else
                                        If SyvoNia.Global_Vars.bLocationFirst Then
                                            sname = hs.HSLocation & " " & hs.HSLocation2 & " " & hs.HSName
                                        Else
                                            sname = hs.HSLocation2 & " " & hs.HSLocation & " " & hs.HSName
                                        End If
                                    End If
                                End If
                            End If

                            'Set our location now for the description
                            If SyvoNia.Global_Vars.bLocationFirst Then
                                slocation = hs.HSLocation & " " & hs.HSLocation2
                            Else
                                slocation = hs.HSLocation2 & " " & hs.HSLocation
                            End If

                            'At this point we have a unique device name
                            det = New DiscoveredAppliance
                            det.applianceId = hs.HSRef.ToString
                            det.manufacturerName = "HomeSeer"
                            det.modelName = "None"
                            ' A device whose chosen name ends up empty, for example a blank name
                            ' and no voice command, is skipped.
                            If sname = "" Then
                                Continue For
                            End If
                            det.friendlyName = sname ' shorter is better than longer
                            det.friendlyDescription = hs.HSName & " in " & slocation & ", connected via HomeSeer"

                            If hs.InvalidValue = True Then
                                det.isReachable = False
                            Else
                                det.isReachable = True
                            End If

                            det.additionalApplianceDetails.fullApplianceId = hs.HSRef.ToString
                            ' Thermostat roots get only the three temperature actions, and val
                            ' stays True from the checks above, so they are always added.
                            If heatandcool = True Then
                                det.actions.Add("incrementTargetTemperature")
                                det.actions.Add("decrementTargetTemperature")
                                det.actions.Add("setTargetTemperature")
                            Else

                                'Check against the connected devices
                                CC = CAPIGetAllControls(hs, True)
                                val = False
                                For Each dcAPI In CC
                                    ' Note; Alexa app only supports single color lights ATM
                                    If dcAPI.ControlUse = ePairControlUse._On Or dcAPI.ControlUse = ePairControlUse._Off Or dcAPI.ControlUse = ePairControlUse._Dim Or dcAPI.ControlUse = ePairControlUse._ThermFanAuto Or dcAPI.ControlUse = ePairControlUse._ThermFanOn Or dcAPI.ControlUse = ePairControlUse._HeatSetPoint Or dcAPI.ControlUse = ePairControlUse._CoolSetPoint Then
                                        ' val becomes True at the first control with one of the
                                        ' listed uses and is not reset inside the loop. Later
                                        ' controls are still sorted by the Select below, where
                                        ' unlisted uses add nothing.
                                        val = True  ' CanPowerOn
                                    End If
                                    If val Then
                                        Select Case dcAPI.ControlUse
                                            Case ePairControlUse._On
                                                ' The Contains checks add each action once, even
                                                ' when several controls share a use, such as two on
                                                ' pairs or on plus fan-on.
                                                If Not det.actions.Contains("turnOn") Then
                                                    det.actions.Add("turnOn")
                                                End If
                                            Case ePairControlUse._Off
                                                If Not det.actions.Contains("turnOff") Then
                                                    det.actions.Add("turnOff")
                                                End If
                                            Case ePairControlUse._Dim
                                                ' The three percentage actions are added together,
                                                ' guarded by setPercentage alone.
                                                If Not det.actions.Contains("setPercentage") Then
                                                    det.actions.Add("setPercentage")
                                                    det.actions.Add("incrementPercentage")
                                                    det.actions.Add("decrementPercentage")
                                                End If
                                            Case ePairControlUse._HeatSetPoint, ePairControlUse._CoolSetPoint
                                                If Not det.actions.Contains("incrementTargetTemperature") Then
                                                    det.actions.Add("incrementTargetTemperature")
                                                    det.actions.Add("decrementTargetTemperature")
                                                    det.actions.Add("setTargetTemperature")
                                                End If
                                            Case ePairControlUse._ThermFanAuto
                                                If Not det.actions.Contains("turnOff") Then
                                                    det.actions.Add("turnOff")
                                                End If
                                            Case ePairControlUse._ThermFanOn
                                                If Not det.actions.Contains("turnOn") Then
                                                    det.actions.Add("turnOn")
                                                End If
                                        End Select
                                    Else
                                        Dim iii As Integer = 0
                                    End If
                                Next
                            End If

                            'If we got actions, lets add them
                            'Add device if still valid...
                            If val = True Then
                                ' Devices with none of the listed control uses are left out of the
                                ' reply.
                                DD.payload.discoveredAppliances.Add(det)
                            End If
                        Else
                            Dim i As Integer = 0
                        End If
                    End If
                Catch ex As Exception

                End Try
            Next

            'Build our header information
            DD.header.messageId = Guid.NewGuid.ToString
            ' These fixed header values make up the discovery response envelope; messageId is a
            ' fresh GUID for each reply.
            DD.header.name = "DiscoverAppliancesResponse"
            DD.header.namespace = "Alexa.ConnectedHome.Discovery"
            DD.header.payloadVersion = "2"

            'Serialize our results
            result = New JavaScriptSerializer().Serialize(DD)

        Catch ex As Exception
            WriteMon("Error", "Problem serializing data for JSON request (Echo discovery): " & " " & ex.Message)
            Return "{ ""Response"":""Error, getting device control"" }"
        End Try

        Return result

    End Function

    ''' <summary>
    ''' Returns every category in gCategories with Response "ok"; an exception gives an error reply
    ''' carrying its message.
    ''' </summary>
    Public Shared Function JSONGetCategories() As String
        Dim catlist As New CategoryList
        Dim result As String = ""
        Try
            Dim val As KeyValuePair(Of String, clsCategoryManager.category)
            For Each val In gCategories.AllCategories
                Dim cat As clsCategoryManager.category = val.Value
                catlist.Categories.Add(cat)
            Next
            catlist.Response = "ok"
            result = New JavaScriptSerializer().Serialize(catlist)
            Return result
        Catch ex As Exception
            Return "{ ""Response"":""Error, Exception: " & ex.Message & """ }"
        End Try
    End Function

    ''' <summary>
    ''' Parses with the invariant culture first, so "21.5" works on every system. On a format error
    ''' it retries with the current culture, which reads "21,5" where the comma is the decimal mark,
    ''' and logs a deprecation notice when PluginDebug is on. Nothing returns 0, and text that
    ''' neither culture can read throws from the retry.
    ''' </summary>
    Private Shared Function ParseDouble(ByVal value As String) As Double
        If value Is Nothing Then
            Return 0
        End If
        Try
            Dim val As Double = Double.Parse(value, Globalization.NumberStyles.Float, Globalization.CultureInfo.InvariantCulture.NumberFormat)
            Return val
        Catch ex As FormatException
            'One thing that is probably going to be annoying, the javascript API has historically used a "," as the decimal point
            'but the rest of the world everywhere else uses a "." as the decimal point, so ... we will deprecate the "," use here
            Dim val As Double = Double.Parse(value)
            If PluginDebug Then WriteMon(ELogType.Error, "HomeSeer", "The JSON API expects numbers to be formatted using the invariant culture. Using ',' for decimal separators is deprecated and should be switched to '.'")
            Return val
        End Try
    End Function

    ''' <summary>
    ''' Reply shape for JSONGetDeviceInformation; Name and Version are fixed labels written with
    ''' every reply.
    ''' </summary>
    <Serializable>
    Public Class DeviceInformation
        Public Name As String = "Device Information"
        Public Version As String = "1.0"
        Public Count As Integer
        Public TimeLastDeviceAdded As Date
        Public TimeLastDeviceRemoved As Date
    End Class

    ''' <summary>
    ''' Header of the discovery envelope. [namespace] is bracketed because Namespace is a VB
    ''' keyword, and it serializes as "namespace".
    ''' </summary>
    Public Class Header
        Public Property messageId As String
        Public Property [namespace] As String
        Public Property name As String
        Public Property payloadVersion As String
    End Class

    Public Class AdditionalApplianceDetails
        Public Property fullApplianceId As String = ""
    End Class

    ''' <summary>
    ''' One appliance entry in the discovery payload. version stays "0", and isReachable starts True
    ''' until JSONEchoDiscovery sets it from InvalidValue.
    ''' </summary>
    Public Class DiscoveredAppliance
        Public Property applianceId As String = ""
        Public Property manufacturerName As String = ""
        Public Property modelName As String = ""
        Public Property version As String = "0"
        Public Property friendlyName As String = ""
        Public Property friendlyDescription As String = ""
        Public Property isReachable As Boolean = True
        ''' <summary>
        ''' actions and additionalApplianceDetails are created with the object, so JSONEchoDiscovery
        ''' can add to them without any Nothing checks.
        ''' </summary>
        Public Property actions As New List(Of String)
        Public Property additionalApplianceDetails As New clsJSON.AdditionalApplianceDetails
    End Class

    Public Class Payload
        Public Property discoveredAppliances As New List(Of clsJSON.DiscoveredAppliance)
    End Class

    ''' <summary>
    ''' Top-level discovery reply. Header and payload are created with the object so
    ''' JSONEchoDiscovery can fill them in place before serializing.
    ''' </summary>
    Public Class DiscoveredDevices
        Public Property header As New clsJSON.Header
        Public Property payload As New clsJSON.Payload
    End Class

    ''' <summary>
    ''' Reply shape for JSONGetCategories; Response is set to "ok" only after every category has
    ''' been copied in.
    ''' </summary>
    <Serializable>
    Friend Class CategoryList
        Public Response As String = ""
        Public Property Categories As New List(Of clsCategoryManager.category)
    End Class

End Class
End Namespace
