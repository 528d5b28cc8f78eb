// One client of the SQL Server stand-in: the TDS 7.4 messages that System.Data.SqlClient sends
// (pre-login without encryption, login with SQL user and password, SQL batch, sp_executesql RPC, attention) and
// the token streams it reads back (login ack, result sets, row counts, errors).
using System.Globalization;
using System.Net.Sockets;
using System.Numerics;
using System.Text;

sealed class TdsSession(TcpClient client, Database db, string user, string password)
{
    static readonly byte[] Collation = [0x09, 0x04, 0xD0, 0x00, 0x34]; // Latin1_General_CI_AS
    readonly NetworkStream _net = client.GetStream();
    int _packetSize = 4096;

    public void Run()
    {
        try
        {
            using (client)
                while (Read(out var type) is { } msg)
                {
                    switch (type)
                    {
                        case 0x12: Send(PreLogin()); break;
                        case 0x10: if (!Login(msg)) return; break;
                        case 0x01: Answer(msg, false); break;
                        case 0x03: Answer(msg, true); break;
                        case 0x06: Send(Done(0x0020, 0, 0xFD)); break;
                        default: Send(Error(new SqlError(50000, $"TDS message {type} is not served"), 0xFD)); break;
                    }
                }
        }
        catch (IOException) { }
        catch (Exception ex) { Console.Error.WriteLine(ex); }
    }

    byte[] Read(out int type)
    {
        var msg = new MemoryStream();
        var header = new byte[8];
        type = 0;
        do
        {
            if (!ReadExactly(header)) return null;
            var body = new byte[(header[2] << 8 | header[3]) - 8];
            if (!ReadExactly(body)) return null;
            type = header[0];
            msg.Write(body);
        } while ((header[1] & 0x01) == 0);
        return msg.ToArray();
    }

    bool ReadExactly(byte[] buffer)
    {
        for (int n = 0, got; n < buffer.Length; n += got)
            if ((got = _net.Read(buffer, n, buffer.Length - n)) == 0) return false;
        return true;
    }

    void Send(byte[] data)
    {
        int chunk = _packetSize - 8, id = 1;
        for (int at = 0; at < data.Length || at == 0; at += chunk, id++)
        {
            int len = Math.Min(chunk, data.Length - at);
            var packet = new byte[len + 8];
            packet[0] = 0x04;
            packet[1] = (byte)(at + len >= data.Length ? 0x01 : 0x00);
            packet[2] = (byte)((len + 8) >> 8);
            packet[3] = (byte)(len + 8);
            packet[6] = (byte)id;
            Array.Copy(data, at, packet, 8, len);
            _net.Write(packet);
            if (len == 0) break;
        }
    }

    static byte[] PreLogin()
    {
        // VERSION, ENCRYPTION (2: not supported, so nothing is encrypted), INSTOPT, MARS (off).
        byte[] options = [0x00, 0, 21, 0, 6, 0x01, 0, 27, 0, 1, 0x02, 0, 28, 0, 1, 0x04, 0, 29, 0, 1, 0xFF];
        return [.. options, 11, 0, 0x0B, 0xB8, 0, 0, 0x02, 0x00, 0x00];
    }

    bool Login(byte[] m)
    {
        int U16(int at) => m[at] | m[at + 1] << 8;
        string Text(int at) => Encoding.Unicode.GetString(m, U16(at), U16(at + 2) * 2);
        var pwd = m.Skip(U16(44)).Take(U16(46) * 2).Select(b => (byte)((b ^ 0xA5) << 4 & 0xF0 | (b ^ 0xA5) >> 4)).ToArray();
        var login = Text(40);
        if (login != user || Encoding.Unicode.GetString(pwd) != password)
        {
            Send(Error(new SqlError(18456, $"Login failed for user '{login}'."), 0xFD, 14));
            return false;
        }
        // Any database name is accepted and only echoed back, whereas SQL Server refuses a login
        // to a database it does not have, with error 4060.
        var database = Text(68).Length > 0 ? Text(68) : "master";
        var size = BitConverter.ToInt32(m, 8);
        var w = new Writer();
        w.EnvChange(1, w.BVarChar(database), w.BVarChar("master"));
        w.EnvChange(7, [5, .. Collation], [0]);
        w.EnvChange(4, w.BVarChar(size.ToString()), w.BVarChar("4096"));
        var ack = new Writer();
        ack.Byte(1);
        ack.Bytes(0x74, 0x00, 0x00, 0x04); // TDS 7.4
        ack.Bytes(w.BVarChar("Microsoft SQL Server"));
        ack.Bytes(11, 0, 0x0B, 0xB8);
        w.Byte(0xAD);
        w.UShort(ack.Length);
        w.Bytes(ack.ToArray());
        w.Bytes(Done(0, 0, 0xFD));
        Send(w.ToArray());
        _packetSize = size;
        return true;
    }

