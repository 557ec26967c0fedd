// Stands in for Microsoft SQL Server as the plug-ins' SqlClient reaches it: a TDS 7.4 endpoint on this machine
// (pre-login without encryption, login, SQL batches, RPC calls of sp_executesql and of stored procedures,
// transactions). Each database (the login's Initial Catalog) is a SQLite file <folder>/<database>.db3 (the
// folder's others attached under their names); the T-SQL sent is put into SQLite's forms (TsqlToSqlite.cs).
// A stored procedure is a row of the database's sys_procedures table (name, body): its body is SQLite SQL over the @parameters; a result column named "@x" sets output
// parameter @x. Start: SqlServerTdsStandIn.exe <port> <folder> [<database> <seed.sql>]...
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Net;
using System.Net.Sockets;
using System.Text;
using System.Threading;
using Microsoft.Data.Sqlite;

namespace SqlServerTds
{
    public class TdsServer : IDisposable
    {
        readonly TcpListener m_listener;
        readonly string m_folder;
        public int Port => ((IPEndPoint)m_listener.LocalEndpoint).Port;

        public TdsServer(int port, string folder)
        {
            SQLitePCL.Batteries_V2.Init();
            m_folder = folder;
            Directory.CreateDirectory(folder);
            m_listener = new TcpListener(IPAddress.Loopback, port);
            m_listener.Start();
            new Thread(AcceptLoop) { IsBackground = true }.Start();
        }

        /// <summary>Makes (or adds to) the database file of sDatabase and runs the seed script into it.</summary>
        public void Seed(string database, string seedFile)
        {
            using (var conn = new SqliteConnection("Data Source=" + DbFile(database)))
            {
                conn.Open();
                using (var cmd = conn.CreateCommand()) { cmd.CommandText = File.ReadAllText(seedFile); cmd.ExecuteNonQuery(); }
            }
        }

        public string DbFile(string database) => Path.Combine(m_folder, database + ".db3");

        public void Dispose() => m_listener.Stop();

        void AcceptLoop()
        {
            while (true)
            {
                TcpClient c;
                try { c = m_listener.AcceptTcpClient(); } catch { return; }
                new Thread(() => { try { new TdsSession(this, c.GetStream()).Run(); } catch (IOException) { } catch (ObjectDisposedException) { } finally { c.Close(); } }) { IsBackground = true }.Start();
            }
        }

        public static void Main(string[] args)
        {
            var s = new TdsServer(int.Parse(args[0]), args[1]);
            for (int i = 2; i + 1 < args.Length; i += 2) s.Seed(args[i], args[i + 1]);
            Console.WriteLine("SQL Server stand-in on 127.0.0.1," + s.Port + " over " + args[1]);
            Thread.Sleep(Timeout.Infinite);
        }
    }

    class TdsSession
    {
        readonly TdsServer m_server;
        readonly Stream m_s;
        SqliteConnection m_db;
        SqliteTransaction m_tran;
        int m_packetSize = 4096;
        readonly MemoryStream m_out = new MemoryStream();
        BinaryWriter W;

        public TdsSession(TdsServer server, Stream s) { m_server = server; m_s = s; W = new BinaryWriter(m_out, Encoding.Unicode); }

        public void Run()
        {
            while (true)
            {
                int type; byte[] msg = ReadMessage(out type);
                if (msg == null) return;
                try
                {
                    switch (type)
                    {
                        case 0x12: PreLogin(); break;
                        // Login never checks the user name or password in the LOGIN7 message, so
                        // any credentials are accepted, unlike SQL Server, which rejects a login
                        // that fails authentication.
                        case 0x10: if (!Login(msg)) { Flush(); return; } break;
                        case 0x01: Batch(msg); break;
                        case 0x03: Rpc(msg); break;
                        case 0x0E: TransactionRequest(msg); break;
                        case 0x06: Done(0x20, 0, 0); break;
                        default: throw new NotSupportedException("TDS packet type " + type);
                    }
                }
                catch (Exception ex) { Error(ex.Message); Done(0x02, 0, 0); }
                Flush();
            }
        }

