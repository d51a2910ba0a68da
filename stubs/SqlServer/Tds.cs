// The TDS side of the SQL Server stand-in: PRELOGIN, LOGIN7, MARS (SMUX) sessions, SQL batches,
// RPC calls, bulk load, transaction manager requests and attention, as Mono's SqlClient sends them.
using System.Buffers.Binary;
using System.Net.Sockets;
using System.Text;

namespace SqlServerStandIn;

public sealed class TdsConnection
{
    const byte SmuxId = 0x53, SmuxSyn = 1, SmuxAck = 2, SmuxFin = 4, SmuxData = 8;

    sealed class Session
    {
        public ushort Id;
        public uint Received, Sent;
        public readonly MemoryStream Message = new();
        public byte MessageType;
    }

    readonly TcpClient client;
    readonly NetworkStream net;
    readonly ServerSettings settings;
    readonly Dictionary<ushort, Session> sessions = new();
    readonly Session plain = new() { Id = 0xFFFF };
    int packetSize = 4096;
    Engine engine;

    public TdsConnection(TcpClient client, ServerSettings settings)
    {
        this.client = client;
        this.settings = settings;
        net = client.GetStream();
    }

    public void Run()
    {
        try
        {
            while (true)
            {
                int first = net.ReadByte();
                if (first < 0) break;
                if (first == SmuxId)
                {
                    var head = ReadExact(15);
                    byte flags = head[0];
                    ushort sid = BinaryPrimitives.ReadUInt16LittleEndian(head.AsSpan(1));
                    int length = (int)BinaryPrimitives.ReadUInt32LittleEndian(head.AsSpan(3));
                    if (flags == SmuxSyn) { sessions[sid] = new Session { Id = sid }; continue; }
                    if (flags == SmuxFin) { sessions.Remove(sid); continue; }
                    if (flags == SmuxAck) continue;
                    var packet = ReadExact(length - 16);
                    if (!sessions.TryGetValue(sid, out var session)) sessions[sid] = session = new Session { Id = sid };
                    session.Received++;
                    HandlePacket(session, packet);
                }
                else
                {
                    var rest = ReadExact(7);
                    var header = new byte[8];
                    header[0] = (byte)first;
                    Array.Copy(rest, 0, header, 1, 7);
                    int length = BinaryPrimitives.ReadUInt16BigEndian(header.AsSpan(2));
                    var packet = new byte[length];
                    Array.Copy(header, packet, 8);
                    var body = ReadExact(length - 8);
                    Array.Copy(body, 0, packet, 8, body.Length);
                    HandlePacket(plain, packet);
                }
            }
        }
        catch (IOException) { }
        catch (SocketException) { }
        finally
        {
            engine?.Dispose();
            client.Close();
        }
    }

    byte[] ReadExact(int count)
    {
        var buffer = new byte[count];
        int read = 0;
        while (read < count)
        {
            int n = net.Read(buffer, read, count - read);
            if (n <= 0) throw new EndOfStreamException();
            read += n;
        }
        return buffer;
    }

    void HandlePacket(Session session, byte[] packet)
    {
        byte type = packet[0], status = packet[1];
        if (type == 0x06)
        {
            session.Message.SetLength(0);
            var attention = new TokenWriter();
            attention.Done(TokenWriter.DoneToken, TokenWriter.DoneAttn, 0, 0);
            Send(session, attention.ToArray());
            return;
        }
        if (session.Message.Length == 0)
        {
            session.MessageType = type;
            if ((status & 0x18) != 0) engine?.Reset();
        }
        session.Message.Write(packet, 8, packet.Length - 8);
        if ((status & 0x02) != 0) { session.Message.SetLength(0); return; }
        if ((status & 0x01) == 0)
        {
            if (session != plain) SendSmux(session, SmuxAck, null);
            return;
        }
        var message = session.Message.ToArray();
        session.Message.SetLength(0);
        var output = new TokenWriter();
        try
        {
            switch (session.MessageType)
            {
                case 0x12: Send(session, PreLoginResponse(), 0x04); return;
                case 0x10: Login(message, output); break;
                case 0x01: Batch(message, output); break;
                case 0x03: Rpc(message, output); break;
                case 0x07: engine.BulkLoad(message, output); break;
                case 0x0E: TransactionRequest(message, output); break;
                default:
                    output.Error(18000, 1, 16, "Unsupported TDS message type " + session.MessageType);
                    output.Done(TokenWriter.DoneToken, TokenWriter.DoneError, 0, 0);
                    break;
            }
        }
        catch (Exception ex)
        {
            output.Error(18001, 1, 16, "Stand-in failure: " + ex.Message);
            output.Done(TokenWriter.DoneToken, TokenWriter.DoneError, 0, 0);
        }
        Send(session, output.ToArray());
    }

