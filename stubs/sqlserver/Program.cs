// Stand-in for SQL Server: a TDS front end on SQLite. A small TDS 7.4 server on 127.0.0.1 that
// hands the SQL of System.Data.SqlClient (as Mono ships it) to SQLite (Microsoft.Data.Sqlite).
// At start it loads the T-SQL schema script into a new database file (an existing file is kept).
// It speaks what the project's calls need: pre-login (no encryption), LOGIN7 (user and password
// checked; host name, application name and database kept per session), SQL batches and
// sp_executesql RPCs with typed parameters, result sets with row counts, ERROR tokens, and for
// CommandBehavior.KeyInfo the base-table, key and identity information of SqlCommandBuilder.
// Types: those of the schema (int, bit, datetime, nvarchar), for columns and parameters alike.
// It translates the T-SQL the code sends (top N, bit = 'True', with (nolock), len, DB_NAME, ...)
// and serves master.dbo.sysprocesses from its own live sessions.
// Start: dotnet bin/sqlserver.dll --port 11433 --db file.db --schema db/schema.sql --user sa --password '...'
using System.Data;
using System.Globalization;
using System.Net;
using System.Net.Sockets;
using System.Text;
using System.Text.RegularExpressions;
using Microsoft.Data.Sqlite;

/// <summary>
/// Serves each TCP connection on its own thread. Serve reads a whole TDS message, and Login, Rpc or
/// Execute turns it into one Tokens response, which Send splits into packets. All sessions share
/// one SQLite connection and the column definitions read from the schema script. SQLite then runs
/// the translated statements, and ResultSet maps its columns back to the schema's types.
/// </summary>
class Column
{
    public string Name, Type, Table, BaseName; // Type: int, bit, datetime, nvarchar
    public int Size;                           // characters, -1 for max
    public bool Identity, Key, Nullable = true;
}

class Session
{
    public int Spid, PacketSize = 4096;
    public string Host = "", App = "", Database = "master", User = "";
    public NetworkStream Net;
}

static class Program
{
    static readonly Dictionary<string, List<Column>> Tables = new(StringComparer.OrdinalIgnoreCase);
    static readonly List<string> DbNames = new() { "master", "tempdb", "model", "msdb" };
    static readonly List<Session> Sessions = new();
    static readonly DateTime Base1900 = new(1900, 1, 1);
    static readonly byte[] Collation = { 0x09, 0x04, 0xD0, 0x00, 0x34 }; // SQL_Latin1_General_CP1_CI_AS
    static readonly CultureInfo Inv = CultureInfo.InvariantCulture;
    static SqliteConnection Db;
    static string User, Password;
    static int nextSpid = 51;

    static void Main(string[] args)
    {
        var opt = new Dictionary<string, string>();
        for (int i = 0; i + 1 < args.Length; i += 2) opt[args[i].TrimStart('-')] = args[i + 1];
        int port = int.Parse(opt.GetValueOrDefault("port", "1433"));
        User = opt.GetValueOrDefault("user", "sa");
        Password = opt.GetValueOrDefault("password", "");
        ReadSchema(File.ReadAllText(opt["schema"]));
        bool isNew = !File.Exists(opt["db"]);
        Db = new SqliteConnection("Data Source=" + opt["db"]);
        Db.Open();
        if (isNew)
            foreach (var t in Tables) Run(CreateTableSql(t.Key, t.Value));
        Run("CREATE TEMP TABLE sysprocesses (spid int, dbid int, hostname nvarchar, program_name nvarchar, loginame nvarchar)");
        Db.CreateFunction("len", (object s) => s is string str ? (object)(long)str.TrimEnd(' ').Length : null);
        Db.CreateFunction("db_name", (object id) => id is long n && n > 0 && n <= DbNames.Count ? DbNames[(int)n - 1] : null);
        Db.CreateFunction("getdate", () => DateText(DateTime.Now));

        // Listens on the loopback address only, unlike SQL Server, which can listen on every
        // interface.
        var listener = new TcpListener(IPAddress.Loopback, port);
        listener.Start();
        Console.WriteLine($"SQL Server stand-in on 127.0.0.1:{port}, database {opt["db"]}");
        while (true)
        {
            var client = listener.AcceptTcpClient();
            new Thread(() => Serve(client)) { IsBackground = true }.Start();
        }
    }

