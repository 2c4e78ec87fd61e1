// SQL Server stand-in (not SQL Server): listens on 127.0.0.1, speaks TDS (TdsConnection.cs) to SqlClient
// and hands the SQL to a Session (Session.cs) that does the work in PostgreSQL.
// Usage: dotnet SqlServer.dll --port 14330 --pg "Host=/tmp/pg;Port=5432;Username=postgres;Database=erp"
// Each client connection holds one PostgreSQL connection: PostgreSQL's max_connections must allow that.
using System.Net;
using System.Net.Sockets;
using Npgsql;
using SqlServerStandIn;

int port = 1433; string pg = null;
for (int i = 0; i + 1 < args.Length; i += 2)
    if (args[i] == "--port") port = int.Parse(args[i + 1]); else if (args[i] == "--pg") pg = args[i + 1];
if (pg == null) { Console.Error.WriteLine("usage: SqlServer --port N --pg \"<npgsql connection string>\""); return 2; }
var csb = new NpgsqlConnectionStringBuilder(pg);
if (!pg.Contains("Pool Size", StringComparison.OrdinalIgnoreCase)) csb.MaxPoolSize = 1000;
var listener = new TcpListener(IPAddress.Loopback, port);
listener.Start(512);
Console.WriteLine("SQL Server stand-in listening on 127.0.0.1:" + port);
for (int spid = 51; ; spid = spid % 30000 + 1)
{
    var client = listener.AcceptTcpClient();
    client.NoDelay = true;
    var conn = new TdsConnection(client, csb.ConnectionString, spid);
    new Thread(conn.Run) { IsBackground = true }.Start();
}
