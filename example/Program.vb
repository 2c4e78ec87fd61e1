' Example of a calling program: opens cash register 1, records an invoice payment for that
' opening, closes the opening with its balance rows and prints what the closing holds.
Module Program
    Sub Main()
        ' The amounts below are typed for es-PY, where the dot groups thousands, so "150.000" is
        ' one hundred fifty thousand.
        Threading.Thread.CurrentThread.CurrentCulture = New Globalization.CultureInfo("es-PY")
        Const empresa = 1, caja = 1, usuario = 1, sucursal = 1, cobrador = 1, guaranies = 1
        Dim hoy = Date.Today.ToString("dd/MM/yyyy")
        Dim cierre As New SentCierreCaja.CierreCaja
        Dim cobro As New SentCobroFacturas.CobroFacturas

        ' The opening number returned here is passed to the payment and to the closing, so all
        ' three refer to the same opening of register 1.
        Dim apertura = cierre.AbrirCaja(caja, Date.Today, "Casa Central", usuario, empresa)
        Console.WriteLine("Apertura " & apertura & " de la caja " & caja)

        Dim facturas As New DataTable
        facturas.Columns.Add("CodVenta")
        facturas.Rows.Add(1)
        Dim formas As New DataTable
        For Each c In {"Linea", "CodForCobro", "CodMoneda", "Cotizacion1", "Cotizacion2", "ImporteFormaCobro", "DesDefinido", "CodBanco", "NumCuenta", "FechaDefinido"}
            formas.Columns.Add(c)
        Next
        ' The payment-method rows are keyed on Linea, the line number that other detail rows refer
        ' to.
        formas.PrimaryKey = {formas.Columns("Linea")}
        formas.Rows.Add(1, 1, guaranies, "1", "1", "150.000", "", 0, "", "")
        ' The same empty table is passed for the three detail tables after formas, so this payment
        ' has no rows in any of them.
        Dim vacia = New DataTable
        Console.WriteLine("Cobro registrado: " & cobro.Insertar(hoy, guaranies, "1", "1", "0", facturas, formas, vacia, vacia, vacia,
                                                             caja, sucursal, usuario, empresa, "", "0", cobrador, apertura))

        Dim saldos As New DataTable
        For Each c In {"CodForCobro", "CodMoneda", "Forcobro", "Cotizacion1", "Cotizacion2", "Importe"}
            saldos.Columns.Add(c)
        Next
        ' The balance row mirrors the payment, cash in guaraníes for 150.000, with every column as
        ' text.
        saldos.Rows.Add(1, guaranies, "EFECTIVO", "1", "1", "150.000")
        Console.WriteLine("Cierre realizado: " & cierre.RealizarCierreAPERTURA(caja, cobrador, usuario, empresa, hoy, saldos, sucursal, apertura))

        Dim dr = cierre.DsRecorrerFormasCobroCierre(caja, empresa, hoy)
        While dr.Read
            Console.WriteLine("Cierre " & dr("NUMCIERRE") & ": " & dr("FORCOBRO") & " " & dr("MONEDA") & " " & CDec(dr("IMPORTE")).ToString("N0"))
        End While
        ' The reader must be read through and closed before the next call that uses the class.
        dr.Close()
        Console.WriteLine("Apertura cerrada: " & cierre.AperturaCerrada(apertura, caja))
    End Sub
End Module
