// SMTP stand-in (not a real mail server) for Emailer's tests, on the SmtpServer package: listens on
// 127.0.0.1 at the given ports, offers STARTTLS with the given certificate, takes mail only after AUTH
// with the given user and password, refuses recipients outside erp.test (550, as a server that relays
// for no other domain), and writes each message as an .eml file into the folder, headed by
// X-Envelope-To (the RCPT TO addresses, so BCC shows), X-Port (the port it came in on) and X-Tls
// (whether the session was encrypted).
// Usage: Smtp <folder> <user> <password> <cert.pem> <key.pem> <port>...
using System.Buffers;
using System.Net;
using System.Security.Authentication;
using System.Security.Cryptography.X509Certificates;
using System.Text;
using SmtpServer;
using SmtpServer.Authentication;
using SmtpServer.ComponentModel;
using SmtpServer.Mail;
using SmtpServer.Protocol;
using SmtpServer.Storage;

var cert = X509Certificate2.CreateFromPemFile(args[3], args[4]);
var options = new SmtpServerOptionsBuilder().ServerName("localhost");
foreach (var port in args.Skip(5))
    options.Endpoint(e => e.Endpoint(new IPEndPoint(IPAddress.Loopback, int.Parse(port))).Certificate(cert)
        .AuthenticationRequired(true).AllowUnsecureAuthentication(true)
        // Mono's System.Net.Mail asks for TLS 1.0 only on STARTTLS.
#pragma warning disable SYSLIB0039
        .SupportedSslProtocols(SslProtocols.Tls | SslProtocols.Tls11 | SslProtocols.Tls12 | SslProtocols.Tls13));
#pragma warning restore SYSLIB0039
var services = new ServiceProvider();
services.Add(new DelegatingUserAuthenticator((user, password) => user == args[1] && password == args[2]));
services.Add(new DelegatingMailboxFilter((c, from) => true, (c, to, from) => to.Host == "erp.test"));
services.Add(new EmlStore(args[0]));
await new SmtpServer.SmtpServer(options.Build(), services).StartAsync(CancellationToken.None);

class EmlStore(string folder) : MessageStore
{
    public override async Task<SmtpResponse> SaveAsync(ISessionContext context, IMessageTransaction transaction,
        ReadOnlySequence<byte> buffer, CancellationToken cancellationToken)
    {
        var path = Path.Combine(folder, DateTime.Now.ToString("HHmmss.fff-") + Guid.NewGuid().ToString("N")[..8]);
        using (var file = File.Create(path + ".tmp"))
        {
            file.Write(Encoding.UTF8.GetBytes("X-Envelope-To: " + string.Join(", ", transaction.To.Select(m => m.AsAddress()))
                + "\r\nX-Port: " + context.EndpointDefinition.Endpoint.Port + "\r\nX-Tls: " + (context.Pipe.IsSecure ? "yes" : "no") + "\r\n"));
            foreach (var segment in buffer)
                await file.WriteAsync(segment, cancellationToken);
        }
        File.Move(path + ".tmp", path + ".eml");
        return SmtpResponse.Ok;
    }
}