    static int SkipAllHeaders(byte[] message)
    {
        int total = BinaryPrimitives.ReadInt32LittleEndian(message);
        return total;
    }

    void Batch(byte[] message, TokenWriter output)
    {
        int offset = SkipAllHeaders(message);
        string sql = Encoding.Unicode.GetString(message, offset, message.Length - offset);
        engine.ExecuteBatch(sql, output);
    }

    void Rpc(byte[] message, TokenWriter output)
    {
        var reader = new TdsReader(message, SkipAllHeaders(message));
        while (!reader.End)
        {
            string procName;
            int nameLength = reader.UInt16();
            if (nameLength == 0xFFFF)
            {
                int procId = reader.UInt16();
                procName = procId switch { 10 => "sp_executesql", 11 => "sp_prepare", 12 => "sp_execute", 13 => "sp_prepexec", 15 => "sp_unprepare", _ => "proc#" + procId };
            }
            else procName = reader.UnicodeString(nameLength);
            // The option flags are read and ignored, while SQL Server honours them, for example
            // recompile and no-metadata.
            reader.UInt16(); // option flags
            var parameters = new List<RpcParameter>();
            while (!reader.End && reader.Peek() != 0xFF && reader.Peek() != 0x80)
            {
                string name = reader.BVarChar();
                byte statusFlags = reader.Byte();
                var type = reader.TypeInfo(false);
                var value = reader.Value(type);
                parameters.Add(new RpcParameter(name, type, value, (statusFlags & 1) != 0));
            }
            engine.ExecuteRpc(procName, parameters, output);
            if (!reader.End) reader.Byte();
        }
    }

    void TransactionRequest(byte[] message, TokenWriter output)
    {
        var reader = new TdsReader(message, SkipAllHeaders(message));
        // Only the request type is read. Begin ignores its isolation level and name, and commit
        // and rollback ignore their begin-new-transaction flag, all of which SQL Server applies.
        int request = reader.UInt16();
        switch (request)
        {
            case 5: engine.BeginTransaction(); output.EnvChangeBinary(8, engine.TransactionDescriptor, Array.Empty<byte>()); break;
            case 7: { var old = engine.TransactionDescriptor; engine.Commit(); output.EnvChangeBinary(9, Array.Empty<byte>(), old); break; }
            case 8: { var old = engine.TransactionDescriptor; engine.Rollback(); output.EnvChangeBinary(10, Array.Empty<byte>(), old); break; }
            // A promote request gets a begin-transaction ENVCHANGE (type 8) with the current
            // descriptor, whereas SQL Server answers it with ENVCHANGE type 15 carrying a DTC
            // token.
            case 6: output.EnvChangeBinary(8, engine.TransactionDescriptor, Array.Empty<byte>()); break;
            // Other requests get an error here, such as 0 (DTC address), 1 (propagate) and 9 (save
            // point), though SQL Server serves them.
            default: output.Error(18002, 1, 16, "Unsupported transaction request " + request); break;
        }
        output.Done(TokenWriter.DoneToken, 0, 0, 0);
    }

    byte[] PreLoginResponse()
    {
        // VERSION 15.0.2000, ENCRYPTION not supported, INSTOPT, THREADID, MARS on.
        var options = new (byte Token, byte[] Data)[]
        {
            (0x00, new byte[] { 15, 0, 0x07, 0xD0, 0, 0 }),
            (0x01, new byte[] { 2 }),
            (0x02, new byte[] { 0 }),
            (0x03, Array.Empty<byte>()),
            (0x04, new byte[] { 1 }),
        };
        var result = new MemoryStream();
        int offset = options.Length * 5 + 1;
        foreach (var (token, data) in options)
        {
            result.WriteByte(token);
            result.WriteByte((byte)(offset >> 8)); result.WriteByte((byte)offset);
            result.WriteByte((byte)(data.Length >> 8)); result.WriteByte((byte)data.Length);
            offset += data.Length;
        }
        result.WriteByte(0xFF);
        foreach (var (_, data) in options) result.Write(data);
        return result.ToArray();
    }

