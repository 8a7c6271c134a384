// Stand-in for Microsoft SQL Server: one client connection speaking TDS 7.4 (see Program.cs).
using System.Net.Sockets;
using System.Text;

namespace SqlServerStandIn;

public class TdsConnection
{
    static readonly byte[] Collation = { 0x09, 0x04, 0xD0, 0x00, 0x34 };
    readonly Server server;
    readonly TcpClient client;
    readonly NetworkStream stream;
    int packetSize = 4096;
    Session session;

    public TdsConnection(Server server, TcpClient client)
    {
        this.server = server;
        this.client = client;
        stream = client.GetStream();
    }

    public void Run()
    {
        try
        {
            while (true)
            {
                var (type, reset, payload) = ReadMessage();
                if (payload == null) break;
                try
                {
                    if (reset && session != null) session.Reset();
                    switch (type)
                    {
                        case 0x12: PreLogin(); break;
                        case 0x10: Login(payload); break;
                        case 0x01: Batch(payload); break;
                        case 0x03: Rpc(payload); break;
                        case 0x0E: Transaction(payload); break;
                        case 0x06: var w = new TokenWriter(); w.Done(0x20, 0, 0xFD); Send(w); break;
                    }
                }
                catch (Exception e) when (e is not IOException && e is not SocketException)
                {
                    // A request that fails answers its own client with the error; the connection goes on.
                    var w = new TokenWriter();
                    // Every failed request reports error 50000 at severity 16 with the exception's
                    // message, whereas SQL Server gives each error its own number and severity.
                    w.Error(50000, 16, e.Message);
                    w.Done(0x02, 0, 0xFD);
                    Send(w);
                }
            }
        }
        catch (IOException) { }
        catch (SocketException) { }
        finally
        {
            session?.Dispose();
            client.Close();
        }
    }

    (byte, bool, byte[]) ReadMessage()
    {
        var body = new MemoryStream();
        byte type = 0;
        bool reset = false;
        var header = new byte[8];
        while (true)
        {
            if (!ReadFull(header, 8)) return (0, false, null);
            type = header[0];
            reset |= (header[1] & 0x08) != 0;
            int len = (header[2] << 8) | header[3];
            var data = new byte[len - 8];
            if (!ReadFull(data, data.Length)) return (0, false, null);
            body.Write(data);
            if ((header[1] & 0x01) != 0) return (type, reset, body.ToArray());
        }
    }

    bool ReadFull(byte[] buf, int count)
    {
        int read = 0;
        while (read < count)
        {
            int n = stream.Read(buf, read, count - read);
            if (n <= 0) return false;
            read += n;
        }
        return true;
    }

    void Send(TokenWriter w, byte type = 0x04)
    {
        byte[] data = w.ToArray();
        int max = packetSize - 8, offset = 0;
        byte id = 1;
        do
        {
            int n = Math.Min(max, data.Length - offset);
            var packet = new byte[n + 8];
            packet[0] = type;
            packet[1] = (byte)(offset + n >= data.Length ? 1 : 0);
            packet[2] = (byte)((n + 8) >> 8);
            packet[3] = (byte)(n + 8);
            packet[6] = id++;
            Array.Copy(data, offset, packet, 8, n);
            stream.Write(packet);
            offset += n;
        } while (offset < data.Length);
    }

    void PreLogin()
    {
        // Options: VERSION, ENCRYPTION (not supported: the login comes in the clear), INSTOPT, THREADID, MARS.
        byte[][] values = { new byte[] { 15, 0, 0x07, 0xD0, 0, 0 }, new byte[] { 2 }, new byte[] { 0 }, new byte[4], new byte[] { 0 } };
        var w = new TokenWriter();
        int offset = values.Length * 5 + 1;
        for (int i = 0; i < values.Length; i++)
        {
            w.Byte((byte)i);
            w.Byte((byte)(offset >> 8)); w.Byte((byte)offset);
            w.Byte(0); w.Byte((byte)values[i].Length);
            offset += values[i].Length;
        }
        w.Byte(0xFF);
        foreach (var v in values) w.Bytes(v);
        Send(w);
    }

    static string LoginString(byte[] p, int at, bool password = false)
    {
        int offset = BitConverter.ToUInt16(p, at), chars = BitConverter.ToUInt16(p, at + 2);
        var bytes = new byte[chars * 2];
        Array.Copy(p, offset, bytes, 0, bytes.Length);
        if (password)
            for (int i = 0; i < bytes.Length; i++)
            {
                byte b = (byte)(bytes[i] ^ 0xA5);
                bytes[i] = (byte)((b >> 4) | (b << 4));
            }
        return Encoding.Unicode.GetString(bytes);
    }

