' Handles client requests that arrive as pipe-split Command_Data and answers each on the
' requesting connection as the request id, a pipe, the payload and a Chr(2) terminator. Two music
' handlers read many properties from the music API object that GetMusicAPI resolves, and
' substitute a placeholder for each property that throws, so the reply keeps a fixed field layout.
' An INI handler reads one setting from a file whose name must pass a relative-path check. Three
' relay handlers search ClientTable under its SyncRoot lock for a connection by name, or take
' every entry for a broadcast, forward a command to it and report ok or error to the requester.
Imports System.Net.Sockets
Imports System.Runtime.CompilerServices
Imports Scheduler.VELBEVAN
Imports System.Security.Cryptography.X509Certificates
Imports System.Net.Security
Imports System.Web
Imports System.Security.Cryptography
Imports System.Data.SQLite
Imports Newtonsoft.Json
Imports System.Web.UI.WebControls

Namespace Scheduler.VELBEVAN
Partial Public Class HSTServer
    ''' <summary>
    ''' Builds a 19-field pipe-separated status line in Command_Args.sRet and sends it as id|fields
    ''' followed by Chr(2). Each property is read in its own Try, so a failing getter only turns its
    ''' own field into a placeholder (-1, empty text, False or Date.MinValue) and never shifts the
    ''' field positions the client parses.
    ''' </summary>
    Protected Sub MusicCommand_PlayerStatus(ByVal Command_Args As Command_Data)
        Dim mAPI As clsMusicAPIHold = Nothing
        Try
            ' The split parms become the arguments handed to GetMusicAPI; if the split throws,
            ' dataArray is passed on as Nothing.
            Command_Args.dataArray = Strings.Split(Command_Args.parms, "|")
        Catch ex As Exception
            Command_Args.dataArray = Nothing
        End Try
        GetMusicAPI(Command_Args.dataArray, Command_Args.sender, Command_Args.id, mAPI)
        ' mAPI stays Nothing unless GetMusicAPI filled it; in that case, or when it holds no API
        ' object, the client gets id|ERROR with no fields.
        If mAPI Is Nothing OrElse mAPI.API Is Nothing Then
            Command_Args.sender.SendData(Command_Args.id & "|ERROR" & Chr(2))
        Else
            Command_Args.sRet = ""
            Dim strTemp As String
            Try
                Command_Args.sRet &= mAPI.API.PlayerState.ToString
            Catch ex As Exception
                Command_Args.sRet &= "-1"
            End Try
            Command_Args.sRet &= "|"
            Try
                Command_Args.sRet &= mAPI.API.Volume.ToString
            Catch ex As Exception
                Command_Args.sRet &= "-1"
            End Try
            Command_Args.sRet &= "|"
            Try
                Command_Args.sRet &= mAPI.API.PlayerPosition.ToString
            Catch ex As Exception
                Command_Args.sRet &= "-1"
            End Try
            Command_Args.sRet &= "|"
            strTemp = ""
            Try
                strTemp = mAPI.API.CurrentTrack
            Catch ex As Exception
                strTemp = ""
            End Try
            If (strTemp Is Nothing) Then strTemp = ""
            ' A blank track name falls back to the stream title, so the title field holds
            ' whichever of the two is non-blank.
            If (strTemp.Trim = "") Then
                Try
                    strTemp = mAPI.API.CurrentStreamTitle
                Catch ex As Exception
                    strTemp = ""
                End Try
                If (strTemp Is Nothing) Then strTemp = ""
            End If
            ' Any pipe in free text becomes a slash, because a pipe would split the text into
            ' extra fields; for example 'A|B' is sent as 'A/B'.
            If Not strTemp.Trim = "" Then strTemp = Replace(strTemp, "|", "/")

            Command_Args.sRet &= strTemp
            Command_Args.sRet &= "|"
            strTemp = ""
            Try
                strTemp = mAPI.API.CurrentAlbum
            Catch ex As Exception
                strTemp = ""
            End Try
            If (strTemp Is Nothing) Then strTemp = ""
            If Not strTemp.Trim = "" Then strTemp = Replace(strTemp, "|", "/")
            Command_Args.sRet &= strTemp
            Command_Args.sRet &= "|"
            strTemp = ""
            Try
                strTemp = mAPI.API.CurrentArtist
            Catch ex As Exception
                strTemp = ""
            End Try
            If (strTemp Is Nothing) Then strTemp = ""
            If Not strTemp.Trim = "" Then strTemp = Replace(strTemp, "|", "/")
            Command_Args.sRet &= strTemp
            Command_Args.sRet &= "|"
            strTemp = ""
            Try
                strTemp = mAPI.API.CurrentAlbumArtPath
                WriteDebug("In PlayerStatus, Artworkfile as returned from music plugin: " & strTemp)
            Catch ex As Exception
                strTemp = ""
            End Try
            If (strTemp Is Nothing) Then strTemp = ""
            Command_Args.sRet &= strTemp
            Command_Args.sRet &= "|"
            strTemp = ""
            Try
                ' The mute mode is sent as its enum member name, not its number; a failed read
                ' reports False.
                Dim m As HomeSeerAPI.mute_modes = mAPI.API.PlayerMute
                strTemp = m.ToString
            Catch ex As Exception
                strTemp = "False"
            End Try
            If (strTemp Is Nothing) Then strTemp = "False"
            Command_Args.sRet &= strTemp
            Command_Args.sRet &= "|"
            Try
                ' Shuffle and repeat are converted with CInt and sent as integers; a failed read
                ' gives -1.
                Command_Args.sRet &= CInt(mAPI.API.Shuffle).ToString
            Catch ex As Exception
                Command_Args.sRet &= "-1"
            End Try
            Command_Args.sRet &= "|"
            Try
                Command_Args.sRet &= CInt(mAPI.API.Repeat).ToString
            Catch ex As Exception
                Command_Args.sRet &= "-1"
            End Try
            Command_Args.sRet &= "|"
            ' The CT members are reached through an Object variable, so they are late-bound and
            ' resolved at run time; a player object lacking such a member throws
            ' MissingMemberException, which the surrounding Try turns into the placeholder.
            Dim t As Object = mAPI.API
            Try
                Command_Args.sRet &= t.CTDuration.ToString
            Catch ex As Exception
                Command_Args.sRet &= "-1"
            End Try
            Command_Args.sRet &= "|"
            Try
                Command_Args.sRet &= t.CTYear.ToString
            Catch ex As Exception
                Command_Args.sRet &= "-1"
            End Try
            Command_Args.sRet &= "|"
            Try
                Command_Args.sRet &= t.CTRating.ToString
            Catch ex As Exception
                Command_Args.sRet &= "-1"
            End Try
            Command_Args.sRet &= "|"
            Try
                Command_Args.sRet &= t.CTPLayedDate.ToString
            Catch ex As Exception
                ' A failed played-date read still sends a date, Date.MinValue formatted in the
                ' current culture, rather than -1.
                Command_Args.sRet &= Date.MinValue.ToString
            End Try
            Command_Args.sRet &= "|"
            Try
                Command_Args.sRet &= t.CTPlayedCount.ToString
            Catch ex As Exception
                Command_Args.sRet &= "-1"
            End Try
            Command_Args.sRet &= "|"
            Try
                Command_Args.sRet &= t.CTSampleRate.ToString
            Catch ex As Exception
                Command_Args.sRet &= "-1"
            End Try
            Command_Args.sRet &= "|"
            Try
                Command_Args.sRet &= t.CTBitRate.ToString
            Catch ex As Exception
                Command_Args.sRet &= "-1"
            End Try
            Command_Args.sRet &= "|"
            strTemp = ""
            Try
                strTemp = t.CTComment.ToString
            Catch ex As Exception
                strTemp = ""
            End Try
            If (strTemp Is Nothing) Then strTemp = ""
            If Not strTemp.Trim = "" Then strTemp = Replace(strTemp, "|", "/")
            Command_Args.sRet &= strTemp & "|"
            strTemp = ""
            Try
                strTemp = t.CTLyrics.ToString
            Catch ex As Exception
                strTemp = ""
            End Try
            If (strTemp Is Nothing) Then strTemp = ""
            If Not strTemp.Trim = "" Then strTemp = Replace(strTemp, "|", "/")
            Command_Args.sRet &= strTemp

            ' Final layout:
            ' state|volume|position|title|album|artist|artpath|mute|shuffle|repeat|duration|year|rating|playeddate|playedcount|samplerate|bitrate|comment|lyrics,
            ' with no pipe after lyrics.
            Command_Args.sender.SendData(Command_Args.id & "|" & Command_Args.sRet & Chr(2))
        End If
    End Sub
    ''' <summary>
    ''' Uses the same API lookup and ERROR reply as PlayerStatus, but the payload is only
    ''' duration|comment|comment; the comment text is appended twice, so there are always three
    ''' fields.
    ''' </summary>
    Protected Sub MusicCommand_XXXXXXXXXXXXXX(ByVal Command_Args As Command_Data)
        Dim mAPI As clsMusicAPIHold = Nothing
        Try
            Command_Args.dataArray = Strings.Split(Command_Args.parms, "|")
        Catch ex As Exception
            Command_Args.dataArray = Nothing
        End Try
        GetMusicAPI(Command_Args.dataArray, Command_Args.sender, Command_Args.id, mAPI)
        If mAPI Is Nothing OrElse mAPI.API Is Nothing Then
            Command_Args.sender.SendData(Command_Args.id & "|ERROR" & Chr(2))
        Else
            Command_Args.sRet = ""
            ' Late-bound as in PlayerStatus, so an API object without CTDuration or CTComment
            ' yields -1 or empty text.
            Dim t As Object = mAPI.API
            Dim strTemp As String = ""
            Try
                Command_Args.sRet &= t.CTDuration.ToString
            Catch ex As Exception
                Command_Args.sRet &= "-1"
            End Try
            Command_Args.sRet &= "|"
            strTemp = ""
            Try
                strTemp = t.CTComment.ToString
            Catch ex As Exception
                strTemp = ""
            End Try
            If (strTemp Is Nothing) Then strTemp = ""
            If strTemp.Trim <> "" Then strTemp = Replace(strTemp, "|", "/")
            Command_Args.sRet &= strTemp & "|"
            If strTemp.Trim <> "" Then strTemp = Replace(strTemp, "|", "/")
            Command_Args.sRet &= strTemp
            Command_Args.sender.SendData(Command_Args.id & "|" & Command_Args.sRet & Chr(2))
        End If
    End Sub
    ''' <summary>
    ''' Uses dataArray as already set before this call, with the section at index 3, the key at 4
    ''' and the file name at 5. With fewer than six elements the indexing throws, the exception is
    ''' logged and no reply is sent.
    ''' </summary>
    Protected Sub OtherCommand_GetINISetting(ByVal Command_Args As Command_Data)
        Try
            Dim strReturn As String = ""
            WriteDebug("Got GetINISetting request data from " & Command_Args.sender.Name & " : " & Join(Command_Args.dataArray, "|"))
            WriteDebug("array 0:" & Command_Args.dataArray(3) & "->" & Command_Args.dataArray(4) & "->" & Command_Args.dataArray(5))
            Dim strFile As String
            ' An empty file field selects settings.ini.
            If Command_Args.dataArray(5) = "" Then
                strFile = "settings.ini"
            Else
                strFile = Command_Args.dataArray(5)
            End If
            Dim setting As String = Command_Args.dataArray(4)
            ' longitude and latitude are requested under those names but read from the keys
            ' gLongitude and gLatitude.
            If setting = "longitude" Then setting = "gLongitude"
            If setting = "latitude" Then setting = "gLatitude"
            ' Only names passing IsRelativeInnerPath are read; a rejected name is logged and
            ' answered with an empty value.
            If IsRelativeInnerPath(strFile) Then
                strReturn = SyvoNia.Global_Utils.GetSettingWithFile("", Command_Args.dataArray(3), setting, "", strFile)
            Else
                WriteDebug("GetINISetting file name not accepted: " & strFile)
                strReturn = ""
            End If
            Command_Args.sender.SendData(Command_Args.id & "|" & strReturn & Chr(2))
        Catch ex As Exception
            WriteDebug("ERROR: Exception in DebugComm line  : " & ex.Message)
        End Try
    End Sub
    ''' <summary>
    ''' Returns True for a relative name with no parent-directory step. For example, 'cfg\a.ini'
    ''' passes, while 'C:\a.ini', '\a.ini' and 'x/../a.ini' fail. A segment fails only if, after
    ''' trimming spaces, it starts with two dots and holds nothing but dots, so ' .. ' and '...'
    ''' fail while '..abc' passes.
    ''' </summary>
    Private Shared Function IsRelativeInnerPath(ByVal strFile As String) As Boolean
        If strFile Is Nothing Then Return False
        If System.IO.Path.IsPathRooted(strFile) OrElse strFile.Contains(":") Then Return False
        ' Backslash and forward slash both separate segments.
        For Each seg As String In strFile.Split("\"c, "/"c)
            If seg.Trim(" "c).StartsWith("..") AndAlso seg.Trim(" "c, "."c) = "" Then Return False
        Next
        Return True
    End Function
    ''' <summary>
    ''' Relays the request to the first client that is not ReadyToRemove, is Connected and has a
    ''' Name equal to dataArray(3), then tells the requester ok or error.
    ''' </summary>
    Protected Sub OtherCommand_LoadConfig(ByVal Command_Args As Command_Data)
        Dim sender As ClientConnection
        Dim de As DictionaryEntry
        Dim found As Boolean
        Try
            WriteDebug("Got LoadConfig request data from " & Command_Args.sender.Name & " : " & Join(Command_Args.dataArray, "|"))
            ' The search and every send run while ClientTable.SyncRoot is held, so other code
            ' locking the table waits until the sends return.
            SyncLock (ClientTable.SyncRoot)
                For Each de In ClientTable
                    sender = CType(de.Value, ClientConnection)
                    If sender.ReadyToRemove = False And sender.Connected = True And sender.Name = Command_Args.dataArray(3) Then
                        found = True
                        ' Blanking elements 0 and 1 makes the joined string start with '||', which
                        ' Substring(2) removes, so the forwarded command is element 2 onward. For
                        ' example, {a,b,LoadConfig,Kitchen} joins to '||LoadConfig|Kitchen' and is
                        ' sent as 'LoadConfig|Kitchen'.
                        Command_Args.dataArray(0) = ""
                        Command_Args.dataArray(1) = ""
                        Dim command As String = Join(Command_Args.dataArray, "|")
                        sender.SendData(command.Substring(2) & Chr(2))
                        ' The reply is 'id|ok' followed by the id again, so id 7 gives '7|ok7'; it
                        ' is sent whatever SendData returned for the forward.
                        Command_Args.sender.SendData(Command_Args.id & "|ok" & Command_Args.id & Chr(2))
                        Exit For
                    End If
                Next
            End SyncLock
            ' found is still False only when no entry matched, and the requester gets 'id|error'
            ' plus the id.
            If found = False Then
                Command_Args.sender.SendData(Command_Args.id & "|error" & Command_Args.id & Chr(2))
            End If
        Catch ex As Exception
            WriteDebug("ERROR: Exception in DebugComm line  : " & ex.Message)
        End Try

    End Sub
    ''' <summary>
    ''' Uses the same lookup and forwarding as LoadConfig, but the reply follows SendData's Boolean
    ''' result: 'id|error'+id if the forward failed, 'id|ok'+id otherwise. Exceptions are caught
    ''' with an empty handler, so the requester then gets no reply.
    ''' </summary>
    Protected Sub OtherCommand_RestartClient(ByVal Command_Args As Command_Data)
        Dim sender As ClientConnection
        Dim de As DictionaryEntry
        Dim found As Boolean
        Try
            SyncLock (ClientTable.SyncRoot)
                For Each de In ClientTable
                    sender = CType(de.Value, ClientConnection)
                    If sender.ReadyToRemove = False And sender.Connected = True And sender.Name = Command_Args.dataArray(3) Then
                        found = True
                        Command_Args.dataArray(0) = ""
                        Command_Args.dataArray(1) = ""
                        Dim command As String = Join(Command_Args.dataArray, "|")
                        WriteDebug("Restarting client " & sender.Name)
                        If Not sender.SendData(command.Substring(2) & Chr(2)) Then
                            Command_Args.sender.SendData(Command_Args.id & "|error" & Command_Args.id & Chr(2))
                        Else
                            WriteDebug("Sending ok to client.")
                            Command_Args.sender.SendData(Command_Args.id & "|ok" & Command_Args.id & Chr(2))
                        End If
                        Exit For
                    End If
                Next
            End SyncLock
            If found = False Then
                Command_Args.sender.SendData(Command_Args.id & "|error" & Command_Args.id & Chr(2))
            End If
        Catch ex As Exception

        End Try

    End Sub
    ''' <summary>
    ''' Sends 'BROADCAST|' &amp; dataArray(3) &amp; '|' &amp; dataArray(4) &amp; '|' either to the
    ''' client named in dataArray(5) or, when that field is BROADCAST, to every table entry. The
    ''' prefix is BROADCAST in both cases.
    ''' </summary>
    Protected Sub OtherCommand_SendMessage(ByVal Command_Args As Command_Data)
        Dim sender As ClientConnection
        Dim de As DictionaryEntry
        Dim found As Boolean
        Try
            WriteDebug(Command_Args.dataArray(3))
            WriteDebug(Command_Args.dataArray(4))
            WriteDebug("Got SendMessage request data from " & Command_Args.sender.Name & " : " & Command_Args.dataArray(5))
            SyncLock (ClientTable.SyncRoot)
                For Each de In ClientTable
                    sender = CType(de.Value, ClientConnection)
                    ' With BROADCAST the Or makes this test true for every table entry, whatever
                    ' its ReadyToRemove or Connected state; a named target must also be ready and
                    ' connected.
                    If (sender.ReadyToRemove = False And sender.Connected = True And sender.Name = Command_Args.dataArray(5)) Or Command_Args.dataArray(5) = "BROADCAST" Then
                        found = True
                        Command_Args.dataArray(0) = ""
                        Command_Args.dataArray(1) = ""
                        Dim command As String = "BROADCAST|" & Command_Args.dataArray(3) & "|" & Command_Args.dataArray(4) & "|"
                        ' a broadcast goes to every client, with one reply to the sender after the loop
                        If Command_Args.dataArray(5) = "BROADCAST" Then sender.SendData(command & Chr(2)) : Continue For
                        WriteDebug("Sending message to client...")
                        ' For a named target the reply depends on this one send, and the loop
                        ' stops at the first match.
                        If Not sender.SendData(command & Chr(2)) Then
                            Command_Args.sender.SendData(Command_Args.id & "|error" & Command_Args.id & Chr(2))
                        Else
                            WriteDebug("Sending ok to client.")
                            Command_Args.sender.SendData(Command_Args.id & "|ok" & Command_Args.id & Chr(2))
                        End If
                        Exit For
                    End If
                Next
            End SyncLock
            ' A broadcast reports ok once, here, if the table had at least one entry; an empty
            ' table leaves found False and gives error.
            If found = False Then
                Command_Args.sender.SendData(Command_Args.id & "|error" & Command_Args.id & Chr(2))
            ElseIf Command_Args.dataArray(5) = "BROADCAST" Then
                Command_Args.sender.SendData(Command_Args.id & "|ok" & Command_Args.id & Chr(2))
            End If
        Catch ex As Exception
            ' Unlike the other relay handlers, an exception here still answers the requester with
            ' error.
            WriteDebug("ERROR: Exception in OtherCommand_SendMessage  : " & ex.Message)
            Command_Args.sender.SendData(Command_Args.id & "|error" & Command_Args.id & Chr(2))
        End Try

    End Sub
End Class
End Namespace
