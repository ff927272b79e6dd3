/*
 * Serves one client connection over TDS. Run reads each whole message with ReadMessage and passes
 * it by packet type to the PRELOGIN, LOGIN7, batch or RPC handler. Each handler builds its reply
 * with TokenWriter, and Send splits that reply into packets of the size agreed at login.
 */
using System.Buffers.Binary;
using System.Globalization;
using System.Net.Sockets;
using System.Text;

namespace SqlServerStandIn;

/// <summary>
/// One client connection, spoken in TDS 7.4 as far as Mono's SqlClient needs: PRELOGIN without
/// encryption, LOGIN7, SQL batches, RPC calls of sp_executesql, and attention.
/// </summary>
public class TdsSession
{
    const byte SqlBatch = 0x01, Rpc = 0x03, Reply = 0x04, Attention = 0x06, Login7 = 0x10, PreLogin = 0x12;
    const ushort DoneMore = 0x01, DoneError = 0x02, DoneCount = 0x10, DoneAttention = 0x20;
    const byte TokenDone = 0xFD, TokenDoneProc = 0xFE, TokenDoneInProc = 0xFF;
    // Latin1_General_CI_AS
    static readonly byte[] Collation = { 0x09, 0x04, 0xD0, 0x00, 0x34 };

    readonly TcpClient client;
    readonly NetworkStream stream;
    readonly Server server;
    readonly ushort spid;
    int packetSize = 4096;
    SqlSession session;
    string loginDatabase;

    public TdsSession(TcpClient client, Server server, ushort spid)
    {
        this.client = client;
        stream = client.GetStream();
        this.server = server;
        this.spid = spid;
    }

    public void Run()
    {
        try
        {
            // On a reset request, only the database is switched back to the one named at login,
            // whereas SQL Server's connection reset also clears the rest of the session state,
            // such as temporary tables and SET options.
            while (ReadMessage(out byte type, out byte status, out byte[] data))
            {
                // A pooled connection that is taken again asks for its session to be reset.
                if ((status & 0x08) != 0 && session != null && session.Database != loginDatabase)
                    session.Use(loginDatabase);
                switch (type)
                {
                    case PreLogin: AnswerPreLogin(); break;
                    case Login7: if (!Login(data)) return; break;
                    case SqlBatch: Batch(data); break;
                    case Rpc: RemoteCall(data); break;
                    case Attention: Send(new TokenWriter().Done(TokenDone, DoneAttention, 0, 0)); break;
                    default: return;
                }
            }
        }
        catch (IOException) { }
        catch (Exception e) { Console.Error.WriteLine(e); }
        finally
        {
            session?.Dispose();
            client.Close();
        }
    }

    /// <summary>Reads packets up to the one marked as the last of its message.</summary>
    bool ReadMessage(out byte type, out byte status, out byte[] data)
    {
        var message = new MemoryStream();
        var header = new byte[8];
        type = status = 0;
        do
        {
            if (!ReadExactly(header))
            {
                data = null;
                return false;
            }
            type = header[0];
            status = header[1];
            var body = new byte[BinaryPrimitives.ReadUInt16BigEndian(header.AsSpan(2)) - 8];
            if (!ReadExactly(body))
            {
                data = null;
                return false;
            }
            message.Write(body);
        } while ((header[1] & 0x01) == 0);
        data = message.ToArray();
        return true;
    }

    bool ReadExactly(byte[] buffer)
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

    void Send(TokenWriter writer, byte type = Reply)
    {
        byte[] data = writer.ToArray();
        int chunk = packetSize - 8, offset = 0;
        byte packet = 1;
        do
        {
            int length = Math.Min(chunk, data.Length - offset);
            var buffer = new byte[length + 8];
            buffer[0] = type;
            buffer[1] = (byte)(offset + length == data.Length ? 0x01 : 0x00);
            BinaryPrimitives.WriteUInt16BigEndian(buffer.AsSpan(2), (ushort)buffer.Length);
            BinaryPrimitives.WriteUInt16BigEndian(buffer.AsSpan(4), spid);
            buffer[6] = packet++;
            Array.Copy(data, offset, buffer, 8, length);
            stream.Write(buffer);
            offset += length;
        } while (offset < data.Length);
    }

