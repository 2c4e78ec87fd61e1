/*
 * Builds MIME messages with MimeKit and delivers them with the MailKit SmtpClient, taking only
 * Host, Port and Credentials from the System.Net.Mail client given to the constructor. Every send
 * method follows the same order: parse sender and recipients, put the HTML body and attached files
 * into a BodyBuilder, turn it into the message body, then connect, authenticate, send and
 * disconnect. That last sequence runs inside a using block that disposes the connection. The
 * overloads differ in how they report progress: not at all, through a string passed by reference,
 * or through an ILog. The last async overload also catches its own failures and can request a read
 * receipt.
 */
using MailKit.Net.Smtp;
using MimeKit;
using System;
using System.Threading.Tasks;
using Emailer;

namespace EmailerMailKit
{
    public class EmailSender
    {
        /// <summary>
        /// Only used as a holder of Host, Port and Credentials. Its own Send is never called in
        /// this class, because the unqualified SmtpClient used below is the MailKit one.
        /// </summary>
        private System.Net.Mail.SmtpClient _smtpClient { get; set; }

        private string _emailFrom { get; set; }

        /// <summary>
        /// Neither argument is checked. A null client fails at the first Host access inside a send.
        /// </summary>
        public EmailSender(System.Net.Mail.SmtpClient smtpClient, string emailFrom)
        {
            this._smtpClient = smtpClient;

            this._emailFrom = emailFrom;
        }

        /// <summary>
        /// Este envio requiere usar la dll MimeKit y MailKit para poder mandar correos
        /// https://mimekit.net/docs/html/index.htm
        /// </summary>
        public void SendEmail(string emailTo, string subject, string message, string cc, string bcc, string[] attachment)
        {
            MimeMessage Mess = new MimeMessage();
            Mess.From.Add(new MailboxAddress("", this._emailFrom));
            // Added as one mailbox without parsing it as a list, whereas the other overloads pass
            // emailTo through InternetAddressList.Parse.
            Mess.To.Add(new MailboxAddress("", emailTo));
            Mess.Subject = subject;

            var builder = new BodyBuilder();
            builder.HtmlBody = message;
            #region CC

            // cc and bcc must not be null, since Trim runs before the check. A non-blank value may
            // hold several comma-separated addresses, which Parse splits; a malformed one throws
            // and stops the send.
            if (!cc.Trim().Equals(""))
            {
                var CCParsed = InternetAddressList.Parse(cc);

                foreach (var item in CCParsed)
                {
                    Mess.Cc.Add(item);
                }
            }
            #endregion

            #region BCC
            if (!bcc.Trim().Equals(""))
            {
                var BCCParsed = InternetAddressList.Parse(bcc);

                foreach (var item in BCCParsed)
                {
                    Mess.Bcc.Add(item);
                }
            }
            #endregion

            #region Attachments
            // Each entry is a file path. BodyBuilder reads the file and picks its content type
            // from the name, so a missing file throws here before any connection is opened.
            if (attachment.Length > 0)
            {
                foreach (var att in attachment)
                {
                    builder.Attachments.Add(att);
                }
            }

            #endregion

            // Produces the HTML part alone when no file was attached, or a multipart/mixed body
            // holding the HTML and the attachments otherwise.
            Mess.Body = builder.ToMessageBody();


            using (var client = new SmtpClient())
            {
                // Accepts the server certificate only when validation reported no policy errors.
                client.ServerCertificateValidationCallback = (s, c, h, e) => e == System.Net.Security.SslPolicyErrors.None;
                // Removing XOAUTH2 limits Authenticate to mechanisms that take the user name and
                // password given below.
                client.AuthenticationMechanisms.Remove("XOAUTH2");
                // MailKit timeouts are in milliseconds, so 10000 gives each network operation 10
                // seconds.
                client.Timeout = 10000;
                // Auto lets MailKit choose implicit TLS or STARTTLS from the port and what the
                // server offers.
                client.Connect(this._smtpClient.Host, this._smtpClient.Port, MailKit.Security.SecureSocketOptions.Auto);

                // Credentials must be set on the stored client. GetCredential is asked twice for
                // the same host and port, once for the user name and once for the password.
                client.Authenticate(_smtpClient.Credentials.GetCredential(_smtpClient.Host, _smtpClient.Port, null).UserName,
                    _smtpClient.Credentials.GetCredential(_smtpClient.Host, _smtpClient.Port, null).Password);

                client.Send(Mess);
                // Passing true sends QUIT so the server ends the session before the using block
                // disposes the client.
                client.Disconnect(true);
            }
        }

