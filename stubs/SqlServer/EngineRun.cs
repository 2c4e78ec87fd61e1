// SQL Server stand-in (not SQL Server): runs a parsed T-SQL batch statement by statement. Variables,
// IF/WHILE/BEGIN...END and cursors live here; every query goes to PostgreSQL rewritten by EngineSql.cs.
using System.Collections.Concurrent;
using IsolationLevel = System.Data.IsolationLevel;
using Microsoft.SqlServer.TransactSql.ScriptDom;

namespace SqlServerStandIn;

public sealed partial class Session
{
    /// <summary>
    /// Runs each parsed statement against the session's own variables and cursors, and sends the
    /// SQL it builds for queries and changes to PostgreSQL through the rest of the class.
    /// </summary>
    sealed class Var { public string Type; public object Value; public Var(string t, object v) { Type = t; Value = v; } }
    sealed class Cursor { public SelectStatement Select; public List<object[]> Rows; public int Pos; }

    /// <summary>Column spellings as CREATE TABLE wrote them, to name the columns of SELECT * (a table made
    /// before this process started gives its names in upper case, as the ERP writes them).</summary>
    static readonly ConcurrentDictionary<string, string> Declared = new(StringComparer.OrdinalIgnoreCase);

    Dictionary<string, Var> vars = new(StringComparer.OrdinalIgnoreCase);
    readonly Dictionary<string, Cursor> cursors = new(StringComparer.OrdinalIgnoreCase);
    IResultSink sink;
    int fetchStatus = -1;
    long rowCount;

    Var Get(string name) => vars.TryGetValue(name, out var v) ? v : throw new SqlError("Must declare the scalar variable \"" + name + "\".", 137);

    Cursor Cur(CursorId id) => cursors.TryGetValue(id.Name.Value, out var c) ? c : throw new SqlError("A cursor with the name '" + id.Name.Value + "' does not exist.", 16916);

    void Run(TSqlStatement s)
    {
        switch (s)
        {
            case BeginEndBlockStatement b:
                foreach (var x in b.StatementList.Statements) Run(x);
                break;
            case IfStatement i:
                if (Test(i.Predicate)) Run(i.ThenStatement); else if (i.ElseStatement != null) Run(i.ElseStatement);
                break;
            case WhileStatement w:
                while (Test(w.Predicate)) Run(w.Statement);
                break;
            case DeclareVariableStatement d:
                foreach (var v in d.Declarations)
                {
                    // Declaring a name again replaces the variable and resets it to NULL, whereas
                    // SQL Server rejects a second DECLARE of the same name within a batch.
                    vars[v.VariableName.Value] = new Var(PgType(v.DataType), null);
                    if (v.Value != null) Assign(v.VariableName.Value, v.Value);
                }
                break;
            case SetVariableStatement sv:
                Assign(sv.Variable.Name, sv.Expression);
                break;
            case SelectStatement sel:
                Select(sel);
                break;
            case InsertStatement ins:
                var isp = ins.InsertSpecification;
                Count(NonQuery("INSERT INTO " + R(isp.Target) + (isp.Columns.Count > 0 ? " (" + string.Join(", ", isp.Columns.Select(R)) + ")" : "") + " " + R(isp.InsertSource)));
                break;
            case UpdateStatement up:
                var usp = up.UpdateSpecification;
                if (usp.FromClause != null) throw new SqlError("UPDATE ... FROM is not supported by the SQL Server stand-in.");
                Count(NonQuery("UPDATE " + R(usp.Target) + " SET " + string.Join(", ", usp.SetClauses.Select(c => c is AssignmentSetClause a
                    ? Ident(a.Column.MultiPartIdentifier.Identifiers.Last()) + " = " + R(a.NewValue) : throw new SqlError("Unsupported SET clause."))) + Where(usp.WhereClause)));
                break;
            case DeleteStatement del:
                var dsp = del.DeleteSpecification;
                if (dsp.FromClause != null) throw new SqlError("DELETE ... FROM is not supported by the SQL Server stand-in.");
                Count(NonQuery("DELETE FROM " + R(dsp.Target) + Where(dsp.WhereClause)));
                break;
            case CreateTableStatement ct:
                NonQuery(CreateTable(ct));
                break;
            case DropTableStatement dt:
                NonQuery("DROP TABLE " + (dt.IsIfExists ? "IF EXISTS " : "") + string.Join(", ", dt.Objects.Select(R)));
                break;
            case DeclareCursorStatement dc:
                // A second DECLARE of an existing cursor name replaces that cursor here, whereas
                // SQL Server raises an error.
                cursors[dc.Name.Value] = new Cursor { Select = dc.CursorDefinition.Select };
                break;
            case OpenCursorStatement oc:
                var c = Cur(oc.Cursor);
                c.Rows = Query(R(c.Select.QueryExpression)).Rows; c.Pos = 0;
                break;
            case FetchCursorStatement fc:
                Fetch(fc);
                break;
            case CloseCursorStatement cc:
                // Closing a cursor that is not open passes silently here, whereas SQL Server
                // raises error 16917.
                Cur(cc.Cursor).Rows = null;
                break;
            case DeallocateCursorStatement dc:
                Cur(dc.Cursor); cursors.Remove(dc.Cursor.Name.Value);
                break;
            case BeginTransactionStatement bt:
                // The transaction always starts at read committed, ignoring any isolation level
                // set earlier in the session, unlike SQL Server.
                Begin(bt.Name?.Value, IsolationLevel.ReadCommitted);
                break;
            case CommitTransactionStatement:
                Commit();
                break;
            case RollbackTransactionStatement rt:
                Rollback(rt.Name?.Value);
                break;
            case PredicateSetStatement or SetCommandStatement or SetTransactionIsolationLevelStatement or PrintStatement:
                break; // session options and PRINT: nothing to do here
            default:
                throw new SqlError("The SQL Server stand-in does not support " + s.GetType().Name.Replace("Statement", "") + " statements.");
        }
    }

