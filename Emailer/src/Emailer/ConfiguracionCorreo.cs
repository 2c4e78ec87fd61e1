/*
 * Holds the SMTP host, port, login and sender address that Correo reads for every send, plus CC
 * and BCC strings.
 */
namespace Emailer
{
    public class ConfiguracionCorreo
    {
        public int puerto { get; set; }
        public string host { get; set; }
        public string CredencialMail { get; set; }
        public string CredencialPassword { get; set; }
        public string CorreoDeEnvio { get; set; }
        public string CC { get; set; }
        public string BCC { get; set; }
    }
}
