Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Threading
Imports SyvoNia

Namespace Scheduler.VELBEVAN
    ''' <summary>
    ''' The IP cameras found on the network. Cameras announce themselves as JSON (the
    ''' AmcrestDiscover form) in UDP datagrams on the CameraDiscoveryPort of velbeVan.ini; their
    ''' credentials and options are kept in its [Cameras] section under the camera's MAC.
    ''' </summary>
    <System.Reflection.Obfuscation(Exclude:=True, ApplyToMembers:=True)>
    Public Class FoscamFinder

        ''' <summary>
        ''' AddCamera matches the announced vendor text against these names, ignoring case. A vendor
        ''' that is not listed becomes UNKNOWN.
        ''' </summary>
        Public Enum CameraTypes
            UNKNOWN = 0
            FOSCAM = 1
            AMCREST = 2
            VSTARCAM = 3
            HOMESEER = 4
            REOLINKDUO = 5
            MANUAL = 6
        End Enum

        ''' <summary>
        ''' GetURLPan sends the lower-cased name as the URL path. For example, PAN_LEFT_START
        ''' becomes /pan_left_start.
        ''' </summary>
        Public Enum PanCommand
            PAN_UP_START = 1
            PAN_UP_STOP = 2
            PAN_DOWN_START = 3
            PAN_DOWN_STOP = 4
            PAN_LEFT_START = 5
            PAN_LEFT_STOP = 6
            PAN_RIGHT_START = 7
            PAN_RIGHT_STOP = 8
        End Enum

        ' The actions callers ask for; each one is sent as the PanCommand of the same name.
        Public Enum CameraActions
            ''' <summary>
            ''' The values equal PanCommand's, because PanCamera converts with CType by number.
            ''' Renumbering either enum alone would send the wrong command.
            ''' </summary>
            PAN_UP_START = 1
            PAN_UP_STOP = 2
            PAN_DOWN_START = 3
            PAN_DOWN_STOP = 4
            PAN_LEFT_START = 5
            PAN_LEFT_STOP = 6
            PAN_RIGHT_START = 7
            PAN_RIGHT_STOP = 8
        End Enum

        ''' <summary>
        ''' CaptureVideo writes VIDEO. No shown code writes BACKUP.
        ''' </summary>
        Public Enum FileTypes
            VIDEO = 1
            BACKUP = 2
        End Enum

        Public Enum BackupTypes
            DATA = 1
        End Enum

        ''' <summary>
        ''' The JSON file written beside a recording (html/captures) or a backup zip.
        ''' </summary>
        <Serializable()>
        Public Class FileDesc
            ''' <summary>
            ''' CaptureVideo sets this to CamID_yyyyMMdd_HHmmss.mp4. The .jpg and .json files beside
            ''' the recording share that stem.
            ''' </summary>
            Public Filename As String
            Public FileType As FileTypes
            Public BackupType As BackupTypes
            Public BackupDate As Date
            Public StartTime As Date
            Public Duration As Integer
            Public CamName As String
            Public CamID As String
            Public Reason As String
            ''' <summary>
            ''' CaptureVideo leaves LicenseID, md5sum, BackupType and BackupDate at their defaults.
            ''' </summary>
            Public LicenseID As String
            Public md5sum As String
            Public FileSize As Long
        End Class

        Public Class CamDesc
            Public CamName As String = ""
            ''' <summary>
            ''' For a discovered camera, this is the trimmed MAC, which is also its key in CamList
            ''' and its CamID.
            ''' </summary>
            Public CamMAC As String = ""
            Public CamID As String = ""
            Public CamModel As CameraTypes = CameraTypes.UNKNOWN
            Public CamModelSpecific As String = ""
            ''' <summary>
            ''' This holds "host:port". GetURL and GetURLPan put it straight after the scheme and
            ''' credentials.
            ''' </summary>
            Public CamIPAdd As String = ""
            Public CamURL As String = ""
            ''' <summary>
            ''' GetMJPEGImage, CreateSnapshotFileUsingRTSP and CaptureVideo read this. AddCamera
            ''' never fills it, so for a discovered camera CaptureVideo falls back to CamURL.
            ''' </summary>
            Public CamURLStream As String = ""
            ''' <summary>
            ''' PanURL returns these stored addresses, which PanCamera uses for manual cameras.
            ''' Discovered cameras get theirs built by GetURLPan instead.
            ''' </summary>
            Public CamURLPanUpStart As String = ""
            Public CamURLPanUpStop As String = ""
            Public CamURLPanDownStart As String = ""
            Public CamURLPanDownStop As String = ""
            Public CamURLPanLeftStart As String = ""
            Public CamURLPanLeftStop As String = ""
            Public CamURLPanRightStart As String = ""
            Public CamURLPanRightStop As String = ""
            Public CamHasMJPEGStream As Boolean
            Public CamUseFFMPEGForSnapshot As Boolean
            ''' <summary>
            ''' AddCamera reads this from the pantiltsupport_MAC setting, defaulting to True. When
            ''' it is False, GetURLPan returns "".
            ''' </summary>
            Public CamSupportsPanTilt As Boolean
            Public MyHSCam As Boolean

            ''' <summary>
            ''' The reader is created on the first GetMJPEGImage call and kept for the camera's
            ''' lifetime. Each client fetches frames under its own client_name.
            ''' </summary>
            Private StreamReader As SyvoNia.IpCamControllerH264

            Public Function PanURL(ByVal cmd As PanCommand) As String
                ' A value outside the eight commands falls through to "", which PanCamera treats
                ' as failure.
                Select Case cmd
                    Case PanCommand.PAN_UP_START : Return CamURLPanUpStart
                    Case PanCommand.PAN_UP_STOP : Return CamURLPanUpStop
                    Case PanCommand.PAN_DOWN_START : Return CamURLPanDownStart
                    Case PanCommand.PAN_DOWN_STOP : Return CamURLPanDownStop
                    Case PanCommand.PAN_LEFT_START : Return CamURLPanLeftStart
                    Case PanCommand.PAN_LEFT_STOP : Return CamURLPanLeftStop
                    Case PanCommand.PAN_RIGHT_START : Return CamURLPanRightStart
                    Case PanCommand.PAN_RIGHT_STOP : Return CamURLPanRightStop
                End Select
                Return ""
            End Function

            ''' <summary>
            ''' The latest frame of the camera's stream as JPEG bytes; the stream is opened on the
            ''' first call and waited for up to 10 seconds. Nothing when no frame came.
            ''' </summary>
            Public Function GetMJPEGImage(ByVal client_name As String, ByVal width As Integer, ByVal height As Integer) As Byte()
                Try
                    ' The reader is opened lazily and reused, so only the first call pays for the
                    ' setup.
                    If StreamReader Is Nothing Then
                        StreamReader = New SyvoNia.IpCamControllerH264(CamURLStream, "", "", SyvoNia.IpCamControllerH264.camtype.MANUAL, CameraTypes.MANUAL, CInt(Val(hres)), CInt(Val(vres)))
                    End If
                    ' StopStream leaves the reader in place, so this check starts it again on the
                    ' next request.
                    If Not StreamReader.Running Then StreamReader.StartProcessing()
                    ' The loop waits 100 times 100 ms, which is 10 seconds at most, and returns as
                    ' soon as this client has a frame ready.
                    For i As Integer = 1 To 100
                        If StreamReader.ImageIsReady(client_name) Then Return StreamReader.GetImageBytes(client_name)
                        Thread.Sleep(100)
                    Next
                Catch ex As Exception
                    WriteDebug("Error reading camera stream " & CamName & ": " & ex.Message)
                End Try
                ' Nothing is returned both on timeout and after an exception; the error is only
                ' written to the debug log.
                Return Nothing
            End Function

            ''' <summary>
            ''' Writes one frame of the stream to html/snapshots/imagefile with ffmpeg.
            ''' </summary>
            Public Sub CreateSnapshotFileUsingRTSP(ByVal imagefile As String)
                ' The -y option overwrites an older file of the same name. The 20-second limit
                ' bounds a camera that never sends a frame, and the ffmpeg result is not checked.
                RunFFMpeg("-y -i """ & CamURLStream & """ -frames:v 1 """ & FixPath(gExePath & "\html\snapshots\" & imagefile) & """", 20000)
            End Sub

            Friend Sub StopStream()
                ' This stops the reader but keeps it, so GetMJPEGImage can start it again.
                If StreamReader IsNot Nothing Then StreamReader.StopProcessing()
            End Sub
        End Class

        ''' <summary>
        ''' The list is keyed by trimmed MAC. The Synchronized wrapper makes single calls atomic,
        ''' while a full enumeration still needs a lock on SyncRoot, as FindCamera takes.
        ''' </summary>
        Public CamList As SortedList = SortedList.Synchronized(New SortedList)

        Private DiscoverSocket As UdpClient
        Private DiscoverThread As Thread

        Public ReadOnly Property Running As Boolean
            Get
                ' A non-null socket is the running flag. Shutdown clears it, and that same change
                ' ends the listening loop.
                Return DiscoverSocket IsNot Nothing
            End Get
        End Property

        ''' <summary>
        ''' Starts listening for camera announcements.
        ''' </summary>
        Public Sub init()
            If Running Then Exit Sub
            Try
                ' Val turns text that is not a number into 0. Port 0 lets the system pick a free
                ' port, while the default setting gives 10201.
                Dim port As Integer = CInt(Val(GetSettingWithFile("", "Settings", "CameraDiscoveryPort", "10201", "velbeVan.ini")))
                DiscoverSocket = New UdpClient(New IPEndPoint(IPAddress.Any, port))
                DiscoverThread = New Thread(AddressOf DiscoverProc)
                ' As a background thread, the listener does not keep the process alive at exit.
                DiscoverThread.IsBackground = True
                DiscoverThread.Name = "Camera Discovery"
                DiscoverThread.Start()
            Catch ex As Exception
                ' Clearing the socket leaves Running False, so a later init call can try again.
                DiscoverSocket = Nothing
                WriteMon("HSTouch Server", "Camera discovery not started: " & ex.Message, "", 0, "HomeSeer", 0, True, 0, 0)
            End Try
        End Sub

        Public Sub Shutdown()
            Try
                ' Closing the socket makes a blocked Receive throw, which ends DiscoverProc. The
                ' empty Catch ignores a failure to close.
                If DiscoverSocket IsNot Nothing Then DiscoverSocket.Close()
            Catch
            End Try
            ' DiscoverProc compares its own copy against this field, so the loop also stops on its
            ' next pass even if no exception is raised.
            DiscoverSocket = Nothing
            For Each de As DictionaryEntry In CamList
                CType(de.Value, CamDesc).StopStream()
            Next
        End Sub

        Private Sub DiscoverProc()
            ' The thread keeps the socket it was started with. If init runs again after Shutdown,
            ' the old thread sees a different field and exits instead of sharing the new socket.
            Dim sock As UdpClient = DiscoverSocket
            Do While sock Is DiscoverSocket
                Try
                    Dim remote As New IPEndPoint(IPAddress.Any, 0)
                    ' Receive blocks until a datagram arrives and fills remote with the sender,
                    ' whose address AddCamera uses when the announcement carries none.
                    Dim data() As Byte = sock.Receive(remote)
                    ' The datagram is read as UTF-8 JSON. Malformed text throws, the general Catch
                    ' logs it, and the loop goes on listening.
                    Dim ad As AmcrestDiscover = Newtonsoft.Json.JsonConvert.DeserializeObject(Of AmcrestDiscover)(Text.Encoding.UTF8.GetString(data))
                    ' Announcements without a MAC are dropped, since the MAC is the key of every
                    ' camera entry.
                    If ad IsNot Nothing AndAlso Not String.IsNullOrEmpty(ad.mac) Then AddCamera(ad, remote.Address.ToString)
                Catch ex As SocketException
                    ' A socket error or a disposed socket ends the thread. Any other error only
                    ' skips that one datagram.
                    Exit Do
                Catch ex As ObjectDisposedException
                    Exit Do
                Catch ex As Exception
                    WriteDebug("Bad camera announcement: " & ex.Message)
                End Try
            Loop
        End Sub

        ''' <summary>
        ''' Adds or refreshes a camera from its announcement. A camera keeps the name given to it
        ''' (CameraName saved as name_MAC), else it takes the announced machine name.
        ''' </summary>
        Friend Function AddCamera(ByVal ad As AmcrestDiscover, ByVal fromIP As String) As CamDesc
            ' A repeated announcement from the same trimmed MAC updates the same entry rather than
            ' adding a second one.
            Dim mac As String = ad.mac.Trim
            Dim info As DeviceInfo = If(ad.params Is Nothing, Nothing, ad.params.deviceInfo)
            Dim cd As CamDesc = TryCast(CamList(mac), CamDesc)
            ' An existing CamDesc is updated in place, so holders of the object, and its open
            ' stream reader, stay valid.
            If cd Is Nothing Then cd = New CamDesc
            cd.CamMAC = mac
            cd.CamID = mac
            Dim ip As String = fromIP
            Dim port As Integer = 80
            If info IsNot Nothing Then
                ' An address given in the announcement wins over the sender's address.
                If info.IPv4Address IsNot Nothing AndAlso Not String.IsNullOrEmpty(info.IPv4Address.IPAddress) Then ip = info.IPv4Address.IPAddress
                ' The port defaults to 80. A camera announced from address A with HttpPort 8080
                ' gets CamIPAdd "A:8080"; one with no deviceInfo gets "A:80".
                If info.HttpPort > 0 Then port = info.HttpPort
                cd.CamModelSpecific = info.DeviceType
                ' TryParse ignores case and also accepts numbers, so "amcrest" and "2" both give
                ' AMCREST. Any other text sets UNKNOWN.
                If Not [Enum].TryParse(Of CameraTypes)(If(info.Vendor, "").Trim, True, cd.CamModel) Then cd.CamModel = CameraTypes.UNKNOWN
            End If
            cd.CamIPAdd = ip & ":" & port.ToString
            ' The saved name_MAC setting wins. Without it, the camera takes the announced
            ' MachineName, or else the MAC itself.
            cd.CamName = GetSettingWithFile("", "Cameras", "name_" & mac, If(info Is Nothing OrElse String.IsNullOrEmpty(info.MachineName), mac, info.MachineName), "velbeVan.ini")
            cd.CamURL = "http://" & cd.CamIPAdd & "/snapshot.jpg"
            ' CBool throws on setting text that is not a Boolean. That exception leaves AddCamera
            ' before the camera is stored, and DiscoverProc logs it.
            cd.CamSupportsPanTilt = CBool(GetSettingWithFile("", "Cameras", "pantiltsupport_" & mac, "True", "velbeVan.ini"))
            ' The entry is stored last, so a camera whose setup threw above is never added or
            ' refreshed.
            CamList(mac) = cd
            Return cd
        End Function

        Private Function Credentials(ByVal cd As CamDesc) As String
            ' The user and the password are each looked up by MAC first and then by camera name,
            ' independently of each other.
            Dim user As String = GetSettingWithFile("", "Cameras", "user_" & cd.CamMAC, "", "velbeVan.ini")
            If user = "" Then user = GetSettingWithFile("", "Cameras", "user_" & cd.CamName, "", "velbeVan.ini")
            Dim pass As String = GetSettingWithFile("", "Cameras", "pass_" & cd.CamMAC, "", "velbeVan.ini")
            If pass = "" Then pass = GetSettingWithFile("", "Cameras", "pass_" & cd.CamName, "", "velbeVan.ini")
            ' Without a user name, no credentials are added even if a password is saved.
            If user = "" Then Return ""
            ' Both parts are percent-escaped, so a user such as a@b becomes a%40b. The final @
            ' stays the only separator before the host.
            Return Uri.EscapeDataString(user) & ":" & Uri.EscapeDataString(pass) & "@"
        End Function

        ''' <summary>
        ''' The snapshot address with the saved credentials. A channel (0, 1 for a dual-lens
        ''' camera) is passed on as channel=N; -1 or 0 adds none.
        ''' </summary>
        Public Function GetURL(ByVal cd As CamDesc, Optional ByVal channel As Integer = 0) As String
            If cd Is Nothing Then Return ""
            Dim url As String = cd.CamURL.Replace("://", "://" & Credentials(cd))
            ' Channel 1 on the default URL gives ".../snapshot.jpg?channel=1". An address that
            ' already has a query gets "&channel=1" instead.
            If channel > 0 Then url &= If(url.Contains("?"), "&", "?") & "channel=" & channel.ToString
            Return url
        End Function

        Public Function GetURLPan(ByVal name As String, ByVal cmd As PanCommand, ByVal WithCredentials As Boolean, Optional ByVal mac As String = "") As String
            ' The MAC is tried first, because names can repeat. The name is only the fallback.
            Dim cd As CamDesc = FindCamera(mac)
            If cd Is Nothing Then cd = FindCamera(name)
            If cd Is Nothing OrElse Not cd.CamSupportsPanTilt Then Return ""
            Return "http://" & If(WithCredentials, Credentials(cd), "") & cd.CamIPAdd & "/" & cmd.ToString.ToLower
        End Function

        ''' <summary>
        ''' MACs are compared exactly, names without regard to case. The lock keeps other threads
        ''' from changing the list during the scan.
        ''' </summary>
        Private Function FindCamera(ByVal id As String) As CamDesc
            If String.IsNullOrEmpty(id) Then Return Nothing
            SyncLock CamList.SyncRoot
                For Each de As DictionaryEntry In CamList
                    Dim cd As CamDesc = de.Value
                    ' When several cameras match, the first one in key (MAC) order wins.
                    If cd.CamMAC = id OrElse cd.CamName.ToLower = id.ToLower Then Return cd
                Next
            End SyncLock
            Return Nothing
        End Function

        Public Function CameraName(ByVal id As String) As String
            Dim cd As CamDesc = FindCamera(id)
            ' Cameras not found by discovery are looked up among the manually added ones.
            If cd Is Nothing AndAlso HST_Server IsNot Nothing Then cd = HST_Server.ManualCameraAccess.FindCamera(id)
            If cd Is Nothing Then Return ""
            Return cd.CamName
        End Function

        Public Function RemoveCamera(ByVal id As String) As Boolean
            Dim cd As CamDesc = FindCamera(id)
            If cd Is Nothing Then Return False
            ' The stream is stopped before the entry leaves the list, so no reader keeps running
            ' for a camera that is no longer listed.
            cd.StopStream()
            CamList.Remove(cd.CamMAC)
            Return True
        End Function

        ''' <summary>
        ''' Sends a pan command to a discovered camera (by MAC) or a manual one (by its ID).
        ''' False when the camera is unknown, has no address for the command, or did not answer.
        ''' </summary>
        Public Function PanCamera(ByVal action As CameraActions, ByVal id As String) As Boolean
            Dim url As String
            Dim cd As CamDesc = FindCamera(id)
            If cd IsNot Nothing Then
                ' A discovered camera's pan address is built from its stored address, with
                ' credentials included.
                url = GetURLPan(cd.CamName, CType(action, PanCommand), True, cd.CamMAC)
            Else
                cd = If(HST_Server Is Nothing, Nothing, HST_Server.ManualCameraAccess.FindCamera(id))
                If cd Is Nothing Then Return False
                ' A manual camera's stored URL for the command is used exactly as entered.
                url = cd.PanURL(CType(action, PanCommand))
            End If
            If url = "" Then Return False
            ' Success only means the download returned data; the camera's reply is not examined.
            Return New HSTServer.MyWebDownloadFile().DownloadData(url) IsNot Nothing
        End Function

        ''' <summary>
        ''' The touch clients' form: an action name such as pan_up_start, or upstart as the web
        ''' page sends it.
        ''' </summary>
        Public Function PanCamera(ByVal action As String, ByVal id As String) As Boolean
            Dim a As CameraActions
            If action Is Nothing Then Return False
            ' Underscores and "pan" are removed after lower-casing. Both "PAN_UP_START" and
            ' "upstart" become "upstart".
            action = action.Trim.ToLower.Replace("_", "").Replace("pan", "")
            For Each a In [Enum].GetValues(GetType(CameraActions))
                ' Each enum name is normalized the same way. The first match calls the typed
                ' overload; no match returns False.
                If a.ToString.ToLower.Replace("_", "").Replace("pan", "") = action Then Return PanCamera(a, id)
            Next
            Return False
        End Function

        ''' <summary>
        ''' Records seconds of the camera's stream to html/captures (an .mp4 with its FileDesc
        ''' .json beside it) on a worker thread.
        ''' </summary>
        Public Sub StartVideoCapture(ByVal camid As String, ByVal seconds As Integer, ByVal reason As String)
            Dim cd As CamDesc = FindCamera(camid)
            ' Manual cameras are tried when discovery does not know the id.
            If cd Is Nothing AndAlso HST_Server IsNot Nothing Then cd = HST_Server.ManualCameraAccess.FindCamera(camid)
            If cd Is Nothing Then
                WriteMon("Warning", "Video capture requested for an unknown camera: " & camid, "", 0, "HomeSeer", 0, True, 0, 0)
                Exit Sub
            End If
            ' The recording runs on its own background thread, so the caller returns at once. Any
            ' error is reported by CaptureVideo.
            Dim th As New Thread(Sub() CaptureVideo(cd, seconds, reason))
            th.IsBackground = True
            th.Start()
        End Sub

        Private Sub CaptureVideo(ByVal cd As CamDesc, ByVal seconds As Integer, ByVal reason As String)
            Try
                Dim fd As New FileDesc
                ' One timestamp supplies both StartTime and the file name, so the two always agree
                ' to the second.
                fd.StartTime = Now
                fd.Filename = cd.CamID & "_" & fd.StartTime.ToString("yyyyMMdd_HHmmss") & ".mp4"
                fd.FileType = FileTypes.VIDEO
                fd.Duration = seconds
                fd.CamName = cd.CamName
                fd.CamID = cd.CamID
                fd.Reason = reason
                Dim dir As String = FixPath(gExePath & "\html\captures\")
                ' CreateDirectory does nothing when the folder already exists.
                Directory.CreateDirectory(dir)
                Dim src As String = If(cd.CamURLStream <> "", cd.CamURLStream, cd.CamURL)
                ' The time limit is the clip length plus 30 seconds; a 60-second clip gets 90000
                ' ms. On failure or timeout, no thumbnail or .json is written.
                If Not RunFFMpeg("-y -i """ & src & """ -t " & seconds.ToString & " """ & dir & fd.Filename & """", (seconds + 30) * 1000) Then Exit Sub
                ' The thumbnail is the first frame of the finished .mp4. Its result is not
                ' checked.
                RunFFMpeg("-y -i """ & dir & fd.Filename & """ -frames:v 1 """ & dir & fd.Filename.Replace(".mp4", ".jpg") & """", 20000)
                fd.FileSize = New FileInfo(dir & fd.Filename).Length
                ' The .json is written last, so its presence marks a recording that finished and
                ' has a known size.
                File.WriteAllText(dir & fd.Filename.Replace(".mp4", ".json"), Newtonsoft.Json.JsonConvert.SerializeObject(fd))
            Catch ex As Exception
                WriteMon("Error", "Recording video from camera " & cd.CamName & ": " & ex.Message, "", 0, "HomeSeer", 0, True, 0, 0)
            End Try
        End Sub

        Friend Shared Function RunFFMpeg(ByVal args As String, ByVal timeout As Integer) As Boolean
            Try
                ' The option -loglevel error is put before the caller's arguments, and ffmpeg is
                ' started by its bare name.
                Dim psi As New ProcessStartInfo("ffmpeg", "-loglevel error " & args)
                psi.UseShellExecute = False
                psi.RedirectStandardError = True
                Using p As Process = Process.Start(psi)
                    ' Reading stderr asynchronously drains the pipe so that ffmpeg cannot block on
                    ' a full buffer. The text itself is not used.
                    p.StandardError.ReadToEndAsync()
                    If Not p.WaitForExit(timeout) Then
                        ' A run that is still going at the time limit is killed and reported as
                        ' failed.
                        p.Kill()
                        Return False
                    End If
                    ' Only exit code 0 counts as success.
                    Return p.ExitCode = 0
                End Using
            Catch ex As Exception
                WriteDebug("ffmpeg failed: " & ex.Message)
                ' A failure to start ffmpeg, for example when it cannot be found, returns False
                ' instead of throwing.
                Return False
            End Try
        End Function

    End Class
End Namespace
