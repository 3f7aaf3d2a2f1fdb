// SQL Server stand-in, T-SQL side: the rewriter. Turns one T-SQL statement (nested tokens) into
// PostgreSQL text: variables become typed literals, and what PostgreSQL reads differently is
// rewritten ([names], dbo., ISNULL, CONVERT/CAST types, IIF, DATEADD/DATEDIFF parts, TOP,
// 'alias' = expr, INSERT without INTO, DELETE without FROM or with a FROM join, T-SQL DDL types).
// The rest (text + text, LEN, REPLICATE, STR, GETDATE, implicit conversions) is in compat.sql.
using System;
using System.Collections.Generic;
using System.Globalization;
using System.Linq;
using System.Text;
using System.Text.RegularExpressions;

namespace SqlServerStandIn;

public static class Rewriter
{
    // Words PostgreSQL reserves that T-SQL code may use as [bracketed] names.
    static readonly HashSet<string> PgReserved = new(StringComparer.OrdinalIgnoreCase)
    {
        "ALL","ANALYSE","ANALYZE","AND","ANY","ARRAY","AS","ASC","ASYMMETRIC","BOTH","CASE","CAST","CHECK","COLLATE","COLUMN",
        "CONSTRAINT","CREATE","CURRENT_CATALOG","CURRENT_DATE","CURRENT_ROLE","CURRENT_TIME","CURRENT_TIMESTAMP","CURRENT_USER",
        "DEFAULT","DEFERRABLE","DESC","DISTINCT","DO","ELSE","END","EXCEPT","FALSE","FETCH","FOR","FOREIGN","FROM","GRANT",
        "GROUP","HAVING","IN","INITIALLY","INTERSECT","INTO","LATERAL","LEADING","LIMIT","LOCALTIME","LOCALTIMESTAMP","NOT",
        "NULL","OFFSET","ON","ONLY","OR","ORDER","PLACING","PRIMARY","REFERENCES","RETURNING","SELECT","SESSION_USER","SOME",
        "SYMMETRIC","TABLE","THEN","TO","TRAILING","TRUE","UNION","UNIQUE","USER","USING","VARIADIC","WHEN","WHERE","WINDOW",
        "WITH","INSERT","UPDATE","DELETE","PRINT","VALUE","VALUES","TYPE"
    };
    static readonly HashSet<string> SelectEnd = new(StringComparer.OrdinalIgnoreCase)
    { "FROM", "WHERE", "GROUP", "ORDER", "HAVING", "UNION", "EXCEPT", "INTERSECT", "INTO", "FOR", "OPTION" };

    /// <summary>PostgreSQL text for one statement; vars gives the PostgreSQL text of a @variable.</summary>
    public static string ToPg(List<Tok> stmt, Func<string, string> vars)
    {
        var l = Level(Subst(stmt, vars), true);
        var sb = new StringBuilder();
        Emit(sb, l);
        return sb.ToString();
    }

    /// <summary>Original spelling of the names a statement writes (lower case → as written), for result column names.</summary>
    public static Dictionary<string, string> Names(List<Tok> stmt)
    {
        var d = new Dictionary<string, string>(StringComparer.Ordinal);
        var aliases = new HashSet<string>();
        void Walk(List<Tok> l)
        {
            for (int i = 0; i < l.Count; i++)
            {
                var x = l[i];
                if (x.Kind == K.Group) { Walk(x.Items!); continue; }
                if (x.Kind is K.Word or K.QName or K.Str)
                {
                    bool alias = i > 0 && l[i - 1].Is("AS") || x.Kind == K.Str && i + 1 < l.Count && l[i + 1].IsOp("=");
                    var key = x.Text.ToLowerInvariant();
                    if (x.Kind == K.Str && !alias) continue;
                    if (alias ? aliases.Add(key) : !d.ContainsKey(key)) d[key] = x.Text;
                }
            }
        }
        Walk(stmt);
        return d;
    }

