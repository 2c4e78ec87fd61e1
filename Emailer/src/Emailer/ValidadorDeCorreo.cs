/*
 * Checks whether the domain of an e-mail address exists by asking DNS for its A, AAAA and MX
 * records. Request extracts the domain with MailAddress, and IsValidHost returns a Response
 * holding the verdict and a message in Spanish.
 */
using DnsClient;
using System.Linq;
using System.Net.Mail;

namespace Emailer
{

    public class ValidadorDeCorreo
    {
        public Response IsValidHost(Request correo)
        {
            try
            {
                var lookupOptions = new LookupClientOptions();
                lookupOptions.Timeout = System.TimeSpan.FromSeconds(5);

                var lookup = new LookupClient(lookupOptions);

                
                // Runs one query for each of the three types, each with a five-second timeout, and
                // merges all their answers into one list.
                var result = new[] { QueryType.A, QueryType.AAAA, QueryType.MX }.SelectMany(tipo => lookup.Query(correo.Host, tipo).Answers).ToList();

                // Answers can carry other record types, such as CNAME entries for an alias, so
                // only A, AAAA and MX records count toward validity.
                var records = result.Where(record => record.RecordType == DnsClient.Protocol.ResourceRecordType.A || record.RecordType == DnsClient.Protocol.ResourceRecordType.AAAA || record.RecordType == DnsClient.Protocol.ResourceRecordType.MX);
                var r = new Response();
                r.IsValid = records.Any();
                r.Email = correo.Email;
                r.Message = records.Any() ? "Host correcto." : "El host " + correo.Host + " del correo " + correo.Email + " no existe.";
                return r;
            }
            catch (DnsResponseException ex)
            {

                // Only DnsResponseException is turned into an invalid Response; any other
                // exception leaves this method.
                return new Response
                {
                    IsValid = false,
                    Email = correo.Email,
                    Message = "El host del correo " + correo.Email + "no es válido, favor verifique. Detalles:\n " + ex.ToString()
                };
            }

            
        }

     
        public class Response
        {
            public bool IsValid { get; set; }

            public string Email { get; set; }

            public string Message { get; set; }
        }

        public class Request
        {

            public Request(string email)
            {
                this.Email = email;
                this.Host = (new MailAddress(email)).Host;
            }

            public string Email { get; set; }

            public string Host { get; set; }
        }
    }
}
