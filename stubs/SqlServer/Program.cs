// Stand-in for SQL Server, which cannot be had here: a small TDS server on 127.0.0.1 that runs
// the SQL it receives on SQLite (Microsoft.Data.Sqlite) and answers in TDS, so that
// System.Data.SqlClient talks to it unchanged. It covers what this program's callers send and
// no more. Any login is accepted.
//
// Usage: SqlServer [--port 1433] [--db sqlserver.db] [--init script.sql]
// The T-SQL script runs once, when the database file is new.
using System.Net;
using System.Net.Sockets;
using System.Text;
using System.Text.RegularExpressions;
using Microsoft.Data.Sqlite;

static class Program
{
    static int Main(string[] args)
    {
        int port = 1433;
        string db = "sqlserver.db", init = null;
        for (int i = 0; i + 1 < args.Length; i += 2)
        {
            switch (args[i])
            {
                case "--port": port = int.Parse(args[i + 1]); break;
                case "--db": db = args[i + 1]; break;
                case "--init": init = args[i + 1]; break;
                default: Console.Error.WriteLine("unknown setting " + args[i]); return 2;
            }
        }
        Encoding.RegisterProvider(CodePagesEncodingProvider.Instance);
        string connectionString = new SqliteConnectionStringBuilder { DataSource = Path.GetFullPath(db) }.ToString();
        if (!File.Exists(db) && init != null)
        {
            using var connection = new SqliteConnection(connectionString);
            connection.Open();
            // A line holding only GO ends a batch, as in T-SQL scripts.
            foreach (string batch in Regex.Split(File.ReadAllText(init), @"^\s*GO\s*$", RegexOptions.Multiline | RegexOptions.IgnoreCase))
            {
                if (batch.Trim().Length == 0) continue;
                using var command = connection.CreateCommand();
                command.CommandText = Session.Translate(batch, out _);
                command.ExecuteNonQuery();
            }
        }
        var listener = new TcpListener(IPAddress.Loopback, port);
        listener.Start();
        Console.WriteLine($"SQL Server stand-in listening on 127.0.0.1:{port}, database {Path.GetFullPath(db)}");
        while (true)
        {
            TcpClient client = listener.AcceptTcpClient();
            new Thread(() => new Session(client, connectionString).Run()) { IsBackground = true }.Start();
        }
    }
}
