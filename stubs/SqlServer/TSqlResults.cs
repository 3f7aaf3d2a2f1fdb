// SQL Server stand-in, T-SQL side: result sets. Reads a PostgreSQL result into a ResultSet with
// the CLR types and sizes SQL Server would report, and the column names in the case the query
// wrote them (PostgreSQL folds unquoted names to lower case).
using System;
using System.Collections.Generic;
using System.Linq;
using System.Text.RegularExpressions;
using Npgsql;

namespace SqlServerStandIn;

public static class Results
{
    /// <summary>byPosition: the names the query's SELECT list gives (Rewriter.ResultNames); else names maps
    /// PostgreSQL's lower-case names back to the query's spelling.</summary>
    public static ResultSet Read(NpgsqlDataReader r, List<string>? byPosition, Dictionary<string, string> names)
    {
        int n = r.FieldCount;
        var kinds = new string[n];
        var mods = new string[n];
        for (int i = 0; i < n; i++)
        {
            var dt = r.GetDataTypeName(i);              // e.g. "numeric(18, 2)", "character varying(20)", "timestamp(3) without time zone"
            var m = Regex.Match(dt, @"\(([^)]*)\)");
            kinds[i] = m.Success ? (dt[..m.Index] + dt[(m.Index + m.Length)..]).Trim() : dt;
            mods[i] = m.Success ? m.Groups[1].Value.Replace(" ", "") : "";
        }
        var rs = new ResultSet();
        while (r.Read())
        {
            var row = new object?[n];
            for (int i = 0; i < n; i++)
            {
                if (r.IsDBNull(i)) { row[i] = DBNull.Value; continue; }
                row[i] = kinds[i] switch
                {
                    "numeric" => Dec(r, i),
                    "smallint" or "integer" => Convert.ToInt32(r.GetValue(i)),
                    "bigint" => r.GetInt64(i),
                    "real" or "double precision" => r.GetDouble(i),
                    "boolean" => r.GetBoolean(i),
                    "timestamp without time zone" or "timestamp with time zone" or "date" => r.GetFieldValue<DateTime>(i),
                    "bytea" => r.GetFieldValue<byte[]>(i),
                    _ => r.GetValue(i) is var v && v is string or DateTime or decimal or double or int or long or bool or byte[] ? v : Convert.ToString(v, System.Globalization.CultureInfo.InvariantCulture),
                };
            }
            rs.Rows.Add(row);
        }
        for (int i = 0; i < n; i++)
        {
            var name = byPosition != null && byPosition.Count == n ? byPosition[i] : ColumnName(r.GetName(i), names);
            var vals = rs.Rows.Select(x => x[i]).Where(v => v is not DBNull).ToList();
            var mod = mods[i].Split(',');
            Column c;
            switch (kinds[i])
            {
                case "numeric":
                    if (byte.TryParse(mod[0], out var p)) c = new Column(name, typeof(decimal), p, mod.Length == 2 && byte.TryParse(mod[1], out var s) ? s : (byte)0);
                    else
                    {
                        byte sc = (byte)Math.Min(28, vals.Select(v => (int)((decimal)v!).Scale).DefaultIfEmpty(0).Max());
                        c = new Column(name, typeof(decimal), 38, sc);
                    }
                    break;
                case "smallint" or "integer": c = new Column(name, typeof(int)); break;
                case "bigint":
                    // SQL Server's COUNT/SUM of int give int: PostgreSQL's bigint results come back as int when they fit.
                    if (vals.All(v => (long)v! is >= int.MinValue and <= int.MaxValue))
                    {
                        foreach (var row in rs.Rows) if (row[i] is long l) row[i] = (int)l;
                        c = new Column(name, typeof(int));
                    }
                    else c = new Column(name, typeof(long));
                    break;
                case "real" or "double precision": c = new Column(name, typeof(double)); break;
                case "boolean": c = new Column(name, typeof(bool)); break;
                case "timestamp without time zone" or "timestamp with time zone" or "date": c = new Column(name, typeof(DateTime)); break;
                case "bytea": c = new Column(name, typeof(byte[]), MaxLength: -1); break;
                default:
                    foreach (var row in rs.Rows) if (row[i] is not (DBNull or string)) row[i] = Convert.ToString(row[i], System.Globalization.CultureInfo.InvariantCulture);
                    int len = int.TryParse(mod[0], out var ml) && ml > 0 ? ml : 4000;
                    if (rs.Rows.Any(x => x[i] is string str && str.Length > len)) len = -1;
                    c = new Column(name, typeof(string), MaxLength: len);
                    break;
            }
            rs.Columns.Add(c);
        }
        return rs;
    }

    static decimal Dec(NpgsqlDataReader r, int i)
    {
        try { return r.GetDecimal(i); }
        catch (OverflowException) { throw new TSqlError(8115, "Arithmetic overflow error converting expression to data type numeric.", false); }
    }

    /// <summary>The name as the query wrote it; PostgreSQL's "?column?" is SQL Server's unnamed column.</summary>
    static string ColumnName(string pg, Dictionary<string, string> names)
    {
        if (pg == "?column?") return "";
        if (names.TryGetValue(pg, out var orig)) return orig;
        return pg == pg.ToLowerInvariant() ? pg.ToUpperInvariant() : pg;
    }
}
