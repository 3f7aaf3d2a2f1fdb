// SQL Server stand-in for this project's tests and example: the TDS 7.4 server side (Microsoft's MS-TDS):
// packet framing, PRELOGIN (no encryption), LOGIN7, SQL batches, sp_executesql RPCs, transaction-manager
// requests, the reset-connection flag and attention. One TDS connection = one PostgreSQL connection.
using System;
using System.Collections.Generic;
using System.IO;
using System.Net;
using System.Net.Sockets;
using System.Text;
using System.Threading;
using Npgsql;

namespace SqlServerStandIn;

public static class TdsServer
{
    public static void Listen(int port, string pg)
    {
        var listener = new TcpListener(IPAddress.Loopback, port);
        listener.Start();
        Console.WriteLine($"SQL Server stand-in listening on 127.0.0.1,{port} (PostgreSQL: {pg})");
        while (true)
        {
            var client = listener.AcceptTcpClient();
            new Thread(() => new TdsConnection(client, pg).Run()) { IsBackground = true }.Start();
        }
    }
}

sealed class TdsConnection
{
    // Packet types (client to server) and status bits.
    const byte SqlBatch = 0x01, Rpc = 0x03, Attention = 0x06, TransMgr = 0x0E, Login7 = 0x10, PreLogin = 0x12;
    const byte StatusEom = 0x01, StatusReset = 0x08;   // 0x10 (reset, keep the transaction) needs nothing here

    static readonly bool Trace = Environment.GetEnvironmentVariable("SQLSTANDIN_TRACE") == "1";
    static long s_nextTran;
    static int s_nextSpid = 51;

    readonly TcpClient _tcp;
    readonly NetworkStream _net;
    readonly string _pg;
    readonly ushort _spid = (ushort)Interlocked.Increment(ref s_nextSpid);
    Session? _session;
    int _packetSize = 4096;
    byte _packetId;
    long _tranId;                                  // transaction descriptor sent to the client
    readonly List<string> _savepoints = new();

    public TdsConnection(TcpClient tcp, string pg) { _tcp = tcp; _net = tcp.GetStream(); _pg = pg; _tcp.NoDelay = true; }

    public void Run()
    {
        try
        {
            while (ReadMessage(out byte type, out byte status, out byte[] data))
            {
                if (Trace) Console.WriteLine($"[spid {_spid}] message 0x{type:X2}, status 0x{status:X2}, {data.Length} bytes");
                if ((status & StatusReset) != 0 && _session != null) ResetConnection();
                switch (type)
                {
                    case PreLogin: Send(PreLoginResponse()); break;
                    case Login7: DoLogin(data); break;
                    case SqlBatch: DoBatch(data); break;
                    case Rpc: DoRpc(data); break;
                    case TransMgr: DoTransaction(data); break;
                    // The attention is read only after the previous request has finished, so
                    // nothing is cancelled, while SQL Server stops the running request before
                    // acknowledging.
                    case Attention: { var w = new TokenWriter(); w.Done(0xFD, 0x0020, 0, 0); Send(w); break; }
                    default: throw new InvalidDataException($"packet type 0x{type:X2}");
                }
            }
        }
        catch (IOException) { }
        catch (Exception e) { Console.Error.WriteLine($"[spid {_spid}] connection dropped: {e}"); }
        finally
        {
            _session?.Pg.Dispose();
            _tcp.Dispose();
        }
    }

    // ---- packets ----

    bool ReadMessage(out byte type, out byte status, out byte[] data)
    {
        var header = new byte[8];
        var ms = new MemoryStream();
        type = 0; status = 0;
        bool first = true;
        while (true)
        {
            if (!ReadExactly(header)) { data = Array.Empty<byte>(); return false; }
            if (first) { type = header[0]; status = header[1]; first = false; }
            int len = (header[2] << 8) | header[3];
            var body = new byte[len - 8];
            if (!ReadExactly(body)) { data = Array.Empty<byte>(); return false; }
            ms.Write(body);
            if ((header[1] & StatusEom) != 0) break;
        }
        data = ms.ToArray();
        return true;
    }

    bool ReadExactly(byte[] buf)
    {
        int got = 0;
        while (got < buf.Length)
        {
            int n = _net.Read(buf, got, buf.Length - got);
            if (n == 0) return false;
            got += n;
        }
        return true;
    }

