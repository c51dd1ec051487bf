/*
 * Sets up one running service for every test in the Service collection and gives the tests ways to
 * reach it. The constructor rebuilds GalaxyService.db from the shipped schema with three inputs
 * and starts the GalaxyPanel.exe process. It then gives the panel its first states, starts
 * clsMain, and waits until the service has written its port into Network. After that it keeps a
 * copy of the group and input rows. Rows, Scalar, Execute and WaitFor are static, so tests poll
 * the same database file the service writes. MessageClient plays the access-control application on
 * the message port and collects whatever the service sends.
 */
using System;
using System.Data;
using System.Diagnostics;
using System.IO;
using System.Net.Sockets;
using System.Text;
using System.Threading;
using Galaxy;
using Mono.Data.Sqlite;
using Xunit;

// The ports are fixed, so no two tests run at once.
[assembly: CollectionBehavior(DisableTestParallelization = true)]

namespace GalaxyService.Tests
{
    /// <summary>
    /// The service as it runs: clsMain started on the shipped settings and a database made from the
    /// shipped schema, against the panel stand-in from stubs/. The first start finds no controller;
    /// the fixture then gives it one and waits for the 30 s retry to initialise.
    /// </summary>
    public class ServiceFixture : IDisposable
    {
        /// <summary>
        /// The database, its schema, the .nam settings and GalaxyPanel.exe are all looked for in
        /// this one directory.
        /// </summary>
        public static readonly string Folder = AppDomain.CurrentDomain.BaseDirectory;
        public readonly Panel Panel = new Panel();
        public readonly clsMain Service = new clsMain();
        /// <summary>
        /// Read just after Service.Start, while every controller still has type 0. A test expects
        /// DBNull here.
        /// </summary>
        public object PortBeforeController;
        /// <summary>
        /// Both tables are read once, at construction, before any test changes the panel or the
        /// rows.
        /// </summary>
        public readonly DataTable GroupsAtStart;
        public readonly DataTable InputsAtStart;

        public ServiceFixture()
        {
            // Deleting the file makes each run start from the schema alone.
            File.Delete(Path.Combine(Folder, "GalaxyService.db"));
            Execute(File.ReadAllText(Path.Combine(Folder, "GalaxyService.sql")));
            // Input IDs 1 to 3 are on controller 1. Tests rely on ID 1 being "Front door" on zone
            // 1001.
            Execute("insert into Input (ID, Name, Num, Controller, Soc) values (1, 'Front door', 1001, 1, 1), (2, 'Hall', 1011, 1, 1), (3, 'Yard', 2001, 1, 1)");
            // With type 0, the first start is expected to log that it found no Galaxy controller.
            Execute("update Controller set [type] = 0");

            Panel.Start();
            try
            {
                Initialise();
            }
            catch (Exception)
            {
                Panel.Stop();
                throw;
            }
            GroupsAtStart = Rows("select GroupID, ArmStatus, AlarmStatus from ExternalGroupStatus order by GroupID");
            InputsAtStart = Rows("select Num, Actual_mode from Input order by Num");
        }

        private void Initialise()
        {
            // Set before the service starts, so the service can copy them: zones 1011 and 2001
            // omitted, group 3 set. This is what the start test reads back.
            GalaxyManager panel = Panel.Manager();
            panel.ControlZone(GalaxyManager.ZoneActions.Omit, 1011);
            panel.ControlZone(GalaxyManager.ZoneActions.Omit, 2001);
            panel.ControlGroup(GalaxyManager.GroupActions.Set, 3);

            Service.Start();
            PortBeforeController = Scalar("select PcPortTheNetIsOn from Network");
            // Only after this change is the controller found. The 40 s limit leaves room for the
            // service's next attempt.
            Execute("update Controller set [type] = 28");
            Assert.True(WaitFor(() => Scalar("select PcPortTheNetIsOn from Network") != DBNull.Value, 40000), "not initialised");
        }

        public void Dispose()
        {
            Panel.Stop();
        }

        /// <summary>Runs the SQL with the values bound to its '?' markers, in order.</summary>
        public static DataTable Rows(string sql, params object[] values)
        {
            using (SqliteConnection c = new SqliteConnection("Data Source=" + Path.Combine(Folder, "GalaxyService.db")))
            using (SqliteDataAdapter a = new SqliteDataAdapter(sql, c))
            {
                foreach (object value in values)
                {
                    a.SelectCommand.Parameters.Add(new SqliteParameter { Value = value });
                }
                DataTable dt = new DataTable();
                a.Fill(dt);
                return dt;
            }
        }

        public static object Scalar(string sql, params object[] values)
        {
            DataTable dt = Rows(sql, values);
            // Gives null when there are no rows and DBNull.Value for a SQL NULL. The wait in
            // Initialise tells the two apart.
            return dt.Rows.Count == 0 ? null : dt.Rows[0][0];
        }

