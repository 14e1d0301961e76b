// Stand-in for the Limilabs mail library's SMTP, POP3 and IMAP clients, handing on to MailKit.
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Net.Security;
using System.Security.Authentication;
using System.Security.Cryptography.X509Certificates;
using Limilabs.Mail;
using MailKit;
using MailKit.Net.Imap;
using MailKit.Net.Pop3;
using MailKit.Net.Smtp;
using MailKit.Search;
using MailKit.Security;
using MimeKit;

namespace Limilabs.Client
{
    public class ServerCertificateValidateEventArgs : EventArgs
    {
        public X509Certificate Certificate { get; internal set; }
        public X509Chain Chain { get; internal set; }
        public SslPolicyErrors SslPolicyErrors { get; internal set; }
        public bool IsValid { get; set; }
    }

    public class SSLConfiguration
    {
        public SslProtocols EnabledSslProtocols { get; set; } = SslProtocols.None;
    }

    /// <summary>What the three clients share: connect (plain or SSL), certificate check, login, close.</summary>
    public abstract class ClientBase : IDisposable
    {
        internal abstract MailService Service { get; }
        protected abstract int DefaultPort(bool ssl);

        public event EventHandler<ServerCertificateValidateEventArgs> ServerCertificateValidate;
        public SSLConfiguration SSLConfiguration { get; } = new SSLConfiguration();

        private bool Validate(object sender, X509Certificate cert, X509Chain chain, SslPolicyErrors errors)
        {
            var e = new ServerCertificateValidateEventArgs { Certificate = cert, Chain = chain, SslPolicyErrors = errors, IsValid = errors == SslPolicyErrors.None };
            ServerCertificateValidate?.Invoke(this, e);
            return e.IsValid;
        }

        private void Open(string host, int port, SecureSocketOptions options)
        {
            Service.ServerCertificateValidationCallback = Validate;
            if (SSLConfiguration.EnabledSslProtocols != SslProtocols.None) Service.SslProtocols = SSLConfiguration.EnabledSslProtocols;
            Service.Connect(host, port, options);
            this.host = host; this.port = port;
        }

        public void Connect(string host) => Connect(host, DefaultPort(false));
        public void Connect(string host, int port) => Open(host, port, SecureSocketOptions.None);
        public void ConnectSSL(string host) => ConnectSSL(host, DefaultPort(true));
        public void ConnectSSL(string host, int port) => Open(host, port, SecureSocketOptions.SslOnConnect);

        /// <summary>Upgrades a plain connection to TLS (closes and reopens with STARTTLS, as MailKit negotiates it at connect).</summary>
        public void StartTLS()
        {
            if (!Service.IsConnected) throw new InvalidOperationException("Not connected.");
            // Closing and reopening drops any login and any open folder, unlike Limilabs, whose
            // StartTLS upgrades the live connection in place, so here StartTLS must come before
            // Login.
            Service.Disconnect(true);
            Open(host, port, SecureSocketOptions.StartTls);
        }
        private string host;
        private int port;

        internal static byte[] Bytes(Stream s)
        {
            using (var m = new MemoryStream()) { s.CopyTo(m); return m.ToArray(); }
        }

        /// <summary>
        /// Login and UseBestLogin both leave the choice of mechanism to MailKit's Authenticate,
        /// unlike Limilabs, where Login sends the protocol's plain login command and only
        /// UseBestLogin picks the strongest mechanism the server offers.
        /// </summary>
        public void Login(string user, string password) => Service.Authenticate(user, password);
        public void UseBestLogin(string user, string password) => Service.Authenticate(user, password);

        public void Close()
        {
            if (Service.IsConnected) Service.Disconnect(true);
        }

        public void Dispose()
        {
            try { Close(); } catch { }
            Service.Dispose();
        }
    }
}

namespace Limilabs.Client.SMTP
{
    public enum SendMessageStatus
    {
        Success = 0,
        PartialSuccess = 1,
        Failure = 2
    }

    public interface ISendMessageResult
    {
        SendMessageStatus Status { get; }
        IList<string> RejectedRecipients { get; }
    }