    void Login(byte[] message, TokenWriter output)
    {
        int requestedSize = BinaryPrimitives.ReadInt32LittleEndian(message.AsSpan(8));
        if (requestedSize >= 512 && requestedSize <= 32767) packetSize = requestedSize;
        string Field(int position)
        {
            int offset = BinaryPrimitives.ReadUInt16LittleEndian(message.AsSpan(position));
            int length = BinaryPrimitives.ReadUInt16LittleEndian(message.AsSpan(position + 2));
            return Encoding.Unicode.GetString(message, offset, length * 2);
        }
        string user = Field(40);
        int passwordOffset = BinaryPrimitives.ReadUInt16LittleEndian(message.AsSpan(44));
        int passwordLength = BinaryPrimitives.ReadUInt16LittleEndian(message.AsSpan(46));
        var passwordBytes = new byte[passwordLength * 2];
        for (int i = 0; i < passwordBytes.Length; i++)
        {
            int b = message[passwordOffset + i] ^ 0xA5;
            passwordBytes[i] = (byte)(((b & 0x0F) << 4) | (b >> 4));
        }
        string password = Encoding.Unicode.GetString(passwordBytes);
        string database = Field(68);
        if (!string.Equals(user, settings.Login, StringComparison.OrdinalIgnoreCase) || password != settings.Password)
        {
            output.Error(18456, 1, 14, $"Login failed for user '{user}'.");
            output.Done(TokenWriter.DoneToken, TokenWriter.DoneError, 0, 0);
            return;
        }
        // An empty database name falls back to master here, while SQL Server opens the login's
        // default database.
        if (database == "") database = "master";
        engine = new Engine(settings.DataFolder, database);
        output.EnvChange(1, database, "master");
        output.EnvChangeCollation();
        output.EnvChange(4, packetSize.ToString(), packetSize.ToString());
        output.LoginAck();
        output.Done(TokenWriter.DoneToken, 0, 0, 0);
    }

    void Send(Session session, byte[] payload, byte type = 0x04)
    {
        int chunk = packetSize - 8;
        int offset = 0;
        byte packetId = 1;
        do
        {
            int length = Math.Min(chunk, payload.Length - offset);
            var packet = new byte[length + 8];
            packet[0] = type;
            packet[1] = (byte)(offset + length >= payload.Length ? 1 : 0);
            BinaryPrimitives.WriteUInt16BigEndian(packet.AsSpan(2), (ushort)packet.Length);
            // Bytes 4 and 5 of every response header carry a fixed 51, whereas SQL Server puts the
            // session's own SPID there.
            BinaryPrimitives.WriteUInt16BigEndian(packet.AsSpan(4), 51);
            packet[6] = packetId++;
            Array.Copy(payload, offset, packet, 8, length);
            if (session == plain) net.Write(packet);
            else SendSmux(session, SmuxData, packet);
            offset += length;
        } while (offset < payload.Length);
        net.Flush();
    }

    void SendSmux(Session session, byte flags, byte[] data)
    {
        var header = new byte[16];
        header[0] = SmuxId;
        header[1] = flags;
        BinaryPrimitives.WriteUInt16LittleEndian(header.AsSpan(2), session.Id);
        BinaryPrimitives.WriteUInt32LittleEndian(header.AsSpan(4), (uint)(16 + (data?.Length ?? 0)));
        if (flags == SmuxData) session.Sent++;
        BinaryPrimitives.WriteUInt32LittleEndian(header.AsSpan(8), session.Sent);
        BinaryPrimitives.WriteUInt32LittleEndian(header.AsSpan(12), session.Received + 4);
        net.Write(header);
        if (data != null) net.Write(data);
        if (data == null) net.Flush();
    }
}

public sealed record RpcParameter(string Name, SqlType Type, object Value, bool Output);

/// <summary>Reads TDS data types and values from a request.</summary>
public sealed class TdsReader
{
    readonly byte[] data;
    int position;

    public TdsReader(byte[] data, int position) { this.data = data; this.position = position; }

    public bool End => position >= data.Length;
    public byte Peek() => data[position];
    public byte Byte() => data[position++];
    public ushort UInt16() { var v = BinaryPrimitives.ReadUInt16LittleEndian(data.AsSpan(position)); position += 2; return v; }
    public int Int32() { var v = BinaryPrimitives.ReadInt32LittleEndian(data.AsSpan(position)); position += 4; return v; }
    public long Int64() { var v = BinaryPrimitives.ReadInt64LittleEndian(data.AsSpan(position)); position += 8; return v; }
    public byte[] Bytes(int count) { var v = data.AsSpan(position, count).ToArray(); position += count; return v; }
    public string UnicodeString(int chars) { var v = Encoding.Unicode.GetString(data, position, chars * 2); position += chars * 2; return v; }
    public string BVarChar() => UnicodeString(Byte());
    public string USVarChar() => UnicodeString(UInt16());

