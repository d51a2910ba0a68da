// Stand-in for SQL Server, which no registry serves. A TDS endpoint on 127.0.0.1 that takes the
// library's T-SQL, parses it with Microsoft.SqlServer.TransactSql.ScriptDom and keeps and queries
// the data in SQLite through Microsoft.Data.Sqlite, one file per database name.
// Usage: dotnet SqlServer.dll <port> <data folder> <login> <password>
using System.Net;
using System.Net.Sockets;

namespace SqlServerStandIn;

public static class Program
{
    public static int Main(string[] args)
    {
        if (args.Length < 4)
        {
            Console.Error.WriteLine("usage: SqlServer <port> <data folder> <login> <password>");
            return 2;
        }
        var settings = new ServerSettings(int.Parse(args[0]), Path.GetFullPath(args[1]), args[2], args[3]);
        Directory.CreateDirectory(settings.DataFolder);
        var listener = new TcpListener(IPAddress.Loopback, settings.Port);
        listener.Start();
        Console.WriteLine($"listening on 127.0.0.1:{settings.Port}");
        // With STANDIN_PARENT_PID set, the server stops when that process is gone.
        if (int.TryParse(Environment.GetEnvironmentVariable("STANDIN_PARENT_PID"), out int parent) && parent > 0)
            new Thread(() =>
            {
                while (true)
                {
                    Thread.Sleep(1000);
                    try { if (System.Diagnostics.Process.GetProcessById(parent).HasExited) Environment.Exit(0); }
                    catch (ArgumentException) { Environment.Exit(0); }
                }
            }) { IsBackground = true }.Start();
        while (true)
        {
            var client = listener.AcceptTcpClient();
            client.NoDelay = true;
            var thread = new Thread(() => new TdsConnection(client, settings).Run()) { IsBackground = true };
            thread.Start();
        }
    }
}

public sealed record ServerSettings(int Port, string DataFolder, string Login, string Password);
