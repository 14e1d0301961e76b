Imports SyvoNia

Namespace Scheduler.VELBEVAN
    ''' <summary>
    ''' Cameras entered by hand on the cameras page: the [Manual Cameras] section of velbeVan.ini
    ''' holds url_NAME (snapshot), urlstream_NAME, urlpan..._NAME, guid_NAME and manualmyhscam_NAME.
    ''' </summary>
    <System.Reflection.Obfuscation(Exclude:=True, ApplyToMembers:=True)>
    Public Class ManualCamera

        ''' <summary>
        ''' Adds no members of its own. Every entry that LoadCameras puts in CamList has this type,
        ''' and FindCamera casts each stored value back to it.
        ''' </summary>
        Public Class CamDescManual
            Inherits FoscamFinder.CamDesc
        End Class

        ''' <summary>
        ''' Keyed by camera name, which is the text after "url_" in the ini key. LoadCameras clears
        ''' and refills it while holding SyncRoot, and FindCamera enumerates it under the same lock,
        ''' so a lookup never sees a half-rebuilt list.
        ''' </summary>
        Public CamList As SortedList = SortedList.Synchronized(New SortedList)

        ''' <summary>
        ''' Reads the cameras again from the settings. A camera whose snapshot and stream
        ''' addresses are both empty has been deleted and is left out.
        ''' </summary>
        Public Sub LoadCameras()
            ' If reading the file fails before the lock, the old list stays as it was. If it fails
            ' inside the loop, the list is left cleared and only partly refilled.
            Try
                Dim ini As New CiniFile
                ini.INIFile = FixPath(gExePath & "\Config\velbeVan.ini")
                Dim d As Dictionary(Of String, String) = ini.GetSectionDict("Manual Cameras")
                SyncLock CamList.SyncRoot
                    CamList.Clear()
                    For Each k As String In d.Keys
                        ' Only url_ keys start a camera; its other values are looked up by name.
                        ' For example, key "url_Porch" gives the name "Porch", and its stream
                        ' address comes from "urlstream_Porch".
                        If Not k.ToLower.StartsWith("url_") Then Continue For
                        Dim cd As New CamDescManual
                        cd.CamName = k.Substring(4)
                        cd.CamURL = d(k).Trim
                        cd.CamURLStream = Setting(d, "urlstream_", cd.CamName)
                        If cd.CamURL = "" AndAlso cd.CamURLStream = "" Then Continue For
                        cd.CamID = Setting(d, "guid_", cd.CamName)
                        ' Without a guid the name also serves as the ID, so FindCamera can match
                        ' the camera either way.
                        If cd.CamID = "" Then cd.CamID = cd.CamName
                        cd.CamModel = FoscamFinder.CameraTypes.MANUAL
                        cd.CamURLPanUpStart = Setting(d, "urlpanupstart_", cd.CamName)
                        cd.CamURLPanUpStop = Setting(d, "urlpanupstop_", cd.CamName)
                        cd.CamURLPanDownStart = Setting(d, "urlpandownstart_", cd.CamName)
                        cd.CamURLPanDownStop = Setting(d, "urlpandownstop_", cd.CamName)
                        cd.CamURLPanLeftStart = Setting(d, "urlpanleftstart_", cd.CamName)
                        cd.CamURLPanLeftStop = Setting(d, "urlpanleftstop_", cd.CamName)
                        cd.CamURLPanRightStart = Setting(d, "urlpanrightstart_", cd.CamName)
                        cd.CamURLPanRightStop = Setting(d, "urlpanrightstop_", cd.CamName)
                        ' Pan/tilt support depends only on the pan-down start address; the other
                        ' pan addresses are not checked.
                        cd.CamSupportsPanTilt = cd.CamURLPanDownStart <> ""
                        ' Only the text "true", in any letter case, counts. A missing key or any
                        ' other text gives False.
                        cd.MyHSCam = Setting(d, "manualmyhscam_", cd.CamName).ToLower = "true"
                        ' a page that only gives a stream address is read frame by frame
                        cd.CamHasMJPEGStream = Not cd.CamURL.ToLower.StartsWith("http") AndAlso cd.CamURLStream <> ""
                        ' Assigning through the indexer overwrites an existing entry, so if the
                        ' same name appears twice, the last one read is kept.
                        CamList(cd.CamName) = cd
                    Next
                End SyncLock
            Catch ex As Exception
                WriteMon("HSTouch Server", "Error loading manual cameras: " & ex.Message, "", 0, "HomeSeer", 0, True, 0, 0)
            End Try
        End Sub

        ''' <summary>
        ''' Returns the trimmed value, or "" when the key is absent. It never returns Nothing, so
        ''' callers can compare the result with "" directly.
        ''' </summary>
        Private Shared Function Setting(ByVal d As Dictionary(Of String, String), ByVal prefix As String, ByVal name As String) As String
            Dim v As String = Nothing
            If d.TryGetValue(prefix & name, v) Then Return v.Trim
            Return ""
        End Function

        ''' <summary>
        ''' A match is either an exact, case-sensitive ID match or a case-insensitive name match.
        ''' The first entry in sorted key order wins. An empty id returns Nothing before the lock is
        ''' taken.
        ''' </summary>
        Friend Function FindCamera(ByVal id As String) As CamDescManual
            If String.IsNullOrEmpty(id) Then Return Nothing
            SyncLock CamList.SyncRoot
                For Each de As DictionaryEntry In CamList
                    Dim cd As CamDescManual = de.Value
                    If cd.CamID = id OrElse cd.CamName.ToLower = id.ToLower Then Return cd
                Next
            End SyncLock
            Return Nothing
        End Function

        Public Function GetURL(ByVal name As String) As String
            Dim cd As CamDescManual = FindCamera(name)
            ' An unknown camera gives "" rather than Nothing.
            If cd Is Nothing Then Return ""
            Return cd.CamURL
        End Function

        ''' <summary>
        ''' The pan address as entered; it carries its own credentials, if any.
        ''' </summary>
        Public Function GetURLPan(ByVal name As String, ByVal cmd As FoscamFinder.PanCommand, ByVal WithCredentials As Boolean) As String
            ' The camera is resolved by ID or by name, the same way as in GetURL. An unknown
            ' camera gives "".
            Dim cd As CamDescManual = FindCamera(name)
            If cd Is Nothing Then Return ""
            Return cd.PanURL(cmd)
        End Function

    End Class
End Namespace