        byte[] ReadMessage(out int type)
        {
            var ms = new MemoryStream(); type = 0;
            var h = new byte[8];
            while (true)
            {
                if (!ReadFull(h)) return null;
                type = h[0];
                var body = new byte[((h[2] << 8) | h[3]) - 8];
                if (!ReadFull(body)) return null;
                ms.Write(body, 0, body.Length);
                if ((h[1] & 1) != 0) return ms.ToArray();
            }
        }

        bool ReadFull(byte[] b)
        {
            for (int n = 0; n < b.Length;) { int r = m_s.Read(b, n, b.Length - n); if (r <= 0) return false; n += r; }
            return true;
        }

        // The written tokens go out as reply packets (type 4) of the agreed size.
        void Flush()
        {
            var data = m_out.ToArray(); m_out.SetLength(0);
            int max = m_packetSize - 8, pos = 0; byte id = 1;
            do
            {
                int n = Math.Min(max, data.Length - pos);
                var p = new byte[n + 8];
                p[0] = 4; p[1] = (byte)(pos + n >= data.Length ? 1 : 0); p[2] = (byte)((n + 8) >> 8); p[3] = (byte)(n + 8); p[6] = id++;
                Buffer.BlockCopy(data, pos, p, 8, n);
                m_s.Write(p, 0, p.Length);
                pos += n;
            } while (pos < data.Length);
            m_s.Flush();
        }

        void PreLogin()
        {
            // VERSION, ENCRYPTION (not supported), INSTOPT, THREADID, MARS, then the terminator.
            byte[][] opts = { new byte[] { 16, 0, 0, 0, 0, 0 }, new byte[] { 2 }, new byte[] { 0 }, new byte[4], new byte[] { 0 } };
            int off = opts.Length * 5 + 1;
            for (int i = 0; i < opts.Length; i++) { W.Write((byte)i); W.Write(BE16(off)); W.Write(BE16(opts[i].Length)); off += opts[i].Length; }
            W.Write((byte)0xFF);
            foreach (var o in opts) W.Write(o);
        }

        static byte[] BE16(int v) => new[] { (byte)(v >> 8), (byte)v };

        bool Login(byte[] m)
        {
            m_packetSize = Math.Max(512, BitConverter.ToInt32(m, 8));
            string Field(int at) => Encoding.Unicode.GetString(m, BitConverter.ToUInt16(m, at), BitConverter.ToUInt16(m, at + 2) * 2);
            string database = Field(68);
            // An empty Initial Catalog always means master here, whereas SQL Server uses the
            // login's default database.
            if (database == "") database = "master";
            var file = m_server.DbFile(database);
            if (!File.Exists(file))
            {
                Error("Cannot open database \"" + database + "\" requested by the login. The login failed.", 4060);
                Done(0x02, 0, 0);
                return false;
            }
            m_db = new SqliteConnection("Data Source=" + file);
            m_db.Open();
            TsqlToSqlite.AddFunctions(m_db);
            // The folder's other databases are attached under their names, for the SQL that names them (db.schema.name).
            foreach (var other in Directory.GetFiles(Path.GetDirectoryName(file), "*.db3").Where(f => f != file))
                using (var cmd = m_db.CreateCommand()) { cmd.CommandText = "ATTACH DATABASE @f AS \"" + Path.GetFileNameWithoutExtension(other) + "\""; cmd.Parameters.AddWithValue("@f", other); cmd.ExecuteNonQuery(); }
            EnvChange(1, database, "master");
            EnvChange(4, m_packetSize.ToString(), "4096");
            EnvBytes(7, TdsValues.Collation, new byte[0]);
            var ack = new MemoryStream(); var a = new BinaryWriter(ack, Encoding.Unicode);
            a.Write((byte)1); a.Write(new byte[] { 0x74, 0, 0, 4 }); BVarChar(a, "Microsoft SQL Server"); a.Write(new byte[] { 16, 0, 0, 0 });
            W.Write((byte)0xAD); W.Write((ushort)ack.Length); W.Write(ack.ToArray());
            Done(0, 0, 0);
            return true;
        }

