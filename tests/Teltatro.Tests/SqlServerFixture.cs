/*
 * Runs a Python script on a free loopback port as the SQL Server endpoint for tests in the
 * "SqlServer" collection, with a fresh temp directory and database file. The constructor launches
 * the script, waits until it accepts TCP connections, and then points Constants.GStr_DataSource
 * and Constants.G_DBPool at it. Dispose kills the process and deletes the directory.
 */
using System;
using System.Data.SqlClient;
using System.Diagnostics;
using System.IO;
using System.Linq;
using System.Net;
using System.Net.Sockets;
using System.Threading;
using Teltatro.Pool.DBPool;
using Xunit;

namespace Teltatro.Tests
{
    /// <summary>
    /// Starts the SQL Server stand-in (stubs/sqlserver) on a free port with a fresh database and
    /// points Constants at it.
    /// </summary>
    public sealed class SqlServerFixture : IDisposable
    {
        readonly Process _server;
        readonly string _dir = Path.Combine(Path.GetTempPath(), "teltatro-" + Guid.NewGuid().ToString("N"));
        public string DataSource { get; }

        public SqlServerFixture()
        {
            var root = AppDomain.CurrentDomain.BaseDirectory;
            // Walks up from the test output folder to the folder holding Teltatro.sln, which
            // becomes the script's working directory.
            while (!File.Exists(Path.Combine(root, "Teltatro.sln")))
                root = Path.GetDirectoryName(root);
            Directory.CreateDirectory(_dir);
            int port = FreePort();
            _server = Process.Start(new ProcessStartInfo("python3", $"stubs/sqlserver/sqlserver.py {port} \"{Path.Combine(_dir, "teltatro.db")}\"")
            { WorkingDirectory = root, UseShellExecute = false });
            // Retries the TCP connect every 200 ms; the filter stops catching after 100 failures
            // (about 20 seconds) or once the process exits, so the constructor then throws.
            for (int i = 0; ; i++)
            {
                try { using (new TcpClient("127.0.0.1", port)) break; }
                catch (SocketException) when (i < 100 && !_server.HasExited) { Thread.Sleep(200); }
            }
            DataSource = Constants.GStr_DataSource = $"127.0.0.1,{port}";
            Constants.G_DBPool = new DBHelper();
        }

        public static int FreePort()
        {
            // Binding to port 0 lets the OS choose an unused port, which is freed again before the
            // script binds it.
            var l = new TcpListener(IPAddress.Loopback, 0);
            l.Start();
            int port = ((IPEndPoint)l.LocalEndpoint).Port;
            l.Stop();
            return port;
        }

        /// <summary>
        /// Inserts a row for the pools that have no add, and returns the table's newest Id.
        /// </summary>
        public static int Insert(string table, string columns, params object[] values)
        {
            var names = columns.Split(',');
            var cmd = new SqlCommand($"INSERT INTO {table} ({columns}) VALUES ({string.Join(", ", names.Select(n => "@" + n))})", Constants.G_DBPool.SQLConnection);
            for (int i = 0; i < names.Length; i++)
                cmd.Parameters.AddWithValue("@" + names[i], values[i] ?? DBNull.Value);
            cmd.ExecuteNonQuery();
            // The new row's Id is read back as MAX(Id), so the table needs an Id column that grows
            // with each insert.
            return Convert.ToInt32(new SqlCommand($"SELECT MAX(Id) FROM {table}", Constants.G_DBPool.SQLConnection).ExecuteScalar());
        }

        public void Dispose()
        {
            if (!_server.HasExited) _server.Kill();
            _server.WaitForExit();
            try { Directory.Delete(_dir, true); } catch (IOException) { }
        }
    }

    [CollectionDefinition("SqlServer")]
    public class SqlServerCollection : ICollectionFixture<SqlServerFixture> { }
}
