Imports BD.MySQL
Imports System.Data.SqlClient
Imports BD
Imports System.Data
Imports System.Math
Imports System.String
Partial Public Class Funcion
#Region "ACTUALIZAR COSTO VENTAS"

    ''' <summary>
    ''' Stamps each sale line with the average cost in force on the sale's date, and does the same
    ''' for transfer lines of that product on that date. Only sales with ESTADO = 0 are selected.
    ''' condiciones is attached directly after the company number, so it must be empty or begin with
    ''' a space and AND; FECHA in it becomes FECHAVENTA.
    ''' </summary>
    Function ActualizarCostoVenta(ByVal codUsuario As Long, ByVal codEmpresa As Long, ByVal condiciones As String, ByVal CODPOLLITO As Long, ByVal CODPOLLO As Long) As Boolean
        Dim _Tabla As New DataTable("PRODUCTOS")
        Dim I As Integer
        Dim Costo As String
        Dim CostoPromedio As Decimal
        Try
            sql = ""
            ' One row per product and sale date, with the total quantity. The inner joins to
            ' SUCURSAL, FAMILIA, LINEA and RUBRO keep only sales whose branch and product have
            ' those rows, and their aliases are available to condiciones.
            sql = " SELECT MAX(V.FECHAVENTA) AS FECHA, MAX(VD.CODPRODUCTO) AS PRODUCTO, " _
                & " MAX(V.CODSUCURSAL) AS SUCURSAL, SUM(VD.CANTIDADVENTA) AS CANTIDAD " _
                & " FROM VENTAS V INNER JOIN SUCURSAL S ON S.CODSUCURSAL = V.CODSUCURSAL " _
                & " INNER JOIN VENTASDETALLE VD ON VD.CODVENTA = V.CODVENTA " _
                & " INNER JOIN PRODUCTOS P ON P.CODPRODUCTO = VD.CODPRODUCTO " _
                & " INNER JOIN FAMILIA F ON F.CODFAMILIA = P.CODFAMILIA " _
                & " INNER JOIN LINEA L ON L.CODLINEA = P.CODLINEA " _
                & " INNER JOIN RUBRO R ON R.CODRUBRO = P.CODRUBRO " _
                & " WHERE V.CODEMPRESA = " & codEmpresa & condiciones.Replace("FECHA", "FECHAVENTA") & " AND V.ESTADO = 0 " _
                & " GROUP BY VD.CODPRODUCTO, V.FECHAVENTA " _
                & " ORDER BY PRODUCTO, FECHA "

            ser.Abrir(cnn)
            cmd.Connection = cnn
            cmd.CommandText = sql
            cmd.CommandTimeout = 0
            da = New SqlDataAdapter(cmd)
            da.Fill(_Tabla)
            ' The whole selection is loaded before any update runs, so the updates do not change
            ' the rows being walked.
            ser.Cerrar(cnn)

            ' Both cost variables are reset for each row before the lookup.
            For I = 0 To _Tabla.Rows.Count - 1 Step 1
                CostoPromedio = 0
                Costo = "0"

                ' The cost is the latest COSTOPROMEDIO on or before the sale date (<=, so a
                ' same-day entry written by the purchase or ingreso recompute counts). When there
                ' is none, CalcularCostoAnterior is used.
                If Validar_Tabla("CODPRODUCTO", "COSTOPROMEDIO", _
                                "CODPRODUCTO = " & _Tabla.Rows(I).Item("PRODUCTO") & " AND " _
                                & "FECHA <= CAST('" & _Tabla.Rows(I).Item("FECHA") & "' AS DATETIME) ---", "", "") = 0 Then
                    CostoPromedio = CalcularCostoAnterior(_Tabla.Rows(I).Item("PRODUCTO"), _Tabla.Rows(I).Item("FECHA"), 1, 1)
                Else
                    Dim Fecha_Max As String = Descripcion_Tabla("CONVERT(VARCHAR(10), MAX(FECHA), 103)", "COSTOPROMEDIO", _
                                            "CODPRODUCTO = " & _Tabla.Rows(I).Item("PRODUCTO") & " AND " _
                                            & "FECHA <= CAST('" & _Tabla.Rows(I).Item("FECHA") & "' AS DATETIME) ---", "", 0)
                    CostoPromedio = Descripcion_Tabla("''), (COSTOPROMEDIO", "COSTOPROMEDIO", _
                                            "CODPRODUCTO = " & _Tabla.Rows(I).Item("PRODUCTO") & " AND " _
                                            & "FECHA = CAST('" & Fecha_Max & "' AS DATETIME) ---", "", 0)
                End If

                ' A non-zero cost is written as found; a zero cost goes to the Else branch, which
                ' looks for a later recorded cost instead.
                If CostoPromedio <> 0 Then
                    Costo = CostoPromedio.ToString(formato)
                    Costo = Costo.Replace(".", "")
                    Costo = Costo.Replace(",", ".")
                    'ACTUALIZAR COSITO DE VENTA
                    ser.Abrir(cnn)
                    cmd.Connection = cnn
                    ' COSTOPROMEDIO and COSTOULTIMO get the same value. The subquery matches sales
                    ' by date alone, so every sale line of this product on that date gets this
                    ' cost.
                    sql = " UPDATE VENTASDETALLE SET COSTOPROMEDIO = " & Costo & ", " _
                        & " COSTOULTIMO = " & Costo & " " _
                        & " WHERE CODPRODUCTO = " & _Tabla.Rows(I).Item("PRODUCTO") & " AND CODVENTA IN (SELECT CODVENTA FROM VENTAS WHERE FECHAVENTA = CAST('" & _Tabla.Rows(I).Item("FECHA") & "' AS DATETIME)) "
                    cmd.CommandText = sql
                    cmd.ExecuteNonQuery()

                    'ACTUALIZAR COSTO DE TRASNFERENCIAS
                    sql = " UPDATE TRANSFERENCIASDETALLE SET COSTOPROMEDIO = " & Costo & ", " _
                        & " COSTOULTIMO = " & Costo & " " _
                        & " WHERE CODPRODUCTO = " & _Tabla.Rows(I).Item("PRODUCTO") & " AND CODTRANSFERENCIA IN (SELECT CODTRANSFERENCIA FROM TRANFERENCIA WHERE FECHATRANSFERENCIA = CAST('" & _Tabla.Rows(I).Item("FECHA") & "' AS DATETIME)) "
                    ' Transfer lines of this product dated the same day receive the same cost,
                    ' matched through TRANFERENCIA by date.
                    cmd.CommandText = sql
                    cmd.ExecuteNonQuery()
                    ser.Cerrar(cnn)
                Else
                    ' For a zero cost, the earliest COSTOPROMEDIO on or after the sale date is
                    ' used, so a sale dated before any recorded cost still gets the first known
                    ' one.
                    Dim Fecha_Min As String = Descripcion_Tabla("CONVERT(VARCHAR(10), MIN(FECHA), 103)", "COSTOPROMEDIO", _
                                            "CODPRODUCTO = " & _Tabla.Rows(I).Item("PRODUCTO") & " AND " _
                                            & "FECHA >= CAST('" & _Tabla.Rows(I).Item("FECHA") & "' AS DATETIME) ---", "", 0)
                    CostoPromedio = Descripcion_Tabla("''), (COSTOPROMEDIO", "COSTOPROMEDIO", _
                                            "CODPRODUCTO = " & _Tabla.Rows(I).Item("PRODUCTO") & " AND " _
                                            & "FECHA = CAST('" & Fecha_Min & "' AS DATETIME) ---", "", 0)
                    Costo = CostoPromedio.ToString(formato)
                    Costo = Costo.Replace(".", "")
                    Costo = Costo.Replace(",", ".")
                    ser.Abrir(cnn)
                    cmd.Connection = cnn
                    ' These are the same two updates as in the non-zero branch, using the fallback
                    ' cost.
                    sql = " UPDATE VENTASDETALLE SET COSTOPROMEDIO = " & Costo & ", " _
                        & " COSTOULTIMO = " & Costo & " " _
                        & " WHERE CODPRODUCTO = " & _Tabla.Rows(I).Item("PRODUCTO") & " AND CODVENTA IN (SELECT CODVENTA FROM VENTAS WHERE FECHAVENTA = CAST('" & _Tabla.Rows(I).Item("FECHA") & "' AS DATETIME)) "
                    cmd.CommandText = sql
                    cmd.ExecuteNonQuery()

                    'ACTUALIZAR COSTO DE TRASNFERENCIAS
                    sql = " UPDATE TRANSFERENCIASDETALLE SET COSTOPROMEDIO = " & Costo & ", " _
                        & " COSTOULTIMO = " & Costo & " " _
                        & " WHERE CODPRODUCTO = " & _Tabla.Rows(I).Item("PRODUCTO") & " AND CODTRANSFERENCIA IN (SELECT CODTRANSFERENCIA FROM TRANFERENCIA WHERE FECHATRANSFERENCIA = CAST('" & _Tabla.Rows(I).Item("FECHA") & "' AS DATETIME)) "
                    cmd.CommandText = sql
                    cmd.ExecuteNonQuery()
                    ser.Cerrar(cnn)
                End If
            Next
            ' True is returned only when every row is written; updates for earlier rows remain if
            ' a later one fails.
            Return True
        Catch ex As Exception
            MsgBox(ex.ToString)
            Return False
        Finally
            ser.Cerrar(cnn)
        End Try
    End Function