    /// <summary>TYPE_INFO as RPC parameters and bulk-load COLMETADATA carry it.</summary>
    public SqlType TypeInfo(bool bulkMetadata)
    {
        byte token = Byte();
        switch (token)
        {
            case 0x1F: return new SqlType(SqlKind.NVarChar) { Wire = token };
            case 0x30: return new SqlType(SqlKind.TinyInt) { Wire = token, WireLength = 1 };
            case 0x34: return new SqlType(SqlKind.SmallInt) { Wire = token, WireLength = 2 };
            case 0x38: return new SqlType(SqlKind.Int) { Wire = token, WireLength = 4 };
            case 0x7F: return new SqlType(SqlKind.BigInt) { Wire = token, WireLength = 8 };
            case 0x32: return new SqlType(SqlKind.Bit) { Wire = token, WireLength = 1 };
            case 0x3E: return new SqlType(SqlKind.Float) { Wire = token, WireLength = 8 };
            case 0x3B: return new SqlType(SqlKind.Real) { Wire = token, WireLength = 4 };
            case 0x3D: return new SqlType(SqlKind.DateTime) { Wire = token, WireLength = 8 };
            case 0x3A: return new SqlType(SqlKind.DateTime) { Wire = token, WireLength = 4 };
            case 0x3C: return new SqlType(SqlKind.Money) { Wire = token, WireLength = 8 };
            case 0x7A: return new SqlType(SqlKind.Money) { Wire = token, WireLength = 4 };
            case 0x26: { int l = Byte(); return new SqlType(l == 8 ? SqlKind.BigInt : l == 2 ? SqlKind.SmallInt : l == 1 ? SqlKind.TinyInt : SqlKind.Int) { Wire = token }; }
            case 0x68: Byte(); return new SqlType(SqlKind.Bit) { Wire = token };
            case 0x6D: { int l = Byte(); return new SqlType(l == 4 ? SqlKind.Real : SqlKind.Float) { Wire = token }; }
            case 0x6E: Byte(); return new SqlType(SqlKind.Money) { Wire = token };
            case 0x6F: Byte(); return new SqlType(SqlKind.DateTime) { Wire = token };
            case 0x24: Byte(); return new SqlType(SqlKind.Guid) { Wire = token };
            case 0x6A: case 0x6C: { Byte(); byte p = Byte(), s = Byte(); return new SqlType(SqlKind.Decimal) { Wire = token, Precision = p, Scale = s }; }
            case 0x28: return new SqlType(SqlKind.Date) { Wire = token };
            case 0x29: return new SqlType(SqlKind.Time) { Wire = token, Scale = Byte() };
            case 0x2A: return new SqlType(SqlKind.DateTime2) { Wire = token, Scale = Byte() };
            case 0x2B: return new SqlType(SqlKind.DateTimeOffset) { Wire = token, Scale = Byte() };
            case 0xA5: case 0xAD: { int l = UInt16(); return new SqlType(SqlKind.VarBinary) { Wire = token, Length = l == 0xFFFF ? -1 : l }; }
            // The five collation bytes are skipped, and Value decodes VarChar as Latin-1 whatever
            // the collation, while SQL Server converts with the code page of that collation.
            case 0xA7: case 0xAF: { int l = UInt16(); Bytes(5); return new SqlType(SqlKind.VarChar) { Wire = token, Length = l == 0xFFFF ? -1 : l }; }
            case 0xE7: case 0xEF: { int l = UInt16(); Bytes(5); return new SqlType(SqlKind.NVarChar) { Wire = token, Length = l == 0xFFFF ? -1 : l / 2 }; }
            case 0x23: case 0x63: case 0x22:
                {
                    Int32();
                    if (token != 0x22) Bytes(5);
                    if (bulkMetadata) { int parts = Byte(); for (int i = 0; i < parts; i++) USVarChar(); }
                    return new SqlType(token == 0x22 ? SqlKind.VarBinary : token == 0x63 ? SqlKind.NVarChar : SqlKind.VarChar) { Wire = token, Length = -1, WireLength = bulkMetadata ? 1 : 0 };
                }
            case 0xF1: { if (Byte() != 0) { BVarChar(); BVarChar(); USVarChar(); } return new SqlType(SqlKind.NVarChar) { Wire = token, Length = -1 }; }
            // Types not listed here throw, and HandlePacket turns that into error 18001. Examples
            // are sql_variant (0x62), UDT (0xF0) and table-valued parameters (0xF3), which SQL
            // Server accepts.
            default: throw new NotSupportedException($"TDS type 0x{token:X2}");
        }
    }

