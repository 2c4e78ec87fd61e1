' Jobs 33 and 34 of Funcion (average-cost recalculation, stock between dates) against the SQL Server stand-in,
' on company 710's rows: product 711 (A) bought, sold, adjusted, returned, transferred and used by a production order
' that makes product 712 (B), which is then transferred and derived, over two branches 711 and 712; company 720's
' products 721 (C, in US$) and 722 (E), whose earlier costs are only in 2007 adjustments, bought and made in 2024.
Imports System.Globalization

Public Class CostoPromedioTests
    Implements IClassFixture(Of CostoPromedioTests.Datos)
    Const Emp = 710, A = 711, B = 712

    Public Class Datos
        Public Sub New()
            Ins("SUCURSAL", "CODSUCURSAL, CODEMPRESA", 711, 710, 712, 710, 721, 720)
            Ins("FAMILIA", "CODFAMILIA", 711) : Ins("LINEA", "CODLINEA", 711) : Ins("RUBRO", "CODRUBRO", 711)
            Ins("TIPOCOMPROBANTE", "CODCOMPROBANTE, NUMTIPOCOMPRO, CODEMPRESA", 711, "AJ", 710)
            ' company 729's later rate of currency 712 is not 720's
            Ins("COTIZACION", "CODMONEDA, CODEMPRESA, FECHAMOVIMIENTO, FACTORVENTA", 711, 710, #1/1/2007#, 1, 712, 720, #1/1/2024#, 7000, 712, 729, #1/5/2024#, 9000)
            Ins("PRODUCTOS", "CODPRODUCTO, CODEMPRESA, CODIGOBARRA, DESPRODUCTO, CODMONEDA, CODFAMILIA, CODLINEA, CODRUBRO, ACTUALIZARSTOCK",
                711, 710, "A", "HARINA", 711, 711, 711, 711, 1, 712, 710, "B", "GALLETITA", 711, 711, 711, 711, 1,
                721, 720, "C", "AZUCAR", 712, 711, 711, 711, 1, 722, 720, "E", "SAL", 711, 711, 711, 711, 1)
            Ins("PRODUCTOSUCURSAL", "CODPRODUCTO, CODSUCURSAL, STOCKINICIAL, ULTIMOINVENTARIO",
                711, 711, 0, #12/1/2007#, 711, 712, 0, #12/1/2007#, 712, 711, 0, #12/1/2007#, 712, 712, 0, #12/1/2007#,
                721, 721, 0, #11/1/2007#, 722, 721, 0, #11/1/2007#)
            ' initial adjustment (2007) +10 A at 1000; -2 A in branch 712 on 25/1/2024. C: +10 at 28 and then +10 at 56 in
            ' currency 713 at 1250,5 in 2007, -2 on 15/1/2024; E: +10 at 1000 Gs. in 2007
            Ins("AJUSTE", "CODAJUSTE, NUMAJUSTE, CODCOMPROBANTE, CODSUCURSAL, CODMONEDA, COTIZACION1, FECHAAJUSTE, TIPOAJUSTE",
                711, "1", 711, 711, 711, 1, #12/15/2007#, 1, 712, "2", 711, 712, 711, 1, #1/25/2024#, 0, 721, "3", 711, 721, 713, 1250.5D, #12/1/2007#, 1,
                722, "4", 711, 721, 713, 1250.5D, #12/14/2007#, 1, 723, "5", 711, 721, 711, 1, #12/1/2007#, 1, 724, "6", 711, 721, 712, 7000, #1/15/2024#, 0)
            Ins("AJUSTEDETALLE", "CODAJUSTE, CODPRODUCTO, CANTIDADAJUSTE, COSTOPROMEDIO", 711, 711, 10, 1000, 712, 711, 2, 0,
                721, 721, 10, 28, 722, 721, 10, 56, 723, 722, 10, 1000, 724, 721, 2, 0)
            ' 10 A at 1300 Gs. on 10/1; 7 A at 0,2 US$ (currency 712) x 7000 on 5/2; 10 C at 3 US$ on 10/1
            Ins("COMPRAS", "CODCOMPRA, CODEMPRESA, CODSUCURSAL, CODMONEDA, COTIZACION1, FECHACOMPRA", 711, 710, 711, 711, 1, #1/10/2024#,
                712, 710, 711, 712, 7000, #2/5/2024#, 721, 720, 721, 712, 7000, #1/10/2024#)
            Ins("COMPRASDETALLE", "CODCOMPRA, CODPRODUCTO, CANTIDADCOMPRA, COSTOUNITARIO", 711, 711, 10, 1300, 712, 711, 7, 0.2D, 721, 721, 10, 3)
            ' sold: 5 A and 2 A annulled on 20/1, 3 A on 15/2; 1 A returned on 5/2
            Ins("VENTAS", "CODVENTA, CODEMPRESA, CODSUCURSAL, ESTADO, FECHAVENTA", 711, 710, 711, 0, #1/20/2024#, 712, 710, 711, 1, #1/20/2024#, 713, 710, 711, 0, #2/15/2024#)
            Ins("VENTASDETALLE", "CODVENTA, CODPRODUCTO, CANTIDADVENTA", 711, 711, 5, 712, 711, 2, 713, 711, 3)
            Ins("DEVOLUCION", "CODDEVOLUCION, CODEMPRESA, CODSUCURSAL, FECHADEVOLUCION", 711, 710, 711, #2/5/2024#)
            Ins("DEVOLUCIONDETALLE", "CODDEVOLUCION, CODPRODUCTO, CANTIDADDEVUELTA", 711, 711, 1)
            ' from branch 711 to 712: 3 A on 20/1, 1 B on 5/2
            Ins("TRANFERENCIA", "CODTRANSFERENCIA, NUMTRANSFERENCIA, CODEMPRESA, CODSUCURSAL, SUCURSALDESTINO, CODMONEDA, COTIZACION1, FECHATRANSFERENCIA",
                711, "1", 710, 711, 712, 711, 1, #1/20/2024#, 712, "2", 710, 711, 712, 711, 1, #2/5/2024#)
            Ins("TRANSFERENCIASDETALLE", "CODTRANSFERENCIA, CODPRODUCTO, CANTIDADTRANFERENCIA", 711, 711, 3, 712, 712, 1)
            ' order on 10/2: 4 A make 2 B, which enter on 12/2; 2 B more enter derived at 2625 on 20/2; 4 E at 1500 and 6 E at
            ' 2500 enter on 1/2
            Ins("ORDENPRODUCCION", "CODORDENPRODUCCION, CODEMPRESA, CODSUCURSAL, CODMONEDA, COTIZACION1, FECHAOP", 711, 710, 711, 711, 1, #2/10/2024#)
            Ins("ORDENPRODUCCIONDETALLE", "CODORDENPRODUCCION, CODPRODUCTO, CANTIDAD", 711, 712, 2)
            Ins("ORDENPRODUCCIONMATERIAPRIMA", "CODORDENPRODUCCION, CODPRODUCTO, CODPRODUCTOMATERIAPRIMA, CODSUCURSAL, CANTIDAD", 711, 712, 711, 711, 4)
            Ins("PRODUCCIONINGRESOPRODUCTO", "CODINGRESOPROTER, CODSUCURSAL, CODMONEDA, COTIZACION1, FECHACOMPROBANTE", 711, 711, 711, 1, #2/12/2024#,
                721, 721, 711, 1, #2/1/2024#, 722, 721, 711, 1, #2/1/2024#)
            Ins("PRODUCCIONINGRESOPRODUCTODET", "CODINGRESOPROTER, CODORDENPRODUCCION, CODPRODUCTO, CANTIDAD, COSTO", 711, 711, 712, 2, 0, 721, 0, 722, 4, 1500, 722, 0, 722, 6, 2500)
            Ins("PRODUCCIONDERIVADOINGRESOPRODUCTO", "CODINGRESOPROTER, CODSUCURSAL, CODMONEDA, COTIZACION1, FECHACOMPROBANTE", 711, 711, 711, 1, #2/20/2024#)
            Ins("PRODUCCIONDERIVADOINGRESOPRODUCTODET", "CODINGRESOPROTER, CODPRODUCTO, CANTIDAD, COSTO", 711, 712, 2, 2625)
            ' stale costs, which the recalculation deletes or replaces
            Ins("COSTOPROMEDIO", "CODPRODUCTO, FECHA, CODSUCURSAL, COSTOPROMEDIO, CODEMPRESA", 711, #12/15/2007#, 711, 7, 710, 711, #1/15/2024#, 711, 9, 710)
        End Sub
    End Class

    Dim f As New Funcion.Funcion

    Public Sub New(d As Datos)
    End Sub

    ''' <summary>Rows of sql, values apart by " ", rows by "|", numbers without trailing zeros.</summary>
    Private Shared Function Filas(sql As String) As String
        Return String.Join("|", Table(sql).Rows.Cast(Of DataRow).Select(Function(r) String.Join(" ", r.ItemArray.Select(Function(v) String.Format(CultureInfo.InvariantCulture, "{0:0.#####}", v)))))
    End Function

    Private Shared Function Costos(Optional e As Integer = Emp) As String
        Return Filas("SELECT CODPRODUCTO, CONVERT(VARCHAR(10), FECHA, 103), COSTOPROMEDIO FROM COSTOPROMEDIO WHERE CODEMPRESA = " & e & " ORDER BY CODPRODUCTO, FECHA")
    End Function

    <Fact>
    Public Sub RecalculoCostoPromedio()
        For Each cultura In {"es-PY", "en-GB"}  ' then the same under a culture whose decimal separator is a point
            EnCultura(cultura, Sub() SinDialogos(
                Sub()
                    Assert.True(f.EliminarCostoPromedio(Emp, " AND FECHA > CAST('31/12/2007' AS DATETIME)"))
                    If cultura = "es-PY" Then Assert.Equal("711 15/12/2007 7", Costos())  ' the stale cost, replaced by the first run
                    Assert.True(f.ActualizarCostoPromedioAjusteInicial(1, Emp, 0, 0, ""))
                    Assert.True(f.ActualizarCostoPromedioCompra(1, Emp, 0, 0, " AND P.CODEMPRESA = 710"))
                    Assert.True(f.ActualizarCostoPromedioAjustePositivoNegativo(1, Emp, 0, 0, " AND P.CODEMPRESA = 710"))
                    Assert.True(f.ActualizarCostoPromedioOrdenProduccion(1, Emp, ""))
                    Assert.True(f.ActualizarCostoPromedioIngresoProduccion(1, Emp, " AND P.CODEMPRESA = 710", 0, 0))
                    Assert.True(f.ActualizarCostoPromedioIngresoProduccionDerivado(1, Emp, " AND P.CODEMPRESA = 710", 0, 0))
                    Assert.True(f.ActualizarCostoVenta(1, Emp, " AND FECHA >= CAST('1/1/2024' AS DATETIME)", 0, 0))
                    Assert.True(f.ActualizarCostoDevolucionVenta(1, Emp, "", 0, 0))
                    Assert.True(f.ActualizarCostoPromedioTransferenciasBalanceados(Emp, "", 0, 0))
                    ' last purchase before 1/3 (US$) x 7000 back in Gs.; with none before, the initial adjustment's cost
                    Assert.Equal(1237.53D, f.CalcularCostoAnterior(A, "1/3/2024", 711, 1))
                    Assert.Equal(1000D, f.CalcularCostoAnterior(A, "1/1/2024", 711, 1))
                    ' company 720, each run twice
                    For i = 1 To 2
                        Assert.True(f.ActualizarCostoPromedioCompra(1, 720, 0, 0, " AND P.CODEMPRESA = 720"))
                        Assert.True(f.ActualizarCostoPromedioIngresoProduccion(1, 720, " AND P.CODEMPRESA = 720", 0, 0))
                    Next
                    Assert.True(f.ActualizarCostoPromedioAjustePositivoNegativo(1, 720, 0, 0, " AND P.CODEMPRESA = 720"))
                End Sub))
            ' A: 10 at 1000 + 10 at 1300 -> 1150; 13 + 7 at 1400 -> 1237,5. B: 4 x 1237,5 / 2 = 2475 (also on the 1st of its
            ' month, as B had no cost yet); 2 + 2 at 2625 -> 2550
            Assert.Equal("711 15/12/2007 1000|711 10/01/2024 1150|711 05/02/2024 1237.5|712 01/02/2024 2475|712 12/02/2024 2475|712 20/02/2024 2550", Costos())
            Assert.Equal("1237.5|2550", Filas("SELECT COSTOPP FROM PRODUCTOS WHERE CODEMPRESA = 710 ORDER BY CODPRODUCTO"))
            ' the US$ purchase's costs in US$: / 7000
            Assert.Equal("711 1150 1000|712 0.17679 0.16429", Filas("SELECT CODCOMPRA, COSTOPROMEDIO, COSTOPROMEDIOMAESTRO FROM COMPRASDETALLE WHERE CODPRODUCTO = 711 ORDER BY CODCOMPRA"))
            Assert.Equal("1150 2300", Filas("SELECT D.COSTOPROMEDIO, A.TOTALCOSTOAJUSTE FROM AJUSTE A INNER JOIN AJUSTEDETALLE D ON D.CODAJUSTE = A.CODAJUSTE WHERE A.CODAJUSTE = 712"))
            Assert.Equal("1237.5 2475 2475", Filas("SELECT M.COSTO, D.COSTO, I.COSTO FROM ORDENPRODUCCIONMATERIAPRIMA M, ORDENPRODUCCIONDETALLE D, PRODUCCIONINGRESOPRODUCTODET I " &
                                                   "WHERE M.CODORDENPRODUCCION = 711 AND D.CODORDENPRODUCCION = 711 AND I.CODINGRESOPROTER = 711"))
            Assert.Equal("711 1150 1150|712 1150 1150|713 1237.5 1237.5", Filas("SELECT CODVENTA, COSTOPROMEDIO, COSTOULTIMO FROM VENTASDETALLE WHERE CODPRODUCTO = 711 ORDER BY CODVENTA"))
            Assert.Equal("1237.5 1237.5", Filas("SELECT COSTOPROMEDIO, COSTOULTIMO FROM DEVOLUCIONDETALLE WHERE CODDEVOLUCION = 711"))
            Assert.Equal("711 1150|712 2475", Filas("SELECT CODTRANSFERENCIA, COSTOPROMEDIO FROM TRANSFERENCIASDETALLE WHERE CODTRANSFERENCIA IN (711, 712) ORDER BY CODTRANSFERENCIA"))
            ' C: 20 at 56 x 1250,5 / 7000 (the latest adjustment, in US$) + 10 at 3 -> 7,66933, which the 15/1 adjustment takes.
            ' E: 10 at 1000 + 10 at (4 x 1500 + 6 x 2500) / 10 -> 1550
            Assert.Equal("721 10/01/2024 7.66933|722 01/02/2024 1550", Costos(720))
            Assert.Equal("7.66933", Filas("SELECT COSTOPROMEDIO FROM AJUSTEDETALLE WHERE CODAJUSTE = 724"))
        Next
    End Sub

    <Fact>
    Public Sub StockEntreFechas()
        SinDialogos(
            Sub()
                ' A: +10 +10 -5 -2 +7 +1 -4 -3; the annulled sale counts nothing, nor the transfer overall
                Assert.Equal(14D, f.CalcularStockDesdeFecha(A, "", "31/3/2024", Emp, 0, 0))
                Assert.Equal(1D, f.CalcularStockDesdeFecha(A, "", "31/3/2024", Emp, 0, 0, 712))
                Assert.Equal(1D, f.CalcularStockDesdeFecha(A, "31/1/2024", "29/2/2024", Emp, 0, 0))
                Assert.Equal(13D, f.CalcularStockAntesFecha(A, "5/2/2024", Emp, 0, 0))
                ' B: +2 made, +2 derived
                Assert.Equal(4D, f.CalcularStockDesdeFecha(B, "", "31/3/2024", Emp, 0, 0))
            End Sub)
    End Sub
End Class
