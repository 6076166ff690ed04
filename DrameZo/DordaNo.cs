/*
 * Sends one email through the EASendMail SMTP client, using the public SSLemail fields that a
 * caller must fill in first. SendEmailToOneAddress addresses the message to one recipient and puts
 * a list of the given recipients ahead of the body, as HTML or plain text. It copies each
 * attachment's bytes through ReadFully and sends over an SSL-capable connection. A failed send is
 * retried once after a delay, and a second failure becomes an ApplicationException.
 */
using System;
using System.Collections.Specialized;
using System.Net.Mail;
using System.Text;
using System.Threading;
using System.Security.Cryptography;
using System.IO;
using EASendMail;

namespace DrameZo
{
    public class DordaNo
    {
        public System.Net.Mail.MailAddress SSLemailFrom;
        public System.Net.Mail.MailAddressCollection SSLemailTo;
        public System.Net.Mail.MailAddressCollection SSLemailCc;
        public System.Net.Mail.MailAddressCollection SSLemailBcc;
        public System.Net.Mail.Attachment[] SSLemailAttachment;
        public string SSLemailSubject;
        public string SSLemailBody;
        public Encoding SSLemailBodyEncoding;
        public bool SSLemailBodyIsHtml;
        public System.Net.Mail.MailPriority SSLemailPriority;
        /// <summary>
        /// SMTP host, port and login, copied into a new SmtpServer on each send.
        /// </summary>
        public string SSLemailSmtpServer;
        public int SSLemailSmtpPort;
        public string SSLemailSmtpUsername;
        public string SSLemailSmtpPassword;
        public bool SSLemailSmtpSSL;
        public bool SSLemailSendAsync;
        public bool SSLemailTryAgainOnFailure;
        /// <summary>
        /// Wait in milliseconds before the single retry, passed straight to Thread.Sleep.
        /// </summary>
        public int SSLemailTryAgainDelayTime;

        public System.Net.Mail.MailMessage SSLEmail;

        /// <summary>
        /// Returns true when either attempt succeeds and never returns false, because the second
        /// failure throws. SSLemailFrom and SSLemailBody must be set, since both are dereferenced.
        /// </summary>
        public bool SendEmailToOneAddress(string toAddress, StringCollection scToList)
        {
            bool sendSuccessful = false;
            SmtpMail outlookMessage = new SmtpMail("TryIt");
            EASendMail.SmtpClient smtpClient = new EASendMail.SmtpClient();

            // With a list of "a@x" and "b@x" in HTML mode, the body starts "Recipients:<br
            // />a@x<br />b@x" and then the body text.
            string stringRecipients = "Recipients:";

            EASendMail.MailAddress sendMailAddress = new EASendMail.MailAddress(this.SSLemailFrom.Address);
            outlookMessage.From = sendMailAddress;
            outlookMessage.To = toAddress;
            outlookMessage.Subject = this.SSLemailSubject;
            // Rewrites the shared field. Trimming before adding one space keeps the result the
            // same across repeated calls and separates the body from the last listed recipient.
            SSLemailBody = " " + SSLemailBody.Trim();
            SSLemailBody.ToLower();
            if (this.SSLemailBodyIsHtml)
            {
                foreach (String recipient in scToList)
                {
                    stringRecipients += "<br />";
                    stringRecipients += recipient;
                }
                outlookMessage.HtmlBody = stringRecipients;
                outlookMessage.HtmlBody += this.SSLemailBody;
            }
            else
            {
                foreach (String recipient in scToList)
                {
                    stringRecipients += System.Environment.NewLine;
                    stringRecipients += recipient;
                }
                outlookMessage.TextBody = stringRecipients;
                outlookMessage.TextBody += this.SSLemailBody;
            }

            if (this.SSLemailAttachment != null)
            {
                foreach (System.Net.Mail.Attachment attachment in this.SSLemailAttachment)
                {
                    // EASendMail takes an attachment as a name plus bytes, so each System.Net.Mail
                    // stream is read from its current position to its end.
                    byte[] byteBody = ReadFully(attachment.ContentStream);
                    outlookMessage.AddAttachment(attachment.Name, byteBody);
                }
            }
                        
            SmtpServer oServer = new SmtpServer(this.SSLemailSmtpServer);
            oServer.UseDefaultCredentials = false;
            oServer.User = this.SSLemailSmtpUsername;
            oServer.Password = this.SSLemailSmtpPassword;
            oServer.Port = this.SSLemailSmtpPort;
            oServer.ConnectType = SmtpConnectType.ConnectSSLAuto;

            // The first failure is swallowed so that the delayed retry below can run.
            try
            {
                smtpClient.SendMail(oServer, outlookMessage);
                sendSuccessful = true;
            }
            catch (System.Exception)
            {
            }
            if (sendSuccessful == false)
            {
                System.Threading.Thread.Sleep(this.SSLemailTryAgainDelayTime);
                try
                {
                    // Resends the same message with the same server settings.
                    smtpClient.SendMail(oServer, outlookMessage);
                    sendSuccessful = true;

                }
                catch (System.Exception exc2)
                {
                    sendSuccessful = false;
                    StringBuilder sb = new StringBuilder();
                    sb.AppendLine("SendEmailToOneAddress()");
                    sb.AppendLine(exc2.Message);

                    // Only the second error's message text is kept, after a line naming this
                    // method.
                    throw new ApplicationException(sb.ToString());
                }
            }
            return sendSuccessful;
        }
        public static byte[] ReadFully(Stream input)
        {
            // Copies the stream in 16 KB chunks until Read returns 0, so streams of unknown length
            // work. An empty stream gives an empty array.
            byte[] buffer = new byte[16 * 1024];
            using (MemoryStream ms = new MemoryStream())
            {
                int read;
                while ((read = input.Read(buffer, 0, buffer.Length)) > 0)
                {
                    ms.Write(buffer, 0, read);
                }
                return ms.ToArray();
            }
        }    
    }
}
