// Jobs 10-15 (Emailer) against the SMTP and DNS stand-ins that stubs/start-mail.sh starts inside test.sh's namespace.
using System;
using System.IO;
using System.Linq;
using System.Net;
using System.Threading;
using System.Threading.Tasks;
using System.Windows.Forms;
using Emailer;
using MimeKit;
using Xunit;

/// <summary>
/// Sends mail through the Emailer types and two sender classes to a local SMTP server on port 2525,
/// then reads the delivered .eml files back from one shared mailbox folder with MimeKit to check
/// recipients, headers and attachments. Each test writes its own attachment files under a per-test
/// folder and uses its own subject, because Entregado finds a mail by subject alone. Log collects
/// what the senders register, and the async test uses the slower subclass to hold up its first
/// mail. IsValidHost checks the validator against the local DNS records.
/// </summary>
public class EmailerTests
{
    /// <summary>
    /// Usuario is both the SMTP login and the From address that Entregado expects on every
    /// delivered mail.
    /// </summary>
    const string Buzon = "/tmp/erp-mail/mail", Usuario = "erp@erp.test", Clave = "clave";
    static readonly string[] CcL = { "cc1@erp.test", "cc2@erp.test" }, BccL = { "oc1@erp.test", "oc2@erp.test" };
    /// <summary>
    /// These are the comma-and-space joined forms that Entregado compares with the delivered
    /// headers.
    /// </summary>
    static readonly string Para = "ana@erp.test, beto@erp.test", Cc = string.Join(", ", CcL), Bcc = string.Join(", ", BccL);
    static readonly ConfiguracionCorreo Config = new ConfiguracionCorreo
    { host = "localhost", puerto = 2525, CredencialMail = Usuario, CredencialPassword = Clave, CorreoDeEnvio = Usuario };

    /// <summary>
    /// Register appends under a lock on the instance because the async senders may call it from
    /// other threads; tipo is not used.
    /// </summary>
    class Log : ILog { public string Texto = ""; public virtual void Register(string data, int tipo) { lock (this) Texto += data; } }
    /// <summary>
    /// Sleeps two seconds only when the first line ever registered is a mail's recipients line, so
    /// the first mail is slowed and later lines pass at once.
    /// </summary>
    class LogLento : Log { public override void Register(string data, int tipo) { base.Register(data, tipo); if (data == "Para = " + Para + "  \n" && Texto == data) Thread.Sleep(2000); } }

    static string[] Adjuntos(string prueba)
    {
        // CreateDirectory returns the folder if it already exists, so a rerun overwrites the same
        // two files.
        var dir = Directory.CreateDirectory("/tmp/erp-mail/" + prueba).FullName;
        // Each file holds its test and file name, e.g. "j10 factura.pdf".
        return new[] { "factura.pdf", "detalle.txt" }.Select(n => { var p = Path.Combine(dir, n); File.WriteAllText(p, prueba + " " + n); return p; }).ToArray();
    }

    /// <summary>
    /// The blank entry in CC checks that blank addresses are dropped: Entregado expects only the
    /// two real copies.
    /// </summary>
    static Correo Nuevo(string asunto, string[] adjuntos) => new Correo
    { Destinatario = Para, CC = new[] { "cc1@erp.test", " ", "cc2@erp.test" }, BCC = BccL, Asunto = asunto, Body = "<p>Hola</p>", Adjuntos = adjuntos };

    /// <summary>
    /// Polls up to 150 times at 100 ms, about 15 seconds, then returns the final check so a late
    /// arrival still counts.
    /// </summary>
    static bool Espera(Func<bool> listo) { for (int i = 0; i < 150 && !listo(); i++) Thread.Sleep(100); return listo(); }

    // The delivered mail with this subject, checked for From, To, Cc, envelope recipients (BCC), port 2525, TLS and the two attachments.
    static MimeMessage Entregado(string asunto, string para, string cc, string bcc, bool tls = true)
    {
        MimeMessage m = null;
        // m is assigned inside the lambda, so after Espera it holds the first loaded mail with
        // this subject.
        Assert.True(Espera(() => (m = Directory.GetFiles(Buzon, "*.eml").Select(f => MimeMessage.Load(f)).FirstOrDefault(x => x.Subject == asunto)) != null), asunto + " no llegó");
        Func<InternetAddressList, string> dirs = l => string.Join(", ", l.Mailboxes.Select(x => x.Address));
        Assert.Equal(Usuario, dirs(m.From));
        Assert.Equal(para, dirs(m.To));
        Assert.Equal(cc, dirs(m.Cc));
        // Blind copies must not appear as a header; they show only in X-Envelope-To, built here
        // from To, Cc and Bcc with empty parts skipped.
        Assert.Empty(m.Bcc);
        Assert.Equal(string.Join(", ", new[] { para, cc, bcc }.Where(d => d != "")), m.Headers["X-Envelope-To"]);
        // The server records the port and whether TLS was used; only the System.Net.Mail sender in
        // NetMailEmailSender passes tls false.
        Assert.Equal((tls ? "2525 yes" : "2525 no"), m.Headers["X-Port"] + " " + m.Headers["X-Tls"]);
        Assert.Contains("Hola", m.HtmlBody);
        Assert.Equal(new[] { "factura.pdf", "detalle.txt" }, m.Attachments.Select(a => ((MimePart)a).FileName));
        return m;
    }

