// SQL Server stand-in (not SQL Server): the engine side. One Session per client connection, holding
// one PostgreSQL connection. Each T-SQL batch is parsed with ScriptDom and run statement by statement:
// control flow, variables and cursors here (EngineRun.cs), each query rewritten to PostgreSQL
// (EngineSql.cs) with variables and parameters spliced in as literals, strings untyped so PostgreSQL
// converts them to the column's type the way SQL Server converts implicitly.
// What it does not do that SQL Server does: comparisons, LIKE and ORDER BY on text are case- and accent-
// sensitive (PostgreSQL's collation); an error ends the whole batch (SQL Server goes on after statement-
// level errors) and its text is PostgreSQL's; implicit conversions are PostgreSQL's: a string literal or
// parameter becomes the number or date it meets ('1234.56' yes, '1.234,56' no, as in SQL Server), a text
// expression does not, nor is '' taken as 0 or 1900-01-01; BIT is a PostgreSQL boolean (compare it with
// '1'/'0'); numeric result scales and AVG of integers follow PostgreSQL; no TRY/CATCH, BREAK/CONTINUE,
// temp tables, procedures, @@IDENTITY, SELECT ... INTO, UPDATE/DELETE ... FROM, FETCH other than NEXT;
// CREATE TABLE keeps NULL/NOT NULL, DEFAULT, IDENTITY, PRIMARY KEY and UNIQUE but drops foreign keys and
// CHECKs; locking is PostgreSQL's MVCC.
using IsolationLevel = System.Data.IsolationLevel;
using System.Globalization;
using Microsoft.SqlServer.TransactSql.ScriptDom;
using Npgsql;

namespace SqlServerStandIn;

public enum ColumnKind { Int, BigInt, Decimal, Float, Bit, DateTime, NVarChar }

public sealed class Column
{
    public string Name = "";
    public ColumnKind Kind;
    public byte Precision = 38;
    public byte Scale;
}

/// <summary>Values are int, long, decimal, double, bool, DateTime, string or null.</summary>
public sealed class ResultSet
{
    public List<Column> Columns = new();
    public List<object[]> Rows = new();
}

public sealed class Parameter
{
    public string Name = "";   // with the leading @
    public object Value;       // int, long, decimal, double, bool, DateTime, string, byte[] or null
    public ColumnKind Kind;
}

/// <summary>What one statement of a batch gives back: a result set, or a row count.</summary>
public interface IResultSink
{
    void Result(ResultSet rs);
    void Count(long rows);
}

/// <summary>An error SQL Server would raise; the TDS side sends it as an ERROR token.</summary>
public sealed class SqlError : Exception
{
    public int Number;
    public SqlError(string message, int number = 50000) : base(message) { Number = number; }
}

public sealed partial class Session : IDisposable
{
    static readonly CultureInfo Inv = CultureInfo.InvariantCulture;
    readonly NpgsqlConnection pg;
    NpgsqlTransaction tx;
    string txName;

    public Session(string npgsqlConnectionString)
    {
        pg = new NpgsqlConnection(npgsqlConnectionString);
        pg.Open();
        // Dates in text read day first, as on the Spanish-language server; GETDATE() is this machine's local time.
        using var cmd = new NpgsqlCommand("SET DateStyle = 'ISO, DMY'", pg);
        cmd.ExecuteNonQuery();
        cmd.CommandText = "SET TimeZone = '" + TimeZoneInfo.Local.Id.Replace("'", "") + "'";
        try { cmd.ExecuteNonQuery(); } catch (PostgresException) { } // a zone PostgreSQL does not know: keep its own
    }

    public bool InTransaction => tx != null;

    public void Begin(string name, IsolationLevel level)
    {
        if (tx != null) return; // nested BEGIN TRAN only counts in SQL Server; one level is kept here
        tx = pg.BeginTransaction(level switch
        {
            IsolationLevel.RepeatableRead or IsolationLevel.Snapshot => IsolationLevel.RepeatableRead,
            IsolationLevel.Serializable => IsolationLevel.Serializable,
            _ => IsolationLevel.ReadCommitted,
        });
        txName = name;
    }

    public void Commit()
    {
        if (tx == null) throw new SqlError("The COMMIT TRANSACTION request has no corresponding BEGIN TRANSACTION.", 3902);
        try { tx.Commit(); } catch (PostgresException e) { throw Error(e); } finally { tx = null; }
    }

    public void Rollback(string name)
    {
        if (tx == null) throw new SqlError("The ROLLBACK TRANSACTION request has no corresponding BEGIN TRANSACTION.", 3903);
        if (!string.IsNullOrEmpty(name) && !string.Equals(name, txName, StringComparison.OrdinalIgnoreCase))
            throw new SqlError("Cannot roll back " + name + ". No transaction or savepoint of that name was found.", 6401);
        tx.Rollback(); tx = null;
    }

    /// <summary>Reset of a pooled connection: roll back what is open, forget cursors.</summary>
    public void Reset()
    {
        if (tx != null) { tx.Rollback(); tx = null; }
        cursors.Clear(); fetchStatus = -1;
    }

