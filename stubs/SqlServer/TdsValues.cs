// SQL Server stand-in for this project's tests and example: TDS encoding of results (COLMETADATA, ROW,
// DONE*, ERROR, ENVCHANGE, LOGINACK) and decoding of RPC parameters into TdsParam values.
using System;
using System.Collections.Generic;
using System.Globalization;
using System.IO;
using System.Numerics;
using System.Text;

namespace SqlServerStandIn;

/// <summary>Reads little-endian TDS data from a message.</summary>
struct Reader
{
    readonly byte[] _d;
    public int Pos;
    public Reader(byte[] d) { _d = d; Pos = 0; }
    public byte U8() => _d[Pos++];
    public ushort U16() { var v = BitConverter.ToUInt16(_d, Pos); Pos += 2; return v; }
    public int I32() { var v = BitConverter.ToInt32(_d, Pos); Pos += 4; return v; }
    public uint U32() { var v = BitConverter.ToUInt32(_d, Pos); Pos += 4; return v; }
    public ulong U64() { var v = BitConverter.ToUInt64(_d, Pos); Pos += 8; return v; }
    public byte[] Bytes(int n) { var v = new byte[n]; Buffer.BlockCopy(_d, Pos, v, 0, n); Pos += n; return v; }
    public string Ucs2(int chars) { var s = Encoding.Unicode.GetString(_d, Pos, chars * 2); Pos += chars * 2; return s; }
    public string BVarchar() => Ucs2(U8());
}

/// <summary>Builds a token stream.</summary>
sealed class TokenWriter
{
    // Latin1_General_CI_AS: LCID 0x0409, CI/AS flags, sort id 52.
    public static readonly byte[] Collation = { 0x09, 0x04, 0xD0, 0x00, 0x34 };
    /// <summary>
    /// Every ERROR token names this fixed server. SQL Server sends its own instance name.
    /// </summary>
    const string ServerName = "SQLSTANDIN";

    readonly MemoryStream _ms = new();
    public long Length { get => _ms.Length; set { _ms.SetLength(value); _ms.Position = value; } }
    public byte[] ToArray() => _ms.ToArray();
    public void Patch(long pos, byte orBits) => _ms.GetBuffer()[pos] |= orBits;

    public void U8(byte v) => _ms.WriteByte(v);
    public void U16(int v) { U8((byte)v); U8((byte)(v >> 8)); }
    public void I32(int v) => Bytes(BitConverter.GetBytes(v));
    public void I64(long v) => Bytes(BitConverter.GetBytes(v));
    public void Bytes(byte[] v) => _ms.Write(v, 0, v.Length);
    public void BVarchar(string s) { U8((byte)s.Length); Bytes(Encoding.Unicode.GetBytes(s)); }
    public void UsVarchar(string s) { U16(s.Length); Bytes(Encoding.Unicode.GetBytes(s)); }

    public void EnvChange(byte type, string newValue, string oldValue)
    {
        U8(0xE3); U16(3 + 2 * (newValue.Length + oldValue.Length)); U8(type); BVarchar(newValue); BVarchar(oldValue);
    }

    public void EnvChange(byte type, byte[] newValue, byte[] oldValue)
    {
        U8(0xE3); U16(3 + newValue.Length + oldValue.Length); U8(type);
        U8((byte)newValue.Length); Bytes(newValue); U8((byte)oldValue.Length); Bytes(oldValue);
    }

    public void LoginAck()
    {
        const string prog = "SQL Server stand-in";
        // LOGINACK always reports TDS 7.4 and a fixed program name and version, whatever the
        // client asked for. SQL Server negotiates the TDS version and reports its real build.
        U8(0xAD); U16(10 + 2 * prog.Length);
        U8(1);                                         // SQL_TSQL
        Bytes(new byte[] { 0x74, 0x00, 0x00, 0x04 });  // TDS 7.4
        BVarchar(prog);
        Bytes(new byte[] { 12, 0, 0x07, 0xD0 });       // version 12.0.2000
    }