    [Fact]
    public void EnviarConLog()
    {
        var adjuntos = Adjuntos("j10");
        var log = "";
        // With true the log string must get the recipients and send lines and the attachment files
        // must be gone afterwards.
        Nuevo("J10", adjuntos).Enviar(Config, ref log, true);
        Entregado("J10", Para, Cc, Bcc);
        Assert.Contains("Para = " + Para, log);
        Assert.Contains("--Con copia = " + Cc, log);
        Assert.Contains("--Correo Enviado", log);
        Assert.DoesNotContain("Error", log);
        Assert.False(adjuntos.Any(File.Exists));
    }

    [Fact]
    public void EnviarSinLog()
    {
        var adjuntos = Adjuntos("j11");
        Nuevo("J11", adjuntos).Enviar(Config, false);
        Entregado("J11", Para, Cc, Bcc);
        // Sending with false must leave the attachment files in place.
        Assert.True(adjuntos.All(File.Exists));
    }

    [Fact]
    public async Task EnviarAsync()
    {
        var log = new LogLento();
        var adjuntos = Adjuntos("j12");
        // Two mails queued back to back arrive once each. The sending task starts late, as on a busy machine:
        // it runs on the pair's concurrent scheduler, which waits for the pending exclusive task. A second
        // sending task would start while the slow log holds the first mail.
        var par = new ConcurrentExclusiveSchedulerPair(TaskScheduler.Default, 2);
        // Both EnviarAsync calls are made from the concurrent scheduler while the exclusive task
        // queued just before is pending.
        await Task.Factory.StartNew(() =>
        {
            Task.Factory.StartNew(() => { }, CancellationToken.None, TaskCreationOptions.None, par.ExclusiveScheduler);
            Nuevo("J12 acuse", adjuntos).EnviarAsync(Config, log, 10, true, true);
            Nuevo("J12", Adjuntos("j12b")).EnviarAsync(Config, log, 10, false);
        }, CancellationToken.None, TaskCreationOptions.None, par.ConcurrentScheduler);
        // Only the mail sent with the extra true argument carries a read-receipt header pointing
        // at the sender.
        Assert.Equal(Usuario, Entregado("J12 acuse", Para, Cc, Bcc).Headers["Disposition-Notification-To"]);
        Assert.Null(Entregado("J12", Para, Cc, Bcc).Headers["Disposition-Notification-To"]);
        // Waits for the first mail's attachments to be deleted, then gives a second for any
        // duplicate to arrive before counting.
        Assert.True(Espera(() => !adjuntos.Any(File.Exists)));
        Thread.Sleep(1000);
        Assert.Equal(new[] { 1, 1 }, new[] { "J12 acuse", "J12" }.Select(a => Directory.GetFiles(Buzon, "*.eml").Count(f => MimeMessage.Load(f).Subject == a)));
        // Splitting on the disconnect line gives three parts only when it occurs exactly twice,
        // once per mail.
        Assert.Equal(3, log.Texto.Split(new[] { "--Desconectado Correctamente" }, StringSplitOptions.None).Length);
        Assert.Contains("--Correo Enviado", log.Texto);
        Assert.DoesNotContain("Falle", log.Texto);
        // One mail after the other: the first is done before the second starts.
        Assert.True(log.Texto.IndexOf("--Desconectado Correctamente") < log.Texto.LastIndexOf("Para = "), log.Texto);
        // Mails queued from two threads at once go out once each.
        int hechos = 0;
        var juntos = new Barrier(2);
        // Each thread queues 30000 actions in rounds of 100 and meets the other at the barrier
        // before each round, so both enqueue at the same moments; 2 × 30000 gives the 60000
        // checked below.
        Action cola = () => { for (int i = 0; i < 30000; i++) { if (i % 100 == 0) juntos.SignalAndWait(); EmailManager.send_mail(() => Interlocked.Increment(ref hechos), false); } };
        Task.WaitAll(Task.Factory.StartNew(cola, TaskCreationOptions.LongRunning), Task.Factory.StartNew(cola, TaskCreationOptions.LongRunning));
        // A recipient the server refuses: the log tells the failure, not "--Correo Enviado"; its message box is closed.
        var rechazo = new Log();
        var correo = Nuevo("J12 rechazo", new string[0]);
        correo.Destinatario = "nadie@otro.test";
        // Runs on the UI idle loop and closes only error dialogs owned by this thread, so the
        // refused send can finish.
        EventHandler cerrar = (s, e) => Application.OpenForms.Cast<Form>().Where(f => !f.InvokeRequired && f.Text == "Error de envío de mensaje").ToList().ForEach(f => f.Close());
        Application.Idle += cerrar;
        await correo.EnviarAsync(Config, rechazo, 10, false);
        bool cerrado = false;  // the queue reaches this once the refused mail's message box is closed
        EmailManager.send_mail(() => cerrado = true, false);
        // The failure message shows the count and the log, so a stall can be traced.
        Assert.True(Espera(() => cerrado), hechos + rechazo.Texto);
        Application.Idle -= cerrar;
        // Every queued increment from both threads must have run exactly once.
        Assert.Equal(60000, hechos);
        Assert.Contains("Falle", rechazo.Texto);
        Assert.DoesNotContain("--Correo Enviado", rechazo.Texto);
    }

