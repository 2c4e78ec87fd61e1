' Records and checks cash-register openings and closings in SQL Server. A closing writes one
' CAJACIERRE header and one CAJASALDO row per row of the caller's table, then an audit entry, all
' inside one transaction that commits only if every step succeeds. An opening writes one
' APERTURACAJA row plus its audit entry the same way. The opening code that AbrirCaja returns is
' stored in CAJACIERRE.CODAPERTURA by RealizarCierreAPERTURA, and GetCajasAbiertas,
' AperturaCerrada and the Verificar methods match on it. The check methods return Boolean or
' DataTable results, while the reader methods leave their connection open for the caller.
Imports System.Data.SqlClient

''' <summary>
''' These fields are shared by all methods. The reader-returning methods open cnn for the reader
''' they hand back; closing the reader closes it.
''' </summary>
Public Class CierreCaja
    ''' <summary>
    ''' Most methods get their connection from Abrir and release it with Cerrar. GetCajasAbiertas
    ''' and AbrirCaja instead create their own BD.ABD and call Close directly.
    ''' </summary>
    Dim ser As New BD.ABD
    ''' <summary>
    ''' Used only for MaximoMas1 to get the next closing number. sentFuncion is a separate instance
    ''' used for descriptions and scalar queries.
    ''' </summary>
    Dim max As New Funcion.Funcion
    Dim sentFuncion As New Funcion.Funcion
    Dim auditoria As New SentAuditoria.Auditoria
    Dim sql As String
    ''' <summary>
    ''' Each method reassigns sql, cnn and myTrans, so one instance should run only one call at a
    ''' time.
    ''' </summary>
    Dim myTrans As SqlTransaction
    ''' <summary>
    ''' Only AbrirCaja uses this field. The other methods declare a local cmd that hides it.
    ''' </summary>
    Dim cmd As SqlCommand
    Dim cnn As SqlClient.SqlConnection
    ''' <summary>
    ''' These four fields keep the values of the last dtSaldo row after the loop, and the audit call
    ''' reads them. With an empty dtSaldo they keep whatever an earlier call left, or Nothing on a
    ''' fresh instance. AbrirCaja and EliminarCierre also pass them along as they stand.
    ''' </summary>
    Dim cotizacion1 As String
    Dim cotizacion2 As String
    Dim importe As String
    Dim moneda As String
    Dim i As Int32
    ''' <summary>
    ''' Returns True only after commit. On any failure it returns False, and every path closes the
    ''' connection in Finally. fechaCierre must be text that SQL Server can convert to DATETIME.
    ''' </summary>
    Public Function RealizarCierre(numCaja As Long, codCobrador As Long, codUsuario As Long, codEmpresa As Long, fechaCierre As String, dtSaldo As DataTable, codsucursal As Long) As Boolean
        Dim cmd As New SqlClient.SqlCommand
        Dim numCierreCaja As Long
        cnn = ser.Abrir
        ' MaximoMas1 reads CAJACIERRE on the open connection before the transaction begins. A
        ' result of 0 is turned into closing number 1.
        numCierreCaja = max.MaximoMas1("NUMCIERRE", "CAJACIERRE", cnn)
        If numCierreCaja = 0 Then
            numCierreCaja = 1
        End If

        ' The transaction is named so that the Rollback in the Catch can name it. The command must
        ' carry it, or SqlClient rejects commands on a connection with a pending transaction.
        myTrans = cnn.BeginTransaction(IsolationLevel.ReadCommitted, "CierreCaja")
        cmd.Connection = cnn
        cmd.Transaction = myTrans

        Try
            sql = ""
            ' @ULTIMAFECHA is the FECCIERRE of the highest NUMCIERRE for this register and
            ' company, passed through style 103 (dd/mm/yyyy) text before landing in a DATETIME.
            ' When no earlier closing exists it stays NULL, so FECAPERTURA becomes the closing
            ' date itself.
            sql = "DECLARE @ULTIMAFECHA AS DATETIME " &
                  "SET @ULTIMAFECHA = " &
                  "(SELECT CONVERT(VARCHAR(10), CC.FECCIERRE, 103) " &
                  "FROM CAJACIERRE CC " &
                  "WHERE CC.NUMCIERRE = " &
                      "(SELECT MAX(CCI.NUMCIERRE) " &
                      "FROM CAJACIERRE CCI " &
                      "WHERE CCI.NUMCAJA = " & numCaja &
                      " AND CCI.CODEMPRESA = " & codEmpresa & "))" &
                  "INSERT INTO CAJACIERRE(NUMCIERRE, NUMCAJA, CODUSUARIO, " &
                  "CODEMPRESA, CODCOBRADOR, FECAPERTURA, FECCIERRE, FECGRA) " &
                  "VALUES(" & numCierreCaja & ", " & numCaja & ", " & codUsuario &
                  ", " & codEmpresa & ", " & codCobrador &
                  ", ISNULL(@ULTIMAFECHA, @FECCIERRE), " &
                  "@FECCIERRE, GETDATE()) "
            cmd.CommandText = sql
            cmd.Parameters.Clear()
            cmd.Parameters.AddWithValue("@FECCIERRE", fechaCierre)
            cmd.ExecuteNonQuery()
            For i = 0 To dtSaldo.Rows.Count - 1
                ' Each value goes from comma-decimal text to dot-decimal text: thousands dots are
                ' removed, then the comma becomes the decimal point. For example "1.234,56"
                ' becomes "1234,56" and then "1234.56". The order matters, because swapping the
                ' two Replace calls would also strip the new decimal point.
                cotizacion1 = dtSaldo.Rows(i).Item("Cotizacion1")
                cotizacion1 = cotizacion1.Replace(".", "")
                cotizacion1 = cotizacion1.Replace(",", ".")
                cotizacion2 = dtSaldo.Rows(i).Item("Cotizacion2")
                cotizacion2 = cotizacion2.Replace(".", "")
                cotizacion2 = cotizacion2.Replace(",", ".")
                importe = dtSaldo.Rows(i).Item("Importe")
                importe = importe.Replace(".", "")
                importe = importe.Replace(",", ".")
                moneda = dtSaldo.Rows(i).Item("CodMoneda")
                sql = ""
                ' The opening balance is the IMPORTE of the CAJAINGRESOS row of priority-1 type
                ' for the same payment method, currency, register and date, or 0 when there is
                ' none. If more than one row matches, the subquery raises an error, the Catch runs
                ' and the whole closing rolls back.
                sql = "DECLARE @SALDOINICIAL NUMERIC(18,5) " &
                      "SET @SALDOINICIAL = " &
                      "ISNULL((SELECT CI.IMPORTE  AS SALDOINICIAL" &
                      " " &
                      "FROM CAJAINGRESOS CI INNER JOIN TIPOEGRESO TE ON TE.CODTIPOEGRESO = CI.CODTIPOEGRESO" &
                      " " &
                      "WHERE CI.CODFORCOBRO = @CODFORCOBRO " &
                      "AND CI.CODMONEDA = @CODMONEDA " &
                      "AND CI.NUMCAJA = " & numCaja & " " &
                      "AND CI.FECINGRESO = CAST(@FECCIERRE AS DATETIME) " &
                      "AND TE.PRIORIDAD = 1), 0) " &
                      "INSERT INTO CAJASALDO(NUMCIERRE, CODFORCOBRO, CODMONEDA, COTIZACION1, COTIZACION2, " &
                      "SALDOINICIAL, SALDOCIERRE) " &
                      "VALUES(" & numCierreCaja & ", @CODFORCOBRO, @CODMONEDA, " &
                      "@COTIZACION1, @COTIZACION2, " & "@SALDOINICIAL, " &
                      "@IMPORTE) "
                cmd.CommandText = sql
                ' Parameters are cleared on every pass because the same command object is reused
                ' for each row.
                cmd.Parameters.Clear()
                cmd.Parameters.AddWithValue("@CODFORCOBRO", dtSaldo.Rows(i).Item("CodForCobro"))
                cmd.Parameters.AddWithValue("@CODMONEDA", dtSaldo.Rows(i).Item("CodMoneda"))
                cmd.Parameters.AddWithValue("@FECCIERRE", fechaCierre)
                cmd.Parameters.AddWithValue("@COTIZACION1", cotizacion1)
                cmd.Parameters.AddWithValue("@COTIZACION2", cotizacion2)
                cmd.Parameters.AddWithValue("@IMPORTE", importe)
                cmd.ExecuteNonQuery()
            Next
            ' The command is handed to the audit call with an empty parameter list and with this
            ' transaction attached, so the audit row can commit or roll back together with the
            ' closing.
            cmd.Parameters.Clear()
            ' The currency, rates and amount recorded here come from the last dtSaldo row only.
            ' The row count goes in as a separate argument.
            auditoria.InsertarMovimiento("Cierre de Caja",
                                         sentFuncion.Descripcion_Tabla("DESSUCURSAL",
                                                                "SUCURSAL",
                                                                "CODSUCURSAL",
                                                                codsucursal,
                                                                codEmpresa),
                                         "",
                                         " Cierre Nro.: " & numCierreCaja,
                                         sentFuncion.Descripcion_Tabla("DESMONEDA",
                                                                "MONEDA",
                                                                "CODMONEDA",
                                                                moneda,
                                                                codEmpresa),
                                         cotizacion1,
                                         cotizacion2,
                                         fechaCierre,
                                         "",
                                         "",
                                         importe,
                                         dtSaldo.Rows.Count,
                                         1, 0, 0, codUsuario, codEmpresa, cmd)
            myTrans.Commit()
            RealizarCierre = True
        Catch ex As Exception
            ' If Rollback itself fails while the transaction still has a connection, False is
            ' returned without showing the original error. Otherwise the message is shown. Finally
            ' still closes the connection in either case.
            Try
                myTrans.Rollback("CierreCaja")
            Catch ex1 As Exception
                If myTrans.Connection IsNot Nothing Then
                    Return False
                End If
            End Try
            MsgBox(ex.Message)
            Return False
        Finally
            ser.Cerrar(cnn)
        End Try

    End Function
    ''' <summary>
    ''' Same flow as RealizarCierre, but the closing is tied to the opening codApertura. FECAPERTURA
    ''' and the opening balance come from that opening instead of from dates.
    ''' </summary>
    Public Function RealizarCierreAPERTURA(numCaja As Long, codCobrador As Long, codUsuario As Long, codEmpresa As Long, fechaCierre As String, dtSaldo As DataTable, codsucursal As Long, codApertura As Long) As Boolean
        Dim cmd As New SqlClient.SqlCommand
        Dim numCierreCaja As Long
        cnn = ser.Abrir
        numCierreCaja = max.MaximoMas1("NUMCIERRE", "CAJACIERRE", cnn)
        If numCierreCaja = 0 Then
            numCierreCaja = 1
        End If

        myTrans = cnn.BeginTransaction(IsolationLevel.ReadCommitted, "CierreCaja")
        cmd.Connection = cnn
        cmd.Transaction = myTrans
        Dim detalle As String = ""
        Dim detalleCaja As String
        Try
            sql = ""
            ' FECAPERTURA is taken from the APERTURACAJA row for this opening and register. If
            ' that row is missing, it falls back to the closing date.
            sql = "DECLARE @ULTIMAFECHA AS DATETIME " &
                  "SET @ULTIMAFECHA = " &
                  " (SELECT FECHAAPERTURA FROM APERTURACAJA WHERE CODAPERTURA = " & codApertura & " AND NUMCAJA = " & numCaja & " )" &
                  "INSERT INTO CAJACIERRE(NUMCIERRE, NUMCAJA, CODUSUARIO, " &
                  "CODEMPRESA, CODCOBRADOR, FECAPERTURA, FECCIERRE, FECGRA,codApertura) " &
                  "VALUES(" & numCierreCaja & ", " & numCaja & ", " & codUsuario &
                  ", " & codEmpresa & ", " & codCobrador &
                  ", ISNULL(@ULTIMAFECHA, @FECCIERRE), " &
                  "@FECCIERRE, GETDATE(), " & codApertura & ") "
            cmd.CommandText = sql
            cmd.Parameters.Clear()
            cmd.Parameters.AddWithValue("@FECCIERRE", fechaCierre)
            cmd.ExecuteNonQuery()
            For i = 0 To dtSaldo.Rows.Count - 1
                cotizacion1 = dtSaldo.Rows(i).Item("Cotizacion1")
                cotizacion1 = cotizacion1.Replace(".", "")
                cotizacion1 = cotizacion1.Replace(",", ".")
                cotizacion2 = dtSaldo.Rows(i).Item("Cotizacion2")
                cotizacion2 = cotizacion2.Replace(".", "")
                cotizacion2 = cotizacion2.Replace(",", ".")
                importe = dtSaldo.Rows(i).Item("Importe")
                importe = importe.Replace(".", "")
                importe = importe.Replace(",", ".")
                moneda = dtSaldo.Rows(i).Item("CodMoneda")
                ' Builds the readable per-row audit text, for example "Cobro en Caja: X | Importe:
                ' 1.234,56 | ". It uses the original Importe text, not the converted one.
                detalle = detalle & "Cobro en Caja: " & dtSaldo.Rows(i).Item("Forcobro") & " | "
                detalle = detalle & "Importe: " & dtSaldo.Rows(i).Item("Importe") & " | "
                sql = ""
                ' The opening-balance lookup filters by opening code instead of date. The date
                ' condition is turned into a SQL line comment and wrapped in vbNewLine on both
                ' sides, so the "--" ends at the line break and "AND TE.PRIORIDAD = 1" stays
                ' active.
                sql = "DECLARE @SALDOINICIAL NUMERIC(18,5) " &
                      "SET @SALDOINICIAL = " &
                      "ISNULL((SELECT CI.IMPORTE  AS SALDOINICIAL" &
                      " " &
                      "FROM CAJAINGRESOS CI INNER JOIN TIPOEGRESO TE ON TE.CODTIPOEGRESO = CI.CODTIPOEGRESO" &
                      " " &
                      "WHERE CI.CODFORCOBRO = @CODFORCOBRO " &
                      "AND CI.CODMONEDA = @CODMONEDA " &
                      "AND CI.NUMCAJA = " & numCaja & " " &
                      "AND CI.CODAPERTURA = " & codApertura & " " &
                      vbNewLine &
                      "--AND CI.FECINGRESO = CAST(@FECCIERRE AS DATETIME) " &
                      vbNewLine &
                      "AND TE.PRIORIDAD = 1), 0) " &
                      "INSERT INTO CAJASALDO(NUMCIERRE, CODFORCOBRO, CODMONEDA, COTIZACION1, COTIZACION2, " &
                      "SALDOINICIAL, SALDOCIERRE) " &
                      "VALUES(" & numCierreCaja & ", @CODFORCOBRO, @CODMONEDA, " &
                      "@COTIZACION1, @COTIZACION2, " & "@SALDOINICIAL, " &
                      "@IMPORTE) "
                cmd.CommandText = sql
                ' @FECCIERRE is not added in this loop because its only use in the statement is
                ' inside the SQL comment.
                cmd.Parameters.Clear()
                cmd.Parameters.AddWithValue("@CODFORCOBRO", dtSaldo.Rows(i).Item("CodForCobro"))
                cmd.Parameters.AddWithValue("@CODMONEDA", dtSaldo.Rows(i).Item("CodMoneda"))
                cmd.Parameters.AddWithValue("@COTIZACION1", cotizacion1)
                cmd.Parameters.AddWithValue("@COTIZACION2", cotizacion2)
                cmd.Parameters.AddWithValue("@IMPORTE", importe)
                cmd.ExecuteNonQuery()
            Next
            cmd.Parameters.Clear()
            ' Adds the cashier's description in front of the accumulated per-row detail. The audit
            ' call then appends the opening code.
            detalleCaja = "Cajero :  " & sentFuncion.Descripcion_Tabla("DESCOBRADOR",
                                                                "COBRADOR",
                                                                "CODCOBRADOR",
                                                                codCobrador,
                                                                codEmpresa) & " | Detalle de Caja: | " &
                                                               detalle

            auditoria.InsertarMovimiento("Cierre de Caja",
                                         sentFuncion.Descripcion_Tabla("DESSUCURSAL",
                                                                "SUCURSAL",
                                                                "CODSUCURSAL",
                                                                codsucursal,
                                                                codEmpresa),
                                         "",
                                         " Cierre Nro.: " & numCierreCaja,
                                         sentFuncion.Descripcion_Tabla("DESMONEDA",
                                                                "MONEDA",
                                                                "CODMONEDA",
                                                                moneda,
                                                                codEmpresa),
                                         cotizacion1,
                                         cotizacion2,
                                         fechaCierre,
                                         "",
                                         detalleCaja & " Apertura: " & codApertura,
                                         importe,
                                         dtSaldo.Rows.Count,
                                         1, 0, 0, codUsuario, codEmpresa, cmd)
            myTrans.Commit()
            RealizarCierreAPERTURA = True
        Catch ex As Exception
            Try
                myTrans.Rollback("CierreCaja")
            Catch ex1 As Exception
                If myTrans.Connection IsNot Nothing Then
                    Return False
                End If
            End Try
            MsgBox(ex.Message)
            Return False
        Finally
            ser.Cerrar(cnn)
        End Try
    End Function
    ''' <summary>
    ''' Whitelist for the forma argument of VerificarCierre, which is placed into the SQL text as an
    ''' operator rather than passed as a parameter.
    ''' </summary>
    Private Shared ReadOnly operadoresComparacion As String() = {"=", "<>", "!=", "<", ">", "<=", ">=", "!<", "!>"}
    ''' <summary>
    ''' Returns False for Nothing. Otherwise it trims and requires an exact match in the list: "
    ''' &lt;= " passes, while "LIKE" or "= 1 OR" do not.
    ''' </summary>
    Private Function EsOperadorComparacion(operador As String) As Boolean
        Return operador IsNot Nothing AndAlso Array.IndexOf(operadoresComparacion, operador.Trim()) >= 0
    End Function
    ''' <summary>
    ''' Returns True when a closing exists for this register, company and opening code and the given
    ''' date compares true, by forma, against the latest FECCIERRE of that register and company. For
    ''' example, forma "&lt;=" gives True when the date is not after that latest closing. An
    ''' operator outside the list returns False without querying.
    ''' </summary>
    Public Function VerificarCierre(numCaja As Long, codEmpresa As Long, fechaCierre As String, forma As String, Codapertura As Long) As Boolean
        Dim dr As SqlDataReader = Nothing
        Dim cmd As New SqlClient.SqlCommand
        If Not EsOperadorComparacion(forma) Then
            Return False
        End If
        sql = ""
        sql = "SELECT C.NUMCIERRE " &
              "FROM CAJACIERRE C " &
              "WHERE C.NUMCAJA = " & numCaja & " " &
              "AND C.CODEMPRESA = " & codEmpresa &
              " AND ( CAST(@FECCIERRE AS DATETIME) " & forma.Trim() & " (SELECT MAX(CC.FECCIERRE) " &
              "FROM CAJACIERRE CC  " &
              "WHERE CC.NUMCAJA = " & numCaja & " " &
              "AND CC.CODEMPRESA = " & codEmpresa & " )) AND C.CODAPERTURA = " & Codapertura & " "
        Try
            cnn = New SqlConnection
            cnn = ser.Abrir
            cmd.Connection = cnn
            cmd.CommandText = sql
            cmd.Parameters.AddWithValue("@FECCIERRE", fechaCierre)
            ' Return inside Try still runs Finally, which closes the reader before the connection
            ' is closed.
            dr = cmd.ExecuteReader
            If dr.HasRows Then
                Return True
            Else
                Return False
            End If

        Catch ex As Exception
            MsgBox(ex.ToString)
            Return False
        Finally
            If dr IsNot Nothing Then
                dr.Close()
            End If
            ser.Cerrar(cnn)
        End Try
    End Function
    ''' <summary>
    ''' True when a closing of the register references the opening code.
    ''' </summary>
    Public Function VerificarCierreAPERTURA(numCaja As Long, codEmpresa As Long, fechaCierre As String, forma As String, numApertura As Integer) As Boolean
        Dim dr As SqlDataReader
        Dim cmd As New SqlClient.SqlCommand
        sql = ""
        ' Matches only on opening code and register number. Company and date do not take part.
        sql = "SELECT C.NUMCIERRE " &
              "FROM CAJACIERRE C " &
              "WHERE C.CODAPERTURA = " & numApertura & " AND C.NUMCAJA = " & numCaja & " "
        Try
            cnn = New SqlConnection
            cnn = ser.Abrir
            cmd.Connection = cnn
            cmd.CommandText = sql
            dr = cmd.ExecuteReader
            If dr.HasRows Then
                Return True
            Else
                Return False
            End If

        Catch ex As Exception
            MsgBox(ex.ToString)
            Return False
        Finally

            ser.Cerrar(cnn)
        End Try
    End Function
    ''' <summary>
    ''' Gives each currency's most recent rate; currencies with no rate row are left out by the
    ''' join. Closing the reader closes its connection. Returns Nothing on error.
    ''' </summary>
    Public Function RecorrerCotizacion(codigo_empresa As Integer) As SqlDataReader
        Dim dr As SqlDataReader
        Dim cmd As New SqlClient.SqlCommand
        sql = ""
        ' The correlated subquery keeps, for each currency, the rows at its latest
        ' FECHAMOVIMIENTO, so two rate rows with the same latest time give two rows. FECHA is
        ' dd/mm/yyyy text, or an empty string when the date is NULL.
        sql = "SELECT RTRIM(M.DESMONEDA) AS DESMONEDA, ISNULL(C.FACTORCOBRO, 0) AS FACTORCOBRO, ISNULL(C.FACTORVENTA, 0) AS FACTORVENTA, ISNULL(CONVERT(VARCHAR(10), C.FECHAMOVIMIENTO, 103), '') AS FECHA " &
          "FROM MONEDA M, COTIZACION C " &
          "WHERE(M.CODMONEDA = C.CODMONEDA) " &
          "AND M.CODEMPRESA = " & codigo_empresa & " " &
          "AND C.FECHAMOVIMIENTO = (SELECT MAX(CO.FECHAMOVIMIENTO) " &
                                  "FROM COTIZACION CO " &
                                  "WHERE CO.CODMONEDA = M.CODMONEDA)"
        Try
            cnn = New SqlConnection
            cnn = ser.Abrir
            cmd.Connection = cnn
            cmd.CommandText = sql
            ' CloseConnection ties the connection to the reader, which is why Finally does not
            ' call Cerrar here. The caller must close the reader.
            dr = cmd.ExecuteReader(CommandBehavior.CloseConnection)
            Return dr

        Catch ex As Exception
            MsgBox(ex.ToString)
            ser.Cerrar(cnn)
        Finally

        End Try

    End Function
    ''' <summary>
    ''' Deletes the closing whose FECCIERRE equals fecha exactly for this register and company,
    ''' together with its saldo rows, and writes an audit entry in the same transaction.
    ''' </summary>
    Public Function EliminarCierre(numCaja As Long, fecha As String, codSucursal As Long, codUsuario As Long, codEmpresa As Long) As Boolean
        Dim cmd As New SqlClient.SqlCommand
        cnn = ser.Abrir
        myTrans = cnn.BeginTransaction(IsolationLevel.ReadCommitted, "EliminarCierreCaja")
        cmd.Connection = cnn
        cmd.Transaction = myTrans
        Try
            sql = ""
            ' When no closing matches, @NUMCIERRE is NULL and both deletes remove nothing, but the
            ' audit entry is still written and True is returned. More than one match makes the
            ' subquery fail and rolls everything back. Saldo rows are deleted before the header so
            ' none are left pointing at a removed closing number.
            sql = "DECLARE @NUMCIERRE NUMERIC(9) " &
                  "SET @NUMCIERRE = (SELECT NUMCIERRE " &
                  "FROM CAJACIERRE WHERE FECCIERRE = CAST(@FECHA AS DATETIME) " &
                  "AND NUMCAJA = " & numCaja & " " &
                  "AND CODEMPRESA = " & codEmpresa & ") " &
                  "DELETE FROM CAJASALDO " &
                  "WHERE NUMCIERRE = @NUMCIERRE " &
                  "DELETE FROM CAJACIERRE " &
                  "WHERE NUMCIERRE = @NUMCIERRE "

            cmd.CommandText = sql
            cmd.Parameters.Clear()
            cmd.Parameters.AddWithValue("@FECHA", fecha)
            cmd.ExecuteNonQuery()
            cmd.Parameters.Clear()
            ' The importe passed here is whatever the importe field holds from an earlier call on
            ' this instance.
            auditoria.InsertarMovimiento("Cierre de Caja",
                                         sentFuncion.Descripcion_Tabla("DESSUCURSAL",
                                                                "SUCURSAL",
                                                                "CODSUCURSAL",
                                                                codSucursal,
                                                                codEmpresa),
                                         "",
                                         "",
                                         "",
                                         "",
                                         "",
                                         fecha,
                                         fecha,
                                         "Eliminacion de cierre de Caja",
                                         importe,
                                         "",
                                         0, 0, 1, codUsuario, codEmpresa, cmd)
            myTrans.Commit()
            EliminarCierre = True
        Catch ex As Exception

            Try
                myTrans.Rollback("EliminarCierreCaja")
            Catch ex1 As Exception
                If myTrans.Connection IsNot Nothing Then
                    Return False
                End If
            End Try
            MsgBox(ex.Message)
            Return False
        Finally
            ser.Cerrar(cnn)
        End Try
    End Function

    ''' <summary>
    ''' Lists the openings of one register that have no closing with the same opening code on that
    ''' register. On error it shows a message and returns the table empty or partly filled.
    ''' </summary>
    Public Function GetCajasAbiertas(numcaja As Int32) As DataTable
        Dim dt As New DataTable()
        Dim cn As SqlClient.SqlConnection = Nothing
        Try
            cn = New BD.ABD().Abrir()

            sql = "SELECT
	CODAPERTURA as NumApertura,
	FECHAAPERTURA
FROM APERTURACAJA AC
WHERE AC.NUMCAJA = " & numcaja & " AND NOT EXISTS (SELECT 1 FROM CAJACIERRE CJ WHERE AC.CODAPERTURA = CJ.CODAPERTURA AND CJ.NUMCAJA = " & numcaja & ")"
            Dim da As New SqlClient.SqlDataAdapter(sql, cn)
            da.Fill(dt)
        Catch ex As Exception
            MsgBox("Ha ocurrido un error al recuperar los datos. Detalles:" + vbCrLf + ex.ToString(), MsgBoxStyle.Information)
        Finally
            ' cn is still Nothing if Abrir failed. The inner Try stops that case from throwing out
            ' of Finally.
            Try
                cn.Close()
            Catch

            End Try
        End Try
        Return dt
    End Function
    ''' <summary>
    ''' Counts openings with this code on any register. Because AbrirCaja numbers codes per
    ''' register, the same code can exist on several registers, and AperturaPerteneceALaCaja is the
    ''' per-register check.
    ''' </summary>
    Public Function ExisteApertura(numapertura As Int32) As Boolean
        Dim count As Integer
        Try
            count = CInt(sentFuncion.ExecuteScalar(("SELECT COUNT(1) FROM APERTURACAJA WHERE CODAPERTURA =" & numapertura)))
            Return count > 0
        Catch ex As Exception
            MsgBox("Ha ocurrido un error al recuperar los datos. Detalles:" + vbCrLf + ex.ToString(), MsgBoxStyle.Information)
        Finally
        End Try
        Return False
    End Function

    Public Function AperturaPerteneceALaCaja(numapertura As Int32, numcaja As Int32) As Boolean
        Dim count As Integer
        Try
            count = CInt(sentFuncion.ExecuteScalar(("SELECT COUNT(1) FROM APERTURACAJA WHERE CODAPERTURA =" & numapertura & " AND NUMCAJA =" & numcaja)))
            Return count > 0
        Catch ex As Exception
            MsgBox("Ha ocurrido un error al recuperar los datos. Detalles:" + vbCrLf + ex.ToString(), MsgBoxStyle.Information)
        Finally
        End Try
        Return False
    End Function

    ''' <summary>
    ''' Uses the same test as the NOT EXISTS in GetCajasAbiertas, so an opening reported there gives
    ''' False here.
    ''' </summary>
    Public Function AperturaCerrada(numapertura As Int32, numcaja As Int32) As Boolean
        Dim count As Integer
        Try
            count = CInt(sentFuncion.ExecuteScalar(("SELECT COUNT(1) FROM CAJACIERRE WHERE CODAPERTURA =" & numapertura & " AND NUMCAJA = " & numcaja & " ")))
            Return count > 0
        Catch ex As Exception
            MsgBox("Ha ocurrido un error al recuperar los datos. Detalles:" + vbCrLf + ex.ToString(), MsgBoxStyle.Information)
        Finally
        End Try
        Return False
    End Function
    ''' <summary>
    ''' Returns the new opening code, which starts at 1, or 0 on any failure, so callers can tell
    ''' the two apart by 0.
    ''' </summary>
    Public Function AbrirCaja(ByVal numcaja As Int32, ByVal fechaapertura As DateTime, ByVal DesSucursal As String, ByVal codUsuario As Integer, ByVal codEmpresa As Integer) As Integer
        Dim cn As SqlClient.SqlConnection = Nothing
        Dim trans As SqlClient.SqlTransaction = Nothing
        Try
            cn = New BD.ABD().Abrir()
            trans = cn.BeginTransaction("RealizarApertura")

            ' The code is the highest existing code for this register plus 1, starting at 1. For
            ' example, a register with openings 1 to 4 gets 5. The date is embedded as text from
            ' VB's string conversion of fechaapertura, so SQL Server must be able to parse that
            ' format. The final SELECT returns the code to ExecuteScalar.
            sql = "Declare @codigo as Numeric(9) = (select isnull(max(codapertura),0) +1 from APERTURACAJA WHERE NUMCAJA = " & numcaja & ");" +
                "Insert into APERTURACAJA (CodApertura, NumCaja, FechaApertura, Fecgra) " +
                "values (@codigo, " & numcaja & ", '" & fechaapertura & "', GetDate()) " & vbNewLine &
                 "Select @codigo/*Selecciona lo insertado*/"
            cmd = New SqlCommand(sql, cn)
            cmd.Transaction = trans
            ' The audit call reuses this command, which already carries trans, so its row is part
            ' of the same commit.
            Dim codigo = CInt(cmd.ExecuteScalar())

            'auditoria
            auditoria.InsertarMovimiento("Apertura de Caja", DesSucursal, "", codigo, "", cotizacion1, cotizacion2, fechaapertura, "", "", importe, 0, 1, 0, 0, codUsuario, codEmpresa, cmd)

            trans.Commit()
            Return codigo
        Catch ex As Exception
            ' trans is Nothing if the connection or BeginTransaction failed, and the empty Catch
            ' keeps that case from hiding the original error message.
            Try
                trans.Rollback("RealizarApertura")
            Catch
            End Try
            MsgBox("Ha ocurrido un error al insertar los datos. Detalles:" + vbCrLf + ex.ToString(), MsgBoxStyle.Information)
        Finally
            Try
                cn.Close()
            Catch
            End Try
        End Try

        Return 0
    End Function
    ''' <summary>
    ''' One row per payment method and currency of the closing on that exact date. Closing the reader
    ''' closes its connection. Returns Nothing on error.
    ''' </summary>
    Public Function DsRecorrerFormasCobroCierre(numcaja As Long, codigo_empresa As Long, Fecha_cierre As String) As SqlDataReader
        Dim dr As SqlDataReader
        Dim cmd As New SqlClient.SqlCommand
        sql = ""
        ' Inner joins leave out saldo rows whose currency or payment method has no matching MONEDA
        ' or TIPOFORMACOBRO row. The FORCOBRO and IMPORTE aliases match the column names
        ' RealizarCierreAPERTURA reads from dtSaldo. The date must equal FECCIERRE exactly,
        ' including any time part.
        sql = " SELECT CCI.NUMCIERRE, CS.CODFORCOBRO, RTRIM(TF.DESFORCOBRO) AS FORCOBRO, RTRIM(TF.NUMFORCOBRO) AS NUMFORCOBRO, CS.CODMONEDA, RTRIM(M.NUMMONEDA) AS MONEDA, CS.COTIZACION1, CS.COTIZACION2, CS.SALDOCIERRE AS IMPORTE " &
        " FROM CAJACIERRE CCI INNER JOIN CAJASALDO CS ON CCI.NUMCIERRE = CS.NUMCIERRE INNER JOIN MONEDA M ON CS.CODMONEDA = M.CODMONEDA INNER JOIN TIPOFORMACOBRO TF ON TF.CODFORCOBRO = CS.CODFORCOBRO" &
        " WHERE CCI.NUMCAJA = " & numcaja & " AND CCI.CODEMPRESA = " & codigo_empresa & " AND CCI.FECCIERRE = CAST(@FECCIERRE AS DATETIME) "

        Try
            cnn = New SqlConnection
            cnn = ser.Abrir
            cmd.Connection = cnn
            cmd.CommandText = sql
            cmd.Parameters.AddWithValue("@FECCIERRE", Fecha_cierre)
            dr = cmd.ExecuteReader(CommandBehavior.CloseConnection)
            Return dr

        Catch ex As Exception
            MsgBox(ex.ToString)
            ser.Cerrar(cnn)
        Finally

        End Try
    End Function
End Class
