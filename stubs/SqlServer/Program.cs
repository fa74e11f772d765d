// Stand-in for Microsoft SQL Server, which can't be had here. It speaks TDS 7.4 on 127.0.0.1 to the
// program's unchanged System.Data.SqlClient (no encryption) and runs the program's T-SQL on SQLite,
// one SQLite file per database name, created on first login (and given the --schema script then).
//   dotnet stubs/SqlServer/bin/Release/net10.0/SqlServer.dll [--port 1433] [--data DIR] [--schema FILE]
// --port 0 picks a free port; the line "listening on 127.0.0.1:PORT" says it is ready.
using System.Net;
using System.Net.Sockets;
using System.Numerics;
using System.Text;
using Microsoft.Data.Sqlite;

static class Program
{
    static int Main(string[] args)
    {
        int port = 1433;
        string data = "sqldata", schema = null;
        for (int i = 0; i + 1 < args.Length; i += 2)
        {
            switch (args[i])
            {
                case "--port": port = int.Parse(args[i + 1]); break;
                case "--data": data = args[i + 1]; break;
                case "--schema": schema = args[i + 1]; break;
                default: Console.Error.WriteLine("unknown option " + args[i]); return 2;
            }
        }
        Directory.CreateDirectory(data);
        var listener = new TcpListener(IPAddress.Loopback, port);
        listener.Start();
        Console.WriteLine("listening on 127.0.0.1:{0}", ((IPEndPoint)listener.LocalEndpoint).Port);
        while (true)
        {
            TcpClient client = listener.AcceptTcpClient();
            new Thread(() => new Session(client, data, schema).Run()) { IsBackground = true }.Start();
        }
    }
}

/// <summary>One client connection: reads TDS messages and answers them.</summary>
sealed class Session
{
    public static readonly byte[] Collation = { 0x09, 0x04, 0xD0, 0x00, 0x34 };
    static long lastTransaction;
    readonly TcpClient client;
    readonly NetworkStream net;
    readonly string dataDir, schemaFile;
    int packetSize = 4096;
    Database db;
    long transaction;

    public Session(TcpClient client, string dataDir, string schemaFile)
    {
        this.client = client;
        net = client.GetStream();
        this.dataDir = dataDir;
        this.schemaFile = schemaFile;
    }

    public void Run()
    {
        try
        {
            while (true)
            {
                var (type, status, body) = Read();
                // A pooled connection handed out again starts clean.
                if ((status & 0x08) != 0 && transaction != 0) { db.Rollback(); transaction = 0; }
                var w = new TdsWriter();
                switch (type)
                {
                    case 0x12: PreLogin(w); break;
                    case 0x10: Login(body, w); break;
                    case 0x01: int skip = BitConverter.ToInt32(body, 0); db.Execute(Encoding.Unicode.GetString(body, skip, body.Length - skip), null, w, false); break;
                    case 0x03: Rpc(body, w); break;
                    case 0x0E: TransMgr(body, w); break;
                    // An attention only gets a DONE with the attention bit here. SQL Server also
                    // cancels the request in progress, but this loop finishes each request before
                    // it reads the next message.
                    case 0x06: w.Done(0xFD, 0x20, 0, 0); break;
                    // Any other message type, such as a bulk load, ends the connection here, while
                    // SQL Server handles it.
                    default: throw new InvalidDataException("packet type " + type);
                }
                Send(w.ToArray());
            }
        }
        catch (EndOfStreamException) { }
        catch (IOException) { }
        catch (Exception e) { Console.Error.WriteLine(e); }
        finally
        {
            db?.Dispose();
            client.Close();
        }
    }

    (int Type, int Status, byte[] Body) Read()
    {
        var body = new MemoryStream();
        var head = new byte[8];
        int type, status = 0;
        do
        {
            ReadExact(head);
            type = head[0];
            status |= head[1];
            var part = new byte[(head[2] << 8 | head[3]) - 8];
            ReadExact(part);
            body.Write(part);
        } while ((head[1] & 0x01) == 0);
        return (type, status, body.ToArray());
    }