        public static void Execute(string sql, params object[] values)
        {
            // Inserts, updates and deletes run through Fill as well and just leave an empty table.
            Rows(sql, values);
        }

        /// <summary>
        /// The condition is checked before any sleep, so one that is already true returns at once.
        /// Otherwise it polls every 200 ms and gives false on the first failed check after the
        /// limit.
        /// </summary>
        public static bool WaitFor(Func<bool> condition, int milliseconds = 10000)
        {
            Stopwatch watch = Stopwatch.StartNew();
            while (!condition())
            {
                if (watch.ElapsedMilliseconds > milliseconds) return false;
                Thread.Sleep(200);
            }
            return true;
        }

        /// <summary>The service's log of today, from the given length on.</summary>
        public static string Log(long from = 0)
        {
            // FileShare.ReadWrite lets the log be read while another handle has it open for
            // writing.
            using (FileStream f = new FileStream(clsGlobal.logfileName, FileMode.Open, FileAccess.Read, FileShare.ReadWrite))
            {
                // Tests pass an earlier Log().Length to read only what came after it. A start past
                // the end is clamped and gives "".
                f.Position = Math.Min(from, f.Length);
                return new StreamReader(f).ReadToEnd();
            }
        }
    }

    /// <summary>
    /// xUnit builds one ServiceFixture for every class marked [Collection("Service")] and disposes
    /// it after the last of them.
    /// </summary>
    [CollectionDefinition("Service")]
    public class ServiceCollection : ICollectionFixture<ServiceFixture>
    {
    }

    /// <summary>The panel stand-in from stubs/, run by mono; reports are typed on its input.</summary>
    public class Panel
    {
        private Process process;

        public void Start()
        {
            // The path is quoted so a directory with spaces reaches mono as one argument.
            ProcessStartInfo info = new ProcessStartInfo("mono", "\"" + Path.Combine(ServiceFixture.Folder, "GalaxyPanel.exe") + "\"");
            info.UseShellExecute = false;
            info.RedirectStandardInput = true;
            info.RedirectStandardOutput = true;
            process = Process.Start(info);
            StreamReader output = process.StandardOutput;
            output.ReadLine(); // it listens once it has said so
            // The rest of the panel's output is drained on a background thread, so it can't block
            // on a full pipe while printing each command. The thread doesn't keep the test run
            // alive.
            new Thread(() => { while (output.ReadLine() != null) { } }) { IsBackground = true }.Start();
        }

        public void Stop()
        {
            process.Kill();
            // The process has exited before Stop returns, so a following Start can open the same
            // port again.
            process.WaitForExit();
        }

        public void Report(string line)
        {
            process.StandardInput.WriteLine(line);
            process.StandardInput.Flush();
        }

        public GalaxyManager Manager()
        {
            return new GalaxyManager("127.0.0.1", 10002, "543210", 2000);
        }
    }

    /// <summary>The access-control application's side of the message port (PCListenPort + 1000).</summary>
    public class MessageClient : IDisposable
    {
        private readonly TcpClient client;
        private readonly StringBuilder received = new StringBuilder();

        public MessageClient()
        {
            // Tries up to 51 times, 100 ms apart, rethrowing the last failure. This covers a port
            // that isn't open yet, as just after <restart>.
            for (int i = 0; client == null; i++)
            {
                try
                {
                    client = new TcpClient("127.0.0.1", 11002);
                }
                catch (SocketException)
                {
                    if (i == 50) throw;
                    Thread.Sleep(100);
                }
            }
            new Thread(Receive) { IsBackground = true }.Start();
        }

        public void Send(string message)
        {
            // The text goes as it stands, with no terminator or frame: "<doSync>" is 8 bytes.
            byte[] bytes = Encoding.ASCII.GetBytes(message);
            client.GetStream().Write(bytes, 0, bytes.Length);
        }

        /// <summary>Whether the service has sent this message, waiting up to 10 s.</summary>
        public bool Got(string message)
        {
            // Searches everything received since connecting, so a message that came before the
            // call also counts. The lock is the same one Receive takes.
            return ServiceFixture.WaitFor(() => { lock (received) return received.ToString().Contains(message); });
        }

        private void Receive()
        {
            byte[] buffer = new byte[1024];
            try
            {
                int n;
                // The loop ends when the service closes the connection (Read gives 0) or when
                // Dispose closes the client and the read throws. The empty catch ends the thread
                // quietly.
                while ((n = client.GetStream().Read(buffer, 0, buffer.Length)) > 0)
                {
                    lock (received) received.Append(Encoding.ASCII.GetString(buffer, 0, n));
                }
            }
            catch (Exception)
            {
            }
        }

        public void Dispose()
        {
            client.Close();
        }
    }
}