#End Region
#Region "ACTUALIZAR COSTO DEVOLUCIONES"

    ''' <summary>
    ''' Follows the same procedure as ActualizarCostoVenta, for customer returns: each return line
    ''' gets the average cost in force on its date, or the earliest later cost when that is zero.
    ''' condiciones must be empty or begin with a space and AND; FECHA in it becomes
    ''' FECHADEVOLUCION. No ESTADO filter is applied, and no transfer lines are touched.
    ''' </summary>
    Function ActualizarCostoDevolucionVenta(ByVal codUsuario As Long, ByVal codEmpresa As Long, ByVal condiciones As String, ByVal CODPOLLITO As Long, ByVal CODPOLLO As Long) As Boolean
        Dim _Tabla As New DataTable("PRODUCTOS")
        Dim I As Integer
        Dim Costo As String
        Dim CostoPromedio As Decimal
        Try
            sql = ""
            sql = " SELECT MAX(D.FECHADEVOLUCION) AS FECHA, MAX(DD.CODPRODUCTO) AS PRODUCTO, " _
                & " MAX(D.CODSUCURSAL) AS SUCURSAL, SUM(DD.CANTIDADDEVUELTA) AS CANTIDAD " _
                & " FROM DEVOLUCION D INNER JOIN SUCURSAL S ON S.CODSUCURSAL = D.CODSUCURSAL " _
                & " INNER JOIN DEVOLUCIONDETALLE DD ON DD.CODDEVOLUCION = D.CODDEVOLUCION " _
                & " INNER JOIN PRODUCTOS P ON P.CODPRODUCTO = DD.CODPRODUCTO " _
                & " INNER JOIN FAMILIA F ON F.CODFAMILIA = P.CODFAMILIA " _
                & " INNER JOIN LINEA L ON L.CODLINEA = P.CODLINEA " _
                & " INNER JOIN RUBRO R ON R.CODRUBRO = P.CODRUBRO " _
                & " WHERE D.CODEMPRESA = " & codEmpresa & condiciones.Replace("FECHA", "FECHADEVOLUCION") _
                & " GROUP BY DD.CODPRODUCTO, D.FECHADEVOLUCION " _
                & " ORDER BY PRODUCTO, FECHA "

            ser.Abrir(cnn)
            cmd.Connection = cnn
            cmd.CommandText = sql
            cmd.CommandTimeout = 0
            da = New SqlDataAdapter(cmd)
            da.Fill(_Tabla)
            ser.Cerrar(cnn)

            For I = 0 To _Tabla.Rows.Count - 1 Step 1
                CostoPromedio = 0
                Costo = "0"

                ' The cost is the latest COSTOPROMEDIO on or before the return date, or
                ' CalcularCostoAnterior when there is none.
                If Validar_Tabla("CODPRODUCTO", "COSTOPROMEDIO", _
                                "CODPRODUCTO = " & _Tabla.Rows(I).Item("PRODUCTO") & " AND " _
                                & "FECHA <= CAST('" & _Tabla.Rows(I).Item("FECHA") & "' AS DATETIME) ---", "", "") = 0 Then
                    CostoPromedio = CalcularCostoAnterior(_Tabla.Rows(I).Item("PRODUCTO"), _Tabla.Rows(I).Item("FECHA"), 1, 1)
                Else
                    Dim Fecha_Max As String = Descripcion_Tabla("CONVERT(VARCHAR(10), MAX(FECHA), 103)", "COSTOPROMEDIO", _
                                            "CODPRODUCTO = " & _Tabla.Rows(I).Item("PRODUCTO") & " AND " _
                                            & "FECHA <= CAST('" & _Tabla.Rows(I).Item("FECHA") & "' AS DATETIME) ---", "", 0)
                    CostoPromedio = Descripcion_Tabla("''), (COSTOPROMEDIO", "COSTOPROMEDIO", _
                                            "CODPRODUCTO = " & _Tabla.Rows(I).Item("PRODUCTO") & " AND " _
                                            & "FECHA = CAST('" & Fecha_Max & "' AS DATETIME) ---", "", 0)
                End If

                If CostoPromedio <> 0 Then
                    Costo = CostoPromedio.ToString(formato)
                    Costo = Costo.Replace(".", "")
                    Costo = Costo.Replace(",", ".")
                    'ACTUALIZAR COSITO DE VENTA
                    ser.Abrir(cnn)
                    cmd.Connection = cnn
                    ' Returns are matched by date alone, so every return line of this product on
                    ' that date gets the cost in both columns.
                    sql = " UPDATE DEVOLUCIONDETALLE SET COSTOPROMEDIO = " & Costo & ", " _
                        & " COSTOULTIMO = " & Costo & " " _
                        & " WHERE CODPRODUCTO = " & _Tabla.Rows(I).Item("PRODUCTO") & " AND CODDEVOLUCION IN (SELECT CODDEVOLUCION FROM DEVOLUCION WHERE FECHADEVOLUCION = CAST('" & _Tabla.Rows(I).Item("FECHA") & "' AS DATETIME)) "
                    cmd.CommandText = sql
                    cmd.ExecuteNonQuery()

                    ser.Cerrar(cnn)
                Else
                    ' For a zero cost, falls back to the earliest COSTOPROMEDIO on or after the
                    ' return date.
                    Dim Fecha_Min As String = Descripcion_Tabla("CONVERT(VARCHAR(10), MIN(FECHA), 103)", "COSTOPROMEDIO", _
                                            "CODPRODUCTO = " & _Tabla.Rows(I).Item("PRODUCTO") & " AND " _
                                            & "FECHA >= CAST('" & _Tabla.Rows(I).Item("FECHA") & "' AS DATETIME) ---", "", 0)
                    CostoPromedio = Descripcion_Tabla("''), (COSTOPROMEDIO", "COSTOPROMEDIO", _
                                            "CODPRODUCTO = " & _Tabla.Rows(I).Item("PRODUCTO") & " AND " _
                                            & "FECHA = CAST('" & Fecha_Min & "' AS DATETIME) ---", "", 0)
                    Costo = CostoPromedio.ToString(formato)
                    Costo = Costo.Replace(".", "")
                    Costo = Costo.Replace(",", ".")

                    ser.Abrir(cnn)
                    cmd.Connection = cnn
                    sql = " UPDATE DEVOLUCIONDETALLE SET COSTOPROMEDIO = " & Costo & ", " _
                        & " COSTOULTIMO = " & Costo & " " _
                        & " WHERE CODPRODUCTO = " & _Tabla.Rows(I).Item("PRODUCTO") & " AND CODDEVOLUCION IN (SELECT CODDEVOLUCION FROM DEVOLUCION WHERE FECHADEVOLUCION = CAST('" & _Tabla.Rows(I).Item("FECHA") & "' AS DATETIME)) "
                    cmd.CommandText = sql
                    cmd.ExecuteNonQuery()
                    ser.Cerrar(cnn)
                End If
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
#Region "ELIMINAR COSTO PROMEDIO"

    ''' <summary>
    ''' Deletes the company's COSTOPROMEDIO history. condiciones is appended unchanged, so it is
    ''' written against COSTOPROMEDIO's own columns (FECHA stays FECHA) and must begin with a space;
    ''' an empty string deletes every row of the company. Afterwards, a recompute's lookup for a
    ''' date only finds rows left before it, and with none it falls back to CalcularCostoAnterior.
    ''' </summary>
    Function EliminarCostoPromedio(ByVal codEmpresa As Long, ByVal condiciones As String) As Boolean
        Try
            sql = ""
            sql = "DELETE FROM COSTOPROMEDIO " _
                & "WHERE CODEMPRESA = " & codEmpresa & condiciones
            ser.Abrir(cnn)
            cmd.Connection = cnn
            cmd.CommandText = sql
            cmd.ExecuteNonQuery()
            ser.Cerrar(cnn)
            Return True
        Catch ex As Exception
            MsgBox(ex.ToString)
            Return False
        Finally
            ser.Cerrar(cnn)
        End Try
    End Function