        static void BVarChar(BinaryWriter w, string s) { w.Write((byte)s.Length); w.Write(Encoding.Unicode.GetBytes(s)); }

        void EnvChange(byte type, string newValue, string oldValue)
        {
            var ms = new MemoryStream(); var w = new BinaryWriter(ms);
            w.Write(type); BVarChar(w, newValue); BVarChar(w, oldValue);
            W.Write((byte)0xE3); W.Write((ushort)ms.Length); W.Write(ms.ToArray());
        }

        void Error(string text, int number = 50000)
        {
            var ms = new MemoryStream(); var w = new BinaryWriter(ms);
            w.Write(number); w.Write((byte)1); w.Write((byte)16);
            w.Write((ushort)text.Length); w.Write(Encoding.Unicode.GetBytes(text));
            BVarChar(w, "localhost"); BVarChar(w, ""); w.Write(1);
            W.Write((byte)0xAA); W.Write((ushort)ms.Length); W.Write(ms.ToArray());
        }

        void Done(ushort status, ushort curCmd, long rows, byte token = 0xFD)
        {
            W.Write(token); W.Write(status); W.Write(curCmd); W.Write(rows);
        }

        // ALL_HEADERS comes first in a batch, RPC or transaction request: its total length covers itself.
        static int SkipHeaders(byte[] m) => BitConverter.ToInt32(m, 0);

        void Batch(byte[] m)
        {
            int p = SkipHeaders(m);
            Execute(Encoding.Unicode.GetString(m, p, m.Length - p), new Dictionary<string, object>(), null);
            Done(0x10, 0, m_lastChanges);
        }

        long m_lastChanges;

        // Runs the SQL; each result set goes out (COLMETADATA, ROWs, DONE), except columns named "@x", which set outputs.
        void Execute(string tsql, Dictionary<string, object> pars, Dictionary<string, object> outputs)
        {
            string sql = TsqlToSqlite.Translate(tsql);
            m_lastChanges = 0;
            if (sql.Trim().Trim(';').Trim() == "") return;
            using (var cmd = m_db.CreateCommand())
            {
                cmd.CommandText = sql; cmd.Transaction = m_tran;
                foreach (var kv in pars)
                {
                    // Named as the SQL spells it: SQL Server's parameter names ignore case, SQLite's do not.
                    var used = System.Text.RegularExpressions.Regex.Match(sql, "@" + kv.Key.TrimStart('@') + "\\b", System.Text.RegularExpressions.RegexOptions.IgnoreCase);
                    if (used.Success) cmd.Parameters.AddWithValue(used.Value, kv.Value ?? DBNull.Value);
                }
                using (var r = cmd.ExecuteReader())
                {
                    do
                    {
                        if (r.FieldCount == 0) continue;
                        var rows = new List<object[]>();
                        while (r.Read()) { var v = new object[r.FieldCount]; r.GetValues(v); rows.Add(v); }
                        var names = Enumerable.Range(0, r.FieldCount).Select(r.GetName).ToArray();
                        if (names.Any(n => n.StartsWith("@")))
                        {
                            if (outputs != null && rows.Count > 0) for (int i = 0; i < names.Length; i++) outputs[names[i].TrimStart('@')] = rows[0][i];
                            continue;
                        }
                        var types = Enumerable.Range(0, r.FieldCount).Select(i => TdsValues.ColumnType(SafeDeclType(r, i), rows.Select(x => x[i]))).ToArray();
                        TdsValues.WriteResult(W, names, types, rows);
                        Done(0x11, 0xC1, rows.Count);
                    } while (r.NextResult());
                    m_lastChanges = Math.Max(r.RecordsAffected, 0);
                }
            }
        }

        static string SafeDeclType(SqliteDataReader r, int i) { try { return r.GetDataTypeName(i); } catch { return ""; } }