    // ---- schema script: CREATE TABLE statements, read for the column types and made SQLite's ----

    static void ReadSchema(string script)
    {
        script = Regex.Replace(script, @"--[^\n]*", "");
        foreach (Match m in Regex.Matches(script, @"CREATE\s+TABLE\s+(?:\[?dbo\]?\.)?\[?(\w+)\]?\s*\(", RegexOptions.IgnoreCase))
        {
            int depth = 1, p = m.Index + m.Length, start = p;
            var defs = new List<string>();
            for (; depth > 0; p++)
            {
                char c = script[p];
                if (c == '(') depth++;
                else if (c == ')') depth--;
                if ((c == ',' && depth == 1) || depth == 0) { defs.Add(script.Substring(start, p - start)); start = p + 1; }
            }
            var cols = new List<Column>();
            foreach (string d in defs)
            {
                var c = Regex.Match(d.Trim(), @"^\[?(\w+)\]?\s+(\w+)\s*(?:\(\s*(\w+)\s*\))?(.*)$", RegexOptions.Singleline);
                string rest = c.Groups[4].Value.ToUpperInvariant();
                var col = new Column { Name = c.Groups[1].Value, Identity = rest.Contains("IDENTITY"), Key = rest.Contains("PRIMARY KEY") };
                col.Nullable = !(col.Identity || col.Key || rest.Contains("NOT NULL"));
                SetType(col, c.Groups[2].Value.ToLowerInvariant(), c.Groups[3].Value);
                cols.Add(col);
            }
            Tables[m.Groups[1].Value] = cols;
        }
    }

    static void SetType(Column c, string type, string size)
    {
        c.Size = size.Equals("max", StringComparison.OrdinalIgnoreCase) ? -1 : size.Length > 0 ? int.Parse(size) : 1;
        switch (type)
        {
            case "int": c.Type = "int"; break;
            case "bit": c.Type = "bit"; break;
            case "datetime": c.Type = "datetime"; break;
            default: c.Type = "nvarchar"; break;
        }
    }

    static string CreateTableSql(string name, List<Column> cols)
    {
        var parts = cols.Select(c => $"[{c.Name}] " + (c.Identity ? "INTEGER PRIMARY KEY AUTOINCREMENT" :
            c.Type switch { "int" => "INTEGER", "bit" => "BIT", "datetime" => "DATETIME", _ => "NVARCHAR COLLATE NOCASE" }
            + (c.Key ? " PRIMARY KEY" : "") + (c.Nullable ? "" : " NOT NULL")));
        return $"CREATE TABLE [{name}] ({string.Join(", ", parts)})";
    }

    static void Run(string sql)
    {
        using var cmd = new SqliteCommand(sql, Db);
        cmd.ExecuteNonQuery();
    }

    // ---- sessions and messages ----

    static void Serve(TcpClient client)
    {
        var s = new Session { Net = client.GetStream() };
        lock (Sessions) { s.Spid = nextSpid++; }
        try
        {
            while (true)
            {
                var (type, msg) = ReadMessage(s.Net);
                if (msg == null) break;
                switch (type)
                {
                    case 0x12: Send(s, PreLogin()); break;
                    case 0x10: if (!Login(s, msg)) return; break;
                    case 0x01:
                        int headers = BitConverter.ToInt32(msg, 0);
                        Send(s, Execute(s, Encoding.Unicode.GetString(msg, headers, msg.Length - headers), new(), false));
                        break;
                    case 0x03: Send(s, Rpc(s, msg)); break;
                    case 0x06: var o = new Tokens(); o.Done(0xFD, 0x20, 0, 0); Send(s, o); break;
                    default: var e = new Tokens(); e.Error(50000, $"Message type {type} is not supported here."); e.Done(0xFD, 2, 0, 0); Send(s, e); break;
                }
            }
        }
        catch (IOException) { }
        catch (Exception ex) { Console.WriteLine($"spid {s.Spid}: {ex}"); }
        finally
        {
            lock (Sessions) Sessions.Remove(s);
            client.Close();
        }
    }

