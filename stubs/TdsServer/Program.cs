// Stand-in for SQL Server: a small server that speaks the part of the TDS 7.4 protocol (MS-TDS)
// that System.Data.SqlClient uses, and hands every statement to PostgreSQL through Npgsql.
// Usage: TdsServer PORT "POSTGRESQL CONNECTION STRING"
// It answers PRELOGIN without encryption, takes any SQL login, runs SQL batches and RPC requests
// (a stored procedure by name, or sp_executesql), and rewrites only the T-SQL forms that the
// program issues: EXEC name args and a procedure call become a call of the PostgreSQL function,
// and TOP n or TOP (@name) becomes LIMIT n or LIMIT @name.
using System;
using System.Collections.Generic;
using System.IO;
using System.Net;
using System.Net.Sockets;
using System.Text;
using System.Text.RegularExpressions;
using System.Threading.Tasks;
using Npgsql;
using NpgsqlTypes;

/// <summary>
/// Listens on the loopback port from the first argument and runs each accepted connection as a
/// Session on its own task, so clients are served concurrently while each Session reads, answers
/// and executes one message at a time. A Session joins packets into messages, dispatches on the
/// packet type, and answers with token streams built by TokenWriter, while TdsReader turns RPC
/// parameters into NpgsqlParameters. Each Session owns one PostgreSQL connection, which it opens on
/// LOGIN7. Unlike SQL Server, it offers no encryption and checks no credentials. Every PostgreSQL
/// error is reported with the fixed error number 50000.
/// </summary>
class TdsServer
{
    static string pgConnectionString;

    static void Main(string[] args)
    {
        pgConnectionString = args[1];
        var listener = new TcpListener(IPAddress.Loopback, int.Parse(args[0]));
        listener.Start();
        Console.WriteLine("TDS stand-in listening on 127.0.0.1:" + args[0]);
        while (true)
        {
            var client = listener.AcceptTcpClient();
            Task.Run(() =>
            {
                try { new Session(client.GetStream(), pgConnectionString).Run(); }
                catch (Exception e) when (e is IOException || e is EndOfStreamException) { }
                catch (Exception e) { Console.Error.WriteLine(e); }
                finally { client.Close(); }
            });
        }
    }
}

class Session
{
    const byte Batch = 0x01, Rpc = 0x03, Attention = 0x06, Login7 = 0x10, PreLogin = 0x12;
    readonly Stream stream;
    readonly NpgsqlConnection pg;
    int packetSize = 4096;

    public Session(Stream stream, string connectionString)
    {
        this.stream = stream;
        pg = new NpgsqlConnection(connectionString);
    }

    public void Run()
    {
        using (pg)
        {
            while (true)
            {
                byte type;
                byte[] message = ReadMessage(out type);
                if (message == null) return;
                switch (type)
                {
                    case PreLogin: SendPreLogin(); break;
                    // Any LOGIN7 is accepted without reading the user name or password, whereas
                    // SQL Server authenticates the login and rejects a bad one.
                    case Login7: pg.Open(); SendLoginAck(); break;
                    case Batch: Execute(Translate(Ucs2(message, AllHeadersLength(message))), new List<NpgsqlParameter>(), false); break;
                    case Rpc: RunRpc(message); break;
                    // Only acknowledges the attention with DONE status 0x20 and cancels nothing,
                    // unlike SQL Server, which stops the running request. Here the previous
                    // request has already finished, because messages are handled one after
                    // another.
                    case Attention: Send(new TokenWriter().Done(0xFD, 0x20, 0)); break;
                }
            }
        }
    }

    // Reads the packets of one message and joins their payloads.
    byte[] ReadMessage(out byte type)
    {
        var payload = new MemoryStream();
        type = 0;
        var header = new byte[8];
        while (true)
        {
            if (!ReadFully(header)) return null;
            type = header[0];
            var body = new byte[(header[2] << 8 | header[3]) - 8];
            if (!ReadFully(body)) return null;
            payload.Write(body, 0, body.Length);
            if ((header[1] & 0x01) != 0) return payload.ToArray();
        }
    }

    bool ReadFully(byte[] buffer)
    {
        int read = 0;
        while (read < buffer.Length)
        {
            int n = stream.Read(buffer, read, buffer.Length - read);
            if (n == 0) return false;
            read += n;
        }
        return true;
    }

    // Sends a tabular response, split into packets of the negotiated size.
    void Send(TokenWriter w, byte type = 0x04)
    {
        byte[] data = w.ToArray();
        int offset = 0, packetId = 1;
        do
        {
            int size = Math.Min(packetSize - 8, data.Length - offset);
            bool last = offset + size == data.Length;
            var packet = new byte[size + 8];
            packet[0] = type;
            packet[1] = (byte)(last ? 1 : 0);
            packet[2] = (byte)((size + 8) >> 8);
            packet[3] = (byte)(size + 8);
            packet[6] = (byte)packetId++;
            Buffer.BlockCopy(data, offset, packet, 8, size);
            stream.Write(packet, 0, packet.Length);
            offset += size;
        } while (offset < data.Length);
        stream.Flush();
    }