    /// <summary>Sends a tabular-result message split into packets of the negotiated size.</summary>
    void Send(TokenWriter w)
    {
        byte[] data = w.ToArray();
        int max = _packetSize - 8, off = 0;
        do
        {
            int n = Math.Min(max, data.Length - off);
            bool last = off + n >= data.Length;
            var packet = new byte[n + 8];
            packet[0] = 0x04;
            packet[1] = last ? StatusEom : (byte)0;
            packet[2] = (byte)((n + 8) >> 8); packet[3] = (byte)(n + 8);
            packet[4] = (byte)(_spid >> 8); packet[5] = (byte)_spid;
            packet[6] = ++_packetId;
            Buffer.BlockCopy(data, off, packet, 8, n);
            _net.Write(packet);
            off += n;
        } while (off < data.Length);
    }

    // ---- PRELOGIN and LOGIN7 ----

    static TokenWriter PreLoginResponse()
    {
        // Options: VERSION, ENCRYPTION (0x02: not supported), INSTOPT, THREADID (empty), MARS; then their data.
        byte[][] values = { new byte[] { 12, 0, 0x07, 0xD0, 0, 0 }, new byte[] { 0x02 }, new byte[] { 0 }, Array.Empty<byte>(), new byte[] { 0 } };
        var w = new TokenWriter();
        int offset = values.Length * 5 + 1;
        for (int i = 0; i < values.Length; i++)
        {
            w.U8((byte)i);
            w.U8((byte)(offset >> 8)); w.U8((byte)offset);
            w.U8((byte)(values[i].Length >> 8)); w.U8((byte)values[i].Length);
            offset += values[i].Length;
        }
        w.U8(0xFF);
        foreach (var v in values) w.Bytes(v);
        return w;
    }

    void DoLogin(byte[] d)
    {
        int requested = BitConverter.ToInt32(d, 8);
        string At(int pos) => Encoding.Unicode.GetString(d, BitConverter.ToUInt16(d, pos), BitConverter.ToUInt16(d, pos + 2) * 2);
        // The login's user name and password are never checked, and the PostgreSQL database comes
        // from the connection string, not from this requested name, which is only echoed back to
        // the client.
        string database = At(68);
        var w = new TokenWriter();
        try
        {
            var conn = new NpgsqlConnection(_pg);
            conn.Open();
            _session = new Session { Pg = conn };
            if (database.Length == 0) database = conn.Database;
        }
        catch (Exception e)
        {
            w.Error(4060, $"Cannot open database \"{database}\" requested by the login: {e.Message}", 11);
            w.Done(0xFD, 0x0002, 0, 0);
            Send(w);
            throw new IOException("login failed");
        }
        int size = requested is >= 512 and <= 32767 ? requested : 4096;
        w.EnvChange(1, database, "master");
        w.EnvChange(2, "us_english", "");
        w.EnvChange(7, TokenWriter.Collation, Array.Empty<byte>());
        w.LoginAck();
        w.EnvChange(4, size.ToString(), _packetSize.ToString());
        w.Done(0xFD, 0, 0, 0);
        Send(w);
        _packetSize = size;
    }

    // ---- requests ----

    static void SkipAllHeaders(ref Reader r)
    {
        int total = r.I32();
        r.Pos += total - 4;
    }

    void DoBatch(byte[] d)
    {
        var r = new Reader(d);
        SkipAllHeaders(ref r);
        string text = Encoding.Unicode.GetString(d, r.Pos, d.Length - r.Pos);
        var w = new TokenWriter();
        var sink = new TokenSink(w, inProc: false);
        Run(text, Array.Empty<TdsParam>(), sink);
        sink.Finish(more: false);
        Send(w);
    }

    void DoRpc(byte[] d)
    {
        var r = new Reader(d);
        SkipAllHeaders(ref r);
        var w = new TokenWriter();
        while (true)
        {
            var sink = new TokenSink(w, inProc: true);
            try
            {
                ushort nameLen = r.U16();
                string proc = nameLen == 0xFFFF ? (r.U16() == 10 ? "sp_executesql" : "proc id") : r.Ucs2(nameLen);
                r.U16();                                   // option flags
                var ps = new List<TdsParam>();
                while (r.Pos < d.Length && d[r.Pos] is not (0xFF or 0xFE or 0x80)) ps.Add(TdsValues.ReadParam(ref r));
                // Only sp_executesql is run, by name or by procedure id 10, while SQL Server runs
                // any stored procedure.
                if (!proc.TrimStart('[').Replace("sys.", "").StartsWith("sp_executesql", StringComparison.OrdinalIgnoreCase))
                    sink.Error(2812, $"Could not find stored procedure '{proc}'.");
                else if (ps.Count == 0 || ps[0].Value is not string stmt)
                    sink.Error(8144, "Procedure or function sp_executesql has too many arguments specified.");
                else
                    Run(stmt, ps.Count > 2 ? ps.GetRange(2, ps.Count - 2) : new List<TdsParam>(), sink);
            }
            catch (Exception e)
            {
                sink.Error(50000, e.Message);
                r.Pos = d.Length;
            }
            bool more = r.Pos < d.Length;
            sink.Finish(more);
            if (!more) break;
            r.Pos++;                                       // batch separator
        }
        Send(w);
    }