    /// <summary>The column names SQL Server gives the outer SELECT's columns (alias, column name, or ""
    /// for an expression); null when the list has a *.</summary>
    public static List<string>? ResultNames(List<Tok> stmt)
    {
        int s = 0;
        while (s < stmt.Count && !stmt[s].Is("SELECT")) s++;
        if (s == stmt.Count) return null;
        int i = s + 1;
        if (i < stmt.Count && (stmt[i].Is("DISTINCT") || stmt[i].Is("ALL"))) i++;
        if (i + 1 < stmt.Count && stmt[i].Is("TOP")) i += 2;
        int end = i;
        while (end < stmt.Count && !(stmt[end].Kind == K.Word && SelectEnd.Contains(stmt[end].Text))) end++;
        var names = new List<string>();
        foreach (var it in Split(stmt.GetRange(i, end - i)))
        {
            if (it.Count == 0 || it[^1].IsOp("*")) return null;
            var last = it[^1];
            bool name = last.Kind is K.Word or K.QName or K.Str;
            if (it.Count >= 3 && it[0].Kind is K.Str or K.Word or K.QName && it[1].IsOp("=")) names.Add(it[0].Text);
            else if (name && it.Count >= 2 && it[^2].Is("AS")) names.Add(last.Text);
            else if (name && last.Kind != K.Str && (it.Count == 1 || it[^2].Kind == K.Dot)) names.Add(last.Text);
            else if (name && last.Kind != K.Str && it.Count >= 2 && it[^2].Kind is not (K.Dot or K.Op) && !last.Is("END")) names.Add(last.Text);
            else names.Add("");
        }
        return names;
    }

    static List<Tok> Subst(List<Tok> l, Func<string, string> vars) =>
        l.Select(x => x.Kind switch
        {
            K.Group => new Tok(K.Group, "", Subst(x.Items!, vars)),
            K.Var => new Tok(K.Raw, vars(x.Text)),
            _ => new Tok(x.Kind, x.Text),
        }).ToList();

    static List<List<Tok>> Split(List<Tok> l)
    {
        var r = new List<List<Tok>> { new() };
        foreach (var x in l) if (x.Kind == K.Comma) r.Add(new()); else r[^1].Add(x);
        return r;
    }

    static List<Tok> Join(IEnumerable<List<Tok>> parts)
    {
        var r = new List<Tok>();
        foreach (var p in parts) { if (r.Count > 0) r.Add(new Tok(K.Comma, ",")); r.AddRange(p); }
        return r;
    }

    static Tok W(string s) => new(K.Word, s);
    static Tok Raw(string s) => new(K.Raw, s);
    static Tok G(List<Tok> items) => new(K.Group, "", items);

    static string QuoteName(string n) => "\"" + n.Replace("\"", "\"\"") + "\"";

    static Tok Name(Tok q) =>
        Regex.IsMatch(q.Text, "^[A-Za-z_][A-Za-z0-9_]*$")
            ? (PgReserved.Contains(q.Text) ? Raw(QuoteName(q.Text.ToLowerInvariant())) : W(q.Text))
            : Raw(QuoteName(q.Text));

    static List<Tok> Level(List<Tok> src, bool top)
    {
        var l = new List<Tok>();
        for (int i = 0; i < src.Count; i++)
        {
            var x = src[i];
            if (x.Kind == K.Group) { l.Add(G(Level(x.Items!, false))); continue; }
            if ((x.Kind == K.Word || x.Kind == K.QName) && x.Text.Equals("dbo", StringComparison.OrdinalIgnoreCase)
                && i + 2 < src.Count && src[i + 1].Kind == K.Dot && src[i + 2].Kind is K.Word or K.QName) { i++; continue; }
            if (x.Kind == K.Str && l.Count > 0 && l[^1].Is("AS")) { l.Add(Raw(QuoteName(x.Text))); continue; }   // AS 'alias'
            l.Add(x.Kind == K.QName ? Name(x) : x);
        }
        Calls(l);
        Selects(l);
        if (top && l.Count > 0) Statement(l);
        return l;
    }

