// Test helper: a local SMTP sink and POP3 mailbox on 127.0.0.1 (plain text, one client at a time).
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Net;
using System.Net.Sockets;
using System.Text;
using System.Threading;

public sealed class LocalMailServer : IDisposable
{
    private readonly TcpListener listener = new TcpListener(IPAddress.Loopback, 0);
    private readonly Func<TextReader, TextWriter, bool> session;
    private readonly Thread thread;

    public int Port => ((IPEndPoint)listener.LocalEndpoint).Port;

    private LocalMailServer(Func<TextReader, TextWriter, bool> session)
    {
        this.session = session;
        listener.Start();
        thread = new Thread(Serve) { IsBackground = true };
        thread.Start();
    }

    private void Serve()
    {
        try
        {
            while (true)
                using (var c = listener.AcceptTcpClient())
                using (var s = c.GetStream())
                {
                    var r = new StreamReader(s, Encoding.ASCII);
                    var w = new StreamWriter(s, Encoding.ASCII) { NewLine = "\r\n", AutoFlush = true };
                    session(r, w);
                }
        }
        catch (Exception) { }
    }

    public void Dispose() => listener.Stop();

    /// <summary>SMTP that accepts any sender, refuses recipients at "refused.test", and keeps each message's recipients and data.</summary>
    public static LocalMailServer Smtp(List<(List<string> To, string Data)> received) => new LocalMailServer((r, w) =>
    {
        w.WriteLine("220 localhost ready");
        var to = new List<string>();
        string line;
        while ((line = r.ReadLine()) != null)
        {
            string cmd = line.Length >= 4 ? line.Substring(0, 4).ToUpperInvariant() : line.ToUpperInvariant();
            if (cmd == "EHLO" || cmd == "HELO") { w.WriteLine("250-localhost"); w.WriteLine("250 8BITMIME"); }
            else if (cmd == "MAIL") { to.Clear(); w.WriteLine("250 ok"); }
            else if (cmd == "RCPT" && line.Contains("refused.test")) w.WriteLine("550 no such user");
            else if (cmd == "RCPT") { to.Add(line.Substring(line.IndexOf('<') + 1).TrimEnd('>')); w.WriteLine("250 ok"); }
            else if (cmd == "DATA")
            {
                w.WriteLine("354 go on");
                var data = new StringBuilder();
                while ((line = r.ReadLine()) != null && line != ".") data.AppendLine(line);
                received.Add((to.ToList(), data.ToString()));
                w.WriteLine("250 queued");
            }
            else if (cmd == "QUIT") { w.WriteLine("221 bye"); return true; }
            else w.WriteLine("250 ok");
        }
        return true;
    });

    /// <summary>POP3 mailbox holding the given messages (uid, raw text); deletions apply at QUIT.</summary>
    public static LocalMailServer Pop3(List<(string Uid, string Raw)> box) => new LocalMailServer((r, w) =>
    {
        w.WriteLine("+OK ready");
        var deleted = new HashSet<int>();
        string line;
        while ((line = r.ReadLine()) != null)
        {
            var p = line.Split(' ');
            string cmd = p[0].ToUpperInvariant();
            int n = p.Length > 1 && int.TryParse(p[1], out var k) ? k : 0;
            if (cmd == "CAPA") { w.WriteLine("+OK"); w.WriteLine("USER"); w.WriteLine("UIDL"); w.WriteLine("TOP"); w.WriteLine("."); }
            else if (cmd == "STAT") w.WriteLine("+OK " + box.Count + " " + box.Sum(m => m.Raw.Length));
            else if (cmd == "UIDL")
            {
                w.WriteLine("+OK");
                for (int i = 0; i < box.Count; i++) w.WriteLine((i + 1) + " " + box[i].Uid);
                w.WriteLine(".");
            }
            else if (cmd == "RETR" || cmd == "TOP")
            {
                string raw = box[n - 1].Raw;
                if (cmd == "TOP") raw = raw.Substring(0, raw.IndexOf("\r\n\r\n", StringComparison.Ordinal) + 2);
                w.WriteLine("+OK");
                foreach (var l in raw.Replace("\r\n", "\n").Split('\n')) w.WriteLine(l.StartsWith(".") ? "." + l : l);
                w.WriteLine(".");
            }
            else if (cmd == "DELE") { deleted.Add(n - 1); w.WriteLine("+OK"); }
            else if (cmd == "QUIT")
            {
                foreach (int i in deleted.OrderByDescending(i => i)) box.RemoveAt(i);
                w.WriteLine("+OK bye");
                return true;
            }
            else w.WriteLine("+OK");
        }
        return true;
    });
}