    public object Value(SqlType type)
    {
        switch (type.Wire)
        {
            case 0x1F: return null;
            case 0x30: case 0x34: case 0x38: case 0x7F: case 0x32: case 0x3E: case 0x3B: case 0x3D: case 0x3A: case 0x3C: case 0x7A:
                return Fixed(type, type.WireLength);
            case 0x26: case 0x68: case 0x6D: case 0x6E: case 0x6F: case 0x24:
                { int l = Byte(); return l == 0 ? null : Fixed(type, l); }
            case 0x6A: case 0x6C:
                {
                    int l = Byte();
                    if (l == 0) return null;
                    bool positive = Byte() == 1;
                    var magnitude = new byte[16];
                    Array.Copy(data, position, magnitude, 0, l - 1);
                    position += l - 1;
                    var integer = new System.Numerics.BigInteger(magnitude, isUnsigned: true);
                    decimal value = (decimal)integer / (decimal)Math.Pow(10, type.Scale);
                    return positive ? value : -value;
                }
            case 0x28:
                { int l = Byte(); if (l == 0) return null; int days = data[position] | data[position + 1] << 8 | data[position + 2] << 16; position += 3; return Values.DateText(new DateTime(1, 1, 1).AddDays(days)); }
            case 0x29: case 0x2A: case 0x2B:
                {
                    int l = Byte();
                    if (l == 0) return null;
                    int timeLength = type.Scale <= 2 ? 3 : type.Scale <= 4 ? 4 : 5;
                    long ticks = 0;
                    for (int i = 0; i < timeLength; i++) ticks |= (long)data[position + i] << (8 * i);
                    ticks *= (long)Math.Pow(10, 7 - type.Scale);
                    position += timeLength;
                    // The hh:mm:ss text drops fractional seconds, which SQL Server keeps up to the
                    // declared scale.
                    if (type.Wire == 0x29) return new TimeSpan(ticks).ToString(@"hh\:mm\:ss");
                    int days = data[position] | data[position + 1] << 8 | data[position + 2] << 16;
                    position += 3;
                    // The two offset bytes are skipped, so a datetimeoffset keeps only its UTC
                    // date and time, unlike SQL Server, which keeps the offset too.
                    if (type.Wire == 0x2B) position += 2;
                    return Values.DateText(new DateTime(1, 1, 1).AddDays(days).AddTicks(ticks));
                }
            case 0xA5: case 0xAD: case 0xA7: case 0xAF: case 0xE7: case 0xEF: case 0xF1:
                {
                    byte[] bytes;
                    if (type.Length == -1) bytes = Plp();
                    else { int l = UInt16(); if (l == 0xFFFF) return null; bytes = Bytes(l); }
                    if (bytes == null) return null;
                    return type.Kind switch
                    {
                        SqlKind.VarBinary => bytes,
                        SqlKind.VarChar => Encoding.Latin1.GetString(bytes),
                        _ => Encoding.Unicode.GetString(bytes),
                    };
                }
            case 0x23: case 0x63: case 0x22:
                {
                    byte[] bytes;
                    if (type.WireLength == 1)
                    {
                        int pointerLength = Byte();
                        if (pointerLength == 0) return null;
                        Bytes(pointerLength + 8);
                        bytes = Bytes(Int32());
                    }
                    else
                    {
                        int length = Int32();
                        if (length == -1) return null;
                        bytes = Bytes(length);
                    }
                    return type.Wire == 0x22 ? bytes : type.Wire == 0x63 ? Encoding.Unicode.GetString(bytes) : Encoding.Latin1.GetString(bytes);
                }
            default: throw new NotSupportedException($"TDS type 0x{type.Wire:X2}");
        }
    }

    byte[] Plp()
    {
        long total = Int64();
        if (total == -1) return null;
        var result = new MemoryStream();
        while (true)
        {
            int chunk = Int32();
            if (chunk == 0) break;
            result.Write(data, position, chunk);
            position += chunk;
        }
        return result.ToArray();
    }