    /// <summary>Function calls PostgreSQL spells differently.</summary>
    static void Calls(List<Tok> l)
    {
        for (int i = 0; i + 1 < l.Count; i++)
        {
            if (l[i].Kind != K.Word || l[i + 1].Kind != K.Group) continue;
            if (i > 0 && l[i - 1].Kind == K.Dot) continue;
            var g = l[i + 1]; var args = Split(g.Items!);
            switch (l[i].U)
            {
                case "ISNULL":
                    // ISNULL(x, literal) keeps x's type (compat.sql's tsql_isnull); otherwise COALESCE.
                    if (args.Count == 2 && Lit(args[1]) is string lit)
                    { l[i] = W("tsql_isnull"); l[i + 1] = G(Join(new[] { args[0], new List<Tok> { new Tok(K.Str, lit) } })); }
                    else l[i] = W("COALESCE");
                    break;
                case "CONVERT" when args.Count >= 2:
                {
                    var type = TypeText(args[0]);
                    var pg = PgType(type, true);
                    var expr = args[1];
                    // The style argument is used only when the target is a character type and is
                    // dropped otherwise. SQL Server also applies a style when converting a string
                    // to datetime, such as style 103 for day/month/year text; here that text is
                    // read by PostgreSQL's own date parsing instead.
                    if (args.Count > 2 && IsCharType(type))
                        expr = new List<Tok> { W("tsql_style"), G(Join(new[] { expr, args[2] })) };
                    l[i] = W("CAST"); l[i + 1] = G(expr.Append(W("AS")).Append(Raw(pg)).ToList());
                    break;
                }
                case "CAST":
                {
                    var items = g.Items!;
                    int a = items.FindLastIndex(t => t.Is("AS"));
                    if (a < 0) break;
                    var pg = PgType(TypeText(items.Skip(a + 1).ToList()), true);
                    g.Items = items.Take(a + 1).Append(Raw(pg)).ToList();
                    break;
                }
                case "IIF" when args.Count == 3:
                {
                    var c = new List<Tok> { W("CASE"), W("WHEN") };
                    c.AddRange(args[0]); c.Add(W("THEN")); c.AddRange(args[1]); c.Add(W("ELSE")); c.AddRange(args[2]); c.Add(W("END"));
                    l[i] = Raw(""); l[i + 1] = G(c);
                    break;
                }
                case "DATEADD" or "DATEDIFF" or "DATEPART" when args[0].Count == 1 && args[0][0].Kind == K.Word:
                    args[0][0] = new Tok(K.Str, DatePart(args[0][0].Text));
                    for (int k = l[i].U == "DATEADD" ? 2 : 1; k < args.Count; k++)   // a number as a date: days since 1900-01-01
                        if (Lit(args[k]) is string n && args[k][^1].Kind == K.Num) args[k] = new List<Tok> { W("tsql_day"), G(args[k]) };
                    l[i + 1] = G(Join(args));
                    break;
            }
        }
    }

    static string? Lit(List<Tok> a) =>
        a.Count == 1 && a[0].Kind is K.Str or K.Num ? a[0].Text
        : a.Count == 2 && a[0].IsOp("-") && a[1].Kind == K.Num ? "-" + a[1].Text : null;

    static string DatePart(string p) => p.ToLowerInvariant() switch
    {
        "yy" or "yyyy" => "year", "mm" or "m" => "month", "dd" or "d" => "day", "hh" => "hour",
        "mi" or "n" => "minute", "ss" or "s" => "second", "dw" or "weekday" => "dow", var o => o,
    };

    /// <summary>SELECT lists: 'alias' = expr and alias = expr become expr AS alias; TOP n becomes LIMIT n.</summary>
    static void Selects(List<Tok> l)
    {
        for (int s = 0; s < l.Count; s++)
        {
            if (!l[s].Is("SELECT")) continue;
            int i = s + 1;
            if (i < l.Count && (l[i].Is("DISTINCT") || l[i].Is("ALL"))) i++;
            if (i + 1 < l.Count && l[i].Is("TOP"))
            {
                var n = l[i + 1];
                l.RemoveRange(i, 2);
                // LIMIT is appended to the end of the token list at this nesting level, after any
                // ORDER BY or UNION. So TOP on the first SELECT of a UNION limits the combined
                // result here, while SQL Server applies TOP to that one SELECT only.
                l.Add(W("LIMIT")); l.Add(n.Kind == K.Group ? n : new Tok(K.Num, n.Text));
            }
            int end = i;
            while (end < l.Count && !(l[end].Kind == K.Word && SelectEnd.Contains(l[end].Text))) end++;
            var items = Split(l.GetRange(i, end - i));
            bool changed = false;
            for (int k = 0; k < items.Count; k++)
            {
                var it = items[k];
                if (it.Count >= 3 && it[0].Kind is K.Str or K.Word or K.Raw && it[1].IsOp("=") && !it[0].Is("CASE"))
                {
                    var alias = it[0].Kind == K.Str ? Raw(QuoteName(it[0].Text)) : it[0];
                    items[k] = it.Skip(2).Append(W("AS")).Append(alias).ToList();
                    changed = true;
                }
            }
            if (changed) { l.RemoveRange(i, end - i); l.InsertRange(i, Join(items)); }
        }
    }