    public void Done(byte token, int status, int curCmd, long count)
    {
        U8(token); U16(status); U16(curCmd); I64(count);
    }

    public void Error(int number, string message, byte severity = 16)
    {
        if (message.Length > 4000) message = message[..4000];
        U8(0xAA);
        U16(4 + 1 + 1 + 2 + 2 * message.Length + 1 + 2 * ServerName.Length + 1 + 4);
        // The state is always 1. The procedure name is always empty and the line field is always
        // 1. SQL Server sends the error's real state, procedure and line.
        I32(number); U8(1); U8(severity);
        UsVarchar(message); BVarchar(ServerName); BVarchar(""); I32(1);
    }
}

/// <summary>Encodes what the T-SQL side reports. Each statement ends in DONE (DONEINPROC inside an RPC);
/// the previous one gets DONE_MORE when another token follows.</summary>
sealed class TokenSink : IBatchSink
{
    const int DoneMore = 0x01, DoneError = 0x02, DoneCount = 0x10;
    readonly TokenWriter _w;
    readonly bool _inProc;
    long _lastDone = -1;
    bool _anyDone, _anyError;
    public string? LastError;

    public TokenSink(TokenWriter w, bool inProc) { _w = w; _inProc = inProc; }

    void Next()
    {
        if (_lastDone >= 0) _w.Patch(_lastDone, DoneMore);
        _lastDone = -1;
    }

    void StatementDone(int status, int curCmd, long count)
    {
        _lastDone = _w.Length + 1;
        _anyDone = true;
        _w.Done(_inProc ? (byte)0xFF : (byte)0xFD, status, curCmd, count);
    }

    public void Rows(ResultSet result)
    {
        Next();
        long start = _w.Length;
        try { TdsValues.WriteResult(_w, result); }
        catch (Exception e)
        {
            _w.Length = start;
            Error(50000, "cannot send result: " + e.Message);
            return;
        }
        StatementDone(DoneCount, 0xC1, result.Rows.Count);   // 0xC1: SELECT, not counted as rows affected
    }

    public void Done(long? rowCount)
    {
        Next();
        StatementDone(rowCount.HasValue ? DoneCount : 0, 0, rowCount ?? 0);
    }

    public void Error(int number, string message)
    {
        Next();
        _w.Error(number, message);
        StatementDone(DoneError, 0, 0);
        _anyError = true;
        LastError = $"{number}: {message}";
    }

    /// <summary>Ends the request: final DONE, or RETURNSTATUS + DONEPROC for an RPC.</summary>
    public void Finish(bool more)
    {
        if (_inProc)
        {
            Next();
            // RETURNSTATUS is always 0 here, whereas SQL Server sends the value the procedure
            // returned.
            _w.U8(0x79); _w.I32(0);
            _w.Done(0xFE, (more ? DoneMore : 0) | (_anyError ? DoneError : 0), 0xE0, 0);
        }
        else if (!_anyDone) _w.Done(0xFD, 0, 0, 0);
    }
}

static class TdsValues
{
    static readonly DateTime Base1900 = new(1900, 1, 1);

    // ---- results ----

    enum Kind { Int, Decimal, Float, Bit, DateTime, NVarChar, NVarCharMax, VarBinary, VarBinaryMax }

