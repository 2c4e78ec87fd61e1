// Job 18 (SentTipoComprobante) against the SQL Server stand-in, company 501.
using System;
using System.Data;
using System.Linq;
using SentTipoComprobante;
using Xunit;

public class TipoComprobanteTests
{
    /// <summary>
    /// Emp keys every row, listing and audit query in this test to one company; Usr is passed as
    /// the acting user on each write.
    /// </summary>
    const long Emp = 501, Usr = 9;

    // The reloaded row as "NUMTIPOCOMPRO flags(compras..otros) CODPLANCUENTA NUMPLANCUENTA COMPROBANTESET CODCOMPROBANTESET TXT modalidadpago CONDICIONVENTA".
    static string Descripcion(TipoComprobante tc, long cod)
    {
        // Reads only the first row of the reload, so it relies on the code matching exactly one
        // row.
        var r = tc.DsRecorrerDescripcion(cod).Rows[0];
        // The ten flags become one digit each, in column order; the expected strings show that
        // both "-1" and "1" come back as 1.
        var flags = new[] { "COMPRAS", "VENTAS", "COBROS", "PAGOS", "INVENTARIO", "CONVENTAS", "CONCOMPRAS", "NCREDITO", "NDEBITO", "OTROS" }.Select(c => Convert.ToInt32(r[c]));
        return string.Join(" ", new object[] { r["NUMTIPOCOMPRO"], string.Concat(flags), r["CODPLANCUENTA"], r["NUMPLANCUENTA"], r["COMPROBANTESET"], r["CODCOMPROBANTESET"], r["TXT"], r["modalidadpago"], r["CONDICIONVENTA"] });
    }

    [Fact]
    public void TiposDeComprobante()
    {
        // The account and the comprobante set must exist before the inserts, since the note refers
        // to account 501 and the invoice is expected to show set 501.
        Db.Exec("INSERT INTO PLANCUENTAS (CODPLANCUENTA, CODEMPRESA, NUMPLANCUENTA, DESPLANCUENTA) VALUES (501, 501, '2.1.5', 'Notas de crédito emitidas')");
        Db.Exec("INSERT INTO COMPROBANTESET (CODCOMPROBANTESET, DESCOMPROBANTE) VALUES (501, 'Factura electrónica')");
        var tc = new TipoComprobante();
        // flags: compras, ventas, cobros, pagos, inventario, conventa, concompra, NCredito, NDebito, otros; then the account
        Assert.True(tc.Insertar("FC501", "Factura contado", "0", "-1", "-1", "0", "-1", "1", "0", "0", "0", "0", "", Usr, Emp, 1, 2, "501", 1));
        Assert.True(tc.Insertar("NC501", "Nota de crédito", "0", "-1", "0", "0", "0", "0", "0", "-1", "0", "0", "501", Usr, Emp, 0, 0, "0", 0));
        // Codes are generated on insert, so the test sorts them and checks only that the two are
        // consecutive rather than fixed values.
        var cods = tc.DsRecorrerCodigo(Emp).Rows.Cast<DataRow>().Select(r => Convert.ToInt64(r[0])).OrderBy(c => c).ToArray();
        Assert.Equal(2, cods.Length);
        Assert.Equal(cods[0] + 1, cods[1]);
        Assert.Equal("FC501 0110110000 0   Factura electrónica 501 1 1 2", Descripcion(tc, cods[0]));
        // With account 501 the reload carries both the account code and its number 2.1.5 from
        // PLANCUENTAS.
        Assert.Equal("NC501 0100000100 501 2.1.5  0 0 0 0", Descripcion(tc, cods[1]));
        Assert.True(tc.Modificar(cods[1], "NC501", "Nota de crédito venta", "0", "-1", "0", "-1", "0", "0", "0", "-1", "0", "0", "0", Usr, Emp, 0, 0, "0", 0));
        // Passing "0" as the account on update drops the link, so the account fields of the reload
        // are blank.
        Assert.Equal("NC501 0101000100 0    0 0 0 0", Descripcion(tc, cods[1]));
        // Both rows end with a NULL account: the empty string on insert and "0" on update both
        // leave it unset.
        Assert.Equal(2, Convert.ToInt32(Db.Scalar("SELECT COUNT(*) FROM TIPOCOMPROBANTE WHERE CODEMPRESA = @p0 AND CODPLANCUENTA IS NULL", Emp)));
        Assert.True(tc.Eliminar(cods[0], "FC501", "Factura contado", Usr, Emp));
        // Only the note remains; the listing returns its code as a decimal, hence the cast.
        Assert.Equal(new object[] { (decimal)cods[1] }, tc.DsRecorrerCodigo(Emp).Rows.Cast<DataRow>().Select(r => r[0]).ToArray());
        // Audit lines follow call order, and the last three digits mark insert, update or delete;
        // the update entry holds the new description.
        Assert.Equal(new[] { "FC501 Factura contado 1 0 0", "NC501 Nota de crédito 1 0 0", "NC501 Nota de crédito venta 0 1 0", "FC501 Factura contado 0 0 1" },
            Db.Auditoria("Tipo de Comprobante", Emp));
    }
}
