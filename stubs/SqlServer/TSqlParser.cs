// SQL Server stand-in, T-SQL side: the statement splitter. T-SQL needs no separator between
// statements, so a statement ends where the next statement keyword starts at the top level
// (outside parentheses and CASE ... END), with the exceptions T-SQL itself makes (UNION SELECT,
// INSERT ... SELECT, UPDATE ... SET, a CTE's main statement).
using System;
using System.Collections.Generic;
using System.Linq;

namespace SqlServerStandIn;

public abstract class Stmt { }
public sealed class SqlStmt : Stmt { public List<Tok> Toks = new(); }
public sealed class DeclareStmt : Stmt { public List<(string Name, string Type, List<Tok>? Init)> Vars = new(); }
public sealed class SetStmt : Stmt { public string Name = ""; public string Op = "="; public List<Tok> Expr = new(); }
public sealed class SelectAssignStmt : Stmt { public List<(string Name, string Op, List<Tok> Expr)> Items = new(); public List<Tok> Rest = new(); }
public sealed class IfStmt : Stmt { public List<Tok> Cond = new(); public Stmt Then = null!; public Stmt? Else; }
public sealed class WhileStmt : Stmt { public List<Tok> Cond = new(); public Stmt Body = null!; }
public sealed class BlockStmt : Stmt { public List<Stmt> Body = new(); }
public sealed class PrintStmt : Stmt { public List<Tok> Expr = new(); }
public sealed class ReturnStmt : Stmt { public List<Tok>? Expr; }
public sealed class BreakStmt : Stmt { public bool Continue; }
public sealed class NoopStmt : Stmt { }
public sealed class CreateFunctionStmt : Stmt
{
    public string Name = ""; public List<(string Name, string Type)> Params = new(); public string Returns = ""; public Stmt Body = null!;
}

public sealed class Parser
{
    static readonly HashSet<string> Starts = new(StringComparer.OrdinalIgnoreCase)
    {
        "SELECT", "INSERT", "UPDATE", "DELETE", "DECLARE", "SET", "IF", "ELSE", "WHILE", "BEGIN", "END", "PRINT",
        "RETURN", "CREATE", "ALTER", "DROP", "TRUNCATE", "WITH", "EXEC", "EXECUTE", "BREAK", "CONTINUE", "USE"
    };

    readonly List<Tok> t;
    int p;
    Parser(List<Tok> nodes) { t = nodes; }

    public static List<Stmt> Parse(List<Tok> nodes)
    {
        var ps = new Parser(nodes);
        var list = new List<Stmt>();
        while (true)
        {
            ps.SkipSemis();
            if (ps.p >= ps.t.Count) break;
            if (ps.Peek.Is("END") || ps.Peek.Is("ELSE")) throw new TSqlError(156, $"Incorrect syntax near the keyword '{ps.Peek.U}'.");
            list.Add(ps.Statement());
        }
        return list;
    }

    Tok Peek => t[p];
    bool More => p < t.Count;
    void SkipSemis() { while (More && Peek.Kind == K.Semi) p++; }
    Tok Next() => More ? t[p++] : throw new TSqlError(102, "Incorrect syntax near the end of the batch.");