    public static void WriteResult(TokenWriter w, ResultSet rs)
    {
        int n = rs.Columns.Count;
        var kinds = new Kind[n];
        var sizes = new int[n];
        var precs = new byte[n];
        var scales = new byte[n];
        w.U8(0x81); w.U16(n);
        for (int i = 0; i < n; i++)
        {
            Column c = rs.Columns[i];
            Type t = c.ClrType;
            w.I32(0);                                  // user type
            // Every column gets the same flags and is marked nullable. SQL Server sends each
            // column's real nullability and updatability.
            w.U16(0x0009);                             // nullable, updatable unknown
            // The wire type depends only on the CLR type. Every DateTime is sent as DATETIME, and
            // any type not listed is sent as NVARCHAR text. SQL Server sends each column's
            // declared type, such as date, datetime2 or uniqueidentifier.
            if (t == typeof(int) || t == typeof(long) || t == typeof(short) || t == typeof(byte))
            {
                kinds[i] = Kind.Int;
                sizes[i] = t == typeof(long) ? 8 : t == typeof(short) ? 2 : t == typeof(byte) ? 1 : 4;
                w.U8(0x26); w.U8((byte)sizes[i]);
            }
            else if (t == typeof(decimal))
            {
                kinds[i] = Kind.Decimal;
                DecimalShape(rs, i, c, out precs[i], out scales[i]);
                w.U8(0x6A); w.U8(17); w.U8(precs[i]); w.U8(scales[i]);
            }
            else if (t == typeof(double) || t == typeof(float))
            {
                kinds[i] = Kind.Float; sizes[i] = t == typeof(float) ? 4 : 8;
                w.U8(0x6D); w.U8((byte)sizes[i]);
            }
            else if (t == typeof(bool)) { kinds[i] = Kind.Bit; w.U8(0x68); w.U8(1); }
            else if (t == typeof(DateTime)) { kinds[i] = Kind.DateTime; w.U8(0x6F); w.U8(8); }
            else if (t == typeof(byte[]))
            {
                int longest = Longest(rs, i, v => ((byte[])v).Length);
                bool max = c.MaxLength == -1 || c.MaxLength > 8000 || longest > 8000;
                kinds[i] = max ? Kind.VarBinaryMax : Kind.VarBinary;
                w.U8(0xA5); w.U16(max ? 0xFFFF : Math.Max(Math.Max(c.MaxLength, longest), 1));
            }
            else
            {
                int longest = Longest(rs, i, v => Text(v).Length);
                bool max = c.MaxLength == -1 || c.MaxLength > 4000 || longest > 4000;
                kinds[i] = max ? Kind.NVarCharMax : Kind.NVarChar;
                int chars = c.MaxLength > 0 ? Math.Max(c.MaxLength, longest) : 4000;
                // Every string column carries this one fixed collation. SQL Server sends each
                // column's own collation.
                w.U8(0xE7); w.U16(max ? 0xFFFF : Math.Max(chars, 1) * 2); w.Bytes(TokenWriter.Collation);
            }
            w.BVarchar(c.Name);
        }
        foreach (var row in rs.Rows)
        {
            w.U8(0xD1);
            for (int i = 0; i < n; i++) WriteValue(w, kinds[i], sizes[i], scales[i], row[i]);
        }
    }

    static int Longest(ResultSet rs, int col, Func<object, int> length)
    {
        int m = 0;
        foreach (var row in rs.Rows)
            if (row[col] is { } v && v is not DBNull) m = Math.Max(m, length(v));
        return m;
    }

    static string Text(object v) => v as string ?? Convert.ToString(v, CultureInfo.InvariantCulture) ?? "";

    /// <summary>Precision and scale from the column; scale from the values when the column gives none;
    /// precision widened when a value needs more digits.</summary>
    static void DecimalShape(ResultSet rs, int col, Column c, out byte prec, out byte scale)
    {
        int s = c.Precision > 0 ? c.Scale : 0;
        if (c.Precision == 0)
            foreach (var row in rs.Rows)
                if (row[col] is { } v && v is not DBNull) s = Math.Max(s, (decimal.GetBits(Convert.ToDecimal(v))[3] >> 16) & 0xFF);
        s = Math.Min(s, 28);
        int p = c.Precision > 0 ? Math.Min((int)c.Precision, 38) : 18;
        foreach (var row in rs.Rows)
            if (row[col] is { } v && v is not DBNull)
                p = Math.Max(p, BigInteger.Abs(Unscaled(Convert.ToDecimal(v), s)).ToString().Length);
        prec = (byte)Math.Min(Math.Max(p, s), 38);
        scale = (byte)s;
    }