    void AnswerPreLogin()
    {
        Version version = ParseVersion(server.ProductVersion);
        // VERSION, ENCRYPTION (not supported), INSTOPT, THREADID, MARS (off), terminator
        var options = new (byte Token, byte[] Data)[]
        {
            (0x00, new byte[] { (byte)version.Major, (byte)Math.Max(version.Minor, 0), 0, 0, 0, 0 }),
            (0x01, new byte[] { 0x02 }),
            (0x02, new byte[] { 0x00 }),
            (0x03, Array.Empty<byte>()),
            (0x04, new byte[] { 0x00 }),
        };
        var writer = new TokenWriter();
        int offset = options.Length * 5 + 1;
        foreach (var (token, data) in options)
        {
            writer.Byte(token).UShortBigEndian((ushort)offset).UShortBigEndian((ushort)data.Length);
            offset += data.Length;
        }
        writer.Byte(0xFF);
        foreach (var (_, data) in options)
            writer.Bytes(data);
        Send(writer);
    }

    static Version ParseVersion(string text) =>
        Version.TryParse(text.Contains('.') ? text : text + ".0", out Version v) ? v : new Version(9, 0);

    bool Login(byte[] data)
    {
        string Text(int at) =>
            Encoding.Unicode.GetString(data, BitConverter.ToUInt16(data, at), BitConverter.ToUInt16(data, at + 2) * 2);
        int requestedPacketSize = BitConverter.ToInt32(data, 8);
        string user = Text(40);
        byte[] password = new byte[BitConverter.ToUInt16(data, 46) * 2];
        Array.Copy(data, BitConverter.ToUInt16(data, 44), password, 0, password.Length);
        for (int i = 0; i < password.Length; i++)
        {
            // The protocol's own scrambling of the password: XOR 0xA5, then the nibbles swapped.
            int b = password[i] ^ 0xA5;
            password[i] = (byte)(((b & 0x0F) << 4) | (b >> 4));
        }
        string database = Text(68);
        if (database.Length == 0)
            database = "master";

        var writer = new TokenWriter();
        if (!server.CheckLogin(user, Encoding.Unicode.GetString(password)))
        {
            Send(writer.Error(new SqlServerError(18456, 14, $"Login failed for user '{user}'."), server.MachineName).Done(TokenDone, DoneError, 0, 0));
            return false;
        }
        try
        {
            session = new SqlSession(server, user, database);
        }
        catch (SqlServerError e)
        {
            Send(writer.Error(e, server.MachineName).Done(TokenDone, DoneError, 0, 0));
            return false;
        }
        loginDatabase = database;
        if (requestedPacketSize >= 512 && requestedPacketSize <= 32767)
            packetSize = requestedPacketSize;

        Version version = ParseVersion(server.ProductVersion);
        writer.EnvChange(1, database, "master")
              .EnvChange(2, "us_english", "")
              .EnvChange(4, packetSize.ToString(CultureInfo.InvariantCulture), "4096");
        writer.Byte(0xE3).UShort(1 + 1 + Collation.Length + 1).Byte(7).Byte((byte)Collation.Length).Bytes(Collation).Byte(0);
        const string program = "Microsoft SQL Server";
        writer.Byte(0xAD).UShort(1 + 4 + 1 + program.Length * 2 + 4).Byte(1)
              .Bytes(new byte[] { 0x74, 0x00, 0x00, 0x04 })
              .BVarChar(program)
              .Bytes(new byte[] { (byte)version.Major, (byte)Math.Max(version.Minor, 0), 0, 0 });
        Send(writer.Done(TokenDone, 0, 0, 0));
        return true;
    }

    /// <summary>A batch begins, from TDS 7.2 on, with the ALL_HEADERS block that its first four bytes measure.</summary>
    static int SkipHeaders(byte[] data) => BitConverter.ToInt32(data, 0);

    void Batch(byte[] data)
    {
        int start = SkipHeaders(data);
        string sql = Encoding.Unicode.GetString(data, start, data.Length - start);
        Answer(session.Execute(sql, new Dictionary<string, object>(StringComparer.OrdinalIgnoreCase)), false);
    }