    /// <summary>Statement forms: INSERT without INTO, DELETE without FROM or with a FROM join, T-SQL DDL.</summary>
    static void Statement(List<Tok> l)
    {
        var first = l[0].U;
        if (first == "INSERT" && l.Count > 1 && !l[1].Is("INTO")) l.Insert(1, W("INTO"));
        else if (first == "DELETE" && l.Count > 1)
        {
            int t = l[1].Is("FROM") ? 2 : 1;
            if (t >= l.Count) return;
            var target = l[t].Text;
            int from = t + 1;
            while (from < l.Count && l[from].Kind == K.Dot) from += 2;     // schema.table
            if (from < l.Count && l[from].Is("FROM"))
            {
                int where = l.FindIndex(from, x => x.Is("WHERE"));
                var fromList = l.GetRange(from + 1, (where < 0 ? l.Count : where) - from - 1);
                string table = target, alias = target;
                for (int k = 0; k < fromList.Count; k++)
                {
                    if (fromList[k].Kind != K.Word || (k > 0 && fromList[k - 1].Kind == K.Dot)) continue;
                    int a = k + 1; if (a < fromList.Count && fromList[a].Is("AS")) a++;
                    string? al = a < fromList.Count && fromList[a].Kind == K.Word && !IsJoinWord(fromList[a].Text) ? fromList[a].Text : null;
                    if (fromList[k].Text.Equals(target, StringComparison.OrdinalIgnoreCase)) { table = fromList[k].Text; alias = al ?? table; break; }
                    if (al != null && al.Equals(target, StringComparison.OrdinalIgnoreCase)) { table = fromList[k].Text; alias = al; break; }
                }
                var sub = new List<Tok> { W("SELECT"), Raw(alias + ".ctid"), W("FROM") };
                sub.AddRange(fromList);
                if (where >= 0) sub.AddRange(l.Skip(where));
                var r = new List<Tok> { W("DELETE"), W("FROM"), W(table), W("WHERE"), W("ctid"), W("IN"), G(sub) };
                l.Clear(); l.AddRange(r);
            }
            else if (t == 1) l.Insert(1, W("FROM"));
        }
        else if ((first == "CREATE" || first == "ALTER") && l.Count > 2 && l[1].Is("TABLE")) Ddl(l);
        else if (first == "DROP" && l.Count > 2 && l[1].Is("INDEX") && l.FindIndex(x => x.Is("ON")) is var on and > 0) l.RemoveRange(on, l.Count - on);
        else if (first == "CREATE" && l.Any(x => x.Is("INDEX")))
        {
            l.RemoveAll(x => x.Is("CLUSTERED") || x.Is("NONCLUSTERED"));
            int g = l.FindIndex(x => x.Kind == K.Group);
            // Everything after the key column group is dropped, including an INCLUDE list or a
            // WHERE filter. A filtered UNIQUE index therefore enforces uniqueness over all rows
            // here, not only over the filtered rows as in SQL Server.
            if (g >= 0) { l[g].Items!.RemoveAll(x => x.Is("ASC")); l.RemoveRange(g + 1, l.Count - g - 1); }   // WITH (...), ON [PRIMARY]
        }
    }

    static bool IsJoinWord(string w) => w.ToUpperInvariant() is "INNER" or "LEFT" or "RIGHT" or "FULL" or "CROSS" or "JOIN"
        or "ON" or "WHERE" or "OUTER" or "WITH" or "GROUP" or "ORDER";

