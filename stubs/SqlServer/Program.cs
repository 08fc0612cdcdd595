// Stand-in for Microsoft SQL Server (and the SQL Server Browser) used by every part of the suite.
// It speaks TDS on loopback, keeps each catalog as a SQLite file in a data folder and runs the
// T-SQL the suite sends by rewriting it for SQLite (Engine.cs). Not a T-SQL engine.
// Usage: SqlServer DATA_FOLDER [--port N] [--browser-port N] [schema.sql ...]
using System.Net;
using System.Net.Sockets;
using System.Text;

namespace SqlServerStandIn;

public static class Program
{
    public static string DataFolder = ".";

    public static int Main(string[] args)
    {
        int port = 1433, browserPort = 1434;
        var scripts = new List<string>();
        for (int i = 0; i < args.Length; i++)
        {
            if (args[i] == "--port") port = int.Parse(args[++i]);
            else if (args[i] == "--browser-port") browserPort = int.Parse(args[++i]);
            else if (i == 0) DataFolder = Path.GetFullPath(args[i]);
            else scripts.Add(args[i]);
        }
        Directory.CreateDirectory(DataFolder);
        foreach (var script in scripts)
        {
            var session = new Session("master");
            foreach (var err in session.RunScript(File.ReadAllText(script)))
                Console.Error.WriteLine($"{Path.GetFileName(script)}: {err}");
            session.Dispose();
        }
        var listener = new TcpListener(IPAddress.Loopback, port);
        listener.Start();
        StartBrowser(browserPort, port);
        Console.WriteLine($"SQL Server stand-in on 127.0.0.1:{port}, data in {DataFolder}");
        while (true)
        {
            var client = listener.AcceptTcpClient();
            new Thread(() => new TdsConnection(client).Run()) { IsBackground = true }.Start();
        }
    }

    // SQL Server Browser: answers every instance name with this server's TCP port.
    static void StartBrowser(int browserPort, int tcpPort)
    {
        UdpClient udp;
        try { udp = new UdpClient(new IPEndPoint(IPAddress.Loopback, browserPort)); }
        catch (SocketException e) { Console.Error.WriteLine($"browser port {browserPort}: {e.Message}"); return; }
        new Thread(() =>
        {
            while (true)
            {
                IPEndPoint from = null;
                var req = udp.Receive(ref from);
                if (req.Length < 1 || req[0] != 0x04 && req[0] != 0x03) continue;
                var name = req.Length > 1 ? Encoding.ASCII.GetString(req, 1, req.Length - 1).TrimEnd('\0') : "MSSQLSERVER";
                var body = Encoding.ASCII.GetBytes($"ServerName;{Environment.MachineName};InstanceName;{name.ToUpperInvariant()};IsClustered;No;Version;16.0.4096.0;tcp;{tcpPort};;");
                var reply = new byte[3 + body.Length];
                reply[0] = 0x05;
                BitConverter.GetBytes((ushort)body.Length).CopyTo(reply, 1);
                body.CopyTo(reply, 3);
                udp.Send(reply, reply.Length, from);
            }
        }) { IsBackground = true }.Start();
    }
}
