// Stands in for the accounting program's Microsoft SQL Server, which 008 Utility's DataLayer (and 007
// through it) reaches with System.Data.SqlClient. It speaks enough TDS for that client (pre-login,
// SQL login, SQL batches, sp_executesql RPC calls) on 127.0.0.1 and runs every statement on
// an in-memory SQLite database built from schema/*.sql, after turning the T-SQL into SQLite's.
//
// Usage: SqlServer [port]   (or SQLSERVER_PORT; default 14330)
// The login it accepts: SQLSERVER_USER / SQLSERVER_PASSWORD (default sa / Program.1).
using System.Globalization;
using System.Net;
using System.Net.Sockets;

CultureInfo.DefaultThreadCurrentCulture = CultureInfo.InvariantCulture;
CultureInfo.CurrentCulture = CultureInfo.InvariantCulture;

int port = int.Parse(args.Length > 0 ? args[0] : Environment.GetEnvironmentVariable("SQLSERVER_PORT") ?? "14330");
string user = Environment.GetEnvironmentVariable("SQLSERVER_USER") ?? "sa";
string password = Environment.GetEnvironmentVariable("SQLSERVER_PASSWORD") ?? "Program.1";

var db = new Database(Path.Combine(AppContext.BaseDirectory, "schema"));
var listener = new TcpListener(IPAddress.Loopback, port);
listener.Start();
Console.WriteLine($"SQL Server stand-in on 127.0.0.1:{port}");
while (true)
{
    var client = listener.AcceptTcpClient();
    new Thread(() => new TdsSession(client, db, user, password).Run()) { IsBackground = true }.Start();
}
