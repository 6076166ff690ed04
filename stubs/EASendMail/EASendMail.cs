// Stand-in for the EASendMail library, which no registry here serves: only the members that
// DrameZo.DordaNo calls, with the sending handed on to MailKit. The licence code "TryIt" is the
// vendor's unpaid trial code and works; any other code is refused (no key is made).
using System;
using System.Collections.Generic;
using MailKit.Net.Smtp;
using MailKit.Security;
using MimeKit;

namespace EASendMail
{
    public enum SmtpConnectType
    {
        ConnectSSLAuto
    }

    public class MailAddress
    {
        public MailAddress(string address)
        {
            Address = address;
        }

        public string Address { get; }
    }

    public class SmtpServer
    {
        public SmtpServer(string server)
        {
            Server = server;
        }

        public string Server { get; }
        public bool UseDefaultCredentials { get; set; }
        public string User { get; set; }
        public string Password { get; set; }
        public int Port { get; set; } = 25;
        public SmtpConnectType ConnectType { get; set; }
    }

    public class SmtpMail
    {
        private readonly List<KeyValuePair<string, byte[]>> _attachments = new List<KeyValuePair<string, byte[]>>();

        public SmtpMail(string licenseCode)
        {
            if (licenseCode != "TryIt")
                throw new ApplicationException("Invalid license code: " + licenseCode);
        }

        public MailAddress From { get; set; }
        public string To { get; set; }
        public string Subject { get; set; }
        public string HtmlBody { get; set; }
        public string TextBody { get; set; }

        public void AddAttachment(string fileName, byte[] content)
        {
            _attachments.Add(new KeyValuePair<string, byte[]>(fileName, content));
        }

        internal MimeMessage ToMimeMessage()
        {
            var message = new MimeMessage();
            message.From.Add(MailboxAddress.Parse(From.Address));
            message.To.AddRange(InternetAddressList.Parse(To));
            message.Subject = Subject ?? string.Empty;
            var body = new BodyBuilder { HtmlBody = HtmlBody, TextBody = TextBody };
            foreach (var attachment in _attachments)
                body.Attachments.Add(attachment.Key, attachment.Value);
            message.Body = body.ToMessageBody();
            return message;
        }
    }

    public class SmtpClient
    {
        public void SendMail(SmtpServer server, SmtpMail mail)
        {
            // This stub ignores ConnectType and UseDefaultCredentials: it always connects with
            // SecureSocketOptions.Auto and logs in only with User and Password. EASendMail can
            // instead log in with the current Windows account when UseDefaultCredentials is set.
            using (var client = new MailKit.Net.Smtp.SmtpClient())
            {
                // ConnectSSLAuto: TLS when the server offers it, plain otherwise.
                client.Connect(server.Server, server.Port, SecureSocketOptions.Auto);
                if (!string.IsNullOrEmpty(server.User) && client.Capabilities.HasFlag(SmtpCapabilities.Authentication))
                    client.Authenticate(server.User, server.Password);
                client.Send(mail.ToMimeMessage());
                client.Disconnect(true);
            }
        }
    }
}