    void Login(byte[] p)
    {
        int requested = BitConverter.ToInt32(p, 8);
        if (requested >= 512 && requested <= 32767) packetSize = requested;
        string user = LoginString(p, 40), password = LoginString(p, 44, true), database = LoginString(p, 68);
        if (database.Length == 0) database = "master";
        var w = new TokenWriter();
        if (user != server.User || password != server.Password)
        {
            w.Error(18456, 14, "Login failed for user '" + user + "'.");
            w.Done(0x02, 0, 0xFD);
            Send(w);
            return;
        }
        if (!server.Exists(database))
        {
            w.Error(4060, 11, "Cannot open database \"" + database + "\" requested by the login. The login failed.");
            w.Done(0x02, 0, 0xFD);
            Send(w);
            return;
        }
        session?.Dispose();
        session = new Session(server, database);
        w.EnvChange(1, database, "master");
        w.EnvChangeBytes(7, Collation, new byte[0]);
        var ack = new TokenWriter();
        ack.Byte(1);
        ack.Bytes(new byte[] { 0x74, 0, 0, 0x04 });
        ack.BVarchar("Microsoft SQL Server");
        ack.Bytes(new byte[] { 15, 0, 0x07, 0xD0 });
        w.Byte(0xAD); w.UShort((ushort)ack.Length); w.Bytes(ack.ToArray());
        w.EnvChange(4, packetSize.ToString(), "4096");
        w.Done(0, 0, 0xFD);
        Send(w);
    }

    static int SkipHeaders(byte[] p)
    {
        // ALL_HEADERS: a total length (its own 4 bytes included) before the request itself.
        return p.Length >= 4 && p[0] < 0x20 && p[1] == 0 && p[2] == 0 && p[3] == 0 ? BitConverter.ToInt32(p, 0) : 0;
    }

    void Batch(byte[] p)
    {
        int start = SkipHeaders(p);
        string sql = Encoding.Unicode.GetString(p, start, p.Length - start);
        var w = new TokenWriter();
        session.Run(sql, null, w, false);
        Send(w);
    }

    void Rpc(byte[] p)
    {
        var r = new Reader(p, SkipHeaders(p));
        int nameLength = r.UShort();
        // A procedure sent by ID is understood only for ID 10, sp_executesql; any other ID becomes
        // "?". SQL Server also accepts the other well-known IDs, such as those of sp_prepare and
        // sp_execute.
        string proc = nameLength == 0xFFFF ? (r.UShort() == 10 ? "sp_executesql" : "?") : r.Chars(nameLength);
        r.UShort();
        var parameters = new List<RpcParameter>();
        while (r.Position < p.Length)
        {
            var prm = new RpcParameter { Name = r.Chars(r.Byte()) };
            prm.Output = (r.Byte() & 0x01) != 0;
            prm.Value = r.TypedValue();
            parameters.Add(prm);
        }
        var w = new TokenWriter();
        if (proc.Equals("sp_executesql", StringComparison.OrdinalIgnoreCase))
        {
            var vars = new Dictionary<string, object>();
            foreach (var prm in parameters.Skip(2)) vars[prm.Name.TrimStart('@').ToLowerInvariant()] = prm.Value;
            bool ok = session.Run((string)parameters[0].Value, vars, w, true);
            if (ok) { w.ReturnStatus(0); w.Done(0, 0, 0xFE); }
        }
        else
            session.Call(proc, parameters, w);
        Send(w);
    }

    void Transaction(byte[] p)
    {
        var r = new Reader(p, SkipHeaders(p));
        int request = r.UShort();
        var w = new TokenWriter();
        byte[] descriptor = BitConverter.GetBytes((long)GetHashCode() + 1);
        if (request == 5)
        {
            session.Begin();
            w.EnvChangeBytes(8, descriptor, new byte[0]);
        }
        else if (request == 7 || request == 8)
        {
            if (request == 7) session.Commit(); else session.Rollback();
            w.EnvChangeBytes((byte)(request == 7 ? 9 : 10), new byte[0], descriptor);
        }
        w.Done(0, 0, 0xFD);
        Send(w);
    }
}

public class RpcParameter
{
    public string Name;
    public bool Output;
    public object Value;
}

// Reads the typed values of RPC parameters (TYPE_INFO followed by the value).
public class Reader
{
    readonly byte[] p;
    public int Position;
    public Reader(byte[] p, int position) { this.p = p; Position = position; }
    public byte Byte() => p[Position++];
    public int UShort() { int v = BitConverter.ToUInt16(p, Position); Position += 2; return v; }
    public int Int() { int v = BitConverter.ToInt32(p, Position); Position += 4; return v; }
    public string Chars(int n) { string s = Encoding.Unicode.GetString(p, Position, n * 2); Position += n * 2; return s; }
    byte[] Take(int n) { var b = new byte[n]; Array.Copy(p, Position, b, 0, n); Position += n; return b; }