    Stmt Statement()
    {
        SkipSemis();
        var x = Next();
        // "(SELECT ...)" as a statement: SQL Server runs the query inside the parentheses.
        if (x.Kind == K.Group && x.Items!.Count > 0 && x.Items[0].Is("SELECT") && Parse(x.Items) is [var inner]) return inner;
        if (x.Kind != K.Word) throw new TSqlError(102, $"Incorrect syntax near '{x.Text}'.");
        switch (x.U)
        {
            // Every BEGIN opens a block up to its END here, so BEGIN TRAN, BEGIN TRANSACTION and
            // BEGIN TRY are also taken as blocks; in SQL Server the first two start a transaction
            // and the last opens a TRY ... CATCH.
            case "BEGIN":
            {
                var b = new BlockStmt();
                while (true)
                {
                    SkipSemis();
                    if (!More) throw new TSqlError(102, "Incorrect syntax: BEGIN without END.");
                    if (Peek.Is("END")) { p++; break; }
                    b.Body.Add(Statement());
                }
                return b;
            }
            case "IF":
            {
                var s = new IfStmt { Cond = Expr(false) };
                s.Then = Statement();
                SkipSemis();
                if (More && Peek.Is("ELSE")) { p++; s.Else = Statement(); }
                return s;
            }
            case "WHILE": { var s = new WhileStmt { Cond = Expr(false) }; s.Body = Statement(); return s; }
            case "DECLARE":
            {
                var d = new DeclareStmt();
                while (true)
                {
                    var v = Next();
                    if (v.Kind != K.Var) throw new TSqlError(102, $"Incorrect syntax near '{v.Text}'.");
                    if (More && Peek.Is("AS")) p++;
                    var type = TypeName();
                    List<Tok>? init = null;
                    if (More && Peek.IsOp("=")) { p++; init = Expr(true); }
                    d.Vars.Add((v.Text, type, init));
                    if (More && Peek.Kind == K.Comma) { p++; continue; }
                    break;
                }
                return d;
            }
            case "SET":
                if (More && Peek.Kind == K.Var)
                {
                    var s = new SetStmt { Name = Next().Text };
                    var op = Next();
                    if (op.Kind != K.Op || !(op.Text is "=" or "+=" or "-=" or "*=" or "/=")) throw new TSqlError(102, $"Incorrect syntax near '{op.Text}'.");
                    s.Op = op.Text; s.Expr = Expr(false);
                    return s;
                }
                // SQL Server applies these options to the session; here only the tokens up to the
                // next statement are consumed, and the option has no effect.
                Expr(false);                     // SET NOCOUNT ON, SET DATEFORMAT ...: nothing to do
                return new NoopStmt();
            case "PRINT": return new PrintStmt { Expr = Expr(false) };
            // SQL Server switches the connection's current database; here the name token is
            // skipped, and the session stays on the PostgreSQL connection it already has.
            case "USE": Next(); return new NoopStmt();          // one database per stand-in
            case "RETURN":
                return new ReturnStmt { Expr = More && !(Peek.Kind == K.Word && Starts.Contains(Peek.Text)) && Peek.Kind != K.Semi ? Expr(false) : null };
            case "BREAK": return new BreakStmt();
            case "CONTINUE": return new BreakStmt { Continue = true };
            case "SELECT":
                if (More && Peek.Kind == K.Var && p + 1 < t.Count && t[p + 1].Kind == K.Op && t[p + 1].Text is "=" or "+=" or "-=")
                {
                    var sa = new SelectAssignStmt();
                    while (true)
                    {
                        var v = Next();
                        if (v.Kind != K.Var) throw new TSqlError(141, "A SELECT statement that assigns a value to a variable must not be combined with data-retrieval operations.");
                        var op = Next().Text;
                        sa.Items.Add((v.Text, op, Expr(true, "FROM")));
                        if (More && Peek.Kind == K.Comma) { p++; continue; }
                        break;
                    }
                    if (More && Peek.Is("FROM")) sa.Rest = Sql("FROM");
                    return sa;
                }
                break;
            case "CREATE":
                if (More && (Peek.Is("FUNCTION") || Peek.Is("PROCEDURE") || Peek.Is("PROC") || Peek.Is("VIEW") || Peek.Is("TRIGGER")))
                {
                    if (Peek.Is("FUNCTION")) { p++; return Function(); }
                    var whole = new SqlStmt(); whole.Toks.Add(x);
                    while (More) whole.Toks.Add(t[p++]);   // the rest of the batch belongs to it
                    return whole;
                }
                break;
        }
        p--;
        var st = new SqlStmt { Toks = Sql(x.U) };
        return st;
    }

    CreateFunctionStmt Function()
    {
        var f = new CreateFunctionStmt();
        var nameParts = new List<string>();
        while (More && (Peek.Kind is K.Word or K.QName or K.Dot)) { var n = Next(); if (n.Kind != K.Dot) nameParts.Add(n.Text); }
        f.Name = nameParts[^1];
        var g = Next();
        if (g.Kind != K.Group) throw new TSqlError(102, "Incorrect syntax in CREATE FUNCTION.");
        var sub = new Parser(g.Items!);
        while (sub.More)
        {
            var v = sub.Next();
            if (sub.More && sub.Peek.Is("AS")) sub.p++;
            f.Params.Add((v.Text, sub.TypeName()));
            while (sub.More && sub.Peek.Kind != K.Comma) sub.p++;   // defaults are not supported: skip them
            if (sub.More) sub.p++;
        }
        if (!Next().Is("RETURNS")) throw new TSqlError(102, "Incorrect syntax in CREATE FUNCTION: RETURNS expected.");
        f.Returns = TypeName();
        // Function options such as SCHEMABINDING or RETURNS NULL ON NULL INPUT are skipped without
        // effect, unlike SQL Server, which applies them.
        while (More && Peek.Is("WITH")) { p++; while (More && !Peek.Is("AS") && !Peek.Is("BEGIN")) p++; }
        if (More && Peek.Is("AS")) p++;
        f.Body = Statement();
        SkipSemis();
        // Only statements after the body are rejected; statements before CREATE FUNCTION in the
        // same batch are parsed normally here, while SQL Server raises 111 for them as well.
        if (More) throw new TSqlError(111, "'CREATE FUNCTION' must be the first statement in a query batch.");
        return f;
    }