    void SendPreLogin()
    {
        // Options: VERSION, ENCRYPTION (2: not supported), INSTOPT, THREADID, MARS, terminator.
        var w = new TokenWriter();
        byte[][] options = { new byte[] { 15, 0, 0x07, 0xD0, 0, 0 }, new byte[] { 2 }, new byte[] { 0 }, new byte[0], new byte[] { 0 } };
        int offset = options.Length * 5 + 1;
        for (int i = 0; i < options.Length; i++)
        {
            w.Byte((byte)i).UShortBE(offset).UShortBE(options[i].Length);
            offset += options[i].Length;
        }
        w.Byte(0xFF);
        foreach (var o in options) w.Bytes(o);
        Send(w);
    }

    void SendLoginAck()
    {
        var w = new TokenWriter();
        w.EnvChange(1, Encoding.Unicode.GetBytes(pg.Database), true);
        w.EnvChange(7, new byte[] { 0x09, 0x04, 0xD0, 0x00, 0x34 }, false);
        w.EnvChange(4, Encoding.Unicode.GetBytes(packetSize.ToString()), true);
        byte[] name = Encoding.Unicode.GetBytes("TdsServer");
        w.Byte(0xAD).UShort(1 + 4 + 1 + name.Length + 4).Byte(1).Bytes(new byte[] { 0x74, 0, 0, 4 })
         .Byte((byte)(name.Length / 2)).Bytes(name).Bytes(new byte[] { 15, 0, 0, 0 });
        w.Done(0xFD, 0, 0);
        Send(w);
    }

    static int AllHeadersLength(byte[] m) { return BitConverter.ToInt32(m, 0); }

    static string Ucs2(byte[] m, int offset) { return Encoding.Unicode.GetString(m, offset, m.Length - offset); }

    void RunRpc(byte[] m)
    {
        var r = new TdsReader(m, AllHeadersLength(m));
        int nameLength = r.UShort();
        // A well-known procedure ID other than 10 gives an empty name here, whereas SQL Server
        // runs it, for example sp_prepare.
        string proc = nameLength == 0xFFFF ? (r.UShort() == 10 ? "sp_executesql" : "") : r.Chars(nameLength);
        r.UShort(); // option flags
        var parameters = new List<NpgsqlParameter>();
        while (!r.End)
        {
            string name = r.Chars(r.Byte());
            r.Byte(); // status flags
            parameters.Add(new NpgsqlParameter(name, r.Value()));
        }
        string sql;
        if (proc.Equals("sp_executesql", StringComparison.OrdinalIgnoreCase))
        {
            sql = Translate((string)parameters[0].Value);
            parameters.RemoveRange(0, Math.Min(2, parameters.Count));
        }
        else
        {
            var arguments = new List<string>();
            foreach (var p in parameters) arguments.Add(p.ParameterName.TrimStart('@').ToLowerInvariant() + " => " + p.ParameterName);
            sql = "SELECT * FROM " + proc + "(" + string.Join(", ", arguments) + ")";
        }
        Execute(sql, parameters, true);
    }

    /// <summary>
    /// The EXEC form is sent on unchanged as the argument list of a function call, and other T-SQL
    /// reaches PostgreSQL as it stands, whereas SQL Server runs T-SQL natively.
    /// </summary>
    static readonly Regex ExecForm = new Regex(@"^\s*exec(?:ute)?\s+([\w.]+)\s*(.*?)\s*;?\s*$", RegexOptions.IgnoreCase | RegexOptions.Singleline);
    static readonly Regex TopForm = new Regex(@"\btop\s+\(?(\d+|@\w+)\)?\s+", RegexOptions.IgnoreCase);

    // Rewrites the T-SQL forms that the program issues into PostgreSQL.
    public static string Translate(string sql)
    {
        Match exec = ExecForm.Match(sql);
        if (exec.Success) return "SELECT * FROM " + exec.Groups[1].Value + "(" + exec.Groups[2].Value + ")";
        Match top = TopForm.Match(sql);
        while (top.Success)
        {
            int end = sql.IndexOf(';', top.Index);
            if (end < 0) end = sql.Length;
            sql = sql.Substring(0, top.Index) + sql.Substring(top.Index + top.Length, end - top.Index - top.Length)
                + " LIMIT " + top.Groups[1].Value + sql.Substring(end);
            top = TopForm.Match(sql);
        }
        return sql;
    }