    [Fact]
    public async Task MailKitEmailSender()
    {
        // This sender takes a System.Net.Mail client and the From address, yet Entregado expects
        // its mail to arrive over TLS.
        var envio = new EmailerMailKit.EmailSender(new System.Net.Mail.SmtpClient("localhost", 2525) { Credentials = new NetworkCredential(Usuario, Clave) }, Usuario);
        envio.SendEmail("ana@erp.test", "J13 puerto", "<p>Hola</p>", Cc, Bcc, Adjuntos("j13"));
        Entregado("J13 puerto", "ana@erp.test", Cc, Bcc);
        var log = new Log();
        await envio.SendEmailAsync(Para, "J13", "<p>Hola</p>", CcL, BccL, Adjuntos("j13b"), log, 10);
        Assert.Null(Entregado("J13", Para, Cc, Bcc).Headers["Disposition-Notification-To"]);
        Assert.Contains("--Desconectado Correctamente", log.Texto);
    }

    [Fact]
    public void NetMailEmailSender()
    {
        var smtp = new System.Net.Mail.SmtpClient("localhost", 2525) { Credentials = new NetworkCredential(Usuario, Clave) };
        new Emailer.EmailSender(smtp, Usuario).SendEmail(Para, "J14 simple", "<p>Hola</p>", "cc1@erp.test", "oc1@erp.test", Adjuntos("j14"));
        // This sender's mails arrive without TLS.
        Entregado("J14 simple", Para, "cc1@erp.test", "oc1@erp.test", tls: false);
        // No copy or blind copy: null or blank addresses are left out.
        new Emailer.EmailSender(smtp, Usuario).SendEmail(Para, "J14 sin copia", "<p>Hola</p>", null, " ", Adjuntos("j14c"));
        // Null copy and blank blind copy give empty lists, so the envelope recipients are the To
        // list alone.
        Entregado("J14 sin copia", Para, "", "", tls: false);
        // With address arrays the blank entry is dropped, and this overload's mail is expected
        // over TLS.
        new Emailer.EmailSender(smtp, Usuario).SendEmail(Para, "J14 ssl", "<p>Hola</p>", new[] { "cc1@erp.test", " ", "cc2@erp.test" }, BccL, Adjuntos("j14b"));
        Entregado("J14 ssl", Para, Cc, Bcc);
    }

    [Fact]
    public void IsValidHost()
    {
        var validador = new ValidadorDeCorreo();
        var bien = validador.IsValidHost(new ValidadorDeCorreo.Request("ventas@erp.test"));
        Assert.True(bien.IsValid, bien.Message);
        Assert.Equal("Host correcto.", bien.Message);
        // The host has no DNS records, so the message names both the host and the full address.
        var mal = validador.IsValidHost(new ValidadorDeCorreo.Request("ventas@vacio.erp.test"));
        Assert.False(mal.IsValid);
        Assert.Equal("El host vacio.erp.test del correo ventas@vacio.erp.test no existe.", mal.Message);
        // A host whose server gives no records for ANY (py.erp.test has only MX).
        var py = validador.IsValidHost(new ValidadorDeCorreo.Request("ventas@py.erp.test"));
        // Still valid although an ANY query returns nothing, since the host's MX record is enough.
        Assert.True(py.IsValid, py.Message);
    }
}