    /// <summary>CREATE TABLE / ALTER TABLE ADD: T-SQL column types, IDENTITY, CLUSTERED and storage options.</summary>
    static void Ddl(List<Tok> l)
    {
        void Column(List<Tok> c)
        {
            if (c.Count < 2 || c[0].Kind is not (K.Word or K.Raw) || c[0].Text.ToUpperInvariant() is "CONSTRAINT" or "PRIMARY" or "UNIQUE" or "FOREIGN" or "CHECK")
            { Clean(c); return; }
            int n = c.Count > 2 && c[2].Kind == K.Group ? 3 : 2;
            var type = PgType(TypeText(c.GetRange(1, n - 1)), false);
            c.RemoveRange(1, n - 1); c.Insert(1, Raw(type));
            int id = c.FindIndex(x => x.Is("IDENTITY"));
            if (id >= 0)
            {
                // The IDENTITY(seed, increment) group is discarded, so numbering starts at 1 and
                // steps by 1 whatever the seed. GENERATED BY DEFAULT also accepts explicit values
                // in the column without SET IDENTITY_INSERT, which SQL Server requires for them.
                c.RemoveAt(id); if (id < c.Count && c[id].Kind == K.Group) c.RemoveAt(id);
                c.Insert(id, Raw("GENERATED BY DEFAULT AS IDENTITY"));
            }
            Clean(c);
        }
        static void Clean(List<Tok> c)
        {
            c.RemoveAll(x => x.Is("CLUSTERED") || x.Is("NONCLUSTERED"));
            for (int k = 0; k < c.Count; k++)
            {
                if (c[k].Kind == K.Group && k > 0 && (c[k - 1].Is("KEY") || c[k - 1].Is("UNIQUE")))
                    c[k].Items!.RemoveAll(x => x.Is("ASC") || x.Is("DESC"));
                else if (c[k].Is("WITH") && k + 1 < c.Count && c[k + 1].Kind == K.Group) { c.RemoveRange(k, 2); k--; }
                else if (c[k].Is("ON") && k + 1 < c.Count && !(c[k + 1].Is("DELETE") || c[k + 1].Is("UPDATE"))) { c.RemoveRange(k, 2); k--; }
            }
        }
        int gi = l.FindIndex(x => x.Kind == K.Group);
        if (l[0].Is("CREATE") && gi >= 0)
        {
            var cols = Split(l[gi].Items!);
            foreach (var c in cols) Column(c);
            l[gi] = G(Join(cols));
            l.RemoveRange(gi + 1, l.Count - gi - 1);        // ON [PRIMARY], WITH (...), TEXTIMAGE_ON ...
        }
        else
        {
            int add = l.FindIndex(x => x.Is("ADD"));
            if (add < 0) return;
            var rest = Split(l.GetRange(add + 1, l.Count - add - 1));
            foreach (var c in rest) { Column(c); if (!(c.Count > 0 && c[0].Kind is K.Word && c[0].U is "CONSTRAINT" or "PRIMARY" or "UNIQUE" or "FOREIGN")) c.Insert(0, W("COLUMN")); }
            l.RemoveRange(add + 1, l.Count - add - 1);
            var joined = new List<Tok>();
            for (int k = 0; k < rest.Count; k++) { if (k > 0) { joined.Add(new Tok(K.Comma, ",")); joined.Add(W("ADD")); } joined.AddRange(rest[k]); }
            l.AddRange(joined);
        }
    }

    static string TypeText(List<Tok> t)
    {
        if (t.Count == 0) return "";
        var name = t[0].Text.ToUpperInvariant();
        if (t.Count > 1 && t[1].Kind == K.Group)
            name += "(" + string.Join(",", t[1].Items!.Where(x => x.Kind != K.Comma).Select(x => x.Text.ToUpperInvariant())) + ")";
        return name;
    }

    static bool IsCharType(string t) => Regex.IsMatch(t, "^N?(VAR)?CHAR", RegexOptions.IgnoreCase);

    /// <summary>The PostgreSQL type for a T-SQL type ("NUMERIC(18,2)", "VARCHAR", "DATETIME"...).</summary>
    public static string PgType(string t, bool inCast)
    {
        var m = Regex.Match(t.Trim(), @"^\s*(\w+)\s*(?:\(([^)]*)\))?");
        var name = m.Groups[1].Value.ToUpperInvariant();
        var a = m.Groups[2].Success ? m.Groups[2].Value.Split(',').Select(s => s.Trim()).ToArray() : Array.Empty<string>();
        switch (name)
        {
            // All three map to millisecond timestamps. SQL Server's datetime2 keeps seven
            // fractional digits by default, smalldatetime keeps whole minutes, and datetime rounds
            // to steps of about 3 ms. Stored times can therefore differ from SQL Server's in their
            // last digits.
            case "DATETIME" or "SMALLDATETIME" or "DATETIME2": return "timestamp(3)";
            case "DATE": return "date";
            case "TIME": return "time";
            case "NUMERIC" or "DECIMAL" or "DEC": return a.Length == 0 ? "numeric(18,0)" : a.Length == 1 ? $"numeric({a[0]},0)" : $"numeric({a[0]},{a[1]})";
            case "MONEY": return "numeric(19,4)";
            case "SMALLMONEY": return "numeric(10,4)";
            case "INT" or "INTEGER": return "integer";
            // TINYINT and BIT share smallint with no range check. Values such as 300 or -1 are
            // stored as given here, while SQL Server rejects them for tinyint and turns any
            // nonzero value into 1 for bit.
            case "SMALLINT" or "TINYINT" or "BIT": return "smallint";
            case "BIGINT": return "bigint";
            case "FLOAT": return a.Length == 1 && int.TryParse(a[0], out var f) && f <= 24 ? "real" : "double precision";
            case "REAL": return "real";
            case "VARCHAR" or "NVARCHAR" or "CHAR" or "NCHAR" or "CHARACTER":
            {
                bool var_ = name.Contains("VAR");
                if (a.Length == 1 && a[0].Equals("MAX", StringComparison.OrdinalIgnoreCase)) return "text";
                var n = a.Length == 1 ? a[0] : inCast ? "30" : "1";
                return var_ ? $"varchar({n})" : $"char({n})";
            }
            // SYSNAME becomes unbounded text, although SQL Server defines it as nvarchar(128). XML
            // becomes plain text, so the value is not checked for well-formedness as SQL Server's
            // xml type does.
            case "TEXT" or "NTEXT" or "XML" or "SYSNAME": return "text";
            case "VARBINARY" or "BINARY" or "IMAGE": return "bytea";
            case "UNIQUEIDENTIFIER": return "uuid";
            default: return t.ToLowerInvariant();
        }
    }