    void Execute(string sql, List<NpgsqlParameter> parameters, bool rpc)
    {
        var w = new TokenWriter();
        try
        {
            using (var cmd = new NpgsqlCommand(sql, pg))
            {
                foreach (var p in parameters)
                {
                    // Text goes as an untyped literal, so PostgreSQL reads it as the type it needs.
                    if (p.Value is string) p.NpgsqlDbType = NpgsqlDbType.Unknown;
                    cmd.Parameters.Add(p);
                }
                using (var reader = cmd.ExecuteReader())
                {
                    do
                    {
                        if (reader.FieldCount == 0) continue;
                        w.ColumnMetadata(reader);
                        int rows = 0;
                        while (reader.Read())
                        {
                            w.Row(reader);
                            rows++;
                        }
                        w.Done(rpc ? (byte)0xFF : (byte)0xFD, 0x11, rows);
                    } while (reader.NextResult());
                    int affected = Math.Max(reader.RecordsAffected, 0);
                    // The RETURNSTATUS is always 0 here, unlike SQL Server, which sends the
                    // procedure's own return value.
                    if (rpc) w.Byte(0x79).Int(0);
                    w.Done(rpc ? (byte)0xFE : (byte)0xFD, 0x10, affected);
                }
            }
        }
        catch (PostgresException e)
        {
            w = new TokenWriter();
            w.Error(e.MessageText);
            w.Done(rpc ? (byte)0xFE : (byte)0xFD, 0x02, 0);
        }
        Send(w);
    }
}

// Reads the values of RPC parameters, as TYPE_INFO followed by the value.
class TdsReader
{
    readonly byte[] m;
    int pos;
    public TdsReader(byte[] m, int pos) { this.m = m; this.pos = pos; }
    public bool End { get { return pos >= m.Length; } }
    public byte Byte() { return m[pos++]; }
    public int UShort() { pos += 2; return BitConverter.ToUInt16(m, pos - 2); }
    int Int() { pos += 4; return BitConverter.ToInt32(m, pos - 4); }
    byte[] Take(int n) { var b = new byte[n]; Buffer.BlockCopy(m, pos, b, 0, n); pos += n; return b; }
    public string Chars(int n) { return Encoding.Unicode.GetString(Take(n * 2)); }

    public object Value()
    {
        byte type = Byte();
        switch (type)
        {
            case 0x26: case 0x68: case 0x6D: case 0x6F: case 0x24:
                {
                    Byte();
                    int len = Byte();
                    if (len == 0) return DBNull.Value;
                    byte[] b = Take(len);
                    if (type == 0x68) return b[0] != 0;
                    if (type == 0x24) return new Guid(b);
                    if (type == 0x6D) return len == 4 ? BitConverter.ToSingle(b, 0) : BitConverter.ToDouble(b, 0);
                    if (type == 0x6F)
                        return new DateTime(1900, 1, 1).AddDays(BitConverter.ToInt32(b, 0)).AddMilliseconds(BitConverter.ToUInt32(b, 4) * 10 / 3.0);
                    if (len == 1) return (int)b[0];
                    if (len == 2) return (int)BitConverter.ToInt16(b, 0);
                    if (len == 4) return BitConverter.ToInt32(b, 0);
                    return BitConverter.ToInt64(b, 0);
                }
            case 0xE7: case 0xEF: case 0xA7: case 0xAF: case 0xA5: case 0xAD:
                {
                    bool text = type != 0xA5 && type != 0xAD;
                    int max = UShort();
                    if (text) Take(5);
                    byte[] b;
                    if (max == 0xFFFF) b = Plp();
                    else { int len = UShort(); b = len == 0xFFFF ? null : Take(len); }
                    if (b == null) return DBNull.Value;
                    if (!text) return b;
                    return type == 0xE7 || type == 0xEF ? Encoding.Unicode.GetString(b) : Encoding.Latin1.GetString(b);
                }
            default:
                throw new NotSupportedException("TDS type 0x" + type.ToString("X2"));
        }
    }

    byte[] Plp()
    {
        ulong total = BitConverter.ToUInt64(m, pos);
        pos += 8;
        if (total == ulong.MaxValue) return null;
        var data = new MemoryStream();
        for (int chunk = Int(); chunk != 0; chunk = Int()) data.Write(Take(chunk), 0, chunk);
        return data.ToArray();
    }
}

// Builds the tokens of a tabular response.
class TokenWriter
{
    readonly MemoryStream s = new MemoryStream();
    readonly List<Func<NpgsqlDataReader, int, byte[]>> columns = new List<Func<NpgsqlDataReader, int, byte[]>>();
    static readonly byte[] Collation = { 0x09, 0x04, 0xD0, 0x00, 0x34 };

