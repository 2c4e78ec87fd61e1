// Jobs 16-17 (SentTipoEgreso) against the SQL Server stand-in, company 401.
using System;
using System.Data;
using System.Linq;
using SentTipoEgreso;
using Xunit;

public class TipoEgresoTests
{
    const long Emp = 401, Usr = 9;
    /// <summary>
    /// xUnit creates a new class instance for each fact, so each test gets its own TipoEgreso.
    /// </summary>
    readonly TipoEgreso te = new TipoEgreso();

    /// <summary>
    /// Takes the first column of the first table as longs, in the order the listing returns them.
    /// </summary>
    static long[] Codigos(DataSet ds) => ds.Tables[0].Rows.Cast<DataRow>().Select(r => Convert.ToInt64(r[0])).ToArray();

    [Fact]
    public void ConceptosDeEgreso()
    {
        Db.Exec("INSERT INTO PLANCUENTAS (CODPLANCUENTA, CODEMPRESA, NUMPLANCUENTA, DESPLANCUENTA) VALUES (401, 401, '5.1.1', 'Gastos de caja')");
        // A company 402 row with priority 1 is created first, so the following inserts can show
        // that resetting priorities stays within one company.
        Assert.True(te.Insertar("E402A", "Otra empresa", "0", "1", Usr, 402));
        Assert.True(te.Insertar("E401A", "Combustible", "0", "1", Usr, Emp));
        // An empty account string stores no account, as "0" does; both read back as 0 through
        // ISNULL.
        Assert.True(te.Insertar("E401B", "Viáticos", "", "1", Usr, Emp)); // the new priority 1 clears E401A's, not company 402's
        // Prints each row of both companies as number:priority:account in creation order, so a
        // change that crossed companies would show up here.
        Func<string> prioridades = () => string.Join(" ", Db.Table("SELECT RTRIM(NUMTIPOEGRESO), PRIORIDAD, ISNULL(CODPLANCUENTA, 0) FROM TIPOEGRESO WHERE CODEMPRESA IN (401, 402) ORDER BY CODTIPOEGRESO")
            .Rows.Cast<DataRow>().Select(r => r[0] + ":" + Convert.ToInt32(r[1]) + ":" + Convert.ToInt32(r[2])));
        Assert.Equal("E402A:1:0 E401A:0:0 E401B:1:0", prioridades());
        // Giving E401A priority 1 clears E401B's, again only within company 401, and links account
        // 401.
        Assert.True(te.Modificar("E401A", "Combustible y lubricantes", "401", "1", Emp, Usr));
        Assert.Equal("E402A:1:0 E401A:1:401 E401B:0:0", prioridades());
        var cods = Codigos(te.DsRecorrerCodigo(Emp));
        Assert.Equal(2, cods.Length);
        // The priority comes back as the string "1" while the account code comes back as a
        // decimal.
        Assert.Equal(new object[] { "E401A", "Combustible y lubricantes", 401m, "5.1.1", "Gastos de caja", "1" }, te.DsRecorrerDescripcion(cods[0], Emp).Tables[0].Rows[0].ItemArray);
        // Deletes by generated code; the audit check below shows that this is E401B.
        Assert.True(te.Eliminar(cods[1], Usr, Emp));
        Assert.Equal(new[] { cods[0] }, Codigos(te.DsRecorrerCodigo(Emp)));
        Assert.Equal(new[] { "E401A Combustible 1 0 0", "E401B Viáticos 1 0 0", "E401A Combustible y lubricantes 0 1 0", "E401B Viáticos 0 0 1" }, Db.Auditoria("Caja-Conceptos", Emp));
        // Modificar selects by number rather than by code, so a row with the same number in
        // another company is the case an edit could reach.
        Assert.True(te.Insertar("E401A", "Otra empresa, mismo número", "0", "0", Usr, 402)); // editing E401A leaves company 402's E401A as it was
        Assert.True(te.Modificar("E401A", "Combustible", "0", "0", Emp, Usr));
        Assert.Equal("Otra empresa, mismo número", Db.Scalar("SELECT MAX(RTRIM(DESTIPOEGRESO)) FROM TIPOEGRESO WHERE CODEMPRESA = 402 AND NUMTIPOEGRESO = 'E401A'"));
    }

    [Fact]
    public void PuntosDeCobranza()
    {
        Assert.True(te.InsertarPuntoCobranza("P401A", "Centro", "Palma 123", "0", Usr, Emp)); // "0" phone stored empty
        Assert.True(te.InsertarPuntoCobranza("P401B", "San Lorenzo", "Ruta 2 km 10", "021 570 100", Usr, Emp));
        var cods = Codigos(te.DsRecorrerCodigoPuntoCobranza(Emp));
        Assert.Equal(2, cods.Length);
        // The "0" phone reads back as an empty string, and the code leads the row as a decimal.
        Assert.Equal(new object[] { (decimal)cods[0], "P401A", "Centro", "Palma 123", "" }, te.DsRecorrerDescripcionPuntoCobranza(cods[0], Emp).Tables[0].Rows[0].ItemArray);
        Assert.True(te.ModificarPuntoCobranza("P401A", "Centro (nuevo)", "0", "0981 111 222", Usr, Emp)); // "0" address stored empty
        Assert.Equal(new object[] { (decimal)cods[0], "P401A", "Centro (nuevo)", "", "0981 111 222" }, te.DsRecorrerDescripcionPuntoCobranza(cods[0], Emp).Tables[0].Rows[0].ItemArray);
        // Deleting the second code removes P401B, as the audit confirms.
        Assert.True(te.EliminarPuntoCobranza(cods[1], Usr, Emp));
        Assert.Equal(new[] { cods[0] }, Codigos(te.DsRecorrerCodigoPuntoCobranza(Emp)));
        // Insert, update and delete each add one audit line under this module name, with the
        // update showing the new name.
        Assert.Equal(new[] { "P401A Centro 1 0 0", "P401B San Lorenzo 1 0 0", "P401A Centro (nuevo) 0 1 0", "P401B San Lorenzo 0 0 1" }, Db.Auditoria("PuntoCobranza", Emp));
        Assert.True(te.InsertarPuntoCobranza("P401A", "Otra empresa", "0", "0", Usr, 402)); // editing P401A leaves company 402's P401A as it was
        Assert.True(te.ModificarPuntoCobranza("P401A", "Centro", "0", "0", Usr, Emp));
        Assert.Equal("Otra empresa", Db.Scalar("SELECT MAX(RTRIM(DESPUNTOCOBRANZA)) FROM PUNTOCOBRANZA WHERE CODEMPRESA = 402 AND NUMPUNTOCOBRANZA = 'P401A'"));
    }
}
