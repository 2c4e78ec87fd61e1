Imports System.Data.SqlClient
Imports System.Math

#Disable Warning
Partial Public Class Funcion

#Enable Warning

#Region " Declaracion de Datos "

#End Region

#Region "Cambios"

#End Region

#Region "Vistas"

    ''' <summary>
    ''' Recomputes the weighted average cost of produced goods for each product and ingreso date,
    ''' then writes it to PRODUCTOS.COSTOPP and COSTOPROMEDIO. condiciones must be empty or start
    ''' with AND; FECHA in it becomes FECHACOMPROBANTE. CODPOLLITO and CODPOLLO are passed only to
    ''' the stock calculation.
    ''' </summary>
    Public Function ActualizarCostoPromedioIngresoProduccion(codUsuario As Long, codEmpresa As Long, condiciones As String,
                                                             CODPOLLITO As Long, CODPOLLO As Long) As Boolean

        Dim tablaPRODUCTO As New DataTable("INGRESO")

        Try
            sql = ""
            ' Rows are grouped by product and voucher date, and COSTO is the quantity-weighted
            ' mean of the ingreso lines: 4 units at 10 and 6 at 15 give 130 / 10 = 13. CODIGOBARRA
            ' is aliased PRODUCTO and used only in the negative-stock message. Ordering by product
            ' then date lets each date read the COSTOPROMEDIO row written for the product's
            ' previous date in this run.
            sql = " SELECT MAX(IP.CODSUCURSAL) AS CODSUCURSAL, MAX(IP.CODINGRESOPROTER) AS CODINGRESOPROTER, MAX(IPD.CODPRODUCTO) AS CODPRODUCTO, MAX(RTRIM(P.CODIGOBARRA)) AS PRODUCTO, MAX(RTRIM(P.DESPRODUCTO)) AS DESPRODUCTO, " & vbCrLf &
                  "       MAX(IP.FECHACOMPROBANTE) AS FECHA, SUM(IPD.CANTIDAD) AS CANTIDAD, SUM(IPD.CANTIDAD * IPD.COSTO) / SUM(IPD.CANTIDAD) AS COSTO, MAX(IP.CODMONEDA) AS CODMONEDAINGRESO, MAX(P.CODMONEDA) AS CODMONEDAPRODUCTO, MAX(IP.COTIZACION1) AS COTIZACION " & vbCrLf &
                  "       FROM PRODUCCIONINGRESOPRODUCTO IP INNER JOIN PRODUCCIONINGRESOPRODUCTODET IPD ON IP.CODINGRESOPROTER = IPD.CODINGRESOPROTER " & vbCrLf &
                  "       INNER JOIN PRODUCTOS P ON P.CODPRODUCTO = IPD.CODPRODUCTO " & vbCrLf &
                  "       WHERE P.ACTUALIZARSTOCK = 1 " & vbCrLf &
                  condiciones.Replace("FECHA", "FECHACOMPROBANTE") & vbCrLf &
                  "       GROUP BY P.CODPRODUCTO, IP.FECHACOMPROBANTE" & vbCrLf &
                  "       ORDER BY P.CODPRODUCTO, IP.FECHACOMPROBANTE"

            ser.Abrir(cnn)
            cmd.Connection = cnn
            cmd.CommandText = sql
            cmd.CommandTimeout = 0
            da = New SqlClient.SqlDataAdapter(cmd)
            da.Fill(tablaPRODUCTO)

            ser.Cerrar(cnn)

            Dim stock As Decimal, cantidadIngreso As Decimal, costoPromedioAnterior As Decimal, costoPromedioActual As Decimal
            Dim codProducto As Long, desProducto As String, fechaTexto As String
            Dim costoPromedio As String, i As Integer

            ' The four figures are reset on each row, so nothing carries over from the previous
            ' product or date.
            For i = 0 To tablaPRODUCTO.Rows.Count - 1
                stock = 0
                cantidadIngreso = 0
                costoPromedioAnterior = 0
                costoPromedioActual = 0
                codProducto = tablaPRODUCTO.Rows(i)("CODPRODUCTO")
                desProducto = tablaPRODUCTO.Rows(i)("DESPRODUCTO")
                fechaTexto = tablaPRODUCTO.Rows(i)("FECHA")

                'Obtiene el costo anterior
                Dim cant As Long = Validar_Tabla("CODPRODUCTO", "COSTOPROMEDIO", "CODPRODUCTO = " & codProducto & " AND FECHA < CAST('" & fechaTexto & "' AS DATETIME) ---", "", "")
                ' The prior cost is the latest COSTOPROMEDIO strictly before the ingreso date.
                ' When there is none, it comes from CalcularCostoAnterior called with currency 1
                ' and rate 1.
                If cant = 0 Then 'No hay costo promedio hacia atrás
                    costoPromedioAnterior = CalcularCostoAnterior(codProducto, fechaTexto, 1, 1)
                Else
                    Dim fechaMayor As String = Descripcion_Tabla("CONVERT(VARCHAR(10), MAX(FECHA), 103)", "COSTOPROMEDIO", "CODPRODUCTO = " & codProducto & " AND FECHA < CAST('" & fechaTexto & "' AS DATETIME) ---", "", 0)
                    costoPromedioAnterior = Descripcion_Tabla("''), (COSTOPROMEDIO", "COSTOPROMEDIO", "CODPRODUCTO = " & codProducto & " AND FECHA = CAST('" & fechaMayor & "' AS DATETIME) ---", "", 0)
                End If

                'Obtiene el stock antes del ingreso
                stock = CalcularStockAntesFecha(codProducto, fechaTexto, codEmpresa, CODPOLLITO, CODPOLLO, 0)

                ' Negative stock only raises an informational message naming the day before the
                ' ingreso and the product's bar code. Processing continues, and the ingreso cost
                ' is used as is.
                If stock < 0 Then
                    MsgBox("Cantidad negativa encontrada en fecha " & (CDate(fechaTexto).AddDays(-1)).ToShortDateString & vbCrLf & "para el producto " & tablaPRODUCTO.Rows(i)("PRODUCTO").Trim & "", MsgBoxStyle.Information, "Negativos")
                End If

                'Obtiene la cantidad de ingreso
                cantidadIngreso = tablaPRODUCTO.Rows(i)("CANTIDAD")

                'Obtiene el costo de ingreso
                costoPromedioActual = tablaPRODUCTO.Rows(i)("COSTO")

                ' The rule is the same as for purchases. Zero or negative stock takes the ingreso
                ' cost. Positive stock takes (stock × previous cost + quantity × ingreso cost) /
                ' (stock + quantity), rounded to 5 places: 20 at 5 plus 10 at 8 gives 180 / 30 =
                ' 6.
                Select Case stock
                    Case 0
                        costoPromedio = costoPromedioActual.ToString(formato)
                    Case Is < 0
                        costoPromedio = costoPromedioActual.ToString(formato)
                    Case Is > 0
                        costoPromedio = Round(((stock * costoPromedioAnterior) + (cantidadIngreso * costoPromedioActual)) / (stock + cantidadIngreso), 5).ToString(formato)
                End Select

                ' Turns the comma-decimal text from formato into a dot-decimal SQL literal.
                costoPromedio = costoPromedio.Replace(".", "")
                costoPromedio = costoPromedio.Replace(",", ".")

                ' When the product has no COSTOPROMEDIO row at all, a first row is seeded on the
                ' first day of the ingreso's month; an ingreso on 15/03 also writes a row for
                ' 01/03 of that year. CDate reads that text day first only under a day-first
                ' culture. If the ingreso itself falls on the first of the month, the upsert below
                ' finds this row and updates it.
                If Validar_Tabla("CODPRODUCTO", "COSTOPROMEDIO", "CODPRODUCTO = " & codProducto & " ---", "", "") = 0 Then
                    sql = "   INSERT COSTOPROMEDIO (CODPRODUCTO, FECHA, CODSUCURSAL, COSTOPROMEDIO, CODUSUARIO, CODEMPRESA, FECGRA) " & vbCrLf &
                          "   VALUES(" & codProducto & ", '" & CDate("01/" & CDate(fechaTexto).Month & "/" & CDate(fechaTexto).Year).ToShortDateString & "', " & vbCrLf &
                          "   " & tablaPRODUCTO.Rows(i)("CODSUCURSAL") & ", " & costoPromedio & ", " & codUsuario & ", " & codEmpresa & ", GETDATE()) " & vbCrLf
                    ser.Abrir(cnn)
                    cmd.Connection = cnn
                    cmd.CommandText = sql
                    cmd.ExecuteNonQuery()
                    ser.Cerrar(cnn)
                End If

                ser.Abrir(cnn)
                cmd.Connection = cnn
                sql = ""
                ' COSTOPP is overwritten for each date, so it ends with the cost of the latest
                ' processed date.
                sql = " UPDATE PRODUCTOS SET COSTOPP = " & costoPromedio & "   WHERE CODPRODUCTO = " & codProducto
                cmd.CommandText = sql
                cmd.ExecuteNonQuery()

                ' This upsert is keyed by product and date, so reruns update the row rather than
                ' duplicate it.
                sql = " IF EXISTS (SELECT CODPRODUCTO FROM COSTOPROMEDIO " & vbCrLf &
                      " WHERE CODPRODUCTO = " & codProducto & " AND " & vbCrLf &
                      " FECHA = CAST('" & fechaTexto & "' AS DATETIME)) " & vbCrLf &
                      " BEGIN " & vbCrLf &
                      "   UPDATE COSTOPROMEDIO SET COSTOPROMEDIO = " & costoPromedio & vbCrLf &
                      "   WHERE CODPRODUCTO = " & codProducto & " " & vbCrLf &
                      "   AND FECHA = CAST('" & fechaTexto & "' AS DATETIME) " & vbCrLf &
                      " END " & vbCrLf &
                      " ELSE " & vbCrLf &
                      " BEGIN " & vbCrLf &
                      "   INSERT COSTOPROMEDIO (CODPRODUCTO, FECHA, CODSUCURSAL, COSTOPROMEDIO, CODUSUARIO, CODEMPRESA, FECGRA) " & vbCrLf &
                      "   VALUES(" & codProducto & ", '" & fechaTexto & "', " & vbCrLf &
                      "   " & tablaPRODUCTO.Rows(i)("CODSUCURSAL") & ", " & costoPromedio & ", " & codUsuario & ", " & codEmpresa & ", GETDATE()) " & vbCrLf & " END "
                cmd.CommandText = sql
                cmd.ExecuteNonQuery()
                ser.Cerrar(cnn)
            Next

            ' True is returned only after every row is written; writes for earlier rows stay if a
            ' later row throws.
            Return True

        Catch ex As Exception
            MsgBox(ex.ToString)
            Return False
        Finally
            ser.Cerrar(cnn)
        End Try

    End Function
    ''' <summary>
    ''' Gives transfer lines the average cost in force on their date and copies it to the matching
    ''' PRODUCCIONPOLLODETALLE lines; nothing is averaged or recorded in COSTOPROMEDIO here.
    ''' condiciones must be empty or begin with AND; FECHA in it becomes FECHATRANSFERENCIA.
    ''' </summary>
    Public Function ActualizarCostoPromedioTransferenciasBalanceados(codEmpresa As Long, condiciones As String,
                                                                      CODPOLLITO As Long, CODPOLLO As Long) As Boolean

        Dim tablaPRODUCTO As New DataTable("TRANSFERENCIA")

        Try
            sql = ""
            ' The query excludes the CODPOLLITO and CODPOLLO products and any product listed in
            ' PRODUCCIONMATADEROSALIDA. It returns one row per transfer line, ordered by product
            ' and date.
            sql = " SELECT TR.CODTRANSFERENCIA, TR.CODSUCURSAL, TR.FECHATRANSFERENCIA AS FECHA, TR.NUMTRANSFERENCIA, TR.CODTRANSFERENCIA,        TRD.CODPRODUCTO, TRD.CANTIDADTRANFERENCIA AS CANTIDAD, TRD.COSTOPROMEDIO AS COSTO, " & vbCrLf &
                  "       TR.CODMONEDA, TR.COTIZACION1 AS COTIZACION        FROM TRANFERENCIA TR INNER JOIN TRANSFERENCIASDETALLE TRD ON TR.CODTRANSFERENCIA = TRD.CODTRANSFERENCIA " & vbCrLf &
                  "       WHERE TR.CODEMPRESA = " & codEmpresa & vbCrLf & condiciones.Replace("FECHA", "FECHATRANSFERENCIA") &
                  "       AND TRD.CODPRODUCTO NOT IN (" & CODPOLLITO & ", " & CODPOLLO & ")        AND TRD.CODPRODUCTO NOT IN (SELECT CODPRODUCTO FROM PRODUCCIONMATADEROSALIDA)        ORDER BY TRD.CODPRODUCTO, TR.FECHATRANSFERENCIA"

            ser.Abrir(cnn)
            cmd.Connection = cnn
            cmd.CommandText = sql
            cmd.CommandTimeout = 0
            da = New SqlClient.SqlDataAdapter(cmd)
            da.Fill(tablaPRODUCTO)

            ser.Cerrar(cnn)

            Dim i As Integer, codProducto As Long
            Dim fechaTexto As String
            Dim codTransferencia As Long
            Dim costoPromedioActual As Decimal, costoPromedioTexto As String
            For i = 0 To tablaPRODUCTO.Rows.Count - 1
                codProducto = tablaPRODUCTO.Rows(i)("CODPRODUCTO")
                fechaTexto = tablaPRODUCTO.Rows(i)("FECHA")

                'Obtiene el costo anterior
                Dim cant As Long = Validar_Tabla("CODPRODUCTO", "COSTOPROMEDIO", "CODPRODUCTO = " & codProducto & " AND FECHA <= CAST('" & fechaTexto & "' AS DATETIME) ---", "", "")
                If cant = 0 Then 'No hay costo promedio hacia atrás
                    costoPromedioActual = CalcularCostoAnterior(codProducto, fechaTexto, 1, 1)
                    If costoPromedioActual = 0 Then
                        Dim fechaMenor As String = Descripcion_Tabla("CONVERT(VARCHAR(10), MIN(FECHA), 103)", "COSTOPROMEDIO", "CODPRODUCTO = " & codProducto & " AND FECHA >= CAST('" & fechaTexto & "' AS DATETIME) ---", "", 0)
                        costoPromedioActual = Descripcion_Tabla("''), (COSTOPROMEDIO", "COSTOPROMEDIO", "CODPRODUCTO = " & codProducto & " AND FECHA = CAST('" & fechaMenor & "' AS DATETIME) ---", "", 0)
                    End If
                Else
                    Dim fechaMayor As String = Descripcion_Tabla("CONVERT(VARCHAR(10), MAX(FECHA), 103)", "COSTOPROMEDIO", "CODPRODUCTO = " & codProducto & " AND FECHA <= CAST('" & fechaTexto & "' AS DATETIME) ---", "", 0)
                    costoPromedioActual = Descripcion_Tabla("''), (COSTOPROMEDIO", "COSTOPROMEDIO", "CODPRODUCTO = " & codProducto & " AND FECHA = CAST('" & fechaMayor & "' AS DATETIME) ---", "", 0)
                End If
                codTransferencia = tablaPRODUCTO.Rows(i)("CODTRANSFERENCIA")


                ' Converts the formatted cost into a dot-decimal literal for the updates.
                costoPromedioTexto = costoPromedioActual.ToString(formato)
                costoPromedioTexto = costoPromedioTexto.Replace(".", "")
                costoPromedioTexto = costoPromedioTexto.Replace(",", ".")

                ser.Abrir(cnn)
                cmd.Connection = cnn
                sql = ""
                ' The update matches by transfer and product, so every line of that product in the
                ' transfer receives the same cost.
                sql = " UPDATE TRANSFERENCIASDETALLE SET COSTOPROMEDIO = " & costoPromedioTexto & vbCrLf &
                      "       WHERE CODTRANSFERENCIA = " & codTransferencia & vbCrLf &
                      "       AND CODPRODUCTO = " & codProducto

                cmd.CommandText = sql
                cmd.ExecuteNonQuery()

                sql = ""
                ' PRODUCCIONPOLLODETALLE lines that carry this transfer code and product get the
                ' same value as the transfer line.
                sql = " UPDATE PRODUCCIONPOLLODETALLE SET COSTO = " & costoPromedioTexto & vbCrLf &
                      "       WHERE CODTRANSFERENCIA = " & codTransferencia & vbCrLf &
                      "       AND CODPRODUCTO = " & codProducto

                cmd.CommandText = sql
                cmd.ExecuteNonQuery()

                ser.Cerrar(cnn)
            Next

            Return True

        Catch ex As Exception
            MsgBox(ex.ToString)
            Return False
        Finally
            ser.Cerrar(cnn)
        End Try

    End Function

#End Region
End Class