    static (byte, byte[]) ReadMessage(Stream net)
    {
        var data = new MemoryStream();
        var header = new byte[8];
        while (true)
        {
            if (!ReadFull(net, header, 8)) return (0, null);
            int len = header[2] << 8 | header[3];
            var body = new byte[len - 8];
            if (!ReadFull(net, body, body.Length)) return (0, null);
            data.Write(body);
            if ((header[1] & 1) != 0) return (header[0], data.ToArray());
        }
    }

    static bool ReadFull(Stream net, byte[] buf, int n)
    {
        for (int got = 0, r; got < n; got += r)
            if ((r = net.Read(buf, got, n - got)) <= 0) return false;
        return true;
    }

    static void Send(Session s, Tokens t)
    {
        byte[] data = t.ToArray();
        int size = s.PacketSize - 8, id = 1;
        for (int off = 0; off < data.Length || off == 0; off += size, id++)
        {
            int n = Math.Min(size, data.Length - off);
            bool last = off + n >= data.Length;
            var pkt = new byte[n + 8];
            pkt[0] = 0x04; pkt[1] = (byte)(last ? 1 : 0);
            pkt[2] = (byte)((n + 8) >> 8); pkt[3] = (byte)(n + 8);
            pkt[4] = (byte)(s.Spid >> 8); pkt[5] = (byte)s.Spid; pkt[6] = (byte)id;
            Array.Copy(data, off, pkt, 8, n);
            s.Net.Write(pkt);
            if (last) break;
        }
    }

    static Tokens PreLogin()
    {
        // options VERSION, ENCRYPTION (NOT_SUP), INSTOPT, THREADID, MARS, then their data
        var o = new Tokens();
        byte[][] data = { new byte[] { 13, 0, 0x0F, 0xA1, 0, 0 }, new byte[] { 2 }, new byte[] { 0 }, Array.Empty<byte>(), new byte[] { 0 } };
        int off = data.Length * 5 + 1;
        for (int i = 0; i < data.Length; i++)
        {
            o.W.Write((byte)i); o.W.Write((byte)(off >> 8)); o.W.Write((byte)off);
            o.W.Write((byte)0); o.W.Write((byte)data[i].Length);
            off += data[i].Length;
        }
        o.W.Write((byte)0xFF);
        foreach (var d in data) o.W.Write(d);
        return o;
    }