#End Region

#Region "COSTO PROMEDIO AJUSTES INICIAL"

    ''' <summary>
    ''' Seeds the cost history from TIPOAJUSTE = 1 adjustments dated up to the fixed cutoff in the
    ''' query. Each line with a non-zero cost becomes the product's COSTOPP and its COSTOPROMEDIO
    ''' row for the adjustment date, without any averaging. The purchase and ingreso recomputes read
    ''' these rows as the earlier cost. condiciones must be empty or begin with AND; FECHA in it
    ''' becomes FECHAAJUSTE.
    ''' </summary>
    Function ActualizarCostoPromedioAjusteInicial(ByVal codUsuario As Long, ByVal codEmpresa As Long, ByVal CODPOLLITO As Long, ByVal CODPOLLO As Long, ByVal condiciones As String) As Boolean
        Dim _Tabla As New DataTable("AJUSTES")
        Dim I As Integer
        Dim CodProducto, CodMonedaAjuste, CodMonedaProducto As Long
        Dim DesProducto, Fecha, CodAjuste, Comprobante, Nro As String, Cantidad, CostoAjuste As Decimal
        Dim Costo As String
        Dim Cotizacion As Decimal

        Try
            sql = ""
            ' Rows are per adjustment line, ordered by product, date and CODAJUSTE. With several
            ' lines for one product and date, the upsert keeps the cost of the last one, which is
            ' the highest CODAJUSTE. Products are filtered by P.CODEMPRESA through the bound
            ' @CODEMPRESA.
            sql = " DECLARE @CODPOLLO AS NUMERIC(9), " & vbCrLf _
                & "               @CODPOLLITO AS NUMERIC(9) " & vbCrLf _
                & "       SET" & vbTab & "    @CODPOLLITO = " & CODPOLLITO & " " & vbCrLf _
                & "       SET" & vbTab & "    @CODPOLLO = " & CODPOLLO & " " & vbCrLf _
                & "       SELECT A.CODSUCURSAL AS SUCURSAL, AD.CODPRODUCTO AS CODPRODUCTO, RTRIM(P.DESPRODUCTO) AS DESPRODUCTO, " & vbCrLf _
                & "       A.FECHAAJUSTE AS FECHA, A.CODAJUSTE, RTRIM(T.NUMTIPOCOMPRO) AS COMPROBANTE, RTRIM(A.NUMAJUSTE) AS NUMAJUSTE, " & vbCrLf _
                & "       AD.CANTIDADAJUSTE AS CANTIDADAJUSTEDA, AD.COSTOPROMEDIO AS COSTOAJUSTE, " & vbCrLf _
                & "       A.CODMONEDA AS CODMONEDAAJUSTE, P.CODMONEDA AS CODMONEDAPRODUCTO, A.COTIZACION1 AS COTIZACION " & vbCrLf _
                & "       FROM AJUSTE A INNER JOIN TIPOCOMPROBANTE T ON T.CODCOMPROBANTE = A.CODCOMPROBANTE " & vbCrLf _
                & "       INNER JOIN AJUSTEDETALLE AD ON AD.CODAJUSTE = A.CODAJUSTE " & vbCrLf _
                & "       INNER JOIN PRODUCTOS P ON P.CODPRODUCTO = AD.CODPRODUCTO " & vbCrLf _
                & "       WHERE A.TIPOAJUSTE = 1 AND P.CODPRODUCTO NOT IN (@CODPOLLITO, @CODPOLLO) " & vbCrLf _
                & "       AND P.ACTUALIZARSTOCK = 1 " & vbCrLf _
                & "       AND A.FECHAAJUSTE <= CAST('31/12/2007' AS DATETIME) " & vbCrLf _
                & "       AND P.CODEMPRESA = @CODEMPRESA " & condiciones.Replace("FECHA", "FECHAAJUSTE") & vbCrLf _
                & "       ORDER BY P.CODPRODUCTO, A.FECHAAJUSTE, A.CODAJUSTE "

            ser.Abrir(cnn)
            ' A new command is created because the query text refers to @CODEMPRESA, which this
            ' command binds.
            cmd = New SqlCommand
            cmd.Parameters.AddWithValue("@CODEMPRESA", codEmpresa)
            cmd.Connection = cnn
            cmd.CommandText = sql
            cmd.CommandTimeout = 0
            da = New SqlDataAdapter(cmd)
            da.Fill(_Tabla)
            ser.Cerrar(cnn)

            For I = 0 To _Tabla.Rows.Count - 1 Step 1
                CodProducto = _Tabla.Rows(I).Item("CODPRODUCTO")
                DesProducto = _Tabla.Rows(I).Item("DESPRODUCTO")
                Fecha = _Tabla.Rows(I).Item("FECHA")
                CodAjuste = _Tabla.Rows(I).Item("CODAJUSTE")
                Comprobante = _Tabla.Rows(I).Item("COMPROBANTE")
                Nro = _Tabla.Rows(I).Item("NUMAJUSTE")
                CodMonedaAjuste = _Tabla.Rows(I).Item("CODMONEDAAJUSTE")
                CodMonedaProducto = _Tabla.Rows(I).Item("CODMONEDAPRODUCTO")
                Cotizacion = _Tabla.Rows(I).Item("COTIZACION")
                Cantidad = _Tabla.Rows(I).Item("CANTIDADAJUSTEDA")
                CostoAjuste = _Tabla.Rows(I).Item("COSTOAJUSTE")
                ' The cost is rounded to 5 places and turned into a dot-decimal literal before the
                ' zero check, but it is used only inside it.
                Costo = Round(CostoAjuste, 5).ToString(formato)
                Costo = Costo.Replace(".", "")
                Costo = Costo.Replace(",", ".")
                ' Lines with a zero cost are skipped entirely, leaving COSTOPP and COSTOPROMEDIO
                ' as they were.
                If CostoAjuste <> 0 Then
                    'ACTUALIZAR COSTO PROMEDIO DE PRODUCTO
                    ser.Abrir(cnn)
                    cmd.Connection = cnn
                    sql = ""
                    sql = " UPDATE PRODUCTOS SET COSTOPP = " & Costo & "        WHERE CODPRODUCTO = " & CodProducto
                    cmd.CommandText = sql
                    cmd.ExecuteNonQuery()


                    'ACTUALIZAR O INSERTAR COSTO PROMEDIO
                    sql = " IF EXISTS (SELECT CODPRODUCTO FROM COSTOPROMEDIO " & vbCrLf _
                        & " WHERE CODPRODUCTO = " & CodProducto & " AND " & vbCrLf _
                        & " FECHA = CAST('" & Fecha & "' AS DATETIME)) " & vbCrLf _
                        & " BEGIN " & vbCrLf _
                        & "   UPDATE COSTOPROMEDIO SET COSTOPROMEDIO = " & Costo & " " & vbCrLf _
                        & "   WHERE CODPRODUCTO = " & CodProducto & " " & vbCrLf _
                        & "   AND FECHA = CAST('" & Fecha & "' AS DATETIME) " & vbCrLf _
                        & " END " & vbCrLf _
                        & " ELSE " & vbCrLf _
                        & " BEGIN " & vbCrLf _
                        & "   INSERT COSTOPROMEDIO (CODPRODUCTO, FECHA, CODSUCURSAL, COSTOPROMEDIO, CODUSUARIO, CODEMPRESA, FECGRA) " & vbCrLf _
                        & "   VALUES(" & CodProducto & ", '" & Fecha & "', " & vbCrLf _
                        & "   " & _Tabla.Rows(I).Item("SUCURSAL") & ", " & Costo & ", " & codUsuario & ", " & codEmpresa & ", GETDATE()) " & vbCrLf _
                        & " END "
                    ' This upsert is keyed by product and adjustment date, so a later line for the
                    ' same product and date overwrites the earlier one.
                    cmd.CommandText = sql
                    cmd.ExecuteNonQuery()

                    ser.Cerrar(cnn)
                End If
            Next

            ' True is returned only after every row is processed; on an exception the Catch shows
            ' the error and returns False.
            Return True
        Catch ex As Exception
            MsgBox(ex.ToString)
            Return False
        Finally
            ' Runs on both paths, so ser.Cerrar is reached even after a failed statement.
            ser.Cerrar(cnn)
        End Try
    End Function

#End Region

End Class
