// Stand-in for SQL Server, which can't be had on this machine: a small TDS 7.4 server on the loopback
// addresses, port 1433, that hands each SQL batch to SQLite. A database is <name>.db in the data folder
// named on the command line (master by default, created on first use); at start each <name>.sql there
// whose database doesn't exist yet is loaded into it. Any SQL login is accepted; Windows authentication
// can't work on this machine. sys.databases, sys.objects, SCHEMA_NAME, the [dbo] qualifier and T-SQL's +
// joining strings are mapped onto SQLite; everything else is SQLite's own SQL.
using System.Net;
using System.Net.Sockets;
using System.Text;
using System.Text.RegularExpressions;
using Microsoft.Data.Sqlite;

var folder = Path.GetFullPath(args.Length > 0 ? args[0] : "data");
foreach (var script in Directory.GetFiles(folder, "*.sql"))
{
    if (File.Exists(Path.ChangeExtension(script, ".db"))) continue;
    using var db = Tds.Open(folder, Path.GetFileNameWithoutExtension(script));
    using var load = db.CreateCommand();
    load.CommandText = File.ReadAllText(script);
    load.ExecuteNonQuery();
}
var listeners = new[] { IPAddress.Loopback, IPAddress.IPv6Loopback }.Select(a => new TcpListener(a, 1433)).ToList();
listeners.ForEach(l => l.Start());
Console.WriteLine($"SQL Server stand-in on port 1433, databases in {folder}");
await Task.WhenAll(listeners.Select(async l =>
{
    while (true)
    {
        var client = await l.AcceptTcpClientAsync();
        _ = Task.Run(() => Tds.Serve(client, folder));
    }
}));

static class Tds
{
    public static SqliteConnection Open(string folder, string database)
    {
        var db = new SqliteConnection(new SqliteConnectionStringBuilder { DataSource = Path.Combine(folder, database + ".db"), Pooling = false }.ToString());
        db.Open();
        // Only schema id 1 gives dbo, as in SQL Server; every other id gives null here, where SQL
        // Server names schemas such as sys.
        db.CreateFunction("SCHEMA_NAME", (long id) => id == 1 ? "dbo" : null);
        using var sys = db.CreateCommand();
        sys.CommandText = "attach ':memory:' as sys; create table sys.databases(name text); create table sys.objects(name text, schema_id int, type text)";
        sys.ExecuteNonQuery();
        return db;
    }

    public static void Serve(TcpClient client, string folder)
    {
        SqliteConnection db = null;
        using var stream = client.GetStream();
        try
        {
            for (var (type, body) = Read(stream); body != null; (type, body) = Read(stream))
            {
                var reply = new BinaryWriter(new MemoryStream(), Encoding.Unicode);
                switch (type)
                {
                    case 0x12: // PRELOGIN: version 16.0, no encryption, no instance, no MARS
                        reply.Write(new byte[] { 0, 0, 21, 0, 6, 1, 0, 27, 0, 1, 2, 0, 28, 0, 1, 4, 0, 29, 0, 1, 0xFF, 16, 0, 0, 0, 0, 0, 2, 0, 0 });
                        break;
                    case 0x10: // LOGIN7
                        db = Login(body, folder, reply);
                        break;
                    case 0x01: // SQL batch, after its ALL_HEADERS
                        int headers = BitConverter.ToInt32(body, 0);
                        Batch(db, folder, Encoding.Unicode.GetString(body, headers, body.Length - headers), reply);
                        break;
                    case 0x06: // attention
                        Done(reply, 0x20, 0);
                        break;
                    default:
                        Error(reply, 0, $"The stand-in does not take TDS messages of type {type}.");
                        break;
                }
                Send(stream, ((MemoryStream)reply.BaseStream).ToArray());
                if (type == 0x10 && db == null) break;
            }
        }
        catch (IOException) { }
        finally
        {
            db?.Dispose();
            client.Dispose();
        }
    }