    static bool Login(Session s, byte[] m)
    {
        string Str(int at) => Encoding.Unicode.GetString(m, BitConverter.ToUInt16(m, at), BitConverter.ToUInt16(m, at + 2) * 2);
        var pw = new byte[BitConverter.ToUInt16(m, 46) * 2];
        for (int i = 0; i < pw.Length; i++)
        {
            int b = m[BitConverter.ToUInt16(m, 44) + i] ^ 0xA5;
            pw[i] = (byte)((b << 4 | b >> 4) & 0xFF);
        }
        s.Host = Str(36); s.User = Str(40); s.App = Str(48);
        string db = Str(68);
        if (db.Length > 0) s.Database = db;
        var o = new Tokens();
        if (!s.User.Equals(User, StringComparison.OrdinalIgnoreCase) || Encoding.Unicode.GetString(pw) != Password)
        {
            Console.WriteLine($"spid {s.Spid}: login failed for '{s.User}' from {s.Host}");
            o.Error(18456, $"Login failed for user '{s.User}'.", 14);
            o.Done(0xFD, 2, 0, 0);
            Send(s, o);
            return false;
        }
        s.PacketSize = Math.Clamp(BitConverter.ToInt32(m, 8), 512, 32767);
        lock (Sessions)
        {
            // A database name not seen before is added to DbNames and the login goes on. SQL
            // Server instead refuses a login to a database that does not exist, with error 4060.
            if (DbNames.FindIndex(n => n.Equals(s.Database, StringComparison.OrdinalIgnoreCase)) < 0) DbNames.Add(s.Database);
            Sessions.Add(s);
        }
        o.EnvChange(1, s.Database, "master");
        o.Body(0xE3, b => { b.Write((byte)7); b.Write((byte)5); b.Write(Collation); b.Write((byte)0); });
        o.EnvChange(4, s.PacketSize.ToString(), s.PacketSize.ToString());
        o.Body(0xAD, b =>
        {
            b.Write((byte)1); b.Write(new byte[] { 0x74, 0, 0, 4 });
            Tokens.BVarChar(b, "Microsoft SQL Server"); b.Write(new byte[] { 13, 0, 0x0F, 0xA1 });
        });
        o.Done(0xFD, 0, 0, 0);
        Send(s, o);
        Console.WriteLine($"spid {s.Spid}: login {s.User} host '{s.Host}' app '{s.App}' database '{s.Database}'");
        return true;
    }

    // ---- RPC: sp_executesql with typed parameters ----

    static Tokens Rpc(Session s, byte[] m)
    {
        int p = BitConverter.ToInt32(m, 0);
        ushort nameLen = BitConverter.ToUInt16(m, p); p += 2;
        string proc;
        if (nameLen == 0xFFFF) { int id = BitConverter.ToUInt16(m, p); p += 2; proc = id == 10 ? "sp_executesql" : "procid " + id; }
        else { proc = Encoding.Unicode.GetString(m, p, nameLen * 2); p += nameLen * 2; }
        p += 2; // option flags
        var values = new List<(string, object)>();
        while (p < m.Length && m[p] != 0x80 && m[p] != 0xFF)
        {
            int n = m[p++];
            string name = Encoding.Unicode.GetString(m, p, n * 2);
            p += n * 2 + 1; // name, status flags
            values.Add((name, ReadValue(m, ref p)));
        }
        // Any procedure other than sp_executesql gets error 2812, unlike SQL Server, which runs
        // stored procedures. Skip(2) drops the statement and its declaration string, so the
        // declared parameter types are never checked.
        if (!proc.Equals("sp_executesql", StringComparison.OrdinalIgnoreCase) || values.Count == 0)
        {
            var o = new Tokens();
            o.Error(2812, $"Could not find stored procedure '{proc}'.");
            o.Done(0xFE, 2, 0, 0);
            return o;
        }
        return Execute(s, (string)values[0].Item2, values.Skip(2).ToList(), true);
    }

    static object ReadValue(byte[] m, ref int p)
    {
        byte t = m[p++];
        switch (t)
        {
            case 0x26: case 0x68: case 0x6F:                                           // intn, bitn, datetimn
            {
                p++; // max length
                int len = m[p++];
                p += len;
                return len == 0 ? null : Fixed(t, m, p - len);
            }
            case 0xE7:                                                                 // nvarchar
            {
                int max = BitConverter.ToUInt16(m, p); p += 2;
                p += 5; // collation
                byte[] data;
                if (max == 0xFFFF) data = ReadPlp(m, ref p);
                else
                {
                    int len = BitConverter.ToUInt16(m, p); p += 2;
                    data = len == 0xFFFF ? null : m[p..(p + len)];
                    if (data != null) p += len;
                }
                return data == null ? null : Encoding.Unicode.GetString(data);
            }
            default: throw new NotSupportedException($"parameter type 0x{t:X2}");
        }
    }

    static byte[] ReadPlp(byte[] m, ref int p)
    {
        ulong total = BitConverter.ToUInt64(m, p); p += 8;
        if (total == ulong.MaxValue) return null;
        var data = new MemoryStream();
        for (int len; (len = BitConverter.ToInt32(m, p)) != 0; p += len) { p += 4; data.Write(m, p, len); }
        p += 4;
        return data.ToArray();
    }

