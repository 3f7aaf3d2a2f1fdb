// SQL Server stand-in, T-SQL side: the interpreter. Carries out a batch statement by statement:
// variables, SET/SELECT assignments, IF/WHILE/BEGIN...END and RETURN itself, the rest on
// PostgreSQL (rewritten), reporting each result set, row count and error to the sink as SQL
// Server would. CREATE FUNCTION becomes a PL/pgSQL function.
using System;
using System.Collections.Generic;
using System.Linq;
using System.Text;
using System.Text.RegularExpressions;
using Npgsql;

namespace SqlServerStandIn;

public sealed class Runner
{
    sealed class Var { public string PgType = ""; public object? Value; }
    enum Flow { Next, Return, Abort, Break, Continue }

    readonly Session session;
    readonly IBatchSink sink;
    readonly Dictionary<string, Var> vars = new(StringComparer.OrdinalIgnoreCase);
    readonly Dictionary<string, object?> parms = new(StringComparer.OrdinalIgnoreCase);
    long rowCount;
    int lastError;

    Runner(Session s, IBatchSink k, IReadOnlyList<TdsParam> ps)
    {
        session = s; sink = k;
        foreach (var p in ps) parms[p.Name.StartsWith('@') ? p.Name : "@" + p.Name] = p.Value;
    }

    public static void Run(string batch, IReadOnlyList<TdsParam> ps, Session session, IBatchSink sink)
    {
        if (!session.TSqlReady)
        {
            // After this, PostgreSQL reads ambiguous date strings day first, while SQL Server with
            // the us_english language reported at login reads them month first.
            using (var c = new NpgsqlCommand("SET datestyle TO ISO, DMY", session.Pg)) c.ExecuteNonQuery();
            session.TSqlReady = true;
        }
        // The server splits the batch on GO lines here, while SQL Server itself does not recognize
        // GO, which only client tools treat as a batch separator, and reports a syntax error for
        // it.
        foreach (var piece in Regex.Split(batch, @"^[ \t]*GO[ \t]*\r?$", RegexOptions.Multiline | RegexOptions.IgnoreCase))
        {
            List<Stmt> stmts;
            try { stmts = Parser.Parse(Lexer.Nest(Lexer.Tokenize(piece))); }
            catch (TSqlError e) { sink.Error(e.Number, e.Message); continue; }   // a batch that does not parse runs nothing
            var run = new Runner(session, sink, ps);
            stmts.ForEach(run.Declare);
            run.Block(stmts);
        }
    }

    /// <summary>T-SQL variables belong to the whole batch, whatever block declares them.</summary>
    void Declare(Stmt s)
    {
        switch (s)
        {
            case DeclareStmt d: foreach (var (n, t, _) in d.Vars) vars[n] = new Var { PgType = Rewriter.PgType(t, false) }; break;
            case BlockStmt b: b.Body.ForEach(Declare); break;
            case IfStmt i: Declare(i.Then); if (i.Else != null) Declare(i.Else); break;
            case WhileStmt w: Declare(w.Body); break;
        }
    }

    Flow Block(List<Stmt> list)
    {
        foreach (var s in list)
        {
            var f = Exec(s);
            if (f != Flow.Next) return f;
        }
        return Flow.Next;
    }

    Flow Exec(Stmt s)
    {
        try
        {
            switch (s)
            {
                case BlockStmt b: return Block(b.Body);
                case IfStmt i: return Cond(i.Cond) ? Exec(i.Then) : i.Else != null ? Exec(i.Else) : Flow.Next;
                case WhileStmt w:
                    while (Cond(w.Cond))
                    {
                        var f = Exec(w.Body);
                        if (f == Flow.Break) break;
                        if (f is Flow.Return or Flow.Abort) return f;
                    }
                    return Flow.Next;
                case BreakStmt br: return br.Continue ? Flow.Continue : Flow.Break;
                case ReturnStmt: return Flow.Return;
                case DeclareStmt d:      // declared when the batch starts (Declare); here only the initial values
                    foreach (var (name, _, init) in d.Vars) if (init != null) Assign(name, "=", init);
                    return Flow.Next;
                case SetStmt st: Assign(st.Name, st.Op, st.Expr); return Flow.Next;
                case SelectAssignStmt sa: SelectAssign(sa); return Flow.Next;
                // PRINT sends nothing to the client here, while SQL Server returns its text as an
                // informational message.
                case PrintStmt: case NoopStmt: return Flow.Next;
                case CreateFunctionStmt cf: { var sql = Function(cf); Guard(() => { NonQuery(sql); return 0; }); sink.Done(null); return Flow.Next; }
                case SqlStmt q: Sql(q.Toks); return Flow.Next;
            }
            return Flow.Next;
        }
        catch (PostgresException e)
        {
            var (num, abort) = MapError(e);
            lastError = num;
            sink.Error(num, e.MessageText);
            return abort ? Flow.Abort : Flow.Next;
        }
        catch (TSqlError e)
        {
            lastError = e.Number;
            sink.Error(e.Number, e.Message);
            return e.AbortsBatch ? Flow.Abort : Flow.Next;
        }
    }