    public void Execute(string sql, IReadOnlyList<Parameter> parameters, IResultSink sink)
    {
        var script = new TSql160Parser(true).Parse(new StringReader(sql), out var errors);
        if (errors.Count > 0) throw new SqlError(errors[0].Message + " (line " + errors[0].Line + ")", 102);
        tokens = script.ScriptTokenStream;
        specials.Clear();
        script.Accept(new Collector(specials));
        vars = new(StringComparer.OrdinalIgnoreCase);
        foreach (var p in parameters)
            vars[p.Name] = new Var(p.Kind switch
            {
                ColumnKind.Int => "integer", ColumnKind.BigInt => "bigint", ColumnKind.Decimal => "numeric",
                ColumnKind.Float => "double precision", ColumnKind.Bit => "boolean", ColumnKind.DateTime => "timestamp", _ => "text",
            }, p.Value);
        this.sink = sink;
        try
        {
            foreach (var batch in ((TSqlScript)script).Batches)
                foreach (var st in batch.Statements) Run(st);
        }
        catch (PostgresException e) { throw Error(e); }
        catch (Exception e) when (e is NpgsqlException or InvalidCastException or OverflowException or FormatException)
        { throw new SqlError(e.Message); }
    }

    static SqlError Error(PostgresException e) => e.SqlState switch
    {
        "21000" => new SqlError("Subquery returned more than 1 value. This is not permitted when the subquery follows =, !=, <, <= , >, >= or when the subquery is used as an expression.", 512),
        "22P02" or "22007" or "22008" => new SqlError("Conversion failed: " + e.MessageText, 8114),
        "22003" => new SqlError("Arithmetic overflow error: " + e.MessageText, 8115),
        "22001" => new SqlError("String or binary data would be truncated: " + e.MessageText, 8152),
        "22012" => new SqlError("Divide by zero error encountered.", 8134),
        "23505" => new SqlError("Violation of PRIMARY KEY or UNIQUE KEY constraint: " + e.MessageText, 2627),
        "42P01" => new SqlError("Invalid object name: " + e.MessageText, 208),
        "42703" => new SqlError("Invalid column name: " + e.MessageText, 207),
        _ => new SqlError(e.MessageText),
    };

    /// <summary>Runs one PostgreSQL statement; inside a transaction a savepoint keeps a failure from
    /// poisoning the rest of it, as SQL Server keeps its transaction usable.</summary>
    T Pg<T>(string sql, Func<NpgsqlCommand, T> f)
    {
        using var cmd = new NpgsqlCommand(sql, pg, tx);
        if (tx == null) return f(cmd);
        tx.Save("stmt");
        try { var r = f(cmd); tx.Release("stmt"); return r; }
        catch (Exception) { tx.Rollback("stmt"); throw; }
    }

    int NonQuery(string sql) => Pg(sql, c => c.ExecuteNonQuery());

    object Scalar(string sql) => Query(sql) is { Rows.Count: > 0 } rs ? rs.Rows[0][0] : null;

    /// <summary>Runs a query; names (when given) replace PostgreSQL's folded column names.</summary>
    ResultSet Query(string sql, IList<string> names = null) => Pg(sql, cmd =>
    {
        using var rd = cmd.ExecuteReader();
        var rs = new ResultSet();
        var scales = new List<int>();
        for (int i = 0; i < rd.FieldCount; i++)
        {
            var t = rd.GetDataTypeName(i);
            var b = t.IndexOf('(');
            var mods = b < 0 ? Array.Empty<string>() : t[(b + 1)..t.IndexOf(')')].Split(',');
            if (b >= 0) t = t.Remove(b, t.IndexOf(')') - b + 1);
            var n = rd.GetName(i);
            rs.Columns.Add(new Column
            {
                Name = names != null && i < names.Count && names[i] != null ? names[i] : Declared.TryGetValue(n, out var d) ? d : n.ToUpperInvariant(),
                Kind = t switch
                {
                    "integer" or "smallint" => ColumnKind.Int, "bigint" => ColumnKind.BigInt, "numeric" => ColumnKind.Decimal,
                    "double precision" or "real" => ColumnKind.Float, "boolean" => ColumnKind.Bit,
                    "date" or "timestamp without time zone" or "timestamp with time zone" => ColumnKind.DateTime,
                    _ => ColumnKind.NVarChar,
                },
                Precision = (byte)(mods.Length > 0 ? int.Parse(mods[0]) : 38),
            });
            scales.Add(mods.Length > 1 ? int.Parse(mods[1]) : mods.Length > 0 ? 0 : -1);
        }
        while (rd.Read())
        {
            var row = new object[rd.FieldCount];
            for (int i = 0; i < row.Length; i++)
                row[i] = rd.IsDBNull(i) ? null : rd.GetValue(i) switch
                {
                    short s => (int)s, float f => (double)f, DateTimeOffset o => o.LocalDateTime, DateOnly d => d.ToDateTime(TimeOnly.MinValue),
                    int or long or decimal or double or bool or DateTime or string => rd.GetValue(i),
                    var v => rs.Columns[i].Kind == ColumnKind.NVarChar ? Convert.ToString(v, Inv) : v,
                };
            rs.Rows.Add(row);
        }
        for (int i = 0; i < rs.Columns.Count; i++)
        {
            if (rs.Columns[i].Kind != ColumnKind.Decimal) continue;
            // Unknown scale (a computed numeric): the largest scale among the values (at most 20), else 5.
            int sc = scales[i] >= 0 ? scales[i] : Math.Min(rs.Rows.Where(r => r[i] is decimal).Select(r => (int)((decimal)r[i]).Scale).DefaultIfEmpty(5).Max(), 20);
            rs.Columns[i].Scale = (byte)sc;
            foreach (var r in rs.Rows) if (r[i] is decimal m) r[i] = Math.Round(m, sc, MidpointRounding.AwayFromZero);
        }
        return rs;
    });

    public void Dispose() { tx?.Dispose(); pg.Dispose(); }
}
