// Stand-in for Microsoft SQL Server: the TDS 7.4 side (pre-login, login, SQL batches, RPC with
// sp_executesql, transaction requests) as Mono's SqlClient speaks it. See shared/tds-notes.md.
using System.Numerics;
using System.Net.Sockets;
using System.Text;

namespace SqlServerStandIn;

class TdsConnection
{
    readonly TcpClient client;
    readonly NetworkStream net;
    Session session;
    byte packetId;

    public TdsConnection(TcpClient c) { client = c; net = c.GetStream(); }

    public void Run()
    {
        try
        {
            while (true)
            {
                var (type, msg) = ReadMessage();
                if (msg == null) break;
                var w = new TokenWriter();
                switch (type)
                {
                    case 0x12: SendPrelogin(); continue;
                    case 0x10: Login(msg, w); break;
                    case 0x01: Batch(msg, w); break;
                    case 0x03: Rpc(msg, w); break;
                    case 0x0E: Transaction(msg, w); break;
                    case 0x06: w.Done(0xFD, 0x20, 0, 0); break;
                    default: w.Error(0, $"unsupported TDS message {type:X2}"); w.Done(0xFD, 2, 0, 0); break;
                }
                Send(0x04, w.ToArray());
            }
        }
        catch (IOException) { }
        catch (Exception e) { Console.Error.WriteLine(e); }
        finally { session?.Dispose(); client.Close(); }
    }

    (byte, byte[]) ReadMessage()
    {
        var body = new MemoryStream();
        byte type = 0;
        var head = new byte[8];
        while (true)
        {
            if (!ReadFull(head, 8)) return (0, null);
            type = head[0];
            int len = head[2] << 8 | head[3];
            var part = new byte[len - 8];
            if (!ReadFull(part, part.Length)) return (0, null);
            body.Write(part);
            if ((head[1] & 0x01) != 0) return (type, body.ToArray());
        }
    }

    bool ReadFull(byte[] buf, int n)
    {
        int got = 0;
        while (got < n)
        {
            int r = net.Read(buf, got, n - got);
            if (r <= 0) return false;
            got += r;
        }
        return true;
    }

    void Send(byte type, byte[] data)
    {
        const int max = 4096 - 8;
        int off = 0;
        do
        {
            int n = Math.Min(max, data.Length - off);
            bool last = off + n >= data.Length;
            var p = new byte[n + 8];
            p[0] = type; p[1] = (byte)(last ? 1 : 0);
            p[2] = (byte)((n + 8) >> 8); p[3] = (byte)(n + 8);
            // The header's SPID bytes stay zero, and packets are cut at 4096 bytes whatever size
            // the client asked for; SQL Server fills in the SPID and uses the negotiated packet
            // size.
            p[6] = ++packetId;
            Array.Copy(data, off, p, 8, n);
            net.Write(p);
            off += n;
        } while (off < data.Length);
    }

    /// <summary>
    /// Encryption is always reported as not supported, so the login travels without TLS, unlike SQL
    /// Server, which encrypts at least the login packet when the client can.
    /// </summary>
    void SendPrelogin()
    {
        // VERSION, ENCRYPTION = not supported, INSTOPT, THREADID, MARS = off
        byte[][] opts = { new byte[] { 16, 0, 0x0F, 0xA0, 0, 0 }, new byte[] { 2 }, new byte[] { 0 }, new byte[4], new byte[] { 0 } };
        var ms = new MemoryStream();
        int offset = opts.Length * 5 + 1;
        for (int i = 0; i < opts.Length; i++)
        {
            ms.Write(new[] { (byte)i, (byte)(offset >> 8), (byte)offset, (byte)0, (byte)opts[i].Length });
            offset += opts[i].Length;
        }
        ms.WriteByte(0xFF);
        foreach (var o in opts) ms.Write(o);
        Send(0x04, ms.ToArray());
    }

    void Login(byte[] msg, TokenWriter w)
    {
        // User name and password are never read, so every login succeeds, unlike SQL Server, which
        // checks them and answers a failure with an error; an empty database name gives master,
        // and whether the database exists is not checked.
        int dbOff = BitConverter.ToUInt16(msg, 68), dbLen = BitConverter.ToUInt16(msg, 70);
        var db = dbLen > 0 ? Encoding.Unicode.GetString(msg, dbOff, dbLen * 2) : "master";
        session = new Session(db);
        w.EnvChange(1, Encoding.Unicode.GetBytes(db), true);
        w.EnvChange(7, new byte[] { 0x09, 0x04, 0xD0, 0x00, 0x34 }, false);
        var prog = Encoding.Unicode.GetBytes("Microsoft SQL Server");
        w.B(0xAD); w.U16(1 + 4 + 1 + prog.Length + 4); w.B(1);
        w.Bytes(new byte[] { 0x74, 0, 0, 0x04 });
        w.B((byte)(prog.Length / 2)); w.Bytes(prog);
        w.Bytes(new byte[] { 16, 0, 0x10, 0 });
        w.Done(0xFD, 0, 0, 0);
    }

