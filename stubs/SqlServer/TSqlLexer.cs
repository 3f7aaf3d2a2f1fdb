// SQL Server stand-in, T-SQL side: the tokenizer. Turns T-SQL text into tokens (comments dropped,
// strings unescaped, [bracketed] names unwrapped) and groups parenthesised runs into nodes.
using System;
using System.Collections.Generic;
using System.Text;

namespace SqlServerStandIn;

public enum K { Word, QName, Var, Num, Str, Op, Comma, Semi, Dot, Raw, Group }

/// <summary>A token, or (Kind = Group) a parenthesised run of nodes.</summary>
public sealed class Tok
{
    public K Kind;
    public string Text;                 // Word/QName/Var: the name; Str: the value; Raw: PostgreSQL text
    public List<Tok>? Items;            // Group: the nodes between the parentheses
    public Tok(K kind, string text, List<Tok>? items = null) { Kind = kind; Text = text; Items = items; }
    public bool Is(string word) => Kind == K.Word && Text.Equals(word, StringComparison.OrdinalIgnoreCase);
    public bool IsOp(string op) => Kind == K.Op && Text == op;
    public string U => Text.ToUpperInvariant();
    public override string ToString() => Kind == K.Group ? "(" + string.Join(" ", Items!) + ")" : Kind + ":" + Text;
}

public static class Lexer
{
    public static List<Tok> Tokenize(string s)
    {
        var r = new List<Tok>();
        int i = 0, n = s.Length;
        while (i < n)
        {
            char c = s[i];
            if (char.IsWhiteSpace(c)) { i++; continue; }
            if (c == '-' && i + 1 < n && s[i + 1] == '-') { while (i < n && s[i] != '\n') i++; continue; }
            if (c == '/' && i + 1 < n && s[i + 1] == '*')
            {
                int depth = 0;
                while (i < n)
                {
                    if (s[i] == '/' && i + 1 < n && s[i + 1] == '*') { depth++; i += 2; }
                    else if (s[i] == '*' && i + 1 < n && s[i + 1] == '/') { i += 2; if (--depth == 0) break; }
                    else i++;
                }
                continue;
            }
            if (c == '\'' || ((c == 'N' || c == 'n') && i + 1 < n && s[i + 1] == '\''))
            {
                if (c != '\'') i++;
                var sb = new StringBuilder(); i++;
                while (i < n)
                {
                    if (s[i] == '\'') { if (i + 1 < n && s[i + 1] == '\'') { sb.Append('\''); i += 2; continue; } i++; break; }
                    sb.Append(s[i++]);
                }
                r.Add(new Tok(K.Str, sb.ToString()));
                continue;
            }
            if (c == '[' || c == '"')
            {
                char close = c == '[' ? ']' : '"';
                var sb = new StringBuilder(); i++;
                while (i < n)
                {
                    if (s[i] == close) { if (i + 1 < n && s[i + 1] == close) { sb.Append(close); i += 2; continue; } i++; break; }
                    sb.Append(s[i++]);
                }
                r.Add(new Tok(K.QName, sb.ToString()));
                continue;
            }
            // A 0x binary constant is not read as one token here: the leading 0 ends the Num and
            // the rest follows as a Word, whereas SQL Server reads 0x1F as a single varbinary
            // literal.
            if (char.IsDigit(c) || (c == '.' && i + 1 < n && char.IsDigit(s[i + 1])))
            {
                int st = i;
                while (i < n && (char.IsDigit(s[i]) || s[i] == '.')) i++;
                if (i < n && (s[i] == 'e' || s[i] == 'E') && i + 1 < n && (char.IsDigit(s[i + 1]) || ((s[i + 1] == '-' || s[i + 1] == '+') && i + 2 < n && char.IsDigit(s[i + 2]))))
                { i += 2; while (i < n && char.IsDigit(s[i])) i++; }
                r.Add(new Tok(K.Num, s[st..i]));
                continue;
            }
            if (c == '@' || c == '#' || c == '_' || char.IsLetter(c))
            {
                int st = i; i++;
                while (i < n && (char.IsLetterOrDigit(s[i]) || s[i] == '_' || s[i] == '@' || s[i] == '#' || s[i] == '$')) i++;
                var w = s[st..i];
                r.Add(new Tok(c == '@' ? K.Var : K.Word, w));
                continue;
            }
            switch (c)
            {
                case ',': r.Add(new Tok(K.Comma, ",")); i++; continue;
                case ';': r.Add(new Tok(K.Semi, ";")); i++; continue;
                case '.': r.Add(new Tok(K.Dot, ".")); i++; continue;
                case '(': r.Add(new Tok(K.Op, "(")); i++; continue;
                case ')': r.Add(new Tok(K.Op, ")")); i++; continue;
            }
            if (i + 1 < n)
            {
                var two = s.Substring(i, 2);
                // SQL Server also has the compound operators %=, &=, |= and ^=; here they are not
                // recognised and come out as two single-character Op tokens.
                if (two is "<>" or "!=" or "<=" or ">=" or "!<" or "!>" or "+=" or "-=" or "*=" or "/=")
                {
                    r.Add(new Tok(K.Op, two == "!<" ? ">=" : two == "!>" ? "<=" : two)); i += 2; continue;
                }
            }
            // A money constant such as $12.50 becomes an Op "$" followed by a Num here, whereas
            // SQL Server reads it as one money literal.
            r.Add(new Tok(K.Op, c.ToString())); i++;
        }
        return r;
    }

    /// <summary>Nests the flat tokens: each ( ... ) becomes one Group node.</summary>
    public static List<Tok> Nest(List<Tok> flat)
    {
        var stack = new Stack<List<Tok>>();
        var cur = new List<Tok>();
        foreach (var t in flat)
        {
            if (t.IsOp("(")) { stack.Push(cur); cur = new List<Tok>(); }
            else if (t.IsOp(")"))
            {
                if (stack.Count == 0) throw new TSqlError(102, "Incorrect syntax near ')'.");
                var g = new Tok(K.Group, "", cur); cur = stack.Pop(); cur.Add(g);
            }
            else cur.Add(t);
        }
        if (stack.Count > 0) throw new TSqlError(102, "Incorrect syntax: missing ')'.");
        return cur;
    }
}

/// <summary>An error raised by the stand-in itself, reported like a SQL Server error.</summary>
public sealed class TSqlError : Exception
{
    public int Number { get; }
    public bool AbortsBatch { get; }
    public TSqlError(int number, string message, bool abortsBatch = true) : base(message) { Number = number; AbortsBatch = abortsBatch; }
}
