// Stand-in for the Limilabs mail library's message types (build, parse and read a message), on MimeKit.
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Net;
using System.Text;
using System.Text.RegularExpressions;
using Limilabs.Mail.Headers;
using Limilabs.Mail.MIME;
using MimeKit;

namespace Limilabs.Mail.Headers
{
    /// <summary>An address of a message: a mailbox or a named group of them.</summary>
    public abstract class MailAddress
    {
        public string Name { get; set; } = "";
        public abstract string Render();
        internal abstract InternetAddress ToMime();

        internal static MailAddress FromMime(InternetAddress a)
        {
            if (a is GroupAddress g) return new MailGroup(g.Name, g.Members.Select(FromMime).ToList());
            var m = (MailboxAddress)a;
            return new MailBox(m.Address, m.Name);
        }
    }

    public class MailBox : MailAddress
    {
        public MailBox(string address) : this(address, "") { }
        public MailBox(string address, string name) { Address = address ?? ""; Name = name ?? ""; }
        public string Address { get; set; }
        public override string Render() => ToMime().ToString();
        internal override InternetAddress ToMime() => new MailboxAddress(Name ?? "", Address);
    }

    public class MailGroup : MailAddress
    {
        public MailGroup(string name, IList<MailAddress> addresses) { Name = name ?? ""; Addresses = addresses; }
        public IList<MailAddress> Addresses { get; }
        public override string Render() => ToMime().ToString();
        internal override InternetAddress ToMime() => new GroupAddress(Name, Addresses.Select(a => a.ToMime()));
    }
}

namespace Limilabs.Mail.MIME
{
    /// <summary>A text part of a message.</summary>
    public class MimeText
    {
        public string Text { get; set; }
    }

    /// <summary>An attachment being added to a message.</summary>
    public class MimeData
    {
        internal string Path;
        public string FileName { get; set; }
    }
}

namespace Limilabs.Mail
{
    /// <summary>A message as read or built.</summary>
    public interface IMail
    {
        IList<MailBox> From { get; }
        IList<MailAddress> To { get; }
        DateTime? Date { get; }
        string Subject { get; }
        string MessageID { get; }
        bool IsHtml { get; }
        MimeText HtmlData { get; }
        MimeText TextData { get; }
        /// <summary>The plain text body ("" when there is none).</summary>
        string TextDataString { get; }
        string GetTextFromHtml();
    }

    internal class MimeMail : IMail
    {
        internal readonly MimeMessage Message;
        internal MimeMail(MimeMessage message) { Message = message; }

        public IList<MailBox> From => Message.From.Mailboxes.Select(m => new MailBox(m.Address, m.Name)).ToList();
        public IList<MailAddress> To => Message.To.Select(MailAddress.FromMime).ToList();
        public DateTime? Date => Message.Headers.Contains(HeaderId.Date) ? Message.Date.DateTime : (DateTime?)null;
        public string Subject => Message.Subject;
        public string MessageID => Message.MessageId;
        public bool IsHtml => Message.HtmlBody != null;
        public MimeText HtmlData => Message.HtmlBody == null ? null : new MimeText { Text = Message.HtmlBody };
        public MimeText TextData => Message.TextBody == null ? null : new MimeText { Text = Message.TextBody };
        public string TextDataString => Message.TextBody ?? "";

        /// <summary>The HTML body as plain text: tags dropped, line breaks kept, entities decoded.</summary>
        public string GetTextFromHtml()
        {
            string html = Message.HtmlBody ?? Message.TextBody ?? "";
            html = Regex.Replace(html, @"<(script|style)[^>]*>.*?</\1>", "", RegexOptions.Singleline | RegexOptions.IgnoreCase);
            html = Regex.Replace(html, @"<br\s*/?>|</p>|</div>|</tr>", "\n", RegexOptions.IgnoreCase);
            html = Regex.Replace(html, "<[^>]+>", "");
            return WebUtility.HtmlDecode(html).Trim();
        }
    }

    /// <summary>Builds a message from addresses, subject, bodies and attachments, or parses one.</summary>
    public class MailBuilder
    {
        public IList<MailBox> From { get; } = new List<MailBox>();
        public IList<MailAddress> To { get; } = new List<MailAddress>();
        public IList<MailAddress> Cc { get; } = new List<MailAddress>();
        public IList<MailAddress> Bcc { get; } = new List<MailAddress>();
        public string Subject { get; set; } = "";
        public string Text { get; set; }
        public string Html { get; set; }
        private readonly List<MimeData> attachments = new List<MimeData>();

        public MimeData AddAttachment(string path)
        {
            var d = new MimeData { Path = path, FileName = System.IO.Path.GetFileName(path) };
            attachments.Add(d);
            return d;
        }

        public IMail Create()
        {
            var m = new MimeMessage();
            foreach (var a in From) m.From.Add(a.ToMime());
            foreach (var a in To) m.To.Add(a.ToMime());
            foreach (var a in Cc) m.Cc.Add(a.ToMime());
            foreach (var a in Bcc) m.Bcc.Add(a.ToMime());
            m.Subject = Subject ?? "";
            var body = new BodyBuilder { TextBody = Text, HtmlBody = Html };
            foreach (var d in attachments)
                body.Attachments.Add(d.FileName ?? System.IO.Path.GetFileName(d.Path), File.ReadAllBytes(d.Path));
            m.Body = body.ToMessageBody();
            return new MimeMail(m);
        }

        public IMail CreateFromEml(byte[] eml)
        {
            using (var s = new MemoryStream(eml)) return new MimeMail(MimeMessage.Load(s));
        }

        /// <summary>Parses a message held as text (decoded from its bytes with the default encoding).</summary>
        public IMail CreateFromEml(string eml) => CreateFromEml(Encoding.Default.GetBytes(eml ?? ""));
    }

}
