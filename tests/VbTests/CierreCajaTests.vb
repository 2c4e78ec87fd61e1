' Jobs 1 to 9 of SentCierreCaja (part 1, CODEMPRESA 101) and SentCierreCajaAutomatico (part 2,
' CODEMPRESA 102). Where both parts have the job, one Theory runs it on both through late binding.
' Registers 1<p>1 to 1<p>8, currencies 1<p>1 (GS) and 1<p>2 (USD); payment methods 101/102 and
' expense types 101 (PRIORIDAD 1)/102 are shared.
Public Class CierreCajaTests
    ''' <summary>
    ''' Shared across the instances xUnit creates for each test, so the seed rows are inserted once
    ''' per run.
    ''' </summary>
    Shared listo As Boolean

    Public Sub New()
        ' Locking on the type makes a concurrent constructor wait until the seed is complete,
        ' instead of seeing listo still False and inserting the same keys again.
        SyncLock GetType(CierreCajaTests)
            If listo Then Return
            Exec("INSERT INTO TIPOFORMACOBRO VALUES (101, 'EFE', 'EFECTIVO'), (102, 'CHE', 'CHEQUE')")
            Exec("INSERT INTO TIPOEGRESO (CODTIPOEGRESO, NUMTIPOEGRESO, DESTIPOEGRESO, PRIORIDAD, CODEMPRESA) VALUES (101, '101', 'SALDO INICIAL', 1, 101), (102, '102', 'VARIOS', 0, 101)")
            For p = 1 To 2
                ' e is the company (101 or 102) and m the base of the currency codes: 111/112 for
                ' part 1 and 121/122 for part 2.
                Dim e = 100 + p, m = 100 + 10 * p
                Exec("INSERT INTO SUCURSAL VALUES (101, @p0, '1', 'Casa Central')", e)
                Exec("INSERT INTO COBRADOR VALUES (@p0, @p0, '1', @p1)", e, If(p = 1, "Ana", "Luis"))
                Exec("INSERT INTO MONEDA (CODMONEDA, CODEMPRESA, NUMMONEDA, DESMONEDA) VALUES (@p0, @p1, 'GS', 'Guaraníes'), (@p2, @p1, 'USD', 'Dólares')", m + 1, e, m + 2)
                ' Each company gets GS at 1/1 on 5/12 and two USD rates, 7300/7350 on 1/12 and
                ' 7400/7450 on 5/12. Cotizaciones expects only the 5/12 rows.
                Exec("INSERT INTO COTIZACION VALUES (@p0, @p1, @p2, 1, 1), (@p3, @p1, @p4, 7300, 7350), (@p3, @p1, @p2, 7400, 7450)", m + 1, e, #12/5/2025#, m + 2, #12/1/2025#)
            Next
            listo = True
        End SyncLock
    End Sub

    ''' <summary>
    ''' Returning Object makes every call in the tests late bound, so one Theory body serves both
    ''' classes as long as the member names and arguments match.
    ''' </summary>
    Private Shared Function Parte(p As Integer) As Object
        If p = 1 Then Return New SentCierreCaja.CierreCaja
        Return New SentCierreCajaAutomatico.CierreCajaAutomatico
    End Function

    ' The balance grid as the closing forms fill it: text columns, es-PY amounts.
    Private Shared Function Saldos(p As Integer) As DataTable
        ' All columns are untyped text, and the amounts and rates use es-PY separators.
        Dim t As New DataTable
        For Each c In {"CodForCobro", "CodMoneda", "Forcobro", "Cotizacion1", "Cotizacion2", "Importe"}
            t.Columns.Add(c)
        Next
        ' The code columns follow the part: part 2 uses currencies 121 (GS) and 122 (USD).
        ' "1.234.567,50" must come back as 1234567.5 in CAJASALDO.
        t.Rows.Add("101", CStr(101 + 10 * p), "EFECTIVO", "1", "1", "1.234.567,50")
        t.Rows.Add("102", CStr(102 + 10 * p), "CHEQUE", "7.300,25", "7.350", "150,75")
        Return t
    End Function

    ' Income of the register: an opening balance (type 101, PRIORIDAD 1) and other income (type 102).
    Private Shared Sub Ingreso(cod As Integer, caja As Integer, p As Integer, tipo As Integer, importe As Decimal, fecha As Date, Optional apertura As Object = Nothing)
        ' Every income row is recorded as payment method 101 at rate 1 in the part's GS currency.
        ' Passing no apertura stores NULL, so the row belongs to no opening.
        Exec("INSERT INTO CAJAINGRESOS (CODINGRESO, TIPOINGRESO, CODEMPRESA, NUMCAJA, CODMONEDA, COTIZACION1, IMPORTE, CODTIPOEGRESO, CODFORCOBRO, FECINGRESO, CODAPERTURA) " &
             "VALUES (@p0, 1, @p1, @p2, @p3, 1, @p4, @p5, 101, @p6, @p7)", cod, 100 + p, caja, 101 + 10 * p, importe, tipo, fecha, If(apertura, DBNull.Value))
    End Sub

    Private Shared Function Cierre(caja As Integer, p As Integer) As DataTable
        Return Table("SELECT NUMCIERRE, FECAPERTURA, FECCIERRE, CODAPERTURA FROM CAJACIERRE WHERE NUMCAJA = @p0 AND CODEMPRESA = @p1 ORDER BY NUMCIERRE", caja, 100 + p)
    End Function

    ' Opening balance, closing amount and rates of each balance row, by payment method.
    Private Shared Function CajaSaldo(numCierre As Object) As Object()()
        ' Every column is converted to Decimal, so the assertions can compare with D literals
        ' whatever numeric types the columns have.
        Return Table("SELECT CODFORCOBRO, CODMONEDA, COTIZACION1, COTIZACION2, SALDOINICIAL, SALDOCIERRE FROM CAJASALDO WHERE NUMCIERRE = @p0 ORDER BY CODFORCOBRO", numCierre).
            Rows.Cast(Of DataRow).Select(Function(r) r.ItemArray.Select(Function(v) CObj(CDec(v))).ToArray()).ToArray()
    End Function

    Private Shared Function Auditoria(formulario As String, documento As String, p As Integer) As DataRow
        Dim t = Table("SELECT * FROM AUDITORIA WHERE FORMULARIO = @p0 AND DOCUMENTO = @p1 AND CODEMPRESA = @p2", formulario, documento, 100 + p)
        ' Exactly one audit row must match, so a missing or repeated audit fails here.
        Assert.Equal(1, t.Rows.Count)
        Return t.Rows(0)
    End Function

    ' An opening closed on 11/12/2025, its opening balance of 250.000 recorded on 09/12/2025. Another
    ' register has an opening of the same code (001 numbers openings per register).
    Private Shared Function CerrarApertura(c As Object, p As Integer, caja As Integer) As Integer
        ' The opening code is derived from the register, for example 11300 for register 113. The
        ' same code is added for register 190 + caja, dated 1/12.
        Dim ap = 100 * caja
        Exec("INSERT INTO APERTURACAJA (CODAPERTURA, NUMCAJA, FECHAAPERTURA) VALUES (@p0, @p1, @p2), (@p0, @p3, @p4)", ap, caja, #12/9/2025#, 190 + caja, #12/1/2025#)
        ' The 250.000 income is type 101 and linked to ap. CierrePorApertura expects it as
        ' SALDOINICIAL of the cash row.
        Ingreso(10 * caja, caja, p, 101, 250000D, #12/9/2025#, ap)
        ' Precondition: before the closing, the opening must be listed as open exactly once.
        Assert.True(c.GetCajasAbiertas(caja).Select("NumApertura = " & ap).Length = 1)
        ' The arguments are the register, collector 100 + p, user 1, company 100 + p, the closing
        ' date, the balance grid, branch 101 and the opening.
        Assert.True(c.RealizarCierreAPERTURA(caja, 100 + p, 1, 100 + p, "11/12/2025", Saldos(p), 101, ap))
        Return ap
    End Function

    <Theory, InlineData(1), InlineData(2)>
    Public Sub AbrirCajaYControles(p As Integer)
        Dim c = Parte(p), caja = 101 + 10 * p
        ' a and b are two openings of the same register on the same day, and otra is on register
        ' caja + 7.
        Dim a As Integer = c.AbrirCaja(caja, #12/8/2025#, "Casa Central", 1, 100 + p)
        Dim b As Integer = c.AbrirCaja(caja, #12/8/2025#, "Casa Central", 1, 100 + p)
        Dim otra As Integer = c.AbrirCaja(caja + 7, #12/8/2025#, "Casa Central", 1, 100 + p)
        ' 001 numbers per register, 002 across all registers.
        Assert.Equal({a + 1, If(p = 1, 1, b + 1)}, {b, otra})
        ' The opening date is stored as the date passed to AbrirCaja.
        Assert.Equal(#12/8/2025#, Scalar("SELECT FECHAAPERTURA FROM APERTURACAJA WHERE CODAPERTURA = @p0 AND NUMCAJA = @p1", b, caja))
        ' The opening's audit row carries the opening number as its DOCUMENTO.
        Dim au = Auditoria("Apertura de Caja", CStr(b), p)
        Assert.Equal({"Casa Central", "1"}, {au("SUCURSAL"), CStr(au("ALTA"))})
        ' Part 1's AperturaCerrada also takes the register, while part 2's takes only the opening.
        Assert.Equal({True, False, True, False, False}, {c.ExisteApertura(a), c.ExisteApertura(999999), c.AperturaPerteneceALaCaja(b, caja), c.AperturaPerteneceALaCaja(b, caja + 7),
                     If(p = 1, c.AperturaCerrada(a, caja), c.AperturaCerrada(a))})
        Dim abiertas As DataTable = c.GetCajasAbiertas(caja)
        ' Both openings are open. They are sorted because the order of GetCajasAbiertas is not
        ' asserted.
        Assert.Equal({a, b}, abiertas.Rows.Cast(Of DataRow).Select(Function(r) CInt(r("NumApertura"))).OrderBy(Function(x) x).ToArray())
        Assert.Equal(0, c.GetCajasAbiertas(999999).Rows.Count)
    End Sub

    <Theory, InlineData(1), InlineData(2)>
    Public Sub CierrePorFecha(p As Integer)
        Dim c = Parte(p), caja = 102 + 10 * p
        ' Two incomes on 10/12: 500.000 of type 101 and 90.000 of type 102.
        Ingreso(10 * caja, caja, p, 101, 500000D, #12/10/2025#)
        Ingreso(10 * caja + 1, caja, p, 102, 90000D, #12/10/2025#)
        ' Each closing here is by date alone and takes no opening.
        Assert.True(c.RealizarCierre(caja, 100 + p, 1, 100 + p, "10/12/2025", Saldos(p), 101))
        Assert.True(c.RealizarCierre(caja, 100 + p, 1, 100 + p, "11/12/2025", Saldos(p), 101))
        Dim t = Cierre(caja, p)
        ' The second closing opens on the day of the first.
        Assert.Equal({#12/10/2025#, #12/10/2025#, #12/10/2025#, #12/11/2025#}, {t.Rows(0)("FECAPERTURA"), t.Rows(0)("FECCIERRE"), t.Rows(1)("FECAPERTURA"), t.Rows(1)("FECCIERRE")})
        ' Only the type 101 income reaches SALDOINICIAL. The cash row starts at 500000, not
        ' 590000, and the cheque row at 0. The rates and amounts come back parsed from the es-PY
        ' text, for example "7.300,25" as 7300.25.
        Assert.Equal({New Object() {101D, 101D + 10 * p, 1D, 1D, 500000D, 1234567.5D}, New Object() {102D, 102D + 10 * p, 7300.25D, 7350D, 0D, 150.75D}}, CajaSaldo(t.Rows(0)("NUMCIERRE")))
        Dim au = Auditoria("Cierre de Caja", " Cierre Nro.: " & CStr(t.Rows(0)("NUMCIERRE")), p)
        ' The audit row holds the second balance row's currency and values, with a dot as the
        ' decimal separator, and CANTIDAD 2, matching the two rows.
        Assert.Equal({"Casa Central", "Dólares", "7300.25", "150.75", "2"}, {au("SUCURSAL"), au("MONEDA"), au("COTIZACION1"), au("IMPORTE"), au("CANTIDAD")})
        ' 001: each closing gives its connection back.
        If p = 1 Then Assert.Equal(0, Fugas(Sub() c.RealizarCierre(caja, 101, 1, 101, "12/12/2025", Saldos(p), 101)))
    End Sub

    <Theory, InlineData(1), InlineData(2)>
    Public Sub CierrePorApertura(p As Integer)
        Dim c = Parte(p), caja = 103 + 10 * p
        Dim ap = CerrarApertura(c, p, caja)
        Dim t = Cierre(caja, p)
        ' The closing takes its FECAPERTURA from the opening's date, 9/12. CODAPERTURA is compared
        ' as Decimal.
        Assert.Equal({#12/9/2025#, #12/11/2025#, CDec(ap)}, {t.Rows(0)("FECAPERTURA"), t.Rows(0)("FECCIERRE"), t.Rows(0)("CODAPERTURA")})
        ' Column 4 is SALDOINICIAL: the 250.000 linked to the opening is on the cash row, and 0 is
        ' on the cheque row.
        Assert.Equal({250000D, 0D}, CajaSaldo(t.Rows(0)("NUMCIERRE")).Select(Function(r) r(4)).ToArray())
        Dim au = Auditoria("Cierre de Caja", " Cierre Nro.: " & CStr(t.Rows(0)("NUMCIERRE")), p)
        ' The description names the cashier and lists each balance row with its amount exactly as
        ' typed in the grid, ending with the opening number.
        Assert.Equal({"Dólares", "Cajero :  " & If(p = 1, "Ana", "Luis") & " | Detalle de Caja: | Cobro en Caja: EFECTIVO | Importe: 1.234.567,50 | Cobro en Caja: CHEQUE | Importe: 150,75 |  Apertura: " & ap},
                     {au("MONEDA"), au("DESCRIPCION")})
        Assert.True(If(p = 1, c.AperturaCerrada(ap, caja), c.AperturaCerrada(ap)))
        ' No openings stay listed for the register. The opening of the same code on register 190 +
        ' caja is not counted here.
        Assert.Equal(0, c.GetCajasAbiertas(caja).Rows.Count)
        If p = 1 Then Assert.Equal(0, Fugas(Sub() c.RealizarCierreAPERTURA(caja, 101, 1, 101, "12/12/2025", Saldos(p), 101, ap)))
    End Sub

    <Theory, InlineData(1), InlineData(2)>
    Public Sub VerificarCierre(p As Integer)
        ' The register is 114 for part 1 and 124 for part 2, and its opening is closed on 11/12.
        Dim c = Parte(p), caja = 104 + 10 * p
        Dim ap = CerrarApertura(c, p, caja)
        If p = 1 Then
            ' True while the date is not later than the latest closing; an operator not in the list is False.
            Assert.Equal({True, False, False}, {c.VerificarCierre(caja, 101, "11/12/2025", "<=", ap), c.VerificarCierre(caja, 101, "12/12/2025", "<=", ap),
                         c.VerificarCierre(caja, 101, "11/12/2025", "<= 1 OR 1 =", ap)})
        Else
            ' Part 2's VerificarCierre takes no opening, and the test passes "=" as the operator.
            Assert.Equal({True, False}, {c.VerificarCierre(caja, 102, "11/12/2025", "="), c.VerificarCierre(caja, 102, "12/12/2025", "=")})
        End If
        ' Only the closed opening of this register is True; an unknown code gives False.
        Assert.Equal({True, False}, {c.VerificarCierreAPERTURA(caja, 100 + p, "", "", ap), c.VerificarCierreAPERTURA(caja, 100 + p, "", "", 999999)})
        ' 001: the opening of the same code on another register is still open.
        If p = 1 Then Assert.False(c.VerificarCierreAPERTURA(190 + caja, 101, "", "", ap))
    End Sub

    ' The reader's rows, each as fila writes it, in order; the reader is closed.
    Private Shared Function Filas(dr As SqlClient.SqlDataReader, fila As Func(Of DataRow, String)) As String()
        ' The rows are sorted, so the order the reader returns them in is not asserted.
        Return Leer(dr).Rows.Cast(Of DataRow).Select(fila).OrderBy(Function(s) s).ToArray()
    End Function

    <Theory, InlineData(1), InlineData(2)>
    Public Sub FormasCobroDelCierre(p As Integer)
        Dim c = Parte(p), caja = 105 + 10 * p
        ' This register has no income, so the closing holds only the two balance rows of the grid.
        Assert.True(c.RealizarCierre(caja, 100 + p, 1, 100 + p, "10/12/2025", Saldos(p), 101))
        ' Each row shows its method code, method name, currency code and amount, with up to two
        ' decimals.
        Assert.Equal({"CHE CHEQUE USD 150,75", "EFE EFECTIVO GS 1234567,5"}, Filas(c.DsRecorrerFormasCobroCierre(caja, 100 + p, "10/12/2025"),
                     Function(r) $"{r("NUMFORCOBRO")} {r("FORCOBRO")} {r("MONEDA")} {CDec(r("IMPORTE")):0.##}"))
        ' 001: closing the reader gives its connection back.
        If p = 1 Then Assert.Equal(0, Fugas(Sub() Leer(c.DsRecorrerFormasCobroCierre(caja, 101, "10/12/2025"))))
    End Sub

    <Theory, InlineData(1), InlineData(2)>
    Public Sub Cotizaciones(p As Integer)
        ' Only the latest rate of each currency appears: USD 7400/7450 of 5/12, not 7300/7350 of
        ' 1/12.
        Assert.Equal({"Dólares 7400 7450 05/12/2025", "Guaraníes 1 1 05/12/2025"}, Filas(Parte(p).RecorrerCotizacion(100 + p),
                     Function(r) $"{r("DESMONEDA")} {CDec(r("FACTORCOBRO")):0.##} {CDec(r("FACTORVENTA")):0.##} {r("FECHA")}"))
        If p = 1 Then Assert.Equal(0, Fugas(Sub() Leer(Parte(p).RecorrerCotizacion(101))))
    End Sub

    <Theory, InlineData(1), InlineData(2)>
    Public Sub EliminarCierre(p As Integer)
        Dim c = Parte(p), caja = 106 + 10 * p
        Assert.True(c.RealizarCierre(caja, 100 + p, 1, 100 + p, "12/12/2025", Saldos(p), 101))
        Dim n = Cierre(caja, p).Rows(0)("NUMCIERRE")
        ' Deleting takes the register, the closing date, the branch, the user and the company.
        Assert.True(c.EliminarCierre(caja, "12/12/2025", 101, 1, 100 + p))
        ' The closing and its CAJASALDO rows are both gone, the latter looked up by the saved
        ' NUMCIERRE.
        Assert.Equal({0, 0}, {Cierre(caja, p).Rows.Count, CajaSaldo(n).Length})
        Dim au = Table("SELECT SUCURSAL, FECHADESDE, BAJA FROM AUDITORIA WHERE DESCRIPCION = 'Eliminacion de cierre de Caja' AND CODEMPRESA = @p0", 100 + p)
        ' The deletion is audited with BAJA 1 and the closing date, as text, in FECHADESDE.
        Assert.Equal({"Casa Central", "12/12/2025", "1"}, {au.Rows(0)(0), au.Rows(0)(1), CStr(au.Rows(0)(2))})
        If p = 1 Then Assert.Equal(0, Fugas(Sub() c.EliminarCierre(caja, "12/12/2025", 101, 1, 101)))
    End Sub

    <Fact>
    Public Sub CierreAutomatico()
        ' Register 126: two sales (cash with 20.000 change, cash and cheque in USD), other income,
        ' an expense; register 127 has a sale that the conditions leave out.
        Exec("INSERT INTO CAJA VALUES (126, '6', 102, 102), (127, '7', 102, 102)")
        ' Sale 1261 has 20.000 of change, and income 1263 is 30.000 of type 102 in cash.
        Exec("INSERT INTO CAJAINGRESOS (CODINGRESO, TIPOINGRESO, CODEMPRESA, NUMCAJA, CODMONEDA, COTIZACION1, VUELTO, IMPORTE, CODTIPOEGRESO, CODFORCOBRO, FECINGRESO) VALUES " &
             "(1261, 0, 102, 126, 121, 1, 20000, NULL, NULL, NULL, @p0), (1262, 0, 102, 126, 121, 1, NULL, NULL, NULL, NULL, @p0), " &
             "(1263, 1, 102, 126, 121, 1, NULL, 30000, 102, 101, @p0), (1271, 0, 102, 127, 121, 1, NULL, NULL, NULL, NULL, @p0)", #12/10/2025#)
        ' Sale 1261 is paid with 150.000 cash and 100 USD by cheque at 7300, sale 1262 with 50.000
        ' cash. Sale 1271 is on register 127.
        Exec("INSERT INTO CAJAFORMACOBRO (CODFORMACOBRO, CODINGRESO, CODFORCOBRO, CODMONEDA, COTIZACION1, IMPORTE) VALUES " &
             "(1, 1261, 101, 121, 1, 150000), (2, 1261, 102, 122, 7300, 100), (1, 1262, 101, 121, 1, 50000), (1, 1271, 101, 121, 1, 999)")
        Exec("INSERT INTO CAJAEGRESOS (CODEMPRESA, NUMCAJA, CODTIPOEGRESO, CODFORCOBRO, CODMONEDA, COTIZACION1, IMPORTE, FECHAMOVIMIENTO) VALUES (102, 126, 102, 101, 121, 1, 40000, @p0)", #12/10/2025#)
        ' The condition strings restrict incomes (CI) and expenses (CE) to register 126, which
        ' leaves out the 999 of register 127.
        Dim t = New SentCierreCajaAutomatico.CierreCajaAutomatico().CierreAutomatico("126", "10/12/2025", " AND CI.NUMCAJA = 126", " AND CE.NUMCAJA = 126", "", 102)
        ' Cash: 150000 − 20000 change + 50000 + 30000 income − 40000 expense = 170000. Cheque: 100
        ' USD × 7300 = 730000 in ImporteInforme.
        Assert.Equal({"CHE CHEQUE 122 Dólares 100 730000", "EFE EFECTIVO 121 Guaraníes 170000 170000"},
                     t.Rows.Cast(Of DataRow).Select(Function(r) $"{r("CodForCobro")} {r("ForCobro")} {r("CodMoneda")} {r("Moneda")} {CDec(r("Importe")):0.##} {CDec(r("ImporteInforme")):0.##}").ToArray())
    End Sub
End Class