    public object TypedValue()
    {
        byte type = Byte();
        switch (type)
        {
            case 0x26: case 0x6D: case 0x68: // INTN, FLTN, BITN
            {
                Byte();
                int len = Byte();
                if (len == 0) return DBNull.Value;
                var b = Take(len);
                if (type == 0x6D) return len == 4 ? BitConverter.ToSingle(b) : BitConverter.ToDouble(b);
                return len switch { 1 => (long)b[0], 2 => (long)BitConverter.ToInt16(b), 4 => (long)BitConverter.ToInt32(b), _ => BitConverter.ToInt64(b) };
            }
            case 0x38: return (long)Int();
            case 0x7F: return BitConverter.ToInt64(Take(8));
            case 0x6A: case 0x6C: // DECIMALN, NUMERICN
            {
                Byte(); Byte();
                int scale = Byte(), len = Byte();
                if (len == 0) return DBNull.Value;
                bool positive = Byte() == 1;
                var b = Take(len - 1);
                var value = new System.Numerics.BigInteger(b.Concat(new byte[] { 0 }).ToArray());
                // Decimal and numeric parameters become double here, so digits beyond double
                // precision are lost; SQL Server keeps them exact. With scale 2 and magnitude
                // 12345, the result is 123.45.
                double d = (double)value / Math.Pow(10, scale);
                return positive ? d : -d;
            }
            case 0xE7: case 0xEF: case 0xA7: case 0xAF: // NVARCHAR, NCHAR, VARCHAR, CHAR
            {
                int max = UShort();
                Position += 5;
                bool unicode = type == 0xE7 || type == 0xEF;
                if (max == 0xFFFF) return Plp(unicode);
                int len = UShort();
                if (len == 0xFFFF) return DBNull.Value;
                var b = Take(len);
                return unicode ? Encoding.Unicode.GetString(b) : Encoding.Latin1.GetString(b);
            }
            case 0x23: case 0x63: // TEXT, NTEXT
            {
                Int();
                Position += 5;
                int len = Int();
                if (len == -1) return DBNull.Value;
                var b = Take(len);
                return type == 0x63 ? Encoding.Unicode.GetString(b) : Encoding.Latin1.GetString(b);
            }
            default:
                // Parameter types other than the integer, float, bit, decimal and character ones
                // above are refused and come back as error 50000. SQL Server also takes date,
                // binary, GUID and other types.
                throw new NotSupportedException("parameter type 0x" + type.ToString("X2"));
        }
    }

    object Plp(bool unicode)
    {
        long total = BitConverter.ToInt64(p, Position);
        Position += 8;
        if (total == -1) return DBNull.Value;
        var all = new MemoryStream();
        int chunk;
        while ((chunk = Int()) != 0) all.Write(Take(chunk));
        return unicode ? Encoding.Unicode.GetString(all.ToArray()) : Encoding.Latin1.GetString(all.ToArray());
    }
}

// Builds the token stream of one response.
public class TokenWriter
{
    readonly MemoryStream ms = new MemoryStream();
    public int Length => (int)ms.Length;
    public byte[] ToArray() => ms.ToArray();
    public void Byte(byte b) => ms.WriteByte(b);
    public void Bytes(byte[] b) => ms.Write(b);
    public void UShort(ushort v) => ms.Write(BitConverter.GetBytes(v));
    public void Int(int v) => ms.Write(BitConverter.GetBytes(v));
    public void Long(long v) => ms.Write(BitConverter.GetBytes(v));
    public void BVarchar(string s) { Byte((byte)s.Length); Bytes(Encoding.Unicode.GetBytes(s)); }
    public void UsVarchar(string s) { UShort((ushort)s.Length); Bytes(Encoding.Unicode.GetBytes(s)); }

    public void EnvChange(byte type, string newValue, string oldValue)
    {
        Byte(0xE3);
        UShort((ushort)(3 + 2 * (newValue.Length + oldValue.Length)));
        Byte(type); BVarchar(newValue); BVarchar(oldValue);
    }

    public void EnvChangeBytes(byte type, byte[] newValue, byte[] oldValue)
    {
        Byte(0xE3);
        UShort((ushort)(3 + newValue.Length + oldValue.Length));
        Byte(type);
        Byte((byte)newValue.Length); Bytes(newValue);
        Byte((byte)oldValue.Length); Bytes(oldValue);
    }