    static SqliteConnection Login(byte[] body, string folder, BinaryWriter reply)
    {
        string Field(int at) => Encoding.Unicode.GetString(body, BitConverter.ToUInt16(body, at), BitConverter.ToUInt16(body, at + 2) * 2);
        if ((body[25] & 0x80) != 0)
        {
            Error(reply, 18456, "Login failed. Windows authentication can't work on this machine; use SQL Server Authentication.");
            return null;
        }
        var database = Field(68) == "" ? "master" : Field(68);
        // A name of word characters with no file yet gets a new empty database from Open, where
        // SQL Server answers with this same 4060 error.
        if (!Regex.IsMatch(database, @"^\w+$"))
        {
            Error(reply, 4060, $"Cannot open database \"{database}\" requested by the login.");
            return null;
        }
        var db = Open(folder, database);
        reply.Write((byte)0xE3); // ENVCHANGE: database
        reply.Write((ushort)(3 + 2 * database.Length));
        reply.Write((byte)1);
        BVarChar(reply, database);
        reply.Write((byte)0);
        reply.Write((byte)0xAD); // LOGINACK: T-SQL, the client's TDS version, program name and version 16.0
        reply.Write((ushort)(1 + 4 + 1 + 2 * "SQL Server".Length + 4));
        reply.Write((byte)1);
        reply.Write(body.Skip(4).Take(4).Reverse().ToArray());
        BVarChar(reply, "SQL Server");
        reply.Write(new byte[] { 16, 0, 0, 0 });
        Done(reply, 0, 0);
        return db;
    }

    static void Batch(SqliteConnection db, string folder, string sql, BinaryWriter reply)
    {
        try
        {
            using var cmd = db.CreateCommand();
            cmd.CommandText = "delete from sys.databases; delete from sys.objects; " +
                "insert into sys.objects select name, 1, 'U' from main.sqlite_master where type = 'table' and name not like 'sqlite%'";
            cmd.ExecuteNonQuery();
            cmd.CommandText = "insert into sys.databases values ($name)";
            var name = cmd.Parameters.Add("$name", SqliteType.Text);
            // Only .db files in the folder are listed, unlike SQL Server, whose sys.databases
            // always includes system databases such as tempdb.
            foreach (var file in Directory.GetFiles(folder, "*.db"))
            {
                name.Value = Path.GetFileNameWithoutExtension(file);
                cmd.ExecuteNonQuery();
            }
            cmd.Parameters.Clear();
            cmd.CommandText = Translate(sql);
            using var reader = cmd.ExecuteReader();
            var results = new List<(string[] Names, List<object[]> Rows)>();
            do
            {
                if (reader.FieldCount == 0) continue;
                var rows = new List<object[]>();
                while (reader.Read())
                {
                    var values = new object[reader.FieldCount];
                    reader.GetValues(values);
                    rows.Add(values);
                }
                results.Add((Enumerable.Range(0, reader.FieldCount).Select(reader.GetName).ToArray(), rows));
            } while (reader.NextResult());
            foreach (var (names, rows) in results)
            {
                Results(reply, names, rows);
                Done(reply, results.Last().Rows == rows ? 0x10 : 0x11, rows.Count);
            }
            if (results.Count == 0) Done(reply, 0x10, Math.Max(0, reader.RecordsAffected));
        }
        catch (SqliteException e)
        {
            // Every SQLite failure goes out as error 50000 with class 16 and SQLite's own message,
            // unlike SQL Server, which gives each kind of error its own number and severity.
            Error(reply, 50000, e.Message);
        }
    }

    /// <summary>
    /// Outside string literals: drops the [dbo] qualifier, which names the current database, and turns
    /// a + beside a string literal into SQLite's ||.
    /// </summary>
    static string Translate(string sql)
    {
        var parts = Regex.Split(sql, "('(?:[^']|'')*')");
        for (int i = 0; i < parts.Length; i += 2)
        {
            parts[i] = Regex.Replace(parts[i], @"\[?\bdbo\]?\.", "", RegexOptions.IgnoreCase);
            // Only a + next to a quoted literal becomes ||, so a + between two text columns stays
            // SQLite's numeric addition, where T-SQL would join the strings.
            if (i > 0) parts[i] = Regex.Replace(parts[i], @"^\s*\+", " ||");
            if (i < parts.Length - 1) parts[i] = Regex.Replace(parts[i], @"\+\s*$", "|| ");
        }
        return string.Concat(parts);
    }

