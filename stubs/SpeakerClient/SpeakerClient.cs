// Stand-in for a speaker client: connects to the host's speech service (HSCF, port 10401), speaks the text it is sent
// into a WAV file with espeak-ng, plays it (and wave files) with the player command, and keeps volume, mute and listen state.
using System;
using System.Diagnostics;
using System.IO;
using System.Threading;
using HomeSeerAPI;
using HSCF.Communication.Scs.Communication.EndPoints.Tcp;
using HSCF.Communication.ScsServices.Client;

public class SpeakerClient : IFromSpeaker
{
    private int volume = 100, listenMode, speed;
    private bool muted, paused, listening;
    private string voice = "";
    private Process playing;
    public string WaveFolder = Path.GetTempPath();
    /// <summary>Program that plays a WAV file (its path is the one argument); empty plays nothing.</summary>
    public string Player = Environment.GetEnvironmentVariable("SPEAKER_PLAYER") ?? "aplay";

    public static int Main(string[] args)
    {
        // SpeakerClient [host] [port] [user] [password] [instance]
        string host = args.Length > 0 ? args[0] : "127.0.0.1";
        int port = args.Length > 1 ? int.Parse(args[1]) : 10401;
        string user = args.Length > 2 ? args[2] : "default", pw = args.Length > 3 ? args[3] : "default";
        string instance = args.Length > 4 ? args[4] : "Default";
        var me = new SpeakerClient();
        var client = ScsServiceClientBuilder.CreateClient<ISpeechAPI>(new ScsTcpEndPoint(host, port), me);
        var ended = new ManualResetEvent(false);
        client.Disconnected += (s, e) => ended.Set();
        client.Connect();
        string r = client.ServiceProxy.Connect(Environment.MachineName, instance, "127.0.0.1", user, pw);
        Console.WriteLine(r == "" ? $"Connected to {host}:{port} as {Environment.MachineName}:{instance}" : "Refused: " + r);
        if (r != "") return 1;
        ended.WaitOne();
        return 0;
    }

    private static bool Run(string exe, params string[] args)
    {
        try
        {
            var psi = new ProcessStartInfo(exe) { UseShellExecute = false, RedirectStandardError = true, RedirectStandardOutput = true };
            psi.Arguments = string.Join(" ", Array.ConvertAll(args, a => "\"" + a.Replace("\"", "\\\"") + "\""));
            using (var p = Process.Start(psi)) { p.StandardOutput.ReadToEnd(); p.WaitForExit(); return p.ExitCode == 0; }
        }
        catch (Exception ex) { Console.WriteLine($"{exe}: {ex.Message}"); return false; }
    }

    private void Play(string file)
    {
        Console.WriteLine($"Playing {file} at volume {volume}");
        if (muted || string.IsNullOrEmpty(Player)) return;
        try { playing = Process.Start(new ProcessStartInfo(Player, "\"" + file + "\"") { UseShellExecute = false }); }
        catch (Exception ex) { Console.WriteLine($"{Player}: {ex.Message}"); }
    }

    public void SpeakToFile(string txt, string fname, string voice = "")
    {
        var a = new System.Collections.Generic.List<string> { "-w", fname, "-a", (volume * 2).ToString() };
        if (!string.IsNullOrEmpty(voice ?? this.voice)) { a.Add("-v"); a.Add(string.IsNullOrEmpty(voice) ? this.voice : voice); }
        if (speed != 0) { a.Add("-s"); a.Add((175 + speed * 10).ToString()); }
        a.Add(txt ?? "");
        Run("espeak-ng", a.ToArray());
    }

    public void SpeakText(string speaktxt, bool wait)
    {
        Console.WriteLine("Speak: " + speaktxt);
        string f = Path.Combine(WaveFolder, $"speak_{Guid.NewGuid():N}.wav");
        SpeakToFile(speaktxt, f);
        Play(f);
        if (wait) playing?.WaitForExit();
    }

    public void PlayWaveFile(string fname, int fsize) => Play(fname);
    public int MEDIAPlay(string filename, int fsize) { Play(filename); return 0; }
    public string MEDIAFunction(media_operation_values operation, string p) => operation.ToString();
    public int SendMessage(string message, bool showballoon) { Console.WriteLine("Message: " + message); return 0; }
    public bool IsBusy() => playing != null && !playing.HasExited;
    public void StopSpeaking() { try { if (IsBusy()) playing.Kill(); } catch (Exception) { } }
    public bool Disconnect() => true;
    public int GetVolume() => volume;
    public void SetVolume(int vol) => volume = Math.Max(0, Math.Min(100, vol));
    public bool GetMuteStatus() => muted;
    public void MuteAudio() => muted = true;
    public void UnMuteAudio() => muted = false;
    public short GetPauseStatus() => (short)(paused ? 1 : 0);
    /// <summary>
    /// Only sets the flag that GetPauseStatus reports; the player process keeps running, unlike the
    /// speaker client, which pauses its audio.
    /// </summary>
    public void PauseAudio() => paused = true;
    public void UnPauseAudio() => paused = false;
    public bool GetListenStatus() => listening;
    /// <summary>
    /// Only sets the flag that GetListenStatus reports; nothing listens for speech here, unlike the
    /// speaker client, which starts voice recognition.
    /// </summary>
    public void StartListen() => listening = true;
    public void StopListen() => listening = false;
    public int GetListenMode() => listenMode;
    public int SetListenMode(int mode) { listenMode = mode; return mode; }
    public string GetVoiceName() => voice;
    public short SetVoice(string v) { voice = v ?? ""; return 0; }
    public int SetSpeakingSpeed(int s) { speed = s; return s; }
    public void SetSpeaker(string speaker_name) { }
    public void SetVRState(string state) { }
    public void VRChanged() { }
}