    void ReadExact(byte[] buffer)
    {
        for (int at = 0; at < buffer.Length;)
        {
            int n = net.Read(buffer, at, buffer.Length - at);
            if (n == 0) throw new EndOfStreamException();
            at += n;
        }
    }

    /// <summary>Sends one reply message, split at the packet size; only the last packet has EOM.</summary>
    void Send(byte[] reply)
    {
        int room = packetSize - 8, id = 1;
        for (int at = 0; at == 0 || at < reply.Length; at += room)
        {
            int n = Math.Min(room, reply.Length - at);
            var head = new byte[] { 0x04, (byte)(at + n >= reply.Length ? 1 : 0), (byte)((n + 8) >> 8), (byte)(n + 8), 0, 0, (byte)id++, 0 };
            net.Write(head);
            net.Write(reply, at, n);
        }
    }

    static void PreLogin(TdsWriter w)
    {
        // VERSION, ENCRYPTION = NOT_SUP (nothing is encrypted), INSTOPT, MARS off.
        byte[] tokens = { 0, 1, 2, 4 };
        byte[][] values = { new byte[] { 16, 0, 0x07, 0xD0, 0, 0 }, new byte[] { 2 }, new byte[] { 0 }, new byte[] { 0 } };
        int offset = tokens.Length * 5 + 1;
        for (int i = 0; i < tokens.Length; i++)
        {
            w.U8(tokens[i]); w.U16BE(offset); w.U16BE(values[i].Length);
            offset += values[i].Length;
        }
        w.U8(0xFF);
        foreach (var v in values) w.Bytes(v);
    }

    void Login(byte[] b, TdsWriter w)
    {
        int size = Math.Clamp(BitConverter.ToInt32(b, 8), 512, 32767);
        string database = Encoding.Unicode.GetString(b, BitConverter.ToUInt16(b, 68), BitConverter.ToUInt16(b, 70) * 2);
        // An empty database name opens master here. SQL Server instead uses the login's default
        // database.
        if (database.Length == 0) database = "master";
        try
        {
            db = Database.Open(dataDir, database, schemaFile);
        }
        catch (Exception e)
        {
            w.Error(4060, $"Cannot open database \"{database}\" requested by the login. {e.Message}");
            w.Done(0xFD, 0x02, 0, 0);
            return;
        }
        w.EnvChange(1, database, "master");
        w.EnvChange(7, Collation, Array.Empty<byte>());
        w.EnvChange(2, "us_english", "");
        w.EnvChange(4, size.ToString(), packetSize.ToString());
        w.Token(0xAD, t =>
        {
            t.U8(1); t.Bytes(new byte[] { 0x74, 0, 0, 0x04 });
            t.BVarChar("Microsoft SQL Server"); t.Bytes(new byte[] { 16, 0, 0x07, 0xD0 });
        });
        w.Done(0xFD, 0, 0, 0);
        packetSize = size;
    }

    /// <summary>sp_executesql: the statement, its declarations, then the values by name.</summary>
    void Rpc(byte[] body, TdsWriter w)
    {
        var r = new TdsReader(body, BitConverter.ToInt32(body, 0));
        int nameLength = r.U16();
        if (nameLength == 0xFFFF) r.U16(); else r.Str(nameLength);
        r.U16();
        var values = new List<object>();
        var parameters = new Dictionary<string, object>(StringComparer.OrdinalIgnoreCase);
        while (r.More)
        {
            string name = r.Str(r.U8());
            int status = r.U8();
            object value = r.Value();
            values.Add(value);
            // A value sent as "default" (a null that is not DBNull) counts as not supplied.
            if (values.Count > 2 && (status & 0x02) == 0) parameters[name] = value;
        }
        // The procedure name or ID is read and ignored, so every RPC runs as sp_executesql, with
        // its first value as the statement. SQL Server runs the procedure the request names.
        db.Execute(values[0] as string ?? "", parameters, w, true);
    }