    object Fixed(SqlType type, int length)
    {
        var span = data.AsSpan(position, length);
        position += length;
        switch (type.Kind)
        {
            case SqlKind.Bit: return (long)(span[0] != 0 ? 1 : 0);
            case SqlKind.TinyInt: return (long)span[0];
            case SqlKind.SmallInt: return (long)BinaryPrimitives.ReadInt16LittleEndian(span);
            case SqlKind.Int: return (long)BinaryPrimitives.ReadInt32LittleEndian(span);
            case SqlKind.BigInt: return BinaryPrimitives.ReadInt64LittleEndian(span);
            case SqlKind.Real: return (double)BinaryPrimitives.ReadSingleLittleEndian(span);
            case SqlKind.Float: return length == 4 ? (double)BinaryPrimitives.ReadSingleLittleEndian(span) : BinaryPrimitives.ReadDoubleLittleEndian(span);
            case SqlKind.Money:
                if (length == 4) return BinaryPrimitives.ReadInt32LittleEndian(span) / 10000m;
                long money = ((long)BinaryPrimitives.ReadInt32LittleEndian(span) << 32) | BinaryPrimitives.ReadUInt32LittleEndian(span.Slice(4));
                return money / 10000m;
            case SqlKind.DateTime:
                if (length == 4)
                    return Values.DateText(new DateTime(1900, 1, 1).AddDays(BinaryPrimitives.ReadUInt16LittleEndian(span)).AddMinutes(BinaryPrimitives.ReadUInt16LittleEndian(span.Slice(2))));
                int days = BinaryPrimitives.ReadInt32LittleEndian(span);
                uint ticks = BinaryPrimitives.ReadUInt32LittleEndian(span.Slice(4));
                return Values.DateText(new DateTime(1900, 1, 1).AddDays(days).AddMilliseconds(Math.Round(ticks * 10 / 3.0)));
            case SqlKind.Guid: return new Guid(span).ToString().ToUpperInvariant();
            default: throw new NotSupportedException(type.Kind.ToString());
        }
    }
}

/// <summary>Writes the TDS token stream of a response.</summary>
public sealed class TokenWriter
{
    public const byte DoneToken = 0xFD, DoneProcToken = 0xFE, DoneInProcToken = 0xFF;
    public const ushort DoneMore = 0x1, DoneError = 0x2, DoneCount = 0x10, DoneAttn = 0x20;
    static readonly byte[] Collation = { 0x09, 0x04, 0xD0, 0x00, 0x34 };
    readonly MemoryStream stream = new();

    public byte[] ToArray() => stream.ToArray();
    void U8(int v) => stream.WriteByte((byte)v);
    void U16(int v) { Span<byte> b = stackalloc byte[2]; BinaryPrimitives.WriteUInt16LittleEndian(b, (ushort)v); stream.Write(b); }
    void I32(int v) { Span<byte> b = stackalloc byte[4]; BinaryPrimitives.WriteInt32LittleEndian(b, v); stream.Write(b); }
    void I64(long v) { Span<byte> b = stackalloc byte[8]; BinaryPrimitives.WriteInt64LittleEndian(b, v); stream.Write(b); }
    void BVarChar(string s) { U8(s.Length); stream.Write(Encoding.Unicode.GetBytes(s)); }
    void USVarChar(string s) { U16(s.Length); stream.Write(Encoding.Unicode.GetBytes(s)); }

    public void EnvChange(int type, string newValue, string oldValue)
    {
        var body = new MemoryStream();
        body.WriteByte((byte)type);
        body.WriteByte((byte)newValue.Length); body.Write(Encoding.Unicode.GetBytes(newValue));
        body.WriteByte((byte)oldValue.Length); body.Write(Encoding.Unicode.GetBytes(oldValue));
        U8(0xE3); U16((int)body.Length); stream.Write(body.ToArray());
    }

    public void EnvChangeCollation()
    {
        U8(0xE3); U16(1 + 1 + Collation.Length + 1);
        U8(7); U8(Collation.Length); stream.Write(Collation); U8(0);
    }

    public void EnvChangeBinary(int type, byte[] newValue, byte[] oldValue)
    {
        U8(0xE3); U16(3 + newValue.Length + oldValue.Length);
        U8(type); U8(newValue.Length); stream.Write(newValue); U8(oldValue.Length); stream.Write(oldValue);
    }