        /// <summary>
        /// Este envio requiere usar la dll MimeKit y MailKit para poder mandar correos
        /// https://mimekit.net/docs/html/index.htm
        /// </summary>
        public void SendEmail(string emailTo, string subject, string message, string[] cc, string[] bcc, string[] attachment, ref string log)
        {

            MimeMessage Mess = new MimeMessage();
            Mess.From.Add(new MailboxAddress("", this._emailFrom));
            // Unlike the single-string overload, emailTo may list several comma-separated
            // addresses. A malformed list throws here, before anything is appended to log.
            foreach (var item in InternetAddressList.Parse(emailTo))
            {
                Mess.To.Add(item);
            }
            // log is only appended to, so the caller's text keeps growing across calls that pass
            // the same variable.
            log += "Para = " + Mess.To.ToString(true) + "  \n"; ;
            Mess.Subject = subject;

            var builder = new BodyBuilder();
            builder.HtmlBody = message;
            #region CC  
            // Each array element may itself hold several addresses. A null element throws at Trim,
            // outside the try, while a malformed one is logged and skipped and the remaining
            // elements are still added.
            if (cc.Length > 0)
            {
                foreach (var correo in cc)
                {
                    if (!correo.Trim().Equals(""))
                    {
                        try
                        {
                            var CCParsed = InternetAddressList.Parse(correo);

                            foreach (var item in CCParsed)
                            {
                                Mess.Cc.Add(item);
                            }
                            // The whole Cc list is written after each element, so two elements A
                            // and B log A first, then A and B together.
                            log += "--Con copia = " + Mess.Cc.ToString(true) + "  \n"; ;
                        }
                        catch (Exception ex)
                        {
                            log += "--Error al agregar con copia= " + cc + ex + "  \n"; ;
                        }
                    }
                }

            }
            #endregion

            #region BCC
            // Same rules as for CC, but successful additions are not logged.
            if (bcc.Length > 0)
            {
                foreach (var correo in bcc)
                {
                    if (!correo.Trim().Equals(""))
                    {
                        try
                        {
                            var bccParsed = InternetAddressList.Parse(correo);

                            foreach (var item in bccParsed)
                            {
                                Mess.Bcc.Add(item);
                            }
                        }
                        catch (Exception ex)
                        {
                            log += "--Error al agregar bcc= " + cc + ex + "  \n"; ;
                        }
                    }
                }
            }
            #endregion

            #region Attachments        
            if (attachment.Length > 0)
            {
                // The try encloses the whole loop, so the first file that cannot be added ends the
                // loop. Earlier files stay attached, later ones are dropped, and the message is
                // still sent.
                try
                {
                    foreach (var att in attachment)
                    {
                        builder.Attachments.Add(att);
                    }
                }
                catch (Exception ex)
                {
                    log += "--Error al agregar bcc= " + cc + ex + "  \n"; ;
                }
            }

            #endregion

            // Called after all attachments are added; files added to builder afterwards would not
            // appear in the message.
            Mess.Body = builder.ToMessageBody();


            using (var client = new SmtpClient())
            {
                client.ServerCertificateValidationCallback = (s, c, h, e) => e == System.Net.Security.SslPolicyErrors.None;
                client.AuthenticationMechanisms.Remove("XOAUTH2");
                // 50000 milliseconds, that is 50 seconds per network operation.
                client.Timeout = 50000;
                log += "--Se procederá a conectar con el host" + this._smtpClient.Host + "  \n";
                // Connect, authenticate and send are not caught. Their exceptions reach the
                // caller, and because log is passed by reference, the caller's variable already
                // holds every step completed so far.
                client.Connect(this._smtpClient.Host, this._smtpClient.Port, MailKit.Security.SecureSocketOptions.Auto);
                log += "--Host Conectado\n";

                log += "--Se procederá a la autenticación puerto + " + this._smtpClient.Port.ToString() + " \n";
                client.Authenticate(_smtpClient.Credentials.GetCredential(_smtpClient.Host, _smtpClient.Port, null).UserName,
                    _smtpClient.Credentials.GetCredential(_smtpClient.Host, _smtpClient.Port, null).Password);
                log += "--Autenticado Correctamente\n";
                log += "--Se procederá a enviar el correo\n";

                client.Send(Mess);
                log += "--Correo Enviado \n";
                log += "--Se procederá a desconectar del servidor \n";
                client.Disconnect(true);
                log += "--Desconectado Correctamente \n";
            }
        }

