Imports System.Net
Imports System.Xml
Imports System.Collections.Concurrent
Imports SyvoNia
Namespace Scheduler.VELBEVAN
''' <summary>
''' Holds the shared state and helpers for the client server: music plug-in discovery with
''' per-player polling timers, RSS/XML feed watching that pushes changes to connected clients, and
''' small parsing helpers.
''' </summary>
<System.Reflection.Obfuscation(Exclude:=True, ApplyToMembers:=True)>
Public Module Module1
    Public Const IFACE_NAME As String = "HSTouch Server"
    Public ConnectionKeyNum As Integer = 1
    Public DeviceChangeCheck As SortedList = SortedList.Synchronized(New SortedList)
	''' <summary>
	''' Set once the missing-key warning has been written, so FixURLPath logs it at most once.
	''' ClearAllRSSWatches resets it.
	''' </summary>
	Private APIKeyWarningDisplayed As Boolean
	''' <summary>
	''' Tries the per-user enumerator first. Only if that call or the cast throws does it fall back
	''' to the unfiltered enumerator. A Nothing result from the per-user call casts without error
	''' and is returned as Nothing, with no fallback. Nothing is also returned when both calls
	''' throw.
	''' </summary>
	Public Function GetDeviceEnumerator(ByVal user As String) As Classes.clsDeviceEnumeration
		Try
			Return DirectCast(SyvoNia.Global_Vars2.hsiface.GetDeviceEnumeratorUser(user), Classes.clsDeviceEnumeration)
		Catch ex As Exception

		End Try

		Try
			Return DirectCast(SyvoNia.Global_Vars2.hsiface.GetDeviceEnumerator, Classes.clsDeviceEnumeration)
		Catch ex As Exception

		End Try

		Return Nothing
	End Function
	''' <summary>
	''' The message is stamped to ten-thousandths of a second, for example "14:03:07:1234 ~ text"
	''' followed by CRLF. It is written only when the debug flag is set. Logging errors are
	''' swallowed, so callers inside their own Catch blocks never get a second exception.
	''' </summary>
	Public Sub WriteDebug(ByVal txt As String)
		If String.IsNullOrEmpty(txt) Then txt = ""
		Dim sMsg As String = Format(Now, "HH:mm:ss:ffff") & " ~ " & txt & vbCrLf
		Try
			If SyvoNia.Global_Vars.gDebugHSTouch = True Then
                SyvoNia.Global_Utils.WriteMon("HSTouch Server Debug", sMsg, "", 0, "HomeSeer", 0, True, 0, 0)
			End If
		Catch ex As Exception

		End Try
	End Sub