    void TransMgr(byte[] body, TdsWriter w)
    {
        int request = BitConverter.ToUInt16(body, BitConverter.ToInt32(body, 0));
        try
        {
            // Only begin, commit and rollback requests do anything here. Any other request, such
            // as a savepoint, gets a plain DONE, while SQL Server carries it out.
            if (request == 5)
            {
                db.Begin();
                transaction = Interlocked.Increment(ref lastTransaction);
                w.EnvChange(8, BitConverter.GetBytes(transaction), Array.Empty<byte>());
            }
            else if (request == 7 || request == 8)
            {
                if (request == 7) db.Commit(); else db.Rollback();
                w.EnvChange(request == 7 ? 9 : 10, Array.Empty<byte>(), BitConverter.GetBytes(transaction));
                transaction = 0;
            }
            w.Done(0xFD, 0, 0, 0);
        }
        catch (SqliteException e)
        {
            w.Error(Database.ErrorNumber(e), e.Message);
            w.Done(0xFD, 0x02, 0, 0);
        }
    }
}

/// <summary>Builds the body of a reply message.</summary>
sealed class TdsWriter
{
    readonly MemoryStream m = new MemoryStream();
    long lastDone = -1;

    public void U8(int v) => m.WriteByte((byte)v);
    public void U16(int v) { U8(v); U8(v >> 8); }
    public void U16BE(int v) { U8(v >> 8); U8(v); }
    public void I32(int v) => Bytes(BitConverter.GetBytes(v));
    public void I64(long v) => Bytes(BitConverter.GetBytes(v));
    public void Bytes(byte[] b) => m.Write(b);
    public void BVarChar(string s) { U8(s.Length); Bytes(Encoding.Unicode.GetBytes(s)); }
    public void UsVarChar(string s) { U16(s.Length); Bytes(Encoding.Unicode.GetBytes(s)); }
    public byte[] ToArray() => m.ToArray();
    public bool HasDone => lastDone >= 0;

    /// <summary>A token with a 2-byte length before its body.</summary>
    public void Token(int type, Action<TdsWriter> body)
    {
        var t = new TdsWriter();
        body(t);
        var b = t.ToArray();
        U8(type); U16(b.Length); Bytes(b);
    }

    public void EnvChange(int type, string now, string old) => Token(0xE3, t => { t.U8(type); t.BVarChar(now); t.BVarChar(old); });
    public void EnvChange(int type, byte[] now, byte[] old) => Token(0xE3, t => { t.U8(type); t.U8(now.Length); t.Bytes(now); t.U8(old.Length); t.Bytes(old); });

    public void Error(int number, string message) => Token(0xAA, t =>
    {
        t.I32(number); t.U8(1); t.U8(16);
        t.UsVarChar(message); t.BVarChar("127.0.0.1"); t.BVarChar(""); t.I32(1);
    });

    public void Done(int token, int status, int command, long rows)
    {
        U8(token); lastDone = m.Position; U16(status); U16(command); I64(rows);
    }

    /// <summary>The last DONE of a batch has no MORE bit.</summary>
    public void EndBatch()
    {
        if (lastDone < 0) Done(0xFD, 0, 0, 0);
        else m.GetBuffer()[lastDone] &= 0xFE;
    }

    public void Plp(byte[] b)
    {
        I64(b.Length);
        if (b.Length > 0) { I32(b.Length); Bytes(b); }
        I32(0);
    }
}

/// <summary>Reads the parameters of an RPC request.</summary>
sealed class TdsReader
{
    static readonly DateTime Epoch = new DateTime(1900, 1, 1);
    readonly byte[] b;
    int p;

