// Stand-in for Microsoft SQL Server, which no registry serves here: a small TDS 7.4 server that
// answers what System.Data.SqlClient sends (PRELOGIN, LOGIN7, SQL batches, RPC, transactions)
// and hands every statement to SQLite (Microsoft.Data.Sqlite). Each database is NAME.db in the
// data folder. Written from the public MS-TDS specification and from what the project's code sends.
using System.Net;
using System.Net.Sockets;
using System.Text;

namespace SqlServerStandIn;

public static class Program
{
    public static int Main(string[] args)
    {
        int port = 1433;
        string data = "data", user = "sa", password = "", instance = null;
        var inits = new List<string>();
        for (int i = 0; i + 1 < args.Length; i += 2)
        {
            switch (args[i])
            {
                case "--port": port = int.Parse(args[i + 1]); break;
                case "--data": data = args[i + 1]; break;
                case "--user": user = args[i + 1]; break;
                case "--password": password = args[i + 1]; break;
                case "--instance": instance = args[i + 1]; break;
                case "--init": inits.Add(args[i + 1]); break;
                default: Console.Error.WriteLine("unknown option " + args[i]); return 2;
            }
        }
        var server = new Server(Path.GetFullPath(data), user, password);
        foreach (var init in inits)
        {
            int eq = init.IndexOf('=');
            server.Init(init.Substring(0, eq), init.Substring(eq + 1));
        }
        var listener = new TcpListener(IPAddress.Loopback, port);
        listener.Start();
        port = ((IPEndPoint)listener.LocalEndpoint).Port;
        if (instance != null)
            new Thread(() => Browser(instance, port)) { IsBackground = true }.Start();
        Console.WriteLine("SQL Server stand-in listening on 127.0.0.1:" + port);
        while (true)
        {
            var client = listener.AcceptTcpClient();
            new Thread(() => new TdsConnection(server, client).Run()) { IsBackground = true }.Start();
        }
    }

    // SQL Server Browser: answers CLNT_UCAST_INST (0x04 + instance name) for our instance only.
    static void Browser(string instance, int port)
    {
        using var udp = new UdpClient(new IPEndPoint(IPAddress.Loopback, 1434));
        while (true)
        {
            IPEndPoint from = null;
            byte[] req = udp.Receive(ref from);
            if (req.Length < 2 || req[0] != 0x04) continue;
            string name = Encoding.ASCII.GetString(req, 1, req.Length - 1).TrimEnd('\0');
            if (!name.Equals(instance, StringComparison.OrdinalIgnoreCase)) continue;
            byte[] text = Encoding.ASCII.GetBytes("ServerName;" + Dns.GetHostName() + ";InstanceName;" + instance +
                ";IsClustered;No;Version;15.0.2000.5;tcp;" + port + ";;");
            var resp = new byte[3 + text.Length];
            resp[0] = 0x05;
            BitConverter.GetBytes((ushort)text.Length).CopyTo(resp, 1);
            text.CopyTo(resp, 3);
            udp.Send(resp, resp.Length, from);
        }
    }
}