    static readonly Regex SpanishTime = new(@"^(\d{1,2}/\d{1,2}/\d{2,4} +\d{1,2}:\d{2}(?::\d{2}(?:\.\d+)?)?) *([ap])\.? ?m\.?$", RegexOptions.IgnoreCase);

    /// <summary>A string literal. Dates written in the es-PY way ("5/12/2026 2:07:09 p. m.") get AM/PM.</summary>
    public static string Quote(string s)
    {
        var m = SpanishTime.Match(s);
        if (m.Success) s = m.Groups[1].Value + (char.ToLowerInvariant(m.Groups[2].Value[0]) == 'a' ? " AM" : " PM");
        return "'" + s.Replace("'", "''") + "'";
    }

    static void Emit(StringBuilder sb, List<Tok> l)
    {
        for (int i = 0; i < l.Count; i++)
        {
            var x = l[i];
            bool glue = i == 0 || x.Kind is K.Dot or K.Comma || l[i - 1].Kind == K.Dot
                        || (x.Kind == K.Group && l[i - 1].Kind is K.Word or K.Raw && !IsKeywordBeforeParen(l[i - 1]));
            if (!glue) sb.Append(' ');
            switch (x.Kind)
            {
                case K.Group: sb.Append('('); Emit(sb, x.Items!); sb.Append(')'); break;
                case K.Str: sb.Append(Quote(x.Text)); break;
                case K.Var: throw new TSqlError(137, $"Must declare the scalar variable \"{x.Text}\".");
                default: sb.Append(x.Text); break;
            }
        }
    }

    static bool IsKeywordBeforeParen(Tok t) => t.Kind == K.Word && t.U is "AS" or "IN" or "AND" or "OR" or "NOT" or "ON" or "WHERE"
        or "SELECT" or "FROM" or "JOIN" or "THEN" or "ELSE" or "WHEN" or "VALUES" or "EXISTS" or "INTO" or "BY" or "CASE" or "IS" or "END";

    /// <summary>A value as a PostgreSQL literal of the given PostgreSQL type (null type: untyped where it can be).</summary>
    public static string Literal(object? v, string? pgType)
    {
        string body;
        switch (v)
        {
            case null or DBNull: body = "NULL"; break;
            case string s: body = Quote(s); break;
            case bool b: body = b ? "1" : "0"; break;
            case DateTime d: body = "'" + d.ToString("yyyy-MM-dd HH:mm:ss.fff", CultureInfo.InvariantCulture) + "'"; pgType ??= "timestamp(3)"; break;
            case DateOnly d: body = "'" + d.ToString("yyyy-MM-dd", CultureInfo.InvariantCulture) + "'"; pgType ??= "date"; break;
            case TimeSpan or TimeOnly: body = "'" + Convert.ToString(v, CultureInfo.InvariantCulture) + "'"; pgType ??= "time"; break;
            case double or float: body = "'" + Convert.ToDouble(v).ToString("R", CultureInfo.InvariantCulture) + "'"; pgType ??= "double precision"; break;
            case byte[] bytes: body = "'\\x" + Convert.ToHexString(bytes) + "'"; pgType ??= "bytea"; break;
            case IFormattable f: body = f.ToString(null, CultureInfo.InvariantCulture); if (body.StartsWith('-')) body = "(" + body + ")"; break;
            default: body = Quote(v.ToString() ?? ""); break;
        }
        return pgType == null ? body : $"CAST({body} AS {pgType})";
    }
}