    /// <summary>An RPC request: only sp_executesql, whose first two parameters are the statement and its parameter list.</summary>
    void RemoteCall(byte[] data)
    {
        var reader = new ParameterReader(data, SkipHeaders(data));
        ushort nameLength = reader.UShort();
        // Only sp_executesql is run, whether it is named or given as procedure id 10; any other
        // procedure gets error 2812, where SQL Server would run it.
        bool isExecuteSql = nameLength == 0xFFFF
            ? reader.UShort() == 10
            : string.Equals(reader.Unicode(nameLength), "sp_executesql", StringComparison.OrdinalIgnoreCase);
        reader.UShort();
        if (!isExecuteSql)
        {
            Send(new TokenWriter().Error(new SqlServerError(2812, 16, "Could not find stored procedure."), server.MachineName).Done(TokenDoneProc, DoneError, 0, 0));
            return;
        }
        var parameters = new Dictionary<string, object>(StringComparer.OrdinalIgnoreCase);
        var positional = new List<object>();
        try
        {
            while (reader.More)
            {
                var (name, value) = reader.Parameter();
                if (string.IsNullOrEmpty(name))
                    positional.Add(value);
                else if (name.Equals("@stmt", StringComparison.OrdinalIgnoreCase) || name.Equals("@params", StringComparison.OrdinalIgnoreCase))
                    positional.Add(value);
                else
                    parameters[name] = value;
            }
        }
        catch (NotSupportedException e)
        {
            // A parameter of any type other than int, bit, float or character fails the whole call
            // with error 8016, though SQL Server also accepts types such as datetime, decimal and
            // varbinary.
            Send(new TokenWriter().Error(new SqlServerError(8016, 16, e.Message), server.MachineName).Done(TokenDoneProc, DoneError, 0, 0));
            return;
        }
        Answer(session.Execute((string)positional[0], parameters), true);
    }

    void Answer((List<Result> Results, SqlServerError Error) outcome, bool inProcedure)
    {
        var writer = new TokenWriter();
        byte statementDone = inProcedure ? TokenDoneInProc : TokenDone;
        for (int i = 0; i < outcome.Results.Count; i++)
        {
            Result result = outcome.Results[i];
            if (result.Columns != null)
                writer.ResultSet(result, Collation);
            bool last = i == outcome.Results.Count - 1 && outcome.Error == null && !inProcedure;
            writer.Done(statementDone, (ushort)((last ? 0 : DoneMore) | (result.RowCount >= 0 ? DoneCount : 0)), (ushort)(result.Columns != null ? 0xC1 : 0), Math.Max(result.RowCount, 0));
        }
        if (outcome.Error != null)
            writer.Error(outcome.Error, server.MachineName);
        if (inProcedure)
            writer.Byte(0x79).Int(outcome.Error == null ? 0 : -6);
        if (outcome.Error != null || inProcedure || outcome.Results.Count == 0)
            writer.Done(inProcedure ? TokenDoneProc : TokenDone, outcome.Error != null ? DoneError : (ushort)0, 0, 0);
        Send(writer);
    }
}

/// <summary>Builds the tokens of a reply, little-endian as TDS has them.</summary>
public class TokenWriter
{
    readonly MemoryStream buffer = new MemoryStream();

    public byte[] ToArray() => buffer.ToArray();
    public TokenWriter Byte(byte b) { buffer.WriteByte(b); return this; }
    public TokenWriter Bytes(byte[] b) { buffer.Write(b); return this; }
    public TokenWriter UShort(int v) => Bytes(BitConverter.GetBytes((ushort)v));
    public TokenWriter UShortBigEndian(ushort v) => Byte((byte)(v >> 8)).Byte((byte)v);
    public TokenWriter Int(int v) => Bytes(BitConverter.GetBytes(v));
    public TokenWriter Long(long v) => Bytes(BitConverter.GetBytes(v));
    public TokenWriter BVarChar(string s) => Byte((byte)s.Length).Bytes(Encoding.Unicode.GetBytes(s));
    public TokenWriter USVarChar(string s) => UShort(s.Length).Bytes(Encoding.Unicode.GetBytes(s));

    public TokenWriter EnvChange(byte type, string newValue, string oldValue) =>
        Byte(0xE3).UShort(1 + 1 + newValue.Length * 2 + 1 + oldValue.Length * 2).Byte(type).BVarChar(newValue).BVarChar(oldValue);

    public TokenWriter Done(byte token, ushort status, ushort command, long rows) =>
        Byte(token).UShort(status).UShort(command).Long(rows);

    public TokenWriter Error(SqlServerError e, string serverName)
    {
        string message = e.Message.Length > 4000 ? e.Message[..4000] : e.Message;
        return Byte(0xAA).UShort(4 + 1 + 1 + 2 + message.Length * 2 + 1 + serverName.Length * 2 + 1 + 4)
            .Int(e.Number).Byte(1).Byte(e.Class).USVarChar(message).BVarChar(serverName).BVarChar("").Int(1);
    }