    /// <summary>A type name with its arguments, as T-SQL text: "NUMERIC(18,2)", "VARCHAR(MAX)", "DATETIME".</summary>
    string TypeName()
    {
        var w = Next();
        if (w.Kind is not (K.Word or K.QName)) throw new TSqlError(102, $"Incorrect syntax near '{w.Text}'.");
        var name = w.Text.ToUpperInvariant();
        if (name == "DOUBLE" && More && Peek.Is("PRECISION")) { p++; name = "FLOAT"; }
        if (More && Peek.Kind == K.Group)
            name += "(" + string.Join(",", Next().Items!.Where(i => i.Kind != K.Comma).Select(i => i.Text.ToUpperInvariant())) + ")";
        return name;
    }

    /// <summary>An expression: up to the next statement keyword at the top level (or a comma, or a stop word).</summary>
    List<Tok> Expr(bool stopAtComma, string? stopWord = null)
    {
        var r = new List<Tok>();
        int caseDepth = 0;
        while (More)
        {
            var x = Peek;
            if (x.Kind == K.Semi) break;
            if (stopAtComma && caseDepth == 0 && x.Kind == K.Comma) break;
            if (x.Kind == K.Word)
            {
                if (x.Is("CASE")) caseDepth++;
                else if (x.Is("END") && caseDepth > 0) caseDepth--;
                else if (caseDepth == 0 && (Starts.Contains(x.Text) || (stopWord != null && x.Is(stopWord)))) break;
            }
            r.Add(x); p++;
        }
        if (r.Count == 0) throw new TSqlError(102, "Incorrect syntax: an expression is missing.");
        return r;
    }

    /// <summary>A plain SQL statement: the keyword and what follows up to the next statement.</summary>
    List<Tok> Sql(string first)
    {
        var r = new List<Tok> { Next() };
        int caseDepth = 0;
        bool isInsert = first == "INSERT", isUpdate = first == "UPDATE", isWith = first == "WITH", isAlter = first == "ALTER";
        bool selectAllowed = isInsert, mainAllowed = isWith, setSeen = false;
        while (More)
        {
            var x = Peek;
            if (x.Kind == K.Semi) break;
            if (x.Kind == K.Word)
            {
                var u = x.U;
                if (u == "CASE") caseDepth++;
                else if (u == "END" && caseDepth > 0) caseDepth--;
                else if (u == "VALUES") selectAllowed = false;
                else if (caseDepth == 0 && Starts.Contains(u))
                {
                    var prev = r[^1];
                    bool goesOn = false;
                    if (u == "SELECT" && (prev.Is("UNION") || prev.Is("ALL") || prev.Is("EXCEPT") || prev.Is("INTERSECT"))) goesOn = true;
                    else if (u == "SELECT" && selectAllowed) { goesOn = true; selectAllowed = false; }
                    else if (mainAllowed && u is "SELECT" or "INSERT" or "UPDATE" or "DELETE")
                    {
                        goesOn = true; mainAllowed = false;
                        isInsert = u == "INSERT"; selectAllowed = isInsert; isUpdate = u == "UPDATE";
                    }
                    else if (u == "SET" && isUpdate && !setSeen) { goesOn = true; setSeen = true; }
                    else if (u is "DELETE" or "UPDATE" && prev.Is("ON")) goesOn = true;
                    else if (isAlter && u is "DROP" or "SET") goesOn = true;
                    else if (u == "WITH" && (p + 1 >= t.Count || t[p + 1].Kind == K.Group)) goesOn = true;   // a table hint
                    if (!goesOn) break;
                }
            }
            r.Add(x); p++;
        }
        return r;
    }
}