    /// <summary>value * 10^scale as an integer, rounded half away from zero as SQL Server does.</summary>
    static BigInteger Unscaled(decimal v, int scale)
    {
        v = decimal.Round(v, scale, MidpointRounding.AwayFromZero);
        int[] bits = decimal.GetBits(v);
        int vs = (bits[3] >> 16) & 0xFF;
        var m = (BigInteger)(uint)bits[0] | ((BigInteger)(uint)bits[1] << 32) | ((BigInteger)(uint)bits[2] << 64);
        m *= BigInteger.Pow(10, scale - vs);
        return bits[3] < 0 ? -m : m;
    }

    static void WriteValue(TokenWriter w, Kind kind, int size, byte scale, object? v)
    {
        bool isNull = v is null || v is DBNull;
        switch (kind)
        {
            case Kind.Int:
                if (isNull) { w.U8(0); break; }
                w.U8((byte)size);
                long l = Convert.ToInt64(v, CultureInfo.InvariantCulture);
                if (size == 8) w.I64(l); else if (size == 4) w.I32((int)l); else if (size == 2) w.U16((int)l); else w.U8((byte)l);
                break;
            case Kind.Decimal:
                if (isNull) { w.U8(0); break; }
                BigInteger m = Unscaled(Convert.ToDecimal(v, CultureInfo.InvariantCulture), scale);
                byte[] b = BigInteger.Abs(m).ToByteArray(isUnsigned: true);
                if (b.Length > 16) throw new OverflowException("decimal value too large");
                w.U8(17); w.U8(m.Sign < 0 ? (byte)0 : (byte)1);
                w.Bytes(b); w.Bytes(new byte[16 - b.Length]);
                break;
            case Kind.Float:
                if (isNull) { w.U8(0); break; }
                w.U8((byte)size);
                if (size == 4) w.Bytes(BitConverter.GetBytes(Convert.ToSingle(v, CultureInfo.InvariantCulture)));
                else w.Bytes(BitConverter.GetBytes(Convert.ToDouble(v, CultureInfo.InvariantCulture)));
                break;
            case Kind.Bit:
                if (isNull) { w.U8(0); break; }
                w.U8(1); w.U8(Convert.ToBoolean(v, CultureInfo.InvariantCulture) ? (byte)1 : (byte)0);
                break;
            case Kind.DateTime:
                if (isNull) { w.U8(0); break; }
                EncodeDateTime(Convert.ToDateTime(v, CultureInfo.InvariantCulture), out int days, out uint ticks);
                w.U8(8); w.I32(days); w.I32((int)ticks);
                break;
            case Kind.NVarChar:
                if (isNull) { w.U16(0xFFFF); break; }
                byte[] s = Encoding.Unicode.GetBytes(Text(v!));
                w.U16(s.Length); w.Bytes(s);
                break;
            case Kind.VarBinary:
                if (isNull) { w.U16(0xFFFF); break; }
                w.U16(((byte[])v!).Length); w.Bytes((byte[])v!);
                break;
            case Kind.NVarCharMax:
            case Kind.VarBinaryMax:
                if (isNull) { w.I64(-1); break; }
                byte[] data = kind == Kind.NVarCharMax ? Encoding.Unicode.GetBytes(Text(v!)) : (byte[])v!;
                w.I64(data.Length);
                if (data.Length > 0) { w.I32(data.Length); w.Bytes(data); }
                w.I32(0);                              // PLP terminator
                break;
        }
    }

    /// <summary>DATETIME: days since 1900-01-01 and 1/300 s ticks since midnight, rounded.</summary>
    public static void EncodeDateTime(DateTime d, out int days, out uint ticks)
    {
        days = (d.Date - Base1900).Days;
        long t = (d.TimeOfDay.Ticks * 3 + 50000) / 100000;
        if (t >= 25920000) { days++; t = 0; }
        ticks = (uint)t;
    }