    /// <summary>
    /// A PostgreSQL error whose SQLSTATE is not listed comes back as number 50000, a number SQL
    /// Server itself gives only to user messages raised without a number.
    /// </summary>
    static (int, bool) MapError(PostgresException e) => e.SqlState switch
    {
        "23505" => (2627, false), "23502" => (515, false), "23503" or "23514" => (547, false),
        "22012" => (8134, false), "22003" => (8115, false), "22001" => (8152, false), "21000" => (512, false),
        "22P02" => (8114, true), "22007" or "22008" => (241, true), "42P01" => (208, true), "42703" => (207, true),
        "42601" => (102, true), "42883" => (195, true), "42804" or "42846" => (206, true), "40P01" => (1205, true),
        "42P07" or "42723" => (2714, false), "42702" => (209, true),
        var c when c.StartsWith("42") => (50000, true),
        _ => (50000, false),
    };

    // ---- values ----------------------------------------------------------------------------

    string VarText(string name)
    {
        if (vars.TryGetValue(name, out var v)) return Rewriter.Literal(v.Value, v.PgType);
        if (parms.TryGetValue(name, out var p)) return Rewriter.Literal(p, null);
        switch (name.ToUpperInvariant())
        {
            case "@@ROWCOUNT": return rowCount.ToString();
            case "@@ERROR": return lastError.ToString();
            // Only 0 or 1 here, while SQL Server counts nested BEGIN TRANSACTION levels.
            case "@@TRANCOUNT": return session.InTransaction ? "1" : "0";
            // Always NULL here, while SQL Server gives the last identity value inserted in the
            // session.
            case "@@IDENTITY": return "NULL";
        }
        throw new TSqlError(137, $"Must declare the scalar variable \"{name}\".");
    }

    Var Target(string name) => vars.TryGetValue(name, out var v) ? v : throw new TSqlError(137, $"Must declare the scalar variable \"{name}\".");

    static List<Tok> Cast(List<Tok> expr, string pgType) =>
        new() { new Tok(K.Word, "CAST"), new Tok(K.Group, "", new List<Tok> { new Tok(K.Group, "", expr), new Tok(K.Word, "AS"), new Tok(K.Raw, pgType) }) };

    static List<Tok> Compound(string name, string op, List<Tok> expr) =>
        op == "=" ? expr : new List<Tok> { new Tok(K.Var, name), new Tok(K.Op, op[..1]), new Tok(K.Group, "", expr) };

    void Assign(string name, string op, List<Tok> expr)
    {
        var v = Target(name);
        Lock(expr, true);                                   // SET @v = (SELECT ... FROM T WITH (UPDLOCK, ...))
        var q = new List<Tok> { new Tok(K.Word, "SELECT") };
        q.AddRange(Cast(Compound(name, op, expr), v.PgType));
        v.Value = Guard(() => Scalar(Rewriter.ToPg(q, VarText)));
    }

    void SelectAssign(SelectAssignStmt sa)
    {
        var q = new List<Tok> { new Tok(K.Word, "SELECT") };
        foreach (var (name, op, expr) in sa.Items)
        {
            if (q.Count > 1) q.Add(new Tok(K.Comma, ","));
            q.AddRange(Cast(Compound(name, op, expr), Target(name).PgType));
        }
        q.AddRange(sa.Rest);
        var sql = Rewriter.ToPg(q, VarText);
        var last = Guard(() =>
        {
            object?[]? row = null; long n = 0;
            using var cmd = new NpgsqlCommand(sql, session.Pg);
            using var r = cmd.ExecuteReader();
            while (r.Read()) { row = new object?[r.FieldCount]; r.GetValues(row!); n++; }
            rowCount = n;
            return row;
        });
        if (last != null) for (int i = 0; i < sa.Items.Count; i++) vars[sa.Items[i].Name].Value = last[i];
    }

