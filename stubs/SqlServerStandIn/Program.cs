// Stand-in for Microsoft SQL Server, for this project's runs and tests only: it speaks as much
// TDS 7.4 over TCP as Mono's SqlClient needs and hands the SQL on to SQLite, one file per
// database. It is not SQL Server and answers only what the project's programs send.
//
// Start: dotnet SqlServerStandIn.dll --port N --data FOLDER --login NAME --password PASSWORD
//        --schema SCRIPT.sql [--version 9.0]
using System.Net;
using System.Net.Sockets;

namespace SqlServerStandIn;

public static class Program
{
    public const string StandInVersion = "1.0";

    public static int Main(string[] args)
    {
        var options = new Dictionary<string, string>(StringComparer.OrdinalIgnoreCase) { ["version"] = "9.0" };
        for (int i = 0; i + 1 < args.Length; i += 2)
            options[args[i].TrimStart('-')] = args[i + 1];
        foreach (string required in new[] { "port", "data", "login", "password", "schema" })
            if (!options.ContainsKey(required))
            {
                Console.Error.WriteLine("usage: SqlServerStandIn --port N --data FOLDER --login NAME --password PASSWORD --schema SCRIPT.sql [--version 9.0]");
                return 2;
            }

        var server = new Server(options["data"], File.ReadAllText(options["schema"]), options["version"]);
        server.SetLogin(options["login"], options["password"]);

        var listener = new TcpListener(IPAddress.Loopback, int.Parse(options["port"]));
        listener.Start();
        Console.WriteLine($"SQL Server stand-in {StandInVersion} listening on 127.0.0.1:{options["port"]}");
        int spid = 50;
        while (true)
        {
            TcpClient client = listener.AcceptTcpClient();
            var session = new TdsSession(client, server, (ushort)Interlocked.Increment(ref spid));
            new Thread(session.Run) { IsBackground = true }.Start();
        }
    }
}