    /// <summary>A SQL batch, or an RPC of sp_executesql (statement, declarations, values), as SqlCommand sends one with parameters.</summary>
    void Answer(byte[] m, bool rpc)
    {
        byte done = rpc ? (byte)0xFF : (byte)0xFD;
        try
        {
            int p = BitConverter.ToInt32(m, 0); // ALL_HEADERS
            List<Outcome> outcomes;
            if (!rpc)
                outcomes = db.Run(Encoding.Unicode.GetString(m, p, m.Length - p), []);
            else
            {
                // Only sp_executesql is served, so a StoredProcedure command, which SqlClient
                // sends as an RPC by name, fails here though SQL Server would run it.
                if ((m[p] | m[p + 1] << 8) != 0xFFFF || (m[p + 2] | m[p + 3] << 8) != 10)
                    throw new SqlError(50000, "Only sp_executesql is served as an RPC");
                p += 6; // 0xFFFF, procedure id 10 (sp_executesql), option flags
                var args = new List<(string Name, object Value)>();
                while (p < m.Length)
                {
                    var name = Encoding.Unicode.GetString(m, p + 1, m[p] * 2);
                    p += 1 + m[p] * 2;
                    args.Add((name, ReadValue(m, ref p)));
                }
                // The second argument, the parameter declarations, is dropped, so values keep the
                // types they arrived with instead of being converted to the declared types as SQL
                // Server does.
                outcomes = db.Run((string)args[0].Value, args.Skip(2).ToList());
            }
            var w = new Writer();
            foreach (var o in outcomes)
            {
                if (o.Columns == null) { w.Bytes(Done(o.Count < 0 ? 0x01 : 0x11, o.Count, done, 0xC3)); continue; }
                WriteColumns(w, o.Columns);
                foreach (var row in o.Rows) WriteRow(w, o.Columns, row);
                w.Bytes(Done(0x11, o.Rows.Count, done, 0xC1));
            }
            if (rpc) w.Bytes(0x79, 0, 0, 0, 0); // return status 0
            w.Bytes(Done(0, 0, rpc ? (byte)0xFE : (byte)0xFD));
            Send(w.ToArray());
        }
        catch (Exception ex) when (ex is not IOException)
        {
            // Results of statements that ran before the failing one are not sent, though those
            // statements were executed; SQL Server returns them ahead of the error.
            Send(Error(ex as SqlError ?? new SqlError(50000, ex.Message), rpc ? (byte)0xFE : (byte)0xFD));
        }
    }

    static object ReadValue(byte[] m, ref int p)
    {
        p++; // status
        byte type = m[p++];
        switch (type)
        {
            case 0xE7: // nvarchar, (max) in parts
            {
                int max = m[p] | m[p + 1] << 8;
                p += 7;
                byte[] data;
                if (max == 0xFFFF)
                {
                    if (BitConverter.ToUInt64(m, p) == ulong.MaxValue) { p += 8; return null; }
                    var parts = new MemoryStream();
                    for (p += 8; BitConverter.ToInt32(m, p) is var n and > 0; p += 4 + n) parts.Write(m, p + 4, n);
                    p += 4;
                    data = parts.ToArray();
                }
                else
                {
                    int len = m[p] | m[p + 1] << 8;
                    p += 2;
                    if (len == 0xFFFF) return null;
                    data = m[p..(p + len)];
                    p += len;
                }
                return Encoding.Unicode.GetString(data);
            }
            case 0x6A or 0x6C: // decimal, numeric
            {
                byte scale = m[p + 2];
                int len = m[p + 3];
                p += 4 + len;
                if (len == 0) return null;
                var digits = new byte[16];
                Array.Copy(m, p - len + 1, digits, 0, len - 1);
                return new decimal(BitConverter.ToInt32(digits, 0), BitConverter.ToInt32(digits, 4), BitConverter.ToInt32(digits, 8), m[p - len] == 0, scale);
            }
            default: // intn, bitn, datetimn
            {
                // Only 4- and 8-byte integers, bit and 8-byte datetime get through; tinyint,
                // smallint, float, binary, GUID and newer date types, which SQL Server accepts,
                // end in an error.
                int len = m[p + 1];
                p += 2 + len;
                if (len == 0) return null;
                int at = p - len;
                return (type, len) switch
                {
                    (0x26, 4) => BitConverter.ToInt32(m, at),
                    (0x26, 8) => BitConverter.ToInt64(m, at),
                    (0x68, _) => m[at] != 0,
                    (0x6F, 8) => new DateTime(1900, 1, 1).AddDays(BitConverter.ToInt32(m, at)).AddMilliseconds(Math.Round(BitConverter.ToUInt32(m, at + 4) / 0.3)),
                    _ => throw new SqlError(50000, $"Parameter type {type} is not served")
                };
            }
        }
    }

