// The tests' own SQL (master data and checks) through plain SqlClient, on the connection setting "BD".
using System;
using System.Data;
using System.Data.SqlClient;
using System.Linq;

static class Db
{
    /// <summary>Rows of sql, whose values are passed as @p0, @p1, ...</summary>
    public static DataTable Table(string sql, params object[] values)
    {
        var cnn = new BD.ABD().Abrir();
        try
        {
            var da = new SqlDataAdapter(sql, cnn);
            for (int i = 0; i < values.Length; i++) da.SelectCommand.Parameters.AddWithValue("@p" + i, values[i]);
            var t = new DataTable();
            da.Fill(t);
            return t;
        }
        finally { cnn.Close(); }
    }

    public static object Scalar(string sql, params object[] values) => Table(sql, values).Rows[0][0];

    public static void Exec(string sql, params object[] values) => Table(sql, values);

    // Audit rows of a form and company as "document description alta modificacion baja", in order of writing.
    public static string[] Auditoria(string form, long emp) => Table("SELECT DOCUMENTO, DESCRIPCION, ALTA, MODIFICACION, BAJA FROM AUDITORIA WHERE FORMULARIO = @p0 AND CODEMPRESA = @p1 ORDER BY FECGRA", form, emp)
        .Rows.Cast<DataRow>().Select(r => string.Join(" ", r.ItemArray.Select(Convert.ToString))).ToArray();
}
