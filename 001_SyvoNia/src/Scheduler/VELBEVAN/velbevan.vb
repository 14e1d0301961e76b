' Connects this program to a speech host as a speaker client and wraps a media player plug-in
' behind simple calls. SpeakerClient.Init must run before Recognize or Disconnect, because Init
' stores the speech host and the numeric client id that both rely on. The host then calls back
' into SpeakerClient through IFromSpeaker, and the few callbacks that do work pass speech, wave
' files and listen requests to HST_Server under client_name. MusicAPI keeps the plug-in object
' given to its constructor and sends every command and property read to it, mostly through a cast
' to IMediaAPI_3. Its library lookups return strings of the form title, Chr(31), key.
Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports HomeSeerAPI
Imports Scheduler.Enums
Imports SyvoNia

Namespace Scheduler.VELBEVAN

    <Reflection.Obfuscation(Exclude:=True, ApplyToMembers:=True)>
    Public Class SpeakerClient
        Implements IFromSpeaker
        ''' <summary>
        ''' Set by Init from the global speech object and set to Nothing by DisconnectNow, so
        ''' Nothing means no open connection.
        ''' </summary>
        Public gSpeakHost As ISpeechAPI ' Access to HS Speak object
        Public Const SPEAKER_INTERFACE_VERSION As Short = 10
        ''' <summary>
        ''' Passed with every Speak and ClientAction call, so text and actions from the host reach
        ''' the client known by this name.
        ''' </summary>
        Public client_name As String = ""
        Public client_ip As String = ""
        ''' <summary>
        ''' Replaced by the global host name in Init; "Local" stays only if Init fails before that
        ''' assignment.
        ''' </summary>
        Dim host As String = "Local"
        ''' <summary>
        ''' The id returned by a numeric ConnectLocal reply. DisconnectLocal needs it, and it stays
        ''' 0 if no numeric reply ever arrives.
        ''' </summary>
        Dim client_id As Long

        Public Sub New()

        End Sub

        ''' <summary>
        ''' Reads the speaker user and password from settings, decodes the password if it is stored
        ''' in encoded form, and connects to the speech host with Me as the callback object. A
        ''' numeric reply becomes client_id. A non-empty non-numeric reply triggers one retry with
        ''' credentials from the named ini file. If that retry also fails, Init logs, disconnects
        ''' and returns False. An exception prints to the console and returns False. An empty reply
        ''' leaves client_id unchanged and still returns True.
        ''' </summary>
        Public Function Init(instance As String) As Boolean

            SyvoNia.Global_Vars2.hsiface.WriteLog("HSTouch Server", "Connecting speaker client to HomeSeer IP " & SyvoNia.Global_Vars2.gHostIP)
            Console.WriteLine("Connecting speaker client to HomeSeer IP " & SyvoNia.Global_Vars2.gHostIP)
            Try
                host = SyvoNia.Global_Vars2.gThisHostName
                gSpeakHost = SyvoNia.Global_Vars2.gSpeech.REMSpeech

                Dim ret As String = ""
                Dim sUser As String = GetSettingWithFile("", "Settings", "speakeruser", "default", "")
                Dim sPass As String = GetSettingWithFile("", "Settings", "speakerpass", "default", "")

                ' The stored password is expected as hex of encrypted text. If the hex decode or
                ' the decryption yields an empty string, the raw setting is used as the password.
                If sPass <> "" Then
                    'See if this is a clean hex string 
                    Dim sPass2 As String = SyvoNia.Global_Utils.DecodeHex(sPass, Nothing)
                    'Decode hex and decrypt the HEX string
                    If sPass2 <> "" Then
                        sPass2 = CryptoAPI.DecryptData(sPass2, SyvoNia.Global_Vars.CRYPTO_PW, "", "")
                        'Save the password for use here
                        If sPass2 <> "" Then sPass = sPass2
                    End If
                End If

                ' Me is handed to the host so that it can call the IFromSpeaker members below for
                ' this client.
                ret = gSpeakHost.ConnectLocal(host, instance, client_ip, sUser, sPass, Me)

                ' IsNumeric decides success. For example, a reply of "7" sets client_id to 7, and
                ' any other text is taken as an error message.
                If IsNumeric(ret) = True Then
                    client_id = Convert.ToInt64(ret)
                Else
                    If ret <> "" Then
                        ' try old style
                        sUser = GetSettingWithFile("", "Settings", "speakeruser", "default", "velbeVan.ini")
                        sPass = GetSettingWithFile("", "Settings", "speakerpass", "default", "velbeVan.ini")
                        ret = gSpeakHost.ConnectLocal(host, instance, client_ip, sUser, sPass, Me)
                        If IsNumeric(ret) = True Then
                            client_id = Convert.ToInt64(ret)
                        Else
                            SyvoNia.Global_Vars2.hsiface.WriteLog("HSTouch Server", "Error, Unable to connect speaker client interface: " & ret)
                            ' Clears gSpeakHost after the failed connect, so later DisconnectNow
                            ' calls do nothing.
                            DisconnectNow()
                            Return False
                        End If
                    End If

                End If

            Catch ex As Exception
                Console.WriteLine("HSTouch error connecting speaker client: " & ex.Message)
                Return False
            End Try
            Return True
        End Function

        ''' <summary>
        ''' Passes the phrase to the host's raw recogniser for this host and instance and returns
        ''' its slash-code string. It throws if Init has not set gSpeakHost.
        ''' </summary>
        Function Recognize(ByVal phrase As String, ByVal instance As String)
            Dim slash_code As String = gSpeakHost.RecognizeRaw(phrase, host, instance)
            Return slash_code
        End Function
        ''' <summary>
        ''' Returns the first address in the list whose family matches. If none matches, it returns
        ''' the first address of any family. An empty AddressList throws at index 0.
        ''' </summary>
        Private Function GetIPv4_6(ipHostInfo As IPHostEntry, AddrFamily As AddressFamily) As System.Net.IPAddress
            'This does not seem to get used by HOMESEER
            Dim I As Integer
            GetIPv4_6 = ipHostInfo.AddressList(0)
            For I = 0 To UBound(ipHostInfo.AddressList)
                If (ipHostInfo.AddressList(I).AddressFamily = AddrFamily) Then
                    GetIPv4_6 = ipHostInfo.AddressList(I)
                    Exit Function
                End If
            Next
        End Function
        ''' <summary>
        ''' Ends the host session for client_id and drops the host reference, so a second call finds
        ''' Nothing and returns at once. Any exception from the host is swallowed.
        ''' </summary>
        Private Sub DisconnectNow()
            Try
                If Not (gSpeakHost Is Nothing) Then 'on a stop we'll get here with no connection
                    gSpeakHost.DisconnectLocal(client_id)
                    gSpeakHost = Nothing
                End If
            Catch ex As Exception
                ' ignore errors if there is no connection
            End Try
        End Sub
        ''' <summary>
        ''' Always returns False after disconnecting, whatever DisconnectNow did.
        ''' </summary>
        Function Disconnect() As Boolean Implements IFromSpeaker.Disconnect
            DisconnectNow()
            Return False
        End Function

        ''' <summary>
        ''' Functions with empty bodies return their type's default, so the host reads 0, False or
        ''' Nothing from these queries.
        ''' </summary>
        Function GetListenMode() As Integer Implements IFromSpeaker.GetListenMode

        End Function

        Function GetListenStatus() As Boolean Implements IFromSpeaker.GetListenStatus

        End Function

        Function GetMuteStatus() As Boolean Implements IFromSpeaker.GetMuteStatus

        End Function

        Function GetPauseStatus() As Short Implements IFromSpeaker.GetPauseStatus

        End Function


        Function GetVoiceName() As String Implements IFromSpeaker.GetVoiceName

        End Function

        Function GetVolume() As Integer Implements IFromSpeaker.GetVolume

        End Function

        Function IsBusy() As Boolean Implements IFromSpeaker.IsBusy
            Return False
        End Function

        ''' <summary>
        ''' Only the IsBusy operation gets an answer, the string "False"; every other operation
        ''' receives an empty string.
        ''' </summary>
        Public Function MEDIAFunction(ByVal operation As HomeSeerAPI.media_operation_values, ByVal p As String) As String Implements IFromSpeaker.MEDIAFunction

            Select Case operation
                Case HomeSeerAPI.media_operation_values.IsBusy
                    Return False.ToString
                Case Else

            End Select
            Return ""
        End Function
        Public Function MEDIAPlay(ByVal filename As String, ByVal fsize As Integer) As Integer Implements IFromSpeaker.MEDIAPlay
            ' Each single quote in the filename becomes '\'' and the whole name is wrapped in
            ' single quotes, following POSIX shell quoting. For example, it's.wav is passed as
            ' 'it'\''s.wav'.
            Dim playInfo As System.Diagnostics.ProcessStartInfo = New System.Diagnostics.ProcessStartInfo("./play_audio.sh", "'" & Replace(filename, "'", "'\''") & "'")
            playInfo.UseShellExecute = False
            playInfo.RedirectStandardOutput = True

            ' start process and wait for exit
            Using proc = Process.Start(playInfo)
                ' Standard output is read to the end before WaitForExit, because waiting first
                ' could block forever once the child fills the redirected pipe.
                Dim std = proc.StandardOutput.ReadToEnd
                proc.WaitForExit()
                Console.WriteLine(std)
            End Using
        End Function

        Sub MuteAudio() Implements IFromSpeaker.MuteAudio

        End Sub

        Sub PauseAudio() Implements IFromSpeaker.PauseAudio

        End Sub

        Sub PlayWaveFile(ByVal fname As String, ByVal fsize As Integer) Implements IFromSpeaker.PlayWaveFile

            ' The "FILE:" prefix sends the wave file through the same Speak call used for text,
            ' addressed to this client.
            HST_Server.Speak("FILE:" & fname, client_name)
        End Sub

        Function SendMessage(ByVal message As String, ByVal showballoon As Boolean) As Integer Implements IFromSpeaker.SendMessage

        End Function

        Function SetListenMode(ByVal mode As Integer) As Integer Implements IFromSpeaker.SetListenMode

        End Function

        Sub SetSpeaker(ByVal speaker_name As String) Implements IFromSpeaker.SetSpeaker

        End Sub

        Function SetSpeakingSpeed(ByVal speed As Integer) As Integer Implements IFromSpeaker.SetSpeakingSpeed

        End Function

        Function SetVoice(ByVal voice As String) As Short Implements IFromSpeaker.SetVoice

        End Function

        Sub SetVolume(ByVal vol As Integer) Implements IFromSpeaker.SetVolume

        End Sub

        Sub SetVRState(ByVal state As String) Implements IFromSpeaker.SetVRState

        End Sub

        ''' <summary>
        ''' The wait flag is not passed on; the text goes straight to HST_Server.Speak for
        ''' client_name.
        ''' </summary>
        Sub SpeakText(speaktxt As String, ByVal wait As Boolean) Implements IFromSpeaker.SpeakText

            HST_Server.Speak(speaktxt, client_name)
        End Sub

        Sub SpeakToFile(ByVal txt As String, ByVal fname As String, Optional ByVal voice As String = "") Implements IFromSpeaker.SpeakToFile

        End Sub

        Sub StartListen() Implements IFromSpeaker.StartListen
            ' Asks the named client to start listening; the two extra action arguments are empty.
            HST_Server.ClientAction(HSTServer.Actions.Start_Listening, client_name, "", "")
        End Sub

        Sub StopListen() Implements IFromSpeaker.StopListen

        End Sub

        Sub StopSpeaking() Implements IFromSpeaker.StopSpeaking

        End Sub

        Sub UnMuteAudio() Implements IFromSpeaker.UnMuteAudio

        End Sub

        Sub UnPauseAudio() Implements IFromSpeaker.UnPauseAudio

        End Sub

        Sub VRChanged() Implements IFromSpeaker.VRChanged

        End Sub
    End Class

    '*********************************************************************************************************
    ' Music API Class
    '*********************************************************************************************************

    <Reflection.Obfuscation(Exclude:=True, ApplyToMembers:=True)>
    Public Class MusicAPI

        Dim bPlayerMute As Boolean
        Dim bShuffle As Boolean
        Dim bRepeat As Boolean
        Dim iVolume As Integer
        Dim iPlayerPosition As Integer
        Dim iPlayerState As Integer
        Dim sCurrentTrack As String
        Dim sCurrentStreamTitle As String
        Dim sCurrentAlbum As String
        Dim sCurrentArtist As String
        Dim sCurrentAlbumArtPath As String

        ''' <summary>
        ''' The plug-in given to the constructor. Every member below goes through it, and each cast
        ''' to IMediaAPI_3 or IMediaAPI_2 throws InvalidCastException when the call is made if the
        ''' plug-in lacks that interface.
        ''' </summary>
        Private MusicClient As IMediaAPI_HS

        Private WithEvents clientMediaCallback As HSCF.Communication.ScsServices.Client.IScsServiceClient(Of HomeSeerAPI.IMediaAPI_HS)

        ''' <summary>
        ''' Passes a prepared query straight to the plug-in. GetBasicMatch builds such queries from
        ''' up to four values.
        ''' </summary>
        Public Function GetMatch(ByVal QData As Query_Object) As Response_Object
            Return CType(MusicClient, IMediaAPI_3).GetMatch(QData)
        End Function

        ''' <summary>
        ''' Forwards the player plug-in name and optional instance to the media client.
        ''' </summary>
        Public Sub SetPlugin(ByVal PluginName As String, Optional ByVal PluginInstance As String = "")
            MusicClient.SetPlugin(PluginName, PluginInstance)
        End Sub

        ''' <summary>
        ''' Any error from the player is caught and dropped, so a failed Play gives the caller no
        ''' exception. StartPlay makes the same call without this guard.
        ''' </summary>
        Public Sub Play()
            Try
                MusicClient.Play()
            Catch ex As Exception
                Dim msg = ex.Message
            End Try
        End Sub

        Public Sub Pause()
            CType(MusicClient, IMediaAPI_3).Pause()
        End Sub

        ''' <summary>
        ''' The media interfaces have no input source, so the player plug-in is asked by name; one
        ''' without it throws.
        ''' </summary>
        Public Sub SetInputSource(ByVal source As Integer, ByVal name As String)
            CType(MusicClient, Object).SetInputSource(source, name)
        End Sub

        ''' <summary>
        ''' Reads PlayerState first, so a second call, or a call while stopped, does nothing.
        ''' </summary>
        Public Sub PlayIfPaused()
            If PlayerState = eAudioState.Paused Then
                Play()
            End If
        End Sub

        ''' <summary>
        ''' Pauses only from the Playing state, for the same reason as PlayIfPaused.
        ''' </summary>
        Public Sub PauseIfPlaying()
            If PlayerState = eAudioState.Playing Then
                Pause()
            End If
        End Sub
        Public Sub StopPlay()
            CType(MusicClient, IMediaAPI_3).Halt()
        End Sub

        ''' <summary>
        ''' Moves one track forward; TrackPrev passes -1 to move one track back.
        ''' </summary>
        Public Sub TrackNext()
            CType(MusicClient, IMediaAPI_3).SkipTracks(1)
        End Sub

        Public Sub TrackPrev()
            CType(MusicClient, IMediaAPI_3).SkipTracks(-1)
        End Sub

        Public Sub StartPlay()
            MusicClient.Play()
        End Sub

        ''' <summary>
        ''' Volume steps are 10 units per call, relative to the current level. The Volume setter
        ''' instead sets an exact level.
        ''' </summary>
        Public Sub VolumeUp()
            CType(MusicClient, IMediaAPI_3).AdjustVolume(10, eVolumeDirection.Increase)
        End Sub

        Public Sub VolumeDown()
            CType(MusicClient, IMediaAPI_3).AdjustVolume(10, eVolumeDirection.Decrease)
        End Sub

        Public Sub Mute()
            CType(MusicClient, IMediaAPI_3).Mute(mute_modes.Muted)
        End Sub

        Public Sub UnMute()
            CType(MusicClient, IMediaAPI_3).Mute(mute_modes.Not_Muted)
        End Sub

        ''' <summary>
        ''' Reads the current mode and sets the other one. Any mode other than Shuffled switches to
        ''' Shuffled.
        ''' </summary>
        Public Sub ShuffleToggle()
            If CType(MusicClient, IMediaAPI_3).Shuffled = shuffle_modes.Shuffled Then
                CType(MusicClient, IMediaAPI_3).Shuffle(shuffle_modes.Un_Shuffled)
            Else
                CType(MusicClient, IMediaAPI_3).Shuffle(shuffle_modes.Shuffled)
            End If
        End Sub
        Public Sub SkipToTrack(ByVal TrackName As String)
            CType(MusicClient, IMediaAPI_3).SkipToTrack(TrackName)
        End Sub
        ''' <summary>
        ''' Builds a match from genre, artist and album and adds every matching track to the
        ''' playlist with key 0, which the code treats as the current playlist.
        ''' </summary>
        Public Sub AddTrackToCurrentPlaylist(ByVal artist As String, ByVal album As String, ByVal genre As String)
            Dim MATCH As New Play_Match_Info
            Dim ToPL As New Playlist_Entry
            MATCH.L2_Artist = artist
            MATCH.L3_Album = album
            MATCH.L1_Genre = genre
            ToPL.Playlist_Key = 0 'key of playlist to add to

            CType(MusicClient, IMediaAPI_3).Playlist_Add_Matched_Tracks(ToPL, MATCH)
        End Sub

        Public Sub ClearCurrentPlaylist()
            CType(MusicClient, IMediaAPI_3).Halt()
        End Sub

        ''' <summary>
        ''' Builds an audio-only match from artist, album, playlist and genre. The title is Parm5
        ''' when it is set and Parm8 otherwise. For example, Parm5 "" and Parm8 "Intro" match the
        ''' title "Intro".
        ''' </summary>
        Public Sub PlayMusic(ByVal Parm1 As String, ByVal Parm2 As String, ByVal Parm3 As String, ByVal Parm4 As String, ByVal Parm5 As String, ByVal Parm6 As String, ByVal Parm7 As String, ByVal Parm8 As String)
            Dim Match As New Play_Match_Info

            Match.L2_Artist = Parm1
            Match.L3_Album = Parm2
            Match.Playlist = Parm3
            Match.L1_Genre = Parm4
            If Parm5 <> "" Then
                Match.L4_Title = Parm5
            Else
                Match.L4_Title = Parm8
            End If

            Match.Lib_Media_Type = eLib_Media_Type.Audio
            CType(MusicClient, IMediaAPI_2).PlayMatch(Match)

        End Sub
        ''' <summary>
        ''' Joins each library entry as title, Chr(31), key. The string key sKey is used when it is
        ''' present, otherwise the numeric iKey. For example, "Song" with iKey 42 gives "Song" &amp;
        ''' Chr(31) &amp; "42". GetUpperBound on an empty result gives -1, which yields an empty
        ''' array.
        ''' </summary>
        Public Function LibGetTracks(ByVal Artist As String, ByVal Album As String, ByVal Genre As String) As String()
            Dim [Lib]() As Lib_Entry_Key
            Dim tracks() As String
            [Lib] = MusicClient.LibGetTracks(Artist, Album, Genre, 0)
            ReDim tracks([Lib].GetUpperBound(0))
            For it = 0 To [Lib].GetUpperBound(0)
                If [Lib](it).sKey <> "" Then
                    tracks(it) = [Lib](it).Title & Chr(31) & [Lib](it).sKey
                Else
                    tracks(it) = [Lib](it).Title & Chr(31) & [Lib](it).iKey.ToString
                End If
            Next
            Return tracks
        End Function
        ''' <summary>
        ''' Appends one single-value query term. Max is the current length, or 0 when QueryData is
        ''' Nothing, and ReDim Preserve to Max grows the array by exactly one. For example, with 2
        ''' terms Max is 2, the array becomes indices 0 to 2, and the new term lands at index 2.
        ''' </summary>
        Public Sub AddQueryData(ByRef QObject As Query_Object, ByVal Value As String, ByVal DataType As Integer)
            Dim Data As New Query_Data
            Dim Max As Integer

            If Not (QObject.QueryData Is Nothing) Then Max = QObject.QueryData.Length

            ReDim Data.Data(0)
            Data.Data(0) = Value
            Data.DataType = CType(DataType, eQRDataType)
            ReDim Preserve QObject.QueryData(Max)
            QObject.QueryData(Max) = Data

        End Sub
        ''' <summary>
        ''' Sends a query built only from the non-empty Data arguments, in order, asking for a
        ''' single response type. It returns Nothing when the response holds no data. The Lib*
        ''' methods below use that Nothing to fall back to the plug-in's older library calls.
        ''' </summary>
        Public Function GetBasicMatch(ByVal ResponseType As eQRDataType, Optional ByVal Data1 As String = "", Optional ByVal DataType1 As eQRDataType = 0, Optional ByVal Data2 As String = "", Optional ByVal Datatype2 As eQRDataType = 0, Optional ByVal Data3 As String = "", Optional ByVal Datatype3 As eQRDataType = 0, Optional ByVal Data4 As String = "", Optional ByVal Datatype4 As eQRDataType = 0) As String()
            Dim ra() As String = Nothing
            Dim Response As Response_Object
            Dim QO As New Query_Object
            Dim RType(0) As eQRDataType
            ' Resets QO to its default value, so AddQueryData starts from an empty QueryData.
            QO = Nothing
            If Data1 <> "" Then AddQueryData(QO, Data1, DataType1)
            If Data2 <> "" Then AddQueryData(QO, Data2, Datatype2)
            If Data3 <> "" Then AddQueryData(QO, Data3, Datatype3)
            If Data4 <> "" Then AddQueryData(QO, Data4, Datatype4)
            RType(0) = ResponseType
            QO.ResponseData = RType
            Response = CType(MusicClient, IMediaAPI_3).GetMatch(QO)
            If Not IsDBNull(Response) Then
                If Not (Response.Data Is Nothing) Then
                    If Response.Data.Length > 0 Then
                        Dim index As Integer
                        Dim it As String
                        ReDim ra(Response.Data.GetUpperBound(0))
                        For index = 0 To Response.Data.GetUpperBound(0)
                            ' Each result becomes title, Chr(31), key, the same format the
                            ' fallback paths produce.
                            it = Response.Data(index).Title & Chr(31) & CStr(Response.Data(index).Key)
                            ra(index) = it
                        Next
                    End If
                End If
            End If
            Return ra
        End Function

        ''' <summary>
        ''' Tries the query path first. The fallback list holds plain names, so Chr(31) &amp; "0" is
        ''' appended to each to match the title/key shape, for example "Blue" becomes "Blue" &amp;
        ''' Chr(31) &amp; "0". An empty fallback array is returned as it is.
        ''' </summary>
        Public Function LibGetAlbums(ByVal Artist As String, ByVal Genre As String) As String()
            Dim [Lib]() As String
            Dim it As Integer
            [Lib] = GetBasicMatch(eQRDataType.Album, Artist, eQRDataType.asArtist, Genre, eQRDataType.asGenre)

            If Not ([Lib] Is Nothing) Then Return [Lib]
            'end of HS4 code
            [Lib] = MusicClient.LibGetAlbums(Artist, Genre, 0)
            If (Not ([Lib] Is Nothing)) AndAlso ([Lib].Length > 0) Then
                For it = 0 To [Lib].GetUpperBound(0)
                    [Lib](it) &= Chr(31) & "0"
                Next
            End If
            Return [Lib]
        End Function
        ''' <summary>
        ''' Same two-step lookup as LibGetAlbums, filtered by album and genre and asking for
        ''' artists.
        ''' </summary>
        Public Function LibGetArtists(ByVal Album As String, ByVal Genre As String) As String()
            Dim [Lib]() As String
            Dim i As Integer
            [Lib] = GetBasicMatch(eQRDataType.asArtist, Album, eQRDataType.Album, Genre, eQRDataType.asGenre)
            If Not ([Lib] Is Nothing) Then Return [Lib]
            'end of HS4 code

            [Lib] = MusicClient.LibGetArtists(Album, Genre, 0)
            If (Not ([Lib] Is Nothing)) AndAlso ([Lib].Length > 0) Then
                For i = 0 To [Lib].GetUpperBound(0)
                    [Lib](i) &= Chr(31) & "0"
                Next
            End If
            Return [Lib]
        End Function
        ''' <summary>
        ''' An unfiltered query for genres, with the same fallback and "0" key suffix as the other
        ''' list methods.
        ''' </summary>
        Public Function LibGetGenres() As String()
            Dim [Lib]() As String
            Dim i As Integer
            'code for HS4, doesn't break others lines
            [Lib] = GetBasicMatch(eQRDataType.asGenre)
            If Not ([Lib] Is Nothing) Then Return [Lib]
            'end of HS4 code

            [Lib] = MusicClient.LibGetGenres(0)
            If Not ([Lib] Is Nothing) AndAlso ([Lib].Length > 0) Then
                For i = 0 To [Lib].GetUpperBound(0)
                    [Lib](i) &= Chr(31) & "0"
                Next
            End If
            Return [Lib]
        End Function
        ''' <summary>
        ''' Queries for titles in the named playlist. On fallback, P is reset to its default and
        ''' only the name is set before the plug-in is asked for its tracks. Each track then becomes
        ''' title, Chr(31) and its numeric key, and the method returns Nothing when the fallback
        ''' finds no tracks.
        ''' </summary>
        Public Function LibGetPlaylistTracks(ByVal Playlist_Name As String) As String()
            Dim [Lib]() As String
            Dim Tracks() As Lib_Entry
            Dim i As Integer
            Dim P As Playlist_Entry

            [Lib] = GetBasicMatch(eQRDataType.Title, Playlist_Name, eQRDataType.asPlaylist)
            If Not ([Lib] Is Nothing) Then Return [Lib]
            'end of HS4 code

            P = Nothing
            P.Playlist_Name = Playlist_Name
            Tracks = MusicClient.LibGetPlaylistTracks(P)
            If (Not (Tracks Is Nothing)) AndAlso (Tracks.Length > 0) Then
                ReDim [Lib](Tracks.GetUpperBound(0))
                For i = 0 To Tracks.GetUpperBound(0)
                    [Lib](i) = Tracks(i).Title & Chr(31) & Tracks(i).Key.iKey.ToString
                Next
            End If
            Return [Lib]
        End Function
        ''' <summary>
        ''' On fallback, playlists are listed by name with key "0". The method returns Nothing when
        ''' there are none.
        ''' </summary>
        Public Function LibGetPlaylists() As String()
            Dim [Lib]() As String
            Dim Playlists() As Playlist_Entry
            Dim i As Integer
            [Lib] = GetBasicMatch(eQRDataType.asPlaylist)
            If Not ([Lib] Is Nothing) Then Return [Lib]
            'end of HS4 code

            Playlists = MusicClient.LibGetPlaylists(0)
            If (Not (Playlists Is Nothing)) AndAlso (Playlists.Length > 0) Then
                ReDim [Lib](Playlists.GetUpperBound(0))
                For i = 0 To Playlists.GetUpperBound(0)
                    [Lib](i) = Playlists(i).Playlist_Name & Chr(31) & "0"
                Next
            End If
            Return [Lib]
        End Function
        ''' <summary>
        ''' Makes one LibGetEntry round trip per key in the current playlist and copies album,
        ''' artist, length in seconds as text, title and numeric key into each track_desc. An empty
        ''' playlist gives an upper bound of -1, which produces an empty array and skips the loop.
        ''' </summary>
        Friend Function GetCurrentPlaylist() As track_desc()
            Dim index As Integer
            Dim Track As Lib_Entry
            Dim Current() As Lib_Entry_Key
            Current = MusicClient.CurrentPlayList()
            ReDim GetCurrentPlaylist(Current.GetUpperBound(0))
            For index = 0 To Current.GetUpperBound(0)
                Track = MusicClient.LibGetEntry(Current(index))
                GetCurrentPlaylist(index).album = Track.Album
                GetCurrentPlaylist(index).artist = Track.Artist
                GetCurrentPlaylist(index).length = CStr(Track.LengthSeconds)
                GetCurrentPlaylist(index).name = Track.Title
                GetCurrentPlaylist(index).key = Track.Key.iKey.ToString
            Next
        End Function

        ''' <summary>
        ''' Both directions go straight to the player, so the value always reflects the plug-in's
        ''' current state.
        ''' </summary>
        Public Property PlayerMute() As mute_modes
            Get
                Return CType(MusicClient, IMediaAPI_3).Muted
            End Get
            Set(ByVal value As mute_modes)
                CType(MusicClient, IMediaAPI_3).Mute(value)
            End Set
        End Property

        Public Property Shuffle() As shuffle_modes
            Get
                Return CType(MusicClient, IMediaAPI_3).Shuffled
            End Get
            Set(ByVal value As shuffle_modes)
                CType(MusicClient, IMediaAPI_3).Shuffle(value)
            End Set
        End Property

        Public Property Repeat() As repeat_modes

            Get
                Return CType(MusicClient, IMediaAPI_3).Repeating
            End Get

            Set(ByVal value As repeat_modes)
                CType(MusicClient, IMediaAPI_3).Repeat(value)
            End Set

        End Property

        ''' <summary>
        ''' The setter passes the value as an absolute level using the Exact direction, not as a
        ''' step.
        ''' </summary>
        Public Property Volume() As Integer

            Get
                Return CType(MusicClient, IMediaAPI_3).Volume
            End Get
            Set(ByVal value As Integer)
                CType(MusicClient, IMediaAPI_3).AdjustVolume(value, eVolumeDirection.Exact)
            End Set

        End Property

        Public Property PlayerPosition() As Integer

            Get
                Return CType(MusicClient, IMediaAPI_3).PlayerPosition
            End Get

            Set(ByVal value As Integer)

            End Set

        End Property

        ''' <summary>
        ''' The raw state number is compared against eAudioState values by PlayIfPaused and
        ''' PauseIfPlaying.
        ''' </summary>
        Public ReadOnly Property PlayerState() As Integer

            Get
                Return CType(MusicClient, IMediaAPI_3).State
            End Get
        End Property

        ''' <summary>
        ''' Reads the currently playing key from the player on every access and caches its title in
        ''' sCurrentTrack before returning it.
        ''' </summary>
        Public ReadOnly Property CurrentTrack() As String

            Get
                Dim t As Lib_Entry_Key
                t = MusicClient.CurrentlyPlaying
                sCurrentTrack = t.Title
                Return sCurrentTrack
            End Get
        End Property

        ''' <summary>
        ''' Returns the current track title, fetched again through CurrentTrack.
        ''' </summary>
        Public ReadOnly Property CurrentStreamTitle() As String

            Get
                Return CurrentTrack
            End Get
        End Property

        ''' <summary>
        ''' Needs two calls: the playing key first, then LibGetEntry to get the full entry that
        ''' holds the album. CurrentArtist and CurrentAlbumArtPath follow the same path.
        ''' </summary>
        Public ReadOnly Property CurrentAlbum() As String

            Get
                Dim t As Lib_Entry_Key
                Dim t2 As Lib_Entry
                t = MusicClient.CurrentlyPlaying
                t2 = MusicClient.LibGetEntry(t)
                sCurrentAlbum = t2.Album
                Return sCurrentAlbum
            End Get
        End Property

        Public ReadOnly Property CurrentArtist() As String

            Get
                Dim t As Lib_Entry_Key
                Dim t2 As Lib_Entry
                t = MusicClient.CurrentlyPlaying
                t2 = MusicClient.LibGetEntry(t)
                sCurrentArtist = t2.Artist
                Return sCurrentArtist
            End Get
        End Property

        ''' <summary>
        ''' Returns the cover path from the library entry of the track that is playing now.
        ''' </summary>
        Public ReadOnly Property CurrentAlbumArtPath() As String

            Get
                Dim t As Lib_Entry_Key
                Dim t2 As Lib_Entry
                t = MusicClient.CurrentlyPlaying
                t2 = MusicClient.LibGetEntry(t)
                sCurrentAlbumArtPath = t2.Cover_path
                Return sCurrentAlbumArtPath
            End Get
        End Property

        ''' <summary>
        ''' Stores the plug-in used by every other member of this class; no connection is made here.
        ''' </summary>
        Public Sub New(ByVal plug As HomeSeerAPI.IMediaAPI_HS)
            Try
                MusicClient = plug
            Catch ex As Exception
            End Try
        End Sub

    End Class

End Namespace
