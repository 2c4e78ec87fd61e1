' Jobs 19-22 (SentCobroFacturas) against the SQL Server stand-in, company 601; amounts typed as in es-PY.
Imports SentCobroFacturas

' Run alone, after the parallel classes: a failing payment shows a dialog, other classes answer theirs, and Insertar
' numbers payments MAX + 1 over the fixed codes other classes insert.
<CollectionDefinition("CobroFacturas", DisableParallelization:=True)>
Public Class CobroFacturasColeccion
End Class

<Collection("CobroFacturas")>
Public Class CobroFacturasTests
    ''' <summary>
    ''' Company 601 keeps these rows apart from the other test classes' data.
    ''' </summary>
    Const Emp = 601L
    ''' <summary>
    ''' xUnit builds a new instance for each test, so each test gets its own CobroFacturas.
    ''' </summary>
    ReadOnly cf As New CobroFacturas
    ''' <summary>
    ''' These are the tables EliminarCobro expects to hold no rows for the deleted CODINGRESO.
    ''' </summary>
    Shared ReadOnly Detalle() As String = {"CAJAINGRESOS", "CAJAFACTURASCOBRADAS", "CAJAFORMACOBRO", "CAJACHEQUESRECIBIDOS", "CAJATARJETAS", "CAJANOTACREDITO"}

    ''' <summary>
    ''' The shared constructor runs once, before the first test of the class, so the seed rows are
    ''' inserted only once.
    ''' </summary>
    Shared Sub New()
        For Each s In {"INSERT INTO MONEDA (CODMONEDA, CODEMPRESA, NUMMONEDA, DESMONEDA, PRIORIDAD) VALUES (601, 601, 'GS', 'Guaraníes', 1), (602, 601, 'USD', 'Dólares', 0)",
                       "INSERT INTO COTIZACION (CODMONEDA, CODEMPRESA, FECHAMOVIMIENTO, FACTORCOBRO, FACTORVENTA) VALUES (602, 601, '14/03/2025', 7250, 7350), (602, 601, '15/03/2025', 7300, 7400)",
                       "INSERT INTO SUCURSAL (CODSUCURSAL, CODEMPRESA, NUMSUCURSAL, DESSUCURSAL) VALUES (601, 601, '1', 'Casa central')",
                       "INSERT INTO CAJA (NUMCAJA, NUMEROCAJA, CODEMPRESA) VALUES (601, '1', 601)",
                       "INSERT INTO CLIENTES (CODCLIENTE, CODEMPRESA, APELLIDO, NOMBRE) VALUES (601, 601, 'Benítez', 'Ana')",
                       "INSERT INTO TIPOCOMPROBANTE (CODCOMPROBANTE, NUMTIPOCOMPRO, VENTAS, NCREDITO, ELECTRONICO, CODEMPRESA) VALUES (601, 'FCC', 1, 0, 1, 601), (602, 'NCC', 0, 1, 0, 601)",
                       "INSERT INTO VENTAS (CODVENTA, CODEMPRESA, CODCOMPROBANTE, NUMVENTA, CODCLIENTE, CODMONEDA, COTIZACION1, COTIZACION2, TOTALEXENTA, TOTALGRAVADA, TOTALIVA, TOTALDESCUENTO) " &
                       "VALUES (601, 601, 601, '001-001-0000601', 601, 601, 1, 7300, 0, 100000, 10000, 5000), (602, 601, 601, '001-001-0000602', 601, 601, 1, 7300, 0, 80000, 8000, 0)",
                       "INSERT INTO VENTASDE (CODVENTA, ESTADOSET) VALUES (601, 'Aprobado')",
                       "INSERT INTO TIPOFORMACOBRO (CODFORCOBRO, NUMFORCOBRO) VALUES (601, 'EF'), (602, 'CH'), (603, 'TC'), (604, 'NC')",
                       "INSERT INTO BANCO (CODBANCO, NUMBANCO, DESBANCO) VALUES (601, 'BCO1', 'Banco Uno')",
                       "INSERT INTO TIPOTARJETA (CODTARJETA, DESTARJETA) VALUES (601, 'Visa')",
                       "INSERT INTO COBRADOR (CODCOBRADOR, CODEMPRESA, NUMCOBRADOR, DESCOBRADOR) VALUES (601, 601, 'C1', 'Carlos Ruiz'), (602, 601, 'C2', 'Rosa Gómez')"}
            ' There are two USD rates, for 14/03 and 15/03. RecargarCobro expects only the 15/03
            ' one.
            Db.Exec(s)
        Next
    End Sub

    ''' <summary>
    ''' Each column's type is taken from the first row's value, so filas needs at least one row, and
    ''' later rows must fit those types.
    ''' </summary>
    Shared Function Tabla(columnas As String, ParamArray filas()() As Object) As DataTable
        Dim t As New DataTable
        For Each c In columnas.Split(","c)
            ' Before the Add, Columns.Count is the index of the column being added, which picks
            ' its value from the first row.
            t.Columns.Add(c, filas(0)(t.Columns.Count).GetType)
        Next
        For Each f In filas
            t.Rows.Add(f)
        Next
        Return t
    End Function

    Shared Function Facturas() As DataTable
        Return Tabla("CODVENTA", New Object() {601}, New Object() {602})
    End Function

    ' Payment-method lines 1-4: cash, cheque, card, credit note; keyed on Linea for Rows.Find.
    Shared Function Formas() As DataTable
        Dim t = Tabla("Linea,CodForCobro,CodMoneda,Cotizacion1,Cotizacion2,ImporteFormaCobro,DesDefinido,CodBanco,NumCuenta,FechaDefinido",
                      {1, 601, 601, "1", "7.300", "100.000", "", 0, "", ""}, {2, 602, 601, "1", "7.300", "50.000", "al día", 601, "123-4", "20/03/2025"},
                      {3, 603, 601, "1", "7.300", "30.500,50", "", 0, "", ""}, {4, 604, 601, "1", "7.300", "10.000", "", 0, "", ""})
        t.PrimaryKey = {t.Columns("Linea")}
        Return t
    End Function

    ' Records the payment of invoices 601 and 602; the cheque names payment-method line lineaCheque. Returns its CODINGRESO, or 0.
    Function Cobrar(Optional lineaCheque As Integer = 2) As Long
        Dim ok = cf.Insertar("15/03/2025", 601, "1", "7300", "0", Facturas(), Formas(),
                             Tabla("Linea,CodBanco,CodEstado,Numero,Vencimiento,Librador", {lineaCheque, 601, 1, "778899", "20/03/2025", "Juan Pérez"}),
                             Tabla("Linea,CodTarjeta,Numero", {3, 601, "4111"}), Tabla("Linea,Numero", {4, "001-001-0000099"}), 601, 601, 9, Emp, "3", "45", 601, 0)
        ' A failed payment returns 0 without querying. A successful one is taken to be the highest
        ' CODINGRESO of the company.
        Return If(ok, CLng(Db.Scalar("SELECT MAX(CODINGRESO) FROM CAJAINGRESOS WHERE CODEMPRESA = @p0", Emp)), 0)
    End Function

    Shared Function Fila(t As DataTable, Optional i As Integer = 0) As Object()
        Return t.Rows(i).ItemArray
    End Function

    Shared Function Auditoria(cod As Long) As Object()
        ' Newest first, so after Eliminar the deletion's audit row is the one returned.
        Return Fila(Db.Table("SELECT SUCURSAL, CAJA, MONEDA, DESCRIPCION, IMPORTE, CANTIDAD, ALTA, BAJA FROM AUDITORIA WHERE FORMULARIO = 'Caja - Cobro Factura Contado' AND DOCUMENTO = @p0 AND CODEMPRESA = 601 ORDER BY FECGRA DESC", CStr(cod)))
    End Function

    <Fact>
    Public Sub RegistrarCobro()
        Dim cod = Cobrar()
        ' q adds the CODINGRESO filter, so each query reads only this payment's rows, sorted by
        ' its first column.
        Dim q = Function(sql As String) Db.Table(sql & " WHERE CODINGRESO = @p0 ORDER BY 1", cod)
        ' TIPOINGRESO is 0 for an invoice payment. VUELTO is 0 from the "0" argument, and voucher
        ' type, sheet and collector come from the trailing arguments.
        Assert.Equal({0D, 601D, 7300D, 0D, #3/15/2025#, 3D, 45D, 601D}, Fila(q("SELECT TIPOINGRESO, NUMCAJA, COTIZACION2, VUELTO, FECINGRESO, CODCOMPROBANTEPLA, NUMEROPLANILLA, CODCOBRADOR FROM CAJAINGRESOS")))
        Assert.Equal({601D, 602D}, q("SELECT CODVENTA FROM CAJAFACTURASCOBRADAS").Rows.Cast(Of DataRow).Select(Function(r) CDec(r(0))))
        Dim formas = q("SELECT CODFORMACOBRO, CODFORCOBRO, IMPORTE, COTIZACION2, DESDEFINIDO, CODBANCO, NUMCUENTA, FECHADEFINIDO FROM CAJAFORMACOBRO")
        ' The cash line has empty cheque text and bank 0, and stores NULL in all four cheque
        ' columns.
        Assert.Equal({1D, 601D, 100000D, 7300D, DBNull.Value, DBNull.Value, DBNull.Value, DBNull.Value}, Fila(formas, 0))
        ' The cheque line's text fields come back with one space on each side of the typed text.
        Assert.Equal({2D, 602D, 50000D, 7300D, " al día ", 601D, " 123-4 ", #3/20/2025#}, Fila(formas, 1))
        Assert.Equal(New Object() {3D, 30500.5D, 4D, 10000D}, {formas.Rows(2)(0), formas.Rows(2)(2), formas.Rows(3)(0), formas.Rows(3)(2)})
        Assert.Equal({2D, 601D, "778899", 601D, 1D, #3/20/2025#, 50000D, "Juan Pérez"}, Fila(q("SELECT CODFORMACOBRO, CODBANCO, RTRIM(NUMCHEQUE), CODSUCURSAL, CODESTADO, FECHAVCTO, IMPORTE, RTRIM(LIBRADOR) FROM CAJACHEQUESRECIBIDOS")))
        Assert.Equal({3D, 601D, "4111", 30500.5D, 601D}, Fila(q("SELECT CODFORMACOBRO, CODTARJETA, RTRIM(NUMTARJETA), IMPORTE, CODMONEDA FROM CAJATARJETAS")))
        Assert.Equal({4D, 602D, "001-001-0000099", 10000D}, Fila(q("SELECT CODFORMACOBRO, CODCOMPROBANTE, NUMNOTACREDITO, IMPORTE FROM CAJANOTACREDITO")))
        ' IMPORTE is the sum of the four lines: 100000 + 50000 + 30500.5 + 10000 = 190500.5,
        ' written with a comma. CANTIDAD 2 matches the two invoices, and ALTA is 1.
        Assert.Equal({"Casa central", "Nro. Caja 1", "Guaraníes", " Factura/s Nro. 001-001-0000601 - 001-001-0000602", "190500,50", "2", 1D, 0D}, Auditoria(cod))
    End Sub

    <Fact>
    Public Sub CobroConLineaInexistenteNoDejaFilas()
        ' The rows are counted by invoice and method codes, because a failed payment returns no
        ' CODINGRESO to count by.
        Dim cuenta = Function() Db.Scalar("SELECT (SELECT COUNT(*) FROM CAJAFACTURASCOBRADAS WHERE CODVENTA IN (601, 602)) + (SELECT COUNT(*) FROM CAJAFORMACOBRO WHERE CODFORCOBRO IN (601, 602, 603, 604))")
        Dim antes = cuenta()
        ' The failure shows its message; close it from its own message loop.
        SinDialogos(Sub() Assert.Equal(0L, Cobrar(9)))
        ' The count is unchanged, so none of the rows written before the failure remain.
        Assert.Equal(antes, cuenta())
    End Sub

    <Fact>
    Public Sub RecargarCobro()
        Dim cod = Cobrar()
        ' The new payment's code must be among those listed for register 601 of the company.
        Assert.Contains(CDec(cod), cf.DsRecorrerCodigo(601, Emp).Tables(0).Rows.Cast(Of DataRow).Select(Function(r) CDec(r(0))))
        Assert.Equal({CDec(cod), 601D, "GS", "Guaraníes", 1D, 7300D, "15/03/2025", 601D, "C1", "Carlos Ruiz", 45D, 3D}, Fila(cf.DsRecorrerDescripcion(cod, Emp).Tables(0)))
        Dim fc = Leer(cf.DsRecorrerFacturasCobradas(cod))
        ' Total is gravada + IVA − discount: 100000 + 10000 − 5000 = 105000, and 80000 + 8000 =
        ' 88000. Invoice 602 has no VENTASDE row and shows ESTADO "0".
        Assert.Equal({"001-001-0000601 Benítez, Ana 1 APROBADO 105000", "001-001-0000602 Benítez, Ana 1 0 88000"},
                     fc.Rows.Cast(Of DataRow).OrderBy(Function(r) r("NUMVENTA")).Select(Function(r) $"{r("NUMVENTA")} {r("CLIENTE")} {r("ELECTRONICO")} {r("ESTADO")} {CDec(r("TOTAL")):0}"))
        Dim formas = Leer(cf.DsRecorrerFormasCobro(cod))
        Assert.Equal(4, formas.Rows.Count)
        Assert.Equal({2D, 602D, "CH", 601D, "GS", 50000D, 1D, 7300D, " al día ", 601D, " 123-4 ", "20/03/2025"}, Fila(formas, 1))
        ' The card line shows empty strings and 0 in the cheque columns, not DBNull.
        Assert.Equal({3D, 30500.5D, "", 0D, "", ""}, {formas.Rows(2)(0), formas.Rows(2)(5), formas.Rows(2)(8), formas.Rows(2)(9), formas.Rows(2)(10), formas.Rows(2)(11)})
        Assert.Equal({2D, 601D, "BCO1", "Banco Uno", "778899", 1D, "Juan Pérez", "20/03/2025"}, Fila(Leer(cf.DsRecorrerCheque(cod))))
        Assert.Equal({3D, 601D, "Visa", "4111"}, Fila(Leer(cf.DsRecorrerTarjeta(cod))))
        Assert.Equal({4D, "001-001-0000099"}, Fila(Leer(cf.DsRecorrerNotaCredito(cod))))
        Dim cot = Leer(cf.RecorrerCotizacion(Emp))
        Assert.Equal(1, cot.Rows.Count)
        ' The single row is the USD rate of 15/03, 7300/7400, and the date comes back as
        ' dd/MM/yyyy text.
        Assert.Equal({"Dólares", 7300D, 7400D, "15/03/2025"}, Fila(cot))
        ' Closing each reader gives its connection back.
        Assert.Equal(0, Fugas(Sub() Array.ForEach({cf.DsRecorrerFacturasCobradas(cod), cf.DsRecorrerFormasCobro(cod), cf.DsRecorrerCheque(cod), cf.DsRecorrerTarjeta(cod),
                                                 cf.DsRecorrerNotaCredito(cod), cf.RecorrerCotizacion(Emp)}, Sub(r) Leer(r))))
    End Sub

    <Fact>
    Public Sub EliminarCobro()
        Dim cod = Cobrar()
        ' Eliminar takes the code, the same invoice and method tables, and the register, rates,
        ' currency, date and other codes as text.
        Assert.True(cf.Eliminar(cod, Facturas(), Formas(), "601", "1", "7300", "601", "15/03/2025", "601", "9", "601"))
        Assert.All(Detalle, Sub(t) Assert.Equal(0, CInt(Db.Scalar("SELECT COUNT(*) FROM " & t & " WHERE CODINGRESO = @p0", cod))))
        ' The audit row matches the one written at payment, except that ALTA is 0 and BAJA is 1.
        Assert.Equal({"Casa central", "Nro. Caja 1", "Guaraníes", " Factura/s Nro. 001-001-0000601 - 001-001-0000602", "190500,50", "2", 0D, 1D}, Auditoria(cod))
    End Sub

    <Fact>
    Public Sub CambiarCobrador()
        Dim cod = Cobrar()
        ' Only the collector changes, from 601 to 602.
        Assert.True(cf.ActualizaCobrador(cod, 602))
        ' Columns 7 to 9 of the description are the collector's code, number and name.
        Assert.Equal({602D, "C2", "Rosa Gómez"}, Fila(cf.DsRecorrerDescripcion(cod, Emp).Tables(0)).Skip(7).Take(3))
    End Sub
End Class