    static DateTime DecodeDateTime(int days, uint ticks) =>
        Base1900.AddDays(days).AddTicks((long)Math.Round(ticks * 10000000.0 / 300.0 / 10000.0) * 10000);

    // ---- RPC parameters ----

    public static TdsParam ReadParam(ref Reader r)
    {
        string name = r.BVarchar();
        r.U8();                                        // status flags (output parameters are not used)
        byte type = r.U8();
        object value;
        string sqlType;
        switch (type)
        {
            case 0x30: value = (int)r.U8(); sqlType = "tinyint"; break;
            case 0x34: value = (int)(short)r.U16(); sqlType = "smallint"; break;
            case 0x38: value = r.I32(); sqlType = "int"; break;
            case 0x7F: value = (long)r.U64(); sqlType = "bigint"; break;
            case 0x32: value = r.U8() != 0; sqlType = "bit"; break;
            case 0x3B: value = (double)BitConverter.Int32BitsToSingle(r.I32()); sqlType = "real"; break;
            case 0x3E: value = BitConverter.Int64BitsToDouble((long)r.U64()); sqlType = "float"; break;
            case 0x3C: value = Money(ref r, 8); sqlType = "money"; break;
            case 0x7A: value = Money(ref r, 4); sqlType = "smallmoney"; break;
            case 0x3D: value = DateTimeValue(ref r, 8); sqlType = "datetime"; break;
            case 0x3A: value = DateTimeValue(ref r, 4); sqlType = "smalldatetime"; break;
            case 0x1F: value = DBNull.Value; sqlType = "nvarchar(1)"; break;
            case 0x26:                                 // INTN
            {
                byte max = r.U8();
                sqlType = max switch { 1 => "tinyint", 2 => "smallint", 8 => "bigint", _ => "int" };
                value = r.U8() switch { 0 => DBNull.Value, 1 => (int)r.U8(), 2 => (int)(short)r.U16(), 4 => r.I32(), _ => (long)r.U64() };
                break;
            }
            case 0x68:                                 // BITN
                r.U8(); sqlType = "bit";
                value = r.U8() == 0 ? DBNull.Value : r.U8() != 0;
                break;
            case 0x6D:                                 // FLTN
            {
                byte max = r.U8(); sqlType = max == 4 ? "real" : "float";
                value = r.U8() switch { 0 => DBNull.Value, 4 => (double)BitConverter.Int32BitsToSingle(r.I32()), _ => BitConverter.Int64BitsToDouble((long)r.U64()) };
                break;
            }
            case 0x6E:                                 // MONEYN
            {
                byte max = r.U8(); sqlType = max == 4 ? "smallmoney" : "money";
                byte len = r.U8();
                value = len == 0 ? DBNull.Value : Money(ref r, len);
                break;
            }
            case 0x6F:                                 // DATETIMN
            {
                byte max = r.U8(); sqlType = max == 4 ? "smalldatetime" : "datetime";
                byte len = r.U8();
                value = len == 0 ? DBNull.Value : DateTimeValue(ref r, len);
                break;
            }
            case 0x6A:                                 // DECIMALN
            case 0x6C:                                 // NUMERICN
            {
                r.U8();
                byte prec = r.U8(), scale = r.U8();
                sqlType = $"{(type == 0x6A ? "decimal" : "numeric")}({prec},{scale})";
                byte len = r.U8();
                if (len == 0) { value = DBNull.Value; break; }
                bool positive = r.U8() == 1;
                var m = new BigInteger(r.Bytes(len - 1), isUnsigned: true);
                string digits = m.ToString().PadLeft(scale + 1, '0');
                if (scale > 0) digits = digits[..^scale] + "." + digits[^scale..];
                value = decimal.Parse((positive ? "" : "-") + digits, CultureInfo.InvariantCulture);
                break;
            }
            case 0x28:                                 // DATEN
                sqlType = "date";
                value = r.U8() == 0 ? DBNull.Value : DateTime.MinValue.AddDays(UInt24(ref r));
                break;
            case 0x2A:                                 // DATETIME2N
            {
                byte scale = r.U8();
                sqlType = $"datetime2({scale})";
                byte len = r.U8();
                if (len == 0) { value = DBNull.Value; break; }
                ulong time = 0;
                for (int i = 0; i < len - 3; i++) time |= (ulong)r.U8() << (8 * i);
                long ticks = (long)time * (long)Math.Pow(10, 7 - scale);
                value = DateTime.MinValue.AddDays(UInt24(ref r)).AddTicks(ticks);
                break;
            }
            case 0xE7: case 0xEF: case 0xA7: case 0xAF:    // NVARCHAR, NCHAR, VARCHAR, CHAR
            {
                bool unicode = type is 0xE7 or 0xEF;
                ushort max = r.U16();
                r.Bytes(5);                            // collation
                string baseName = type switch { 0xE7 => "nvarchar", 0xEF => "nchar", 0xA7 => "varchar", _ => "char" };
                sqlType = max == 0xFFFF ? baseName + "(max)" : $"{baseName}({(unicode ? max / 2 : max)})";
                byte[]? bytes = max == 0xFFFF ? Plp(ref r) : ShortBytes(ref r);
                // VARCHAR and CHAR are always decoded with code page 1252, and the collation
                // skipped above is ignored. SQL Server uses the code page of that collation.
                value = bytes == null ? DBNull.Value : (unicode ? Encoding.Unicode : Encoding.GetEncoding(1252)).GetString(bytes);
                break;
            }
            case 0xA5: case 0xAD:                      // VARBINARY, BINARY
            {
                ushort max = r.U16();
                sqlType = max == 0xFFFF ? "varbinary(max)" : $"{(type == 0xA5 ? "varbinary" : "binary")}({max})";
                byte[]? bytes = max == 0xFFFF ? Plp(ref r) : ShortBytes(ref r);
                value = bytes == null ? DBNull.Value : bytes;
                break;
            }
            case 0x63: case 0x23:                      // NTEXT, TEXT
            {
                r.I32();                               // max length
                r.Bytes(5);                            // collation
                sqlType = type == 0x63 ? "ntext" : "text";
                int len = r.I32();
                value = len == -1 ? DBNull.Value : (type == 0x63 ? Encoding.Unicode : Encoding.GetEncoding(1252)).GetString(r.Bytes(len));
                break;
            }
            default:
                // Unlisted parameter types throw here, such as uniqueidentifier, time,
                // datetimeoffset or table-valued parameters. SQL Server accepts all of these.
                throw new NotSupportedException($"parameter {name}: TDS type 0x{type:X2} is not supported");
        }
        return new TdsParam(name, value, sqlType);
    }

    static int UInt24(ref Reader r) => r.U8() | (r.U8() << 8) | (r.U8() << 16);

    static decimal Money(ref Reader r, int len)
    {
        if (len == 4) return r.I32() / 10000m;
        long hi = r.I32();
        uint lo = r.U32();
        return ((hi << 32) | lo) / 10000m;
    }

    static DateTime DateTimeValue(ref Reader r, int len)
    {
        if (len == 4) { int days = r.U16(); int minutes = r.U16(); return Base1900.AddDays(days).AddMinutes(minutes); }
        int d = r.I32();
        return DecodeDateTime(d, r.U32());
    }

    static byte[]? ShortBytes(ref Reader r)
    {
        ushort len = r.U16();
        return len == 0xFFFF ? null : r.Bytes(len);
    }

    static byte[]? Plp(ref Reader r)
    {
        ulong total = r.U64();
        if (total == ulong.MaxValue) return null;
        var ms = new MemoryStream();
        for (uint chunk = r.U32(); chunk != 0; chunk = r.U32()) ms.Write(r.Bytes((int)chunk));
        return ms.ToArray();
    }
}
