// Stand-in for DotNetNuke's mail (DNN, the host program, is not in this project): every message is
// written to a pickup folder, the host setting SMTPPickupDirectory (App_Data/Mail in the site when
// unset), as an .eml file.
using System;
using System.IO;
using System.Net.Mail;
using System.Text;

using DotNetNuke.Common;
using DotNetNuke.Entities.Host;

namespace DotNetNuke.Services.Mail
{
    public enum MailFormat
    {
        Text,
        Html
    }

    public enum MailPriority
    {
        Normal,
        Low,
        High
    }

    public class Mail
    {
        public static string SendMail(string mailFrom, string mailTo, string cc, string bcc, MailPriority priority, string subject, MailFormat bodyFormat, Encoding bodyEncoding,
            string body, string attachment, string smtpServer, string smtpAuthentication, string smtpUsername, string smtpPassword)
        {
            string folder = HostSettings.GetHostSetting("SMTPPickupDirectory");
            if (folder.Length == 0) folder = Path.Combine(Globals.ApplicationMapPath, "App_Data/Mail");
            Directory.CreateDirectory(folder);
            MailMessage message = new MailMessage();
            message.From = new MailAddress(mailFrom);
            foreach (string to in mailTo.Split(new char[] { ';', ',' }, StringSplitOptions.RemoveEmptyEntries)) message.To.Add(to.Trim());
            if (!string.IsNullOrEmpty(cc)) message.CC.Add(cc);
            if (!string.IsNullOrEmpty(bcc)) message.Bcc.Add(bcc);
            message.Priority = (System.Net.Mail.MailPriority)Enum.Parse(typeof(System.Net.Mail.MailPriority), priority.ToString());
            message.Subject = subject;
            message.Body = body;
            message.BodyEncoding = bodyEncoding;
            message.IsBodyHtml = bodyFormat == MailFormat.Html;
            // Outside a hosted site (tests), System.Web's configuration fails on a made-up request,
            // which SmtpClient's settings would go through.
            System.Web.HttpContext context = System.Web.HttpContext.Current;
            System.Web.HttpContext.Current = null;
            SmtpClient client = new SmtpClient();
            System.Web.HttpContext.Current = context;
            client.DeliveryMethod = SmtpDeliveryMethod.SpecifiedPickupDirectory;
            client.PickupDirectoryLocation = folder;
            client.Send(message);
            return string.Empty;
        }
    }
}
