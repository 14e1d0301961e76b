// Stand-in for the legacy plugin API's media (music player) types and interfaces.
using System;

namespace HomeSeerAPI
{
    public enum eAudioState { Playing = 1, Stopped = 2, Paused = 3, Forwarding = 4, Rewinding = 5 }
    public enum mute_modes { Not_Muted = 0, Muted = 1 }
    public enum shuffle_modes { Un_Shuffled = 0, Shuffled = 1 }
    public enum repeat_modes { Repeat_Off = 0, Repeat_One = 1, Repeat_All = 2 }
    public enum eVolumeDirection { Absolute = 0, Exact = 0, Increase = 1, Decrease = 2 }
    public enum eLib_Media_Type { Audio = 1, Video = 2 }
    public enum eQRDataType { Title = 1, Album = 2, asArtist = 3, asGenre = 4, asPlaylist = 5 }

    [Serializable]
    public struct Lib_Entry_Key
    {
        public int iKey;
        public string sKey;
        public string Title;
        public ushort Library;
    }

    [Serializable]
    public class Lib_Entry
    {
        public Lib_Entry_Key Key;
        public string Title = "";
        public string Artist = "";
        public string Album = "";
        public string Genre = "";
        public int LengthSeconds;
        public string Cover_path = "";
        public eLib_Media_Type Lib_Media_Type;
    }

    [Serializable]
    public class Lib_Type
    {
        public ushort Lib_Type_Key;
        public string Lib_Name = "";
    }

    [Serializable]
    public struct Playlist_Entry
    {
        public int Playlist_Key;
        public string Playlist_Name;
        public ushort Lib_Type;
    }

    [Serializable]
    public class Play_Match_Info
    {
        public string L1_Genre = "";
        public string L2_Artist = "";
        public string L3_Album = "";
        public string L4_Title = "";
        public string Playlist = "";
        public eLib_Media_Type Lib_Media_Type;
    }

    [Serializable]
    public class Query_Data
    {
        public string[] Data;
        public eQRDataType DataType;
    }

    [Serializable]
    public class Query_Object
    {
        public Query_Data[] QueryData;
        public eQRDataType[] ResponseData;
    }

    [Serializable]
    public class Response_Data
    {
        public string Title = "";
        public object Key;
    }

    [Serializable]
    public class Response_Object
    {
        public Response_Data[] Data;
    }

    /// <summary>A media (music) plugin as the host's touch server drives it.</summary>
    public interface IMediaAPI_HS
    {
        void SetPlugin(string plugin_name, string plugin_instance = "");
        void Play();
        Lib_Entry_Key[] CurrentPlayList();
        Lib_Entry_Key CurrentlyPlaying();
        string[] LibGetAlbums(string artist, string genre, ushort Lib_Type);
        string[] LibGetArtists(string album, string genre, ushort Lib_Type);
        string[] LibGetGenres(ushort Lib_Type);
        Lib_Entry LibGetEntry(Lib_Entry_Key Key);
        Lib_Entry[] LibGetPlaylistTracks(Playlist_Entry Playlist);
        Playlist_Entry[] LibGetPlaylists(ushort Lib_Type = 0);
        Lib_Entry_Key[] LibGetTracks(string artist, string album, string genre, ushort Lib_Type);
    }

    public interface IMediaAPI_2 : IMediaAPI_HS
    {
        void PlayMatch(Play_Match_Info MatchInfo);
    }

    public interface IMediaAPI_3 : IMediaAPI_2
    {
        eAudioState State { get; }
        shuffle_modes Shuffled { get; }
        repeat_modes Repeating { get; }
        mute_modes Muted { get; }
        int Volume { get; }
        int PlayerPosition { get; }
        void Pause();
        void Halt();
        void SkipTracks(int SkipValue);
        void SkipToTrack(string TrackName);
        void AdjustVolume(int Amount, eVolumeDirection Direction = eVolumeDirection.Absolute);
        void Mute(mute_modes Mode);
        void Shuffle(shuffle_modes Mode);
        void Repeat(repeat_modes Mode);
        Response_Object GetMatch(Query_Object QData);
        bool Playlist_Add_Matched_Tracks(Playlist_Entry Playlist, Play_Match_Info MatchInfo);
    }
}