    static int SkipHeaders(byte[] msg) => BitConverter.ToInt32(msg, 0);

    void Batch(byte[] msg, TokenWriter w)
    {
        int off = SkipHeaders(msg);
        var sql = Encoding.Unicode.GetString(msg, off, msg.Length - off);
        WriteResults(w, session.Execute(sql, null), false);
    }

    void Rpc(byte[] msg, TokenWriter w)
    {
        var r = new Reader(msg, SkipHeaders(msg));
        string proc;
        int nameLen = r.U16();
        // Of the numbered procedure IDs only sp_executesql is known; any other ID becomes the name
        // ?, where SQL Server runs the procedure that ID stands for.
        if (nameLen == 0xFFFF) proc = r.U16() == 10 ? "sp_executesql" : "?";
        else proc = r.Str(nameLen);
        r.U16(); // option flags
        var values = new List<(string, object)>();
        while (r.Pos < msg.Length)
        {
            var name = r.Str(r.B());
            // Parameter status flags are skipped, so output parameters never come back as
            // RETURNVALUE tokens, as they do from SQL Server.
            r.B(); // status flags
            values.Add((name, r.Value()));
        }
        List<Result> results;
        if (proc.Equals("sp_executesql", StringComparison.OrdinalIgnoreCase))
        {
            var ps = new Dictionary<string, object>(StringComparer.OrdinalIgnoreCase);
            foreach (var (n, v) in values.Skip(2)) ps[n] = v;
            results = session.Execute((string)values[0].Item2, ps);
        }
        else
        {
            var args = string.Join(", ", values.Select(v => Session.Literal(v.Item2)));
            results = session.Execute($"EXEC {proc} {args}", null);
        }
        WriteResults(w, results, true);
    }

    void Transaction(byte[] msg, TokenWriter w)
    {
        int off = SkipHeaders(msg);
        int kind = BitConverter.ToUInt16(msg, off);
        var id = BitConverter.GetBytes(DateTime.UtcNow.Ticks);
        try
        {
            // Only begin, commit and rollback act; any other request kind, such as a savepoint,
            // gets a success DONE with nothing done.
            if (kind == 5) { session.Begin(); w.EnvChange(8, id, false, true); }
            else if (kind == 7) { session.Commit(); w.EnvChange(9, null, false, true); }
            else if (kind == 8) { session.Rollback(); w.EnvChange(10, null, false, true); }
            w.Done(0xFD, 0, 0, 0);
        }
        catch (Exception e) { w.Error(3902, e.Message); w.Done(0xFD, 2, 0, 0); }
    }

    static void WriteResults(TokenWriter w, List<Result> results, bool rpc)
    {
        byte done = rpc ? (byte)0xFF : (byte)0xFD;
        bool failed = false;
        for (int i = 0; i < results.Count; i++)
        {
            var res = results[i];
            ushort more = (ushort)(rpc || i < results.Count - 1 ? 1 : 0);
            if (res.Error != null)
            {
                w.Error(res.ErrorNumber, res.Error);
                w.Done(done, (ushort)(2 | more), 0, 0);
                failed = true;
            }
            else if (res.Columns != null)
            {
                w.Metadata(res.Columns);
                foreach (var row in res.Rows) w.Row(res.Columns, row);
                // A SELECT's DONE carries no row count, unlike SQL Server, which sets the count
                // bit and the number of rows unless NOCOUNT is on.
                w.Done(done, more, 0xC1, 0);
            }
            else if (res.Count >= 0) w.Done(done, (ushort)(0x10 | more), 0xC3, res.Count);
            else w.Done(done, more, 0, 0);
        }
        if (rpc)
        {
            w.B(0x79); w.I32(failed ? 1 : 0);
            w.Done(0xFE, (ushort)(failed ? 2 : 0), 0, 0);
        }
        else if (results.Count == 0) w.Done(0xFD, 0, 0, 0);
    }

    // Reads RPC parameter values (TYPE_INFO then the value).
    class Reader
    {
        readonly byte[] d;
        public int Pos;
        public Reader(byte[] data, int pos) { d = data; Pos = pos; }
        public byte B() => d[Pos++];
        public int U16() { int v = BitConverter.ToUInt16(d, Pos); Pos += 2; return v; }
        public string Str(int chars) { var s = Encoding.Unicode.GetString(d, Pos, chars * 2); Pos += chars * 2; return s; }
        byte[] Take(int n) { var b = d.AsSpan(Pos, n).ToArray(); Pos += n; return b; }