    static object Fixed(byte t, byte[] m, int p) => t switch
    {
        0x26 => BitConverter.ToInt32(m, p),
        0x68 => m[p] != 0 ? 1L : 0L,
        _ => DateText(BitConverter.ToInt32(m, p), BitConverter.ToUInt32(m, p + 4)),
    };

    // ---- datetime: stored as text with the 1/300 s of SQL Server, so values round-trip exactly ----

    static string DateText(int days, uint ticks) =>
        Base1900.AddDays(days).AddMilliseconds(Math.Round(ticks * 10 / 3.0)).ToString("yyyy-MM-dd HH:mm:ss.fff", Inv);

    static string DateText(DateTime d) { var (days, ticks) = DateTds(d); return DateText(days, ticks); }

    static (int, uint) DateTds(DateTime d)
    {
        int days = (d.Date - Base1900).Days;
        uint ticks = (uint)Math.Round(d.TimeOfDay.Ticks / 10000000.0 * 300, MidpointRounding.AwayFromZero);
        return ticks >= 300 * 86400 ? (days + 1, 0) : (days, ticks);
    }

    // ---- executing a batch ----

    static Tokens Execute(Session s, string sql, List<(string, object)> pars, bool rpc)
    {
        Console.WriteLine($"spid {s.Spid}: {sql.Replace("\r", " ").Replace("\n", " ")}"
            + string.Concat(pars.Select(x => $" {x.Item1}={x.Item2 ?? "NULL"}")));
        var o = new Tokens();
        var options = Regex.Matches(sql, @"\bSET\s+(FMTONLY|NO_BROWSETABLE|NOCOUNT|XACT_ABORT|ANSI_\w+|QUOTED_IDENTIFIER|ARITHABORT|IMPLICIT_TRANSACTIONS)\s+(ON|OFF)\b\s*;?", RegexOptions.IgnoreCase);
        bool fmtOnly = options.Any(x => x.Groups[1].Value.ToUpper() == "FMTONLY" && x.Groups[2].Value.ToUpper() == "ON");
        bool browse = options.Any(x => x.Groups[1].Value.ToUpper() == "NO_BROWSETABLE" && x.Groups[2].Value.ToUpper() == "ON");
        // SET options other than FMTONLY and NO_BROWSETABLE are removed and take no effect, unlike
        // SQL Server. With NOCOUNT ON, a DONE token still carries its row count.
        foreach (Match x in options) sql = sql.Replace(x.Value, ";");
        var statements = Split(sql);
        byte doneToken = rpc ? (byte)0xFF : (byte)0xFD;
        bool failed = false;
        // One lock on Db runs a single batch at a time across all sessions, unlike SQL Server,
        // where sessions run concurrently.
        lock (Db)
        {
            for (int i = 0; i < statements.Count; i++)
            {
                bool more = rpc || i < statements.Count - 1;
                string st = Translate(statements[i]);
                string verb = Regex.Match(st, @"^\s*(\w+)").Groups[1].Value.ToLowerInvariant();
                ushort curCmd = verb switch { "select" => 0xC1, "insert" => 0xC3, "delete" => 0xC4, "update" => 0xC5, _ => 0 };
                try
                {
                    if (fmtOnly && verb != "select") { o.Done(doneToken, (ushort)(more ? 1 : 0), curCmd, 0); continue; }
                    if (st.Contains("sysprocesses", StringComparison.OrdinalIgnoreCase)) FillSysProcesses();
                    using var cmd = new SqliteCommand(st, Db);
                    foreach (var (name, value) in pars)
                        if (name.Length > 0) cmd.Parameters.AddWithValue(name, value ?? DBNull.Value);
                    using var r = cmd.ExecuteReader();
                    if (r.FieldCount == 0)
                    {
                        r.Close();
                        o.Done(doneToken, (ushort)((more ? 1 : 0) | (curCmd != 0 ? 0x10 : 0)), curCmd, r.RecordsAffected);
                        continue;
                    }
                    int rows = ResultSet(o, r, fmtOnly, browse, st);
                    o.Done(doneToken, (ushort)((more ? 1 : 0) | 0x10), 0xC1, rows);
                }
                catch (Exception ex)
                {
                    Console.WriteLine($"spid {s.Spid}: error {ex.Message}");
                    var miss = Regex.Match(ex.Message, @"no such (table|column): ([\w.\[\]]+)");
                    if (miss.Success && miss.Groups[1].Value == "table") o.Error(208, $"Invalid object name '{miss.Groups[2].Value}'.");
                    else if (miss.Success) o.Error(207, $"Invalid column name '{miss.Groups[2].Value}'.");
                    else if (ex is SqliteException { SqliteErrorCode: 19 }) o.Error(2627, "Violation of constraint: " + ex.Message.Split(": ").Last());
                    else o.Error(102, "Incorrect syntax: " + ex.Message);
                    o.Done(doneToken, (ushort)(rpc ? 3 : 2), curCmd, 0);
                    failed = true;
                    break;
                }
            }
        }
        if (statements.Count == 0) o.Done(doneToken, (ushort)(rpc ? 1 : 0), 0, 0);
        if (rpc)
        {
            o.W.Write((byte)0x79); o.W.Write(0);
            o.Done(0xFE, (ushort)(failed ? 2 : 0), 0, 0);
        }
        return o;
    }