        void Rpc(byte[] m)
        {
            int p = SkipHeaders(m);
            int nameLen = BitConverter.ToUInt16(m, p); p += 2;
            string proc;
            // Of the well-known procedure IDs only 10 (sp_executesql) is recognised. Others, such
            // as sp_prepexec, become a name like "proc 13" that is not found in sys_procedures, so
            // the call fails, unlike SQL Server, which runs them.
            if (nameLen == 0xFFFF) { proc = BitConverter.ToUInt16(m, p) == 10 ? "sp_executesql" : "proc " + BitConverter.ToUInt16(m, p); p += 2; }
            else { proc = Encoding.Unicode.GetString(m, p, nameLen * 2); p += nameLen * 2; }
            p += 2;
            var pars = new List<(string name, bool output, object value, byte[] typeInfo)>();
            while (p < m.Length && m[p] != 0x80 && m[p] != 0xFF)
            {
                int nl = m[p++]; string name = Encoding.Unicode.GetString(m, p, nl * 2); p += nl * 2;
                bool output = (m[p++] & 1) != 0;
                int t0 = p;
                object v = TdsValues.ReadParam(m, ref p, out int valueAt);
                pars.Add((name, output, v, m.Skip(t0).Take(valueAt - t0).ToArray()));
            }
            proc = System.Text.RegularExpressions.Regex.Replace(proc, @"[\[\]]", "");
            proc = proc.Substring(proc.LastIndexOf('.') + 1);
            var values = new Dictionary<string, object>(StringComparer.OrdinalIgnoreCase);
            var outputs = new Dictionary<string, object>(StringComparer.OrdinalIgnoreCase);
            if (proc.Equals("sp_executesql", StringComparison.OrdinalIgnoreCase))
            {
                foreach (var x in pars.Skip(2)) values[x.name] = x.value;
                Execute((string)pars[0].value, values, outputs);
                Done(0x10, 0, m_lastChanges);
            }
            else
            {
                foreach (var x in pars) values[x.name] = x.value;
                string body;
                using (var cmd = m_db.CreateCommand())
                {
                    cmd.CommandText = "SELECT body FROM sys_procedures WHERE name = @n COLLATE NOCASE"; cmd.Transaction = m_tran;
                    cmd.Parameters.AddWithValue("@n", proc);
                    body = cmd.ExecuteScalar() as string;
                }
                if (body == null) throw new InvalidOperationException("Could not find stored procedure '" + proc + "'.");
                Execute(body, values, outputs);
                Done(0x10, 0xC6, m_lastChanges, 0xFF);
                int ord = 0;
                foreach (var x in pars)
                {
                    ord++;
                    if (!x.output) continue;
                    outputs.TryGetValue(x.name.TrimStart('@'), out object v);
                    TdsValues.WriteReturnValue(W, ord, x.name, x.typeInfo, v ?? values[x.name]);
                }
                // The return status is always 0, whereas SQL Server sends the value the procedure
                // returned.
                W.Write((byte)0x79); W.Write(0);
                Done(0, 0xC6, 0, 0xFE);
            }
        }

        void TransactionRequest(byte[] m)
        {
            int p = SkipHeaders(m);
            // Only begin, commit and rollback are handled. Any other request type, such as a save
            // point, does nothing but still gets a success DONE, unlike SQL Server, which acts on
            // it.
            switch (BitConverter.ToUInt16(m, p))
            {
                // The transaction descriptor is always 1, and a second begin replaces m_tran
                // without nesting, unlike SQL Server, which counts nested transactions.
                case 5: m_tran = m_db.BeginTransaction(); EnvBytes(8, new byte[] { 1, 0, 0, 0, 0, 0, 0, 0 }, new byte[0]); break;
                case 7: m_tran?.Commit(); m_tran = null; EnvBytes(9, new byte[0], new byte[] { 1, 0, 0, 0, 0, 0, 0, 0 }); break;
                case 8: m_tran?.Rollback(); m_tran = null; EnvBytes(10, new byte[0], new byte[] { 1, 0, 0, 0, 0, 0, 0, 0 }); break;
            }
            Done(0, 0, 0);
        }

        void EnvBytes(byte type, byte[] newValue, byte[] oldValue)
        {
            W.Write((byte)0xE3); W.Write((ushort)(3 + newValue.Length + oldValue.Length));
            W.Write(type); W.Write((byte)newValue.Length); W.Write(newValue); W.Write((byte)oldValue.Length); W.Write(oldValue);
        }
    }
}
