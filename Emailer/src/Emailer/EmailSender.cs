/*
 * Sends HTML email through the System.Net.Mail SmtpClient given to the constructor, which keeps
 * that client and the sender address for every call. Both overloads build one MailMessage, add
 * optional copy recipients and file attachments, send it synchronously and then dispose it.
 * Nothing is caught, so any exception from address parsing, file opening or the send reaches the
 * caller.
 */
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
            // SecurityProtocol is a process-wide static, so forcing TLS 1.2 here also applies to
            // every later connection made through ServicePointManager in the process.
            System.Net.ServicePointManager.SecurityProtocol = SecurityProtocolType.Tls12;
            MailMessage mailMessage = new MailMessage(this._emailFrom, emailTo, subject, message);

            mailMessage.IsBodyHtml = true;

            if (!string.IsNullOrWhiteSpace(cc))
            {
                mailMessage.CC.Add(new MailAddress(cc));
            }

            if (!string.IsNullOrWhiteSpace(bcc))
            {
                mailMessage.Bcc.Add(new MailAddress(bcc));
            }

            // attachment must not be null. Each entry is a file path that Attachment opens, and
            // the Dispose after the send closes those files.
            if (attachment.Length > 0)
            {
                foreach (var att in attachment)
                {
                    mailMessage.Attachments.Add(new Attachment(att));
                }
            }
            this._smtpClient.Send(mailMessage);
            mailMessage.Dispose();
        }

        public void SendEmail(string emailTo, string subject, string message, string[] cc, string[] bcc, string[] attachment)
        {
            MailMessage mailMessage = new MailMessage(this._emailFrom, emailTo, subject, message);
            mailMessage.IsBodyHtml = true;

            // Blank entries are skipped. Every other entry must be one well-formed address, or
            // MailAddress throws and nothing is sent.
            if (cc.Length > 0)
            {
                foreach (var item in cc)
                {
                    if (!string.IsNullOrWhiteSpace(item))
                    {
                        mailMessage.CC.Add(new MailAddress(item));
                    }
                }
            }

            if (bcc.Length > 0)
            {
                foreach (var item in bcc)
                {
                    if (!string.IsNullOrWhiteSpace(item))
                    {
                        mailMessage.Bcc.Add(new MailAddress(item));
                    }
                }
            }

            if (attachment.Length > 0)
            {
                foreach (var att in attachment)
                {
                    mailMessage.Attachments.Add(new Attachment(att));
                }
            }

            // Setting EnableSsl changes the shared client, so later calls through the first
            // overload also use SSL.
            _smtpClient.EnableSsl = true;
            System.Net.ServicePointManager.SecurityProtocol = SecurityProtocolType.Tls12;
            this._smtpClient.Send(mailMessage);
            mailMessage.Dispose();
        }
    }

}
