// Contract between the TDS side of the SQL Server stand-in (TdsServer.cs, Program.cs) and its
// T-SQL side (this file): the TDS side decodes a batch or an sp_executesql call and hands it to
// TSql.Execute; TSql.Execute rewrites T-SQL into PostgreSQL, runs it on the session's connection
// and reports each statement's outcome to the sink, which the TDS side encodes as tokens.
using System;
using System.Collections.Generic;
using Npgsql;

namespace SqlServerStandIn;

/// <summary>One sp_executesql parameter: name with its '@', CLR value (string, int, long,
/// decimal, double, bool, DateTime or DBNull.Value) and the declared type, e.g. "nvarchar(4000)".</summary>
public sealed record TdsParam(string Name, object Value, string SqlType);

/// <summary>A result column: CLR type (int, long, decimal, double, bool, DateTime, string, byte[]),
/// and for decimal its precision and scale; for string its maximum length in characters (-1: max).</summary>
public sealed record Column(string Name, Type ClrType, byte Precision = 0, byte Scale = 0, int MaxLength = 4000);

public sealed class ResultSet
{
    public List<Column> Columns { get; } = new();
    public List<object?[]> Rows { get; } = new();   // DBNull.Value or null for NULL
}

/// <summary>The state one TDS connection keeps.</summary>
public sealed class Session
{
    public required NpgsqlConnection Pg { get; init; }
    public bool InTransaction { get; set; }       // BEGIN ran on Pg through a transaction-manager request
    public bool TSqlReady { get; set; }           // the T-SQL side has set up Pg (datestyle)
}

public interface IBatchSink
{
    void Rows(ResultSet result);                   // a statement returned a result set (DONE follows with its count)
    void Done(long? rowCount);                     // a statement without a result set
    void Error(int number, string message);        // a statement failed (severity 16)
}

public static partial class TSql
{
    /// <summary>Runs one T-SQL batch (statements, variables and control flow) on the session.</summary>
    public static void Execute(string batch, IReadOnlyList<TdsParam> parameters, Session session, IBatchSink sink)
        => Runner.Run(batch, parameters, session, sink);
}
