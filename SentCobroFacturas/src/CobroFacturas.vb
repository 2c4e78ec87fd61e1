''' <summary>
''' Records, deletes and reads back cash receipts that settle sales invoices. Each receipt is a
''' header row in CAJAINGRESOS plus child rows that share its CODINGRESO: linked invoices, payment
''' lines, cheques, cards and credit notes. Insertar and Eliminar open a connection through ser and
''' run every statement and the audit entry on one command inside one named transaction, so each
''' commits or rolls back as a unit; ActualizaCobrador does the same for a single update. The
''' DsRecorrer methods read a stored receipt back, either as DataSets filled and closed here or as
''' readers that close their own connection. Connection, transaction, SQL text, adapter and amount
''' strings live in class fields that every call reassigns.
''' </summary>
Public Class CobroFacturas

#Region "Declaracion de Variable"
    ''' <summary>
    ''' Every connection used in this class is opened with ser.Abrir and, in the methods that close
    ''' it themselves, released with ser.Cerrar.
    ''' </summary>
    Dim ser As New BD.ABD
    Dim auditoria As New SentAuditoria.Auditoria
    ''' <summary>
    ''' funcion and max are two separate instances of the same class. Here funcion looks up invoice
    ''' numbers and the credit note comprobante, while max supplies the new receipt key and the
    ''' texts for the audit record.
    ''' </summary>
    Dim funcion As New Funcion.Funcion 'Para utilizar Funciones	
    Dim max As New Funcion.Funcion
    ''' <summary>
    ''' Each method overwrites sql with the statement it is about to run, so its value never carries
    ''' over from one call to the next.
    ''' </summary>
    Dim sql As String
    ''' <summary>
    ''' Holds the transaction of whichever write method ran last. Its name is passed again to
    ''' Rollback so that the same transaction is undone.
    ''' </summary>
    Dim myTrans As SqlClient.SqlTransaction
    Dim ds As DataSet
    Dim da As SqlClient.SqlDataAdapter
    Dim cnn As SqlClient.SqlConnection
    ''' <summary>
    ''' These fields hold one payment line's two rates and its amount after conversion from the
    ''' grid's number format. Every loop in Insertar and the total in Eliminar reuse them.
    ''' </summary>
    Dim strCotizacion1, strCotizacion2, strImporte As String
#End Region 'Variables

#Region "Insert Cobro Facturas"
    ''' <summary>
    ''' Writes one receipt: the header, then one link row per invoice, one row per payment line, and
    ''' the cheque, card and credit note detail rows. dtFormaCobro needs a primary key on the column
    ''' that holds Linea, because the detail rows find their payment line with Rows.Find. Returns
    ''' True after commit and False after any error, which rolls back everything written.
    ''' </summary>
    Public Function Insertar(ByVal fechaIngreso As String, ByVal codMoneda As Long, ByVal cotizacion1 As String, ByVal cotizacion2 As String, ByVal vuelto As String, ByRef dtFacturasCobradas As DataTable, ByRef dtFormaCobro As DataTable, ByRef dtCheque As DataTable, ByVal dtTarjeta As DataTable, ByVal dtNotaCredito As DataTable, ByVal numCaja As Long, ByVal codSucursal As Long, ByVal codUsuario As Long, ByVal codEmpresa As Long, ByVal comproplanilla As String, ByVal nroplanilla As String, ByVal codcobrador As Long, ByVal codApertura As Long) As Boolean
        Dim cmd As New SqlClient.SqlCommand
        Dim i, linea As Integer
        Dim dtrow As DataRow
        Dim codigoIngreso, codNotaCredito As Long
        cnn = ser.Abrir
        ' The key is fetched on the new connection before the transaction starts. It then becomes
        ' CODINGRESO of the header and of every child row written below.
        codigoIngreso = max.MaximoMas1("CODINGRESO", "CAJAINGRESOS", cnn)
        ' The name given here is passed again to Rollback in the Catch block.
        myTrans = cnn.BeginTransaction(IsolationLevel.ReadCommitted, "InsertarIngreso")
        cmd.Connection = cnn
        cmd.Transaction = myTrans
        Dim valorPlanilla As Object = nroplanilla
        Dim valorComproPlanilla As Object = comproplanilla
        ' An empty planilla number or "0" stores NULL in both planilla columns. Any other number
        ' is stored together with comproplanilla as given.
        If nroplanilla = "" Or nroplanilla = "0" Then
            valorPlanilla = DBNull.Value
            valorComproPlanilla = DBNull.Value
        End If
        Try    'Tabla Caja - Ingresos
            ' Numeric codes are concatenated into the text, while rates, change, date and planilla
            ' go in as parameters. TIPOINGRESO 0 is the value DsRecorrerCodigo filters on, and
            ' FECGRA takes the server's clock.
            sql = "" : sql =
             " INSERT INTO CAJAINGRESOS(CODINGRESO, TIPOINGRESO, CODUSUARIO, CODEMPRESA, 
                          NUMCAJA, CODMONEDA, COTIZACION1, COTIZACION2, VUELTO, 
                          FECINGRESO, FECGRA, OBSERVACION, CODCOMPROBANTEPLA, NUMEROPLANILLA, CODCOBRADOR,CODAPERTURA) 
 VALUES(" & codigoIngreso & ", 0, " & codUsuario & ", " & codEmpresa & ", 
        " & numCaja & ", " & codMoneda & ", @COTIZACION1, @COTIZACION2, @VUELTO, 
        @FECINGRESO, GETDATE(), '', @CODCOMPROBANTEPLA, @NUMEROPLANILLA, " & codcobrador & ", " & codApertura & ") "
            cmd.CommandText = sql
            cmd.Parameters.AddWithValue("@COTIZACION1", cotizacion1)
            cmd.Parameters.AddWithValue("@COTIZACION2", cotizacion2)
            cmd.Parameters.AddWithValue("@VUELTO", vuelto)
            cmd.Parameters.AddWithValue("@FECINGRESO", fechaIngreso)
            cmd.Parameters.AddWithValue("@CODCOMPROBANTEPLA", valorComproPlanilla)
            cmd.Parameters.AddWithValue("@NUMEROPLANILLA", valorPlanilla)
            cmd.ExecuteNonQuery()
            ' Clearing the parameters after each execute keeps this statement's parameters off the
            ' next one, since the same command object is reused for every insert.
            cmd.Parameters.Clear()
            Dim numFacturaCobrada, nroFacturaCobrada As String
            numFacturaCobrada = ""
            nroFacturaCobrada = ""
            ' Besides inserting one link row per invoice, this loop builds the invoice list for
            ' the audit text. For example, invoices numbered 001 and 002 give "001 - 002".
            For i = 0 To dtFacturasCobradas.Rows.Count - 1 'Tabla Caja - Facturas Cobradas
                nroFacturaCobrada = funcion.Descripcion_Tabla("NUMVENTA", "VENTAS", "CODVENTA", dtFacturasCobradas.Rows(i).Item("CODVENTA"), codEmpresa)
                If i = 0 Then
                    numFacturaCobrada = nroFacturaCobrada
                Else
                    numFacturaCobrada = numFacturaCobrada & " - " & nroFacturaCobrada
                End If
                sql = "" : sql =
                       " INSERT INTO CAJAFACTURASCOBRADAS(CODINGRESO, CODVENTA) 
 VALUES(" & codigoIngreso & ", @CODVENTA)"
                cmd.CommandText = sql
                cmd.Parameters.AddWithValue("@CODVENTA", dtFacturasCobradas.Rows(i).Item("CodVenta"))
                cmd.ExecuteNonQuery()
                cmd.Parameters.Clear()
            Next
            ' Running total of every payment line's amount. After the number format is converted
            ' it is parsed with the invariant culture, and the result goes to the audit record.
            Dim importeFormaCobro As Decimal = 0
            For i = 0 To dtFormaCobro.Rows.Count - 1 'Tabla Caja - Forma de Cobro
                Dim definido, codbanco, cuenta, fechadef As String
                definido = dtFormaCobro.Rows(i).Item("DesDefinido")
                codbanco = dtFormaCobro.Rows(i).Item("CodBanco")
                cuenta = dtFormaCobro.Rows(i).Item("NumCuenta")
                fechadef = dtFormaCobro.Rows(i).Item("FechaDefinido")
                ' Each optional field is written either as a literal NULL in the SQL text or as a
                ' parameter. A field becomes NULL when it is empty, or, for CodBanco, when it is
                ' 0. Text values that are not empty are stored with one space added on each side.
                If dtFormaCobro.Rows(i).Item("DesDefinido") = "" Then
                    definido = "NULL"
                Else
                    definido = "@DESDEFINIDO"
                    cmd.Parameters.AddWithValue("@DESDEFINIDO", " " & dtFormaCobro.Rows(i).Item("DesDefinido") & " ")
                End If
                If dtFormaCobro.Rows(i).Item("CodBanco") = 0 Then
                    codbanco = "NULL"
                Else
                    codbanco = "@CODBANCO"
                    cmd.Parameters.AddWithValue("@CODBANCO", dtFormaCobro.Rows(i).Item("CodBanco"))
                End If
                If dtFormaCobro.Rows(i).Item("NumCuenta") = "" Then
                    cuenta = "NULL"
                Else
                    cuenta = "@NUMCUENTA"
                    cmd.Parameters.AddWithValue("@NUMCUENTA", " " & dtFormaCobro.Rows(i).Item("NumCuenta") & " ")
                End If
                If dtFormaCobro.Rows(i).Item("FechaDefinido") = "" Then
                    fechadef = "NULL"
                Else
                    fechadef = "@FECHADEFINIDO"
                    cmd.Parameters.AddWithValue("@FECHADEFINIDO", " " & dtFormaCobro.Rows(i).Item("FechaDefinido") & " ")
                End If
                strCotizacion1 = dtFormaCobro.Rows(i).Item("Cotizacion1")
                strCotizacion2 = dtFormaCobro.Rows(i).Item("Cotizacion2")
                strImporte = dtFormaCobro.Rows(i).Item("ImporteFormaCobro")

                ' Turns grid numbers that use a point for thousands and a comma for decimals into
                ' point-decimal text. For example, "1.234,50" becomes "1234,50" and then
                ' "1234.50".
                strCotizacion1 = strCotizacion1.Replace(".", "")
                strCotizacion1 = strCotizacion1.Replace(",", ".")
                strCotizacion2 = strCotizacion2.Replace(".", "")
                strCotizacion2 = strCotizacion2.Replace(",", ".")
                strImporte = strImporte.Replace(".", "")
                strImporte = strImporte.Replace(",", ".")
                ' If an amount is still not numeric after conversion, Decimal.Parse throws. The
                ' Catch block then rolls back the header and every row inserted so far.
                importeFormaCobro = importeFormaCobro + Decimal.Parse(strImporte, Globalization.CultureInfo.InvariantCulture)

                ' Linea is stored as CODFORMACOBRO, the per-receipt line number that cheque, card
                ' and credit note rows use to point back to this row. The optional parameters are
                ' added before CommandText is set, and they exist only when the matching
                ' placeholder appears in the text.
                sql = "" : sql =
                       " INSERT INTO CAJAFORMACOBRO(CODFORMACOBRO, CODINGRESO, CODFORCOBRO, 
                            CODMONEDA, COTIZACION1, COTIZACION2, 
                            IMPORTE, DESDEFINIDO, CODBANCO, NUMCUENTA, FECHADEFINIDO) 
 VALUES(@LINEA, " & codigoIngreso & ", @CODFORCOBRO, 
        @CODMONEDA, @COTIZACION1, @COTIZACION2, 
        @IMPORTE, " & definido & ", " & codbanco & ", " & cuenta & ", " & fechadef & ")"
                cmd.CommandText = sql
                cmd.Parameters.AddWithValue("@LINEA", dtFormaCobro.Rows(i).Item("Linea"))
                cmd.Parameters.AddWithValue("@CODFORCOBRO", dtFormaCobro.Rows(i).Item("CodForCobro"))
                cmd.Parameters.AddWithValue("@CODMONEDA", dtFormaCobro.Rows(i).Item("CodMoneda"))
                ' Rates and amount are sent as point-decimal strings, leaving the conversion to
                ' the column type to the server.
                cmd.Parameters.AddWithValue("@COTIZACION1", strCotizacion1)
                cmd.Parameters.AddWithValue("@COTIZACION2", strCotizacion2)
                cmd.Parameters.AddWithValue("@IMPORTE", strImporte)
                cmd.ExecuteNonQuery()
                cmd.Parameters.Clear()
            Next
            ' From dtCheque the insert takes only the bank, number, state, due date and drawer.
            ' Currency, rates and amount come from the payment line with the same Linea.
            For i = 0 To dtCheque.Rows.Count - 1 'Tabla Caja - Cheques recibidos
                linea = dtCheque.Rows(i).Item("Linea")
                ' Rows.Find throws when dtFormaCobro has no primary key. When no row matches it
                ' returns Nothing, so the next line throws. Either way the whole receipt is rolled
                ' back.
                dtrow = dtFormaCobro.Rows.Find(linea)
                strCotizacion1 = dtrow.Item("Cotizacion1")
                strCotizacion2 = dtrow.Item("Cotizacion2")
                strImporte = dtrow.Item("ImporteFormaCobro")

                strCotizacion1 = strCotizacion1.Replace(".", "")
                strCotizacion1 = strCotizacion1.Replace(",", ".")
                strCotizacion2 = strCotizacion2.Replace(".", "")
                strCotizacion2 = strCotizacion2.Replace(",", ".")
                strImporte = strImporte.Replace(".", "")
                strImporte = strImporte.Replace(",", ".")
                ' Branch, user and company come from the method's arguments rather than from the
                ' cheque row, and FECGRA takes the server's clock.
                sql = "" : sql =
               " INSERT INTO CAJACHEQUESRECIBIDOS(CODFORMACOBRO, CODINGRESO, 
                                  CODBANCO, NUMCHEQUE, 
                                  CODMONEDA, CODSUCURSAL, CODESTADO, CODUSUARIO, 
                                  CODEMPRESA, FECHAVCTO, IMPORTE, 
                                  COTIZACION1, COTIZACION2, FECGRA, LIBRADOR) 
 VALUES(" & linea & ", " & codigoIngreso & ", 
        @CODBANCO, @NUMCHEQUE, " & "
        @CODMONEDA, " & codSucursal & ", @CODESTADO, " & codUsuario & ", " & "
        " & codEmpresa & ", @FECHAVCTO, @IMPORTE, " & "
        @COTIZACION1, @COTIZACION2, GETDATE(), @LIBRADOR) "
                cmd.CommandText = sql
                cmd.Parameters.AddWithValue("@CODBANCO", dtCheque.Rows(i).Item("CodBanco"))
                cmd.Parameters.AddWithValue("@CODMONEDA", dtrow.Item("CodMoneda"))
                cmd.Parameters.AddWithValue("@CODESTADO", dtCheque.Rows(i).Item("CodEstado"))
                cmd.Parameters.AddWithValue("@IMPORTE", strImporte)
                cmd.Parameters.AddWithValue("@COTIZACION1", strCotizacion1)
                cmd.Parameters.AddWithValue("@COTIZACION2", strCotizacion2)
                cmd.Parameters.AddWithValue("@NUMCHEQUE", CStr(dtCheque.Rows(i).Item("Numero")))
                cmd.Parameters.AddWithValue("@FECHAVCTO", CStr(dtCheque.Rows(i).Item("Vencimiento")))
                cmd.Parameters.AddWithValue("@LIBRADOR", CStr(dtCheque.Rows(i).Item("Librador")))
                cmd.ExecuteNonQuery()
                cmd.Parameters.Clear()
            Next
            ' Cards follow the same lookup as cheques. Each card row is stored with ESTADO fixed
            ' at 0, and its amount, currency and rates are copied from the matching payment line.
            For i = 0 To dtTarjeta.Rows.Count - 1 'Tabla Caja - Tarjeta
                linea = dtTarjeta.Rows(i).Item("Linea")
                dtrow = dtFormaCobro.Rows.Find(linea)
                strCotizacion1 = dtrow.Item("Cotizacion1")
                strCotizacion2 = dtrow.Item("Cotizacion2")
                strImporte = dtrow.Item("ImporteFormaCobro")

                strCotizacion1 = strCotizacion1.Replace(".", "")
                strCotizacion1 = strCotizacion1.Replace(",", ".")
                strCotizacion2 = strCotizacion2.Replace(".", "")
                strCotizacion2 = strCotizacion2.Replace(",", ".")
                strImporte = strImporte.Replace(".", "")
                strImporte = strImporte.Replace(",", ".")

                sql = "" : sql =
             " INSERT CAJATARJETAS(CODFORMACOBRO, CODINGRESO, CODTARJETA, 
                     NUMTARJETA, IMPORTE, ESTADO, CODMONEDA, 
                     COTIZACION1, COTIZACION2) 
 VALUES(" & linea & ", " & codigoIngreso & ", @CODTARJETA, 
        @NUMTARJETA, @IMPORTE, 0, @CODMONEDA, 
        @COTIZACION1, @COTIZACION2) "
                cmd.CommandText = sql
                cmd.Parameters.AddWithValue("@CODTARJETA", dtTarjeta.Rows(i).Item("CodTarjeta"))
                cmd.Parameters.AddWithValue("@NUMTARJETA", dtTarjeta.Rows(i).Item("Numero"))
                cmd.Parameters.AddWithValue("@IMPORTE", strImporte)
                cmd.Parameters.AddWithValue("@CODMONEDA", dtrow.Item("CodMoneda"))
                cmd.Parameters.AddWithValue("@COTIZACION1", strCotizacion1)
                cmd.Parameters.AddWithValue("@COTIZACION2", strCotizacion2)
                cmd.ExecuteNonQuery()
                cmd.Parameters.Clear()
            Next 'Tabla Caja - Nota de Credito
            ' Looks up the comprobante code stored with every credit note row of this receipt.
            ' When the lookup gives 0, the fallback below is used.
            codNotaCredito = funcion.Validar_Tabla("CODCOMPROBANTE", "TIPOCOMPROBANTE", "NCREDITO", 1, codEmpresa)
            For i = 0 To dtNotaCredito.Rows.Count - 1
                linea = dtNotaCredito.Rows(i).Item("Linea")
                dtrow = dtFormaCobro.Rows.Find(linea)
                ' Once the code is nonzero it is never changed again, so every credit note in the
                ' receipt shares it. For example, if the lookup gives 0 and the first note's
                ' payment line has CODFORCOBRO 7, all notes are stored with 7.
                If codNotaCredito = 0 Then
                    codNotaCredito = dtrow("CODFORCOBRO")
                End If
                strCotizacion1 = dtrow.Item("Cotizacion1")
                strCotizacion2 = dtrow.Item("Cotizacion2")
                strImporte = dtrow.Item("ImporteFormaCobro")

                strCotizacion1 = strCotizacion1.Replace(".", "")
                strCotizacion1 = strCotizacion1.Replace(",", ".")
                strCotizacion2 = strCotizacion2.Replace(".", "")
                strCotizacion2 = strCotizacion2.Replace(",", ".")
                strImporte = strImporte.Replace(".", "")
                strImporte = strImporte.Replace(",", ".")

                ' The credit note row stores ESTADO 0 and the shared comprobante code in the text.
                ' The note number, amount, currency and rates go in as parameters.
                sql = "" : sql =
             " INSERT CAJANOTACREDITO(CODFORMACOBRO, CODINGRESO, CODCOMPROBANTE, NUMNOTACREDITO, 
                        IMPORTE, ESTADO, CODMONEDA, COTIZACION1, COTIZACION2) 
 VALUES(" & linea & ", " & codigoIngreso & ", " & codNotaCredito & ", " &
    "@NUMNOTACREDITO, " & "
        @IMPORTE, 0, @CODMONEDA, @COTIZACION1, @COTIZACION2) "
                cmd.CommandText = sql
                cmd.Parameters.AddWithValue("@NUMNOTACREDITO", dtNotaCredito.Rows(i).Item("Numero"))
                cmd.Parameters.AddWithValue("@IMPORTE", strImporte)
                cmd.Parameters.AddWithValue("@CODMONEDA", dtrow.Item("CodMoneda"))
                cmd.Parameters.AddWithValue("@COTIZACION1", strCotizacion1)
                cmd.Parameters.AddWithValue("@COTIZACION2", strCotizacion2)
                cmd.ExecuteNonQuery()
                cmd.Parameters.Clear()
            Next
            ' An invoice list longer than 400 characters is cut to its first 399 characters before
            ' it reaches the audit description.
            If Len(numFacturaCobrada) > 400 Then
                numFacturaCobrada = numFacturaCobrada.Substring(0, 399)
            End If
            'Insert Auditoria de Ingreso
            auditoria.InsertarMovimiento("Caja - Cobro Factura Contado", max.Descripcion_Tabla("DESSUCURSAL", "SUCURSAL", "CODSUCURSAL", codSucursal, codEmpresa), "Nro. Caja " & max.Descripcion_Tabla("NUMEROCAJA", "CAJA", "NUMCAJA", numCaja, codEmpresa), codigoIngreso, max.Descripcion_Tabla("DESMONEDA", "MONEDA", "CODMONEDA", codMoneda, codEmpresa), cotizacion1, cotizacion2, fechaIngreso, fechaIngreso, " Factura/s Nro. " & numFacturaCobrada, importeFormaCobro, dtFacturasCobradas.Rows.Count, 1, 0, 0, codUsuario, codEmpresa, cmd)
            ' The commit comes only after the audit call, which receives this same command
            ' carrying the open transaction.
            myTrans.Commit()
            Return True
        Catch ex As Exception
            Try
                ' Undoes the header and every child row inserted before the failure.
                myTrans.Rollback("InsertarIngreso")
            Catch excla As Exception
                ' If the rollback itself fails while the transaction still has a connection, the
                ' method returns False without any message. If the connection is already gone,
                ' execution falls through and the original error is shown.
                If Not myTrans.Connection Is Nothing Then
                    Return False
                End If
            End Try
            ' The message shown is the original failure, not any rollback error.
            MsgBox(ex.Message)
            Return False
        Finally
            ' The Finally block runs even after the Returns in Try and Catch, so the connection is
            ' closed on every path.
            ser.Cerrar(cnn)
        End Try
    End Function

#End Region 'Funcion Insert	

#Region "Delete Cobro Facturas"
    ''' <summary>
    ''' Removes a receipt by codIngreso alone. The DataTables and the other arguments only supply
    ''' the audit text and total, and the codes arrive as strings for the description lookups.
    ''' </summary>
    Public Function Eliminar(ByVal codIngreso As Long, ByVal dtfacturascobradas As DataTable, ByVal dtformacobro As DataTable, ByVal codmoneda As String, ByVal cotizacion1 As String, ByVal cotizacion2 As String, ByVal Numcaja As String, ByVal fechaingreso As String, ByVal codsucursal As String, ByVal codusuario As String, ByVal codempresa As String) As Boolean
        Dim cmd As New SqlClient.SqlCommand
        cnn = ser.Abrir
        myTrans = cnn.BeginTransaction(IsolationLevel.ReadCommitted, "EliminarIngreso")
        cmd.Connection = cnn
        cmd.Transaction = myTrans
        Try
            ' Both rates get the same format conversion used for payment lines before they reach
            ' the audit record. For example, "6.850,00" becomes "6850.00".
            cotizacion1 = cotizacion1.Replace(".", "")
            cotizacion1 = cotizacion1.Replace(",", ".")
            cotizacion2 = cotizacion2.Replace(".", "")
            cotizacion2 = cotizacion2.Replace(",", ".")
            Dim numFacturaCobrada As String
            Dim nroFacturaCobrada As String
            numFacturaCobrada = ""
            nroFacturaCobrada = ""
            ' Builds the same " - "-joined invoice list as Insertar, from the invoices the caller
            ' passes in.
            For i As Integer = 0 To dtfacturascobradas.Rows.Count - 1
                nroFacturaCobrada = funcion.Descripcion_Tabla("NUMVENTA", "VENTAS", "CODVENTA", dtfacturascobradas.Rows(i)("CODVENTA"), codempresa)
                If i = 0 Then
                    numFacturaCobrada = nroFacturaCobrada
                Else
                    numFacturaCobrada = numFacturaCobrada & " - " & nroFacturaCobrada
                End If
            Next
            ' The audited total is recomputed from the payment lines the caller passes. It is not
            ' read from the rows being deleted.
            Dim importeFormaCobro As Decimal = 0
            For k As Integer = 0 To dtformacobro.Rows.Count - 1
                strImporte = dtformacobro.Rows(k).Item("ImporteFormaCobro")
                strImporte = strImporte.Replace(".", "")
                strImporte = strImporte.Replace(",", ".")
                importeFormaCobro = importeFormaCobro + Decimal.Parse(strImporte, Globalization.CultureInfo.InvariantCulture)
            Next
            ' Detail tables are cleared before CAJAINGRESOS, and every delete is limited to this
            ' CODINGRESO. A code with no rows deletes nothing, yet the audit entry is still
            ' written and committed.
            sql = "" : sql = "DELETE FROM CAJACHEQUESRECIBIDOS WHERE CODINGRESO = " & codIngreso & " "
            cmd.CommandText = sql
            cmd.ExecuteNonQuery()
            sql = "" : sql = "DELETE FROM CAJANOTACREDITO WHERE CODINGRESO = " & codIngreso & " "
            cmd.CommandText = sql
            cmd.ExecuteNonQuery()
            sql = "" : sql = "DELETE FROM CAJATARJETAS WHERE CODINGRESO = " & codIngreso & " "
            cmd.CommandText = sql
            cmd.ExecuteNonQuery()
            sql = "" : sql = "DELETE FROM CAJAFORMACOBRO WHERE CODINGRESO = " & codIngreso & " "
            cmd.CommandText = sql
            cmd.ExecuteNonQuery()
            sql = "" : sql = "DELETE FROM CAJAFACTURASCOBRADAS WHERE CODINGRESO = " & codIngreso & " "
            cmd.CommandText = sql
            cmd.ExecuteNonQuery()
            sql = "" : sql = "DELETE FROM CAJAINGRESOS WHERE CODINGRESO = " & codIngreso & " "
            cmd.CommandText = sql
            cmd.ExecuteNonQuery()
            ' The audit call passes 0, 0, 1 in the positions where Insertar passes 1, 0, 0, and it
            ' runs on the same command inside the transaction.
            auditoria.InsertarMovimiento("Caja - Cobro Factura Contado", max.Descripcion_Tabla("DESSUCURSAL", "SUCURSAL", "CODSUCURSAL", codsucursal, codempresa), "Nro. Caja " & max.Descripcion_Tabla("NUMEROCAJA", "CAJA", "NUMCAJA", Numcaja, codempresa), codIngreso, max.Descripcion_Tabla("DESMONEDA", "MONEDA", "CODMONEDA", codmoneda, codempresa), cotizacion1, cotizacion2, fechaingreso, fechaingreso, " Factura/s Nro. " & numFacturaCobrada, importeFormaCobro, dtfacturascobradas.Rows.Count, 0, 0, 1, codusuario, codempresa, cmd)
            myTrans.Commit()
            Return True
        Catch ex As Exception
            Try
                ' Rolls back all six deletes and the audit entry together. The handling that
                ' follows matches Insertar: False with no message if the rollback fails while a
                ' connection remains, otherwise the original error is shown.
                myTrans.Rollback("EliminarIngreso")
            Catch excla As Exception
                If Not myTrans.Connection Is Nothing Then
                    Return False
                End If
            End Try
            MsgBox(ex.Message)
            Return False
        Finally
            ser.Cerrar(cnn)
        End Try
    End Function
#End Region 'Funcion Delete	

#Region "CargarGrilla"

    ''' <summary>
    ''' Returns the receipt keys for one company and cash box, limited to TIPOINGRESO 0 as written
    ''' by Insertar, in no set order. There is no Catch, so errors reach the caller after Finally
    ''' closes the connection.
    ''' </summary>
    Public Function DsRecorrerCodigo(ByVal numcaja As Long, ByVal codEmpresa As Long) As DataSet
        cnn = ser.Abrir
        sql = "" : sql = " SELECT 
 CODINGRESO AS CODINGRESO 
 FROM CAJAINGRESOS 
 WHERE CODEMPRESA = " & codEmpresa & " AND NUMCAJA = " & numcaja & " AND TIPOINGRESO = 0 "

        da = New SqlClient.SqlDataAdapter(sql, cnn)
        ds = New DataSet
        Try
            da.Fill(ds)
        Finally
            ser.Cerrar(cnn)
        End Try
        Return ds
    End Function
    ''' <summary>
    ''' Reads one receipt header with its currency and collector. The LEFT JOIN keeps receipts
    ''' without a collector and reports them as 0 and empty text. FECHAINGRESO uses style 103
    ''' (dd/mm/yyyy), and a NULL planilla reads back as 0, the value Insertar treats as no planilla.
    ''' </summary>
    Public Function DsRecorrerDescripcion(ByVal CodigoIngreso As Long, ByVal codEmpresa As Long) As DataSet
        cnn = ser.Abrir
        sql = "" : sql = " SELECT 
 I.CODINGRESO AS CODINGRESO, I.CODMONEDA AS CODMONEDA, RTRIM(M.NUMMONEDA) AS NUMMONEDA, RTRIM(M.DESMONEDA) AS DESMONEDA, 
 ISNULL(I.COTIZACION1, 0) AS COTIZACION1, ISNULL(I.COTIZACION2, 0) AS COTIZACION2, 
 CONVERT(VARCHAR(10), I.FECINGRESO, 103) AS FECHAINGRESO, 
 ISNULL(I.CODCOBRADOR,0) AS CODCOBRADOR, ISNULL(RTRIM(C.NUMCOBRADOR),'') AS NUMCOBRADOR, ISNULL(RTRIM(C.DESCOBRADOR),'') AS DESCOBRADOR, 
 ISNULL(I.NUMEROPLANILLA,0) AS NUMERO, ISNULL(I.CODCOMPROBANTEPLA,0) AS COMPROBANTE 
 FROM CAJAINGRESOS I 
 INNER JOIN MONEDA M ON I.CODMONEDA = M.CODMONEDA 
 LEFT OUTER JOIN COBRADOR C ON I.CODCOBRADOR = C.CODCOBRADOR 
 WHERE I.CODINGRESO = " & CodigoIngreso & " AND I.CODEMPRESA = " & codEmpresa & " "
        ' On error the message is shown and the method still returns whatever the field ds holds
        ' at that point.
        Try
            da = New SqlClient.SqlDataAdapter(sql, cnn)
            ds = New DataSet
            da.Fill(ds)
        Catch ex As Exception
            MsgBox(ex.ToString)
        Finally
            ser.Cerrar(cnn)
        End Try
        Return ds
    End Function
    ''' <summary>
    ''' Returns one row per invoice linked to the receipt, with its client, currency and totals.
    ''' TOTAL is gravada plus IVA minus discount, so 1000 + 100 - 50 gives 1050, and TOTALEXENTA is
    ''' returned separately without entering TOTAL.
    ''' </summary>
    Public Function DsRecorrerFacturasCobradas(ByVal CodigoIngreso As Long) As SqlClient.SqlDataReader
        Dim dr As SqlClient.SqlDataReader
        Dim cmd As New SqlClient.SqlCommand
        ' ESTADO is a scalar subquery on VENTASDE, upper-cased and '0' when there is no row.
        ' Server-side it fails if one CODVENTA has several VENTASDE rows.
        sql = "" : sql = "SELECT FC.CODVENTA AS CODVENTA, V.CODCOMPROBANTE AS CODCOMPROBANTE, RTRIM(TC.NUMTIPOCOMPRO) AS NUMCOMPROBANTE, RTRIM(V.NUMVENTA) AS NUMVENTA, V.CODCLIENTE AS CODCLIENTE, (RTRIM(CL.APELLIDO) + ', ' + RTRIM(CL.NOMBRE)) AS CLIENTE, RTRIM(M.NUMMONEDA) AS MONEDA, V.COTIZACION1 AS COTIZACION1, V.COTIZACION2 AS COTIZACION2, V.TOTALEXENTA AS TOTALEXENTA, V.TOTALGRAVADA AS TOTALGRAVADA, V.TOTALIVA AS TOTALIVA, V.TOTALDESCUENTO AS TOTALDESCUENTO, ISNULL(TC.ELECTRONICO, 0) AS ELECTRONICO, " &
        " UPPER(ISNULL((SELECT ESTADOSET FROM VENTASDE WHERE CODVENTA = FC.CODVENTA), '0')) AS ESTADO, " &
        " ((V.TOTALGRAVADA+V.TOTALIVA)-V.TOTALDESCUENTO) as TOTAL" &
        " FROM CAJAFACTURASCOBRADAS FC" &
        " INNER JOIN VENTAS V ON FC.CODVENTA = V.CODVENTA" &
        " INNER JOIN MONEDA M ON V.CODMONEDA = M.CODMONEDA" &
        " INNER JOIN CLIENTES CL ON V.CODCLIENTE = CL.CODCLIENTE" &
        " INNER JOIN TIPOCOMPROBANTE TC ON V.CODCOMPROBANTE = TC.CODCOMPROBANTE" &
        " WHERE FC.CODINGRESO = " & CodigoIngreso & ""
        Try
            cnn = ser.Abrir
            cmd.Connection = cnn
            cmd.CommandText = sql
            ' Closing the returned reader closes the connection. On error the message is shown and
            ' the function returns Nothing.
            dr = cmd.ExecuteReader(CommandBehavior.CloseConnection)
            Return dr
        Catch ex As Exception
            MsgBox(ex.ToString)
        Finally

        End Try
    End Function
    ''' <summary>
    ''' The aliases match, ignoring case, the column names Insertar reads from dtFormaCobro. The
    ''' ISNULL defaults ('' and 0) are the values Insertar turns back into NULL when the lines are
    ''' saved again. Rows come ordered by line number.
    ''' </summary>
    Public Function DsRecorrerFormasCobro(ByVal CodigoIngreso As Long) As SqlClient.SqlDataReader
        Dim dr As SqlClient.SqlDataReader
        Dim cmd As New SqlClient.SqlCommand
        sql = "" : sql = " SELECT 
 FC.CODFORMACOBRO AS CODFORMACOBRO, FC.CODFORCOBRO AS CODFORCOBRO, RTRIM(TF.NUMFORCOBRO) AS NUMFORCOBRO, 
 FC.CODMONEDA AS CODMONEDA, RTRIM(M.NUMMONEDA) AS MONEDA, 
 FC.IMPORTE AS IMPORTEFORMACOBRO, COTIZACION1 AS COTIZACION1, COTIZACION2 AS COTIZACION2, 
 ISNULL(FC.DESDEFINIDO,'') AS DESDEFINIDO, 
 ISNULL(FC.CODBANCO,0) AS CODBANCO, ISNULL(FC.NUMCUENTA,'') AS NUMCUENTA, 
 ISNULL(CONVERT(VARCHAR(10),FC.FECHADEFINIDO,103),'') AS FECHADEFINIDO 
 FROM CAJAFORMACOBRO FC 
 INNER JOIN TIPOFORMACOBRO TF ON FC.CODFORCOBRO = TF.CODFORCOBRO 
 INNER JOIN MONEDA M ON FC.CODMONEDA = M.CODMONEDA 
 WHERE FC.CODINGRESO = " & CodigoIngreso & " 
 ORDER BY CODFORMACOBRO "
        Try
            cnn = ser.Abrir
            cmd.Connection = cnn
            cmd.CommandText = sql
            ' As in the other reader methods, the caller must close the reader to release the
            ' connection. On error the function returns Nothing, and the reader keeps its own
            ' connection even after later calls reassign cnn.
            dr = cmd.ExecuteReader(CommandBehavior.CloseConnection)
            Return dr
        Catch ex As Exception
            MsgBox(ex.ToString)
        Finally

        End Try
    End Function
    ''' <summary>
    ''' Only cheques whose bank exists in BANCO are returned, because of the INNER JOIN. VENCIMIENTO
    ''' is formatted dd/mm/yyyy and rows are ordered by payment line.
    ''' </summary>
    Public Function DsRecorrerCheque(ByVal CodigoIngreso As Long) As SqlClient.SqlDataReader
        Dim dr As SqlClient.SqlDataReader
        Dim cmd As New SqlClient.SqlCommand
        sql = "" : sql = "SELECT C.CODFORMACOBRO AS CODFORMACOBRO, C.CODBANCO AS CODBANCO, RTRIM(B.NUMBANCO) AS NUMBANCO, RTRIM(B.DESBANCO)AS DESBANCO, RTRIM(C.NUMCHEQUE) AS NUMCHEQUE, C.CODESTADO AS CODESTADO, RTRIM(C.LIBRADOR) AS LIBRADOR,CONVERT(VARCHAR(10), C.FECHAVCTO, 103) AS VENCIMIENTO FROM CAJACHEQUESRECIBIDOS C INNER JOIN BANCO B ON C.CODBANCO = B.CODBANCO WHERE C.CODINGRESO = " & CodigoIngreso & " ORDER BY CODFORMACOBRO"
        Try
            cnn = ser.Abrir
            cmd.Connection = cnn
            cmd.CommandText = sql
            dr = cmd.ExecuteReader(CommandBehavior.CloseConnection)
            Return dr
        Catch ex As Exception
            MsgBox(ex.ToString)
        Finally

        End Try
    End Function
    ''' <summary>
    ''' Returns each card with its type description. The inner join drops cards whose CODTARJETA has
    ''' no TIPOTARJETA row.
    ''' </summary>
    Public Function DsRecorrerTarjeta(ByVal CodigoIngreso As Long) As SqlClient.SqlDataReader
        Dim dr As SqlClient.SqlDataReader
        Dim cmd As New SqlClient.SqlCommand
        sql = "" : sql = "SELECT CT.CODFORMACOBRO AS CODFORMACOBRO, CT.CODTARJETA AS CODTARJETA, RTRIM(T.DESTARJETA) AS DESTARJETA, RTRIM(CT.NUMTARJETA) AS NUMTARJETA FROM CAJATARJETAS CT INNER JOIN TIPOTARJETA T ON CT.CODTARJETA = T.CODTARJETA WHERE CT.CODINGRESO = " & CodigoIngreso & " ORDER BY CODFORMACOBRO"
        Try
            cnn = ser.Abrir
            cmd.Connection = cnn
            cmd.CommandText = sql
            dr = cmd.ExecuteReader(CommandBehavior.CloseConnection)
            Return dr
        Catch ex As Exception
            MsgBox(ex.ToString)
        Finally

        End Try
    End Function
    ''' <summary>
    ''' Returns only each note's payment line and number, with no join. Amount and currency are read
    ''' from the payment line instead.
    ''' </summary>
    Public Function DsRecorrerNotaCredito(ByVal CodigoIngreso As Long) As SqlClient.SqlDataReader
        Dim dr As SqlClient.SqlDataReader
        Dim cmd As New SqlClient.SqlCommand
        sql = "" : sql = "SELECT NC.CODFORMACOBRO, NC.NUMNOTACREDITO FROM CAJANOTACREDITO NC WHERE CODINGRESO = " & CodigoIngreso & " ORDER BY CODFORMACOBRO"
        Try
            cnn = ser.Abrir
            cmd.Connection = cnn
            cmd.CommandText = sql
            dr = cmd.ExecuteReader(CommandBehavior.CloseConnection)
            Return dr
        Catch ex As Exception
            MsgBox(ex.ToString)
        Finally

        End Try
    End Function
    ''' <summary>
    ''' For each currency of the company, returns the rate row or rows dated at that currency's
    ''' latest FECHAMOVIMIENTO. If several rows share that date, all are returned, and currencies
    ''' with no rate rows are left out.
    ''' </summary>
    Public Function RecorrerCotizacion(ByVal codigo_empresa As Integer) As SqlClient.SqlDataReader
        Dim dr As SqlClient.SqlDataReader
        Dim cmd As New SqlClient.SqlCommand
        sql = "" : sql = "SELECT RTRIM(M.DESMONEDA) AS DESMONEDA, ISNULL(C.FACTORCOBRO, 0) AS FACTORCOBRO, ISNULL(C.FACTORVENTA, 0) AS FACTORVENTA, ISNULL(CONVERT(VARCHAR(10), C.FECHAMOVIMIENTO, 103), '') AS FECHA FROM MONEDA M, COTIZACION C WHERE(M.CODMONEDA = C.CODMONEDA) AND M.CODEMPRESA = " & codigo_empresa & " AND C.FECHAMOVIMIENTO = (SELECT MAX(CO.FECHAMOVIMIENTO) FROM COTIZACION CO WHERE CO.CODMONEDA = M.CODMONEDA)"

        Try
            cnn = ser.Abrir
            cmd.Connection = cnn
            cmd.CommandText = sql
            dr = cmd.ExecuteReader(CommandBehavior.CloseConnection)
            Return dr
        Catch ex As Exception
            MsgBox(ex.ToString)
        Finally

        End Try
    End Function
    ''' <summary>
    ''' Changes the collector of one receipt inside its own named transaction. Error handling
    ''' follows the same rollback pattern as Insertar.
    ''' </summary>
    Public Function ActualizaCobrador(ByVal codIngreso As Long, ByVal codcobrador As Long) As Boolean
        Dim cmd As New SqlClient.SqlCommand
        cnn = ser.Abrir
        myTrans = cnn.BeginTransaction(IsolationLevel.ReadCommitted, "ActualizaCobrador")
        cmd.Connection = cnn
        cmd.Transaction = myTrans
        Try
            sql = "" : sql = "UPDATE CAJAINGRESOS SET CODCOBRADOR = " & codcobrador & " WHERE CODINGRESO = " & codIngreso & " "
            cmd.CommandText = sql
            ' The affected-row count is not checked, so a codIngreso that matches no row still
            ' commits and returns True.
            cmd.ExecuteNonQuery()
            myTrans.Commit()
            Return True
        Catch ex As Exception
            Try
                myTrans.Rollback("ActualizaCobrador")
            Catch excla As Exception
                If Not myTrans.Connection Is Nothing Then
                    Return False
                End If
            End Try
            MsgBox(ex.Message)
            Return False
        Finally
            ser.Cerrar(cnn)
        End Try
    End Function

#End Region 'Funcion para cargar las grilla

End Class