    public byte[] ToArray() { return s.ToArray(); }
    public TokenWriter Byte(int b) { s.WriteByte((byte)b); return this; }
    public TokenWriter Bytes(byte[] b) { s.Write(b, 0, b.Length); return this; }
    public TokenWriter UShort(int v) { return Bytes(BitConverter.GetBytes((ushort)v)); }
    public TokenWriter UShortBE(int v) { return Byte(v >> 8).Byte(v); }
    public TokenWriter Int(int v) { return Bytes(BitConverter.GetBytes(v)); }
    TokenWriter BVarChar(string t) { return Byte(t.Length).Bytes(Encoding.Unicode.GetBytes(t)); }

    public TokenWriter EnvChange(int type, byte[] value, bool unicode)
    {
        int unit = unicode ? 2 : 1;
        return Byte(0xE3).UShort(3 + value.Length).Byte(type).Byte(value.Length / unit).Bytes(value).Byte(0);
    }

    public TokenWriter Done(byte token, int status, long rows)
    {
        return Byte(token).UShort(status).UShort(0xC1).Bytes(BitConverter.GetBytes(rows));
    }

    public TokenWriter Error(string message)
    {
        var body = new TokenWriter();
        // Error number 50000, state 1 and class 16 are fixed here, whereas SQL Server sends each
        // error's own number and severity.
        body.Int(50000).Byte(1).Byte(16).UShort(message.Length).Bytes(Encoding.Unicode.GetBytes(message))
            .BVarChar("TdsServer").BVarChar("").Int(1);
        byte[] b = body.ToArray();
        return Byte(0xAA).UShort(b.Length).Bytes(b);
    }

    // Column types: INTN, BITN, FLTN, DATETIMN, and nvarchar(max) and varbinary(max) as PLP.
    public void ColumnMetadata(NpgsqlDataReader reader)
    {
        columns.Clear();
        Byte(0x81).UShort(reader.FieldCount);
        for (int i = 0; i < reader.FieldCount; i++)
        {
            Type t = reader.GetFieldType(i);
            Int(0).UShort(0x0001);
            if (t == typeof(int) || t == typeof(short))
            {
                Byte(0x26).Byte(4);
                columns.Add((r, c) => BitConverter.GetBytes(Convert.ToInt32(r.GetValue(c))));
            }
            else if (t == typeof(long))
            {
                Byte(0x26).Byte(8);
                columns.Add((r, c) => BitConverter.GetBytes(r.GetInt64(c)));
            }
            else if (t == typeof(bool))
            {
                Byte(0x68).Byte(1);
                columns.Add((r, c) => new[] { (byte)(r.GetBoolean(c) ? 1 : 0) });
            }
            else if (t == typeof(double) || t == typeof(float) || t == typeof(decimal))
            {
                // A decimal is sent as an 8-byte float here, whereas SQL Server sends DECIMALN
                // with its precision and scale.
                Byte(0x6D).Byte(8);
                columns.Add((r, c) => BitConverter.GetBytes(Convert.ToDouble(r.GetValue(c))));
            }
            else if (t == typeof(DateTime))
            {
                Byte(0x6F).Byte(8);
                columns.Add((r, c) =>
                {
                    TimeSpan span = r.GetDateTime(c) - new DateTime(1900, 1, 1);
                    var b = new byte[8];
                    BitConverter.GetBytes((int)Math.Floor(span.TotalDays)).CopyTo(b, 0);
                    BitConverter.GetBytes((uint)Math.Round((span.TotalMilliseconds - Math.Floor(span.TotalDays) * 86400000) * 0.3)).CopyTo(b, 4);
                    return b;
                });
            }
            else if (t == typeof(byte[]))
            {
                Byte(0xA5).UShort(0xFFFF);
                columns.Add(null);
            }
            else
            {
                Byte(0xE7).UShort(0xFFFF).Bytes(Collation);
                columns.Add(null);
            }
            BVarChar(reader.GetName(i));
        }
    }

    public void Row(NpgsqlDataReader reader)
    {
        Byte(0xD1);
        for (int i = 0; i < columns.Count; i++)
        {
            bool isNull = reader.IsDBNull(i);
            if (columns[i] == null)
            {
                if (isNull) { Bytes(BitConverter.GetBytes(ulong.MaxValue)); continue; }
                object v = reader.GetValue(i);
                byte[] b = v as byte[] ?? Encoding.Unicode.GetBytes(Convert.ToString(v, System.Globalization.CultureInfo.InvariantCulture));
                Bytes(BitConverter.GetBytes((ulong)b.Length));
                if (b.Length > 0) Int(b.Length).Bytes(b);
                Int(0);
            }
            else if (isNull) Byte(0);
            else
            {
                byte[] b = columns[i](reader, i);
                Byte(b.Length).Bytes(b);
            }
        }
    }
}