    public void LoginAck()
    {
        const string name = "Microsoft SQL Server";
        U8(0xAD); U16(1 + 4 + 1 + name.Length * 2 + 4);
        U8(1);
        // The TDS version in LOGINACK is always 7.4 here, while SQL Server answers with the
        // version it negotiates from the client's LOGIN7 request.
        stream.Write(new byte[] { 0x74, 0x00, 0x00, 0x04 });
        BVarChar(name);
        stream.Write(new byte[] { 15, 0, 0x07, 0xD0 });
    }

    public void Done(byte token, ushort status, ushort command, long rows)
    {
        U8(token); U16(status); U16(command); I64(rows);
    }

    public void Error(int number, int state, int severity, string message, int line = 1) => Message(0xAA, number, state, severity, message, line);
    public void Info(string message) => Message(0xAB, 0, 1, 0, message, 1);

    void Message(byte token, int number, int state, int severity, string message, int line)
    {
        const string server = "standin";
        U8(token);
        U16(4 + 1 + 1 + 2 + message.Length * 2 + 1 + server.Length * 2 + 1 + 4);
        I32(number); U8(state); U8(severity);
        USVarChar(message); BVarChar(server); BVarChar(""); I32(line);
    }

    public void ReturnStatus(int value) { U8(0x79); I32(value); }

    public void ReturnValue(int ordinal, string name, object value)
    {
        U8(0xAC); U16(ordinal); BVarChar(name); U8(1); I32(0); U16(0);
        // The type comes from the value rather than from the parameter's declaration, so a string
        // that looks like a date comes back as datetime. SQL Server returns the declared type.
        var column = new ResultColumn(name, ResultColumn.Infer(value));
        WriteTypeInfo(column);
        WriteValue(column, value);
    }

    public void ColMetadata(IReadOnlyList<ResultColumn> columns)
    {
        U8(0x81); U16(columns.Count);
        foreach (var column in columns)
        {
            I32(0);
            // Every column is flagged nullable with updatability unknown, whatever its definition,
            // whereas SQL Server sets these bits per column.
            U16(0x0001 | 0x0008 | (column.IsIdentity ? 0x0010 : 0));
            WriteTypeInfo(column);
            BVarChar(column.Name);
        }
    }

    void WriteTypeInfo(ResultColumn column)
    {
        switch (column.Wire)
        {
            case WireType.Int4: U8(0x26); U8(4); break;
            case WireType.Int8: U8(0x26); U8(8); break;
            case WireType.Bit: U8(0x68); U8(1); break;
            case WireType.Float: U8(0x6D); U8(8); break;
            // The length is always 17 bytes, the widest form, whereas SQL Server sends 5, 9, 13 or
            // 17 bytes according to precision; WriteValue likewise writes 17.
            case WireType.Decimal: U8(0x6A); U8(17); U8(column.Precision); U8(column.Scale); break;
            case WireType.DateTime: U8(0x6F); U8(8); break;
            case WireType.Guid: U8(0x24); U8(16); break;
            case WireType.NVarChar: U8(0xE7); U16(column.MaxChars < 0 ? 0xFFFF : column.MaxChars * 2); stream.Write(Collation); break;
            // Binary columns are always declared varbinary(max), while SQL Server sends the
            // declared length.
            case WireType.VarBinary: U8(0xA5); U16(0xFFFF); break;
        }
    }

    public void Row(IReadOnlyList<ResultColumn> columns, object[] values)
    {
        U8(0xD1);
        for (int i = 0; i < columns.Count; i++) WriteValue(columns[i], values[i]);
    }