    static void WriteColumns(Writer w, List<Column> columns)
    {
        w.Byte(0x81);
        w.UShort(columns.Count);
        foreach (var c in columns)
        {
            // Every column is flagged nullable and every decimal gets precision 38, where SQL
            // Server reports each column's own nullability and precision.
            w.Bytes(0, 0, 0, 0, 0x01, 0x00); // user type, flags: nullable
            switch (c.Kind)
            {
                case Kind.Int: w.Bytes(0x26, 4); break;
                case Kind.BigInt: w.Bytes(0x26, 8); break;
                case Kind.Bit: w.Bytes(0x68, 1); break;
                case Kind.DateTime: w.Bytes(0x6F, 8); break;
                case Kind.Decimal: w.Bytes(0x6A, 17, 38, (byte)c.Scale); break;
                default: w.Byte(0xE7); w.UShort(c.Max ? 0xFFFF : 8000); w.Bytes(Collation); break;
            }
            w.Bytes(w.BVarChar(c.Name));
        }
    }

    static void WriteRow(Writer w, List<Column> columns, object[] row)
    {
        w.Byte(0xD1);
        for (int i = 0; i < columns.Count; i++)
        {
            var c = columns[i];
            var v = row[i] is DBNull ? null : row[i];
            var inv = CultureInfo.InvariantCulture;
            if (v == null && c.Kind == Kind.NVarChar) { w.Bytes(c.Max ? [.. Enumerable.Repeat((byte)0xFF, 8)] : [0xFF, 0xFF]); continue; }
            if (v == null) { w.Byte(0); continue; }
            switch (c.Kind)
            {
                case Kind.Int: w.Byte(4); w.Bytes(BitConverter.GetBytes(Convert.ToInt32(v, inv))); break;
                case Kind.BigInt: w.Byte(8); w.Bytes(BitConverter.GetBytes(Convert.ToInt64(v, inv))); break;
                case Kind.Bit: w.Bytes(1, (byte)(Convert.ToDecimal(v, inv) != 0 ? 1 : 0)); break;
                case Kind.DateTime:
                {
                    var t = v as DateTime? ?? DateTime.Parse(Convert.ToString(v, inv), inv);
                    w.Byte(8);
                    w.Bytes(BitConverter.GetBytes((t.Date - new DateTime(1900, 1, 1)).Days));
                    w.Bytes(BitConverter.GetBytes((uint)Math.Min(Math.Round(t.TimeOfDay.TotalMilliseconds * 0.3), 25919999)));
                    break;
                }
                case Kind.Decimal:
                {
                    var d = Math.Round(Convert.ToDecimal(v, inv), c.Scale);
                    var bits = decimal.GetBits(d);
                    var digits = ((BigInteger)(uint)bits[2] << 64 | (BigInteger)(uint)bits[1] << 32 | (uint)bits[0])
                        * BigInteger.Pow(10, c.Scale - (bits[3] >> 16 & 0xFF));
                    var bytes = new byte[16];
                    digits.ToByteArray(true).CopyTo(bytes, 0);
                    w.Bytes(17, (byte)(d < 0 ? 0 : 1));
                    w.Bytes(bytes);
                    break;
                }
                default:
                {
                    var text = Encoding.Unicode.GetBytes(Convert.ToString(v, inv));
                    if (!c.Max) { w.UShort(text.Length); w.Bytes(text); break; }
                    w.Bytes(BitConverter.GetBytes((ulong)text.Length));
                    if (text.Length > 0) { w.Bytes(BitConverter.GetBytes(text.Length)); w.Bytes(text); }
                    w.Bytes(0, 0, 0, 0);
                    break;
                }
            }
        }
    }

    static byte[] Done(int status, long count, byte token, int command = 0)
    {
        var w = new Writer();
        w.Byte(token);
        w.UShort(status);
        w.UShort(command);
        w.Bytes(BitConverter.GetBytes(Math.Max(count, 0)));
        return w.ToArray();
    }

    static byte[] Error(SqlError e, byte doneToken, byte severity = 16)
    {
        var w = new Writer();
        var body = new Writer();
        body.Bytes(BitConverter.GetBytes(e.Number));
        body.Bytes(1, severity);
        body.UShort(e.Message.Length);
        body.Bytes(Encoding.Unicode.GetBytes(e.Message));
        body.Bytes(body.BVarChar("SqlServer"));
        body.Bytes(body.BVarChar(""));
        // The line number is always 1 and the procedure name empty, where SQL Server reports the
        // failing statement's line and procedure.
        body.Bytes(1, 0, 0, 0);
        w.Byte(0xAA);
        w.UShort(body.Length);
        w.Bytes(body.ToArray());
        w.Bytes(Done(0x02, 0, doneToken));
        return w.ToArray();
    }

    sealed class Writer
    {
        readonly MemoryStream _s = new();
        public int Length => (int)_s.Length;
        public byte[] ToArray() => _s.ToArray();
        public void Byte(byte b) => _s.WriteByte(b);
        public void Bytes(params byte[] b) => _s.Write(b);
        public void UShort(int v) => Bytes((byte)v, (byte)(v >> 8));
        public byte[] BVarChar(string s) => [(byte)s.Length, .. Encoding.Unicode.GetBytes(s)];

        public void EnvChange(byte type, byte[] newValue, byte[] oldValue)
        {
            Byte(0xE3);
            UShort(1 + newValue.Length + oldValue.Length);
            Byte(type);
            Bytes(newValue);
            Bytes(oldValue);
        }
    }
}