    /// <summary>
    /// Statements are split only at semicolons outside quotes, unlike T-SQL, where statements in a
    /// batch need no semicolon. A quote doubled inside a string toggles twice and so stays
    /// balanced.
    /// </summary>
    static List<string> Split(string sql)
    {
        var list = new List<string>();
        var sb = new StringBuilder();
        bool quoted = false;
        foreach (char c in sql + ";")
        {
            if (c == '\'') quoted = !quoted;
            if (c != ';' || quoted) { sb.Append(c); continue; }
            if (sb.ToString().Trim().Length > 0) list.Add(sb.ToString().Trim());
            sb.Clear();
        }
        return list;
    }

    static string Translate(string s)
    {
        const RegexOptions I = RegexOptions.IgnoreCase;
        s = Regex.Replace(s, @"\bwith\s*\(\s*nolock\s*\)", "", I);
        s = Regex.Replace(s, @"(\[?\w+\]?\s*\.\s*)?\[?\bdbo\b\]?\s*\.\s*", "", I);
        s = Regex.Replace(s, @"(=|<>|!=)\s*'(true|false)'", x => x.Groups[1].Value + (x.Groups[2].Value.ToLower() == "true" ? " 1" : " 0"), I);
        s = Regex.Replace(s, @"(?<![\w'])N'", "'");
        s = Regex.Replace(s, @"\bisnull\s*\(", "ifnull(", I);
        s = Regex.Replace(s, @"\bscope_identity\s*\(\s*\)|@@identity\b", "last_insert_rowid()", I);
        var top = Regex.Match(s, @"^\s*select\s+(distinct\s+)?top\s*\(?\s*(\d+)\s*\)?\s+", I);
        if (top.Success) s = "select " + top.Groups[1].Value + s.Substring(top.Length) + " LIMIT " + top.Groups[2].Value;
        return s;
    }

    static void FillSysProcesses()
    {
        Run("DELETE FROM temp.sysprocesses");
        lock (Sessions)
            foreach (var x in Sessions)
            {
                using var cmd = new SqliteCommand("INSERT INTO temp.sysprocesses VALUES (@spid, @dbid, @host, @app, @login)", Db);
                cmd.Parameters.AddWithValue("@spid", x.Spid);
                cmd.Parameters.AddWithValue("@dbid", DbNames.FindIndex(n => n.Equals(x.Database, StringComparison.OrdinalIgnoreCase)) + 1);
                cmd.Parameters.AddWithValue("@host", x.Host);
                cmd.Parameters.AddWithValue("@app", x.App);
                cmd.Parameters.AddWithValue("@login", x.User);
                cmd.ExecuteNonQuery();
            }
    }