    void WriteValue(ResultColumn column, object value)
    {
        if (value is DBNull) value = null;
        switch (column.Wire)
        {
            case WireType.Int4:
                if (value == null) U8(0); else { U8(4); I32((int)Values.ToLong(value)); }
                break;
            case WireType.Int8:
                if (value == null) U8(0); else { U8(8); I64(Values.ToLong(value)); }
                break;
            case WireType.Bit:
                if (value == null) U8(0); else { U8(1); U8(Values.ToLong(value) != 0 ? 1 : 0); }
                break;
            case WireType.Float:
                if (value == null) U8(0); else { U8(8); I64(BitConverter.DoubleToInt64Bits(Values.ToDouble(value))); }
                break;
            case WireType.Decimal:
                if (value == null) { U8(0); break; }
                {
                    decimal d = Math.Round(Values.ToDecimal(value), column.Scale);
                    var integer = new System.Numerics.BigInteger(Math.Abs(d) * (decimal)Math.Pow(10, column.Scale));
                    var magnitude = new byte[16];
                    integer.TryWriteBytes(magnitude, out _, isUnsigned: true);
                    U8(17); U8(d < 0 ? 0 : 1); stream.Write(magnitude);
                }
                break;
            case WireType.DateTime:
                if (value == null) { U8(0); break; }
                {
                    var date = Values.ToDate(value);
                    var origin = new DateTime(1900, 1, 1);
                    int days = (int)Math.Floor((date - origin).TotalDays);
                    var time = date - origin.AddDays(days);
                    U8(8); I32(days); I32((int)Math.Round(time.TotalMilliseconds * 0.3));
                }
                break;
            case WireType.Guid:
                if (value == null) U8(0); else { U8(16); stream.Write(Guid.Parse(Values.ToText(value)).ToByteArray()); }
                break;
            case WireType.NVarChar:
                {
                    var bytes = value == null ? null : Encoding.Unicode.GetBytes(Values.ToText(value));
                    if (column.MaxChars >= 0)
                    {
                        if (bytes == null) U16(0xFFFF); else { U16(bytes.Length); stream.Write(bytes); }
                    }
                    else Plp(bytes);
                }
                break;
            case WireType.VarBinary:
                Plp(value == null ? null : value as byte[] ?? Encoding.Unicode.GetBytes(Values.ToText(value)));
                break;
        }
    }

    void Plp(byte[] bytes)
    {
        if (bytes == null) { I64(-1); return; }
        I64(bytes.Length);
        if (bytes.Length > 0) { I32(bytes.Length); stream.Write(bytes); }
        I32(0);
    }
}

public enum WireType { Int4, Int8, Bit, Float, Decimal, DateTime, Guid, NVarChar, VarBinary }

/// <summary>A column of a result set, with the TDS type it is sent as.</summary>
public sealed class ResultColumn
{
    public string Name;
    public WireType Wire;
    public byte Precision = 38, Scale;
    public int MaxChars = 4000;
    public bool IsIdentity;

    public ResultColumn(string name, SqlType type)
    {
        Name = name;
        // Several kinds are sent as a wider or different TDS type than SQL Server uses. Tinyint
        // and smallint go out as 4-byte int, and real as 8-byte float. Money becomes
        // decimal(19,4), and date, datetime2 and datetimeoffset become datetime. Varchar and all
        // remaining kinds become nvarchar. SQL Server sends each kind in its own type.
        switch (type?.Kind)
        {
            case SqlKind.Int: case SqlKind.SmallInt: case SqlKind.TinyInt: Wire = WireType.Int4; break;
            case SqlKind.BigInt: Wire = WireType.Int8; break;
            case SqlKind.Bit: Wire = WireType.Bit; break;
            case SqlKind.Float: case SqlKind.Real: Wire = WireType.Float; break;
            case SqlKind.Decimal: Wire = WireType.Decimal; Precision = type.Precision == 0 ? (byte)18 : type.Precision; Scale = type.Scale; break;
            case SqlKind.Money: Wire = WireType.Decimal; Precision = 19; Scale = 4; break;
            case SqlKind.DateTime: case SqlKind.DateTime2: case SqlKind.Date: case SqlKind.DateTimeOffset: Wire = WireType.DateTime; break;
            case SqlKind.Guid: Wire = WireType.Guid; break;
            case SqlKind.VarBinary: Wire = WireType.VarBinary; break;
            default: Wire = WireType.NVarChar; MaxChars = type == null || type.Length < 0 || type.Length > 4000 ? -1 : Math.Max(type.Length, 1); break;
        }
    }

    /// <summary>The type of a value that comes with no declared type.</summary>
    public static SqlType Infer(object value) => value switch
    {
        null or DBNull => new SqlType(SqlKind.NVarChar) { Length = 4000 },
        long l => new SqlType(l is >= int.MinValue and <= int.MaxValue ? SqlKind.Int : SqlKind.BigInt),
        int => new SqlType(SqlKind.Int),
        double => new SqlType(SqlKind.Float),
        decimal => new SqlType(SqlKind.Decimal) { Precision = 38, Scale = 10 },
        byte[] => new SqlType(SqlKind.VarBinary) { Length = -1 },
        string s when Values.IsDateText(s) => new SqlType(SqlKind.DateTime),
        _ => new SqlType(SqlKind.NVarChar) { Length = 4000 },
    };
}