    bool Cond(List<Tok> cond)
    {
        var q = new List<Tok> { new Tok(K.Word, "SELECT"), new Tok(K.Word, "CASE"), new Tok(K.Word, "WHEN") };
        q.AddRange(cond);
        q.AddRange(new[] { new Tok(K.Word, "THEN"), new Tok(K.Num, "1"), new Tok(K.Word, "ELSE"), new Tok(K.Num, "0"), new Tok(K.Word, "END") });
        var sql = Rewriter.ToPg(q, VarText);
        return Convert.ToInt32(Guard(() => Scalar(sql))) == 1;
    }

    object? Scalar(string sql)
    {
        using var cmd = new NpgsqlCommand(sql, session.Pg);
        var o = cmd.ExecuteScalar();
        return o is DBNull ? null : o;
    }

    void NonQuery(string sql)
    {
        using var cmd = new NpgsqlCommand(sql, session.Pg);
        cmd.ExecuteNonQuery();
    }

    /// <summary>Inside a transaction, one statement's failure must not abort the PostgreSQL transaction.</summary>
    T Guard<T>(Func<T> f)
    {
        if (!session.InTransaction) return f();
        NonQuery("SAVEPOINT tsql_stmt");
        try { var r = f(); NonQuery("RELEASE SAVEPOINT tsql_stmt"); return r; }
        catch (Exception e) when (e is PostgresException or TSqlError) { NonQuery("ROLLBACK TO SAVEPOINT tsql_stmt"); NonQuery("RELEASE SAVEPOINT tsql_stmt"); throw; }
    }

    // ---- plain statements ------------------------------------------------------------------

    void Sql(List<Tok> toks)
    {
        Lock(toks, toks[0].U is "SELECT" or "INSERT" or "UPDATE" or "DELETE");
        var sql = Rewriter.ToPg(toks, VarText);
        var first = toks[0].U;
        if (first == "WITH") first = toks.FirstOrDefault(t => t.Kind == K.Word && t.U is "SELECT" or "INSERT" or "UPDATE" or "DELETE")?.U ?? first;
        var (rs, n) = Guard(() =>
        {
                using var cmd = new NpgsqlCommand(sql, session.Pg) { CommandTimeout = 0 };
            using var r = cmd.ExecuteReader();
            if (r.FieldCount == 0) return ((ResultSet?)null, (long)r.RecordsAffected);
            var set = Results.Read(r, Rewriter.ResultNames(toks), Rewriter.Names(toks));
            return (set, set.Rows.Count);
        });
        rowCount = n;
        if (rs != null) sink.Rows(rs);
        else sink.Done(first is "INSERT" or "UPDATE" or "DELETE" ? n : null);
    }

    /// <summary>Drops the table hints of toks (see Hints) and, inside a transaction, locks the tables they lock.</summary>
    void Lock(List<Tok> toks, bool dml)
    {
        // A hinted table is locked whole, in a mode that also blocks plain INSERT, UPDATE and
        // DELETE from others, unlike SQL Server's row or page update locks; outside a transaction
        // the hints are only dropped.
        foreach (var table in Hints(toks, dml))
            if (session.InTransaction)
                Guard(() => { NonQuery(Rewriter.ToPg(new List<Tok> { new(K.Word, "LOCK"), new(K.Word, "TABLE"), table, new(K.Raw, "IN SHARE ROW EXCLUSIVE MODE") }, VarText)); return 0; });
    }

    /// <summary>Table hints: WITH (...) after a table of a SELECT/INSERT/UPDATE/DELETE is dropped; the tables
    /// hinted UPDLOCK, XLOCK, HOLDLOCK or TABLOCKX are given back, to be locked against other such readers
    /// and writers until the transaction ends, as SQL Server holds them.</summary>
    static List<Tok> Hints(List<Tok> l, bool dml)
    {
        var locked = new List<Tok>();
        for (int i = 0; dml && i < l.Count; i++)
        {
            if (l[i].Kind == K.Group) { locked.AddRange(Hints(l[i].Items!, true)); continue; }
            if (!(l[i].Is("WITH") && i > 0 && i + 1 < l.Count && l[i + 1].Kind == K.Group && l[i - 1].Kind is K.Word or K.QName)) continue;
            int t = i - 1;
            while (t > 0 && !(l[t - 1].Kind == K.Word && l[t - 1].U is "FROM" or "JOIN" or "UPDATE" or "INTO")) t--;
            if (t + 2 < i && l[t + 1].Kind == K.Dot) t += 2;            // dbo.TABLE
            if (l[i + 1].Items!.Any(h => h.Kind == K.Word && h.U is "UPDLOCK" or "XLOCK" or "HOLDLOCK" or "TABLOCKX")) locked.Add(l[t]);
            l.RemoveRange(i, 2); i--;
        }
        return locked;
    }

