Imports System.Data.SqlClient

Partial Public Class Funcion

    ''' <summary>
    ''' Stock from the last inventory up to the day before fecha.
    ''' </summary>
    Public Function CalcularStockAntesFecha(ByVal codProducto As Long, ByVal fecha As String, ByVal codEmpresa As Long, ByVal CODPOLLITO As Long, ByVal CODPOLLO As Long, Optional ByVal codSucursal As Long = Nothing) As Decimal
        ' Passes an empty desdeFecha, so the total starts from STOCKINICIAL and counts movements
        ' after each branch's ULTIMOINVENTARIO. The upper bound is fecha minus one day, written as
        ' a short date string, so movements on fecha itself are left out. Both the parsing by
        ' CDate and the output format follow the current culture.
        Return CalcularStockDesdeFecha(codProducto, "", CDate(fecha).AddDays(-1).ToShortDateString, codEmpresa, CODPOLLITO, CODPOLLO, codSucursal)
    End Function

    ''' <summary>
    ''' Returns a stock quantity for one product. It builds one SQL row per PRODUCTOSUCURSAL entry
    ''' of the product within the company, with each row netting that branch's movements, and then
    ''' adds the rows together in code.
    ''' </summary>
    Public Function CalcularStockDesdeFecha(ByVal codProducto As Long, ByVal desdeFecha As String, ByVal Hastafecha As String, ByVal codEmpresa As Long, ByVal CODPOLLITO As Long, ByVal CODPOLLO As Long, Optional ByVal codSucursal As Long = Nothing) As Decimal
        Dim Cantidad As Decimal
        Dim selectInicial As String
        Dim fechaDesdeValor As String = ""
        ' With no start date, the lower bound is each branch's own ULTIMOINVENTARIO column and the
        ' result includes STOCKINICIAL. With a start date, only the net movement after that date
        ' is returned, with no opening stock.
        If desdeFecha = "" Then
            desdeFecha = " > PS.ULTIMOINVENTARIO"
            selectInicial = " SELECT PS.STOCKINICIAL + "
        Else
            ' Keeps the raw date for the parameter, because desdeFecha is then overwritten with
            ' the SQL comparison fragment that is spliced into every movement term.
            fechaDesdeValor = desdeFecha
            desdeFecha = " > CAST(@PFECHADESDE AS DATETIME)"
            selectInicial = " SELECT "
        End If

        Try
            ' cnn, cmd, sql and dr are not declared in this method. They are shared members of the
            ' class, so this method replaces whatever command and reader they held.
            ser.Abrir(cnn)
            cmd = New SqlCommand
            cmd.Connection = cnn
            ' A timeout of 0 makes SqlCommand wait without limit. The query runs many correlated
            ' subqueries for every branch row.
            cmd.CommandTimeout = 0
            ' @PFECHADESDE is added even when the fragment does not reference it. In that case its
            ' value is the empty string.
            cmd.Parameters.AddWithValue("@PFECHADESDE", fechaDesdeValor)
            ' A Nothing Hastafecha is sent as an empty string rather than as a null parameter.
            cmd.Parameters.AddWithValue("@PFECHAHASTA", If(Hastafecha, ""))

            sql = ""
            ' Each term is an ISNULL(SUM(...),0) subquery, so a movement type with no rows counts
            ' as zero. Signs in order are: purchases plus, sales with ESTADO 0 minus, TIPOAJUSTE 1
            ' plus, TIPOAJUSTE 0 minus, transfers out minus, transfers in plus, sale returns plus,
            ' purchase returns minus, raw material in orders minus, production intake plus, chick
            ' production minus, CODPOLLO preparation plus, CODPOLLITO preparation minus,
            ' slaughterhouse purchase weight minus, slaughterhouse transfer minus, slaughterhouse
            ' output plus, derived raw material minus, and derived intake plus. The lower bound is
            ' exclusive and the upper inclusive, so adjacent windows that share a boundary date do
            ' not count a movement twice.
            sql = " DECLARE	@EMPRESA NUMERIC(9,0), 
						@CODPRODUCTO NUMERIC(18), 
						@FECHAHASTA DATETIME
					SET     @EMPRESA = " & codEmpresa & "
				    SET     @CODPRODUCTO = " & codProducto & "
				    SET     @FECHAHASTA = CAST(@PFECHAHASTA AS DATETIME)
				    " & selectInicial & "

					/*COMPRA*/
					ISNULL((SELECT SUM(CD.CANTIDADCOMPRA) 
					FROM COMPRAS C INNER JOIN COMPRASDETALLE CD ON C.CODCOMPRA = CD.CODCOMPRA 
					WHERE C.CODSUCURSAL = PS.CODSUCURSAL 
					AND CD.CODPRODUCTO = PS.CODPRODUCTO 
					AND C.FECHACOMPRA " & desdeFecha & " 
					AND C.FECHACOMPRA <= @FECHAHASTA), 0) 
					-

					/*VENTAS*/
					ISNULL((SELECT SUM(VD.CANTIDADVENTA) 
					FROM VENTAS V INNER JOIN VENTASDETALLE VD ON VD.CODVENTA = V.CODVENTA 
					WHERE V.CODSUCURSAL = PS.CODSUCURSAL 
					AND VD.CODPRODUCTO = PS.CODPRODUCTO 
					AND V.ESTADO = 0
					AND V.FECHAVENTA " & desdeFecha & " 
					AND V.FECHAVENTA <= @FECHAHASTA), 0) 
					+

					/*AJUSTE POSITIVO*/
					ISNULL((SELECT SUM(AD.CANTIDADAJUSTE) 
					FROM AJUSTE A INNER JOIN AJUSTEDETALLE AD ON AD.CODAJUSTE = A.CODAJUSTE 
					WHERE A.CODSUCURSAL = PS.CODSUCURSAL 
					AND AD.CODPRODUCTO = PS.CODPRODUCTO 
					AND A.TIPOAJUSTE = 1 
					AND A.FECHAAJUSTE " & desdeFecha & " 
					AND A.FECHAAJUSTE <= @FECHAHASTA), 0) 
					-

					/*AJUSTE NEGATIVO*/
					ISNULL((SELECT SUM(AD.CANTIDADAJUSTE) 
					FROM AJUSTE A INNER JOIN AJUSTEDETALLE AD ON AD.CODAJUSTE = A.CODAJUSTE 
					WHERE A.CODSUCURSAL = PS.CODSUCURSAL 
					AND AD.CODPRODUCTO = PS.CODPRODUCTO 
					AND A.TIPOAJUSTE = 0 
					AND A.FECHAAJUSTE " & desdeFecha & " 
					AND A.FECHAAJUSTE <= @FECHAHASTA), 0) 
					-

					/*TRANSFERENCIA DE SALIDA*/
					ISNULL((SELECT SUM(TD.CANTIDADTRANFERENCIA) 
					FROM TRANFERENCIA T INNER JOIN TRANSFERENCIASDETALLE TD ON TD.CODTRANSFERENCIA = T.CODTRANSFERENCIA 
					WHERE T.CODSUCURSAL = PS.CODSUCURSAL 
					AND TD.CODPRODUCTO = PS.CODPRODUCTO 
					AND T.FECHATRANSFERENCIA " & desdeFecha & " 
					AND T.FECHATRANSFERENCIA <= @FECHAHASTA), 0) 
					+

					/*TRANSFERENCIA DE ENTRADA*/
					ISNULL((SELECT SUM(TD.CANTIDADTRANFERENCIA) 
					FROM TRANFERENCIA T INNER JOIN TRANSFERENCIASDETALLE TD ON TD.CODTRANSFERENCIA = T.CODTRANSFERENCIA 
					WHERE T.SUCURSALDESTINO = PS.CODSUCURSAL 
					AND TD.CODPRODUCTO = PS.CODPRODUCTO 
					AND T.FECHATRANSFERENCIA " & desdeFecha & " 
					AND T.FECHATRANSFERENCIA <= @FECHAHASTA), 0) 
					+

					/*DEVOLUCION DE VENTA*/
					ISNULL((SELECT SUM(DD.CANTIDADDEVUELTA) 
					FROM DEVOLUCION D INNER JOIN DEVOLUCIONDETALLE DD ON DD.CODDEVOLUCION = D.CODDEVOLUCION 
					WHERE D.CODSUCURSAL = PS.CODSUCURSAL 
					AND DD.CODPRODUCTO = PS.CODPRODUCTO 
					AND D.FECHADEVOLUCION " & desdeFecha & " 
					AND D.FECHADEVOLUCION <= @FECHAHASTA), 0) 
					-

					/*DEVOLUCION DE COMPRA*/
					ISNULL((SELECT SUM(DD.CANTIDADDEVUELTA) 
					FROM DEVOLUCIONCOMPRA D INNER JOIN DEVOLUCIONCOMPRADETALLE DD ON DD.CODDEVOLUCION = D.CODDEVOLUCION 
					WHERE D.CODSUCURSAL = PS.CODSUCURSAL 
					AND DD.CODPRODUCTO = PS.CODPRODUCTO 
					AND D.FECHADEVOLUCION " & desdeFecha & " 
					AND D.FECHADEVOLUCION <= @FECHAHASTA), 0) 
					-

					/*ORDEN PRODUCCION*/
					ISNULL((SELECT SUM(OPM.CANTIDAD) 
					FROM ORDENPRODUCCION OP 
					INNER JOIN ORDENPRODUCCIONDETALLE OPD ON OPD.CODORDENPRODUCCION = OP.CODORDENPRODUCCION 
					INNER JOIN ORDENPRODUCCIONMATERIAPRIMA OPM ON OPD.CODORDENPRODUCCION = OPM.CODORDENPRODUCCION 
					AND OPD.CODPRODUCTO = OPM.CODPRODUCTO 
					WHERE OPM.CODSUCURSAL = PS.CODSUCURSAL 
					AND OPM.CODPRODUCTOMATERIAPRIMA = PS.CODPRODUCTO 
					AND OP.FECHAOP " & desdeFecha & " 
					AND OP.FECHAOP <= @FECHAHASTA), 0)
					+

					/*INGRESO DE PRODUCCION*/
					ISNULL((SELECT SUM(IPD.CANTIDAD) 
					FROM PRODUCCIONINGRESOPRODUCTO IP INNER JOIN PRODUCCIONINGRESOPRODUCTODET IPD ON IP.CODINGRESOPROTER = IPD.CODINGRESOPROTER 
					WHERE IP.CODSUCURSAL = PS.CODSUCURSAL 
					AND IPD.CODPRODUCTO = PS.CODPRODUCTO 
					AND IP.FECHACOMPROBANTE " & desdeFecha & " 
					AND IP.FECHACOMPROBANTE <= @FECHAHASTA), 0)
					-

					/*PRODUCCION DE POLLITOS*/
					ISNULL((SELECT SUM(PPD.CANTIDAD) 
					FROM PRODUCCIONPOLLODETALLE PPD INNER JOIN PRODUCCIONPOLLO PP ON PP.CODPRODUCCION = PPD.CODPRODUCCION 
					WHERE PP.CODSUCURSAL = PS.CODSUCURSAL 
					AND PPD.CODPRODUCTO = PS.CODPRODUCTO 
					AND PPD.CODPRODUCTO NOT IN(" & CODPOLLITO & ", " & CODPOLLO & ") 
					AND PPD.FECHA " & desdeFecha & " 
					AND PPD.FECHA <= @FECHAHASTA), 0)
					+

					/*PREPARACION PARA TRANSFERENCIA EN PRODUCCION DE POLLOS*/
					ISNULL((SELECT SUM(TD.CANTIDADTRANFERENCIA) 
					FROM TRANFERENCIA T INNER JOIN TRANSFERENCIASDETALLE TD ON TD.CODTRANSFERENCIA = T.CODTRANSFERENCIA 
					WHERE T.CODSUCURSAL = PS.CODSUCURSAL 
					AND TD.CODPRODUCTO = PS.CODPRODUCTO 
					AND PS.CODPRODUCTO = " & CODPOLLO & " 
					AND T.FECHATRANSFERENCIA " & desdeFecha & " 
					AND T.FECHATRANSFERENCIA <= @FECHAHASTA), 0) 
					-

					/*PREPARACION PARA TRANSFERENCIA EN PRODUCCION DE POLLITOS*/
					ISNULL((SELECT SUM(TD.CANTIDADTRANFERENCIA) 
					FROM TRANFERENCIA T INNER JOIN TRANSFERENCIASDETALLE TD ON TD.CODTRANSFERENCIA = T.CODTRANSFERENCIA 
					WHERE T.CODSUCURSAL = PS.CODSUCURSAL 
					AND PS.CODPRODUCTO = " & CODPOLLITO & " 
					AND TD.CODPRODUCTO = " & CODPOLLO & " 
					AND T.FECHATRANSFERENCIA " & desdeFecha & " 
					AND T.FECHATRANSFERENCIA <= @FECHAHASTA), 0) 
					-

					/*PRODUCCION DEL MATADERO - COMPRA DE PRODUCTOS*/
					ISNULL((SELECT SUM(PMI.PESO) 
					FROM PRODUCCIONMATADERO PM INNER JOIN PRODUCCIONMATADEROINGRESO PMI ON PM.CODPRODUCCION = PMI.CODPRODUCCION 
					INNER JOIN COMPRAS C ON C.CODCOMPRA = PMI.CODCOMPRA 
					WHERE C.CODSUCURSAL = PS.CODSUCURSAL 
					AND PMI.CODPRODUCTO = PS.CODPRODUCTO 
					AND PMI.CODCOMPRA IS NOT NULL 
					AND PM.FECHAPRODUCCION " & desdeFecha & " 
					AND PM.FECHAPRODUCCION <= @FECHAHASTA), 0) 
					- 

					/*PRODUCCION DEL MATADERO - TRANSFERENCIA DE PRODUCTOS*/
					ISNULL((SELECT SUM(PMI.CANTIDAD) 
					FROM PRODUCCIONMATADERO PM INNER JOIN PRODUCCIONMATADEROINGRESO PMI ON PM.CODPRODUCCION = PMI.CODPRODUCCION 
					INNER JOIN TRANFERENCIA TR ON TR.CODTRANSFERENCIA = PMI.CODTRANSFERENCIA 
					WHERE TR.SUCURSALDESTINO = PS.CODSUCURSAL 
					AND PMI.CODPRODUCTO = PS.CODPRODUCTO 
					AND PMI.CODTRANSFERENCIA IS NOT NULL 
					AND PM.FECHAPRODUCCION " & desdeFecha & " 
					AND PM.FECHAPRODUCCION <= @FECHAHASTA), 0) 
					+

					/*PRODUCCION DEL MATADERO - SALIDA*/
					ISNULL((SELECT SUM(PMS.CANTIDAD) 
					FROM PRODUCCIONMATADERO PM INNER JOIN PRODUCCIONMATADEROSALIDA PMS ON PM.CODPRODUCCION = PMS.CODPRODUCCION
					WHERE PM.CODSUCURSAL = PS.CODSUCURSAL 
					AND PMS.CODPRODUCTO = PS.CODPRODUCTO 
					AND PM.FECHAPRODUCCION " & desdeFecha & " 
					AND PM.FECHAPRODUCCION <= @FECHAHASTA), 0) 
					-

					/*ORDEN PRODUCCION*/
					ISNULL((SELECT SUM(OPM.CANTIDAD) 
					FROM ORDENPRODUCCIONDERIVADO OP 
					INNER JOIN ORDENPRODUCCIONDERIVADODETALLE OPD ON OPD.CODORDENPRODUCCION = OP.CODORDENPRODUCCION 
					INNER JOIN ORDENPRODUCCIONDERIVADOMATERIAPRIMA OPM ON OPD.CODORDENPRODUCCION = OPM.CODORDENPRODUCCION 
					AND OPD.CODPRODUCTO = OPM.CODPRODUCTO 
					WHERE OPM.CODSUCURSAL = PS.CODSUCURSAL 
					AND OPM.CODPRODUCTOMATERIAPRIMA = PS.CODPRODUCTO 
					AND OP.FECHAOP " & desdeFecha & " 
					AND OP.FECHAOP <= @FECHAHASTA), 0)
					+

					/*INGRESO DE PRODUCCION*/
					ISNULL((SELECT SUM(IPD.CANTIDAD) 
					FROM PRODUCCIONDERIVADOINGRESOPRODUCTO IP INNER JOIN PRODUCCIONDERIVADOINGRESOPRODUCTODET IPD ON IP.CODINGRESOPROTER = IPD.CODINGRESOPROTER 
					WHERE IP.CODSUCURSAL = PS.CODSUCURSAL 
					AND IPD.CODPRODUCTO = PS.CODPRODUCTO 
					AND IP.FECHACOMPROBANTE " & desdeFecha & " 
					AND IP.FECHACOMPROBANTE <= @FECHAHASTA), 0) 
					AS CANTIDADCALCULADA 

					FROM PRODUCTOSUCURSAL PS INNER JOIN SUCURSAL S ON S.CODSUCURSAL = PS.CODSUCURSAL
					INNER JOIN PRODUCTOS P ON P.CODPRODUCTO = PS.CODPRODUCTO
					WHERE P.CODEMPRESA = @EMPRESA
					AND P.CODPRODUCTO = @CODPRODUCTO "

            ' Nothing for a Long is 0, so a codSucursal of 0 or an omitted one adds no branch
            ' filter and every branch of the product is included.
            If Not codSucursal = Nothing Then
                sql = sql & " AND PS.CODSUCURSAL = " & codSucursal
            End If

            cmd.CommandText = sql

            dr = cmd.ExecuteReader
            Cantidad = 0
            If dr.HasRows = True Then
                While dr.Read
                    ' Sums the per-branch rows. For example, branches computing 10 and -3 return
                    ' 7. With a branch filter there is at most the single matching row.
                    Cantidad += dr.Item("CANTIDADCALCULADA")
                End While
                dr.Close()
                Return Cantidad
            Else
                Return Cantidad
            End If
        Catch ex As Exception
            ' After an error a message box is shown and the sum accumulated so far is returned,
            ' which is 0 if the failure happened before any row was read.
            MsgBox(ex.ToString)
            Return Cantidad
        Finally
            ' Runs even after the Return statements above, so the shared connection is closed on
            ' every path.
            ser.Cerrar(cnn)
        End Try
    End Function

    ''' <summary>
    ''' Returns an open reader over the SISTEMAS row whose CODSISTEMAS equals Codigo_De_Sistemas,
    ''' exposing NUMSISTEMAS, DESSISTEMAS and NROVERSION. The local cmd and cnn shadow the shared
    ''' members, but dr is still the shared one.
    ''' </summary>
    Public Function FechaSistema(ByVal Codigo_De_Sistemas As Long, ByVal CODEMPRESA As Long) As SqlDataReader

        Dim cmd As New SqlCommand
        Dim cnn As New SqlConnection
        ' This sits outside the Try, so an exception while opening reaches the caller instead of
        ' the message box.
        ser.Abrir(cnn)
        Try
            sql = ""

            sql = "SELECT RTRIM(S.NUMSISTEMAS) AS NUMSISTEMAS, RTRIM(S.DESSISTEMAS) AS DESSISTEMAS, S.VERSION AS NROVERSION " & _
                "/*, " & _
                "  CONVERT(DATE,S.FECHAACTUALIZACION,103) AS FECHA, CONVERT(DATETIME,S.FECHAACTUALIZACION,103) AS HORA, " & _
                "S.FECHAACTUALIZACION*/ " & _
                "  FROM SISTEMAS S WHERE " & _
                "S.CODSISTEMAS = " & Codigo_De_Sistemas & " "
            cmd.Connection = cnn
            cmd.CommandText = sql
            ' CloseConnection ties the connection to the reader. The caller must close the
            ' returned reader, because that is what closes cnn on success.
            dr = cmd.ExecuteReader(CommandBehavior.CloseConnection)
        Catch ex As Exception
            MsgBox(ex.ToString)
            ' On failure the connection is closed here and Nothing is returned, so callers must
            ' check for Nothing before reading.
            ser.Cerrar(cnn)
            Return Nothing
        End Try
        Return dr
    End Function

    ''' <summary>
    ''' For each adjustment line selected, it writes into AJUSTEDETALLE.COSTOPROMEDIO the average
    ''' cost in effect at the adjustment date, then recomputes that adjustment's TOTALCOSTOAJUSTE.
    ''' It returns True after all rows and False after an error. Each UPDATE runs as its own
    ''' command, so rows handled before a failure keep their new values.
    ''' </summary>
    Public Function ActualizarCostoPromedioAjustePositivoNegativo(ByVal codUsuario As Long, ByVal codEmpresa As Long, ByVal CODPOLLITO As Long, ByVal CODPOLLO As Long, ByVal condiciones As String) As Boolean
        Dim dt As New DataTable("AJUSTES")
        Dim i As Integer
        Dim CodProducto, CodProductoFor As Long
        Dim desProducto, fechaAjuste, CodAju, comprobante, numAju As String
        Dim codMonedaAjuste, codMonedaProducto As Long
        Dim cotizacion As Decimal
        Try
            sql = ""
            ' Excludes the CODPOLLITO and CODPOLLO products, keeps only products with
            ' ACTUALIZARSTOCK = 1, and keeps adjustments after a fixed cutoff date. condiciones is
            ' appended verbatim, so it must begin with AND. Every "FECHA" inside it becomes
            ' "FECHAAJUSTE", for example "AND A.FECHA >= ..." becomes "AND A.FECHAAJUSTE >= ...".
            ' A text that already says FECHAAJUSTE would turn into FECHAAJUSTEAJUSTE.
            ' CODPRODUCTOFORMULA is the constant 0. Rows are ordered by product, date and
            ' adjustment.
            sql = " DECLARE @CODPOLLO AS NUMERIC(9), " & _
                "               @CODPOLLITO AS NUMERIC(9) " & _
           "       SET	    @CODPOLLITO = " & CODPOLLITO & " " & _
           "       SET	    @CODPOLLO = " & CODPOLLO & " " & _
           "       SELECT A.CODSUCURSAL AS SUCURSAL, AD.CODPRODUCTO AS CODPRODUCTO, RTRIM(P.DESPRODUCTO) AS DESPRODUCTO, " & _
           "       A.FECHAAJUSTE AS FECHA, A.CODAJUSTE, RTRIM(T.NUMTIPOCOMPRO) AS COMPROBANTE, RTRIM(A.NUMAJUSTE) AS NUMAJUSTE, " & _
           "       AD.CANTIDADAJUSTE AS CANTIDADAJUSTEDA, AD.COSTOPROMEDIO AS COSTOAJUSTE, " & _
           "       A.CODMONEDA AS CODMONEDAAJUSTE, P.CODMONEDA AS CODMONEDAPRODUCTO, A.COTIZACION1 AS COTIZACION, " & _
           "/* " & _
           "       (SELECT ISNULL(MAX(PFD.CODPRODUCTO), 0) " & _
           "       FROM PRODUCCIONDERIVADOFORMULA PF INNER JOIN PRODUCCIONDERIVADOFORMULADETALLE PFD ON PFD.CODFORMULA = PF.CODFORMULA " & _
           "       WHERE PF.ESTADO = 1 AND PF.CODPRODUCTO = P.CODPRODUCTO) */ " & _
           "0 AS CODPRODUCTOFORMULA " & _
          "       FROM AJUSTE A INNER JOIN TIPOCOMPROBANTE T ON T.CODCOMPROBANTE = A.CODCOMPROBANTE " & _
          "       INNER JOIN AJUSTEDETALLE AD ON AD.CODAJUSTE = A.CODAJUSTE " & _
          "       INNER JOIN PRODUCTOS P ON P.CODPRODUCTO = AD.CODPRODUCTO " & _
          "       WHERE P.CODPRODUCTO NOT IN (@CODPOLLITO, @CODPOLLO) " & _
          "       AND P.ACTUALIZARSTOCK = 1 " & _
          "       AND A.FECHAAJUSTE > CAST('31/12/2007' AS DATETIME) " & _
          "" & condiciones.Replace("FECHA", "FECHAAJUSTE") & "" & _
          "       ORDER BY P.CODPRODUCTO, A.FECHAAJUSTE, A.CODAJUSTE "

            ser.Abrir(cnn)
            cmd.Connection = cnn
            cmd.CommandText = sql
            cmd.CommandTimeout = 0
            da = New SqlClient.SqlDataAdapter(cmd)
            da.Fill(dt)
            ' All rows are loaded into dt before the loop, so the connection can be closed here
            ' and reopened for each row's updates.
            ser.Cerrar(cnn)

            For i = 0 To dt.Rows.Count - 1
                CodProducto = dt.Rows(i).Item("CODPRODUCTO")
                ' Reset to 0 on every row, so the cost is always looked up for CodProducto itself
                ' and the second branch below is not taken.
                CodProductoFor = 0
                desProducto = dt.Rows(i).Item("DESPRODUCTO")
                ' The date value becomes a string in the current culture's format and is later
                ' parsed inside CAST(... AS DATETIME) by the server. The client culture and the
                ' server's date settings must therefore read it the same way.
                fechaAjuste = dt.Rows(i).Item("FECHA")
                CodAju = dt.Rows(i).Item("CODAJUSTE")
                comprobante = dt.Rows(i).Item("COMPROBANTE")
                numAju = dt.Rows(i).Item("NUMAJUSTE")
                codMonedaAjuste = dt.Rows(i).Item("CODMONEDAAJUSTE")
                codMonedaProducto = dt.Rows(i).Item("CODMONEDAPRODUCTO")
                cotizacion = dt.Rows(i).Item("COTIZACION")

                Dim costo As Decimal

                If CodProductoFor = 0 Then
                    ' When Validar_Tabla gives 0 for COSTOPROMEDIO rows at or before the
                    ' adjustment date, the cost comes from CalcularCostoAnterior instead. The
                    ' trailing "---" starts a SQL line comment, so any text that follows the
                    ' condition on the same line is ignored.
                    If Validar_Tabla("CODPRODUCTO", "COSTOPROMEDIO", "CODPRODUCTO = " & CodProducto & " AND FECHA <= CAST('" & fechaAjuste & "' AS DATETIME) ---", "", "") = 0 Then
                        costo = CalcularCostoAnterior(CodProducto, fechaAjuste, 1, 1D)
                    Else
                        Dim fechaMaxima As String
                        ' Finds the latest COSTOPROMEDIO date on or before the adjustment as style
                        ' 103 text (dd/mm/yyyy). The next call then reads the cost stored at
                        ' exactly that date.
                        fechaMaxima = Descripcion_Tabla("CONVERT(VARCHAR(10), MAX(FECHA), 103)", "COSTOPROMEDIO", "CODPRODUCTO = " & CodProducto & " AND FECHA <= CAST('" & fechaAjuste & "' AS DATETIME) ---", "", 0)
                        costo = Descripcion_Tabla("''), (COSTOPROMEDIO", "COSTOPROMEDIO", "CODPRODUCTO = " & CodProducto & " AND FECHA = CAST('" & fechaMaxima & "' AS DATETIME) ---", "", 0)
                    End If
                Else
                    If Validar_Tabla("CODPRODUCTO", "COSTOPROMEDIO", "CODPRODUCTO = " & CodProductoFor & " AND FECHA <= CAST('" & fechaAjuste & "' AS DATETIME) ---", "", "") = 0 Then
                        costo = CalcularCostoAnterior(CodProductoFor, fechaAjuste, 1, 1D)
                    Else
                        Dim fechaMaxima As String
                        fechaMaxima = Descripcion_Tabla("CONVERT(VARCHAR(10), MAX(FECHA), 103)", "COSTOPROMEDIO", "CODPRODUCTO = " & CodProductoFor & " AND FECHA <= CAST('" & fechaAjuste & "' AS DATETIME) ---", "", 0)
                        costo = Descripcion_Tabla("''), (COSTOPROMEDIO", "COSTOPROMEDIO", "CODPRODUCTO = " & CodProductoFor & " AND FECHA = CAST('" & fechaMaxima & "' AS DATETIME) ---", "", 0)
                    End If
                End If

                Dim costoTexto As String
                ' Turns a comma-decimal formatted number into a SQL literal. For example,
                ' 1234.567891 rounds to 1234.56789, formats as "1.234,56789", drops the dots to
                ' give "1234,56789", and swaps the comma to give "1234.56789". This depends on
                ' formato producing dot grouping and a comma decimal.
                costoTexto = System.Math.Round(costo, 5).ToString(formato)
                costoTexto = costoTexto.Replace(".", "")
                costoTexto = costoTexto.Replace(",", ".")
                ser.Abrir(cnn)
                cmd.Connection = cnn

                sql = ""
                ' Matches on both adjustment and product, so if a product appears on several lines
                ' of the same adjustment, all of them receive this cost.
                sql = " UPDATE AJUSTEDETALLE SET COSTOPROMEDIO = " & costoTexto & "" & _
                "       WHERE CODAJUSTE = " & CodAju & "" & _
                "       AND CODPRODUCTO = " & CodProducto
                cmd.CommandText = sql
                cmd.ExecuteNonQuery()

                sql = ""
                ' Recomputes the header from every line of the adjustment after each line update,
                ' so the last pass for an adjustment leaves the total correct. ROUND(...,0) rounds
                ' to a whole number; for example, 3 × 10.25 = 30.75 is stored as 31.
                sql = " UPDATE AJUSTE " & _
                "       SET TOTALCOSTOAJUSTE = ROUND((SELECT SUM(AD.COSTOPROMEDIO * AD.CANTIDADAJUSTE) FROM AJUSTEDETALLE AD WHERE AD.CODAJUSTE = " & CodAju & "), 0) " & _
                "       WHERE CODAJUSTE = " & CodAju
                cmd.CommandText = sql
                cmd.ExecuteNonQuery()
                ser.Cerrar(cnn)
            Next

            Return True
        Catch ex As Exception
            ' Any error stops the loop. Earlier rows stay updated, and False is returned after the
            ' message.
            MsgBox(ex.ToString)
            Return False
        Finally
            ' Closes the shared connection whether the loop finished or failed partway through a
            ' row.
            ser.Cerrar(cnn)
        End Try
    End Function

End Class