#Region "Music and Video Players"

	''' <summary>
	''' Keyed "K&lt;n&gt;", where n counts music plug-ins from 1 in the order Get_Music_Plugs finds
	''' them. The values are boxed MusicPlug structures.
	''' </summary>
	Public MusicPlugs As SortedList = SortedList.Synchronized(New SortedList)
	Public ThermPlugs As SortedList = SortedList.Synchronized(New SortedList)
    ''' <summary>
    ''' Keyed "K&lt;plug&gt;_&lt;player&gt;", for example "K2_1", and holds a clsMusicAPIHold for
    ''' each player.
    ''' </summary>
    Public MusicAPIs As SortedList = SortedList.Synchronized(New SortedList)
    Public ThermostatSubscriptions As SortedList = SortedList.Synchronized(New SortedList)

    Public ThermostatDataAr As New ArrayList

    Private last_time As Date = Now

    Private rwl As New System.Threading.ReaderWriterLock

    ''' <summary>
    ''' Uses the same keys as MusicAPIs. Get_Music_Plugs clears MusicAPIs and MusicPlugs but not
    ''' this list, so an existing timer is found and replaced rather than duplicated.
    ''' </summary>
    Public MusicTimers As SortedList = SortedList.Synchronized(New SortedList)

    ''' <summary>
    ''' Because this is a structure, reading it out of MusicPlugs yields a copy. Changing a field on
    ''' that copy does not change the stored entry.
    ''' </summary>
    Public Structure MusicPlug
        Public Name As String
        Public PI As Object
        Public MZone As Object
        Public PINum As Integer
    End Structure
    Public Structure ThermostatInfo
        Dim KeyValue As String
        Dim PluginName As String
        Dim ThermostatNumber As Integer
        Dim SensorNumber As Integer
        Dim CurrentTemp As Double
        Dim HeatSet As Double
        Dim CoolSet As Double
        Dim ModeSet As Integer
        Dim FanMode As Integer
        Dim HoldMode As Integer
        Dim CurrentMode As Integer
        Dim CurrentFan As Integer
        Dim IsOperating As Boolean
    End Structure

    Public Structure ThermostatSubscriptionItem
        Dim KeyValue As String
        Dim ConnectionID As System.Net.IPEndPoint
        Dim PluginName As String
        Dim ThermostatNumber As Integer
        Dim SensorNumber As Integer
    End Structure

    <Serializable()>
    Public Enum player_state_values
        playing = 1
        stopped = 2
        paused = 3
        forwarding = 4
        rewinding = 5
    End Enum

    <Serializable()>
    Public Enum player_status_change
        SongChanged = 1
        PlayStatusChanged = 2
        PlayList = 3
        Library = 4
    End Enum

    Friend Class MyDateObject
        Public MyDate As DateTime
    End Class

    <Serializable()>
    Public Class track_desc
        Public name As String
        Public key As String
        Public artist As String
        Public album As String
        Public length As String
    End Class

    <Serializable()>
    Public Structure lib_cache_entry
        Public artist As String
        Public album As String
        Public track_name As String
        Public genre As String
        Public index As Integer
        Public kind As String
        Public playlist_tracks As Collection
        Public URL As String
        Public length As String
        Public key As String
        Public track_number As Integer
        Public source As Integer
    End Structure

    <Serializable()>
    Public Class LastMusic
        Public Album As String = ""
        Public Artist As String = ""
        Public Track As String = ""
        Public Genre As String = ""
        Public Playlist As String = ""
        Public iMode As Integer
        Public WasPlaying As Boolean = False
    End Class
	<Serializable()>
	Public Enum player_selections
		Track = 1
		Album = 2
		Artist = 3
		Album_Track = 4
		Artist_Track = 5
		Artist_Album = 6
		Artist_Album_Track = 7
		Playlist = 8
		Playlist_Track = 9
		Genre = 10
		All_Tracks = 11
		URL = 12
		Unknown_Nothing = 0
	End Enum
    <Serializable()>
    Public Enum player_control_values
        player_play = 1
        player_stop = 2
        player_pause = 3
        player_unpause = 4
        player_volume_up = 5
        player_volume_down = 6
        player_next = 7
        player_prev = 8
        player_mute = 9
        player_unmute = 10
        player_enable_visuals = 11
        player_hide_video = 12
        player_enable_fullscreen_visuals = 13
        player_disable_fullscreen_visuals = 14
        player_disable_visuals = 15
    End Enum



    ''' <summary>
    ''' These numeric values are the codes sent in MUSICCHANGE messages. SomethingChanged sends
    ''' codes for four of them and nothing for Library.
    ''' </summary>
    Public Enum MediaUncommon_player_status_change
        SongChanged = 1
        PlayStatusChanged = 2
        PlayList = 3
        Library = 4
        Volume = 5
    End Enum

    ''' <summary>
    ''' Wraps one player's API together with cached lists that a client pages through. A list must
    ''' be assigned through its Set_ property before its SizeOf_ or Set_Index_ members are used,
    ''' because those read Length or UBound of the array directly.
    ''' </summary>
    Public Class clsMusicAPIHold
        Public APIName As String = ""
        Public API As MusicAPI = Nothing
        Public PIName As String = ""
        Public PINum As Integer
        Public APINum As Integer
        ''' <summary>
        ''' Page size for Get_CurrentPlaylist. The default is 50, and Set_Jumps ignores values below
        ''' 10.
        ''' </summary>
        Private mvarIndex_Jumps As Integer = 50
        Public WriteOnly Property Set_Jumps() As Integer
            Set(ByVal Value As Integer)
                If Value < 10 Then Exit Property
                mvarIndex_Jumps = Value
            End Set
        End Property
        Public ReadOnly Property Jump() As Integer
            Get
                Jump = mvarIndex_Jumps
            End Get
        End Property

        Private mvarList_CurrentPlaylist() As track_desc
        ''' <summary>
        ''' The position used by Get_CurrentPlaylist when it is called without an index.
        ''' </summary>
        Private mvarIndex_CurrentPlaylist As Integer
        Public WriteOnly Property Set_Index_CurrentPlaylist() As Integer
            Set(ByVal Value As Integer)
                ' Values below 0 or above the last index are ignored, so the stored index always
                ' stays inside the current list.
                If Value < 0 Then Exit Property
                If Value > UBound(mvarList_CurrentPlaylist) Then Exit Property
                mvarIndex_CurrentPlaylist = Value
            End Set
        End Property
        Public WriteOnly Property Set_CurrentPlaylist() As track_desc()
            Set(ByVal Value As track_desc())
                mvarList_CurrentPlaylist = Value
            End Set
        End Property
        ''' <summary>
        ''' Returns one page of rows counted from index. Example: 120 tracks (cnt 119), index 100,
        ''' page size 50, forward: b becomes 150 and is clipped to 119, rows 100..119 give 20
        ''' entries. Backward from index 30: b becomes -20 and is clipped to 0, giving rows 0..30,
        ''' 31 entries. An empty list returns Nothing.
        ''' </summary>
        Public Function Get_CurrentPlaylist(ByVal Direction As Integer, Optional ByVal index As Integer = -1) As String()
            Dim cnt As Integer = mvarList_CurrentPlaylist.Length - 1
            Dim d As String() = Nothing
            If cnt < 0 Then
                Get_CurrentPlaylist = d
                Exit Function
            End If
            If index < 0 Then
                index = mvarIndex_CurrentPlaylist
            ElseIf index > cnt Then
                index = cnt
            End If
            Dim b As Integer = 0
            Dim q As Integer
            If Direction < 0 Then
                b = index - mvarIndex_Jumps
                If b < 0 Then b = 0
                q = b
                cnt = index
            Else
                b = index + mvarIndex_Jumps
                If b > cnt Then b = cnt
                q = index
                cnt = b
            End If
            ' Both directions loop over the inclusive range between index and b, so this count
            ' equals the number of loop iterations and the array fits exactly.
            Dim r As Integer = Math.Abs(index - b) + 1
            ReDim d(r - 1)
            Dim runNum As Integer
            Dim count As Integer = 0
            Dim myTrack_desc As track_desc
            For runNum = q To cnt
                ' Each row is guarded separately, so a bad element produces an empty row instead
                ' of losing the whole page.
                Try
                    myTrack_desc = mvarList_CurrentPlaylist(runNum)
                    ' Fields are separated by Chr(5): name, artist, album, length and the absolute
                    ' position. The client can send that position back to request the next page.
                    d(count) = myTrack_desc.name & Chr(5) & myTrack_desc.artist & Chr(5) & myTrack_desc.album & Chr(5) & myTrack_desc.length & Chr(5) & runNum.ToString
                Catch ex As Exception
                    d(count) = ""
                End Try
                count = count + 1
            Next
            Get_CurrentPlaylist = d
        End Function
        Public ReadOnly Property SizeOf_CurrentPlaylist() As Integer
            Get
                SizeOf_CurrentPlaylist = mvarList_CurrentPlaylist.Length
            End Get
        End Property

        Private mvarList_Playlists() As String
        Private mvarIndex_Playlists As Integer
        Public WriteOnly Property Set_Index_Playlists() As Integer
            Set(ByVal Value As Integer)
                If Value < 0 Then Exit Property
                If Value > UBound(mvarList_Playlists) Then Exit Property
                mvarIndex_Playlists = Value
            End Set
        End Property
        Public WriteOnly Property Set_Playlists() As String()
            Set(ByVal Value As String())
                mvarList_Playlists = Value
            End Set
        End Property
        Public Function Get_Playlists() As String()
            Get_Playlists = mvarList_Playlists
        End Function
        Public ReadOnly Property SizeOf_Playlists() As Integer
            Get
                SizeOf_Playlists = mvarList_Playlists.Length
            End Get
        End Property
        Private mvarList_Artists() As String
        Private mvarIndex_Artists As Integer
        Public WriteOnly Property Set_Index_Artists() As Integer
            Set(ByVal Value As Integer)
                If Value < 0 Then Exit Property
                If Value > UBound(mvarList_Artists) Then Exit Property
                mvarIndex_Artists = Value
            End Set
        End Property
        Public WriteOnly Property Set_Artists() As String()
            Set(ByVal Value As String())
                mvarList_Artists = Value
            End Set
        End Property
        Public Function Get_Artists() As String()
            Get_Artists = mvarList_Artists
        End Function
        Public ReadOnly Property SizeOf_Artists() As Integer
            Get
                SizeOf_Artists = mvarList_Artists.Length
            End Get
        End Property
        Private mvarList_Albums() As String
        Private mvarIndex_Albums As Integer
        Public WriteOnly Property Set_Index_Albums() As Integer
            Set(ByVal Value As Integer)
                If Value < 0 Then Exit Property
                If Value > UBound(mvarList_Albums) Then Exit Property
                mvarIndex_Albums = Value
            End Set
        End Property
        Public WriteOnly Property Set_Albums() As String()
            Set(ByVal Value As String())
                mvarList_Albums = Value
            End Set
        End Property
        Public Function Get_Albums() As String()
            Get_Albums = mvarList_Albums
        End Function
        Public ReadOnly Property SizeOf_Albums() As Integer
            Get
                SizeOf_Albums = mvarList_Albums.Length
            End Get
        End Property
        Private mvarList_Tracks() As String
        Private mvarIndex_Tracks As Integer
        Public WriteOnly Property Set_Index_Tracks() As Integer
            Set(ByVal Value As Integer)
                If Value < 0 Then Exit Property
                If Value > UBound(mvarList_Tracks) Then Exit Property
                mvarIndex_Tracks = Value
            End Set
        End Property
        Public WriteOnly Property Set_Tracks() As String()
            Set(ByVal Value As String())
                mvarList_Tracks = Value
            End Set
        End Property
        Public Function Get_Tracks() As String()
            Get_Tracks = mvarList_Tracks
        End Function
        Public ReadOnly Property SizeOf_Tracks() As Integer
            Get
                SizeOf_Tracks = mvarList_Tracks.Length
            End Get
        End Property
        Private mvarList_Genres() As String
        Private mvarIndex_Genres As Integer
        Public WriteOnly Property Set_Index_Genre() As Integer
            Set(ByVal Value As Integer)
                If Value < 0 Then Exit Property
                If Value > UBound(mvarList_Genres) Then Exit Property
                mvarIndex_Genres = Value
            End Set
        End Property
        Public WriteOnly Property Set_Genre() As String()
            Set(ByVal Value As String())
                mvarList_Genres = Value
            End Set
        End Property
        Public Function Get_Genre() As String()
            Get_Genre = mvarList_Genres
        End Function
        Public ReadOnly Property SizeOf_Genres() As Integer
            Get
                SizeOf_Genres = mvarList_Genres.Length
            End Get
        End Property

        Private mvarLibraryUpdate As DateTime = System.DateTime.MinValue

        ''' <summary>
        ''' Broadcasts "MUSICCHANGE|plugin|playerNum|code" terminated by Chr(2), where code is the
        ''' enum value (1, 2, 3 or 5). Send errors are swallowed so that the polling timer keeps
        ''' running.
        ''' </summary>
        Public Sub SomethingChanged(ByVal ChangeType As MediaUncommon_player_status_change)
            If ChangeType = MediaUncommon_player_status_change.PlayStatusChanged Then
                Try
                    HST_Server.SendToClients("MUSICCHANGE|" & PIName & "|" & APINum.ToString & "|2" & Chr(2))
                Catch
                End Try
            ElseIf ChangeType = MediaUncommon_player_status_change.SongChanged Then
                Try
                    HST_Server.SendToClients("MUSICCHANGE|" & PIName & "|" & APINum.ToString & "|1" & Chr(2))
                Catch
                End Try
            ElseIf ChangeType = MediaUncommon_player_status_change.PlayList Then
                Try
                    HST_Server.SendToClients("MUSICCHANGE|" & PIName & "|" & APINum.ToString & "|3" & Chr(2))
                Catch
                End Try
            ElseIf ChangeType = MediaUncommon_player_status_change.Volume Then
                Try
                    HST_Server.SendToClients("MUSICCHANGE|" & PIName & "|" & APINum.ToString & "|5" & Chr(2))
                Catch
                End Try
            End If
        End Sub

        End Class

    ''' <summary>
    ''' One instance exists per MusicAPIs key. Every 1.5 s it polls the player, unless the plug-in
    ''' raises its own callbacks. It compares what it reads with the last values it cached and fires
    ''' change notifications through the owning clsMusicAPIHold.
    ''' </summary>
    Friend Class clsMusicTimers
        Public MusicAPIHold As clsMusicAPIHold
        Public WithEvents MTimer As Timers.Timer
        Public SupportsNotify As Boolean
        Private _CurrentState As player_state_values
        Private _CurrentArtist As String
        Private _CurrentAlbum As String
        Private _CurrentTrack As String
        Private _CurrentVolume As Integer


        ''' <summary>
        ''' If WhichMusic or its API is Nothing, MTimer and MusicAPIHold stay unset. Get_Music_Plugs
        ''' only constructs this after assigning a non-Nothing API. AutoReset is off because the
        ''' Elapsed handler restarts the timer itself.
        ''' </summary>
        Public Sub New(ByRef WhichMusic As clsMusicAPIHold)

            If WhichMusic Is Nothing Then Exit Sub
            If WhichMusic.API Is Nothing Then Exit Sub
            MTimer = New Timers.Timer
            MTimer.Enabled = False
            MTimer.Interval = 1500
            MTimer.AutoReset = False
            MusicAPIHold = WhichMusic
        End Sub
        Private track_index_timer As Integer
        Private last_player_position As Integer

        ''' <summary>
        ''' Returns without doing anything when no API is attached.
        ''' </summary>
        Private Sub PlayChanged_Local(ByVal Change_Type As MediaUncommon_player_status_change)
            If MusicAPIHold IsNot Nothing Then
                If MusicAPIHold.API IsNot Nothing Then
                    MusicAPIHold.SomethingChanged(Change_Type)
                End If
            End If
        End Sub
        ''' <summary>
        ''' The timer is stopped while the check runs and restarted afterwards. So the next tick
        ''' comes 1.5 s after the check finishes, and two checks never overlap. When SupportsNotify
        ''' is True, the timer keeps ticking but does no work.
        ''' </summary>
        Private Sub MTimer_Elapsed(ByVal sender As System.Object, ByVal e As System.Timers.ElapsedEventArgs) Handles MTimer.Elapsed
            MTimer.Stop()
            MTimer.Enabled = False
            Try
                If SupportsNotify = False Then Do_Info_Check()
            Catch ex As Exception

            End Try
            MTimer.Enabled = True
            MTimer.Start()

        End Sub
        ''' <summary>
        ''' Reads, in order: state, track, playlist, artist, album, volume. A state change always
        ''' fires. After that, the song_fired flag allows at most one further notification per call.
        ''' Once SongChanged or PlayList has fired, later artist, album or volume changes only
        ''' update the cache.
        ''' </summary>
        Public Sub Do_Info_Check()

            If MusicAPIHold Is Nothing Or MusicAPIHold.API Is Nothing Then
                _CurrentArtist = ""
                _CurrentAlbum = ""
                _CurrentTrack = ""
                _CurrentState = player_state_values.stopped
                Exit Sub
            End If

            ' 0 is not a member of player_state_values and stands for an unreadable state. The
            ' cached state also starts at 0, so a failed first read fires nothing, while a first
            ' reading of playing (1) fires PlayStatusChanged.
            Dim state As player_state_values = 0
            Dim artist As String = ""
            Dim album As String = ""
            Dim track As String = ""
            Dim MPlaylist As track_desc() = Nothing
            Dim volume As Integer
            Dim playlist_cnt As Integer
            Dim playlist_count_old As Integer

            Try

                state = CType(MusicAPIHold.API.PlayerState, player_state_values)
            Catch ex As Exception
                state = CType(0, player_state_values)
            End Try

            If state <> _CurrentState Then
                _CurrentState = state
                Try
                    PlayChanged_Local(MediaUncommon_player_status_change.PlayStatusChanged)
                Catch ex As Exception

                End Try
            End If

            Try
                track = MusicAPIHold.API.CurrentTrack
            Catch ex As Exception
                track = ""
            End Try
            ' Nothing is normalised to "". VB string comparison treats Nothing and "" as equal
            ' anyway, so an empty track on the first call does not fire SongChanged.
            If track Is Nothing Then track = ""
            If track.Trim <> "" Then
                Try
                    track = MusicAPIHold.API.CurrentStreamTitle
                Catch ex As Exception
                    track = ""
                End Try
            End If
            Dim song_fired As Boolean = False

            If track <> _CurrentTrack Then
                _CurrentTrack = track
                Try
                    PlayChanged_Local(MediaUncommon_player_status_change.SongChanged)
                    song_fired = True
                Catch ex As Exception

                End Try
            End If

            Try
                MPlaylist = MusicAPIHold.API.GetCurrentPlaylist
            Catch ex As Exception
                MPlaylist = Nothing
            End Try
            ' UBound throws on a Nothing array, so -1 means the player returned no playlist.
            Try
                playlist_cnt = UBound(MPlaylist) + 1
            Catch ex As Exception
                playlist_cnt = -1
            End Try
            Try
                ' SizeOf_CurrentPlaylist throws while no list is cached, which also gives -1. When
                ' both sides are missing, the counts match and nothing happens.
                playlist_count_old = MusicAPIHold.SizeOf_CurrentPlaylist
            Catch ex As Exception
                playlist_count_old = -1
            End Try
            ' Only a change in the number of entries refreshes the cached playlist. Example: the
            ' first call sees 10 tracks against -1, so it stores the list and fires PlayList,
            ' unless SongChanged already fired.
            If playlist_cnt <> playlist_count_old Then
                MusicAPIHold.Set_CurrentPlaylist = MPlaylist
                If song_fired = False Then
                    Try
                        PlayChanged_Local(MediaUncommon_player_status_change.PlayList)
                        song_fired = True
                    Catch ex As Exception

                    End Try
                End If
            End If


            Try
                artist = MusicAPIHold.API.CurrentArtist
            Catch ex As Exception
                artist = ""
            End Try
            If artist <> _CurrentArtist Then
                _CurrentArtist = artist
                If song_fired = False Then
                    Try
                        PlayChanged_Local(MediaUncommon_player_status_change.SongChanged)
                        song_fired = True
                    Catch ex As Exception

                    End Try
                End If
            End If
            Try
                album = MusicAPIHold.API.CurrentAlbum
            Catch ex As Exception
                album = ""
            End Try
            If album <> _CurrentAlbum Then
                _CurrentAlbum = album
                If song_fired = False Then
                    Try
                        PlayChanged_Local(MediaUncommon_player_status_change.SongChanged)
                        song_fired = True
                    Catch ex As Exception

                    End Try
                End If
            End If
            Try
                volume = MusicAPIHold.API.Volume
            Catch ex As Exception
                volume = 0
            End Try
            ' A volume change fires Volume only when no other notification has fired in this call.
            If volume <> _CurrentVolume Then
                _CurrentVolume = volume
                If song_fired = False Then
                    Try
                        PlayChanged_Local(MediaUncommon_player_status_change.Volume)
                        song_fired = True
                    Catch ex As Exception

                    End Try
                End If
            End If
        End Sub


    End Class

    ''' <summary>
    ''' Drops every watched feed, so later GetRSSData calls download and register them again. It
    ''' also re-enables the one-time API key warning. The watch thread and RSSDataCache are not
    ''' touched.
    ''' </summary>
    Sub ClearAllRSSWatches()
        If RSSItems IsNot Nothing Then
            Try
                RSSItems.Clear()
            Catch ex As Exception

            End Try
        End If
        APIKeyWarningDisplayed = False
    End Sub
    ''' <summary>
    ''' One watched table/item pair. Value holds the raw text that was last returned or pushed,
    ''' before HTML decoding.
    ''' </summary>
    Private Class RSSWatchItem
        Public Table As String
        Public Item As String
        Public Value As String
    End Class
    ''' <summary>
    ''' One feed per URL. RSSWatchItems is keyed "table item". GetRSSData creates every entry with
    ''' both flags False.
    ''' </summary>
    Private Class RSSItem
        Public use_toolkit As Boolean = False
        Public use_rssparser As Boolean = False
        Public url As String = ""
        Public user As String = ""
        Public pass As String = ""
        Public RSSWatchItems As SortedList = SortedList.Synchronized(New SortedList)
    End Class
    ''' <summary>
    ''' Keyed by feed URL. That is the rewritten URL when GetRSSData switched to the newer address.
    ''' </summary>
    Private RSSItems As SortedList = SortedList.Synchronized(New SortedList)
    Private RSSWatchThread As Threading.Thread = Nothing
    ''' <summary>
    ''' Maps a URL to its raw downloaded text and is shared by GetRSSData and the watch thread. The
    ''' thread clears it at each refresh, so each URL is fetched about once per interval however
    ''' many requests arrive.
    ''' </summary>
    Private RSSDataCache As New ConcurrentDictionary(Of String, String)
    ''' <summary>
    ''' Starts when the module loads, so the watch thread's first refresh comes one interval after
    ''' that.
    ''' </summary>
    Private LastGet As DateTime = DateTime.Now
	Private Function FixURLPath(ByVal url As String) As String
		Try
			If url.StartsWith("file://") Then
                Dim baseDir As String = Scheduler.Global_Utils.FixPath(gExePath)
                Dim filePath As String = baseDir & "/" & url.Replace("file://", "")
                ' Callers pass the result straight to File.ReadAllText. An empty path makes that
                ' call throw, and the caller's Catch handles it.
                If Not IsPathInsideFolder(baseDir & "/", filePath) Then Return ""
                Return filePath
            Else
                Dim apiKey As String = GetSettingWithFile("", "Settings", "weatherapikey", "", "velbeVan.ini")
                If apiKey = "" And (url.Contains("aXXXXXXXXXX") Or url.Contains("AXXXXXXXXXX")) And Not APIKeyWarningDisplayed Then
					SyvoNia.Global_Utils.WriteMon(IFACE_NAME, "Weatherbug access requires an API key, please enter your key in the HSTouch plugin settings. Get a free key from weatherbug.com.", "", 0, "HomeSeer", 0, True, 0, 0)
                    APIKeyWarningDisplayed = True
				End If

				' Both placeholder spellings are first turned into the [WEATHERAPIKEY] token and
				' then replaced by the key. A URL that already uses the token gets the key as
				' well, or "" when no key is set.
				url = url.Replace("aXXXXXXXXXX", "[WEATHERAPIKEY]")
				url = url.Replace("AXXXXXXXXXX", "[WEATHERAPIKEY]")
				url = url.Replace("[WEATHERAPIKEY]", apiKey)

				Return url
			End If
		Catch ex As Exception
		End Try
		Return url
	End Function
	''' <summary>
	''' GetFullPath resolves ".." and separator differences before a case-insensitive prefix test.
	''' The trailing separator means a base of "C:\app" does not accept "C:\app2\x". Any path that
	''' cannot be resolved returns False.
	''' </summary>
	Private Function IsPathInsideFolder(ByVal baseDir As String, ByVal filePath As String) As Boolean
		Try
			Dim fullBase As String = System.IO.Path.GetFullPath(baseDir)
			If Not fullBase.EndsWith(System.IO.Path.DirectorySeparatorChar.ToString) Then fullBase &= System.IO.Path.DirectorySeparatorChar
			Dim fullPath As String = System.IO.Path.GetFullPath(filePath)
			Return fullPath.StartsWith(fullBase, StringComparison.OrdinalIgnoreCase)
		Catch ex As Exception
			Return False
		End Try
	End Function
	''' <summary>
	''' Runs forever on its own thread and wakes every 10 s. When the interval has passed, it
	''' refetches every registered feed, parses it, and pushes each watched item whose value
	''' changed. The interval is read once at start, with a default of 30 minutes. Text that is not
	''' numeric gives 0, which means a refresh on every wake.
	''' </summary>
	Private Sub RSSWatchThreadProc()
		Dim ds As DataSet = Nothing
		Dim rssFeed As RSSItem
		Dim rssWatch As RSSWatchItem
		Dim count As Integer
		Dim RSSUpdateInterval As Integer = 9
		Dim newData As String = ""

		RSSUpdateInterval = CInt(Val(Trim(SyvoNia.Global_Utils.GetSettingWithFile("", "Settings", "RSSUpdateInterval", "30", "velbeVan.ini"))))

		SyvoNia.Global_Vars2.hsiface.WriteLog(IFACE_NAME, "RSS watch thread started. Update interval is " & RSSUpdateInterval.ToString & " Minute(s).")

		While True
            If DateDiff(DateInterval.Minute, LastGet, DateTime.Now) >= RSSUpdateInterval Then
                LastGet = DateTime.Now

                ' Clearing here forces fresh downloads on this pass. It also makes GetRSSData
                ' download again after each refresh.
                RSSDataCache.Clear()
                If RSSItems.Count > 0 Then
                    For count = 0 To RSSItems.Count - 1
                        Try
                            rssFeed = DirectCast(RSSItems.GetByIndex(count), RSSItem)
                        Catch
                            Continue For
                        End Try
                        If RSSDataCache.ContainsKey(rssFeed.url) = False Then
                            Try
                                ' With no client connected, the feed is skipped for this pass. Its
                                ' stored values stay unchanged, so a change is pushed on a later
                                ' pass that has clients.
                                If HST_Server.ClientTable.Count = 0 Then Continue For
                                WriteDebug("RSS WATCH: Getting new data from URL: " & rssFeed.url)
                                If rssFeed.url.StartsWith("file://") Then
                                    newData = System.IO.File.ReadAllText(FixURLPath(rssFeed.url))
                                Else
                                    Dim client As New System.Net.WebClient()
                                    client.Credentials = New System.Net.NetworkCredential(rssFeed.user, rssFeed.pass)
                                    Try
                                        newData = client.DownloadString(FixURLPath(rssFeed.url))
                                    Catch ex As Exception
                                        WriteDebug("RSS URL not responding: " & rssFeed.url)
                                        Continue For
                                    End Try
                                    client.Dispose()
                                End If
                                ' Text starting with "<nodata>" is not cached, but it is still
                                ' parsed below.
                                If newData.StartsWith("<nodata>") = False Then RSSDataCache.TryAdd(rssFeed.url, newData)
                            Catch ex As Exception
                            End Try
                        Else
                            newData = RSSDataCache.Item(rssFeed.url)
                        End If
                        Try
                            Dim myXMLReader As New XmlTextReader(New IO.StringReader(newData))
                            ' With no resolver, DTD and external entity references are not fetched
                            ' while the XML is parsed.
                            myXMLReader.XmlResolver = Nothing

                            If rssFeed.use_toolkit = True Then
                            ElseIf rssFeed.use_rssparser = True Then
                                Dim rsspr As New SyvoNia.clsRSSParser
                                ds = rsspr.ProcessData(newData)
                            Else
                                ' ds is disposed and set to Nothing after each feed, so every feed
                                ' is read into a new DataSet.
                                If ds Is Nothing Then ds = New DataSet
                                ds.Clear()
                                ds.ReadXml(myXMLReader)
                            End If
                            If rssFeed.RSSWatchItems.Count > 0 Then
                                Dim count2 As Integer
                                Dim newVal As String
                                For count2 = 0 To rssFeed.RSSWatchItems.Count - 1
                                    rssWatch = DirectCast(rssFeed.RSSWatchItems.GetByIndex(count2), RSSWatchItem)
                                    newVal = FindRSSItem(ds, rssWatch.Table, rssWatch.Item)
                                    ' The comparison uses raw text. Value is updated after the
                                    ' push, so each change is sent once.
                                    If newVal <> rssWatch.Value Then
                                        ' Send notification to clients
                                        Dim item As String = rssWatch.Item
                                        ' GetRSSData stores Celsius item names when the setting
                                        ' says Celsius. Here they are mapped back to the
                                        ' Fahrenheit names that clients asked for. Example: a
                                        ' watch stored as "temp_C" is reported as "temp_F".
                                        If rssFeed.url.Contains("worldweatheronline.com") Or rssFeed.url.Contains("weather.homeseer.com") Then

                                            ' The setting text is converted to Boolean. Text that
                                            ' is neither True nor False throws, and this feed's
                                            ' Catch handles it.
                                            Dim tmp As Boolean = GetSettingWithFile("", "Settings", "gGlobalTempScaleF", "True", "settings.ini")
                                            If tmp = False Then
                                                Select Case item
                                                    Case "temp_C"
                                                        item = "temp_F"
                                                    Case "tempMaxC"
                                                        item = "tempMaxF"
                                                    Case "tempMinC"
                                                        item = "tempMinF"
                                                End Select
                                            End If
                                        End If
                                        WriteDebug("RSS WATCH: Item changed, OLD: " & rssWatch.Value & " New: " & newVal)
                                        ' The message is "RSSDATACHANGE|" followed by url, table,
                                        ' item and the HTML-decoded value, each ended by Chr(3),
                                        ' then Chr(2) as the terminator.
                                        Dim sStr As String = "RSSDATACHANGE|"
                                        sStr = sStr & rssFeed.url & Chr(3)
                                        sStr = sStr & rssWatch.Table & Chr(3)
                                        sStr = sStr & item & Chr(3)
                                        sStr = sStr & WebUtility.HtmlDecode(newVal) & Chr(3)
                                        HST_Server.SendToClients(sStr & Chr(2))

                                        rssWatch.Value = newVal
                                    End If
                                Next
                            End If
                            myXMLReader = Nothing
                            If ds IsNot Nothing Then
                                ds.Dispose()
                                ds = Nothing
                            End If
                            WriteDebug("RSS WATCH: Done getting new data...")

                        Catch ex As Exception
                            ' A failure is logged for this feed only, and the loop moves on to the
                            ' next feed.
                            SyvoNia.Global_Vars2.hsiface.WriteLog(IFACE_NAME, "Warning, could not update RSS data for URL: " & rssFeed.url & " More info: " & ex.Message)
                        End Try
                    Next
                End If
            End If

            Threading.Thread.Sleep(10000)
        End While
	End Sub
    ''' <summary>
    ''' Starts the watch thread on the first call. An item that is already watched is answered from
    ''' its stored value. Otherwise the feed text is fetched or taken from the cache, the item is
    ''' found, and the feed and item are registered so the watch thread keeps them current. The
    ''' result is HTML-decoded, or "" on failure.
    ''' </summary>
    Public Function GetRSSData(ByVal url As String, ByVal table As String, ByVal item As String, ByVal user As String, ByVal pass As String) As String
        Try
            If RSSWatchThread Is Nothing Then
                RSSWatchThread = New Threading.Thread(AddressOf RSSWatchThreadProc)
                RSSWatchThread.Start()
            End If
            ' When the setting selects Celsius, a request for "temp_F" is looked up, and stored,
            ' under "temp_C". The watch thread maps the name back when it pushes a change.
            If url.Contains("worldweatheronline.com") Or url.Contains("weather.homeseer.com") Then
                Dim tmp As Boolean = GetSettingWithFile("", "Settings", "gGlobalTempScaleF", "True", "settings.ini")
                If tmp = False Then
                    Select Case item
                        Case "temp_F"
                            item = "temp_C"
                        Case "tempMaxF"
                            item = "tempMaxC"
                        Case "tempMinF"
                            item = "tempMinC"
                    End Select
                End If
            End If
            Dim myData As String = ""
            Dim ds As DataSet = Nothing
            Dim myRSSItem As RSSItem = Nothing
            Dim use_toolkit As Boolean = False
            Dim use_rssparser As Boolean = False
            Dim thedata As String = ""
            If RSSItems.Contains(url) Then
                Try
                    myRSSItem = DirectCast(RSSItems.Item(url), RSSItem)
                    WriteDebug("Found saved RSS DB entry for URL: " & url)
                Catch ex As Exception

                End Try
            ElseIf RSSItems.Contains(url.Replace("free.worldweatheronline.com/feed", "api.worldweatheronline.com/free/v1")) Then
                Try
                    myRSSItem = DirectCast(RSSItems.Item(url.Replace("free.worldweatheronline.com/feed", "api.worldweatheronline.com/free/v1")), RSSItem)
                    WriteDebug("Found saved RSS DB entry for URL: " & url.Replace("free.worldweatheronline.com/feed", "api.worldweatheronline.com/free/v1"))
                Catch ex As Exception

                End Try
            End If
            If myRSSItem IsNot Nothing Then
                ' The key looks like "current_condition temp_C". The stored value is kept current
                ' by the watch thread, so a repeated request costs no download.
                If myRSSItem.RSSWatchItems.Contains(table & " " & item) Then
                    Dim myRSSWatchItem As RSSWatchItem = DirectCast(myRSSItem.RSSWatchItems.Item(table & " " & item), RSSWatchItem)
                    Return WebUtility.HtmlDecode(myRSSWatchItem.Value)
                End If
            End If

            If RSSDataCache.ContainsKey(url) Then
                thedata = RSSDataCache.Item(url)
            Else
                Try
                    If url.StartsWith("file://") Then
                        thedata = System.IO.File.ReadAllText(FixURLPath(url))
                        WriteDebug("Adding new RSS DB entry for FILE: " & url)
                    Else
                        Dim client As New System.Net.WebClient()
                        client.Credentials = New System.Net.NetworkCredential(user, pass)
                        Try
                            thedata = client.DownloadString(FixURLPath(url))
                            ' If the old address answers with "<error>", the rewritten address is
                            ' tried. If that succeeds, url is switched to it, so the cache entry,
                            ' the RSSItems key and the log all use the new address.
                            If url.ToLower.Contains("free.worldweatheronline.com") Then
                                ' old api
                                If thedata.Contains("<error>") Then
                                    thedata = client.DownloadString(FixURLPath(url.Replace("free.worldweatheronline.com/feed", "api.worldweatheronline.com/free/v1")))
                                    If thedata.Contains("<error>") = False Then url = url.Replace("free.worldweatheronline.com/feed", "api.worldweatheronline.com/free/v1")
                                End If
                            End If
                            WriteDebug("Adding new RSS DB entry for URL: " & url)
                        Catch ex As Exception
                            WriteDebug("RSS URL not responding: " & url)
                            ' A failed download returns "" without registering anything, so the
                            ' next call tries again.
                            Return ""
                        End Try


                    End If
                    If thedata.StartsWith("<nodata>") = False Then RSSDataCache.TryAdd(url, thedata)
                Catch ex As Exception
                End Try
            End If


            ' Text that cannot be parsed returns "" and registers nothing.
            Try
                Dim myXMLReader As New XmlTextReader(New IO.StringReader(thedata))
                myXMLReader.XmlResolver = Nothing
                ds = New DataSet
                Try
                    ds.ReadXml(myXMLReader)
                Catch ex As Exception
                    WriteDebug("Error getting RSS data(4): " & ex.Message & " URL: " & url)
                    Return ""
                End Try
            Catch ex As Exception
                WriteDebug("Error getting RSS data(3): " & ex.Message & " URL: " & url)
                Return ""
            End Try

            If ds IsNot Nothing Then

                myData = FindRSSItem(ds, table, item)

                ' A new feed is registered with both parser flags False, so the watch thread reads
                ' it with DataSet.ReadXml.
                If myRSSItem Is Nothing Then
                    myRSSItem = New RSSItem
                    myRSSItem.use_toolkit = use_toolkit
                    myRSSItem.use_rssparser = use_rssparser
                    myRSSItem.url = url
                    myRSSItem.user = user
                    myRSSItem.pass = pass
                    RSSItems.Add(url, myRSSItem)
                End If
                Dim myRSSWatchItem As New RSSWatchItem
                myRSSWatchItem.Table = table
                myRSSWatchItem.Item = item
                myRSSWatchItem.Value = myData
                ' The raw, undecoded value is stored, because the watch thread compares raw text.
                myRSSItem.RSSWatchItems.Add(table & " " & item, myRSSWatchItem)



            End If

            WriteDebug("Done adding new RSS DB entry")
            System.Console.WriteLine("RSS ITEM: " & myData)
            ' Only the returned copy is decoded; for example "&amp;" becomes "&".
            myData = WebUtility.HtmlDecode(myData)
            System.Console.WriteLine("RSS ITEM after decode: " & myData)
            Return myData
        Catch ex As Exception
            WriteDebug("Error getting RSS data(1): " & ex.Message)
            Return ""
        End Try

    End Function

	''' <summary>
	''' Searches tables whose names match case-insensitively and collects the matching column's
	''' value from every row, joined by Chr(4). Example: three rows with a "title" column give
	''' "A"+Chr(4)+"B"+Chr(4)+"C". The first matching table that has the column wins. No match
	''' returns "".
	''' </summary>
	Private Function FindRSSItem(ByVal ds As DataSet, ByVal table As String, ByVal item As String) As String

		Dim exists As Boolean
		Dim recordcounter As Integer
		Dim Columns As DataColumnCollection
		Dim Rows As DataRowCollection
		Dim Row As DataRow
		Dim rowcounter As Integer
		Dim columncounter As Integer
		Dim strRet As String = ""
		Try
			For recordcounter = 0 To ds.Tables.Count - 1
				If ds.Tables(recordcounter).TableName.ToLower = table.ToLower Then
					Rows = ds.Tables(recordcounter).Rows
					Columns = ds.Tables(recordcounter).Columns
					For rowcounter = 0 To Rows.Count - 1
						Row = Rows(rowcounter)
						For columncounter = 0 To Row.ItemArray.Length - 1
							' Caption returns ColumnName when no caption was set, so this is in
							' effect a case-insensitive column-name match.
							If Columns(columncounter).Caption.ToLower = item.ToLower Then
								exists = True
								If strRet = "" Then
									strRet = Row(columncounter).ToString
								Else
									strRet = strRet & Chr(4) & Row(columncounter).ToString
								End If
							End If
						Next
					Next
					If exists Then
						Return strRet
					End If
				End If
			Next
			Return ""
		Catch ex As Exception
			SyvoNia.Global_Vars2.hsiface.WriteLog(IFACE_NAME, "Error getting RSS data(2): " & ex.Message)
			Return ""
		End Try
	End Function

#End Region

#Region "Utility Functions"

	''' <summary>
	''' Returns -1 for Nothing, blank or non-numeric input, so a real "-1" cannot be told apart from
	''' bad input. Example: "3" gives 3, "2.7" gives 3 after CInt rounding, and "abc" gives -1.
	''' </summary>
	Friend Function GetStringNumber(ByVal sIn As String) As Integer
		Dim sNum As Integer = -1

		If sIn Is Nothing Then Return -1
		If sIn.Trim = "" Then Return -1
		If IsNumeric(sIn) = False Then Return -1

		Try
			sNum = CInt(Val(sIn.Trim))
		Catch ex As Exception
			sNum = -1
		End Try
		GetStringNumber = sNum
	End Function
	''' <summary>
	''' Uses the same rules as GetStringNumber but keeps the fraction. Example: "2.7" gives 2.7, and
	''' non-numeric input gives -1.
	''' </summary>
	Friend Function GetStringDouble(ByVal sIn As String) As Double
		Dim sNum As Double = -1

		If sIn Is Nothing Then Return -1
		If sIn.Trim = "" Then Return -1
		If IsNumeric(sIn) = False Then Return -1


		Try
			sNum = Val(sIn.Trim)
		Catch ex As Exception
			sNum = -1
		End Try
		GetStringDouble = sNum
	End Function
	''' <summary>
	''' Returns the file names, without folders, of scripts in the top level of the scripts folder
	''' with any of five extensions, joined by Chr(3). Returns "" when there are none.
	''' </summary>
	Friend Function GetScripts() As String
		Console.WriteLine("GetScripts")
		Try
			Dim myFiles As System.Collections.ObjectModel.ReadOnlyCollection(Of String) = Nothing
			Dim filters(4) As String

			filters(0) = "*.vb"
			filters(1) = "*.vbs"
			filters(2) = "*.txt"
			filters(3) = "*.js"
			filters(4) = "*.cs"

			Try
                ' If listing fails, for example because the folder is missing, myFiles stays
                ' Nothing and the result is "".
                myFiles = My.Computer.FileSystem.GetFiles(Scheduler.Global_Utils.FixPath(gExePath & "\scripts\"), FileIO.SearchOption.SearchTopLevelOnly, filters)
            Catch
			End Try

			Dim sReturn As New List(Of String)

			If myFiles IsNot Nothing Then
				If myFiles.Count > 0 Then
					For Each sFile As String In myFiles
						If sFile IsNot Nothing Then
							If sFile.Trim <> "" Then
								Try
									sFile = System.IO.Path.GetFileName(sFile)
									sReturn.Add(sFile)
								Catch
								End Try
							End If
						End If
					Next
				End If
			End If

			If sReturn.Count = 0 Then Return ""

			Return Join(sReturn.ToArray, Chr(3))
		Catch ex As Exception
			Console.WriteLine("Error getting HS scripts: " & ex.Message)
			Return ""
		End Try
	End Function

#End Region

#Region "Music Player"



    ''' <summary>
    ''' Rebuilds MusicPlugs and MusicAPIs from the loaded plug-ins. Each music-capable plug-in gets
    ''' the next number from 1, in enumeration order, and exactly one player, because Loops is 1.
    ''' Example: plug-ins A (no music), B, and C with instance "Zone" give K1=B and K2="C:Zone",
    ''' plus K1_1 and K2_1. Numbers can shift when the set of plug-ins changes.
    ''' </summary>
    Friend Sub Get_Music_Plugs()
        Dim fnd As Integer
        Dim runNum As Integer
        Dim local_holder As MusicPlug


        If MusicPlugs Is Nothing Then MusicPlugs = New SortedList
        If MusicAPIs Is Nothing Then MusicAPIs = New SortedList
        Dim PIobject As AbstractPluginHolder
        Dim PICapab As Integer
        Dim PIName As String

        MusicAPIs.Clear()
        MusicPlugs.Clear()

        Try

            fnd = 0

            PIName = ""
            runNum = 0
            Dim caps As Integer
            For runNum = 0 To PluginUtil.IOobjs.Count - 1

                Try
                    PIobject = PluginUtil.IOobjs.Values(runNum)
                Catch ex As Exception
                    Continue For
                End Try
                If (PIobject Is Nothing) Then
                    Continue For
                End If
                Try
                    caps = PIobject.LoadCapabilities
                Catch ex As Exception
                    ' Assigning Nothing to an Integer gives 0, so a plug-in whose capabilities
                    ' cannot be read is skipped.
                    caps = Nothing
                    SyvoNia.Global_Vars2.hsiface.WriteLog("HSTouch ServerWarning", "HSTouch had an Error retrieving the capabilities for a media plugin with Error =  " & ex.Message)
                End Try

                If (caps And HomeSeerAPI.Enums.eCapabilities.CA_Music) = HomeSeerAPI.Enums.eCapabilities.CA_Music Then
                    fnd = fnd + 1
                    local_holder = New MusicPlug


                    Try
                        PIName = PIobject.PluginName
                        ' The instance name is appended after a colon. GetMusicAPIFromPlug matches
                        ' APIName against this combined name.
                        If PIobject.InstanceName <> "" Then
                            PIName = PIName & ":" & PIobject.InstanceName
                        End If
                    Catch ex As Exception
                        PIName = ""
                    End Try

                    SyvoNia.Global_Vars2.hsiface.WriteLog(IFACE_NAME, "Found music plugin: " & PIName)

                    local_holder.Name = PIName
                    local_holder.PINum = fnd
                    local_holder.PI = PIobject

                    MusicPlugs.Add("K" & fnd.ToString, local_holder)

                    Dim MMAPI As MusicAPI = Nothing
                    Dim api_count As Integer = 0
                    Dim Loops As Integer

                    Try
                        Loops = 1
                    Catch ex As Exception
                        Loops = 0
                    End Try
                    If Loops > 0 Then
                        For api_count = 1 To Loops

                            Dim NewStruct As New clsMusicAPIHold
                            Try
                                Dim name As String
                                Dim inst As String
                                If local_holder.Name.Contains(":") Then
                                    name = local_holder.Name.Split(":"c)(0)
                                    inst = local_holder.Name.Split(":"c)(1)
                                Else
                                    name = local_holder.Name
                                    inst = ""
                                End If

                                ' If the interface cast fails, MMAPI stays Nothing and no player
                                ' is added. The MusicPlugs entry added above remains.
                                MMAPI = New MusicAPI(DirectCast(PIobject.GetInterface, HomeSeerAPI.IMediaAPI_HS))
                            Catch ex As Exception
                                MMAPI = Nothing
                            End Try


                            If MMAPI IsNot Nothing Then
                                Try
                                    NewStruct.API = MMAPI
                                Catch ex As Exception
                                    SyvoNia.Global_Vars2.hsiface.WriteLog("HSTouch Server Error", "Exception loading music plug-in: " & ex.Message)
                                    Continue For
                                End Try

                                Dim myKey As String = "K" & fnd.ToString & "_" & api_count.ToString
                                NewStruct.APINum = api_count
                                NewStruct.APIName = PIName
                                NewStruct.PINum = fnd
                                NewStruct.PIName = PIName

                                MusicAPIs.Add(myKey, NewStruct)
                                WriteDebug("Adding music API: " & myKey)
                                Try
                                    ' An existing timer for this key is disposed and replaced. The
                                    ' replacement's SupportsNotify is left False, so it polls.
                                    If MusicTimers.ContainsKey(myKey) Then
                                        Dim Timers As clsMusicTimers = New clsMusicTimers(NewStruct)
                                        Try
                                            DirectCast(MusicTimers(myKey), clsMusicTimers).MTimer.Dispose()
                                            MusicTimers.Remove(myKey)
                                        Catch ex As Exception

                                        End Try
                                        Try
                                            MusicTimers.Add(myKey, Timers)
                                        Catch ex As Exception

                                        End Try
                                        Timers.MTimer.Interval = 1500
                                        Timers.MTimer.Enabled = True
                                        Timers.MTimer.Start()
                                    Else
                                        Dim supports_notify As Boolean = False
                                        Try
                                            ' When the plug-in raises generic callbacks, the timer
                                            ' still ticks but skips polling.
                                            supports_notify = PIobject.RaisesGenericCallbacks
                                        Catch ex As Exception
                                            supports_notify = False
                                        End Try

                                        Dim Timers As clsMusicTimers = New clsMusicTimers(NewStruct)
                                        Timers.SupportsNotify = supports_notify
                                        Try
                                            MusicTimers.Add(myKey, Timers)
                                        Catch ex As Exception

                                        End Try
                                        Timers.MTimer.Interval = 1500
                                        Timers.MTimer.Enabled = True
                                        Timers.MTimer.Start()
                                    End If

                                Catch ex As Exception

                                End Try


                            End If
                        Next
                    End If

                End If
            Next
        Catch ex As Exception
            SyvoNia.Global_Vars2.hsiface.WriteLog("HSTouch Server Warning", "Could not enumerate Music API instances: " & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' A linear search by player number, with the name compared after trimming and ignoring case.
    ''' The first match in key order is returned, or Nothing if none matches.
    ''' </summary>
    Friend Function GetMusicAPIFromPlug(ByVal APINum As Integer, ByVal APIName As String) As clsMusicAPIHold
        Dim runCount As Integer
        Dim retval As clsMusicAPIHold = Nothing
        For runCount = 0 To MusicAPIs.Count - 1
            retval = DirectCast(MusicAPIs.GetByIndex(runCount), clsMusicAPIHold)
            If retval IsNot Nothing Then
                If retval.APINum = APINum And retval.APIName.Trim.ToLower = APIName.Trim.ToLower Then
                    Return retval
                End If
            End If
        Next
        Return Nothing
    End Function
    ''' <summary>
    ''' parts(0) is the plug number and parts(1) the player number. On bad input, "ID|-999|ERROR"
    ''' plus Chr(2) is sent to sender and MMAPI is left Nothing. If parts has fewer than two items,
    ''' it returns with no reply. The plug-ins are enumerated on demand when no API is known yet.
    ''' </summary>
    Friend Sub GetMusicAPI(ByRef parts() As String, ByRef sender As ClientConnection, ByVal ID As Integer, ByRef MMAPI As clsMusicAPIHold)
        MMAPI = Nothing
        If parts Is Nothing Then Exit Sub
        If parts.Length < 2 Then Exit Sub
        If MusicAPIs.Count = 0 Then Get_Music_Plugs()

        Try

            Dim sPlugNum As Integer = GetStringNumber(parts(0))
            If sPlugNum < 0 Then
                sender.SendData(ID & "|" & (-999) & "|ERROR" & Chr(2))
                SyvoNia.Global_Vars2.hsiface.WriteLog("HSTouch Server Warning", "PlayerStatus called with a bad Plug ID: " & sPlugNum.ToString)
                Exit Sub
            End If
            Dim MusicPlug As MusicPlug
            MusicPlug.PI = Nothing
            Try
                ' A missing key gives a Nothing item. Casting Nothing to the structure yields a
                ' default value whose PI is Nothing, which leads to the branch below.
                MusicPlug = DirectCast(MusicPlugs("K" & sPlugNum.ToString), MusicPlug)
            Catch ex As Exception
                MusicPlug = Nothing
            End Try

            ' An unknown plug number with at least one known API returns the first API in key
            ' order without checking the player number. Example: {"7","1"} with only K1_1 returns
            ' K1_1.
            If MusicPlug.PI Is Nothing Then
                If MusicAPIs.Count > 0 Then
                    MMAPI = DirectCast(MusicAPIs.GetByIndex(0), clsMusicAPIHold)
                    Exit Sub
                Else
                    sender.SendData(ID & "|" & (-999) & "|ERROR" & Chr(2))
                    SyvoNia.Global_Vars2.hsiface.WriteLog("HSTouch Server Warning", "PlayerStatus called with a Plug ID " & sPlugNum.ToString & ", which did not match a Plug-In instance.")
                    Exit Sub
                End If
            End If

            Dim sPlayerNum As Integer = GetStringNumber(parts(1))
            ' Player numbers start at 1, matching the api_count keys built in Get_Music_Plugs.
            If sPlayerNum < 1 Then
                sender.SendData(ID & "|" & (-999) & "|ERROR" & Chr(2))
                SyvoNia.Global_Vars2.hsiface.WriteLog("HSTouch Server Warning", "PlayerStatus called with a bad Player ID: " & sPlayerNum.ToString)
                Exit Sub
            End If

            MMAPI = Nothing
            Try
                MMAPI = DirectCast(MusicAPIs("K" & sPlugNum.ToString & "_" & sPlayerNum.ToString), clsMusicAPIHold)
            Catch ex As Exception
                MMAPI = Nothing
            End Try
            If MMAPI Is Nothing OrElse MMAPI.API Is Nothing Then
                sender.SendData(ID & "|" & (-999) & "|ERROR" & Chr(2))
                SyvoNia.Global_Vars2.hsiface.WriteLog("HSTouch Server Warning", "PlayerStatus called with a Player ID " & sPlugNum.ToString & ", which did not match a MusicAPI instance.")
                Exit Sub
            End If

        Catch ex As Exception
            SyvoNia.Global_Vars2.hsiface.WriteLog("HSTouch Server Error", "Exception in GetMusicAPI:" & ex.Message)
            MMAPI = Nothing
        End Try

    End Sub
    ''' <summary>
    ''' Returns the items sorted by SortedList's default comparer, with duplicates and Nothing
    ''' entries dropped, because Add throws on those and the error is skipped. Arrays of up to three
    ''' items come back unchanged and unsorted. Example: {"b","a","b","c"} gives {"a","b","c"}.
    ''' Because ar is ByRef, the caller's variable is replaced too.
    ''' </summary>
    Public Function SortArray(ByRef ar() As String) As String()
        Dim count As Integer
        Dim hold As New SortedList
        If ar Is Nothing Then Return Nothing
        Try
            If UBound(ar) < 2 Then Return ar
            For count = 0 To UBound(ar)
                Try
                    hold.Add(ar(count), ar(count))
                Catch ex As Exception

                End Try
            Next
            ReDim ar(hold.Count - 1)
            For count = 0 To hold.Count - 1
                ar(count) = CStr(hold.GetByIndex(count))
            Next
        Catch ex As Exception

        End Try
        Return ar
    End Function
#End Region
End Module
End Namespace
