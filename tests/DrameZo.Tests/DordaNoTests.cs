/*
 * Tests DordaNo.SendEmailToOneAddress against a throwaway SMTP server on the loopback interface.
 * ReceiveOneMessage accepts one connection and collects the DATA section. SendOne starts that
 * server on a free port before building the mailer, so the send finds something listening, then
 * parses what arrived with MimeKit. The tests check sender, recipient, body layout and attachment,
 * and that a closed port leads to a delayed ApplicationException.
 */
using System;
using System.Collections.Specialized;
using System.IO;
using System.Linq;
using System.Net;
using System.Net.Mail;
using System.Net.Sockets;
using System.Text;
using System.Threading.Tasks;
using DrameZo;
using MimeKit;
using Xunit;

public class DordaNoTests
{
    // A one-message SMTP listener on 127.0.0.1: answers the commands and hands back the DATA part.
    private static async Task<MimeMessage> ReceiveOneMessage(TcpListener listener)
    {
        // The task handed back to SendOne stays pending here until the mailer connects.
        using var client = await listener.AcceptTcpClientAsync();
        using var stream = client.GetStream();
        var reader = new StreamReader(stream, Encoding.ASCII);
        // SMTP lines end in CRLF. AutoFlush sends each reply at once, because the client waits for
        // it before sending its next command.
        var writer = new StreamWriter(stream, Encoding.ASCII) { NewLine = "\r\n", AutoFlush = true };
        await writer.WriteLineAsync("220 localhost");
        var data = new StringBuilder();
        string line;
        // Null means the client closed the connection without QUIT; whatever data was gathered is
        // still parsed.
        while ((line = await reader.ReadLineAsync()) != null)
        {
            if (line.StartsWith("EHLO", StringComparison.OrdinalIgnoreCase)) await writer.WriteLineAsync("250 localhost");
            else if (line.StartsWith("DATA", StringComparison.OrdinalIgnoreCase))
            {
                await writer.WriteLineAsync("354 go");
                while ((line = await reader.ReadLineAsync()) != ".") data.Append(line).Append("\r\n");
                await writer.WriteLineAsync("250 OK");
            }
            else if (line.StartsWith("QUIT", StringComparison.OrdinalIgnoreCase)) { await writer.WriteLineAsync("221 bye"); break; }
            else await writer.WriteLineAsync("250 OK");
        }
        return MimeMessage.Load(new MemoryStream(Encoding.ASCII.GetBytes(data.ToString())));
    }

    private static DordaNo Mailer(int port) => new DordaNo
    {
        SSLemailFrom = new System.Net.Mail.MailAddress("converter@example.org"),
        SSLemailSubject = "Report",
        SSLemailBody = "  Converted. ",
        SSLemailBodyIsHtml = true,
        SSLemailSmtpServer = "127.0.0.1",
        SSLemailSmtpPort = port,
        SSLemailTryAgainDelayTime = 10,
    };

    // Sends one message to two recipients through a mailer that setUp finishes, and hands back what arrived.
    private static async Task<MimeMessage> SendOne(Action<DordaNo> setUp)
    {
        // Port 0 lets the system pick a free port, which is then read back from LocalEndpoint.
        var listener = new TcpListener(IPAddress.Loopback, 0);
        listener.Start();
        // Not awaited yet: the accept has to be pending while the synchronous send runs.
        var received = ReceiveOneMessage(listener);
        var mailer = Mailer(((IPEndPoint)listener.LocalEndpoint).Port);
        setUp(mailer);

        // Only the first argument becomes the To address; the collection is listed in the body
        // instead.
        Assert.True(mailer.SendEmailToOneAddress("judge@example.org", new StringCollection { "judge@example.org", "clerk@example.org" }));

        var message = await received;
        listener.Stop();
        return message;
    }

    [Fact]
    public async Task SendEmailToOneAddress_DeliversHtmlWithRecipientsAndAttachment()
    {
        // DecodeTo below undoes whatever transfer encoding the attachment was sent with, giving
        // back the original bytes "page 1".
        var message = await SendOne(mailer => mailer.SSLemailAttachment = new[] { new Attachment(new MemoryStream(Encoding.ASCII.GetBytes("page 1")), "log.txt") });

        Assert.Equal("converter@example.org", message.From.Mailboxes.Single().Address);
        Assert.Equal("judge@example.org", message.To.Mailboxes.Single().Address);
        // The HTML body is "Recipients:" and each address separated by <br />, then one space and
        // the body trimmed to "Converted.".
        Assert.Equal("Recipients:<br />judge@example.org<br />clerk@example.org Converted.", message.HtmlBody.TrimEnd());
        var attachment = (MimePart)message.Attachments.Single();
        Assert.Equal("log.txt", attachment.FileName);
        var content = new MemoryStream();
        attachment.Content.DecodeTo(content);
        Assert.Equal("page 1", Encoding.ASCII.GetString(content.ToArray()));
    }

    [Fact]
    public async Task SendEmailToOneAddress_PlainTextAlsoListsRecipients()
    {
        var message = await SendOne(mailer => mailer.SSLemailBodyIsHtml = false);

        // Plain text separates the same list with line breaks; ReplaceLineEndings keeps the check
        // independent of CRLF.
        Assert.Equal("Recipients:\njudge@example.org\nclerk@example.org Converted.", message.TextBody.ReplaceLineEndings("\n").TrimEnd());
    }

    [Fact]
    public void SendEmailToOneAddress_NothingListening_RetriesThenThrows()
    {
        // Binding and then stopping straight away gives a port with nothing listening on it.
        var listener = new TcpListener(IPAddress.Loopback, 0);
        listener.Start();
        var port = ((IPEndPoint)listener.LocalEndpoint).Port;
        listener.Stop();
        var mailer = Mailer(port);
        // With a 300 ms retry delay, at least 300 ms passing shows the mailer waited before giving
        // up.
        mailer.SSLemailTryAgainDelayTime = 300;
        var started = DateTime.UtcNow;

        var error = Assert.Throws<ApplicationException>(() => mailer.SendEmailToOneAddress("judge@example.org", new StringCollection()));

        // The exception message starts with the method's name.
        Assert.StartsWith("SendEmailToOneAddress()", error.Message);
        Assert.True(DateTime.UtcNow - started >= TimeSpan.FromMilliseconds(300));
    }
}