    public TokenWriter ResultSet(Result result, byte[] collation)
    {
        Byte(0x81).UShort(result.Columns.Count);
        foreach (var (name, type) in result.Columns)
        {
            Int(0).UShort(0x0001);
            switch (type)
            {
                case ColumnType.Int: Byte(0x26).Byte(4); break;
                case ColumnType.BigInt: Byte(0x26).Byte(8); break;
                case ColumnType.Float: Byte(0x6D).Byte(8); break;
                // A column that is not int, bigint or float is always described as nvarchar(4000),
                // so byte arrays go out as hex text rather than as the binary type SQL Server
                // would send.
                default: Byte(0xE7).UShort(8000).Bytes(collation); break;
            }
            BVarChar(name.Length > 128 ? name[..128] : name);
        }
        foreach (object[] row in result.Rows)
        {
            Byte(0xD1);
            for (int c = 0; c < row.Length; c++)
            {
                object v = row[c];
                switch (result.Columns[c].Type)
                {
                    case ColumnType.Int: if (v == null) Byte(0); else Byte(4).Int(Convert.ToInt32(v)); break;
                    case ColumnType.BigInt: if (v == null) Byte(0); else Byte(8).Long(Convert.ToInt64(v)); break;
                    case ColumnType.Float: if (v == null) Byte(0); else Byte(8).Bytes(BitConverter.GetBytes(Convert.ToDouble(v))); break;
                    default:
                        if (v == null) { UShort(0xFFFF); break; }
                        string s = v is byte[] bytes ? Convert.ToHexString(bytes) : Convert.ToString(v, CultureInfo.InvariantCulture);
                        if (s.Length > 4000) s = s[..4000];
                        UShort(s.Length * 2).Bytes(Encoding.Unicode.GetBytes(s));
                        break;
                }
            }
        }
        return this;
    }
}

/// <summary>Reads the parameters of an RPC request: int, bit, float and string types, and NULL.</summary>
public class ParameterReader
{
    readonly byte[] data;
    int at;

    public ParameterReader(byte[] data, int at)
    {
        this.data = data;
        this.at = at;
    }

    // 0x80 and 0xFF would begin the next call of a batch of calls, which the program never sends.
    public bool More => at < data.Length && data[at] != 0x80 && data[at] != 0xFF;
    public byte Byte() => data[at++];
    public ushort UShort() { ushort v = BitConverter.ToUInt16(data, at); at += 2; return v; }
    public string Unicode(int chars) { string s = Encoding.Unicode.GetString(data, at, chars * 2); at += chars * 2; return s; }

    public (string Name, object Value) Parameter()
    {
        string name = Unicode(Byte());
        Byte();
        byte type = Byte();
        switch (type)
        {
            case 0x26: // INTN
            {
                Byte();
                int length = Byte();
                long value = length switch { 0 => 0, 1 => data[at], 2 => BitConverter.ToInt16(data, at), 4 => BitConverter.ToInt32(data, at), _ => BitConverter.ToInt64(data, at) };
                at += length;
                return (name, length == 0 ? null : value);
            }
            case 0x68: // BITN
            {
                Byte();
                int length = Byte();
                object value = length == 0 ? null : (long)data[at];
                at += length;
                return (name, value);
            }
            case 0x6D: // FLTN
            {
                Byte();
                int length = Byte();
                object value = length switch { 0 => null, 4 => (double)BitConverter.ToSingle(data, at), _ => BitConverter.ToDouble(data, at) };
                at += length;
                return (name, value);
            }
            case 0xE7: case 0xEF: case 0xA7: case 0xAF: // NVARCHAR, NCHAR, VARCHAR, CHAR
            {
                bool unicode = type == 0xE7 || type == 0xEF;
                ushort maxLength = UShort();
                at += 5;
                byte[] bytes;
                if (maxLength == 0xFFFF)
                {
                    ulong total = BitConverter.ToUInt64(data, at);
                    at += 8;
                    if (total == ulong.MaxValue)
                        return (name, null);
                    var chunks = new MemoryStream();
                    for (int chunk; (chunk = BitConverter.ToInt32(data, at)) != 0; at += 4 + chunk)
                        chunks.Write(data, at + 4, chunk);
                    at += 4;
                    bytes = chunks.ToArray();
                }
                else
                {
                    ushort length = UShort();
                    if (length == 0xFFFF)
                        return (name, null);
                    bytes = data[at..(at + length)];
                    at += length;
                }
                return (name, unicode ? Encoding.Unicode.GetString(bytes) : Encoding.Latin1.GetString(bytes));
            }
            default:
                throw new NotSupportedException($"The SQL Server stand-in takes no parameters of TDS type 0x{type:X2}.");
        }
    }
}