    /// <summary>COLMETADATA and ROWs: a column whose values are all integers goes out as bigint, all
    /// numbers as float, anything else as nvarchar.</summary>
    static void Results(BinaryWriter reply, string[] names, List<object[]> rows)
    {
        var types = names.Select((_, c) =>
        {
            var values = rows.Select(r => r[c]).Where(v => v is not DBNull).ToList();
            return values.Count > 0 && values.All(v => v is long) ? 0x26 : values.Count > 0 && values.All(v => v is long or double) ? 0x6D : 0xE7;
        }).ToArray();
        reply.Write((byte)0x81);
        reply.Write((ushort)names.Length);
        for (int c = 0; c < names.Length; c++)
        {
            reply.Write(0);
            reply.Write((ushort)1); // nullable
            reply.Write((byte)types[c]);
            if (types[c] == 0xE7) reply.Write(new byte[] { 0x40, 0x1F, 0x09, 0x04, 0xD0, 0x00, 0x34 }); // 8000 bytes, Latin1_General_CI_AS
            else reply.Write((byte)8);
            BVarChar(reply, names[c]);
        }
        foreach (var row in rows)
        {
            reply.Write((byte)0xD1);
            for (int c = 0; c < names.Length; c++)
            {
                if (row[c] is DBNull) reply.Write(types[c] == 0xE7 ? new byte[] { 0xFF, 0xFF } : new byte[] { 0 });
                else if (types[c] == 0x26) { reply.Write((byte)8); reply.Write((long)row[c]); }
                else if (types[c] == 0x6D) { reply.Write((byte)8); reply.Write(Convert.ToDouble(row[c])); }
                else
                {
                    // A blob goes out as hexadecimal text in an nvarchar column, unlike SQL
                    // Server, which sends binary data as varbinary.
                    var text = row[c] is byte[] bytes ? Convert.ToHexString(bytes) : Convert.ToString(row[c], System.Globalization.CultureInfo.InvariantCulture);
                    reply.Write((ushort)(2 * text.Length));
                    reply.Write(Encoding.Unicode.GetBytes(text));
                }
            }
        }
    }

    static void Error(BinaryWriter reply, int number, string message)
    {
        reply.Write((byte)0xAA);
        reply.Write((ushort)(4 + 1 + 1 + 2 + 2 * message.Length + 1 + 2 * "localhost".Length + 1 + 4));
        reply.Write(number);
        reply.Write((byte)1); // state
        reply.Write((byte)16); // class
        reply.Write((ushort)message.Length);
        reply.Write(Encoding.Unicode.GetBytes(message));
        BVarChar(reply, "localhost");
        BVarChar(reply, "");
        reply.Write(1); // line
        Done(reply, 0x02, 0);
    }

    static void Done(BinaryWriter reply, int status, long count)
    {
        reply.Write((byte)0xFD);
        reply.Write((ushort)status);
        reply.Write((ushort)0xC1);
        reply.Write(count);
    }

    static void BVarChar(BinaryWriter w, string s)
    {
        w.Write((byte)s.Length);
        w.Write(Encoding.Unicode.GetBytes(s));
    }

    /// <summary>One message: its type and the packets' bodies joined, or a null body at end of stream.</summary>
    static (byte Type, byte[] Body) Read(Stream stream)
    {
        var body = new MemoryStream();
        var header = new byte[8];
        do
        {
            if (!Fill(stream, header)) return (0, null);
            var data = new byte[(header[2] << 8 | header[3]) - 8];
            if (!Fill(stream, data)) return (0, null);
            body.Write(data);
        } while ((header[1] & 1) == 0);
        return (header[0], body.ToArray());
    }

    static bool Fill(Stream stream, byte[] buffer)
    {
        for (int read = 0, n; read < buffer.Length; read += n)
            if ((n = stream.Read(buffer, read, buffer.Length - read)) == 0) return false;
        return true;
    }

    /// <summary>Sends a reply as tabular-result packets of at most 4096 bytes.</summary>
    static void Send(Stream stream, byte[] payload)
    {
        byte id = 1;
        for (int at = 0; at < payload.Length || at == 0; at += 4088)
        {
            int size = Math.Min(4088, payload.Length - at);
            bool last = at + size >= payload.Length;
            stream.Write(new byte[] { 4, (byte)(last ? 1 : 0), (byte)((size + 8) >> 8), (byte)(size + 8), 0, 0, id++, 0 });
            stream.Write(payload, at, size);
            if (last) break;
        }
    }
}
