// SQL Server stand-in (not SQL Server): prints a T-SQL fragment as PostgreSQL SQL. The fragment's own
// tokens are copied, except for the fragments that need a rewrite (collected per batch): variables and
// parameters become literals, T-SQL functions, CAST/CONVERT types, string + and TOP become their
// PostgreSQL forms, [names] become "names" (lower case, as PostgreSQL folds unquoted names).
using System.Globalization;
using System.Text;
using System.Text.RegularExpressions;
using Microsoft.SqlServer.TransactSql.ScriptDom;

namespace SqlServerStandIn;

public sealed partial class Session
{
    /// <summary>
    /// Prints statement fragments as PostgreSQL text by copying the batch's tokens and rewriting
    /// the fragments the collector marked, splicing in each variable's value as it stands when the
    /// fragment is printed.
    /// </summary>
    IList<TSqlParserToken> tokens;
    readonly Dictionary<int, List<TSqlFragment>> specials = new();

    /// <summary>Collects, by first token, the fragments whose text may need a rewrite (outer ones first).</summary>
    sealed class Collector : TSqlFragmentVisitor
    {
        readonly Dictionary<int, List<TSqlFragment>> map;
        public Collector(Dictionary<int, List<TSqlFragment>> m) { map = m; }
        public override void Visit(TSqlFragment f)
        {
            if (f is VariableReference or GlobalVariableExpression or FunctionCall or CastCall or ConvertCall or BinaryExpression
                or ParameterlessCall or BooleanComparisonExpression or LikePredicate or QuerySpecification { TopRowFilter: not null }
                or SchemaObjectName { SchemaIdentifier: not null } || f is SelectScalarExpression { ColumnName: not null } se
                && (se.ColumnName.Identifier == null || se.ColumnName.FirstTokenIndex < se.Expression.FirstTokenIndex)) // 'alias', alias = expr
            {
                if (!map.TryGetValue(f.FirstTokenIndex, out var l)) map[f.FirstTokenIndex] = l = new();
                l.Add(f);
            }
        }
    }

    string R(TSqlFragment f) => f == null ? "" : Emit(f.FirstTokenIndex, f.LastTokenIndex, null).Trim();

    /// <summary>Copies tokens s..e, printing collected fragments through Special (except those in ex,
    /// the fragments whose own tokens are being copied) and leaving out skip.</summary>
    string Emit(int s, int e, List<TSqlFragment> ex, TSqlFragment skip = null)
    {
        var sb = new StringBuilder();
        for (int i = s; i <= e; i++)
        {
            if (skip != null && i == skip.FirstTokenIndex) { i = skip.LastTokenIndex; continue; }
            if (specials.TryGetValue(i, out var l) && l.Where(g => g.LastTokenIndex <= e && (ex == null || !ex.Contains(g))).MaxBy(g => g.LastTokenIndex) is { } f)
            {
                var ex2 = f.FirstTokenIndex == s && f.LastTokenIndex == e && ex != null ? new List<TSqlFragment>(ex) { f } : new List<TSqlFragment> { f };
                sb.Append(' ').Append(Special(f, ex2)).Append(' ');
                i = f.LastTokenIndex;
                continue;
            }
            var t = tokens[i];
            sb.Append(t.TokenType switch
            {
                TSqlTokenType.SingleLineComment or TSqlTokenType.MultilineComment => " ",
                TSqlTokenType.QuotedIdentifier => Quote(t.Text[1..^1].Replace(t.Text[^1] + "" + t.Text[^1], t.Text[^1] + "")),
                TSqlTokenType.AsciiStringLiteral => "'" + AmPm(t.Text[1..^1]) + "'",
                TSqlTokenType.UnicodeStringLiteral => "'" + AmPm(t.Text[2..^1]) + "'",
                _ => t.Text,
            });
        }
        return sb.ToString();
    }

