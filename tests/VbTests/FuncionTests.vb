' Jobs 23 to 31 of Funcion (Funcion.Funcion) against the SQL Server stand-in, on company 790's rows.
Imports System.Data.SqlClient
Imports System.Windows.Forms
Imports Funcion

''' <summary>
''' Checks the shared `Funcion.Funcion` helpers (lookups, search lists, company data, currency
''' rates, dates, login, systems and form validation) against the rows `Datos` writes for company
''' 790. xUnit builds `Datos` once, before the first test of the class, and all tests then read the
''' same rows. Some tests also write to them: company 798, a company-799 rate, a cleared currency
''' priority, a system and a module. Each test asserts on what `f` returns, often through `Col`.
''' `Fugas` checks that readers and grid loads hand their connections back, which only holds because
''' `Db` turns off parallel test runs.
''' </summary>
Public Class FuncionTests
    Implements IClassFixture(Of FuncionTests.Datos)

    ''' <summary>
    ''' Its rows are never reset between tests, so anything a test adds must stay outside the
    ''' filters other tests use, such as company 790 or the 2024 period.
    ''' </summary>
    Public Class Datos
        ''' <summary>
        ''' `Ins` groups each call's values by the column count, one row after another, so each
        ''' call's value count must be a multiple of its column count.
        ''' </summary>
        Public Sub New()
            Ins("EMPRESA", "CODEMPRESA, NOMFANTASIA", 790, "FUNCION 790")
            Ins("SUCURSAL", "CODSUCURSAL, CODEMPRESA, NUMSUCURSAL, DESSUCURSAL", 791, 790, "001", "MATRIZ 790", 792, 790, "002", "CAACUPE 790")
            ' Guaranies (791) has PRIORIDAD 1 and dollars (792) 0, which is why `Predeterminado`
            ' and `Moneda_Predeterminada` give only the guarani row.
            Ins("MONEDA", "CODMONEDA, CODUSUARIO, CODEMPRESA, NUMMONEDA, DESMONEDA, SIMBOLO, PRIORIDAD",
                791, 1, 790, "GS", "GUARANIES", "Gs", 1, 792, 1, 790, "US", "DOLARES", "US$", 0)
            Ins("CONFIGURACION", "CODEMPRESA, MONEDA1, MONEDA2", 790, 791, 792)
            ' Dollar rates: 7000 buy / 7100 sell from 1/1, then 7300 / 7400 from 1/2; on 15/01 the
            ' 1/1 pair applies, and the latest sell rate is 7400.
            Ins("COTIZACION", "CODMONEDA, CODEMPRESA, FECHAMOVIMIENTO, FACTORCOBRO, FACTORVENTA", 791, 790, #1/1/2024#, 1, 1,
                792, 790, #1/1/2024#, 7000, 7100, 792, 790, #2/1/2024#, 7300, 7400)
            ' The 2024 period bounds what `FechaEnPeriodo` and `BuscarMovimientoCompra` accept.
            Ins("CONPARAMETRO", "CODEMPRESA, INICIO, FIN", 790, #1/1/2024#, #12/31/2024#)
            Ins("PROVEEDOR", "CODPROVEEDOR, CODEMPRESA, APELLIDO, NOMBRE", 791, 790, "GOMEZ", "ANA", 792, 790, "BENITEZ", "LUIS", 793, 790, "ZARZA", "PEDRO")
            Ins("CLIENTES", "CODCLIENTE, CODEMPRESA, APELLIDO, NOMBRE", 791, 790, "ROJAS", "EVA", 792, 790, "AQUINO", "JUAN")
            ' 792's purchase is outside the period 2024
            Ins("CONCOMPRAS", "CODCONCOMPRA, CODEMPRESA, CODASIENTO, CODPROVEEDOR, FECCOMPROBANTE", 791, 790, 7901, 791, #3/10/2024#, 792, 790, 7903, 792, #12/20/2023#)
            ' Entries 7901 (purchase) and 7902 (sale) are what `AsientoDeDonde` tells apart.
            Ins("CONVENTAS", "CODCONVENTA, CODEMPRESA, CODASIENTO, CODCLIENTE, FECCOMPROBANTE", 791, 790, 7902, 791, #3/15/2024#, 792, 790, 7904, 792, #4/1/2024#)
            ' The only purchase is from supplier 792, so `BuscarComprobanteCompra` lists just
            ' BENITEZ.
            Ins("COMPRAS", "CODCOMPRA, CODPROVEEDOR, CODEMPRESA, FECHACOMPRA", 791, 792, 790, #5/2/2024#)
            Ins("VENTAS", "CODVENTA, CODEMPRESA, CODCLIENTE, FECHAVENTA", 791, 790, 792, #5/3/2024#, 792, 790, 791, #5/3/2024#)
            Ins("PLANCUENTAS", "CODPLANCUENTA, CODEMPRESA, NUMPLANCUENTA, DESPLANCUENTA, SUBCUENTA", 791, 790, "1", "TOTAL ACTIVO", 0, 792, 790, "1.1", "CAJA", 1)
            ' Login data for `LogIn`: password clave790, level 3.
            Ins("USUARIO", "CODUSUARIO, CODEMPRESA, DESUSUARIO, PASSUSUARIO, NIVELCUENTA", 791, 790, "ANA", "clave790", 3)
            Ins("SUELDOCONFIG", "CODEMPRESA, DIASLABORALES, MOVI7", 790, 26, 1)
            ' These three lookup tables carry no company, so tests find their rows by code 791 and
            ' the " 790" suffix.
            Ins("TIPOTARJETADE", "CODTIPOTARJETADE, DESTIPOTARJETADE", 791, "DEBITO 790")
            Ins("TIPOPAGODE", "CODTIPOPAGODE, DESTIPOPAGODE", 791, "CONTADO 790")
            Ins("PROCESADORATARJETA", "CODPROCESADORATARJETA, DESPROCESADORATARJETA", 791, "BANCARD 790")
        End Sub
    End Class

    ''' <summary>
    ''' xUnit makes a new instance of the class for each test, so each test gets its own `f`.
    ''' </summary>
    Dim f As New Funcion.Funcion

    ''' <summary>
    ''' Taking the fixture makes xUnit build `Datos` before any test; nothing else is needed from
    ''' it.
    ''' </summary>
    Public Sub New(d As Datos)
    End Sub

    ''' <summary>The values of column c, trimmed, in the order they came.</summary>
    Private Shared Function Col(r As SqlDataReader, c As String) As String()
        ' `Leer` loads every row and disposes the reader, so the reader can't be read again
        ' afterwards.
        Return Col(Leer(r), c)
    End Function

    Private Shared Function Col(t As DataTable, c As String) As String()
        ' Trim lets padded column values compare equal to plain strings.
        Return t.Rows.Cast(Of DataRow).Select(Function(r) CStr(r(c)).Trim).ToArray
    End Function

    <Fact>
    Public Sub GenericLookUps()
        Assert.Equal("2", f.ExecuteScalar("SELECT COUNT(*) FROM SUCURSAL WHERE CODEMPRESA = 790"))
        Assert.Equal("CAACUPE 790", Funcion.Funcion.ExecuteScalar2("SELECT RTRIM(DESSUCURSAL) FROM SUCURSAL WHERE CODSUCURSAL = 792"))
        ' An invalid column gives "" instead of throwing.
        Assert.Equal("", f.ExecuteScalar("SELECT NOEXISTE FROM SUCURSAL"))
        Assert.Equal(792L, f.Maximo("CODSUCURSAL", "SUCURSAL WHERE CODEMPRESA = 790"))
        Using cnn = New BD.ABD().Abrir()
            ' `MaximoMas1` works on a connection the caller owns, here closed by Using; 792 + 1 =
            ' 793.
            Assert.Equal(793L, f.MaximoMas1("CODSUCURSAL", "SUCURSAL WHERE CODEMPRESA = 790", cnn))
        End Using
        Assert.Equal("792", f.UltimoAsiento("CODSUCURSAL", "SUCURSAL", "790"))
        Assert.Equal(792L, f.Validar_Tabla("CODSUCURSAL", "SUCURSAL", "NUMSUCURSAL", "002", "790"))
        ' A code that doesn't exist gives 0, not an error.
        Assert.Equal(0L, f.Validar_Tabla("CODSUCURSAL", "SUCURSAL", "NUMSUCURSAL", "009", "790"))
        Assert.Equal(792L, f.Validar_Tabla_Sin_Empresa("CODSUCURSAL", "SUCURSAL", "DESSUCURSAL", "CAACUPE 790"))
        Assert.True(f.Validar_Tabla_cod_string("CODSUCURSAL", "SUCURSAL", "NUMSUCURSAL", "001", "790"))
        Assert.False(f.Validar_Tabla_cod_string("CODSUCURSAL", "SUCURSAL", "NUMSUCURSAL", "009", "790"))
        Assert.True(f.Validar_NumCodigo("CODSUCURSAL", "SUCURSAL", "NUMSUCURSAL = '002' AND CODEMPRESA =", 790))
        Assert.False(f.Validar_NumCodigo("CODSUCURSAL", "SUCURSAL", "NUMSUCURSAL = '009' AND CODEMPRESA =", 790))
        Assert.Equal("CAACUPE 790", f.Descripcion_Tabla("DESSUCURSAL", "SUCURSAL", "NUMSUCURSAL", "002", 790))
        ' A missing row gives the string "0".
        Assert.Equal("0", f.Descripcion_Tabla("DESSUCURSAL", "SUCURSAL", "NUMSUCURSAL", "009", 790))
        Assert.Equal("MATRIZ 790", f.Descripcion_TablaOtro("DESSUCURSAL", "SUCURSAL", "CODSUCURSAL", "791", 0))
        ' The descriptions come back in a column named NUMCODIGO; their order isn't fixed, so they
        ' are sorted before comparing.
        Assert.Equal({"CAACUPE 790", "MATRIZ 790"}, Col(f.DsRecorrerTabla("DESSUCURSAL", "SUCURSAL", "CODEMPRESA", "790", 790).Tables(0), "NUMCODIGO").OrderBy(Function(s) s))
        Assert.True(f.ExisteResgistroParaMiEmpresa("SUCURSAL", 790))
        Assert.False(f.ExisteResgistroParaMiEmpresa("SUCURSAL", 799))
        ' Looking up 01/02/2024 finds the 1/2 sell rate, 7400.
        Assert.Equal(7400D, f.TraeImporte("FACTORVENTA", "COTIZACION", "FECHAMOVIMIENTO", "01/02/2024", "790"))
        f.Conectar()
    End Sub

    <Fact>
    Public Sub SearchLists()
        ' With order 1 the rows follow the description: CAACUPE 790 (792) before MATRIZ 790 (791).
        Assert.Equal({"792", "791"}, Col(f.Buscar("CODSUCURSAL", "NUMSUCURSAL", "DESSUCURSAL", "SUCURSAL", "790", 1), "Codigo"))
        Assert.Equal({"BENITEZ", "GOMEZ", "ZARZA"}, Col(f.ConBuscar("CODPROVEEDOR", "APELLIDO", "PROVEEDOR WHERE CODEMPRESA = 790", 1), "Descripcion"))
        Assert.Equal({"CAJA", "TOTAL ACTIVO"}, Col(f.BuscarCuenta("790", 1), "DesCuenta"))
        ' Suppliers with any accounting purchase, whatever its date: GOMEZ (2024) and BENITEZ
        ' (2023); ZARZA has none.
        Assert.Equal({"BENITEZ, LUIS", "GOMEZ, ANA"}, Col(f.BuscarMovimiento(790, 1), "Descripcion"))
        Assert.Equal({"001", "002"}, Col(f.Buscar_Tabla("CODSUCURSAL", "NUMSUCURSAL", "DESSUCURSAL", "SUCURSAL", "CODEMPRESA =", 790, 0), "NumCodigo"))
        Dim grilla = f.CargarBuscadorGrilla("SUCURSAL", "CODSUCURSAL", "NUMSUCURSAL", "DESSUCURSAL", "790", 1, Campo1:="CODEMPRESA")
        Assert.Equal({"CAACUPE 790", "MATRIZ 790"}, Col(grilla, "DESCRIPCION"))
        Assert.Equal({"790", "790"}, Col(grilla, "CAMPO1"))
        ' within the period 2024 only
        Assert.Equal({"GOMEZ, ANA"}, Col(f.BuscarMovimientoCompra(790, 1), "Descripcion"))
        ' Both sales entries fall in 2024, so both clients appear.
        Assert.Equal({"AQUINO, JUAN", "ROJAS, EVA"}, Col(f.BuscarMovimientoVenta(790, 1), "Descripcion"))
        Assert.Equal({"BENITEZ, LUIS"}, Col(f.BuscarComprobanteCompra(790, 1), "Descripcion"))
        Assert.Equal({"AQUINO, JUAN", "ROJAS, EVA"}, Col(f.BuscarComprobanteVenta(790, 1), "Descripcion"))
        ' closing each reader, and each grid load, gives the connection back
        Assert.Equal(0, Fugas(Sub() Array.ForEach({f.BuscarMovimientoCompra(790, 1), f.BuscarMovimientoVenta(790, 1), f.BuscarComprobanteCompra(790, 1), f.BuscarComprobanteVenta(790, 1),
                                                 f.Buscar("CODSUCURSAL", "NUMSUCURSAL", "DESSUCURSAL", "SUCURSAL", "790"), f.ConBuscar("CODPROVEEDOR", "APELLIDO", "PROVEEDOR"), f.BuscarCuenta("790", 1),
                                                 f.BuscarMovimiento(790, 1), f.Buscar_Tabla("CODSUCURSAL", "NUMSUCURSAL", "DESSUCURSAL", "SUCURSAL", "CODEMPRESA =", 790)}, Sub(r) Leer(r))))
        Assert.Equal(0, Fugas(Sub() f.CargarBuscadorGrilla("SUCURSAL", "CODSUCURSAL", "NUMSUCURSAL", "DESSUCURSAL", "790", 1)))
    End Sub

    <Fact>
    Public Sub InsertarAndEjecutarScript()
        ' Company 798 doesn't disturb `CompanyData`, which selects code 790 alone.
        Assert.True(f.Insertar("INSERT INTO EMPRESA (CODEMPRESA, NOMFANTASIA) VALUES (798, 'INSERTADA')"))
        Assert.Equal("INSERTADA", CStr(Scalar("SELECT NOMFANTASIA FROM EMPRESA WHERE CODEMPRESA = 798")).Trim)
        ' also where the machine writes dates another way
        EnCultura("ko-KR", Sub() Assert.True(f.Insertar("UPDATE EMPRESA SET NOMFANTASIA = 'INSERTADA' WHERE CODEMPRESA = 798")))
        Dim archivo = IO.Path.Combine(IO.Path.GetDirectoryName(GetType(Funcion.Funcion).Assembly.Location), "SCRIPT.SQL")
        ' `File.Delete` throws nothing when the file is absent.
        IO.File.Delete(archivo) ' one left by a broken run
        ' With no script file there is nothing to run, so the result is False.
        Assert.False(f.EjecutarScript())
        IO.File.WriteAllText(archivo, "UPDATE EMPRESA SET NOMFANTASIA = 'POR SCRIPT' WHERE CODEMPRESA = 798")
        ' answers Yes to its question
        Dim t As New Threading.Thread(
            Sub()
                ' The loop polls every 100 ms for up to 30 seconds; as a background thread it
                ' can't keep the process alive.
                For i = 1 To 300
                    Threading.Thread.Sleep(100)
                    Try
                        Dim dialogo = Application.OpenForms.Cast(Of Form).FirstOrDefault(Function(x) x.Visible)
                        ' The answer is set through Invoke on the dialog's own thread, which
                        ' closes the modal question and lets `EjecutarScript` go on.
                        If dialogo IsNot Nothing Then dialogo.Invoke(Sub() dialogo.DialogResult = DialogResult.Yes) : Return
                    Catch ' not shown yet
                    End Try
                Next
            End Sub) With {.IsBackground = True}
        t.Start()
        ' Once answered, the script runs: the file is gone and the update is applied.
        Assert.True(f.EjecutarScript())
        Assert.False(IO.File.Exists(archivo))
        Assert.Equal("POR SCRIPT", CStr(Scalar("SELECT NOMFANTASIA FROM EMPRESA WHERE CODEMPRESA = 798")).Trim)
    End Sub

    <Fact>
    Public Sub CompanyData()
        Assert.Equal("FUNCION 790", f.Empresa().Tables(0).Select("CODIGO = 790")(0)("NOMBRE"))
        ' Nombre is NUMSUCURSAL, a space, then DESSUCURSAL.
        Assert.Equal({"001 MATRIZ 790", "002 CAACUPE 790"}, Col(f.Sucursal(790).Tables(0), "Nombre"))
        Dim pred = f.Predeterminado("CODMONEDA", "NUMMONEDA", "DESMONEDA", "MONEDA", 790).Tables(0)
        Assert.Equal({"GUARANIES"}, Col(pred, "DESMONEDA"))
        Assert.Equal({"Gs"}, Col(f.Moneda_Predeterminada(790).Tables(0), "SIMBOLO"))
        ' Both currency columns come from CONFIGURACION's MONEDA1 and MONEDA2; on 15/01 the dollar
        ' rates are 7100 sell and 7000 buy.
        Dim cot = f.Moneda_Cotizacion(790, 791, "15/01/2024").Tables(0).Rows(0)
        Assert.Equal({"GUARANIES", "DOLARES"}, {CStr(cot("DesMoneda1")), CStr(cot("Desmoneda2"))})
        Assert.Equal({1D, 7100D, 7000D}, {cot("Cotizacion1Venta"), cot("Cotizacion2Venta"), cot("Cotizacion2Compra")}.Select(Function(o) CDec(o)))
        ' With no date the latest rate applies: 7400.
        Assert.Equal(7400D, CDec(f.Moneda_Cotizacion(790, 791).Tables(0).Rows(0)("Cotizacion2Venta")))
        Assert.True(f.ExistePrioridad("MONEDA", "CODMONEDA", 790))
        ' After this call, no currency of company 790 reports a priority any more, a change that
        ' stays for the rest of the class's tests.
        Assert.True(f.EstablerPrioridad("MONEDA", 1, "790"))
        Assert.False(f.ExistePrioridad("MONEDA", "CODMONEDA", 790))
        Dim sueldo = f.Sueldo(790).Rows(0)
        ' DIASLABORALES 26 comes straight from `Datos`.
        Assert.Equal({8D, 26D, 1D, 0D}, {sueldo("HORASLABORALES"), sueldo("DIASLABORALES"), sueldo("SUELDO"), sueldo("IPS")}.Select(Function(o) CDec(o)))
        Assert.Equal(0, Fugas(Sub() f.Sueldo(790)))
        ' Each list starts with a "NO ASIGNADO" row ahead of the table's rows.
        For Each ds In {f.TarjetaDE(), f.TipoPagoDE(), f.Procesadora()}
            Dim t = ds.Tables(0)
            Assert.Equal("NO ASIGNADO", t.Rows(0)("Nombre"))
            Assert.EndsWith(" 790", CStr(t.Select("Codigo = 791")(0)("Nombre")))
        Next
    End Sub

    <Fact>
    Public Sub PricesInAnotherCurrency()
        ' 1 US$ = 7400 Gs (the latest sale rate)
        Assert.Equal(77700D, f.calcular_precio("10.5", 792, 791, "790"))
        Assert.Equal(10.5D, f.calcular_precio("77700", 791, 792, "790"))
        ' another company's later rate of the same currency is not 790's
        Ins("COTIZACION", "CODMONEDA, CODEMPRESA, FECHAMOVIMIENTO, FACTORCOBRO, FACTORVENTA", 792, 799, #1/1/2030#, 9000, 9000)
        ' If the 799 rate were taken, the result would be 10.5 × 9000 = 94500.
        Assert.Equal(77700D, f.calcular_precio_moneda_principal("10.5", 792, "790"))
    End Sub

    <Fact>
    Public Sub PeriodsAndDates()
        Assert.Equal(#1/1/2024#, CDate(f.Periodo_Fecha_Inicio(790)))
        Assert.Equal(#12/31/2024#, CDate(f.Periodo_Fecha_Fin(790)))
        Assert.True(f.FechaEnPeriodo("15/06/2024", 790))
        Assert.False(f.FechaEnPeriodo("15/06/2025", 790))
        ' This assumes the server and the test machine are on the same calendar day.
        Assert.Equal(Date.Today.ToString("dd/MM/yyyy"), f.FunFechaServidor())
        Assert.Equal("12/31/2024", f.MMddyyyy("31/12/2024"))
        Assert.Equal("05/03/2024", f.ddMMyyyy("5/3/2024"))
        ' `fechahora` writes day, month and year without zero padding, then a space and the time.
        Assert.StartsWith(Now.Day & "/" & Now.Month & "/" & Now.Year & " ", f.fechahora())
        Assert.Equal("Setiembre", f.textomes(9))
        ' Each result starts with a space.
        Assert.Equal(" Compras", f.AsientoDeDonde(790, 7901))
        Assert.Equal(" Ventas", f.AsientoDeDonde(790, 7902))
    End Sub

    <Fact>
    Public Sub LogIn()
        Using r = f.usuario("ANA", "clave790", 790)
            Assert.True(r.Read())
            Assert.Equal({"791", "ANA", "3"}, {r("codigo"), r("usuario"), r("nivel")}.Select(Function(o) CStr(o)))
            Assert.False(r.Read())
        End Using
        ' A wrong password, or the right one under another company, gives no rows.
        Assert.Empty(Col(f.usuario("ANA", "otra", 790), "codigo"))
        Assert.Empty(Col(f.usuario("ANA", "clave790", 791), "codigo"))
        Assert.Equal(0, Fugas(Sub() Leer(f.usuario("ANA", "clave790", 790))))
    End Sub

    <Fact>
    Public Sub SystemsAndModules()
        ' SISTEMAS is counted across all companies, so the test checks for one more row rather
        ' than an absolute number.
        Dim n = CLng(f.Cantidad_De_Registros_Sin_Empresa("CODSISTEMAS"))
        Assert.False(f.SistemasExiste("CONTABILIDAD 790", 790))
        Assert.True(f.InsertarSistemas(1, 790, "07", "CONTABILIDAD 790"))
        Assert.Equal(n + 1, CLng(f.Cantidad_De_Registros_Sin_Empresa("CODSISTEMAS")))
        Assert.True(f.SistemasExiste("CONTABILIDAD 790", 790))
        ' `Scalar` takes the first row; company 790 has only the system inserted just above.
        Dim sis = CLng(Scalar("SELECT CODSISTEMAS FROM SISTEMAS WHERE CODEMPRESA = 790"))
        Assert.False(f.ModulosExiste(791, sis, 790))
        Assert.True(f.InsertarModulo(791, sis, "ASIENTOS", 1, 790))
        Assert.True(f.ModulosExiste(791, sis, 790))
        Assert.True(f.ModificarModulos(791, sis, 1, 1, 1, 1, 0, 1, 0, 0, 0, 1, 790))
        ' SELECT and DELETE are reserved words, hence the brackets.
        Dim m = Table("SELECT [SELECT], [DELETE], ANULAR, DESMODULO FROM MODULOS WHERE CODMODULO = 791 AND CODSISTEMAS = @p0", sis).Rows(0)
        Assert.Equal({"1", "0", "1", "ASIENTOS"}, m.ItemArray.Select(Function(o) CStr(o)))
        Using r = f.FechaSistema(sis, 790)
            Assert.True(r.Read())
            Assert.Equal({"07", "CONTABILIDAD 790"}, {r("NUMSISTEMAS"), r("DESSISTEMAS")}.Select(Function(o) CStr(o)))
        End Using
        Assert.Equal(0, Fugas(Sub() Leer(f.FechaSistema(sis, 790))))
    End Sub

    <Fact>
    Public Sub FormHelpers()
        Dim grabar As New Button With {.Text = "&Grabar"}, cod As New TextBox With {.Text = "002"}, sig As New TextBox, lbl As New Label
        ' An existing code gives this message and empties the code box.
        Assert.Equal("Código Existe..!!!", f.crear_validated_codigo(grabar, cod, sig, "CODSUCURSAL", "SUCURSAL", "NUMSUCURSAL", "790"))
        Assert.Equal("", cod.Text)
        cod.Text = "009"
        Assert.Equal("Código Nuevo!!!", f.crear_validated_codigo(grabar, cod, sig, "CODSUCURSAL", "SUCURSAL", "NUMSUCURSAL", "790"))
        cod.Text = "002"
        ' "0" means found; the description goes into the label.
        Assert.Equal("0", f.validacion_codigo_tabla_dependiente(grabar, cod, lbl, "CODSUCURSAL", "SUCURSAL", "DESSUCURSAL", "NUMSUCURSAL", "790"))
        Assert.Equal("CAACUPE 790", lbl.Text)
        cod.Text = "009"
        Assert.Equal("Codigo No Existe!!!", f.validacion_codigo_tabla_dependiente(grabar, cod, lbl, "CODSUCURSAL", "SUCURSAL", "DESSUCURSAL", "NUMSUCURSAL", "790"))
        Assert.Equal("", lbl.Text)
        cod.Text = "001"
        Assert.Equal("0", f.descripcion_rango(cod, lbl, "NUMSUCURSAL", "SUCURSAL", "DESSUCURSAL", "790"))
        Assert.Equal("MATRIZ 790", lbl.Text)
        Dim desc As New TextBox
        Assert.Equal("0", f.validacion_codigo_dgtabla_dependiente(grabar, cod, desc, "CODSUCURSAL", "SUCURSAL", "DESSUCURSAL", "NUMSUCURSAL", "790"))
        Assert.Equal("MATRIZ 790", desc.Text)
        cod.Text = ""
        Assert.Equal("Debe cargar un codigo", f.validacion_codigo_dgtabla_dependiente(grabar, cod, desc, "CODSUCURSAL", "SUCURSAL", "DESSUCURSAL", "NUMSUCURSAL", "790"))

        ' ranges: "Hasta" lower than "Desde"
        Const menor = "El Hasta no puede ser menor al desde. Favor Verifique...."
        Dim desde As New TextBox With {.Text = "5"}, hasta As New TextBox With {.Text = "3"}
        ' 3 is below 5, so the message comes back and "Hasta" is emptied.
        Assert.Equal(menor, f.validacion_rango_informe(desde, hasta))
        Assert.Equal("", hasta.Text)
        ' Declared as `Control`, so "B" against "A" is compared as text.
        Dim d As Control = New TextBox With {.Text = "B"}, h As Control = New TextBox With {.Text = "A"}
        Assert.Equal(menor, f.validacion_rango_informe(d, h))
        desde.Text = "002" : hasta.Text = "001"
        f.codigo_rango(desde, "CODSUCURSAL", "SUCURSAL", "NUMSUCURSAL", "790")
        f.codigo_rango(hasta, "CODSUCURSAL", "SUCURSAL", "NUMSUCURSAL", "790")
        ' `codigo_rango` puts each number's code in Tag: 002 becomes 792 and 001 becomes 791,
        ' which the next check compares.
        Assert.Equal({"792", "791"}, {CStr(desde.Tag), CStr(hasta.Tag)})
        Assert.Equal(menor, f.validacion_rango_informe_por_COD(desde, hasta))

        ' report conditions: codes zero-padded to 3 (control 0), plain text (control 1)
        d.Text = "2" : h.Text = "2"
        ' Control 0 pads "2" to "002" with width 3, so only branch 002 falls in the range: count
        ' 1.
        Dim cond = f.armar_condiciones_informe(" WHERE CODEMPRESA = 790", "NUMSUCURSAL", d, h, 3)
        Assert.Equal("1", CStr(Scalar("SELECT COUNT(*) FROM SUCURSAL" & cond)))
        d.Text = "001" : h.Text = ""
        ' As plain text with an empty "Hasta" only the lower bound is added, and both 001 and 002
        ' satisfy it.
        cond = f.armar_condiciones_informe(" WHERE CODEMPRESA = 790", "NUMSUCURSAL", d, h, control:=1)
        Assert.Equal(" WHERE CODEMPRESA = 790 AND NUMSUCURSAL >= '001'", cond)
        Assert.Equal("2", CStr(Scalar("SELECT COUNT(*) FROM SUCURSAL" & cond)))
    End Sub
End Class
