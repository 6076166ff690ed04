// Sends one message through DordaNo to the SMTP host and port given on the command line:
//   dotnet run --project examples/DrameZo -- <host> <port> [to-address]
using System;
using System.Collections.Specialized;
using System.Net.Mail;
using DrameZo;

var to = args.Length > 2 ? args[2] : "clerk@example.org";
var mailer = new DordaNo
{
    SSLemailFrom = new MailAddress("converter@example.org"),
    SSLemailSubject = "Conversion report",
    SSLemailBody = "<p>All documents were converted.</p>",
    SSLemailBodyIsHtml = true,
    SSLemailSmtpServer = args[0],
    SSLemailSmtpPort = int.Parse(args[1]),
    SSLemailTryAgainDelayTime = 1000,
};
mailer.SendEmailToOneAddress(to, new StringCollection { to });
Console.WriteLine("Sent to " + to);