    // ---- CREATE FUNCTION → PL/pgSQL --------------------------------------------------------

    string Function(CreateFunctionStmt f)
    {
        var names = new Dictionary<string, string>(StringComparer.OrdinalIgnoreCase);
        var types = new Dictionary<string, string>(StringComparer.OrdinalIgnoreCase);
        var ps = new List<string>();
        foreach (var (n, t) in f.Params)
        {
            names[n] = "p_" + n.TrimStart('@').ToLowerInvariant(); types[n] = Rewriter.PgType(t, false);
            ps.Add(names[n] + " " + types[n]);
        }
        var decl = new StringBuilder();
        void Declares(Stmt s)
        {
            switch (s)
            {
                case DeclareStmt d:
                    foreach (var (n, t, _) in d.Vars)
                    {
                        names[n] = "v_" + n.TrimStart('@').ToLowerInvariant(); types[n] = Rewriter.PgType(t, false);
                        decl.Append($"{names[n]} {types[n]};\n");
                    }
                    break;
                case BlockStmt b: b.Body.ForEach(Declares); break;
                case IfStmt i: Declares(i.Then); if (i.Else != null) Declares(i.Else); break;
                case WhileStmt w: Declares(w.Body); break;
            }
        }
        Declares(f.Body);
        string Name(string n) => names.TryGetValue(n, out var x) ? x : throw new TSqlError(137, $"Must declare the scalar variable \"{n}\".");
        string Pg(List<Tok> e) => Rewriter.ToPg(e, Name);
        string ret = Rewriter.PgType(f.Returns, false);
        var body = new StringBuilder();
        void Emit(Stmt s)
        {
            switch (s)
            {
                case BlockStmt b: b.Body.ForEach(Emit); break;
                case DeclareStmt d:
                    foreach (var (n, _, init) in d.Vars) if (init != null) body.Append($"{Name(n)} := {Pg(Cast(init, types[n]))};\n");
                    break;
                case SetStmt st: body.Append($"{Name(st.Name)} := {Pg(Cast(Compound(st.Name, st.Op, st.Expr), types[st.Name]))};\n"); break;
                case SelectAssignStmt sa:
                {
                    var q = new List<Tok> { new Tok(K.Word, "SELECT") };
                    for (int i = 0; i < sa.Items.Count; i++)
                    {
                        if (i > 0) q.Add(new Tok(K.Comma, ","));
                        q.AddRange(Cast(Compound(sa.Items[i].Name, sa.Items[i].Op, sa.Items[i].Expr), types[sa.Items[i].Name]));
                        q.Add(new Tok(K.Word, "AS")); q.Add(new Tok(K.Word, "c" + i));
                    }
                    q.AddRange(sa.Rest);
                    body.Append($"FOR tsql_row IN {Pg(q)} LOOP\n");
                    for (int i = 0; i < sa.Items.Count; i++) body.Append($"{Name(sa.Items[i].Name)} := tsql_row.c{i};\n");
                    body.Append("END LOOP;\n");
                    break;
                }
                case IfStmt i:
                    body.Append($"IF {Pg(i.Cond)} THEN\n"); Emit(i.Then);
                    if (i.Else != null) { body.Append("ELSE\n"); Emit(i.Else); }
                    body.Append("END IF;\n");
                    break;
                case WhileStmt w: body.Append($"WHILE {Pg(w.Cond)} LOOP\n"); Emit(w.Body); body.Append("END LOOP;\n"); break;
                case BreakStmt br: body.Append(br.Continue ? "CONTINUE;\n" : "EXIT;\n"); break;
                case ReturnStmt r: body.Append(r.Expr == null ? "RETURN NULL;\n" : $"RETURN {Pg(Cast(r.Expr, ret))};\n"); break;
                case SqlStmt q: body.Append(Pg(q.Toks)).Append(";\n"); break;
            }
        }
        Emit(f.Body);
        // CREATE OR REPLACE overwrites an existing function, while SQL Server's CREATE FUNCTION
        // fails with error 2714 when the name is already taken.
        return $"CREATE OR REPLACE FUNCTION {f.Name.ToLowerInvariant()}({string.Join(", ", ps)}) RETURNS {ret} LANGUAGE plpgsql AS $tsql$\n"
             + $"DECLARE\ntsql_row record;\n{decl}BEGIN\n{body}RETURN NULL;\nEND\n$tsql$";
    }
}
