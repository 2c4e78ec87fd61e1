// SQL Server stand-in (not SQL Server): the engine side. One Session per client connection,
// holding one PostgreSQL connection. PLACEHOLDER: the T-SQL engine replaces this pass-through.
using System.Data;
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

public sealed class Session : IDisposable
{
    readonly NpgsqlConnection pg;
    NpgsqlTransaction tx;
    string txName;

    public Session(string npgsqlConnectionString)
    {
        pg = new NpgsqlConnection(npgsqlConnectionString);
        pg.Open();
    }

    public bool InTransaction => tx != null;

    public void Begin(string name, IsolationLevel level)
    {
        tx = pg.BeginTransaction(level == IsolationLevel.Unspecified ? IsolationLevel.ReadCommitted : level);
        txName = name;
    }

    public void Commit() { tx?.Commit(); tx = null; }

    public void Rollback(string name)
    {
        if (tx == null) throw new SqlError("The ROLLBACK TRANSACTION request has no corresponding BEGIN TRANSACTION.", 3903);
        if (!string.IsNullOrEmpty(name) && !string.IsNullOrEmpty(txName) && !string.Equals(name, txName, StringComparison.OrdinalIgnoreCase))
            throw new SqlError("Cannot roll back " + name + ". No transaction or savepoint of that name was found.", 6401);
        tx.Rollback(); tx = null;
    }

    /// <summary>Reset of a pooled connection: roll back what is open, forget variables.</summary>
    public void Reset() { if (tx != null) { tx.Rollback(); tx = null; } }

    public void Execute(string sql, IReadOnlyList<Parameter> parameters, IResultSink sink)
    {
        try
        {
            using var cmd = new NpgsqlCommand(sql, pg, tx);
            foreach (var p in parameters) cmd.Parameters.AddWithValue(p.Name.TrimStart('@'), p.Value ?? DBNull.Value);
            using var rd = cmd.ExecuteReader();
            do
            {
                if (rd.FieldCount == 0) { sink.Count(rd.RecordsAffected); continue; }
                var rs = new ResultSet();
                for (int i = 0; i < rd.FieldCount; i++)
                {
                    var t = rd.GetFieldType(i);
                    rs.Columns.Add(new Column
                    {
                        Name = rd.GetName(i),
                        Kind = t == typeof(int) || t == typeof(short) ? ColumnKind.Int : t == typeof(long) ? ColumnKind.BigInt
                             : t == typeof(decimal) ? ColumnKind.Decimal : t == typeof(double) || t == typeof(float) ? ColumnKind.Float
                             : t == typeof(bool) ? ColumnKind.Bit : t == typeof(DateTime) ? ColumnKind.DateTime : ColumnKind.NVarChar,
                        Scale = 5,
                    });
                }
                while (rd.Read())
                {
                    var row = new object[rd.FieldCount];
                    for (int i = 0; i < row.Length; i++) row[i] = rd.IsDBNull(i) ? null : rd.GetValue(i) is var v && rs.Columns[i].Kind == ColumnKind.NVarChar ? v.ToString() : v;
                    rs.Rows.Add(row);
                }
                sink.Result(rs);
                sink.Count(rs.Rows.Count);
            } while (rd.NextResult());
        }
        catch (PostgresException e) { throw new SqlError(e.MessageText); }
    }

    public void Dispose() { tx?.Dispose(); pg.Dispose(); }
}
