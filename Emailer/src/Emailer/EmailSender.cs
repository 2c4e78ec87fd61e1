using MimeKit;

using System.Net.Mail;
using System.Net;

namespace Emailer
{
    public class EmailSender
    {
        private System.Net.Mail.SmtpClient _smtpClient { get; set; }

        private string _emailFrom { get; set; }

        public EmailSender(System.Net.Mail.SmtpClient smtpClient, string emailFrom)
        {
            this._smtpClient = smtpClient;

            this._emailFrom = emailFrom;
        }

        public void SendEmail(string emailTo, string subject, string message, string cc, string bcc, string[] attachment)
        {
            System.Net.ServicePointManager.SecurityProtocol = SecurityProtocolType.Tls12;
            MailMessage message1 = new MailMessage(this._emailFrom, emailTo, subject, message);

            message1.IsBodyHtml = true;

            if (!string.IsNullOrWhiteSpace(cc))
            {
                message1.CC.Add(new MailAddress(cc));
            }

            if (!string.IsNullOrWhiteSpace(bcc))
            {
                message1.Bcc.Add(new MailAddress(bcc));
            }

            if (attachment.Length > 0)
            {
                foreach (var att in attachment)
                {
                    message1.Attachments.Add(new Attachment(att));
                }
            }
            this._smtpClient.Send(message1);
            message1.Dispose();
        }

        public void SendEmail(string emailTo, string subject, string message, string[] cc, string[] bcc, string[] attachment)
        {
            MailMessage message1 = new MailMessage(this._emailFrom, emailTo, subject, message);
            message1.IsBodyHtml = true;

            if (cc.Length > 0)
            {
                foreach (var item in cc)
                {
                    if (!string.IsNullOrWhiteSpace(item))
                    {
                        message1.CC.Add(new MailAddress(item));
                    }
                }
            }

            if (bcc.Length > 0)
            {
                foreach (var item in bcc)
                {
                    if (!string.IsNullOrWhiteSpace(item))
                    {
                        message1.Bcc.Add(new MailAddress(item));
                    }
                }
            }

            if (attachment.Length > 0)
            {
                foreach (var att in attachment)
                {
                    message1.Attachments.Add(new Attachment(att));
                }
            }

            _smtpClient.EnableSsl = true;
            System.Net.ServicePointManager.SecurityProtocol = SecurityProtocolType.Tls12;
            this._smtpClient.Send(message1);
            message1.Dispose();
        }
    }

}
