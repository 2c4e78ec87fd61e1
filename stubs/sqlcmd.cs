// Stand-in for sqlcmd (not the real tool): runs a T-SQL file through System.Data.SqlClient, batch by
// batch (batches split at lines holding only GO). Used by start-sqlserver.sh to load database/schema.sql.
// Usage: mono sqlcmd.exe "<SqlClient connection string>" file.sql
using System;
using System.Data.SqlClient;
using System.IO;
using System.Text.RegularExpressions;

static class SqlCmd
{
    static int Main(string[] args)
    {
        using (var cn = new SqlConnection(args[0]))
        {
            cn.Open();
            foreach (var batch in Regex.Split(File.ReadAllText(args[1]), @"^\s*GO\s*$", RegexOptions.Multiline | RegexOptions.IgnoreCase))
            {
                if (batch.Trim() == "") continue;
                try { new SqlCommand(batch, cn).ExecuteNonQuery(); }
                catch (SqlException e) { Console.Error.WriteLine(args[1] + ": " + e.Message); return 1; }
            }
        }
        return 0;
    }
}
