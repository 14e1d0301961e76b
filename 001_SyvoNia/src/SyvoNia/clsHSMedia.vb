' The host's media service (IMediaAPI_HS, port 10400): passes each call on to the media plugin chosen with SetPlugin.
Imports HomeSeerAPI

Namespace SyvoNia
<System.Reflection.Obfuscation(Exclude:=True, ApplyToMembers:=True)>
Public Class clsHSMedia
    Inherits HSCF.Communication.ScsServices.Service.ScsService
    Implements IMediaAPI_HS

    ''' <summary>
    ''' Read by Plug on every call; both start empty, so a call made before SetPlugin looks up the
    ''' plugin with empty strings.
    ''' </summary>
    Private sPlugin As String = ""
    Private sInstance As String = ""

    Public Sub SetPlugin(ByVal plugin_name As String, Optional ByVal plugin_instance As String = "") Implements IMediaAPI_HS.SetPlugin
        ' If turns Nothing into an empty string, so neither field ever holds Nothing.
        sPlugin = If(plugin_name, "")
        sInstance = If(plugin_instance, "")
    End Sub

    ''' <summary>The chosen media plugin's object; late bound, as a legacy media plugin has more members than its interfaces.</summary>
    Private Function Plug() As Object
        ' The lookup runs on each call rather than once in SetPlugin, so a plugin that starts or
        ' stops later is seen on the next call.
        Dim hp As Scheduler.AbstractPluginHolder = Scheduler.PluginUtil.GetPlugin(sPlugin, sInstance)
        ' A plugin that is not found or has no interface object gives callers an
        ' InvalidOperationException naming the plugin, not a null reference error.
        If hp Is Nothing OrElse hp.GetInterface Is Nothing Then Throw New InvalidOperationException("Media plugin " & sPlugin & " is not running")
        Return hp.GetInterface
    End Function

    Public Sub Play() Implements IMediaAPI_HS.Play
        ' Late-bound call: the member is found by name at run time, and a plugin without it raises
        ' a MissingMemberException.
        Plug.Play()
    End Sub

    Public Function CurrentPlayList() As Lib_Entry_Key() Implements IMediaAPI_HS.CurrentPlayList
        ' The Object result is converted to the declared return type at run time, so a different
        ' type from the plugin throws an InvalidCastException here.
        Return Plug.CurrentPlayList()
    End Function

    Public Function CurrentlyPlaying() As Lib_Entry_Key Implements IMediaAPI_HS.CurrentlyPlaying
        Return Plug.CurrentlyPlaying()
    End Function

    Public Function LibGetAlbums(ByVal artist As String, ByVal genre As String, ByVal Lib_Type As UShort) As String() Implements IMediaAPI_HS.LibGetAlbums
        ' Arguments pass through unchanged; how artist, genre and Lib_Type filter the result is up
        ' to the plugin.
        Return Plug.LibGetAlbums(artist, genre, Lib_Type)
    End Function

    Public Function LibGetArtists(ByVal album As String, ByVal genre As String, ByVal Lib_Type As UShort) As String() Implements IMediaAPI_HS.LibGetArtists
        Return Plug.LibGetArtists(album, genre, Lib_Type)
    End Function

    Public Function LibGetGenres(ByVal Lib_Type As UShort) As String() Implements IMediaAPI_HS.LibGetGenres
        Return Plug.LibGetGenres(Lib_Type)
    End Function

    Public Function LibGetEntry(ByVal Key As Lib_Entry_Key) As Lib_Entry Implements IMediaAPI_HS.LibGetEntry
        Return Plug.LibGetEntry(Key)
    End Function

    Public Function LibGetPlaylistTracks(ByVal Playlist As Playlist_Entry) As Lib_Entry() Implements IMediaAPI_HS.LibGetPlaylistTracks
        Return Plug.LibGetPlaylistTracks(Playlist)
    End Function

    ''' <summary>
    ''' The default 0 applies only when the caller omits Lib_Type, and it is then passed on
    ''' explicitly.
    ''' </summary>
    Public Function LibGetPlaylists(Optional ByVal Lib_Type As UShort = 0) As Playlist_Entry() Implements IMediaAPI_HS.LibGetPlaylists
        Return Plug.LibGetPlaylists(Lib_Type)
    End Function

    Public Function LibGetTracks(ByVal artist As String, ByVal album As String, ByVal genre As String, ByVal Lib_Type As UShort) As Lib_Entry_Key() Implements IMediaAPI_HS.LibGetTracks
        Return Plug.LibGetTracks(artist, album, genre, Lib_Type)
    End Function
End Class
End Namespace