        /// <summary>
        /// Este envio requiere usar la dll MimeKit y MailKit para poder mandar correos
        /// https://mimekit.net/docs/html/index.htm
        /// </summary>
        public async Task SendEmailAsync(string emailTo, string subject, string message, string[] cc, string[] bcc, string[] attachment, ILog log, int timeout)
        {

            // Same steps as the ref-log overload but asynchronous, with entries going to
            // log.Register. The second argument is 2 for every caught failure, 1 only after the
            // message is sent, and 0 for other steps.
            MimeMessage messageToSend = new MimeMessage();
            messageToSend.From.Add(new MailboxAddress("", this._emailFrom));
            foreach (var mails in InternetAddressList.Parse(emailTo))
            {
                messageToSend.To.Add(mails);
            }
            log.Register("Para = " + messageToSend.To.ToString(true) + "  \n", 0);
            messageToSend.Subject = subject;

            var builder = new BodyBuilder();
            builder.HtmlBody = message;

            #region CC  
            // CC entries follow the same rules as in the ref-log overload: blank ones are skipped,
            // a null one throws, and a malformed one is registered and skipped.
            if (cc.Length > 0)
            {
                foreach (var dir in cc)
                {
                    if (!dir.Trim().Equals(""))
                    {
                        try
                        {
                            foreach (var mails in InternetAddressList.Parse(dir))
                            {
                                messageToSend.Cc.Add(mails);
                            }
                            log.Register("--Con copia = " + messageToSend.Cc.ToString(true) + "  \n", 0);
                        }
                        catch (Exception ex)
                        {
                            log.Register("--Error al agregar con copia= " + cc + ex + "  \n", 2);
                        }
                    }
                }

            }
            #endregion

            #region BCC
            if (bcc.Length > 0)
            {
                foreach (var dir in bcc)
                {
                    if (!dir.Trim().Equals(""))
                    {
                        try
                        {
                            var bccParsed = InternetAddressList.Parse(dir);

                            foreach (var item in bccParsed)
                            {
                                messageToSend.Bcc.Add(item);
                            }
                        }
                        catch (Exception ex)
                        {
                            log.Register("--Error al agregar bcc= " + cc + ex + "  \n", 2);
                        }
                    }
                }
            }
            #endregion



            #region Attachments      
            if (attachment.Length > 0)
            {
                try
                {
                    foreach (var att in attachment)
                    {
                        builder.Attachments.Add(att);
                    }
                }
                catch (Exception ex)
                {
                    log.Register("--Error al agregar atachment= " + cc + ex + "  \n", 2);
                }
            }

            #endregion

            messageToSend.Body = builder.ToMessageBody();


            using (var client = new SmtpClient())
            {
                client.ServerCertificateValidationCallback = (s, c, h, e) => e == System.Net.Security.SslPolicyErrors.None;
                client.AuthenticationMechanisms.Remove("XOAUTH2");
                // timeout is in seconds and is converted to MailKit's milliseconds, so 30 becomes
                // 30000.
                client.Timeout = timeout * 1000;
                log.Register("--Se procederá a conectar con el host  \n", 0);
                // Failures in connect, authenticate, send or disconnect are not caught here and
                // fault the returned task.
                await client.ConnectAsync(this._smtpClient.Host, this._smtpClient.Port, MailKit.Security.SecureSocketOptions.Auto);
                log.Register("--Host Conectado\n", 0);

                log.Register("--Se procederá a la autenticación\n", 0);
                await client.AuthenticateAsync(_smtpClient.Credentials.GetCredential(_smtpClient.Host, _smtpClient.Port, null).UserName,
                    _smtpClient.Credentials.GetCredential(_smtpClient.Host, _smtpClient.Port, null).Password);
                log.Register("--Autenticado Correctamente\n", 0);
                log.Register("--Se procederá a enviar el correo\n", 0);

                await client.SendAsync(messageToSend);

                log.Register("--Correo Enviado \n", 1);
                log.Register("--Se procederá a desconectar del servidor \n", 0);
                await client.DisconnectAsync(true);

                log.Register("--Desconectado Correctamente \n", 0);

            }


        }