    public void Error(int number, byte severity, string message)
    {
        var body = new TokenWriter();
        body.Int(number); body.Byte(1); body.Byte(severity);
        // The server name is fixed and the line number is always 1 in every error, whereas SQL
        // Server reports its own name and the failing line.
        body.UsVarchar(message); body.BVarchar("STANDIN"); body.BVarchar(""); body.Int(1);
        Byte(0xAA); UShort((ushort)body.Length); Bytes(body.ToArray());
    }

    // DONE (0xFD), DONEPROC (0xFE) or DONEINPROC (0xFF); status 0x01 more, 0x02 error, 0x10 count.
    // curcmd 0xC1 (SELECT) for a result set; the client counts the rows of other statements (0xC5).
    public void Done(ushort status, long count, byte token = 0xFD, ushort command = 0xC1)
    {
        Byte(token); UShort(status); UShort(command); Long(count);
    }

    public void ReturnStatus(int value) { Byte(0x79); Int(value); }

    enum Kind { Int4, Int8, Float, Bit, Text }

    static Kind KindOf(IEnumerable<object> values, string declType)
    {
        var present = values.Where(v => v != null && v != DBNull.Value).ToList();
        string decl = (declType ?? "").ToLowerInvariant();
        if (present.Count == 0)
        {
            if (decl.Contains("int")) return Kind.Int8;
            if (decl.Contains("bit")) return Kind.Bit;
            if (decl.Contains("float") || decl.Contains("real") || decl.Contains("dec") || decl.Contains("num")) return Kind.Float;
            return Kind.Text;
        }
        if (present.All(v => v is long))
        {
            if (decl == "bit") return Kind.Bit;
            return present.All(v => (long)v >= int.MinValue && (long)v <= int.MaxValue) ? Kind.Int4 : Kind.Int8;
        }
        if (present.All(v => v is long || v is double)) return Kind.Float;
        return Kind.Text;
    }

    void TypeInfo(Kind kind)
    {
        switch (kind)
        {
            case Kind.Int4: Byte(0x26); Byte(4); break;
            case Kind.Int8: Byte(0x26); Byte(8); break;
            case Kind.Float: Byte(0x6D); Byte(8); break;
            case Kind.Bit: Byte(0x68); Byte(1); break;
            default: Byte(0xE7); UShort(0xFFFF); Bytes(new byte[] { 0x09, 0x04, 0xD0, 0x00, 0x34 }); break;
        }
    }

    void Value(Kind kind, object v)
    {
        bool isNull = v == null || v == DBNull.Value;
        switch (kind)
        {
            case Kind.Int4: if (isNull) Byte(0); else { Byte(4); Int((int)Convert.ToInt64(v)); } break;
            case Kind.Int8: if (isNull) Byte(0); else { Byte(8); Long(Convert.ToInt64(v)); } break;
            case Kind.Float: if (isNull) Byte(0); else { Byte(8); Bytes(BitConverter.GetBytes(Convert.ToDouble(v))); } break;
            case Kind.Bit: if (isNull) Byte(0); else { Byte(1); Byte((byte)(Convert.ToInt64(v) != 0 ? 1 : 0)); } break;
            default:
                if (isNull) { Long(-1); break; }
                byte[] b = Encoding.Unicode.GetBytes(Session.Text(v));
                Long(b.Length);
                if (b.Length > 0) { Int(b.Length); Bytes(b); }
                Int(0);
                break;
        }
    }

    public void Rows(ResultSet rs)
    {
        int n = rs.Names.Length;
        var kinds = new Kind[n];
        // Column types are inferred from the values, not taken from a schema. Integer columns
        // become int or bigint by range, mixed numbers become float, and anything else becomes
        // nvarchar(max). SQL Server instead describes each column by its declared type.
        for (int c = 0; c < n; c++) kinds[c] = KindOf(rs.Rows.Select(r => r[c]), rs.DeclTypes[c]);
        Byte(0x81); UShort((ushort)n);
        for (int c = 0; c < n; c++)
        {
            Int(0); UShort(0x0001 | 0x0008);
            TypeInfo(kinds[c]);
            BVarchar(rs.Names[c]);
        }
        foreach (var row in rs.Rows)
        {
            Byte(0xD1);
            for (int c = 0; c < n; c++) Value(kinds[c], row[c]);
        }
    }

    public void ReturnValue(int ordinal, string name, object v)
    {
        var kind = KindOf(new[] { v }, v is string ? "text" : "");
        Byte(0xAC); UShort((ushort)ordinal); BVarchar(name); Byte(0x01);
        Int(0); UShort(0x0001);
        TypeInfo(kind);
        Value(kind, v);
    }
}