    public TdsReader(byte[] b, int p) { this.b = b; this.p = p; }
    public bool More => p < b.Length;
    public int U8() => b[p++];
    public int U16() { p += 2; return BitConverter.ToUInt16(b, p - 2); }
    public int I32() { p += 4; return BitConverter.ToInt32(b, p - 4); }
    public byte[] Take(int n) { p += n; return b[(p - n)..p]; }
    public string Str(int chars) => Encoding.Unicode.GetString(Take(chars * 2));

    byte[] Plp()
    {
        p += 8;
        if (BitConverter.ToInt64(b, p - 8) == -1) return null;
        var all = new MemoryStream();
        for (int n; (n = I32()) != 0;) all.Write(Take(n));
        return all.ToArray();
    }

    /// <summary>One TYPE_INFO and value, as the value SQLite binds (strings, longs, doubles, bytes).</summary>
    public object Value()
    {
        int type = U8(), scale = 0, n;
        byte[] data;
        switch (type)
        {
            case 0xE7: case 0xEF: case 0xA7: case 0xAF:
                n = U16(); p += 5;
                data = n == 0xFFFF ? Plp() : (n = U16()) == 0xFFFF ? null : Take(n);
                break;
            case 0xA5: case 0xAD:
                data = U16() == 0xFFFF ? Plp() : (n = U16()) == 0xFFFF ? null : Take(n);
                break;
            case 0x22: case 0x23: case 0x63:
                I32(); if (type != 0x22) p += 5;
                data = (n = I32()) < 0 ? null : Take(n);
                break;
            case 0x6A: case 0x6C: p += 2; scale = U8(); data = (n = U8()) == 0 ? null : Take(n); break;
            case 0x2A: scale = U8(); data = (n = U8()) == 0 ? null : Take(n); break;
            case 0x28: data = (n = U8()) == 0 ? null : Take(n); break;
            default: U8(); data = (n = U8()) == 0 ? null : Take(n); break;
        }
        if (data == null) return DBNull.Value;
        switch (type)
        {
            case 0xE7: case 0xEF: case 0x63: return Encoding.Unicode.GetString(data);
            case 0xA7: case 0xAF: case 0x23: return Encoding.Latin1.GetString(data);
            case 0xA5: case 0xAD: case 0x22: return data;
            case 0x26: return data.Length switch { 1 => data[0], 2 => BitConverter.ToInt16(data), 4 => BitConverter.ToInt32(data), _ => BitConverter.ToInt64(data) };
            case 0x68: return (long)data[0];
            case 0x6D: return data.Length == 4 ? BitConverter.ToSingle(data) : BitConverter.ToDouble(data);
            case 0x6E:
                long money = data.Length == 4 ? BitConverter.ToInt32(data) : (long)BitConverter.ToInt32(data, 0) << 32 | BitConverter.ToUInt32(data, 4);
                return (double)(money / 10000m);
            case 0x6A: case 0x6C:
                decimal d = (decimal)new BigInteger(data.AsSpan(1), isUnsigned: true) / Col.Pow10(scale);
                return (double)(data[0] == 1 ? d : -d);
            case 0x6F:
                return Database.Text(data.Length == 4
                    ? Epoch.AddDays(BitConverter.ToUInt16(data, 0)).AddMinutes(BitConverter.ToUInt16(data, 2))
                    : Epoch.AddDays(BitConverter.ToInt32(data, 0)).AddMilliseconds(Math.Round(BitConverter.ToUInt32(data, 4) * 10 / 3.0)));
            case 0x28: return Database.Text(DateTime.MinValue.AddDays(data[0] | data[1] << 8 | data[2] << 16));
            case 0x2A:
                long units = 0;
                for (int i = data.Length - 4; i >= 0; i--) units = units << 8 | data[i];
                int at = data.Length - 3;
                return Database.Text(DateTime.MinValue.AddDays(data[at] | data[at + 1] << 8 | data[at + 2] << 16).AddTicks(units * (long)Math.Pow(10, 7 - scale)));
            case 0x24: return new Guid(data).ToString().ToUpperInvariant();
            default: throw new NotSupportedException($"parameter type 0x{type:X2}");
        }
    }
}
