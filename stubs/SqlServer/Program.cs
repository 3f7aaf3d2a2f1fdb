// SQL Server stand-in for this project's tests and example: entry point. Serves TDS on 127.0.0.1
// (--port or SQLSTANDIN_PORT, default 14330) over PostgreSQL (--pg or SQLSTANDIN_PG); with --load FILE it
// runs a T-SQL script (batches split at lines that are just GO) through the T-SQL side and exits.
// SQLSTANDIN_TRACE=1 logs every message and batch.
using System;
using System.IO;
using System.Text.RegularExpressions;
using Npgsql;

namespace SqlServerStandIn;

public static class Program
{
    public static int Main(string[] args)
    {
        int port = int.Parse(Environment.GetEnvironmentVariable("SQLSTANDIN_PORT") ?? "14330");
        string pg = Environment.GetEnvironmentVariable("SQLSTANDIN_PG") ?? "Host=/var/run/postgresql;Username=root;Database=ventas";
        string? load = null;
        for (int i = 0; i + 1 < args.Length; i += 2)
        {
            switch (args[i])
            {
                case "--port": port = int.Parse(args[i + 1]); break;
                case "--pg": pg = args[i + 1]; break;
                case "--load": load = args[i + 1]; break;
                default: Console.Error.WriteLine("usage: [--port N] [--pg CONNSTRING] [--load FILE.sql]"); return 2;
            }
        }
        System.Text.Encoding.RegisterProvider(System.Text.CodePagesEncodingProvider.Instance);
        if (load != null) return Load(load, pg);
        TdsServer.Listen(port, pg);
        return 0;
    }

    static int Load(string file, string pg)
    {
        using var conn = new NpgsqlConnection(pg);
        conn.Open();
        var session = new Session { Pg = conn };
        var sink = new LoadSink();
        int n = 0;
        foreach (string batch in Regex.Split(File.ReadAllText(file), @"^[ \t]*GO[ \t]*\r?$", RegexOptions.Multiline | RegexOptions.IgnoreCase))
        {
            if (batch.Trim().Length == 0) continue;
            n++;
            try { TSql.Execute(batch, Array.Empty<TdsParam>(), session, sink); }
            catch (Exception e) { sink.Error(50000, e.Message); }
            if (sink.Failed) { Console.Error.WriteLine($"-- in batch {n}:{batch.TrimEnd()}"); sink.Failed = false; sink.AnyError = true; }
        }
        Console.WriteLine($"{file}: {n} batches, {(sink.AnyError ? "with errors" : "ok")}");
        return sink.AnyError ? 1 : 0;
    }

    sealed class LoadSink : IBatchSink
    {
        public bool Failed, AnyError;
        public void Rows(ResultSet result) { }
        public void Done(long? rowCount) { }
        public void Error(int number, string message) { Console.Error.WriteLine($"error {number}: {message}"); Failed = true; }
    }
}
