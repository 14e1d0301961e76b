' Handles music-player requests from a client connection and answers on the same connection. Each
' handler first splits the pipe-delimited parms into dataArray and passes the whole array, with
' sender and id, to GetMusicAPI to get a player wrapper. It then calls one method of that
' wrapper's API. The handlers read their own arguments only from index 2 onward. Every reply is
' the request id, a pipe, a payload or ERROR text, and a closing Chr(2). List payloads separate
' items with Chr(3), and playlist entries also separate records with Chr(4).
Option Explicit On
Imports System.Web
Imports System.Text

Imports HomeSeerAPI
Imports Scheduler
Imports System.Collections.Generic
Imports System.Runtime.InteropServices
Imports System.Runtime.Serialization.Formatters.Binary

Imports SyvoNia.Web
Imports SyvoNia.Web.Targets
Imports HomeSeerAPI.Web
Imports System.Web.Script.Serialization
Imports Newtonsoft.Json

Imports SyvoNia.Extensions

Namespace Scheduler.VELBEVAN
Partial Public Class HSTServer

    ''' <summary>
    ''' Runs one player command chosen by the number at index 2, then replies through ReplySuccess
    ''' only if the chosen API call did not throw. Index 3 is read twice, once as a number for
    ''' shuffle, repeat and volume and once as raw text for track title and position, so one field
    ''' serves whichever meaning the command needs.
    ''' </summary>
    Protected Sub MusicCommand_PlayerCommand(Command_Args As Command_Data)
        Dim MusicAPI As clsMusicAPIHold = Nothing
        Try
            'Splits the incoming data arguments
            Command_Args.dataArray = Split(Command_Args.parms, "|")
        Catch ex As Exception
            ' A failed split leaves dataArray as Nothing instead of ending the request here; the
            ' reply is then decided by the MusicAPI checks that follow.
            Command_Args.dataArray = Nothing
        End Try

        'Gets the MusicAPI information
        GetMusicAPI(Command_Args.dataArray, Command_Args.sender, CInt(Command_Args.id), MusicAPI)

        'Exits if there is no musicAPI or if the list is empty
        If MusicAPI Is Nothing OrElse MusicAPI.API Is Nothing Then
            ' A missing wrapper and a wrapper without an API object both get the same plain ERROR
            ' reply.
            Command_Args.sender.SendData(Command_Args.id & "|ERROR" & Chr(2))
            Exit Sub
        End If

        ' With fewer than three fields there is no command number at index 2. For example, "a|b"
        ' has length 2 and is refused before the command is parsed.
        If Command_Args.dataArray.Length < 3 Then
            Command_Args.sender.SendData(Command_Args.id & "|ERROR" & Chr(2))
            Exit Sub
        End If

        Dim mcID As Integer = GetStringNumber(Command_Args.dataArray(2))

        ' -1 means "no numeric argument given". SHUFFLE_MODE, REPEAT_MODE and VOL refuse any value
        ' below zero, so a negative number sent by the client is refused in the same way as a
        ' missing one.
        Dim shuffleOrRepeat As Integer = -1
        Dim trackName As String = ""
        Dim playListURI As String = ""
        Dim extraParam As String = ""

        ' Optional arguments are filled by position and keep their defaults when absent. Index 3
        ' feeds both shuffleOrRepeat and trackName, index 4 feeds playListURI and index 5 feeds
        ' extraParam. A four-field request therefore leaves playListURI and extraParam empty.
        If UBound(Command_Args.dataArray) >= 3 Then
            shuffleOrRepeat = GetStringNumber(Command_Args.dataArray(3))
            trackName = Command_Args.dataArray(3)
            If UBound(Command_Args.dataArray) >= 4 Then
                playListURI = Command_Args.dataArray(4)
                If UBound(Command_Args.dataArray) >= 5 Then extraParam = Command_Args.dataArray(5)
            End If
        End If

        ' Converting an Integer to an enum does not check the value. A number with no matching
        ' member still converts and then falls to Case Else, which replies "Unknown Command".
        Dim mc As music_commands = CType(mcID, music_commands)

        WriteDebug("PlayerCommand: " & mcID.ToString & "->" & mc.ToString)

        ' Each case wraps its API call so that an exception sends ERROR and exits before
        ' ReplySuccess. Only a case that finishes without throwing reaches the success reply after
        ' the Select.
        Select Case mc
            ' INPUTSOURCE passes the numeric index-3 value and the index-4 text, without checking
            ' that either was supplied.
            Case music_commands.INPUTSOURCE
                Try
                    ' Errors here send the ERROR reply, so the client does not receive success
                    ' when the input source was not changed.
                    MusicAPI.API.SetInputSource(shuffleOrRepeat, playListURI)
                Catch ex As Exception
                    Command_Args.sender.SendData(Command_Args.id & "|ERROR" & Chr(2))
                    Exit Sub
                End Try
            Case music_commands.PLAY
                Try
                    MusicAPI.API.Play()
                Catch ex As Exception
                    Command_Args.sender.SendData(Command_Args.id & "|ERROR" & Chr(2))
                    Exit Sub
                End Try
            Case music_commands.PAUSE
                Try
                    MusicAPI.API.Pause()
                Catch ex As Exception
                    Command_Args.sender.SendData(Command_Args.id & "|ERROR" & Chr(2))
                    Exit Sub
                End Try
            Case music_commands.PLAYIFPAUSED
                Try
                    MusicAPI.API.PlayIfPaused()
                Catch ex As Exception
                    Command_Args.sender.SendData(Command_Args.id & "|ERROR" & Chr(2))
                    Exit Sub
                End Try
            Case music_commands.STOP
                Try
                    MusicAPI.API.StopPlay()
                Catch ex As Exception
                    Command_Args.sender.SendData(Command_Args.id & "|ERROR" & Chr(2))
                    Exit Sub
                End Try
            Case music_commands.NEXT
                Try
                    MusicAPI.API.TrackNext()
                Catch ex As Exception
                    Command_Args.sender.SendData(Command_Args.id & "|ERROR" & Chr(2))
                    Exit Sub
                End Try
            Case music_commands.PREV
                Try
                    MusicAPI.API.TrackPrev()
                Catch ex As Exception
                    Command_Args.sender.SendData(Command_Args.id & "|ERROR" & Chr(2))
                    Exit Sub
                End Try
            Case music_commands.START
                Try
                    MusicAPI.API.StartPlay()
                Catch ex As Exception
                    Command_Args.sender.SendData(Command_Args.id & "|ERROR" & Chr(2))
                    Exit Sub
                End Try
            Case music_commands.VOLUP
                Try
                    MusicAPI.API.VolumeUp()
                Catch ex As Exception
                    Command_Args.sender.SendData(Command_Args.id & "|ERROR" & Chr(2))
                    Exit Sub
                End Try
            Case music_commands.VOLDN
                Try
                    MusicAPI.API.VolumeDown()
                Catch ex As Exception
                    Command_Args.sender.SendData(Command_Args.id & "|ERROR" & Chr(2))
                    Exit Sub
                End Try
            Case music_commands.MUTE
                Try
                    MusicAPI.API.Mute()
                Catch ex As Exception
                    Command_Args.sender.SendData(Command_Args.id & "|ERROR" & Chr(2))
                    Exit Sub
                End Try
            Case music_commands.UNMUTE
                Try
                    MusicAPI.API.UnMute()
                Catch ex As Exception
                    Command_Args.sender.SendData(Command_Args.id & "|ERROR" & Chr(2))
                    Exit Sub
                End Try
            Case music_commands.SHUFFLE
                Try
                    MusicAPI.API.ShuffleToggle()
                Catch ex As Exception
                    Command_Args.sender.SendData(Command_Args.id & "|ERROR" & Chr(2))
                    Exit Sub
                End Try
            Case music_commands.SHUFFLE_MODE
                ' Index 3 must parse to zero or more before the mode is set. The error text names
                ' the missing parameter so the client can tell this failure apart from an API
                ' failure.
                If shuffleOrRepeat < 0 Then
                    Command_Args.sender.SendData(Command_Args.id & "|ERROR - Additional Parameter (Shuffle) Missing " & Chr(2))
                    Exit Sub
                End If
                Try
                    ' The number is cast to shuffle_modes without a range check; any non-negative
                    ' value is handed to the API setter.
                    MusicAPI.API.Shuffle = CType(shuffleOrRepeat, shuffle_modes)
                Catch ex As Exception
                    Command_Args.sender.SendData(Command_Args.id & "|ERROR" & Chr(2))
                    Exit Sub
                End Try
            Case music_commands.REPEAT_MODE
                If shuffleOrRepeat < 0 Then
                    Command_Args.sender.SendData(Command_Args.id & "|ERROR - Additional Parameter (Repeat) Missing " & Chr(2))
                    Exit Sub
                End If
                Try
                    ' The number is cast to repeat_modes in the same way, so an out-of-range value
                    ' reaches the setter and only an exception from it produces ERROR.
                    MusicAPI.API.Repeat = CType(shuffleOrRepeat, repeat_modes)
                Catch ex As Exception
                    Command_Args.sender.SendData(Command_Args.id & "|ERROR" & Chr(2))
                    Exit Sub
                End Try
            Case music_commands.VOL
                If shuffleOrRepeat < 0 Then
                    Command_Args.sender.SendData(Command_Args.id & "|ERROR - Additional Parameter (Volume) Missing " & Chr(2))
                    Exit Sub
                End If
                Try
                    ' Volume receives the parsed integer as is; the only check made here is that
                    ' it is not negative.
                    MusicAPI.API.Volume = shuffleOrRepeat
                Catch ex As Exception
                    Command_Args.sender.SendData(Command_Args.id & "|ERROR" & Chr(2))
                    Exit Sub
                End Try
            Case music_commands.TRACK_TITLE
                ' trackName starts as "" and is only replaced by a Split element, so the Nothing
                ' guard only covers unexpected input. The check after it also treats a value of
                ' only spaces as missing.
                If trackName Is Nothing Then trackName = ""
                If trackName.Trim.Length = 0 Then
                    Command_Args.sender.SendData(Command_Args.id & "|ERROR - Additional Parameter (Track Name) Missing " & Chr(2))
                    Exit Sub
                End If
                Try
                    ' SkipToTrack receives the raw, untrimmed index-3 text, not the parsed number.
                    MusicAPI.API.SkipToTrack(trackName)
                Catch ex As Exception
                    Command_Args.sender.SendData(Command_Args.id & "|ERROR" & Chr(2))
                    Exit Sub
                End Try

            Case music_commands.TRACK_POSITION
                If trackName Is Nothing Then trackName = ""
                If trackName.Trim.Length = 0 Then
                    Command_Args.sender.SendData(Command_Args.id & "|ERROR - Additional Parameter (position) Missing " & Chr(2))
                    Exit Sub
                End If
                Try
                    ' The position text is converted with CInt. "90" becomes 90 and "12.6" rounds
                    ' to 13. Non-numeric text such as "abc" throws, which the Catch turns into
                    ' ERROR.
                    MusicAPI.API.PlayerPosition = CInt(trackName)
                Catch ex As Exception
                    Command_Args.sender.SendData(Command_Args.id & "|ERROR" & Chr(2))
                    Exit Sub
                End Try

            Case music_commands.ADD_TRACK
                Try
                    ' ADD_TRACK checks no arguments. Fields that are absent reach the API as empty
                    ' strings.
                    MusicAPI.API.AddTrackToCurrentPlaylist(trackName, playListURI, extraParam)
                Catch ex As Exception
                    Command_Args.sender.SendData(Command_Args.id & "|ERROR" & Chr(2))
                    Exit Sub
                End Try
            Case music_commands.CLEAR_CURRENT_PLAYLIST
                Try
                    MusicAPI.API.ClearCurrentPlaylist()
                Catch ex As Exception
                    Command_Args.sender.SendData(Command_Args.id & "|ERROR" & Chr(2))
                    Exit Sub
                End Try

            Case Else
                Command_Args.sender.SendData(Command_Args.id & "|ERROR - Unknown Command " & Chr(2))
                Exit Sub
        End Select

        ' Reached only when the selected case completed without an exception.
        ReplySuccess(Command_Args)

    End Sub
    ''' <summary>
    ''' Returns one library listing selected by the mode number at index 2. Modes 1 to 4 take filter
    ''' arguments from index 3 onward, trimmed of spaces. Modes 5 and 6 take none. Each mode checks
    ''' its own minimum field count and sends its own reply, so nothing is sent after the Select.
    ''' </summary>
    Protected Sub MusicCommand_PlayerGetList(Command_Args As Command_Data)
        Dim MusicAPI As clsMusicAPIHold = Nothing

        Try
            'Splits the incoming data arguments
            Command_Args.dataArray = Split(Command_Args.parms, "|")
        Catch ex As Exception
            Command_Args.dataArray = Nothing
        End Try

        'Gets the MusicAPI information
        GetMusicAPI(Command_Args.dataArray, Command_Args.sender, CInt(Command_Args.id), MusicAPI)

        'Exits if there is no musicAPI or if the list is empty
        If MusicAPI Is Nothing OrElse Command_Args.dataArray.Length < 3 OrElse MusicAPI.API Is Nothing Then
            Command_Args.sender.SendData(Command_Args.id & "|" & "ERROR" & Chr(2))
            Exit Sub
        End If

        ' The mode is read from the trimmed index-2 text. Any value outside 1 to 6 reaches Case
        ' Else and gets "bad mode".
        Dim mode As Integer = GetStringNumber(Command_Args.dataArray(2).Trim)

        Select Case mode
            Case 1  'tracks

                ' Tracks need three filters at indexes 3 to 5, so at least 6 fields are required.
                ' "Exit Select" then skips the rest of this case.
                If Command_Args.dataArray.Length < 6 Then
                    Command_Args.sender.SendData(Command_Args.id & "|ERROR - low params for mode 1" & Chr(2))
                    Exit Select
                End If

                Dim tracks() As String
                Try
                    tracks = MusicAPI.API.LibGetTracks(Command_Args.dataArray(3).Trim, Command_Args.dataArray(4).Trim, Command_Args.dataArray(5).Trim)
                Catch ex As Exception
                    tracks = Nothing
                End Try
                ' A null result, an empty result and an API exception all give the same "call
                ' failed" reply.
                If tracks Is Nothing OrElse tracks.Length < 1 Then
                    Command_Args.sender.SendData(Command_Args.id & "|ERROR - call failed" & Chr(2))
                    Exit Select
                End If
                ' The tracks are sorted only when the first two filters are both blank; otherwise
                ' they keep the order the API returned. "And" evaluates both sides, which is
                ' harmless here because the operands only trim strings.
                If Command_Args.dataArray(3).Trim = "" And Command_Args.dataArray(4).Trim = "" Then
                    tracks = SortArray(tracks)
                End If
                Command_Args.sender.SendData(Command_Args.id & "|" & String.Join(Chr(3), tracks) & Chr(2))
            Case 2  'albums
                ' Albums use two filters at indexes 3 and 4, so at least 5 fields are required.
                If Command_Args.dataArray.Length < 5 Then
                    Command_Args.sender.SendData(Command_Args.id & "|ERROR - low params for mode 2" & Chr(2))
                    Exit Select
                End If

                Dim albums() As String
                Try
                    albums = MusicAPI.API.LibGetAlbums(Command_Args.dataArray(3).Trim, Command_Args.dataArray(4).Trim)
                Catch ex As Exception
                    albums = Nothing
                End Try
                If albums Is Nothing OrElse albums.Length < 1 Then
                    Command_Args.sender.SendData(Command_Args.id & "|ERROR - call failed" & Chr(2))
                    Exit Select
                End If
                Command_Args.sender.SendData(Command_Args.id & "|" & String.Join(Chr(3), albums) & Chr(2))
            Case 3  'artists
                ' Artists take the same two filter positions as albums.
                If Command_Args.dataArray.Length < 5 Then
                    Command_Args.sender.SendData(Command_Args.id & "|ERROR - low params for mode 3" & Chr(2))
                    Exit Select
                End If

                Dim artists() As String
                Try
                    artists = MusicAPI.API.LibGetArtists(Command_Args.dataArray(3).Trim, Command_Args.dataArray(4).Trim)
                Catch ex As Exception
                    artists = Nothing
                End Try
                ' This condition is true for a null result or a zero-length result, the same test
                ' the other modes make with OrElse.
                If artists Is Nothing Or (Not artists Is Nothing AndAlso artists.Length < 1) Then
                    Command_Args.sender.SendData(Command_Args.id & "|ERROR - call failed" & Chr(2))
                    Exit Select
                End If
                Command_Args.sender.SendData(Command_Args.id & "|" & String.Join(Chr(3), artists) & Chr(2))
            Case 4  'Playlists
                ' Playlist tracks take one argument, at index 3, so at least 4 fields are
                ' required.
                If Command_Args.dataArray.Length < 4 Then
                    Command_Args.sender.SendData(Command_Args.id & "|ERROR - low params for mode 4" & Chr(2))
                    Exit Select
                End If

                Dim playlistTracks() As String
                Try
                    playlistTracks = MusicAPI.API.LibGetPlaylistTracks(Command_Args.dataArray(3).Trim)
                Catch ex As Exception
                    playlistTracks = Nothing
                End Try
                ' Unlike the other modes, mode 4 answers "No Data" rather than an ERROR text when
                ' the result is null or empty, including after an API exception.
                If playlistTracks Is Nothing Then
                    Command_Args.sender.SendData(Command_Args.id & "|No Data" & Chr(2))
                    Exit Select
                End If
                If playlistTracks.Length < 1 Then
                    Command_Args.sender.SendData(Command_Args.id & "|No Data" & Chr(2))
                    Exit Select
                End If
                Command_Args.sender.SendData(Command_Args.id & "|" & String.Join(Chr(3), playlistTracks) & Chr(2))
            ' Modes 5 and 6 use nothing past the mode number, so only the three-field check at the
            ' top applies.
            Case 5  'genres
                Dim genres() As String
                Try
                    genres = MusicAPI.API.LibGetGenres()
                Catch ex As Exception
                    genres = Nothing
                End Try
                If genres Is Nothing OrElse genres.Length < 1 Then
                    Command_Args.sender.SendData(Command_Args.id & "|ERROR - call failed" & Chr(2))
                    Exit Select
                End If
                Command_Args.sender.SendData(Command_Args.id & "|" & String.Join(Chr(3), genres) & Chr(2))
            Case 6  'library playlists
                Dim playlists() As String
                Try
                    playlists = MusicAPI.API.LibGetPlaylists()
                Catch ex As Exception
                    playlists = Nothing
                End Try
                If playlists Is Nothing OrElse playlists.Length < 1 Then
                    Command_Args.sender.SendData(Command_Args.id & "|ERROR - call failed" & Chr(2))
                    Exit Select
                End If
                Command_Args.sender.SendData(Command_Args.id & "|" & String.Join(Chr(3), playlists) & Chr(2))
            Case Else
                Command_Args.sender.SendData(Command_Args.id & "|ERROR - bad mode" & Chr(2))
        End Select

    End Sub
    ''' <summary>
    ''' Starts playback from eight positional values at indexes 2 to 9, each trimmed, passed in
    ''' order to PlayMusic. Empty fields are allowed as long as the field count is reached.
    ''' </summary>
    Protected Sub MusicCommand_PlayerPlay(Command_Args As Command_Data)
        Dim MusicAPI As clsMusicAPIHold = Nothing

        Try
            'Splits the incoming data arguments
            Command_Args.dataArray = Split(Command_Args.parms, "|")
        Catch ex As Exception
            Command_Args.dataArray = Nothing
        End Try

        'Gets the MusicAPI information
        GetMusicAPI(Command_Args.dataArray, Command_Args.sender, CInt(Command_Args.id), MusicAPI)

        'Exits if there is no musicAPI or if the list is empty
        If MusicAPI Is Nothing OrElse MusicAPI.API Is Nothing Then
            Command_Args.sender.SendData(Command_Args.id & "|" & "ERROR" & Chr(2))
            Exit Sub
        End If

        ' The eight music values follow the two leading fields, so 2 + 8 = 10 fields are needed. A
        ' nine-field request gets the "Need all 8" message and is not played.
        If Command_Args.dataArray.Length < 10 Then
            Command_Args.sender.SendData(Command_Args.id & "|ERROR - Need all 8 music parameters" & Chr(2))
            Exit Sub
        End If

        Try
            ' An exception from PlayMusic sends ERROR and skips ReplySuccess.
            MusicAPI.API.PlayMusic(Command_Args.dataArray(2).Trim, Command_Args.dataArray(3).Trim, Command_Args.dataArray(4).Trim,
                                    Command_Args.dataArray(5).Trim, Command_Args.dataArray(6).Trim, Command_Args.dataArray(7).Trim,
                                    Command_Args.dataArray(8).Trim, Command_Args.dataArray(9).Trim)
        Catch ex As Exception
            Command_Args.sender.SendData(Command_Args.id & "|ERROR" & Chr(2))
            Exit Sub
        End Try

        ReplySuccess(Command_Args)

    End Sub
    ''' <summary>
    ''' Sends the current playlist as one reply, one record per entry. Each record holds name,
    ''' artist, album and length separated by Chr(3), and records are separated by Chr(4). Failures
    ''' carry numbered codes: ERROR-1 for no player, ERROR-2 for a null or empty list, and ERROR-3
    ''' for an exception. The outer Try also logs any unexpected exception through WriteMon before
    ''' replying.
    ''' </summary>
    Protected Sub MusicCommand_PlayerPlayList(Command_Args As Command_Data)
        Try

            Dim MusicAPI As clsMusicAPIHold = Nothing
            Dim objList As Object()
            Dim i As Integer
            Dim sb As New System.Text.StringBuilder

            Try
                'Splits the incoming data arguments
                Command_Args.dataArray = Split(Command_Args.parms, "|")
            Catch ex As Exception
                Command_Args.dataArray = Nothing
            End Try

            'Gets the MusicAPI information
            GetMusicAPI(Command_Args.dataArray, Command_Args.sender, CInt(Command_Args.id), MusicAPI)

            'Exits if there is no musicAPI or if the list is empty
            If MusicAPI Is Nothing OrElse MusicAPI.API Is Nothing Then
                Command_Args.sender.SendData(Command_Args.id & "|ERROR-1" & Chr(2))
                Exit Sub
            End If

            'Calls the GetCurrentPlaylist function

            Try
                ' The playlist comes back as plain Objects. Their name, artist, album and length
                ' members are looked up at run time through late binding, so a missing member only
                ' shows up as an exception in the loop below.
                objList = MusicAPI.API.GetCurrentPlaylist()
            Catch ex As Exception
                objList = Nothing
            End Try

            If objList Is Nothing Then
                Command_Args.sender.SendData(Command_Args.id & "|ERROR-2" & Chr(2))
                Exit Sub
            End If
            If objList.Length < 1 Then
                Command_Args.sender.SendData(Command_Args.id & "|ERROR-2" & Chr(2))
                Exit Sub
            End If

            'Clear the return value
            Command_Args.sRet = ""

            For i = 0 To objList.Length - 1
                Try
                    ' Each field has its own Try, so a missing member or a Nothing value leaves
                    ' that field empty while its separator is still written. Every record
                    ' therefore has four fields. For example, name "A", artist "B", no album and
                    ' length "180" give A, Chr(3), B, Chr(3), Chr(3), 180, Chr(4).
                    Try
                        sb.Append(objList(i).name.ToString)
                    Catch ex As Exception
                    End Try
                    sb.Append(Chr(3))
                    Try
                        sb.Append(objList(i).artist.ToString)
                    Catch ex As Exception
                    End Try

                    sb.Append(Chr(3))
                    Try
                        sb.Append(objList(i).album.ToString)
                    Catch ex As Exception
                    End Try
                    sb.Append(Chr(3))
                    Try
                        sb.Append(objList(i).length.ToString)
                    Catch ex As Exception
                    End Try
                    sb.Append(Chr(4))
                Catch ex As Exception
                    ' Any exception that escapes the per-field handlers stops the whole reply.
                    ' Records already built are discarded and the exception message is sent
                    ' instead.
                    Command_Args.sender.SendData(Command_Args.id & "|ERROR-3, " & ex.Message & Chr(2))
                    Exit Sub
                End Try
            Next

            'command successful, set the response data
            Command_Args.sRet = sb.ToString
            ' The loop ends every record with Chr(4), including the last one, so the trailing
            ' terminator is removed. A two-entry list ends up with exactly one Chr(4), between the
            ' two records.
            Command_Args.sRet = Command_Args.sRet.TrimEnd(Chr(4))

            'return the response
            Command_Args.sender.SendData(Command_Args.id & "|" & Command_Args.sRet & Chr(2))

        Catch ex As Exception
            ' The exception is written to the monitor log first, and then the client still gets an
            ' ERROR-3 reply so the request does not go unanswered.
            Call SyvoNia.Global_Utils.WriteMon("HSTouch Server ERROR", "Exception in MusicCommand_PlayerPlayList line  : " & ex.Message, "", 0, "HomeSeer", 0, True, 0, 0)
            Command_Args.sender.SendData(Command_Args.id & "|ERROR-3, " & ex.Message & Chr(2))
        End Try
    End Sub
End Class
End Namespace