    void Count(int n) { rowCount = n; sink.Count(n); }

    string Where(WhereClause w) => w == null ? "" : " " + R(w);

    // ScriptDom starts an EXISTS predicate at its "(", so a bare one is given its keyword back.
    bool Test(BooleanExpression p) => Scalar("SELECT CASE WHEN " + (p is ExistsPredicate e ? "EXISTS " + R(e.Subquery) : R(p)) + " THEN 1 ELSE 0 END") is 1;

    /// <summary>SET/DECLARE: PostgreSQL converts the value to the variable's declared type.</summary>
    void Assign(string name, ScalarExpression e)
    {
        var v = Get(name);
        v.Value = Scalar("SELECT CAST((" + R(e) + ") AS " + v.Type + ")");
    }

    void Fetch(FetchCursorStatement f)
    {
        var c = Cur(f.Cursor);
        if (c.Rows == null) throw new SqlError("The cursor is not open.", 16917);
        if (f.FetchType != null && f.FetchType.Orientation is not (FetchOrientation.Next or FetchOrientation.None))
            throw new SqlError("Only FETCH NEXT is supported by the SQL Server stand-in.");
        if (c.Pos >= c.Rows.Count) { fetchStatus = -1; return; }
        var row = c.Rows[c.Pos++];
        fetchStatus = 0;
        var into = f.IntoVariables.Select(v => Get(v.Name)).ToList();
        if (into.Count == 0) return;
        // An INTO list with fewer variables than the cursor has columns is accepted here without
        // error, whereas SQL Server requires the counts to match.
        var vals = Query("SELECT " + string.Join(", ", into.Select((v, i) => "CAST(" + Lit(row[i], null) + " AS " + v.Type + ")"))).Rows[0];
        for (int i = 0; i < into.Count; i++) into[i].Value = vals[i];
    }

    static QuerySpecification First(QueryExpression q) => q switch
    {
        QuerySpecification s => s,
        BinaryQueryExpression b => First(b.FirstQueryExpression),
        QueryParenthesisExpression p => First(p.QueryExpression),
        _ => throw new SqlError("Unsupported query."),
    };

    void Select(SelectStatement s)
    {
        if (s.Into != null) throw new SqlError("SELECT ... INTO is not supported by the SQL Server stand-in.");
        var q = First(s.QueryExpression);
        var els = q.SelectElements;
        if (els.Any(e => e is SelectSetVariable))
        {
            // SELECT @a = x, @b = y FROM ...: the variables take the last row's values, none if no rows.
            var sets = els.Cast<SelectSetVariable>().Select(e => (Var: Get(e.Variable.Name), e.Expression)).ToList();
            var sql = "SELECT " + string.Join(", ", sets.Select(e => "CAST((" + R(e.Expression) + ") AS " + e.Var.Type + ")"))
                    + Emit(els.Last().LastTokenIndex + 1, q.LastTokenIndex, null);
            var rows = Query(sql).Rows;
            rowCount = rows.Count;
            if (rows.Count > 0) for (int i = 0; i < sets.Count; i++) sets[i].Var.Value = rows[^1][i];
            return;
        }
        // Result columns keep the spelling the query wrote: the alias, else the column's own name, else none.
        var names = els.All(e => e is SelectScalarExpression) ? els.Cast<SelectScalarExpression>().Select(se => se.ColumnName?.Value
            ?? (se.Expression as ColumnReferenceExpression)?.MultiPartIdentifier?.Identifiers.Last().Value ?? "").ToList() : null;
        var rs = Query(R(s.QueryExpression), names); // names null for SELECT *: declared spellings
        rowCount = rs.Rows.Count;
        sink.Result(rs);
    }

    string CreateTable(CreateTableStatement ct)
    {
        var d = ct.Definition;
        var parts = d.ColumnDefinitions.Select(c =>
        {
            Declared[c.ColumnIdentifier.Value] = c.ColumnIdentifier.Value;
            var s = Ident(c.ColumnIdentifier) + " " + PgType(c.DataType);
            if (c.IdentityOptions != null) s += " GENERATED BY DEFAULT AS IDENTITY";
            if (c.DefaultConstraint != null) s += " DEFAULT " + R(c.DefaultConstraint.Expression);
            foreach (var k in c.Constraints)
                s += k switch
                {
                    NullableConstraintDefinition n => n.Nullable ? " NULL" : " NOT NULL",
                    UniqueConstraintDefinition u => u.IsPrimaryKey ? " PRIMARY KEY" : " UNIQUE",
                    _ => "",
                };
            return s;
        }).ToList();
        parts.AddRange(d.TableConstraints.OfType<UniqueConstraintDefinition>().Select(u =>
            (u.IsPrimaryKey ? "PRIMARY KEY (" : "UNIQUE (") + string.Join(", ", u.Columns.Select(c => R(c.Column))) + ")"));
        return "CREATE TABLE " + R(ct.SchemaObjectName) + " (" + string.Join(", ", parts) + ")";
    }
}