    string Special(TSqlFragment f, List<TSqlFragment> ex)
    {
        switch (f)
        {
            case VariableReference v:
                var x = Get(v.Name);
                return Lit(x.Value, x.Type);
            case GlobalVariableExpression g:
                // @@TRANCOUNT is never more than 1 here, whereas SQL Server counts each nested
                // BEGIN TRANSACTION.
                return g.Name.ToUpperInvariant() switch
                {
                    "@@FETCH_STATUS" => fetchStatus.ToString(), "@@ROWCOUNT" => rowCount.ToString(), "@@TRANCOUNT" => tx != null ? "1" : "0",
                    _ => throw new SqlError(g.Name + " is not supported by the SQL Server stand-in."),
                };
            case ParameterlessCall { ParameterlessCallType: ParameterlessCallType.CurrentTimestamp }:
                return "LOCALTIMESTAMP";
            case CastCall c:
                return "CAST(" + R(c.Parameter) + " AS " + PgType(c.DataType) + ")";
            case ConvertCall c:
                var t = PgType(c.DataType);
                if (c.Style != null && IsText(t) && Styles.TryGetValue(R(c.Style), out var fmt))
                    return "CAST(to_char(CAST(" + R(c.Parameter) + " AS timestamp), '" + fmt + "') AS " + t + ")";
                return "CAST(" + R(c.Parameter) + " AS " + t + ")";
            case FunctionCall fc when Func(fc) is { } s:
                return s;
            case BinaryExpression b when Concat(b):
                return "(" + R(b.FirstExpression) + " || " + R(b.SecondExpression) + ")";
            case BooleanComparisonExpression { ComparisonType: BooleanComparisonType.NotLessThan or BooleanComparisonType.NotGreaterThan } b:
                return R(b.FirstExpression) + (b.ComparisonType == BooleanComparisonType.NotLessThan ? " >= " : " <= ") + R(b.SecondExpression);
            case LikePredicate lp: // as in SQL Server, the trailing blanks of a CHAR value don't take part
                return "CAST(" + R(lp.FirstExpression) + " AS text)" + (lp.NotDefined ? " NOT" : "") + " LIKE " + R(lp.SecondExpression)
                    + (lp.EscapeExpression != null ? " ESCAPE " + R(lp.EscapeExpression) : "");
            case QuerySpecification q:
                // TOP ... PERCENT and WITH TIES are not honoured: the number always becomes a
                // plain row LIMIT.
                return Emit(q.FirstTokenIndex, q.LastTokenIndex, ex, q.TopRowFilter) + " LIMIT " + R(q.TopRowFilter.Expression);
            case SelectScalarExpression se:
                return R(se.Expression) + " AS " + (se.ColumnName.Identifier != null ? Ident(se.ColumnName.Identifier) : Quote(se.ColumnName.Value));
            case SchemaObjectName n:
                return Ident(n.BaseIdentifier); // dbo.X: PostgreSQL keeps every table in its one schema
        }
        return Emit(f.FirstTokenIndex, f.LastTokenIndex, ex);
    }

    /// <summary>CONVERT styles for dates as text.</summary>
    static readonly Dictionary<string, string> Styles = new()
    {
        ["103"] = "DD/MM/YYYY", ["3"] = "DD/MM/YY", ["101"] = "MM/DD/YYYY", ["112"] = "YYYYMMDD", ["120"] = "YYYY-MM-DD HH24:MI:SS", ["108"] = "HH24:MI:SS",
    };

    string Func(FunctionCall f)
    {
        var a = f.Parameters.Select(R).ToList();
        string Text(int i) => "CAST(" + a[i] + " AS text)";
        string Int(int i) => "CAST(" + a[i] + " AS integer)";
        // ISNULL here yields PostgreSQL's common type of both arguments, whereas SQL Server
        // returns the first argument's type, so SQL Server cuts a longer replacement and this code
        // does not. STR here pads with lpad, which cuts a number that is too wide from the right:
        // STR(12345, 3) gives '123' here, whereas SQL Server returns '***'.
        return f.FunctionName.Value.ToUpperInvariant() switch
        {
            "ISNULL" => "coalesce(" + a[0] + ", " + a[1] + ")",
            "GETDATE" or "SYSDATETIME" => "LOCALTIMESTAMP",
            "LEN" => "length(rtrim(" + Text(0) + "))",
            "LTRIM" or "RTRIM" => f.FunctionName.Value.ToLowerInvariant() + "(" + Text(0) + ")",
            "SUBSTRING" => "substr(" + Text(0) + ", " + Int(1) + ", " + Int(2) + ")",
            "REPLICATE" => "(CASE WHEN " + a[1] + " >= 0 THEN repeat(" + Text(0) + ", " + Int(1) + ") END)", // negative count: NULL
            "ROUND" => "round(CAST(" + a[0] + " AS numeric), " + Int(1) + ")",
            "STR" => "lpad(CAST(round(CAST(" + a[0] + " AS numeric), " + (a.Count > 2 ? a[2] : "0") + ") AS text), " + (a.Count > 1 ? Int(1) : "10") + ")",
            "COUNT" => "CAST(count(" + (f.UniqueRowFilter == UniqueRowFilter.Distinct ? "DISTINCT " : "") + a[0] + ") AS integer)",
            _ => null,
        };
    }

    enum K { Unknown, Str, Num }

    /// <summary>T-SQL + concatenates when one side is text and neither side is a number.</summary>
    bool Concat(BinaryExpression b) => b.BinaryExpressionType == BinaryExpressionType.Add
        && Kind(b.FirstExpression) is var l && Kind(b.SecondExpression) is var r && (l == K.Str || r == K.Str) && l != K.Num && r != K.Num;