    // ---- result sets: COLMETADATA (+ TABNAME, COLINFO in browse mode), ROWs ----

    static int ResultSet(Tokens o, SqliteDataReader r, bool fmtOnly, bool browse, string sql)
    {
        var schema = r.GetSchemaTable();
        var cols = new Column[r.FieldCount];
        string selectList = Regex.Match(sql, @"^.*?(?=\bfrom\b|$)", RegexOptions.IgnoreCase | RegexOptions.Singleline).Value;
        for (int i = 0; i < cols.Length; i++)
        {
            // SQL Server names a column as the select list spells it, SQLite as the table does
            var spelt = Regex.Match(selectList, @"(?<![\w'])" + Regex.Escape(r.GetName(i)) + @"(?![\w'])", RegexOptions.IgnoreCase);
            string name = spelt.Success ? spelt.Value : r.GetName(i);
            string table = schema.Rows[i]["BaseTableName"] as string, baseName = schema.Rows[i]["BaseColumnName"] as string;
            var def = table != null && Tables.TryGetValue(table, out var t)
                ? t.Find(c => c.Name.Equals(baseName, StringComparison.OrdinalIgnoreCase)) : null;
            cols[i] = def == null ? new Column { Name = name } : new Column
            {
                Name = name, Type = def.Type, Size = def.Size, Identity = def.Identity, Key = def.Key,
                Nullable = def.Nullable, Table = Tables.Keys.First(k => k.Equals(table, StringComparison.OrdinalIgnoreCase)), BaseName = def.Name
            };
        }
        var rows = new List<object[]>();
        while (!fmtOnly && r.Read())
        {
            var v = new object[cols.Length];
            r.GetValues(v);
            rows.Add(v);
        }
        for (int i = 0; i < cols.Length; i++)
        {
            if (cols[i].Type == null) Infer(cols[i], rows.Select(v => v[i]).Where(v => v is not DBNull).ToList());
            cols[i].Nullable |= rows.Any(v => v[i] is DBNull); // the outer side of a join
        }

        o.W.Write((byte)0x81); o.W.Write((ushort)cols.Length);
        foreach (var c in cols)
        {
            o.W.Write(0u);
            o.W.Write((ushort)((c.Nullable ? 1 : 0) | (c.Identity ? 0x10 : c.Table != null ? 0x08 : 0)));
            switch (c.Type)
            {
                // a column that allows no NULL goes as its fixed-length type, without length bytes
                case "int": o.W.Write(c.Nullable ? new byte[] { 0x26, 4 } : new byte[] { 0x38 }); break;
                case "bit": o.W.Write(c.Nullable ? new byte[] { 0x68, 1 } : new byte[] { 0x32 }); break;
                case "datetime": o.W.Write(c.Nullable ? new byte[] { 0x6F, 8 } : new byte[] { 0x3D }); break;
                default: o.W.Write((byte)0xE7); o.W.Write((ushort)(c.Size < 0 ? 0xFFFF : c.Size * 2)); o.W.Write(Collation); break;
            }
            Tokens.BVarChar(o.W, c.Name);
        }
        if (browse)
        {
            var tables = cols.Where(c => c.Table != null).Select(c => c.Table).Distinct().ToList();
            o.Body(0xA4, b => tables.ForEach(t => { b.Write((byte)1); b.Write((ushort)t.Length); b.Write(Encoding.Unicode.GetBytes(t)); }));
            o.Body(0xA5, b =>
            {
                for (int i = 0; i < cols.Length; i++)
                {
                    var c = cols[i];
                    bool renamed = c.Table != null && c.Name != c.BaseName;
                    b.Write((byte)(i + 1)); b.Write((byte)(tables.IndexOf(c.Table) + 1));
                    b.Write((byte)((c.Table == null ? 0x04 : 0) | (c.Key ? 0x08 : 0) | (renamed ? 0x20 : 0)));
                    if (renamed) Tokens.BVarChar(b, c.BaseName);
                }
            });
        }
        foreach (var v in rows)
        {
            o.W.Write((byte)0xD1);
            for (int i = 0; i < cols.Length; i++) WriteValue(o.W, cols[i], v[i]);
        }
        return rows.Count;
    }