        public object Value()
        {
            byte t = B();
            switch (t)
            {
                case 0x1F: return null;
                case 0x30: return (int)B();
                case 0x32: return B() != 0;
                case 0x34: return (int)BitConverter.ToInt16(Take(2));
                case 0x38: return BitConverter.ToInt32(Take(4));
                case 0x7F: return BitConverter.ToInt64(Take(8));
                case 0x3E: return BitConverter.ToDouble(Take(8));
                case 0x3B: return (double)BitConverter.ToSingle(Take(4));
                case 0x3D: return Fixed(0x6F, Take(8));
                case 0x3C: return Fixed(0x6E, Take(8));
                case 0x26: case 0x68: case 0x6D: case 0x6E: case 0x6F: case 0x24:
                    { B(); int n = B(); return n == 0 ? null : Fixed(t, Take(n)); }
                case 0x6A: case 0x6C:
                    {
                        B(); B(); int scale = B(); int n = B();
                        if (n == 0) return null;
                        var v = Take(n);
                        var mag = new BigInteger(v.AsSpan(1), isUnsigned: true);
                        var dec = (decimal)mag / (decimal)BigInteger.Pow(10, scale);
                        return v[0] == 1 ? dec : -dec;
                    }
                case 0x28: { int n = B(); if (n == 0) return null; var b = Take(3); return new DateTime(1, 1, 1).AddDays(b[0] | b[1] << 8 | b[2] << 16); }
                case 0x29: case 0x2A: case 0x2B:
                    {
                        int scale = B(); int n = B();
                        if (n == 0) return null;
                        var b = Take(n);
                        int tl = scale <= 2 ? 3 : scale <= 4 ? 4 : 5;
                        ulong ticks = 0;
                        for (int i = tl - 1; i >= 0; i--) ticks = ticks << 8 | b[i];
                        var time = TimeSpan.FromTicks((long)ticks * (long)Math.Pow(10, 7 - scale));
                        if (t == 0x29) return time.ToString();
                        // For datetimeoffset (0x2B) the offset bytes after the date are never
                        // read, so the value loses the time zone that SQL Server keeps.
                        int days = b[tl] | b[tl + 1] << 8 | b[tl + 2] << 16;
                        return new DateTime(1, 1, 1).AddDays(days).Add(time);
                    }
                case 0xE7: case 0xEF: case 0xA7: case 0xAF: case 0xA5: case 0xAD:
                    {
                        int max = U16();
                        bool text = t != 0xA5 && t != 0xAD;
                        if (text) Take(5);
                        byte[] raw;
                        if (max == 0xFFFF)
                        {
                            ulong total = BitConverter.ToUInt64(Take(8));
                            if (total == ulong.MaxValue) return null;
                            var ms = new MemoryStream();
                            for (int n; (n = BitConverter.ToInt32(Take(4))) != 0;) ms.Write(Take(n));
                            raw = ms.ToArray();
                        }
                        else
                        {
                            int n = U16();
                            if (n == 0xFFFF) return null;
                            raw = Take(n);
                        }
                        if (!text) return raw;
                        return t == 0xE7 || t == 0xEF ? Encoding.Unicode.GetString(raw) : Encoding.Latin1.GetString(raw);
                    }
                // Types outside this switch throw, which ends the connection through Run's catch;
                // SQL Server accepts every TDS parameter type.
                default: throw new NotSupportedException($"parameter type {t:X2}");
            }
        }

        static object Fixed(byte t, byte[] v)
        {
            switch (t)
            {
                case 0x26: return v.Length switch { 1 => (int)v[0], 2 => (int)BitConverter.ToInt16(v), 4 => BitConverter.ToInt32(v), _ => BitConverter.ToInt64(v) };
                case 0x68: return v[0] != 0;
                case 0x6D: return v.Length == 4 ? BitConverter.ToSingle(v) : BitConverter.ToDouble(v);
                case 0x6E:
                    long m = v.Length == 4 ? BitConverter.ToInt32(v) : (long)BitConverter.ToUInt32(v, 0) << 32 | BitConverter.ToUInt32(v, 4);
                    return m / 10000m;
                case 0x6F:
                    if (v.Length == 4) return new DateTime(1900, 1, 1).AddDays(BitConverter.ToUInt16(v)).AddMinutes(BitConverter.ToUInt16(v, 2));
                    return new DateTime(1900, 1, 1).AddDays(BitConverter.ToInt32(v)).AddMilliseconds(Math.Round(BitConverter.ToUInt32(v, 4) * 10 / 3.0));
                default: return new Guid(v).ToString();
            }
        }
    }
}

