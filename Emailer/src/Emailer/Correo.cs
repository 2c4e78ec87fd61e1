/*
 * Holds one message's recipient, subject, body, copies and attachment paths, and sends it through
 * an SMTP client built from a ConfiguracionCorreo. Each method creates a NetworkCredential and a
 * System.Net.Mail SmtpClient from the configuration's login, host and port, then hands them with
 * the sender address to EmailSender. The Enviar overloads send on the calling thread, while the
 * EnviarAsync overloads wrap the send in an Action and queue it on EmailManager. All four can
 * delete the attachment files after sending, and all do nothing when the configuration is null.
 */
using EmailerMailKit;
using System;
using System.IO;
using System.Net.Mail;
using System.Threading.Tasks;

namespace Emailer
{  
    public class Correo
    {
        public string Destinatario { get; set; }
        public string[] CC { get; set; }
        public string Asunto { get; set; }
        public string Body { get; set; }
        public string[] BCC { get; set; }
        public string[] Adjuntos { get; set; }

        /// <summary>
        /// Sends on the caller's thread and passes log by reference to SendEmail, so the caller
        /// sees whatever it appends. When eliminarAdjuntos is true, Adjuntos must not be null,
        /// because the loop enumerates it. Each file that cannot be deleted adds one line to log,
        /// and the loop goes on to the next path.
        /// </summary>
        public void Enviar(ConfiguracionCorreo _configuracionCorreo, ref string log,bool eliminarAdjuntos)
        {
            if (_configuracionCorreo != null)
            {
                System.Net.NetworkCredential _networkCredential = new System.Net.NetworkCredential(_configuracionCorreo.CredencialMail, _configuracionCorreo.CredencialPassword);

                SmtpClient _smtpClient = new SmtpClient(_configuracionCorreo.host, _configuracionCorreo.puerto)
                {
                    Credentials = _networkCredential
                };

                EmailerMailKit.EmailSender email = new EmailerMailKit.EmailSender(_smtpClient, _configuracionCorreo.CorreoDeEnvio);
                email.SendEmail(Destinatario, Asunto, Body, CC, BCC, Adjuntos, ref log);
                // Deletion is reached only after SendEmail returns; if SendEmail throws, the files
                // stay on disk and the exception goes to the caller.
                if (eliminarAdjuntos)
                {
                    foreach (var item in Adjuntos)
                    {
                        try
                        {
                            File.Delete(item);
                        }
                        catch (Exception)
                        {

                            log += "No se pude eliminar el archivo adjunto \n";
                        }
                    }
                }
            }
        }

        /// <summary>
        /// Works like the overload above, but its log is a local string that is thrown away, and
        /// failed deletions are ignored without any record.
        /// </summary>
        public void Enviar(ConfiguracionCorreo _configuracionCorreo, bool eliminarAdjuntos)
        {
            if (_configuracionCorreo != null)
            {
                System.Net.NetworkCredential _networkCredential = new System.Net.NetworkCredential(_configuracionCorreo.CredencialMail, _configuracionCorreo.CredencialPassword);
            

                    SmtpClient _smtpClient = new SmtpClient(_configuracionCorreo.host, _configuracionCorreo.puerto)
                    {
                        Credentials = _networkCredential
                    };

                EmailerMailKit.EmailSender email = new EmailerMailKit.EmailSender(_smtpClient, _configuracionCorreo.CorreoDeEnvio);
                string log = "";
                email.SendEmail(Destinatario, Asunto, Body, CC, BCC, Adjuntos, ref log);
                if (eliminarAdjuntos)
                {
                    foreach (var item in Adjuntos)
                    {
                        try
                        {
                            File.Delete(item);
                        }
                        catch (Exception)
                        {
                        }
                    }
                }
            }
        }

        /// <summary>
        /// The method contains no await: it only builds the send and queues it, so the returned
        /// task completes before the mail goes out. acuse_de_recibo is passed on to SendEmailAsync.
        /// </summary>
        public async Task EnviarAsync(ConfiguracionCorreo _configuracionCorreo, ILog log, int timeout,bool eliminarAdjuntos, bool acuse_de_recibo)
        {
            if (_configuracionCorreo != null)
            {           

                System.Net.NetworkCredential _networkCredential = new System.Net.NetworkCredential(_configuracionCorreo.CredencialMail, _configuracionCorreo.CredencialPassword);

                SmtpClient _smtpClient = new SmtpClient(_configuracionCorreo.host, _configuracionCorreo.puerto)
                {
                    Credentials = _networkCredential
                };

                EmailerMailKit.EmailSender email = new EmailerMailKit.EmailSender(_smtpClient, _configuracionCorreo.CorreoDeEnvio);
                // The lambda captures this, so the recipient, copies, subject, body and
                // attachments are read when the queue runs it, not when EnviarAsync is called;
                // changing them afterwards changes the queued mail. Wait blocks the worker until
                // the send ends, and if the send throws, the attachments are not deleted.
                Action _action = new Action(() => {
                    email.SendEmailAsync(Destinatario, Asunto, Body, CC, BCC, Adjuntos, log,timeout,acuse_de_recibo).Wait();
                    if (eliminarAdjuntos)
                    {
                        foreach (var item in Adjuntos)
                        {
                            try
                            {
                                File.Delete(item);
                            }
                            catch (Exception)
                            {

                            }
                        }
                    }
                });

                // The action joins EmailManager's queue and runs after every action queued before
                // it, one at a time.
                Emailer.EmailManager.send_mail(_action, false);

           
            }
        }

        /// <summary>
        /// Same as the overload above, with acuse_de_recibo fixed to false.
        /// </summary>
        public async Task EnviarAsync(ConfiguracionCorreo _configuracionCorreo, ILog log, int timeout, bool eliminarAdjuntos)
        {
            if (_configuracionCorreo != null)
            {

                System.Net.NetworkCredential _networkCredential = new System.Net.NetworkCredential(_configuracionCorreo.CredencialMail, _configuracionCorreo.CredencialPassword);

                SmtpClient _smtpClient = new SmtpClient(_configuracionCorreo.host, _configuracionCorreo.puerto)
                {
                    Credentials = _networkCredential
                };

                EmailerMailKit.EmailSender email = new EmailerMailKit.EmailSender(_smtpClient, _configuracionCorreo.CorreoDeEnvio);
                Action _action = new Action(() => {
                    email.SendEmailAsync(Destinatario, Asunto, Body, CC, BCC, Adjuntos, log, timeout, false).Wait();
                    if (eliminarAdjuntos)
                    {
                        foreach (var item in Adjuntos)
                        {
                            try
                            {
                                File.Delete(item);
                            }
                            catch (Exception)
                            {

                            }
                        }
                    }
                });

                Emailer.EmailManager.send_mail(_action, false);


            }
        }
    }
}