    void Run(string text, IReadOnlyList<TdsParam> ps, TokenSink sink)
    {
        if (Trace)
            Console.WriteLine($"[spid {_spid}] {text}" + (ps.Count > 0 ? "  -- " + string.Join(", ", ps) : ""));
        try { TSql.Execute(text, ps, _session!, sink); }
        catch (Exception e) { sink.Error(50000, e.Message); }
        if (sink.LastError != null)
            Console.WriteLine($"[spid {_spid}] error: {sink.LastError}\n  in: {text}" + (ps.Count > 0 ? "\n  with: " + string.Join(", ", ps) : ""));
    }

    // ---- transactions ----

    void DoTransaction(byte[] d)
    {
        var r = new Reader(d);
        SkipAllHeaders(ref r);
        ushort request = r.U16();
        var w = new TokenWriter();
        try
        {
            switch (request)
            {
                case 5:                                    // TM_BEGIN_XACT
                {
                    byte iso = r.U8();
                    TranName(ref r);
                    string level = iso switch { 1 or 2 => " ISOLATION LEVEL READ COMMITTED", 3 or 5 => " ISOLATION LEVEL REPEATABLE READ", 4 => " ISOLATION LEVEL SERIALIZABLE", _ => "" };
                    Sql("BEGIN" + level);
                    _session!.InTransaction = true;
                    _savepoints.Clear();
                    _tranId = Interlocked.Increment(ref s_nextTran);
                    w.EnvChange(8, BitConverter.GetBytes(_tranId), Array.Empty<byte>());
                    break;
                }
                case 7:                                    // TM_COMMIT_XACT
                    Sql("COMMIT");
                    EndTransaction(w, 9);
                    break;
                case 8:                                    // TM_ROLLBACK_XACT
                {
                    string name = TranName(ref r);
                    int sp = name.Length > 0 ? _savepoints.LastIndexOf(name) : -1;
                    if (sp >= 0)
                    {
                        Sql($"ROLLBACK TO SAVEPOINT \"{name}\"");
                        _savepoints.RemoveRange(sp + 1, _savepoints.Count - sp - 1);
                    }
                    else
                    {
                        Sql("ROLLBACK");
                        EndTransaction(w, 10);
                    }
                    break;
                }
                case 9:                                    // TM_SAVE_XACT
                {
                    string name = TranName(ref r);
                    Sql($"SAVEPOINT \"{name}\"");
                    _savepoints.Add(name);
                    break;
                }
                default:
                    throw new NotSupportedException($"transaction manager request {request}");
            }
            w.Done(0xFD, 0, 0, 0);
        }
        catch (Exception e)
        {
            Console.WriteLine($"[spid {_spid}] transaction request {request}: {e.Message}");
            w.Error(50000, e.Message);
            w.Done(0xFD, 0x0002, 0, 0);
        }
        Send(w);
    }

    static string TranName(ref Reader r) => r.Ucs2(r.U8() / 2);   // the length byte counts bytes here

    void EndTransaction(TokenWriter w, byte envType)
    {
        _session!.InTransaction = false;
        _savepoints.Clear();
        w.EnvChange(envType, Array.Empty<byte>(), BitConverter.GetBytes(_tranId));
        _tranId = 0;
    }

    void Sql(string sql)
    {
        using var cmd = new NpgsqlCommand(sql, _session!.Pg);
        cmd.ExecuteNonQuery();
    }

    /// <summary>A pooled connection is reused: end what the previous user left open.</summary>
    void ResetConnection()
    {
        // Only an open transaction is ended, while SQL Server's connection reset also drops
        // temporary tables and restores session settings.
        if (!_session!.InTransaction) return;
        try { Sql("ROLLBACK"); Console.WriteLine($"[spid {_spid}] reset connection: open transaction rolled back"); } catch (Exception e) { Console.WriteLine($"[spid {_spid}] reset: {e.Message}"); }
        _session.InTransaction = false;
        _savepoints.Clear();
        _tranId = 0;
    }
}