// Builds the token stream of one reply.
class TokenWriter
{
    static readonly byte[] Collation = { 0x09, 0x04, 0xD0, 0x00, 0x34 };
    readonly MemoryStream ms = new();
    public byte[] ToArray() => ms.ToArray();
    public void B(byte b) => ms.WriteByte(b);
    public void Bytes(byte[] b) => ms.Write(b);
    public void U16(int v) => ms.Write(BitConverter.GetBytes((ushort)v));
    public void I32(int v) => ms.Write(BitConverter.GetBytes(v));
    void BVarChar(string s) { B((byte)s.Length); Bytes(Encoding.Unicode.GetBytes(s)); }

    public void Done(byte token, ushort status, ushort cmd, long count)
    {
        B(token); U16(status); U16(cmd); ms.Write(BitConverter.GetBytes(count));
    }

    public void EnvChange(byte type, byte[] value, bool chars, bool oldInsteadOfNew = false)
    {
        var v = value ?? BitConverter.GetBytes(0L);
        B(0xE3); U16(1 + 1 + v.Length + 1); B(type);
        byte len = (byte)(chars ? v.Length / 2 : v.Length);
        if (oldInsteadOfNew && value == null) { B(0); B(len); Bytes(v); }
        else { B(len); Bytes(v); B(0); }
    }

    public void Error(int number, string message)
    {
        var text = Encoding.Unicode.GetBytes(message);
        var server = Encoding.Unicode.GetBytes("standin");
        B(0xAA); U16(4 + 1 + 1 + 2 + text.Length + 1 + server.Length + 1 + 4);
        I32(number); B(1); B(16);
        U16(message.Length); Bytes(text);
        B((byte)(server.Length / 2)); Bytes(server);
        B(0); I32(1);
    }

    public void Metadata(List<Column> cols)
    {
        B(0x81); U16(cols.Count);
        foreach (var c in cols)
        {
            I32(0); U16(0x0001 | 0x0008);
            switch (c.Type)
            {
                case ColType.Int: B(0x26); B(4); break;
                case ColType.BigInt: B(0x26); B(8); break;
                case ColType.Bit: B(0x68); B(1); break;
                case ColType.Float: B(0x6D); B(8); break;
                case ColType.DateTime: B(0x6F); B(8); break;
                case ColType.Decimal: B(0x6A); B(17); B(c.Precision); B(c.Scale); break;
                default: B(0xE7); U16(c.Length > 4000 ? 0xFFFF : Math.Max(c.Length, 1) * 2); Bytes(Collation); break;
            }
            BVarChar(c.Name);
        }
    }

    public void Row(List<Column> cols, object[] row)
    {
        B(0xD1);
        for (int i = 0; i < cols.Count; i++)
        {
            var c = cols[i];
            var v = row[i];
            if (c.Type == ColType.String)
            {
                if (c.Length > 4000)
                {
                    if (v == null) { ms.Write(BitConverter.GetBytes(ulong.MaxValue)); continue; }
                    var b = Encoding.Unicode.GetBytes((string)v);
                    ms.Write(BitConverter.GetBytes((ulong)b.Length));
                    if (b.Length > 0) { I32(b.Length); Bytes(b); }
                    I32(0);
                }
                else if (v == null) U16(0xFFFF);
                else { var b = Encoding.Unicode.GetBytes((string)v); U16(b.Length); Bytes(b); }
                continue;
            }
            if (v == null) { B(0); continue; }
            switch (c.Type)
            {
                case ColType.Int: B(4); I32((int)v); break;
                case ColType.BigInt: B(8); ms.Write(BitConverter.GetBytes((long)v)); break;
                case ColType.Bit: B(1); B((bool)v ? (byte)1 : (byte)0); break;
                case ColType.Float: B(8); ms.Write(BitConverter.GetBytes((double)v)); break;
                case ColType.DateTime:
                    var d = (DateTime)v;
                    var basis = new DateTime(1900, 1, 1);
                    B(8); I32((d.Date - basis).Days);
                    I32((int)(d.TimeOfDay.TotalMilliseconds * 0.3 + 0.5));
                    break;
                case ColType.Decimal:
                    var dec = Math.Round((decimal)v, c.Scale);
                    var mag = BigInteger.Abs(new BigInteger(dec * (decimal)BigInteger.Pow(10, c.Scale)));
                    var bytes = new byte[16];
                    mag.TryWriteBytes(bytes, out _, isUnsigned: true);
                    B(17); B(dec < 0 ? (byte)0 : (byte)1); Bytes(bytes);
                    break;
            }
        }
    }
}