    internal class SendMessageResult : ISendMessageResult
    {
        public SendMessageStatus Status { get; set; }
        public IList<string> RejectedRecipients { get; } = new List<string>();
    }

    public class Smtp : Limilabs.Client.ClientBase
    {
        private class Client : SmtpClient
        {
            internal SendMessageResult Result;
            // A refused recipient is noted instead of ending the send; the others still get the message.
            protected override void OnRecipientNotAccepted(MimeMessage message, MailboxAddress mailbox, SmtpResponse response)
                => Result?.RejectedRecipients.Add(mailbox.Address);
        }

        private readonly Client client = new Client();
        internal override MailService Service => client;
        protected override int DefaultPort(bool ssl) => ssl ? 465 : 25;

        /// <summary>Sends; Failure when no recipient took it, PartialSuccess when some were refused.</summary>
        public ISendMessageResult SendMessage(IMail mail)
        {
            var message = ((MimeMail)mail).Message;
            var result = new SendMessageResult();
            client.Result = result;
            try
            {
                client.Send(message);
                result.Status = result.RejectedRecipients.Count == 0 ? SendMessageStatus.Success : SendMessageStatus.PartialSuccess;
            }
            catch (SmtpCommandException)
            {
                result.Status = SendMessageStatus.Failure;
            }
            finally { client.Result = null; }
            return result;
        }
    }
}

namespace Limilabs.Client.POP3
{
    public class Pop3 : Limilabs.Client.ClientBase
    {
        private readonly Pop3Client client = new Pop3Client();
        internal override MailService Service => client;
        protected override int DefaultPort(bool ssl) => ssl ? 995 : 110;

        /// <summary>The unique ids of all messages, in server order.</summary>
        public List<string> GetAll() => client.GetMessageUids().ToList();

        private int IndexOfUid(string uid)
        {
            int i = client.GetMessageUids().IndexOf(uid);
            if (i < 0) throw new ArgumentException("No message with UID " + uid);
            return i;
        }

        public byte[] GetMessageByUID(string uid)
        {
            using (var s = client.GetStream(IndexOfUid(uid))) return Bytes(s);
        }

        /// <summary>Headers of the message with the 1-based number.</summary>
        public byte[] GetHeadersByNumber(int number)
        {
            using (var s = client.GetStream(number - 1, true)) return Bytes(s);
        }

        /// <summary>Marks the message with the unique id for deletion (done when the session closes).</summary>
        public void DeleteMessageByUID(string uid) => client.DeleteMessage(IndexOfUid(uid));
    }
}

namespace Limilabs.Client.IMAP
{
    public class Flag
    {
        private Flag() { }
        /// <summary>
        /// SearchFlag never reads its flag and always searches for every message, and All is the
        /// only flag this stub offers, unlike Limilabs, which has more flags and searches by the
        /// one given.
        /// </summary>
        public static readonly Flag All = new Flag();
    }

    public class Imap : Limilabs.Client.ClientBase
    {
        private readonly ImapClient client = new ImapClient();
        internal override MailService Service => client;
        protected override int DefaultPort(bool ssl) => ssl ? 993 : 143;

        public void SelectInbox() => client.Inbox.Open(FolderAccess.ReadWrite);
        public void ExamineInbox() => client.Inbox.Open(FolderAccess.ReadOnly);

        /// <summary>The UIDs of the messages in the open folder that carry the flag.</summary>
        public List<long> SearchFlag(Flag flag) => client.Inbox.Search(SearchQuery.All).Select(u => (long)u.Id).ToList();

        public byte[] GetMessageByUID(long uid)
        {
            using (var s = client.Inbox.GetStream(new UniqueId((uint)uid))) return Bytes(s);
        }

        /// <summary>Deletes the message with the UID from the open folder.</summary>
        public void DeleteMessageByUID(long uid)
        {
            client.Inbox.AddFlags(new UniqueId((uint)uid), MessageFlags.Deleted, true);
            client.Inbox.Expunge();
        }
    }
}
