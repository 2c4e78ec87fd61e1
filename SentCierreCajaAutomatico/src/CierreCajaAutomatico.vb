Imports BD
Imports Funcion
Imports System.Data.SqlClient
Imports SentAuditoria

''' <summary>
''' Opens, closes and deletes cash-box closings in SQL Server, and runs the read queries that feed
''' them. All methods share the connection, transaction, SQL text and row-value fields declared
''' below, and the values one call leaves in those fields are still there for the next call on the
''' same instance.
''' </summary>
Public Class CierreCajaAutomatico

    ''' <summary>
    ''' Provides Abrir, which the methods call to get an open connection, and Cerrar, which several
    ''' of them call in their Finally block to release it.
    ''' </summary>
    Dim ser As New ABD 'Base De Datos
    ''' <summary>
    ''' Used only for MaximoMas1 when numbering a new closing. sentFuncion, below, is a second
    ''' instance of the same class and is used for descriptions and scalar counts.
    ''' </summary>
    Dim max As New Funcion.Funcion 'Obtener el maximo codigo
    Dim sentFuncion As New Funcion.Funcion 'Funciones
    Dim auditoria As New Auditoria 'Funcion para Auditoria

    ''' <summary>
    ''' Holds the SQL text of the current call; each method that uses it assigns it before running a
    ''' command.
    ''' </summary>
    Dim sql As String 'Sql a ejecutar
    ''' <summary>
    ''' Transaction of the current closing or deletion. It and cnn are reassigned on every call of
    ''' RealizarCierre, RealizarCierreAPERTURA and EliminarCierre.
    ''' </summary>
    Dim myTrans As SqlTransaction 'Coneccion de transaccion
    ''' <summary>
    ''' Used only by AbrirCaja.
    ''' </summary>
    Dim cmd As SqlCommand 'Comando
    Dim cnn As SqlConnection

    ''' <summary>
    ''' These four fields hold the values of the saldo row being processed, converted to decimal
    ''' text with a dot as separator. After the loop they keep the last row's values, which the
    ''' audit record then uses. AbrirCaja and EliminarCierre pass whatever a previous call left
    ''' here, or Nothing if no closing has run on this instance.
    ''' </summary>
    Dim cotizacion1 As String 'Para recuperar cotizacion 1
    Dim cotizacion2 As String 'Para recuperar cotizacion 2
    Dim importe As String 'Para tomar el saldo cierre
    Dim moneda As String 'Para tomar la moneda
    ''' <summary>
    ''' Loop index shared by both closing methods.
    ''' </summary>
    Dim i As Integer 'Para recorrer los registros

    'Realizar cierre de caja
    Public Function RealizarCierre(ByVal numCaja As Long, ByVal codCobrador As Long, ByVal codUsuario As Long, ByVal codEmpresa As Long, ByVal fechaCierre As String, ByVal dtSaldo As DataTable, codsucursal As Long) As Boolean
        'Para insertar valores en la cabecera
        Dim numCierre As Long
        ' Writes one CAJACIERRE header and one CAJASALDO row per dtSaldo row, then an audit entry,
        ' all in a single transaction. Returns True after commit, or False after any failure,
        ' which is rolled back. dtSaldo must have Cotizacion1, Cotizacion2, Importe, CodMoneda and
        ' CodForCobro columns, with amounts as text using dot thousands separators and a comma for
        ' decimals.
        Dim comando As New SqlCommand
        ' The connection is opened and the next number is read outside the Try, so a failure here
        ' reaches the caller as an exception instead of returning False.
        cnn = ser.Abrir
        ' The number is obtained on the bare connection, before the transaction begins.
        numCierre = max.MaximoMas1("NUMCIERRE", "CAJACIERRE", cnn)
        ' A result of zero is taken as "no closings yet", and numbering starts at 1.
        If numCierre = 0 Then
            numCierre = 1
        End If

        ' The transaction is named "CierreCaja" so the Catch block can roll it back by that same
        ' name.
        myTrans = cnn.BeginTransaction(IsolationLevel.ReadCommitted, "CierreCaja")
        comando.Connection = cnn
        comando.Transaction = myTrans
        Try
            sql = ""
            ' The opening date of this closing is the FECCIERRE of the box's highest-numbered
            ' closing for the company, cut to the day by style 103. When the box has never been
            ' closed, ISNULL falls back to the closing date, so the first closing opens and closes
            ' on the same date.
            sql = "DECLARE @ULTIMAFECHA AS DATETIME " & _
                  "SET @ULTIMAFECHA = (SELECT CONVERT(VARCHAR(10), CC.FECCIERRE, 103) FROM CAJACIERRE CC WHERE CC.NUMCIERRE = (SELECT MAX(CCI.NUMCIERRE) FROM CAJACIERRE CCI WHERE CCI.NUMCAJA = " & numCaja & " AND CCI.CODEMPRESA = " & codEmpresa & ")" & _
                  ")" & _
                  "INSERT INTO CAJACIERRE(NUMCIERRE, NUMCAJA, CODUSUARIO, CODEMPRESA, CODCOBRADOR, FECAPERTURA, FECCIERRE, FECGRA)" & _
                  " VALUES(" & numCierre & ", " & numCaja & ", " & codUsuario & ", " & codEmpresa & ", " & codCobrador & ", ISNULL(@ULTIMAFECHA, @fechaCierre), @fechaCierre, GETDATE()) "
            comando.CommandText = sql
            ' A Nothing date is sent as an empty string, not as a database null.
            comando.Parameters.AddWithValue("@fechaCierre", If(fechaCierre, ""))
            comando.ExecuteNonQuery()

            ' If dtSaldo is empty, only the header is written. The audit below then reuses the
            ' cotizacion, importe and moneda values left by an earlier call.
            For i = 0 To dtSaldo.Rows.Count - 1
                cotizacion1 = dtSaldo.Rows(i).Item("Cotizacion1")
                ' Converts a display amount to SQL decimal text. For "1.234,56", the dots are
                ' removed to give "1234,56", and then the comma becomes a point, giving "1234.56".
                ' Every dot is treated as a thousands separator, so a value like "12.5" becomes
                ' "125".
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
                ' The opening balance is the IMPORTE of the box's income for the same form of
                ' payment and currency, recorded on the closing date under an egress type with
                ' PRIORIDAD 1. It is 0 when there is none. If more than one row matches, the
                ' subquery raises an error and the whole closing is rolled back.
                sql = "DECLARE @SALDOINICIAL NUMERIC(18,5) " & _
                  "SET @SALDOINICIAL = ISNULL((" & _
                  "SELECT CI.IMPORTE  AS SALDOINICIAL " & _
                  "FROM CAJAINGRESOS CI " & _
                  "INNER JOIN TIPOEGRESO TE ON TE.CODTIPOEGRESO = CI.CODTIPOEGRESO " & _
                  "WHERE CI.CODFORCOBRO = " & dtSaldo.Rows(i).Item("CodForCobro") & " " & _
                  "AND CI.CODMONEDA = " & dtSaldo.Rows(i).Item("CodMoneda") & " " & _
                  "AND CI.NUMCAJA = " & numCaja & " " & _
                  "AND CI.FECINGRESO = CAST(@fechaCierre AS DATETIME) " & _
                  "AND TE.PRIORIDAD = 1), 0) " & _
                  "INSERT INTO CAJASALDO(NUMCIERRE, CODFORCOBRO, CODMONEDA, COTIZACION1, COTIZACION2, " & _
                  "SALDOINICIAL, SALDOCIERRE) " & _
                  "VALUES(" & numCierre & ", " & dtSaldo.Rows(i).Item("CodForCobro") & ", " & "" & dtSaldo.Rows(i).Item("CodMoneda") & ", " & _
                  "@cotizacion1, @cotizacion2, " & _
                  "@SALDOINICIAL, @importe) "
                comando.CommandText = sql
                ' Parameters are cleared on every pass, so @fechaCierre must be added again
                ' together with the three amounts.
                comando.Parameters.Clear()
                comando.Parameters.AddWithValue("@fechaCierre", If(fechaCierre, ""))
                comando.Parameters.AddWithValue("@cotizacion1", cotizacion1)
                comando.Parameters.AddWithValue("@cotizacion2", cotizacion2)
                comando.Parameters.AddWithValue("@importe", importe)
                comando.ExecuteNonQuery()
            Next
            ' Cleared so the audit receives the command still bound to this connection and
            ' transaction, but without the loop's parameters.
            comando.Parameters.Clear()
            'Auditoria
            auditoria.InsertarMovimiento("Cierre de Caja", _
                                          sentFuncion.Descripcion_Tabla("DESSUCURSAL", "SUCURSAL", "CODSUCURSAL", codsucursal, codEmpresa), _
                                          "", _
                                          " Cierre Nro.: " & numCierre, _
                                          sentFuncion.Descripcion_Tabla("DESMONEDA", "MONEDA", "CODMONEDA", moneda, codEmpresa), _
                                          cotizacion1, _
                                          cotizacion2, _
                                          fechaCierre, _
                                          "", _
                                          "", _
                                          importe, _
                                          dtSaldo.Rows.Count, _
                                          1, _
                                          0, _
                                          0, _
                                          codUsuario, _
                                          codEmpresa, _
                                          comando)

            ' Nothing is committed before this point, so a failure in the header, in any balance
            ' row or in the audit undoes all of them together.
            myTrans.Commit()
            Return True

        Catch ex As Exception
            Try
                ' If the rollback itself throws while the transaction still has a connection, the
                ' method returns False without a message. In every other case, the original error
                ' is shown before False is returned.
                myTrans.Rollback("CierreCaja")
            Catch exep As Exception
                If myTrans.Connection IsNot Nothing Then
                    Return False
                End If
            End Try
            MsgBox(ex.Message)
            Return False
        Finally
            ' Runs on every exit, including the Return statements inside the Try, so the
            ' connection is closed whether the closing succeeded or failed.
            ser.Cerrar(cnn)
        End Try

    End Function
    'APERTURA
    'Realizar cierre de caja
    Public Function RealizarCierreAPERTURA(ByVal numCaja As Long, ByVal codCobrador As Long, ByVal codUsuario As Long, ByVal codEmpresa As Long, ByVal fechaCierre As String, ByVal dtSaldo As DataTable, codsucursal As Long, codApertura As Long) As Boolean
        'Para insertar valores en la cabecera
        Dim numCierre As Long
        ' Follows the same steps as RealizarCierre, but ties the closing to an opening. The header
        ' stores codApertura, the opening date comes from APERTURACAJA, and opening balances are
        ' found by opening instead of by date. It also builds a text summary of all forms of
        ' payment for the audit.
        Dim comando As New SqlCommand
        cnn = ser.Abrir
        numCierre = max.MaximoMas1("NUMCIERRE", "CAJACIERRE", cnn)
        If numCierre = 0 Then
            numCierre = 1
        End If

        myTrans = cnn.BeginTransaction(IsolationLevel.ReadCommitted, "CierreCaja")
        comando.Connection = cnn
        comando.Transaction = myTrans
        ' For each row, appends "Cobro en Caja: <Forcobro> | Importe: <Importe> | " using the
        ' amount as received, before conversion. dtSaldo therefore also needs a Forcobro column.
        Dim concepto As String = ""
        Try
            sql = ""
            ' The opening date is the FECHAAPERTURA of codApertura for this box. If that opening
            ' is not found for this box, the subquery gives NULL and the closing date is used
            ' instead.
            sql = "DECLARE @ULTIMAFECHA AS DATETIME " & _
                  "SET @ULTIMAFECHA = " & _
                  " (SELECT FECHAAPERTURA " & _
                  "FROM APERTURACAJA " & _
                  "WHERE CODAPERTURA = " & codApertura & " " & _
                  "AND NUMCAJA = " & numCaja & " " & _
                  ")" & _
                  "INSERT INTO CAJACIERRE(NUMCIERRE, NUMCAJA, CODUSUARIO, CODEMPRESA, CODCOBRADOR, FECAPERTURA, FECCIERRE, FECGRA,codApertura)" & _
                  " VALUES(" & numCierre & ", " & numCaja & ", " & codUsuario & ", " & codEmpresa & ", " & codCobrador & ", ISNULL(@ULTIMAFECHA, @fechaCierre), @fechaCierre, GETDATE(), " & codApertura & ") "
            comando.CommandText = sql
            comando.Parameters.AddWithValue("@fechaCierre", If(fechaCierre, ""))
            comando.ExecuteNonQuery()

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
                concepto &= "Cobro en Caja: " & dtSaldo.Rows(i).Item("Forcobro") & " | "
                concepto &= "Importe: " & dtSaldo.Rows(i).Item("Importe") & " | "
                sql = ""
                ' The vbNewLine placed before the "--" line ends that SQL comment at the line
                ' break, so the PRIORIDAD condition that follows still applies. Because the date
                ' filter is commented out, @fechaCierre is not referenced, and only the three
                ' amounts are added again below.
                sql = "DECLARE @SALDOINICIAL NUMERIC(18,5) " & _
                  "SET @SALDOINICIAL = ISNULL((" & _
                  "SELECT CI.IMPORTE  AS SALDOINICIAL " & _
                  "FROM CAJAINGRESOS CI " & _
                  "INNER JOIN TIPOEGRESO TE ON TE.CODTIPOEGRESO = CI.CODTIPOEGRESO " & _
                  "WHERE CI.CODFORCOBRO = " & dtSaldo.Rows(i).Item("CodForCobro") & " " & _
                  "AND CI.CODMONEDA = " & dtSaldo.Rows(i).Item("CodMoneda") & " " & _
                  "AND CI.NUMCAJA = " & numCaja & " " & _
                  "AND CI.CODAPERTURA = " & codApertura & " " & vbNewLine & _
                  "--AND CI.FECINGRESO = CAST(@fechaCierre AS DATETIME) " & vbNewLine & _
                  "AND TE.PRIORIDAD = 1), 0) " & _
                  "INSERT INTO CAJASALDO(NUMCIERRE, CODFORCOBRO, CODMONEDA, COTIZACION1, COTIZACION2, " & _
                  "SALDOINICIAL, SALDOCIERRE) " & _
                  "VALUES(" & numCierre & ", " & dtSaldo.Rows(i).Item("CodForCobro") & ", " & "" & dtSaldo.Rows(i).Item("CodMoneda") & ", " & _
                  "@cotizacion1, @cotizacion2, " & _
                  "@SALDOINICIAL, @importe) "
                comando.CommandText = sql
                comando.Parameters.Clear()
                comando.Parameters.AddWithValue("@cotizacion1", cotizacion1)
                comando.Parameters.AddWithValue("@cotizacion2", cotizacion2)
                comando.Parameters.AddWithValue("@importe", importe)
                comando.ExecuteNonQuery()
            Next
            comando.Parameters.Clear()
            ' The cashier's name is looked up in COBRADOR by codCobrador. The summary is stored in
            ' the audit together with the opening number.
            Dim detalleCaja As String = "Cajero :  " & sentFuncion.Descripcion_Tabla("DESCOBRADOR", "COBRADOR", "CODCOBRADOR", codCobrador, codEmpresa) & " | Detalle de Caja: | " & concepto
            'Auditoria
            auditoria.InsertarMovimiento("Cierre de Caja", _
                                         sentFuncion.Descripcion_Tabla("DESSUCURSAL", "SUCURSAL", "CODSUCURSAL", codsucursal, codEmpresa), _
                                         "", _
                                         " Cierre Nro.: " & numCierre, _
                                         sentFuncion.Descripcion_Tabla("DESMONEDA", "MONEDA", "CODMONEDA", moneda, codEmpresa), _
                                         cotizacion1, _
                                         cotizacion2, _
                                         fechaCierre, _
                                         "", _
                                         detalleCaja & " Apertura: " & codApertura, _
                                         importe, _
                                         dtSaldo.Rows.Count, _
                                         1, _
                                         0, _
                                         0, _
                                         codUsuario, _
                                         codEmpresa, _
                                         comando)

            myTrans.Commit()
            Return True

        Catch ex As Exception
            Try
                myTrans.Rollback("CierreCaja")
            Catch exep As Exception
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


    'Verificar cierre
    Public Function VerificarCierre(ByVal numCaja As Long, ByVal codEmpresa As Long, ByVal fechaCierre As String, ByVal forma As String) As Boolean

        ' Returns True when the box has a closing for the company and the comparison holds. forma
        ' is inserted as a SQL operator between the given date and the latest FECCIERRE. For
        ' example, with "<=", a date on or before the last closing returns rows and gives True,
        ' while a later date gives False. A box with no closings also gives False, because
        ' comparing against a NULL maximum is never true. Errors give False after a message.
        Dim dr As SqlDataReader
        Dim comando As New SqlCommand
        sql = ""
        sql = "SELECT C.NUMCIERRE FROM CAJACIERRE C " & _
              "WHERE C.NUMCAJA = " & numCaja & " " & _
              "AND C.CODEMPRESA = " & codEmpresa & " " & _
              "AND ( " & _
              "CAST(@fechaCierre AS DATETIME) " & forma & " " & _
              "(SELECT MAX(CC.FECCIERRE) FROM CAJACIERRE CC " & _
              " WHERE CC.NUMCAJA = " & numCaja & " " & _
              "AND CC.CODEMPRESA = " & codEmpresa & " )" & _
              ") "
        ' The parameter is attached before the connection exists and stays with the command when
        ' it runs.
        comando.Parameters.AddWithValue("@fechaCierre", If(fechaCierre, ""))
        Try
            cnn = New SqlConnection
            cnn = ser.Abrir
            comando.Connection = cnn
            comando.CommandText = sql
            dr = comando.ExecuteReader
            If dr.HasRows Then
                Return True
            Else
                Return False
            End If
        Catch ex As Exception
            MsgBox(ex.ToString)
            Return False
        Finally
            ' dr is still Nothing if the query failed before the reader opened.
            If dr IsNot Nothing Then
                dr.Close()
            End If
            ser.Cerrar(cnn)
        End Try

    End Function

    'APERTURA
    'Verificar cierre
    Public Function VerificarCierreAPERTURA(ByVal numCaja As Long, ByVal codEmpresa As Long, ByVal fechaCierre As String, ByVal forma As String, numApertura As Integer) As Boolean

        ' Returns True when any closing of this box references numApertura. Any error also gives
        ' False, after a message.
        Dim dr As SqlDataReader
        Dim comando As New SqlCommand
        sql = ""
        sql = "SELECT C.NUMCIERRE FROM CAJACIERRE C " & _
              "WHERE C.CODAPERTURA = " & numApertura & " " & _
              "AND NUMCAJA = " & numCaja & " "

        Try
            cnn = New SqlConnection
            cnn = ser.Abrir
            comando.Connection = cnn
            comando.CommandText = sql
            dr = comando.ExecuteReader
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


    'Cargar cotizacion
    Public Function RecorrerCotizacion(ByVal codigo_empresa As Integer) As SqlDataReader

        ' Returns an open reader with the latest rate of each currency of the company. The factors
        ' default to 0 and the date is returned as dd/mm/yyyy text. On error it shows the message
        ' and returns Nothing.
        Dim comando As New SqlCommand
        Dim dr As SqlDataReader
        sql = ""
        ' The join is written in the WHERE clause, so a currency without any COTIZACION row does
        ' not appear. For each currency, only the row or rows at its most recent FECHAMOVIMIENTO
        ' are kept.
        sql = "SELECT RTRIM(M.DESMONEDA) AS DESMONEDA, " & _
              "ISNULL(C.FACTORCOBRO, 0) AS FACTORCOBRO, " & _
              "ISNULL(C.FACTORVENTA, 0) AS FACTORVENTA, " & _
              "ISNULL(CONVERT(VARCHAR(10), C.FECHAMOVIMIENTO, 103), '') AS FECHA" & _
              " FROM MONEDA M, COTIZACION C " & _
              "WHERE(M.CODMONEDA = C.CODMONEDA) " & _
              "AND M.CODEMPRESA = " & codigo_empresa & " AND C.FECHAMOVIMIENTO = " & _
              "(SELECT MAX(CO.FECHAMOVIMIENTO) FROM COTIZACION CO WHERE " & _
              "CO.CODMONEDA = M.CODMONEDA)"
        Try
            cnn = ser.Abrir
            comando.Connection = cnn
            comando.CommandText = sql
            ' CloseConnection hands the connection to the reader, so the caller must close the
            ' reader to release the connection.
            dr = comando.ExecuteReader(CommandBehavior.CloseConnection)
            Return dr

        Catch ex As Exception
            MsgBox(ex.ToString)
        Finally
        End Try

    End Function

    'Eliminar cierre de Caja
    Public Function EliminarCierre(ByVal numCaja As Long, ByVal fecha As String, codSucursal As Long, codUsuario As Long, codEmpresa As Long) As Boolean

        ' Deletes the box's closing recorded on fecha for the company, removing its CAJASALDO rows
        ' first and then the header, in one transaction that also writes an audit entry. Returns
        ' True after commit, or False after a failure that was rolled back.
        Dim comando As New SqlCommand

        cnn = ser.Abrir
        myTrans = cnn.BeginTransaction(IsolationLevel.ReadCommitted, "EliminarCierreCaja")
        comando.Connection = cnn
        comando.Transaction = myTrans
        Try
            sql = ""
            ' FECCIERRE must equal the date exactly. If no closing matches, @NUMCIERRE is NULL,
            ' both deletes affect no rows, and the method still writes the audit and returns True.
            ' If several closings match, the subquery raises an error and everything rolls back.
            sql = "DECLARE @NUMCIERRE NUMERIC(9) SET @NUMCIERRE = (SELECT NUMCIERRE FROM CAJACIERRE WHERE FECCIERRE = CAST(@fecha AS DATETIME) AND NUMCAJA = " & numCaja & " AND CODEMPRESA = " & codEmpresa & ") " & _
                  "DELETE FROM CAJASALDO WHERE NUMCIERRE = @NUMCIERRE " & _
                  "DELETE FROM CAJACIERRE WHERE NUMCIERRE = @NUMCIERRE "

            comando.CommandText = sql
            comando.Parameters.AddWithValue("@fecha", If(fecha, ""))
            comando.ExecuteNonQuery()
            comando.Parameters.Clear()

            'Auditoria
            auditoria.InsertarMovimiento("Cierre de Caja", _
                                        sentFuncion.Descripcion_Tabla("DESSUCURSAL", "SUCURSAL", "CODSUCURSAL", codSucursal, codEmpresa), _
                                        "", _
                                        "", _
                                        "", _
                                        "", _
                                        "", _
                                        fecha, _
                                        fecha, _
                                        "Eliminacion de cierre de Caja", _
                                        importe, _
                                        "", _
                                        0, _
                                        0, _
                                        1, _
                                        codUsuario, _
                                        codEmpresa, _
                                        comando)

            myTrans.Commit()
            Return True

        Catch ex As Exception
            Try
                myTrans.Rollback("EliminarCierreCaja")
            Catch exep As Exception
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
    ''' Recupera la lista de cajas abiertas.
    ''' </summary>
    ''' <returns>DataTable con data obtenida.</returns>
    Function GetCajasAbiertas(numcaja As Integer) As DataTable
        ' Lists the box's openings that no CAJACIERRE row references, as NumApertura and
        ' FECHAAPERTURA. On error it shows a message and returns whatever the table already holds,
        ' normally nothing.
        Dim ABD As New ABD
        Dim dataTable As New DataTable
        Dim cnn As SqlConnection = Nothing
        Dim da As SqlDataAdapter

        Try
            cnn = ABD.Abrir()
            sql = "SELECT
	CODAPERTURA as NumApertura,
	FECHAAPERTURA
FROM APERTURACAJA AC
WHERE AC.NUMCAJA = " & numcaja & " AND NOT EXISTS (SELECT 1 FROM CAJACIERRE CJ WHERE AC.CODAPERTURA = CJ.CODAPERTURA)"

            da = New SqlDataAdapter(sql, cnn)
            da.Fill(dataTable)

        Catch ex As Exception
            MsgBox("Ha ocurrido un error al recuperar los datos. Detalles:" & vbNewLine & _
                   ex.ToString(), MsgBoxStyle.Information)
        Finally
            Try
                ' cnn is still Nothing if Abrir failed; the empty Catch absorbs that case and any
                ' error while closing.
                cnn.Close()
            Catch
            End Try
        End Try

        Return dataTable
    End Function

    ''' <summary>
    ''' Returns True when the opening code exists in APERTURACAJA. An error also returns False after
    ''' a message, so a missing opening and a failed query look the same to the caller.
    ''' </summary>
    Function ExisteApertura(numapertura As Integer) As Boolean
        Try
            Dim count As Integer = CInt(sentFuncion.ExecuteScalar("SELECT COUNT(1) FROM APERTURACAJA WHERE CODAPERTURA =" & numapertura))
            Return count > 0
        Catch ex As Exception
            MsgBox("Ha ocurrido un error al recuperar los datos. Detalles:" & vbNewLine & _
                   ex.ToString(), MsgBoxStyle.Information)
        Finally
        End Try
        Return False
    End Function

    ''' <summary>
    ''' Same count, limited to the given box, so an opening that exists under another box counts as
    ''' not belonging.
    ''' </summary>
    Function AperturaPerteneceALaCaja(numapertura As Integer, numcaja As Integer) As Boolean
        Try
            Dim count As Integer = CInt(sentFuncion.ExecuteScalar("SELECT COUNT(1) FROM APERTURACAJA WHERE CODAPERTURA =" & numapertura & " AND NUMCAJA =" & numcaja))
            Return count > 0
        Catch ex As Exception
            MsgBox("Ha ocurrido un error al recuperar los datos. Detalles:" & vbNewLine & _
                   ex.ToString(), MsgBoxStyle.Information)
        Finally
        End Try
        Return False
    End Function

    ''' <summary>
    ''' Returns True once any closing references the opening; RealizarCierreAPERTURA is the method
    ''' that writes that reference.
    ''' </summary>
    Function AperturaCerrada(numapertura As Integer) As Boolean
        Try
            Dim count As Integer = CInt(sentFuncion.ExecuteScalar("SELECT COUNT(1) FROM CAJACIERRE WHERE CODAPERTURA =" & numapertura))
            Return count > 0
        Catch ex As Exception
            MsgBox("Ha ocurrido un error al recuperar los datos. Detalles:" & vbNewLine & _
                   ex.ToString(), MsgBoxStyle.Information)
        Finally
        End Try
        Return False
    End Function

    ''' <summary>
    ''' Creates an opening for the box and returns its new CODAPERTURA. On any failure it rolls
    ''' back, shows a message and returns Nothing, which an Integer receives as 0.
    ''' </summary>
    Function AbrirCaja(numcaja As Integer, fechaapertura As Date, DesSucursal As String, codUsuario As Integer, codEmpresa As Integer) As Integer
        Dim ABD As New ABD
        Dim cnn As SqlConnection = Nothing
        Dim trans As SqlTransaction = Nothing

        Try
            cnn = ABD.Abrir()
            trans = cnn.BeginTransaction("RealizarApertura")

            ' The new code is the highest codapertura across all boxes plus 1, or 1 when the table
            ' is empty. It is computed in the same batch as the insert, and the final SELECT
            ' returns it to ExecuteScalar. fechaapertura is joined in as quoted text, so its
            ' format follows the current culture's Date-to-string conversion.
            sql = "Declare @codigo as Numeric(9) = (select isnull(max(codapertura),0) +1 from APERTURACAJA);" & _
                    "Insert into APERTURACAJA (CodApertura, NumCaja, FechaApertura, Fecgra) values (@codigo, " & numcaja & ", '" & fechaapertura & "', GetDate()) " & vbNewLine & _
                    "Select @codigo/*Selecciona lo insertado*/"

            cmd = New SqlCommand(sql, cnn)
            cmd.Transaction = trans

            Dim codigofinal As Integer = CInt(cmd.ExecuteScalar)

            'Auditoria
            auditoria.InsertarMovimiento("Apertura de Caja", _
                                        DesSucursal, _
                                        "", _
                                        codigofinal, _
                                        "", _
                                        cotizacion1, _
                                        cotizacion2, _
                                        fechaapertura, _
                                        "", _
                                        "", _
                                        importe, _
                                        0, _
                                        1, _
                                        0, _
                                        0, _
                                        codUsuario, _
                                        codEmpresa, _
                                        cmd)

            trans.Commit()

            Return codigofinal

        Catch ex As Exception
            Try
                ' trans is still Nothing if opening the connection or starting the transaction
                ' failed; the empty Catch absorbs that case.
                trans.Rollback("RealizarApertura")
            Catch
            End Try
            MsgBox("Ha ocurrido un error al insertar los datos. Detalles:" & vbNewLine & _
                   ex.ToString(), MsgBoxStyle.Information)
        Finally
            Try
                cnn.Close()
            Catch
            End Try
        End Try

        Return Nothing
    End Function

    ''' <summary>
    ''' Returns an open reader with the saved balance rows of the box's closing on the exact date
    ''' given, together with form-of-payment and currency descriptions. SALDOCIERRE is returned as
    ''' IMPORTE, and the column names match those RealizarCierre reads from dtSaldo. Closing the
    ''' reader closes the connection. On error it shows the message and returns Nothing.
    ''' </summary>
    Public Function DsRecorrerFormasCobroCierre(ByVal numcaja As Long, ByVal codigo_empresa As Long, ByVal Fecha_cierre As String) As SqlDataReader

        Dim comando As New SqlCommand
        Dim dr As SqlDataReader
        sql = ""
        sql = " SELECT CCI.NUMCIERRE, CS.CODFORCOBRO, RTRIM(TF.DESFORCOBRO) AS FORCOBRO, RTRIM(TF.NUMFORCOBRO) AS NUMFORCOBRO, CS.CODMONEDA, RTRIM(M.NUMMONEDA) AS MONEDA, " & _
        "CS.COTIZACION1, CS.COTIZACION2, CS.SALDOCIERRE AS IMPORTE " & _
        " FROM CAJACIERRE CCI INNER JOIN CAJASALDO CS ON CCI.NUMCIERRE = CS.NUMCIERRE " & _
        "INNER JOIN MONEDA M ON CS.CODMONEDA = M.CODMONEDA INNER JOIN TIPOFORMACOBRO TF ON TF.CODFORCOBRO = CS.CODFORCOBRO " & _
        "WHERE CCI.NUMCAJA = " & numcaja & " AND CCI.CODEMPRESA = " & codigo_empresa & " AND CCI.FECCIERRE = CAST(@Fecha_cierre AS DATETIME) "
        comando.Parameters.AddWithValue("@Fecha_cierre", If(Fecha_cierre, ""))
        Try

            cnn = ser.Abrir
            comando.Connection = cnn
            comando.CommandText = sql
            dr = comando.ExecuteReader(CommandBehavior.CloseConnection)

            Return dr

        Catch ex As Exception
            MsgBox(ex.ToString)
        Finally
        End Try

    End Function

    'Funcion para realizar el cierre automatico
    Public Function CierreAutomatico(ByVal Caja As String, ByVal Fecha As String, condicionesIngreso As String, condicionesEgreso As String, condicionesVenta As String, ByVal codigo_empresa As Long) As DataTable

        ' Builds the proposed closing totals for each form of payment and currency and returns
        ' them as a DataTable. On error it shows the message and returns Nothing, and the
        ' connection is closed in every case.
        Dim comando As New SqlCommand
        Dim dt As New DataTable
        sql = ""
        ' Combines four sets of movements with UNION ALL. The first is invoice payment lines from
        ' CAJAFORMACOBRO. The second is change given, with VUELTO made negative and labelled
        ' 'EFE'/'EFECTIVO'. The third is miscellaneous income with TIPOINGRESO 1. The fourth is
        ' expenses, with the sign reversed. The rows are then summed by NUMFORCOBRO, CONCEPTO,
        ' CODMONEDA and DESMONEDA. For example, a cash receipt of 120 with 20 in change nets to
        ' 100, but only if the cash form's trimmed codes are exactly 'EFE' and 'EFECTIVO'.
        ' ImporteInforme is each amount times COTIZACION1, so 100 at a rate of 7 gives 700.
        sql = "SELECT " & vbNewLine & _
              "    NUMFORCOBRO       AS CodForCobro," & vbNewLine & _
              "    CONCEPTO          AS ForCobro," & vbNewLine & _
              "    CODMONEDA         AS CodMoneda," & vbNewLine & _
              "    DESMONEDA         AS Moneda," & vbNewLine & _
              "    SUM(IMPORTE)      AS Importe," & vbNewLine & _
              "    SUM(IMPORTEINFORME) AS ImporteInforme" & vbNewLine & _
              "FROM (" & vbNewLine & _
              "    " & vbNewLine & _
              "    " & vbNewLine & _
              "    SELECT CONVERT(VARCHAR, CI.FECINGRESO, 103) AS FECHA," & vbNewLine & _
              "        C.NUMCAJA," & vbNewLine & _
              "        (RTRIM(C.NUMEROCAJA) + ' - ' + RTRIM(CB.DESCOBRADOR)) AS CAJA," & vbNewLine & _
              "        CI.FECINGRESO AS FECHAORDEN," & vbNewLine & _
              "        1 AS ORDEN," & vbNewLine & _
              "        'Ventas por Factura Contado' AS TITULO," & vbNewLine & _
              "        RTRIM(TF.NUMFORCOBRO) AS NUMFORCOBRO," & vbNewLine & _
              "        RTRIM(TF.DESFORCOBRO) AS CONCEPTO," & vbNewLine & _
              "        '' AS OBSERVACION," & vbNewLine & _
              "        M.CODMONEDA," & vbNewLine & _
              "        RTRIM(M.NUMMONEDA) AS NUMMONEDA," & vbNewLine & _
              "        RTRIM(M.DESMONEDA) AS DESMONEDA," & vbNewLine & _
              "        CF.IMPORTE," & vbNewLine & _
              "        (CF.IMPORTE * CF.COTIZACION1) AS IMPORTEINFORME," & vbNewLine & _
              "        ISNULL(RTRIM(T.NUMTIPOTARJE), '') AS NUMTARJETA," & vbNewLine & _
              "        ISNULL(RTRIM(DESTARJETA), '') AS TARJETA" & vbNewLine & _
              "    FROM CAJAINGRESOS CI" & vbNewLine & _
              "    INNER JOIN CAJA C ON CI.NUMCAJA = C.NUMCAJA" & vbNewLine & _
              "    INNER JOIN COBRADOR CB ON C.CODCOBRADOR = CB.CODCOBRADOR" & vbNewLine & _
              "    INNER JOIN CAJAFORMACOBRO CF ON CI.CODINGRESO = CF.CODINGRESO" & vbNewLine & _
              "    INNER JOIN TIPOFORMACOBRO TF ON CF.CODFORCOBRO = TF.CODFORCOBRO" & vbNewLine & _
              "    INNER JOIN MONEDA M ON CF.CODMONEDA = M.CODMONEDA" & vbNewLine & _
              "    LEFT JOIN CAJATARJETAS CJ ON CF.CODFORMACOBRO = CJ.CODFORMACOBRO" & vbNewLine & _
              "        AND CF.CODINGRESO = CJ.CODINGRESO" & vbNewLine & _
              "    LEFT JOIN TIPOTARJETA T ON CJ.CODTARJETA = T.CODTARJETA" & vbNewLine & _
              "    WHERE CI.CODEMPRESA = " & codigo_empresa & " " & condicionesIngreso & vbNewLine & _
              "" & vbNewLine & _
              "    UNION ALL" & vbNewLine & _
              "" & vbNewLine & _
              "    SELECT CONVERT(VARCHAR, CI.FECINGRESO, 103)," & vbNewLine & _
              "        C.NUMCAJA," & vbNewLine & _
              "        (RTRIM(C.NUMEROCAJA) + ' - ' + RTRIM(CB.DESCOBRADOR))," & vbNewLine & _
              "        CI.FECINGRESO," & vbNewLine & _
              "        1," & vbNewLine & _
              "        'Ventas por Factura Contado'," & vbNewLine & _
              "        'EFE'," & vbNewLine & _
              "        'EFECTIVO'," & vbNewLine & _
              "        ''," & vbNewLine & _
              "        M.CODMONEDA," & vbNewLine & _
              "        RTRIM(M.NUMMONEDA)," & vbNewLine & _
              "        RTRIM(M.DESMONEDA)," & vbNewLine & _
              "        -1 * CI.VUELTO," & vbNewLine & _
              "        -1 * (CI.VUELTO * CI.COTIZACION1)," & vbNewLine & _
              "        ''," & vbNewLine & _
              "        ''" & vbNewLine & _
              "    FROM CAJAINGRESOS CI" & vbNewLine & _
              "    INNER JOIN CAJA C ON CI.NUMCAJA = C.NUMCAJA" & vbNewLine & _
              "    INNER JOIN COBRADOR CB ON C.CODCOBRADOR = CB.CODCOBRADOR" & vbNewLine & _
              "    INNER JOIN MONEDA M ON CI.CODMONEDA = M.CODMONEDA" & vbNewLine & _
              "    WHERE CI.CODEMPRESA = " & codigo_empresa & " " & condicionesIngreso & vbNewLine & _
              "        AND CI.VUELTO IS NOT NULL" & vbNewLine & _
              "        AND CI.VUELTO > 0" & vbNewLine & _
              "UNION ALL" & vbNewLine & _
              "" & vbNewLine & _
              "SELECT CONVERT(VARCHAR(10), CI.FECINGRESO, 103) AS FECHA," & vbNewLine & _
              "	C.NUMCAJA AS NUMCAJA," & vbNewLine & _
              "	(RTRIM(C.NUMEROCAJA) + ' - ' + RTRIM(CB.DESCOBRADOR)) AS CAJA," & vbNewLine & _
              "	CAST(CI.FECINGRESO AS DATETIME) AS FECHAORDEN," & vbNewLine & _
              "	4 AS ORDEN," & vbNewLine & _
              "	'Ingresos Varios' AS TITULO," & vbNewLine & _
              "	RTRIM(TF.NUMFORCOBRO) AS NUMFORCOBRO," & vbNewLine & _
              "	RTRIM(TF.DESFORCOBRO) AS CONCEPTO," & vbNewLine & _
              "	'' AS OBSERVACION," & vbNewLine & _
              "	CI.CODMONEDA AS CODMONEDA," & vbNewLine & _
              "	RTRIM(M.NUMMONEDA) AS NUMMONEDA," & vbNewLine & _
              "	RTRIM(M.DESMONEDA) AS DESMONEDA," & vbNewLine & _
              "	CI.IMPORTE AS IMPORTE," & vbNewLine & _
              "	(CI.IMPORTE * CI.COTIZACION1) AS IMPORTEINFORME," & vbNewLine & _
              "	'' AS NUMTARJETA," & vbNewLine & _
              "	'' AS TARJETA" & vbNewLine & _
              "FROM CAJAINGRESOS CI" & vbNewLine & _
              "INNER JOIN CAJA C ON CI.NUMCAJA = C.NUMCAJA" & vbNewLine & _
              "INNER JOIN TIPOEGRESO TE ON CI.CODTIPOEGRESO = TE.CODTIPOEGRESO" & vbNewLine & _
              "INNER JOIN MONEDA M ON CI.CODMONEDA = M.CODMONEDA" & vbNewLine & _
              "INNER JOIN COBRADOR CB ON C.CODCOBRADOR = CB.CODCOBRADOR" & vbNewLine & _
              "INNER JOIN TIPOFORMACOBRO TF ON TF.CODFORCOBRO = CI.CODFORCOBRO" & vbNewLine & _
              "WHERE CI.CODEMPRESA = " & codigo_empresa & " " & condicionesIngreso & vbNewLine & _
              "	AND CI.TIPOINGRESO = 1" & vbNewLine & _
              "" & vbNewLine & _
              "	UNION ALL" & vbNewLine & _
              "" & vbNewLine & _
              "	SELECT CONVERT(VARCHAR(10), CE.FECHAMOVIMIENTO, 103) AS FECHA," & vbNewLine & _
              "	C.NUMCAJA AS NUMCAJA," & vbNewLine & _
              "	(RTRIM(C.NUMEROCAJA) + ' - ' + RTRIM(CB.DESCOBRADOR)) AS CAJA," & vbNewLine & _
              "	CE.FECHAMOVIMIENTO AS FECHAORDEN," & vbNewLine & _
              "	5 AS ORDEN," & vbNewLine & _
              "	'Egresos Varios' AS TITULO," & vbNewLine & _
              "	RTRIM(TF.NUMFORCOBRO) AS NUMFORCOBRO," & vbNewLine & _
              "	RTRIM(TF.DESFORCOBRO) AS CONCEPTO," & vbNewLine & _
              "	RTRIM(CE.OBSERVACION)," & vbNewLine & _
              "	CE.CODMONEDA AS CODMONEDA," & vbNewLine & _
              "	RTRIM(M.NUMMONEDA) AS NUMMONEDA," & vbNewLine & _
              "	RTRIM(M.DESMONEDA) AS DESMONEDA," & vbNewLine & _
              "	 - CE.IMPORTE AS IMPORTE, /* EL EGRESO DEBE RESTAR */" & vbNewLine & _
              "	 - (CE.IMPORTE * CE.COTIZACION1) AS IMPORTEINFORME," & vbNewLine & _
              "	'' AS NUMTARJETA," & vbNewLine & _
              "	'' AS TARJETA" & vbNewLine & _
              "FROM CAJAEGRESOS CE" & vbNewLine & _
              "INNER JOIN CAJA C ON CE.NUMCAJA = C.NUMCAJA" & vbNewLine & _
              "INNER JOIN TIPOEGRESO TE ON CE.CODTIPOEGRESO = TE.CODTIPOEGRESO" & vbNewLine & _
              "INNER JOIN MONEDA M ON CE.CODMONEDA = M.CODMONEDA" & vbNewLine & _
              "INNER JOIN COBRADOR CB ON C.CODCOBRADOR = CB.CODCOBRADOR" & vbNewLine & _
              "INNER JOIN TIPOFORMACOBRO TF ON TF.CODFORCOBRO = CE.CODFORCOBRO" & vbNewLine & _
              "WHERE CE.CODEMPRESA = " & codigo_empresa & " " & condicionesEgreso & vbNewLine & _
              ") AS T" & vbNewLine & _
              "" & vbNewLine & _
              "GROUP BY " & vbNewLine & _
              "    NUMFORCOBRO," & vbNewLine & _
              "    CONCEPTO," & vbNewLine & _
              "    CODMONEDA," & vbNewLine & _
              "    DESMONEDA" & vbNewLine & _
              "" & vbNewLine & _
              "ORDER BY CONCEPTO"

        Try

            cnn = New SqlConnection
            cnn = ser.Abrir
            comando.Connection = cnn
            comando.CommandText = sql
            Dim da As New SqlDataAdapter(comando)
            ' Fill uses the connection that is already open and leaves it open; the Finally block
            ' closes it.
            da.Fill(dt)
            Return dt


        Catch ex As Exception
            MsgBox(ex.ToString)
        Finally
            ser.Cerrar(cnn)
        End Try

    End Function

End Class
