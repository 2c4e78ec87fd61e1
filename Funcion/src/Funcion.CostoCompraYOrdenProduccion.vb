Option Strict Off
Imports System.Data.SqlClient
Imports System.Math
Partial Public Class Funcion



    ''' <summary>
    ''' Recomputes the weighted average purchase cost for each product and purchase date. It writes
    ''' that cost to the purchase detail lines, to PRODUCTOS.COSTOPP and to the COSTOPROMEDIO
    ''' history. condiciones is a SQL fragment written against a FECHA column and appended after the
    ''' fixed filters, so it must be empty or start with AND; every FECHA in it becomes FECHACOMPRA.
    ''' The method returns True only when all rows are processed. On an exception it shows the error
    ''' and returns False, and updates already made for earlier rows remain because no transaction
    ''' wraps them here.
    ''' </summary>
    Public Function ActualizarCostoPromedioCompra(ByVal codUsuario As Long, ByVal codEmpresa As Long, ByVal CODPOLLITO As Long, ByVal CODPOLLO As Long, ByVal condiciones As String) As Boolean

        Dim dt As New DataTable("COMPRAS")
        Dim i As Integer
        Dim codProducto As Long
        Dim despProducto As String
        Dim codigoBarra As String
        Dim fechaCompra As String
        Dim costoProm As Decimal
        Dim codMonedaProducto As Long
        Dim CantidadComprada As Decimal
        Dim CostoCompraMonProducto As Decimal
        Dim STOCK As Decimal
        Dim costoAnterior As Decimal
        Dim costoAnteriorTexto As String
        Dim costoPromedioTexto As String
        Dim cotizacionFecha As Decimal
        Try
            sql = ""
            ' GROUP BY gives one row per product and purchase date. COSTOCOMPRA is the
            ' quantity-weighted mean of unit cost plus FACTORPROMEDIO. COSTOCOMPRAMONPRODUCTO also
            ' multiplies each line by its purchase COTIZACION1 and divides by the FACTORVENTA of
            ' the product's currency on the latest COTIZACION date not after the purchase, or by 1
            ' when there is none. Example: 10 units at 2 and 10 at 3, both with COTIZACION1 1 and
            ' FACTORVENTA 5, give (20 + 30) / 5 / 20 = 0.5.
            sql = " DECLARE @CODPOLLO AS NUMERIC(9), " & vbCrLf & _
                  "               @CODPOLLITO AS NUMERIC(9) " & vbCrLf & _
                  "       SET	    @CODPOLLITO = " & CODPOLLITO & " " & vbCrLf & _
                  "       SET	    @CODPOLLO = " & CODPOLLO & " " & vbCrLf & _
                  "       SELECT MAX(C.CODSUCURSAL) AS SUCURSAL, MAX(CD.CODPRODUCTO) AS CODPRODUCTO, MAX(P.CODIGOBARRA) AS CODIGOBARRA, MAX(RTRIM(P.DESPRODUCTO)) AS DESPRODUCTO, " & vbCrLf & _
                  "       MAX(C.FECHACOMPRA) AS FECHA, MAX(C.CODCOMPRA) AS CODCOMPRA, " & vbCrLf & _
                  "       SUM(CD.CANTIDADCOMPRA) AS CANTIDADCOMPRADA, " & vbCrLf & _
                  " (SUM((CD.COSTOUNITARIO + ISNULL(CD.FACTORPROMEDIO, 0)) * CD.CANTIDADCOMPRA) / SUM(CD.CANTIDADCOMPRA)) AS COSTOCOMPRA, " & vbCrLf & _
                  " ((SUM((CD.COSTOUNITARIO + ISNULL(CD.FACTORPROMEDIO, 0)) * CD.CANTIDADCOMPRA * C.COTIZACION1) / " & vbCrLf & _
                  " ISNULL((SELECT FACTORVENTA FROM COTIZACION CO WHERE FECHAMOVIMIENTO = (SELECT MAX(FECHAMOVIMIENTO) AS MAXIMO FROM COTIZACION COO " & vbCrLf & _
                  " WHERE(COO.CODMONEDA = max(P.CODMONEDA)) AND COO.CODEMPRESA = @CODEMPRESA " & vbCrLf & _
                  " AND FECHAMOVIMIENTO <= C.FECHACOMPRA) AND CO.CODEMPRESA = @CODEMPRESA " & vbCrLf & _
                  " AND CO.CODMONEDA = MAX(P.CODMONEDA)),1))/ SUM(CD.CANTIDADCOMPRA)) AS COSTOCOMPRAMONPRODUCTO, " & vbCrLf & _
                  "       MAX(P.CODMONEDA) AS CODMONEDAPRODUCTO, " & vbCrLf & _
                  " ISNULL((SELECT FACTORVENTA FROM COTIZACION CO WHERE FECHAMOVIMIENTO = (SELECT MAX(FECHAMOVIMIENTO) AS MAXIMO FROM COTIZACION COO " & vbCrLf & _
                  " WHERE(COO.CODMONEDA = max(P.CODMONEDA)) AND COO.CODEMPRESA = @CODEMPRESA" & vbCrLf & _
                  " AND FECHAMOVIMIENTO <= C.FECHACOMPRA) AND CODEMPRESA = @CODEMPRESA " & vbCrLf & _
                  " AND CO.CODMONEDA = MAX(P.CODMONEDA)),1) AS COTIZACIONFECHA " & vbCrLf & _
                  "       FROM COMPRAS C INNER JOIN COMPRASDETALLE CD ON CD.CODCOMPRA = C.CODCOMPRA " & vbCrLf & _
                  "       INNER JOIN PRODUCTOS P ON P.CODPRODUCTO = CD.CODPRODUCTO " & vbCrLf & _
                  "       WHERE P.CODPRODUCTO NOT IN (@CODPOLLITO, @CODPOLLO) " & vbCrLf & _
                  "       AND P.ACTUALIZARSTOCK = 1 " & vbCrLf & _
                   condiciones.Replace("FECHA", "FECHACOMPRA") & _
                  "       GROUP BY P.CODPRODUCTO, C.FECHACOMPRA" & _
                  "        ORDER BY P.CODPRODUCTO, C.FECHACOMPRA "

            ser.Abrir(cnn)
            cmd = New SqlCommand
            ' @CODEMPRESA is the only bound parameter in the query; both COTIZACION subqueries use
            ' it, so the command must carry it before Fill.
            cmd.Parameters.AddWithValue("@CODEMPRESA", codEmpresa)
            cmd.Connection = cnn
            cmd.CommandText = sql
            ' A timeout of zero lets the grouped query run without a time limit.
            cmd.CommandTimeout = 0
            da = New SqlDataAdapter(cmd)
            da.Fill(dt)
            ' All selected rows are loaded into dt before the loop, so the writes below do not
            ' change which rows are processed.
            ser.Cerrar(cnn)

            ' Each product's dates arrive oldest first, so the COSTOPROMEDIO row written for an
            ' earlier date in this run is the one the lookup below finds for the product's next
            ' date.
            For i = 0 To dt.Rows.Count - 1

                codProducto = dt.Rows(i).Item("CODPRODUCTO")
                despProducto = dt.Rows(i).Item("DESPRODUCTO")
                codigoBarra = dt.Rows(i).Item("CODIGOBARRA")
                fechaCompra = dt.Rows(i).Item("FECHA")
                codMonedaProducto = dt.Rows(i).Item("CODMONEDAPRODUCTO")
                cotizacionFecha = dt.Rows(i).Item("COTIZACIONFECHA")
                CantidadComprada = dt.Rows(i).Item("CANTIDADCOMPRADA")
                CostoCompraMonProducto = dt.Rows(i).Item("COSTOCOMPRAMONPRODUCTO")
                ' Stock on hand before this purchase date; it weights the previous cost in the
                ' average below.
                STOCK = CalcularStockAntesFecha(codProducto, fechaCompra, codEmpresa, CODPOLLITO, CODPOLLO, 0)
                ' When Validar_Tabla gives 0 for COSTOPROMEDIO rows strictly before the date, the
                ' prior cost comes from CalcularCostoAnterior, which falls back to the last
                ' earlier purchase or adjustment. Otherwise it is read from the latest earlier
                ' COSTOPROMEDIO date. The strict < keeps a same-day entry written by an earlier
                ' run from being taken as the prior cost.
                If Validar_Tabla("CODPRODUCTO", "COSTOPROMEDIO", "CODPRODUCTO = " & codProducto & " AND FECHA < CAST('" & fechaCompra & "' AS DATETIME) ---", "", "") = 0 Then
                    costoAnterior = CalcularCostoAnterior(codProducto, fechaCompra, codMonedaProducto, cotizacionFecha)
                Else
                    Dim fechaMaxima As String
                    ' Style 103 produces dd/mm/yyyy text, which the CAST in the next lookup reads
                    ' back correctly only when the session date format is day first.
                    fechaMaxima = Descripcion_Tabla("CONVERT(VARCHAR(10), MAX(FECHA), 103)", "COSTOPROMEDIO", "CODPRODUCTO = " & codProducto & " AND FECHA < CAST('" & fechaCompra & "' AS DATETIME) ---", "", 0)
                    costoAnterior = Descripcion_Tabla("''), (COSTOPROMEDIO", "COSTOPROMEDIO", "CODPRODUCTO = " & codProducto & " AND FECHA = CAST('" & fechaMaxima & "' AS DATETIME) ---", "", 0)
                End If
                ' With zero or negative stock the previous cost has no weight, so the new average
                ' is just this date's purchase cost. With positive stock it is the weighted mean:
                ' 10 units at 4 plus 5 bought at 7 gives (40 + 35) / 15 = 5.
                Select Case STOCK
                    Case 0
                        costoProm = CostoCompraMonProducto
                    Case Is < 0
                        costoProm = CostoCompraMonProducto
                    Case Is > 0
                        costoProm = Math.Round(((STOCK * costoAnterior) + (CantidadComprada * CostoCompraMonProducto)) / (STOCK + CantidadComprada), 5)
                End Select

                ' The second rounding covers the zero and negative stock branches, which assign
                ' the purchase cost unrounded. When formato renders dots for thousands and a comma
                ' for decimals, dropping the dots and turning the comma into a dot gives a SQL
                ' literal: 1.234,56789 becomes 1234.56789.
                costoPromedioTexto = Math.Round(costoProm, 5).ToString(formato)
                costoPromedioTexto = costoPromedioTexto.Replace(".", "")
                costoPromedioTexto = costoPromedioTexto.Replace(",", ".")
                costoAnteriorTexto = Math.Round(costoAnterior, 5).ToString(formato)
                costoAnteriorTexto = costoAnteriorTexto.Replace(".", "")
                costoAnteriorTexto = costoAnteriorTexto.Replace(",", ".")
                ser.Abrir(cnn)
                cmd = New SqlCommand
                ' @COTIZACIONFECHA feeds @COTI in the batch below; this command object is reused
                ' for the iteration's two later statements.
                cmd.Parameters.AddWithValue("@COTIZACIONFECHA", cotizacionFecha)
                cmd.Connection = cnn
                sql = ""
                ' This is one batch. The first UPDATE writes the new average and the previous cost
                ' (as COSTOPROMEDIOMAESTRO) on that day's lines bought in the product's currency.
                ' The cursor then handles that day's purchases in any other currency, converting
                ' both values by @COTI / COTIZACION1. Example: an average of 10, @COTI 5 and a
                ' purchase with COTIZACION1 2 store 10 * 5 / 2 = 25.
                sql = " UPDATE COMPRASDETALLE SET COSTOPROMEDIO = " & costoPromedioTexto & ", " & vbCrLf & _
                      "       COSTOPROMEDIOMAESTRO = " & costoAnteriorTexto & " " & vbCrLf & _
                      "       WHERE CODCOMPRA IN (SELECT C.CODCOMPRA " & _
                      "                           FROM COMPRAS C INNER JOIN COMPRASDETALLE CD ON CD.CODCOMPRA = C.CODCOMPRA " & _
                      "                           WHERE C.FECHACOMPRA = CAST('" & fechaCompra & "' AS DATETIME) " & _
                      "                           AND CD.CODPRODUCTO = " & codProducto & " AND C.CODMONEDA = " & codMonedaProducto & " )" & vbCrLf & _
                      "       AND CODPRODUCTO = " & codProducto & " " & vbCrLf & _
                      " DECLARE @CODCOMPRA  NUMERIC(18), @COTIZACION1 NUMERIC(18,5), @AUX NUMERIC(18,5), @COTI NUMERIC(18,5), @AUX1 NUMERIC(18,5) " & vbCrLf & _
                      " SET @COTI = @COTIZACIONFECHA " & vbCrLf & _
                      " DECLARE CURSORCOMPRAS CURSOR STATIC FOR " & vbCrLf & _
                      " SELECT C.CODCOMPRA, C.COTIZACION1  FROM COMPRAS C INNER JOIN COMPRASDETALLE CD ON CD.CODCOMPRA = C.CODCOMPRA " & vbCrLf & _
                      " WHERE C.FECHACOMPRA = CAST('" & fechaCompra & "' AS DATETIME) " & vbCrLf & _
                      " AND CD.CODPRODUCTO =  " & codProducto & "  " & vbCrLf & _
                      " AND C.CODMONEDA <> " & codMonedaProducto & " " & vbCrLf & _
                      " OPEN CURSORCOMPRAS " & vbCrLf & _
                      " FETCH NEXT FROM CURSORCOMPRAS INTO @CODCOMPRA, @COTIZACION1 " & vbCrLf & _
                      " WHILE @@FETCH_STATUS = 0 " & vbCrLf & _
                      " BEGIN " & vbCrLf & _
                      " SET @AUX = " & costoPromedioTexto & "  *  @COTI / @COTIZACION1 " & vbCrLf & _
                      " SET @AUX1 = " & costoAnteriorTexto & "  *  @COTI / @COTIZACION1 " & vbCrLf & _
                      " UPDATE COMPRASDETALLE SET COSTOPROMEDIO = @AUX, " & vbCrLf & _
                      " COSTOPROMEDIOMAESTRO =  @AUX1 " & vbCrLf & _
                      " WHERE CODCOMPRA = @CODCOMPRA AND CODPRODUCTO = " & codProducto & "  " & vbCrLf & _
                      " FETCH NEXT FROM CURSORCOMPRAS INTO @CODCOMPRA, @COTIZACION1 " & vbCrLf & _
                      " END " & vbCrLf & _
                      " CLOSE CURSORCOMPRAS " & vbCrLf & _
                      " DEALLOCATE CURSORCOMPRAS "
                cmd.CommandText = sql
                cmd.ExecuteNonQuery()

                sql = ""
                ' COSTOPP is overwritten for every date row, so after the loop it holds the cost
                ' of the product's latest date in the processed range.
                sql = " UPDATE PRODUCTOS SET COSTOPP = " & costoPromedioTexto & " " & _
                       "       WHERE CODPRODUCTO = " & codProducto
                cmd.CommandText = sql
                cmd.ExecuteNonQuery()
                ' This upsert is keyed by product and date, so running the method again over the
                ' same range updates the existing COSTOPROMEDIO row instead of adding another.
                sql = " IF EXISTS (SELECT CODPRODUCTO FROM COSTOPROMEDIO " & vbCrLf & _
                      " WHERE CODPRODUCTO = " & codProducto & " AND " & vbCrLf & _
                      " FECHA = CAST('" & fechaCompra & "' AS DATETIME)) " & vbCrLf & _
                      " BEGIN " & vbCrLf & _
                      "   UPDATE COSTOPROMEDIO SET COSTOPROMEDIO = " & costoPromedioTexto & " " & vbCrLf & _
                      "   WHERE CODPRODUCTO = " & codProducto & " " & vbCrLf & _
                      "   AND FECHA = CAST('" & fechaCompra & "' AS DATETIME) " & vbCrLf & _
                      " END " & vbCrLf & _
                      " ELSE " & vbCrLf & _
                      " BEGIN " & vbCrLf & _
                      "   INSERT COSTOPROMEDIO (CODPRODUCTO, FECHA, CODSUCURSAL, COSTOPROMEDIO, CODUSUARIO, CODEMPRESA, FECGRA) " & vbCrLf & _
                      "   VALUES(" & codProducto & ", '" & fechaCompra & "', " & vbCrLf & _
                      "   " & dt.Rows(i).Item("SUCURSAL") & ", " & costoPromedioTexto & ", " & codUsuario & ", " & codEmpresa & ", GETDATE()) " & vbCrLf & _
                      " END "

                cmd.CommandText = sql
                cmd.ExecuteNonQuery()
                ' The connection is closed at the end of each row and reopened at the start of the
                ' next.
                ser.Cerrar(cnn)
            Next
            ActualizarCostoPromedioCompra = True
        Catch ex As Exception
            MsgBox(ex.ToString)
            ActualizarCostoPromedioCompra = False
        Finally
            ' This runs on both the normal and the exception path, so ser.Cerrar is reached even
            ' when a statement fails partway through a row.
            ser.Cerrar(cnn)
        End Try

    End Function

    ''' <summary>
    ''' Returns the cost recorded on the latest purchase strictly before fecha, in the caller's
    ''' currency terms. If there is no such purchase it uses the latest TIPOAJUSTE = 1 adjustment
    ''' before that date, and if neither exists it returns 0. Every other caller here passes 1 for
    ''' both the currency and the rate; only ActualizarCostoPromedioCompra passes real values.
    ''' </summary>
    Public Function CalcularCostoAnterior(ByVal codProducto As Long, fecha As String, codMonedaCompra As Long, cotizacionCompra As Decimal) As Decimal

        Dim costoPromedio As Decimal = 0
        Try
            Dim fechaCompra As String = ""
            costoPromedio = 0
            Dim codCompra As Long = 0
            Dim codAjuste As Long = 0
            Dim codMonedaAnterior As Long
            Dim cotizacionAnterior As Decimal

            ' ISNULL turns "no earlier purchase" into the text '0', which is the sentinel tested
            ' next.
            fechaCompra = Descripcion_Tabla("ISNULL(CONVERT(VARCHAR(10), MAX(FECHACOMPRA), 103), '0')", "COMPRAS C INNER JOIN COMPRASDETALLE CD ON CD.CODCOMPRA = C.CODCOMPRA ", "CD.CODPRODUCTO = " & codProducto & " AND C.FECHACOMPRA < CAST('" & fecha & "' AS DATETIME) ---", "", 0)
            If fechaCompra <> "0" Then
                ' Several purchases may share that latest date; the highest CODCOMPRA among them
                ' supplies the cost.
                codCompra = Maximo("C.CODCOMPRA", "COMPRAS C INNER JOIN COMPRASDETALLE CD ON CD.CODCOMPRA = C.CODCOMPRA WHERE CD.CODPRODUCTO = " & codProducto & " AND C.FECHACOMPRA = CAST('" & fechaCompra & "' AS DATETIME)")
                costoPromedio = Descripcion_Tabla("''), (COSTOPROMEDIO", "COMPRASDETALLE", "CODPRODUCTO = " & codProducto & " AND CODCOMPRA = " & codCompra & " ---", codCompra, 0)
                codMonedaAnterior = Validar_Tabla("CODMONEDA", "COMPRAS", "CODCOMPRA = " & codCompra & " ---", codCompra, 0)
                ' When the earlier document is in another currency, its cost is converted through
                ' its rate: a cost of 20 with COTIZACION1 3 and cotizacionCompra 6 becomes 20 * 3
                ' / 6 = 10. A cotizacionCompra of 0 makes the Decimal division throw, and the
                ' Catch then returns the unconverted cost.
                If codMonedaAnterior <> codMonedaCompra Then
                    cotizacionAnterior = CDec(Descripcion_Tabla("''), (COTIZACION1", "COMPRAS", "CODCOMPRA = " & codCompra & " ---", codCompra, 0))
                    costoPromedio = (costoPromedio * cotizacionAnterior) / cotizacionCompra
                End If
            Else 'en el caso que no exista no existe compra anterior a la considerada se busca un costo en ajuste
                ' The same lookup against TIPOAJUSTE 1 adjustments, used only when no earlier
                ' purchase exists.
                fechaCompra = Descripcion_Tabla("ISNULL(CONVERT(VARCHAR(10), MAX(FECHAAJUSTE), 103), '0')", "AJUSTE A INNER JOIN AJUSTEDETALLE AD ON AD.CODAJUSTE = A.CODAJUSTE ", "A.TIPOAJUSTE = 1 AND AD.CODPRODUCTO = " & codProducto & " AND A.FECHAAJUSTE < CAST('" & fecha & "' AS DATETIME) ---", "", 0)
                If fechaCompra <> "0" Then
                    codAjuste = Maximo("A.CODAJUSTE", "AJUSTE A INNER JOIN AJUSTEDETALLE AD ON AD.CODAJUSTE = A.CODAJUSTE WHERE A.TIPOAJUSTE = 1 AND AD.CODPRODUCTO = " & codProducto & " AND A.FECHAAJUSTE = CAST('" & fechaCompra & "' AS DATETIME)")
                    costoPromedio = Descripcion_Tabla("''), (COSTOPROMEDIO", "AJUSTEDETALLE", "CODPRODUCTO = " & codProducto & " AND CODAJUSTE = " & codAjuste & " ---", codAjuste, 0)
                    codMonedaAnterior = Validar_Tabla("CODMONEDA", "AJUSTE", "CODAJUSTE = " & codAjuste & " ---", codAjuste, 0)
                    If codMonedaAnterior <> codMonedaCompra Then
                        cotizacionAnterior = CDec(Descripcion_Tabla("''), (COTIZACION1", "AJUSTE", "CODAJUSTE = " & codAjuste & " ---", codAjuste, 0))
                        costoPromedio = (costoPromedio * cotizacionAnterior) / cotizacionCompra
                    End If
                End If
            End If
            CalcularCostoAnterior = costoPromedio

        Catch ex As Exception
            ' Any failure is shown to the user, and the method returns whatever cost had been read
            ' so far, or 0 if none.
            MsgBox(ex.ToString)
            CalcularCostoAnterior = costoPromedio
        Finally
        End Try
    End Function

    ''' <summary>
    ''' Re-costs production-order raw materials, then rolls the cost up to the order detail and to
    ''' PRODUCCIONINGRESOPRODUCTODET. condiciones must be empty or begin with AND; FECHA in it
    ''' becomes FECHAOP. The costs written to PRODUCCIONINGRESOPRODUCTODET are the IPD.COSTO values
    ''' that ActualizarCostoPromedioIngresoProduccion averages, so they must be current before that
    ''' method runs.
    ''' </summary>
    Public Function ActualizarCostoPromedioOrdenProduccion(ByVal codUsuario As Long, ByVal codEmpresa As Long, ByVal condiciones As String) As Boolean
        Dim dt As New DataTable("ORDEN")
        Dim i As Integer
        Dim codProducto As Long
        Dim despProducto As String
        Dim fechaOP As String
        Dim costoAnterior As Decimal
        Dim costoPromedioTexto As String
        Dim codOrdenProduccion As Long

        Try
            sql = ""
            ' The query returns one row per material line of each order; here the company filter
            ' is part of the text rather than a parameter.
            sql = " SELECT OP.CODSUCURSAL, OP.CODORDENPRODUCCION, OPM.CODPRODUCTOMATERIAPRIMA AS CODPRODUCTO, RTRIM(P.DESPRODUCTO) AS DESPRODUCTO, " & vbCrLf & _
                  "       OP.FECHAOP AS FECHA, OPM.COSTO, OP.CODMONEDA AS CODMONEDAORDEN, P.CODMONEDA AS CODMONEDAPRODUCTO, OP.COTIZACION1 AS COTIZACION, " & vbCrLf & _
                  "       P.ACTUALIZARSTOCK, P.COSTOPP " & vbCrLf & _
                  "       FROM ORDENPRODUCCION OP INNER JOIN ORDENPRODUCCIONDETALLE OPD ON OP.CODORDENPRODUCCION = OPD.CODORDENPRODUCCION " & vbCrLf & _
                  "       INNER JOIN ORDENPRODUCCIONMATERIAPRIMA OPM ON OPM.CODORDENPRODUCCION = OPD.CODORDENPRODUCCION " & _
                  "       INNER JOIN PRODUCTOS P ON P.CODPRODUCTO = OPM.CODPRODUCTOMATERIAPRIMA " & vbCrLf & _
                  "       WHERE OP.CODEMPRESA = " & codEmpresa & " " & vbCrLf & _
                  condiciones.Replace("FECHA", "FECHAOP") & vbCrLf & _
                   "       ORDER BY P.CODPRODUCTO, OP.FECHAOP"

            ser.Abrir(cnn)
            ' The existing cmd object is reused rather than replaced, so it keeps whatever
            ' parameters it already carries.
            cmd.Connection = cnn
            cmd.CommandText = sql
            cmd.CommandTimeout = 0
            da = New SqlDataAdapter(cmd)
            da.Fill(dt)
            ser.Cerrar(cnn)

            For i = 0 To dt.Rows.Count - 1

                codProducto = dt.Rows(i).Item("CODPRODUCTO")
                despProducto = dt.Rows(i).Item("DESPRODUCTO")
                fechaOP = dt.Rows(i).Item("FECHA")
                ' Products that do not update stock keep their current COSTOPP as the material
                ' cost. The others take the latest COSTOPROMEDIO up to and including the order
                ' date (<=, so a cost written for the same day counts), or CalcularCostoAnterior
                ' when there is none.
                If Val(dt.Rows(i).Item("ACTUALIZARSTOCK")) = 0 Then
                    costoAnterior = dt.Rows(i).Item("COSTOPP")
                Else
                    If Validar_Tabla("CODPRODUCTO", "COSTOPROMEDIO", "CODPRODUCTO = " & codProducto & " AND FECHA <= CAST('" & fechaOP & "' AS DATETIME) ---", "", "") = 0 Then
                        costoAnterior = CalcularCostoAnterior(codProducto, fechaOP, 1, 1)
                    Else
                        Dim fechaMaxima As String
                        fechaMaxima = Descripcion_Tabla("CONVERT(VARCHAR(10), MAX(FECHA), 103)", "COSTOPROMEDIO", "CODPRODUCTO = " & codProducto & " AND FECHA <= CAST('" & fechaOP & "' AS DATETIME) ---", "", 0)
                        costoAnterior = Descripcion_Tabla("''), (COSTOPROMEDIO", "COSTOPROMEDIO", "CODPRODUCTO = " & codProducto & " AND FECHA = CAST('" & fechaMaxima & "' AS DATETIME) ---", "", 0)
                    End If
                End If

                codOrdenProduccion = dt.Rows(i).Item("CODORDENPRODUCCION")
                ' The cost is not rounded here, so the number of decimals in the text depends on
                ' formato.
                costoPromedioTexto = costoAnterior.ToString(formato)
                costoPromedioTexto = costoPromedioTexto.Replace(".", "")
                costoPromedioTexto = costoPromedioTexto.Replace(",", ".")
                ser.Abrir(cnn)
                cmd.Connection = cnn
                'actualizamos la materia
                sql = ""
                ' The material cost must be written first, because the next statement sums
                ' MP.CANTIDAD * MP.COSTO over all of the order's materials.
                sql = " UPDATE ORDENPRODUCCIONMATERIAPRIMA SET COSTO = " & costoPromedioTexto & vbCrLf & _
                      "       WHERE CODORDENPRODUCCION = " & codOrdenProduccion & vbCrLf & _
                      "       AND CODPRODUCTOMATERIAPRIMA = " & codProducto
                cmd.CommandText = sql
                cmd.ExecuteNonQuery()

                sql = ""
                ' The order's unit cost is the material total divided by the detail quantity: 2 ×
                ' 3 plus 4 × 1.5 = 12, over a CANTIDAD of 6, gives 2.
                sql = " UPDATE ORDENPRODUCCIONDETALLE SET COSTO = " & _
                      "       ROUND(((SELECT SUM(MP.CANTIDAD * MP.COSTO) FROM ORDENPRODUCCIONMATERIAPRIMA MP " & _
                      "       WHERE MP.CODORDENPRODUCCION = " & codOrdenProduccion & ") / CANTIDAD), 5)" & _
                      "       WHERE CODORDENPRODUCCION = " & codOrdenProduccion
                cmd.CommandText = sql
                cmd.ExecuteNonQuery()

                sql = ""
                ' Copies the order's new unit cost onto its production-ingreso lines, so this must
                ' follow the previous update.
                sql = " UPDATE PRODUCCIONINGRESOPRODUCTODET SET COSTO = " & _
                      "       ROUND((SELECT OPD.COSTO FROM ORDENPRODUCCIONDETALLE OPD " & _
                      "       WHERE OPD.CODORDENPRODUCCION = " & codOrdenProduccion & "), 5)" & _
                      "       WHERE CODORDENPRODUCCION = " & codOrdenProduccion
                cmd.CommandText = sql
                cmd.ExecuteNonQuery()

                ser.Cerrar(cnn)
            Next
            ActualizarCostoPromedioOrdenProduccion = True
        Catch ex As Exception
            MsgBox(ex.ToString)
            ActualizarCostoPromedioOrdenProduccion = False
        Finally
            ser.Cerrar(cnn)
        End Try

    End Function
End Class
