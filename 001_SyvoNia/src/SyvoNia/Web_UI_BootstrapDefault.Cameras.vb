Imports System.Web
Imports HomeSeerAPI
Imports Scheduler
Imports Newtonsoft.Json
Imports System.IO
Imports System.Web.UI.WebControls
Imports NullFX.CRC
Imports Newtonsoft.Json.Linq
Imports Scheduler.Web_UI_BootstrapDefault
Imports HomeSeerAPI.Strings
Imports System.Math

Namespace SyvoNia

    Partial Public Class Web_UI_BootstrapDefault
        Inherits Scheduler.PageBuilderAndMenu.clsPageBuilder

        ''' <summary>
        ''' Resolves both paths to absolute form, which collapses ".." segments, and checks that the
        ''' candidate starts with the base plus a trailing separator. Because of that separator, a
        ''' sibling such as "captures2" does not match "captures". The comparison ignores case
        ''' unless the separator is "/". For example, base C:\app\html\captures with candidate
        ''' C:\app\html\captures\..\x.mp4 resolves to C:\app\html\x.mp4, which returns False.
        ''' </summary>
        Private Function IsInsideFolder(ByVal baseDir As String, ByVal candidate As String) As Boolean
            Dim root As String = Path.GetFullPath(baseDir)
            If Not root.EndsWith(Path.DirectorySeparatorChar.ToString()) Then root &= Path.DirectorySeparatorChar
            Dim full As String = Path.GetFullPath(candidate)
            Dim cmp As StringComparison = If(Path.DirectorySeparatorChar = "/"c, StringComparison.Ordinal, StringComparison.OrdinalIgnoreCase)
            Return full.StartsWith(root, cmp)
        End Function

        ''' <summary>
        ''' Handles camera page posts by their "action" value. Results go back either through
        ''' pageCommands (popups, refresh, navigation) or through divToUpdate (HTML fragments keyed
        ''' by element id).
        ''' </summary>
        Private Sub CamerasPost(ByRef state As StateObject, ByVal querystring As String)
            Dim parts As System.Collections.Specialized.NameValueCollection = Nothing

            parts = HttpUtility.ParseQueryString(querystring)

            Dim action As String = parts("action")

            Select Case action
                Case "add_camera_to_dashboard"
                    Dim user_dash_id As Integer = 0
                    Dim new_dash_name As String = ""
                    ' A new dashboard name takes precedence over select_dashboard. If NewDashboard
                    ' returns an error string, the whole request stops. If it throws, only a
                    ' warning is shown and processing continues with an empty dashboard name.
                    If Not StringIsNullOrEmpty(parts("new_dashboard")) Then
                        Try
                            Dim err = gDashboardManager.GetUserDashboards(GetUserID(functions.user)).NewDashboard(parts("new_dashboard"))
                            If err <> "" Then
                                pageCommands.Add("popwarningmessage", err)
                                Exit Sub
                            End If
                            new_dash_name = parts("new_dashboard")
                        Catch ex As Exception
                            pageCommands.Add("popwarningmessage", "Unable to create new dashboard: " & ex.Message)
                        End Try
                    ElseIf Not StringIsNullOrEmpty(parts("select_dashboard")) Then
                        new_dash_name = parts("select_dashboard")
                    End If

                    ' The camera is added only when a camera id was posted. REFRESH is queued on
                    ' every path that reaches the end of this branch.
                    If Not StringIsNullOrEmpty(parts("add_to_dash_camera_id")) Then
                        Dim camid As String = parts("add_to_dash_camera_id")
                        Try
                            gDashboardManager.GetUserDashboards(GetUserID(functions.user)).AddCameraToDashboard(camid, new_dash_name)
                            pageCommands.Add("popsuccessmessage", "Camera added to dashboard successfully.")
                        Catch ex As Exception
                            pageCommands.Add("popwarningmessage", "Unable to add camera to dashboard: " & ex.Message)
                        End Try
                    End If
                    pageCommands.Add("REFRESH", "TRUE")
                Case "record"
                    Try
                        ' Recording needs local saving or uploading enabled. It starts a fixed
                        ' 10-second capture on the camera named by camid.
                        If gKeepRecordings = False And gUploadRecordings = False Then
                            divToUpdate.Add("message", "Cannot record, enable 'Save Recordings Locally' in Setup")
                        Else
                            HST_Server.FoscamAccess.StartVideoCapture(parts("camid"), 10, "From Camera View")
                            divToUpdate.Add("message", "10 Second Recording Started...")
                        End If
                    Catch ex As Exception
                        divToUpdate.Add("message", "Unable to start recording: " & ex.Message)
                    End Try

                Case "pan", "panstop"
                    Try
                        ' Both pan and panstop pass the whole parameter set on, and any failure is
                        ' ignored without a message.
                        clsJSON.PanCamera(parts)
                    Catch ex As Exception
                    End Try

                Case "delete_video"
                    Try
                        ' The posted file name is appended to the captures folder. IsInsideFolder
                        ' rejects names that resolve outside it, such as ones using "..", and in
                        ' that case nothing is deleted and no message is shown. A failure deleting
                        ' the .mp4 ends the request.
                        Dim target As String = FixPath(gExePath & "\html\captures\" & parts("file"))
                        If IsInsideFolder(FixPath(gExePath & "\html\captures\"), target) Then
                            System.IO.File.Delete(target)
                        End If
                    Catch ex As Exception
                        pageCommands.Add("popwarningmessage", "Unable to delete video: " & ex.Message)
                        Exit Sub
                    End Try
                    Try
                        ' The companion .json and .jpg are found by replacing every ".mp4" in the
                        ' name, and failures deleting them are ignored.
                        Dim target As String = FixPath(gExePath & "\html\captures\" & parts("file").Replace(".mp4", ".json"))
                        If IsInsideFolder(FixPath(gExePath & "\html\captures\"), target) Then
                            System.IO.File.Delete(target)
                        End If
                    Catch ex As Exception
                    End Try
                    Try
                        Dim target As String = FixPath(gExePath & "\html\captures\" & parts("file").Replace(".mp4", ".jpg"))
                        If IsInsideFolder(FixPath(gExePath & "\html\captures\"), target) Then
                            System.IO.File.Delete(target)
                        End If
                    Catch ex As Exception
                    End Try
                    ' Clears the remembered video, then navigates back to the recordings tab for
                    ' the same date.
                    functions._video_to_play = ""
                    pageCommands.Add("newpage", "cameras.html?tab=recordings&viewdate=" & parts("date"))

                Case "apply_date"
                    Try
                        Dim d = parts("date")
                        ' An empty or missing date leaves the page as it is.
                        If Not StringIsNullOrEmpty(d) Then
                            pageCommands.Add("newpage", "cameras.html?tab=recordings&viewdate=" & d)
                        End If
                    Catch ex As Exception

                    End Try

                Case "play"
                    Dim video_to_play As String = parts("file")
                    Dim date_directory As String = parts("date")

                    ' The chosen file is remembered in functions._video_to_play and embedded in an
                    ' iframe served from /captures/, with the name HTML-encoded.
                    functions._video_to_play = video_to_play

                    divToUpdate.Add("video_to_play", "<iframe class='embed-responsive' src='/captures/" & HttpUtility.HtmlEncode(video_to_play) & "'></iframe>")

                Case "updatecam"
                    'setup variables
                    '   create cam objects to download images using camera http GET commands
                    '   download camera JPEG image and save to disk
                    '   resize the image if required
                    Dim CamWidth As Integer = 0
                    Dim CamHeight As Integer = 0
                    ' Width and height are optional. Convert.ToInt32 returns 0 for a missing
                    ' value, while a non-numeric value throws and keeps whatever was parsed before
                    ' it.
                    Try
                        CamWidth = Convert.ToInt32(parts("width"))
                        CamHeight = Convert.ToInt32(parts("height"))
                    Catch ex As Exception

                    End Try
                    Dim CamID As String = parts("camid")
                    Dim ChannelID As String = parts("channel")
                    ' A missing channel defaults to "0" through implicit conversion.
                    If StringIsNullOrEmpty(ChannelID) Then ChannelID = 0
                    Dim imagefile As String = ""
                    Dim mac As String = ""

                    ' camlock serialises the snapshot fetch and the resize. Requests for the same
                    ' camera write the same snapshot file and the same temp file name.
                    SyncLock camlock '--------------------------------------------------------

                        'Update camera image
                        If HST_Server IsNot Nothing Then
                            If HST_Server.FoscamAccess IsNot Nothing Then
                                Try
                                    'Foscam Snapshot
                                    If HST_Server.FoscamAccess.CamList.Count > 0 Then
                                        For Each entry As DictionaryEntry In HST_Server.FoscamAccess.CamList
                                            Dim camdesc As VELBEVAN.FoscamFinder.CamDesc = entry.Value
                                            ' Auto-discovered cameras match on the MAC alone or
                                            ' with a "_0"/"_1" suffix. The suffix stays in the
                                            ' image file name, so each channel gets its own
                                            ' snapshot. The first match ends the search.
                                            If camdesc.CamMAC = CamID Or camdesc.CamMAC & "_0" = CamID Or camdesc.CamMAC & "_1" = CamID Then
                                                imagefile = CamID & ".jpg"
                                                Dim b() As Byte
                                                ' With FFMPEG snapshots, the camera object writes
                                                ' the file itself and nothing is written here.
                                                ' Otherwise the bytes come from the MJPEG stream or
                                                ' from an HTTP GET on the URL for the requested
                                                ' channel.
                                                If camdesc.CamUseFFMPEGForSnapshot = True Then
                                                    camdesc.CreateSnapshotFileUsingRTSP(imagefile)
                                                Else
                                                    If camdesc.CamHasMJPEGStream = True Then
                                                        b = camdesc.GetMJPEGImage("", 0, 0)
                                                    Else
                                                        Dim wDownload As New VELBEVAN.HSTServer.MyWebDownloadFile
                                                        Dim url = HST_Server.FoscamAccess.GetURL(camdesc, ChannelID)
                                                        b = wDownload.DownloadData(url)
                                                    End If
                                                    mac = camdesc.CamMAC
                                                    'write image file to disk
                                                    Try
                                                        System.IO.File.WriteAllBytes(FixPath(gExePath & "\html\snapshots\" & imagefile), b)
                                                    Catch ex As Exception
                                                        Console.WriteLine("Error writing camera image to disk: " & ex.Message)
                                                    End Try
                                                End If
                                                Exit For
                                            End If
                                        Next
                                    End If
                                    'Manual Cam
                                    For Each entry As DictionaryEntry In HST_Server.ManualCameraAccess.CamList

                                        Dim camdesc As VELBEVAN.ManualCamera.CamDescManual = entry.Value
                                        If camdesc.CamID = CamID Then
                                            Dim b() As Byte
                                            ' A manual camera with an MJPEG stream or an empty
                                            ' CamURL takes a frame through GetMJPEGImage. Any
                                            ' other manual camera is downloaded from its URL.
                                            If camdesc.CamHasMJPEGStream = True Or camdesc.CamURL = "" Then
                                                b = camdesc.GetMJPEGImage(camdesc.CamName, 0, 0)
                                            Else
                                                Dim wDownload As New VELBEVAN.HSTServer.MyWebDownloadFile
                                                Dim url = HST_Server.ManualCameraAccess.GetURL(camdesc.CamName)
                                                b = wDownload.DownloadData(url)
                                            End If
                                            mac = camdesc.CamID
                                            imagefile = camdesc.CamID & ".jpg"
                                            'write image file to disk
                                            Try
                                                System.IO.File.WriteAllBytes(FixPath(gExePath & "\html\snapshots\" & imagefile), b)
                                            Catch ex As Exception
                                                Console.WriteLine("Error writing camera image to disk: " & ex.Message)
                                            End Try

                                            Exit For
                                        End If
                                    Next
                                Catch ex As Exception
                                    ' Fetch errors are only logged to the console, and the resize
                                    ' step below still runs on whatever snapshot file exists.
                                    Console.WriteLine("Error getting camera image: " & ex.Message)
                                End Try
                            End If
                        End If

                        'Image resize if specified in query string
                        Dim f = FixPath(gExePath & "\html\snapshots\" & imagefile)
                        ' If no camera matched, imagefile is empty and f names the snapshots
                        ' folder itself. File.Exists is then False, so nothing is resized.
                        If File.Exists(f) Then
                            If CamWidth <> 0 Or CamHeight <> 0 Then
                                Dim img As New System.Drawing.Bitmap(FixPath(gExePath & "\html\snapshots\" & imagefile))
                                Dim OrigWidth As Integer = img.Width
                                Dim OrigHeight As Integer = img.Height
                                img.Dispose()
                                ' When both sizes are given, height wins and width is recomputed
                                ' from it to keep the aspect ratio. For a 1920x1080 original,
                                ' height 360 gives width Round(360 / 1080 * 1920) = 640. A width
                                ' of 640 alone gives height 360. "/" is floating division, and
                                ' Math.Round rounds halves to even.
                                If CamHeight <> 0 Then
                                    CamWidth = Round(CamHeight / OrigHeight * OrigWidth)
                                Else
                                    If CamWidth <> 0 Then CamHeight = Round(CamWidth / OrigWidth * OrigHeight)
                                End If

                                Dim ffmpeg As String = ""
                                ' ffmpeg is looked for in a fixed order. If none is found, the
                                ' unresized snapshot is kept, and Exit Sub releases camlock on the
                                ' way out.
                                If File.Exists("/usr/local/bin/ffmpeg") Then
                                    ffmpeg = "/usr/local/bin/ffmpeg"
                                ElseIf File.Exists("/usr/bin/ffmpeg") Then
                                    ffmpeg = "/usr/bin/ffmpeg"
                                ElseIf File.Exists(FixPath(gExePath & "/bin/homeseer/ffmpeg")) Then
                                    ffmpeg = FixPath(gExePath & "/bin/homeseer/ffmpeg")
                                Else
                                    WriteMon(4, "Cannot find FFMPEG, image will not be resized", "", 0, "HomeSeer", 0, True, 0, 0)
                                    Exit Sub
                                End If

                                'Resize image using FFMPEG
                                Dim inputimage As String = f.Replace(".jpg", "temp.jpg")
                                Try
                                    System.IO.File.Copy(f, inputimage, True)
                                Catch ex As Exception
                                    Exit Sub
                                End Try
                                Using MyProcess As New Process()
                                    MyProcess.StartInfo.FileName = ffmpeg
                                    MyProcess.StartInfo.Arguments = "-loglevel quiet -y -i """ & inputimage & """ -vf scale=" & CamWidth & ":" & CamHeight & " """ & f & """"
                                    MyProcess.StartInfo.UseShellExecute = False
                                    MyProcess.StartInfo.RedirectStandardInput = False
                                    MyProcess.StartInfo.RedirectStandardOutput = False
                                    MyProcess.StartInfo.CreateNoWindow = True
                                    MyProcess.Start()
                                    ' Waits up to 10 seconds for ffmpeg. If it is still running
                                    ' after that, the method carries on and Using disposes the
                                    ' Process object. A failure deleting the temp file afterwards
                                    ' is ignored.
                                    MyProcess.WaitForExit(10000)
                                End Using
                                Try
                                    File.Delete(inputimage)
                                Catch ex As Exception
                                End Try
                            End If
                        End If

                    End SyncLock  '---------------------------------------------------------------------

            End Select
        End Sub


    End Class

End Namespace
