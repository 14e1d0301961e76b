// Tests of the mail stand-in the way the host's mail sender and mailbox reader use it, against local servers.
using System.Collections.Generic;
using System.Linq;
using System.Text;
using Limilabs.Client.POP3;
using Limilabs.Client.SMTP;
using Limilabs.Mail;
using Limilabs.Mail.Headers;
using Xunit;

public class MailTests
{
    private static IMail Build(params string[] to)
    {
        var b = new MailBuilder();
        b.From.Add(new MailBox("home@local.test"));
        foreach (var t in to) b.To.Add(new MailBox(t));
        b.Subject = "Door";
        b.Html = "<p>Front door <b>open</b></p>";
        return b.Create();
    }

    [Fact]
    public void SendReachesTheServerAndReportsRefusedRecipients()
    {
        var got = new List<(List<string> To, string Data)>();
        using (var server = LocalMailServer.Smtp(got))
        using (var smtp = new Smtp())
        {
            smtp.Connect("127.0.0.1", server.Port);
            Assert.Equal(SendMessageStatus.Success, smtp.SendMessage(Build("me@local.test")).Status);
            var partial = smtp.SendMessage(Build("me@local.test", "nobody@refused.test"));
            Assert.Equal(SendMessageStatus.PartialSuccess, partial.Status);
            Assert.Equal(new[] { "nobody@refused.test" }, partial.RejectedRecipients);
            Assert.Equal(SendMessageStatus.Failure, smtp.SendMessage(Build("nobody@refused.test")).Status);
            smtp.Close();
        }
        Assert.Equal(2, got.Count);
        Assert.Contains("Subject: Door", got[0].Data);
        Assert.Equal(new[] { "me@local.test" }, got[1].To);
    }

    [Fact]
    public void MailboxListsReadsAndDeletesByUid()
    {
        string raw = "From: Ann <ann@local.test>\r\nTo: home@local.test\r\nSubject: Lights\r\nMessage-ID: <1@local.test>\r\nDate: Mon, 14 Dec 2026 10:00:00 +0000\r\n\r\nturn on\r\n";
        var box = new List<(string Uid, string Raw)> { ("u1", raw), ("u2", raw.Replace("Lights", "Heat")) };
        using (var server = LocalMailServer.Pop3(box))
        {
            var pop3 = new Pop3();
            pop3.Connect("127.0.0.1", server.Port);
            pop3.Login("home", "secret");
            Assert.Equal(new[] { "u1", "u2" }, pop3.GetAll());
            IMail m = new MailBuilder().CreateFromEml(Encoding.Default.GetString(pop3.GetMessageByUID("u2")));
            Assert.Equal("Heat", m.Subject);
            Assert.Equal("ann@local.test", m.From.Single().Address);
            Assert.False(m.IsHtml);
            Assert.Equal("turn on", m.TextData.Text.Trim());
            Assert.Contains("Subject: Lights", Encoding.Default.GetString(pop3.GetHeadersByNumber(1)));
            pop3.DeleteMessageByNumber(1);
            pop3.Close();
        }
        Assert.Equal("u2", box.Single().Uid);
    }
}