    K Kind(ScalarExpression e) => e switch
    {
        StringLiteral => K.Str,
        Literal => K.Num,
        VariableReference v => vars.TryGetValue(v.Name, out var x) && (x.Value is string || x.Value == null && IsText(x.Type)) ? K.Str : K.Num,
        ParenthesisExpression p => Kind(p.Expression),
        ScalarSubquery q => First(q.QueryExpression).SelectElements[0] is SelectScalarExpression s ? Kind(s.Expression) : K.Unknown,
        CastCall c => IsText(PgType(c.DataType)) ? K.Str : K.Num,
        ConvertCall c => IsText(PgType(c.DataType)) ? K.Str : K.Num,
        BinaryExpression b => Concat(b) ? K.Str : K.Num,
        UnaryExpression => K.Num,
        SearchedCaseExpression c => Kind(c.WhenClauses[0].ThenExpression),
        SimpleCaseExpression c => Kind(c.WhenClauses[0].ThenExpression),
        FunctionCall f => f.FunctionName.Value.ToUpperInvariant() switch
        {
            "RTRIM" or "LTRIM" or "UPPER" or "LOWER" or "SUBSTRING" or "REPLICATE" or "LEFT" or "RIGHT" or "REPLACE" or "STR" => K.Str,
            "ISNULL" or "COALESCE" or "MAX" or "MIN" => Kind(f.Parameters[0]),
            "LEN" or "COUNT" or "SUM" or "AVG" or "ROUND" or "ABS" => K.Num,
            _ => K.Unknown,
        },
        _ => K.Unknown,
    };

    static bool IsText(string pgType) => pgType.StartsWith("varchar") || pgType.StartsWith("char") || pgType == "text";

    /// <summary>T-SQL type to PostgreSQL type.</summary>
    static string PgType(DataTypeReference d)
    {
        var ps = (d as ParameterizedDataTypeReference)?.Parameters ?? new List<Literal>();
        var args = ps.Count == 0 ? "" : "(" + string.Join(",", ps.Select(p => p.Value)) + ")";
        // TINYINT becomes smallint, so values outside 0 to 255 are stored without the overflow
        // error SQL Server raises. FLOAT ignores its length, so FLOAT(24) becomes double precision
        // rather than SQL Server's real. VARCHAR with no length becomes unbounded text, whereas
        // SQL Server gives it length 1 in a declaration.
        return d.Name.BaseIdentifier.Value.ToUpperInvariant() switch
        {
            "DATETIME" or "SMALLDATETIME" or "DATETIME2" => "timestamp",
            "DATE" => "date",
            "TIME" => "time",
            "BIT" => "boolean",
            "INT" => "integer",
            "BIGINT" => "bigint",
            "SMALLINT" or "TINYINT" => "smallint",
            "FLOAT" => "double precision",
            "REAL" => "real",
            "MONEY" => "numeric(19,4)",
            "SMALLMONEY" => "numeric(10,4)",
            "NUMERIC" or "DECIMAL" => "numeric" + (args == "" ? "(18,0)" : args),
            "VARCHAR" or "NVARCHAR" => ps.Count == 0 || ps[0] is MaxLiteral ? "text" : "varchar" + args,
            "CHAR" or "NCHAR" => "char" + args,
            "TEXT" or "NTEXT" => "text",
            "UNIQUEIDENTIFIER" => "uuid",
            "VARBINARY" or "BINARY" or "IMAGE" => "bytea",
            var n => throw new SqlError("Type " + n + " is not supported by the SQL Server stand-in."),
        };
    }

    static readonly Regex AmPmText = new(@"^(\s*\d{1,2}/\d{1,2}/\d{2,4}\s+\d{1,2}:\d{2}(?::\d{2})?)\s*([aApP])\.\s?[mM]\.(\s*)$");

    /// <summary>A date and time as es-PY writes it ("15/12/2026 1:05:09 p. m.", what the parts splice
    /// in) gets the AM/PM PostgreSQL reads. Such a text going into a text column is stored so too.</summary>
    static string AmPm(string s) => AmPmText.Replace(s, m => m.Groups[1].Value + (m.Groups[2].Value is "a" or "A" ? " AM" : " PM") + m.Groups[3].Value);

    static string Quote(string name) => "\"" + name.ToLowerInvariant().Replace("\"", "\"\"") + "\"";

    static string Ident(Identifier id) => id.QuoteType == QuoteType.NotQuoted ? id.Value : Quote(id.Value);

    /// <summary>A value as a PostgreSQL literal: strings untyped, so PostgreSQL converts them to whatever
    /// they meet; other values and NULL typed as the variable is declared, unless that is a text type.</summary>
    static string Lit(object v, string type) => v is null or string || type == null || IsText(type) ? Raw(v, type) : "CAST(" + Raw(v, type) + " AS " + type + ")";

    static string Raw(object v, string type) => v switch
    {
        null => type == null || IsText(type) ? "NULL" : "CAST(NULL AS " + type + ")",
        string s => "'" + AmPm(s).Replace("'", "''") + "'",
        bool b => b ? "'1'" : "'0'",
        DateTime d => "CAST('" + d.ToString("yyyy-MM-dd HH:mm:ss.ffffff", Inv) + "' AS timestamp)",
        double d => "CAST('" + d.ToString("R", Inv) + "' AS double precision)",
        float d => "CAST('" + d.ToString("R", Inv) + "' AS real)",
        byte[] b => "'\\x" + Convert.ToHexString(b) + "'::bytea",
        IFormattable n => "(" + n.ToString(null, Inv) + ")",
        _ => "'" + v.ToString().Replace("'", "''") + "'",
    };
}