        /// <summary>
        /// Este envio requiere usar la dll MimeKit y MailKit para poder mandar correos
        /// https://mimekit.net/docs/html/index.htm
        /// </summary>
        public async Task SendEmailAsync(string emailTo, string subject, string message, string[] cc, string[] bcc, string[] attachment, ILog log, int timeout, bool requestReadReceipt, string NotificarRecepcionA = "")
        {
            // The outer try turns every failure, from address parsing to connection errors, into
            // an entry registered with 2. The task therefore completes normally, and the caller
            // learns of a failure only through log.
            try
            {
                MimeMessage messageToSend = new MimeMessage();
                messageToSend.From.Add(new MailboxAddress("", this._emailFrom));
                foreach (var mails in InternetAddressList.Parse(emailTo))
                {
                    messageToSend.To.Add(mails);
                }
                log.Register("Para = " + messageToSend.To.ToString(true) + "  \n", 0);
                messageToSend.Subject = subject;

                var builder = new BodyBuilder();
                builder.HtmlBody = message;

                #region CC  
                if (cc.Length > 0)
                {
                    foreach (var dir in cc)
                    {
                        if (!dir.Trim().Equals(""))
                        {
                            try
                            {
                                foreach (var mails in InternetAddressList.Parse(dir))
                                {
                                    messageToSend.Cc.Add(mails);
                                }
                                log.Register("--Con copia = " + messageToSend.Cc.ToString(true) + "  \n", 0);
                            }
                            catch (Exception ex)
                            {
                                log.Register("--Error al agregar con copia= " + cc + ex + "  \n", 2);
                            }
                        }
                    }

                }
                #endregion

                #region BCC
                if (bcc.Length > 0)
                {
                    foreach (var dir in bcc)
                    {
                        if (!dir.Trim().Equals(""))
                        {
                            try
                            {
                                var bccParsed = InternetAddressList.Parse(dir);

                                foreach (var item in bccParsed)
                                {
                                    messageToSend.Bcc.Add(item);
                                }
                            }
                            catch (Exception ex)
                            {
                                log.Register("--Error al agregar bcc= " + cc + ex + "  \n", 2);
                            }
                        }
                    }
                }
                #endregion



                #region Attachments      
                if (attachment.Length > 0)
                {
                    try
                    {
                        foreach (var att in attachment)
                        {
                            builder.Attachments.Add(att);
                        }
                    }
                    catch (Exception ex)
                    {
                        log.Register("--Error al agregar atachment= " + cc + ex + "  \n", 2);
                    }
                }

                #endregion


                #region ReadReceipt
                // Disposition-Notification-To asks the recipient's client for a read receipt. With
                // no address given, the receipt goes back to the sender; a null
                // NotificarRecepcionA throws at Equals and ends in the outer catch.
                if (requestReadReceipt)
                {
                    if (NotificarRecepcionA.Equals(""))
                    {
                        NotificarRecepcionA = _emailFrom;
                    }
                    messageToSend.Headers.Add("Disposition-Notification-To", NotificarRecepcionA);

                }
                #endregion

                messageToSend.Body = builder.ToMessageBody();


                using (var client = new SmtpClient())
                {
                    client.ServerCertificateValidationCallback = (s, c, h, e) => e == System.Net.Security.SslPolicyErrors.None;
                    client.AuthenticationMechanisms.Remove("XOAUTH2");
                    client.Timeout = timeout * 1000;
                    log.Register("--Se procederá a conectar con el host  \n", 0);
                    await client.ConnectAsync(this._smtpClient.Host, this._smtpClient.Port, MailKit.Security.SecureSocketOptions.Auto);
                    log.Register("--Host Conectado\n", 0);

                    log.Register("--Se procederá a la autenticación\n", 0);
                    await client.AuthenticateAsync(_smtpClient.Credentials.GetCredential(_smtpClient.Host, _smtpClient.Port, null).UserName, _smtpClient.Credentials.GetCredential(_smtpClient.Host, _smtpClient.Port, null).Password);
                    log.Register("--Autenticado Correctamente\n", 0);
                    log.Register("--Se procederá a enviar el correo\n", 0);

                    // Only SmtpCommandException, a rejection reported by the server, is handled
                    // here. It is registered, a modal WinForms warning blocks until dismissed, and
                    // the method returns without Disconnect, leaving the using block to dispose
                    // the client. Other exceptions from SendAsync reach the outer catch.
                    try
                    {
                        await client.SendAsync(messageToSend);
                    }
                    catch (MailKit.Net.Smtp.SmtpCommandException ex)
                    {
                        log.Register("--Falle acá, motivos de fallo de envio, " + ex.ToString(), 2);
                        System.Windows.Forms.MessageBox.Show("Ha ocurrido un inconveniente en el proceso de envío de correo. Detalles \n" + ex.Message, "Error de envío de mensaje", System.Windows.Forms.MessageBoxButtons.OK, System.Windows.Forms.MessageBoxIcon.Warning);
                        return;
                    }


                    // Reached only after a successful send, since the failure branch above returns
                    // first.
                    log.Register("--Correo Enviado \n", 1);
                    log.Register("--Se procederá a desconectar del servidor \n", 0);
                    await client.DisconnectAsync(true);

                    log.Register("--Desconectado Correctamente \n", 0);

                }
            }
            catch (Exception ex)
            {
                // Also receives failures from outside the send, such as a malformed emailTo before
                // connecting or null Credentials during authentication.
                log.Register("--Falle acá, motivos de fallo de envio, " + ex.ToString(), 2);
            }

        }
    }
}
