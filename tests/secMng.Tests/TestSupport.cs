using System;
using System.Data;
using System.Data.SqlClient;
using System.Diagnostics;
using System.IO;
using System.Linq;
using System.Reflection;
using System.Threading;

namespace secMng.Tests
{
    /// <summary>
    /// The test folder is the install folder: the three programs, AccessControl.nam/.ini, and the
    /// queue and Log folders that they share.
    /// </summary>
    static class TestSupport
    {
        public static readonly string Dir = Path.GetDirectoryName(typeof(TestSupport).Assembly.Location);
        public const string Connect = "Data Source=127.0.0.1,11433;Initial Catalog=AccessControl;User ID=sa;Password=AccessControl1!;pooling=false";

        static SqlCommand Command(string sql, object[] values)
        {
            SqlCommand cmd = new SqlCommand(sql, new SqlConnection(Connect));
            for (int i = 0; i < values.Length; i++) cmd.Parameters.AddWithValue("@p" + i, values[i] ?? DBNull.Value);
            return cmd;
        }

        /// <summary>Runs parameterized SQL (@p0, @p1, ...) and returns the first value.</summary>
        public static object Sql(string sql, params object[] values)
        {
            using (SqlCommand cmd = Command(sql, values))
            using (cmd.Connection)
            {
                cmd.Connection.Open();
                return cmd.ExecuteScalar();
            }
        }

        /// <summary>The rows of a parameterized query.</summary>
        public static DataTable Rows(string sql, params object[] values)
        {
            DataTable table = new DataTable();
            using (SqlCommand cmd = Command(sql, values))
            using (cmd.Connection)
                new SqlDataAdapter(cmd).Fill(table);
            return table;
        }

        /// <summary>Inserts one row, given as column name/value pairs, and returns its identity.</summary>
        public static int Insert(string table, params object[] columnsAndValues)
        {
            string cols = "", vals = "";
            object[] values = new object[columnsAndValues.Length / 2];
            for (int i = 0; i < values.Length; i++)
            {
                cols += (i > 0 ? ", " : "") + columnsAndValues[2 * i];
                vals += (i > 0 ? ", " : "") + "@p" + i;
                values[i] = columnsAndValues[2 * i + 1];
            }
            return Convert.ToInt32(Sql("insert into " + table + " (" + cols + ") values (" + vals + "); select SCOPE_IDENTITY()", values));
        }

        public static int AddPc(string name)
        {
            return Insert("PC", "PC_Name", name, "IPaddress", "127.0.0.1");
        }

        /// <summary>This machine's row in table PC, as the programs look it up by name.</summary>
        public static int MyPcID()
        {
            object id = Sql("select ID from PC where PC_Name=@p0", Environment.MachineName);
            return id != null ? Convert.ToInt32(id) : AddPc(Environment.MachineName);
        }

        public static bool WaitFor(Func<bool> condition, int seconds)
        {
            DateTime end = DateTime.Now.AddSeconds(seconds);
            while (DateTime.Now < end)
            {
                if (condition()) return true;
                Thread.Sleep(200);
            }
            return condition();
        }

        public static bool Listening(int port)
        {
            try { using (var client = new System.Net.Sockets.TcpClient("127.0.0.1", port)) return true; }
            catch (System.Net.Sockets.SocketException) { return false; }
        }

        /// <summary>Today's log lines of one program (Log/&lt;prefix&gt;_*.txt).</summary>
        public static string Log(string prefix)
        {
            string path = Path.Combine(Dir, "Log");
            if (!Directory.Exists(path)) return "";
            return string.Join("\n", Directory.GetFiles(path, prefix + "_*.txt").Select(f =>
            {
                using (var s = new FileStream(f, FileMode.Open, FileAccess.Read, FileShare.ReadWrite))
                    return new StreamReader(s).ReadToEnd();
            }));
        }

        public static object Call(object target, string method, params object[] args)
        {
            Type type = target as Type ?? target.GetType();
            MethodInfo m = type.GetMethod(method, BindingFlags.Public | BindingFlags.NonPublic | BindingFlags.Instance | BindingFlags.Static);
            return m.Invoke(target is Type ? null : target, args);
        }

        public static object Field(object target, string name)
        {
            return target.GetType().GetField(name, BindingFlags.NonPublic | BindingFlags.Instance).GetValue(target);
        }

        /// <summary>Starts one of the programs with mono in the test folder, as its README line does.</summary>
        public static Process Start(string fileName, string arguments)
        {
            ProcessStartInfo psi = new ProcessStartInfo(fileName, arguments) { UseShellExecute = false, WorkingDirectory = Dir };
            psi.EnvironmentVariables["MONO_IOMAP"] = "all";
            return Process.Start(psi);
        }

        /// <summary>A program under Mono at that path (setupTest.exe copied there) that runs until it is killed.</summary>
        public static Process Hold(string exe)
        {
            string setup = Path.Combine(Dir, "setupTest.exe");
            Directory.CreateDirectory(Path.GetDirectoryName(exe));
            if (exe != setup) File.Copy(setup, exe, true);
            Process p = Process.Start(new ProcessStartInfo("mono", exe + " /HOLD") { UseShellExecute = false, WorkingDirectory = Path.GetTempPath() });
            // Seen by the programs' lookups only once its command line names the exe.
            WaitFor(() => File.ReadAllText("/proc/" + p.Id + "/cmdline").Contains(exe), 10);
            return p;
        }

        /// <summary>SIGTERM (or another signal), as the service host is told to stop.</summary>
        public static void Signal(Process p, string signal)
        {
            Process.Start("kill", "-" + signal + " " + p.Id).WaitForExit();
        }
    }
}