    /// <summary>
    /// Computed columns get a type guessed from their values: any string gives nvarchar, other
    /// non-null values give int, and no values give nvarchar(4000). SQL Server instead derives the
    /// type from the expression itself.
    /// </summary>
    static void Infer(Column c, List<object> values)
    {
        if (values.Any(v => v is string))
        {
            c.Type = "nvarchar";
            c.Size = values.Any(v => Convert.ToString(v, Inv).Length > 4000) ? -1 : 4000;
        }
        else if (values.Count > 0) c.Type = "int";
        else { c.Type = "nvarchar"; c.Size = 4000; }
    }

    static void WriteValue(BinaryWriter w, Column c, object v)
    {
        bool isNull = v is DBNull || v == null;
        switch (c.Type)
        {
            case "int": case "bit": case "datetime":
                if (isNull) { w.Write((byte)0); return; }
                if (c.Nullable) w.Write((byte)(c.Type == "int" ? 4 : c.Type == "bit" ? 1 : 8));
                if (c.Type == "int") w.Write(Convert.ToInt32(v, Inv));
                else if (c.Type == "bit")
                {
                    w.Write((byte)(v is string b ? (b == "1" || b.Equals("true", StringComparison.OrdinalIgnoreCase) ? 1 : 0) : Convert.ToDouble(v, Inv) != 0 ? 1 : 0));
                }
                else
                {
                    var (days, ticks) = DateTds(DateTime.Parse(Convert.ToString(v, Inv), Inv));
                    w.Write(days); w.Write(ticks);
                }
                return;
        }
        byte[] data = isNull ? null : Encoding.Unicode.GetBytes(Convert.ToString(v, Inv));
        if (c.Size >= 0)
        {
            w.Write((ushort)(data == null ? 0xFFFF : data.Length));
            if (data != null) w.Write(data);
            return;
        }
        if (data == null) { w.Write(ulong.MaxValue); return; }
        w.Write((ulong)data.Length);
        if (data.Length > 0) { w.Write(data.Length); w.Write(data); }
        w.Write(0);
    }
}

// TDS tokens written into one response message.
class Tokens
{
    readonly MemoryStream ms = new();
    public readonly BinaryWriter W;
    public Tokens() { W = new BinaryWriter(ms); }
    public byte[] ToArray() => ms.ToArray();

    public static void BVarChar(BinaryWriter b, string s) { b.Write((byte)s.Length); b.Write(Encoding.Unicode.GetBytes(s)); }

    // A token with a 2-byte length before its body.
    public void Body(byte token, Action<BinaryWriter> write)
    {
        var body = new MemoryStream();
        write(new BinaryWriter(body));
        W.Write(token); W.Write((ushort)body.Length); W.Write(body.ToArray());
    }

    public void EnvChange(byte type, string value, string old) => Body(0xE3, b => { b.Write(type); BVarChar(b, value); BVarChar(b, old); });

    public void Done(byte token, ushort status, ushort curCmd, long count)
    {
        W.Write(token); W.Write(status); W.Write(curCmd); W.Write(count);
    }

    public void Error(int number, string message, byte severity = 16) => Body(0xAA, b =>
    {
        b.Write(number); b.Write((byte)1); b.Write(severity);
        b.Write((ushort)message.Length); b.Write(Encoding.Unicode.GetBytes(message));
        BVarChar(b, "SQLSTANDIN"); BVarChar(b, ""); b.Write(1);
    });
}
