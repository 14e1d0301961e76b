' Pulls a live camera feed through ffmpeg and keeps the latest frame as JPEG bytes for any number
' of named clients. The constructor builds a stream URL from the camera kind and credentials.
' StartProcessing runs DecodeLiveStreamUrl on a new thread, which locates ffmpeg, pipes raw 32-bit
' frames into an ImageBitmapStream, and waits until _running is cleared. Each decoded frame
' reaches _reader_PartReady, which replaces _currentFrameBytes and flags every registered client.
' Clients poll ImageIsReady and then call GetImageBytes, which clears their flag; if no fetch
' happens for over 15 seconds, the next frame stops the feed.
Imports System.Drawing
Imports System.IO
Imports System.Threading

Namespace SyvoNia

   <Reflection.Obfuscation(Exclude:=True, ApplyToMembers:=True)>
   Public Class IpCamControllerH264
      Private _url As String
      Private _user As String = ""
      Private _pass As String = ""
      ''' <summary>
      ''' Full input URL handed to ffmpeg; it stays empty if the manufacturer matches no case.
      ''' </summary>
      Private _videoRelative As String = ""
      Private _customInputArgs As String = ""
      Private _camtype As camtype

      Private _currentFrame As Bitmap
      Private _currentFrameBytes As Byte()

      Private _image_lock As New Object

      ''' <summary>
      ''' Set by GetImageBytes and StartProcessing; _reader_PartReady compares it against the
      ''' 15-second idle limit.
      ''' </summary>
      Dim _last_image_read_time As DateTime = DateTime.Now

      Public Enum camtype
         FOSCAM_LOWDEF = 0
         FOSCAM_HIDEF = 1
         MANUAL = 2
      End Enum


      ''' <summary>
      ''' Tells whether a frame has arrived since that client last fetched. It is shared by
      ''' reference through SLClientImageStatus, so changing it in place updates the list.
      ''' </summary>
      Private Class cls_image_status
         Public image_ready As Boolean
      End Class

      ' holds the last read image's status ie is it new?
      Dim decodeth As Threading.Thread
      Dim _running As Boolean

      Dim rawBmpOutputStream As ImageBitmapStream
      Dim _ReturnImageLock As New Object
      ''' <summary>
      ''' Set while _reader_PartReady runs; a frame arriving meanwhile is dropped, not queued.
      ''' </summary>
      Dim _partReadyBusy As Boolean
      Dim _getImageBusy As Boolean

      Public _hres As Integer
      Public _vres As Integer

      Dim ffMpegTask As ConvertLiveMediaTask

      ''' <summary>
      ''' Maps each client name to its status. All access takes SyncRoot, because frames arrive on
      ''' the stream-writing thread while clients poll from other threads.
      ''' </summary>
      Dim SLClientImageStatus As New SortedList

      Public Sub New(ByVal url As String, ByVal username As String, ByVal password As String, ByVal FosCamType As camtype, ByVal CamManufacturer As Scheduler.VELBEVAN.FoscamFinder.CameraTypes, ByVal hres As Integer, ByVal vres As Integer)
         Try

            _url = url
            _user = username
            _pass = password

            _camtype = FosCamType
            _hres = hres
            _vres = vres

            ' User name and password are percent-escaped so characters such as '@' or ':' cannot
            ' break the user:pass@host part of the URL. MANUAL uses the given url verbatim.
            Select Case CamManufacturer

               Case Scheduler.VELBEVAN.FoscamFinder.CameraTypes.FOSCAM

                  Select Case FosCamType

                     Case camtype.MANUAL
                        _videoRelative = _url
                     Case camtype.FOSCAM_LOWDEF
                        _videoRelative = "http://" + _url + "/videostream.cgi?resolution=32&rate=0&user=" + Uri.EscapeDataString(_user) + "&pwd=" + Uri.EscapeDataString(_pass)
                     Case camtype.FOSCAM_HIDEF
                        _videoRelative = "rtsp://" + Uri.EscapeDataString(_user) + ":" + Uri.EscapeDataString(_pass) + "@" + _url + "/videoMain"

                  End Select

               Case Scheduler.VELBEVAN.FoscamFinder.CameraTypes.AMCREST
                  _videoRelative = "rtsp://" + Uri.EscapeDataString(_user) + ":" + Uri.EscapeDataString(_pass) + "@" + _url + "/cam/realmonitor?channel=1&subtype=0"

               Case Scheduler.VELBEVAN.FoscamFinder.CameraTypes.VSTARCAM
                  _videoRelative = "rtsp://" + Uri.EscapeDataString(_user) + ":" + Uri.EscapeDataString(_pass) + "@" + _url + "/tcp/av0_0"

                  ' Extra ffmpeg input arguments, forcing RTSP over TCP for this manufacturer
                  ' only.
                  _customInputArgs = "-rtsp_transport tcp"


               Case Scheduler.VELBEVAN.FoscamFinder.CameraTypes.HOMESEER  ' this can handle multiple camera feeds
                  _videoRelative = "rtsp://" + Uri.EscapeDataString(_user) + ":" + Uri.EscapeDataString(_pass) + "@" + _url + "/live/ch0"

               Case Scheduler.VELBEVAN.FoscamFinder.CameraTypes.MANUAL
                  _videoRelative = _url

            End Select

         Catch ex As Exception
            Console.WriteLine("Error in IpCamController New: " + ex.Message)
         End Try

      End Sub

      ''' <summary>
      ''' A client's first call registers it and returns False, so it only sees a frame decoded
      ''' after that call. Later calls return its flag.
      ''' </summary>
      Public Function ImageIsReady(ByVal client_name As String) As Boolean
         Try
            Dim _cls_is As cls_image_status
            SyncLock SLClientImageStatus.SyncRoot

               If SLClientImageStatus.ContainsKey(client_name) Then
                  _cls_is = SLClientImageStatus.Item(client_name)
                  Return _cls_is.image_ready
               Else
                  _cls_is = New cls_image_status
                  _cls_is.image_ready = False
                  SLClientImageStatus.Add(client_name, _cls_is)
               End If
            End SyncLock

         Catch ex As Exception

         End Try


         Return False

      End Function

      ''' <summary>
      ''' Returns the latest JPEG whatever the flag says, or Nothing before the first frame. It also
      ''' refreshes the idle timer. A name never passed to ImageIsReady gets the bytes but has no
      ''' flag to clear.
      ''' </summary>
      Public Function GetImageBytes(ByVal client_name As String) As Byte()

         ' clear the ready flag

         Try
            Dim _cls_is As cls_image_status
            SyncLock SLClientImageStatus.SyncRoot

               If SLClientImageStatus.ContainsKey(client_name) Then
                  _cls_is = SLClientImageStatus.Item(client_name)

                  _cls_is.image_ready = False

                  SLClientImageStatus.Item(client_name) = _cls_is
               End If
            End SyncLock

         Catch ex As Exception

         End Try

         _last_image_read_time = Date.Now

         Return Me._currentFrameBytes

      End Function

      ''' <summary>
      ''' Runs on the thread writing into the stream. The frame is stored before the flags are set,
      ''' so a client that sees its flag gets this frame or a newer one.
      ''' </summary>
      Private Sub _reader_PartReady(ByVal sender As Object, e As ImageReadyEventArgs)
         ' enter here when a complete image is ready

         If _partReadyBusy Or _getImageBusy Then Exit Sub
         _partReadyBusy = True


         SyncLock _ReturnImageLock
            Try
               _currentFrameBytes = e.Image
            Catch ex As Exception

            End Try


         End SyncLock

         Try
            SyncLock SLClientImageStatus.SyncRoot

               Dim _cls_is As cls_image_status

               For Each de As DictionaryEntry In SLClientImageStatus

                  _cls_is = de.Value
                  _cls_is.image_ready = True
               Next
            End SyncLock

         Catch ex As Exception

         End Try

         ' reset if we are not calling GetImage regularly
         If (Date.Now - _last_image_read_time).TotalSeconds > 15 Then
            ' Example: with the last fetch at 0 s and a frame at 16 s, the 16-second gap exceeds
            ' 15 and the feed stops. StartProcessing must be called again to resume.
            Try
               _partReadyBusy = False
               StopProcessing()
            Catch ex As Exception

            End Try
         End If

         _partReadyBusy = False


      End Sub

      ''' <summary>
      ''' Resets the idle timer so the 15-second check counts from now. Returns True once the thread
      ''' starts, not once frames flow.
      ''' </summary>
      Public Function StartProcessing() As Boolean

         Try
            _last_image_read_time = Date.Now
            decodeth = New Thread(AddressOf DecodeLiveStreamUrl)
            decodeth.Start()
         Catch ex As Exception
            Console.WriteLine("Error in StartProcessing: " + ex.Message + "->" + ex.StackTrace)
            Return False
         End Try


         Return True
      End Function

      ''' <summary>
      ''' Clearing _running ends the wait loop in DecodeLiveStreamUrl. Nothing happens if the
      ''' converter task was never created.
      ''' </summary>
      Public Sub StopProcessing()

         Try
            If ffMpegTask IsNot Nothing Then
               _running = False
               ffMpegTask._Stop(True)
            End If

         Catch ex As Exception
            Console.WriteLine("Error in StopProcessing: " + ex.Message)
         End Try

      End Sub

      ''' <summary>
      ''' True from the moment the decode thread starts, even while ffmpeg is still being located.
      ''' </summary>
      Public Function Running() As Boolean
         Return _running
      End Function

      Private Sub DecodeLiveStreamUrl()
         _running = True
         Dim ffMpegConvert As New FFMpegConverter()

         Dim _ffmpeg_path = ""

         ' need to find where ffmpeg is installed

         If File.Exists("/usr/local/bin/ffmpeg") Then
            _ffmpeg_path = "/usr/local/bin/"
         ElseIf File.Exists("/usr/bin/ffmpeg") Then
            _ffmpeg_path = "/usr/bin/"
         ElseIf File.Exists(Scheduler.Global_Utils.FixPath(Scheduler.Global_Vars2.gExePath & "/bin/homeseer/ffmpeg")) Then
            _ffmpeg_path = Scheduler.Global_Utils.FixPath(Scheduler.Global_Vars2.gExePath & "/bin/homeseer/")
         Else
            Global_Utils.WriteMon("4", "Cannot find FFMPEG process is it installed?", "", 0, "HomeSeer", 0, True, 0, 0)
            _running = False
            Return
         End If

         Console.WriteLine("FFMPEG Path: " & _ffmpeg_path)

         ffMpegConvert.FFMpegToolPath = _ffmpeg_path
         ffMpegConvert.FFMpegExeName = "ffmpeg"

         ' initialize live feed
         Dim pixWidth As Integer = _hres
         Dim pixHeight As Integer = _vres

         ' Frame size here must match ffmpeg's output. bgra raw video is 4 bytes per pixel,
         ' matching the 32-bit format, so each frame is _hres*_vres*4 bytes, e.g. 1,228,800 for
         ' 640x480. Rows of 4-byte pixels never need padding.
         rawBmpOutputStream = New ImageBitmapStream(pixWidth, pixHeight, Drawing.Imaging.PixelFormat.Format32bppRgb)

         AddHandler rawBmpOutputStream.ImageReady, AddressOf _reader_PartReady

         ' VideoFrameSize asks ffmpeg for the same dimensions the stream was built with, keeping
         ' frame boundaries aligned with Write.
         Try
            Console.WriteLine("DecodeLiveStreamUrl")
            ' start live feed
            ffMpegTask = ffMpegConvert.ConvertLiveMedia(_videoRelative, Nothing, rawBmpOutputStream, "rawvideo", New ConvertSettings() With {
             .CustomInputArgs = _customInputArgs,
             .VideoFrameSize = String.Format("{0}x{1}", pixWidth, pixHeight),
             .CustomOutputArgs = " -pix_fmt bgra ",
             .VideoFrameRate = Global_Vars.gFrameRate
            })

            ffMpegTask.Start()

            ' Polls every 100 ms until StopProcessing clears _running.
            Do
               Thread.Sleep(100)
            Loop While _running
         Catch ex As Exception
            Console.WriteLine("error starting stream: " & ex.Message)

         End Try

         _running = False
         Console.WriteLine("DecodeLiveStreamUrl exiting")

      End Sub

   End Class

End Namespace
