Imports BD
Imports System.Data.SqlClient
Imports System.Globalization

Partial Public Class Funcion
    ''' <summary>
    ''' ser, sql, cmd, dr, da, ds and cnn are reassigned by many methods, so calls on one instance
    ''' overwrite each other's connection, command and reader.
    ''' </summary>
    Dim ser As New ABD
    Dim sql As String
    Dim cmd As New SqlCommand
    Dim ds As DataSet
    Dim dr As SqlDataReader
    Dim da As SqlDataAdapter
    Dim cnn As New SqlConnection
    Dim a As String
    Dim b As String
    Dim c As String
    Dim strFecha As String
    ''' <summary>
    ''' Paraguayan Spanish culture, which writes a decimal comma; Insertar and the cost routine
    ''' format with it.
    ''' </summary>
    Dim formato As New System.Globalization.CultureInfo("es-PY", True)
    Dim temp As Integer
    Dim cual As Integer 'Verificamos en que coma nos encontramos
    Dim A1 As Integer  'Rojo
    Dim A2 As Integer  'Verde
    Dim A3 As Integer  'Azul
    Dim cargando As String ' En esta variable cargaremos los datos
    Dim dt As New DataTable("dtResultado")
    ''' <summary>
    ''' Returns the first column of the first row as text, and any exception while executing or
    ''' converting gives "". The Finally hands the connection to ser.Cerrar after the return value
    ''' is computed, and errors from closing are swallowed.
    ''' </summary>
    Public Function ExecuteScalar(ByVal _consulta As String) As String
        ser = New ABD
        cnn = ser.Abrir()
        sql = ""
        sql = _consulta
        Try
            cmd = New SqlCommand(sql, cnn)
            Try
                Return cmd.ExecuteScalar()
            Catch ex As Exception
                Return ""
            Finally
                Try
                    ser.Cerrar(cnn)
                Catch ex As Exception

                End Try
            End Try
        Finally

        End Try
    End Function
    ''' <summary>
    ''' Behaves like ExecuteScalar but uses only local variables. It can be called without an
    ''' instance and never touches the shared fields.
    ''' </summary>
    Public Shared Function ExecuteScalar2(ByVal _consulta As String) As String
        Dim ser As New ABD
        Dim cnn As SqlConnection = ser.Abrir()
        Dim sql As String = ""
        sql = _consulta
        Try
            Dim cmd = New SqlCommand(sql, cnn)
            Try
                Return cmd.ExecuteScalar()
            Catch ex As Exception
                Return ""
            Finally
                Try
                    ser.Cerrar(cnn)
                Catch ex As Exception
                End Try
            End Try
        Finally

        End Try
    End Function
    ''' <summary>
    ''' Runs any SQL text in a ReadCommitted transaction and returns True after commit. On failure
    ''' it shows the error in a message box, rolls back the named transaction and returns False. A
    ''' SqlException raised during rollback also ends in False, and the connection goes to
    ''' ser.Cerrar in every case.
    ''' </summary>
    Public Function Insertar(ByVal String_Global As String) As Boolean
        cnn = ser.Abrir()
        Dim Comando As SqlCommand = cnn.CreateCommand
        b = DateTime.Parse(Now.ToString(formato), formato)
        strFecha = b
        ' The transaction name must match the one passed to Rollback below.
        Dim transaccion As SqlTransaction = cnn.BeginTransaction(IsolationLevel.ReadCommitted, "InsertarGlobal")
        Comando.Connection = cnn
        ' SqlClient requires a command on a connection with a pending transaction to carry that
        ' transaction, otherwise ExecuteNonQuery throws.
        Comando.Transaction = transaccion
        Try
            sql = ""
            sql = String_Global
            Comando.CommandText = sql
            Comando.ExecuteNonQuery()
            transaccion.Commit()
            Return True
        Catch ex As Exception
            MsgBox(ex.ToString)
            Try
                transaccion.Rollback("InsertarGlobal")
            Catch ex2 As SqlException
                If Not transaccion.Connection Is Nothing Then
                    Return False
                End If
            End Try
            Return False
        Finally
            ser.Cerrar(cnn)
        End Try
    End Function
    ''' <summary>
    ''' Parses the text with CDate in the current culture and rebuilds it month first with zero
    ''' padding. Day 5 of month 3 gives "03/05/" followed by the four-digit year. Text that can't be
    ''' parsed throws.
    ''' </summary>
    Public Function MMddyyyy(ByVal fecha_como_string As String) As String
        Dim str As String
        str = Format(CDate(fecha_como_string), "MM")
        str = str + "/" + Format(CDate(fecha_como_string), "dd")
        str = str + "/" + Format(CDate(fecha_como_string), "yyyy")
        Return str
    End Function
    ''' <summary>
    ''' Uses the same parsing as MMddyyyy but puts the day first, so day 5 of month 3 gives "05/03/"
    ''' followed by the year.
    ''' </summary>
    Public Function ddMMyyyy(ByVal fecha_como_string As String) As String
        Dim str As String
        str = Format(CDate(fecha_como_string), "dd")
        str = str + "/" + Format(CDate(fecha_como_string), "MM")
        str = str + "/" + Format(CDate(fecha_como_string), "yyyy")
        Return str
    End Function
    ''' <summary>
    ''' Builds day/month/year and hour:minute:second with no zero padding. A time of 9:05:03 becomes
    ''' "9:5:3", and day 7 of month 4 becomes "7/4/" followed by the year.
    ''' </summary>
    Public Function fechahora() As String
        b = Now.Hour & ":" & Now.Minute & ":" & Now.Second 'Tomamos hora
        a = Now.Day & "/" & Now.Month & "/" & Now.Year 'Tomamos Fecha
        c = a & " " & b ' Concatenamos Fecha y Hora
        Return c
    End Function
    ''' <summary>
    ''' Returns the largest value of a column over a whole table, as a Long. An empty table gives a
    ''' NULL MAX, the conversion throws and the inner Catch returns 0. Errors while running the
    ''' query are shown in a message box and also end in 0.
    ''' </summary>
    Public Function Maximo(ByVal nombre_campo As String, ByVal nombre_tabla As String) As Long
        ser = New ABD
        cnn = ser.Abrir()
        sql = ""
        sql = "SELECT MAX(" & nombre_campo & ") AS MAXIMO FROM " & nombre_tabla & ""
        Try
            cmd = New SqlCommand(sql, cnn)
            dr = cmd.ExecuteReader()
            Try
                ' The Return fires on the first row, so the loop never runs more than once; the
                ' Finally still closes the reader and the connection.
                While dr.Read()
                    Return dr.Item("MAXIMO")
                End While
            Catch ex As Exception
                Return 0
            Finally
                dr.Close()
                ser.Cerrar(cnn)
            End Try
        Catch ex As Exception
            MsgBox(ex.ToString)
        End Try
        Return 0
    End Function
    Public Function UltimoAsiento(ByVal nombre_campo_a_buscar_maximo As String, ByVal nombre_tabla As String, ByVal codigo_empresa As String, Optional ByVal nombre_campo_empresa As String = "CODEMPRESA") As String
        ser = New ABD
        cnn = ser.Abrir()
        sql = ""
        sql = "SELECT MAX(" & nombre_campo_a_buscar_maximo & ") AS maximo FROM " & nombre_tabla & " WHERE  " & nombre_campo_empresa & " = @empresa"
        Try
            cmd = New SqlCommand(sql, cnn)
            cmd.Parameters.AddWithValue("@empresa", If(codigo_empresa, ""))
            dr = cmd.ExecuteReader()
            Try
                dr.Read()
                Return dr.Item("maximo")
            Catch ex As Exception
                Return 0
            Finally
                dr.Close()
                ser.Cerrar(cnn)
            End Try
        Finally

        End Try
    End Function
    ''' <summary>
    ''' Inclusive check that a date lies between the company's period start and end, read from
    ''' CONPARAMETRO by two separate queries. The argument and both results are converted to Date
    ''' implicitly, so each must be parseable in the current culture.
    ''' </summary>
    Public Function FechaEnPeriodo(ByVal Fecha_A_Analizar As String, ByVal Codgio_Empresa As Long) As Boolean
        Dim fecha_inicio As Date
        Dim fecha_fin As Date
        Dim fecha As Date
        fecha_inicio = Periodo_Fecha_Inicio(Codgio_Empresa)
        fecha_fin = Periodo_Fecha_Fin(Codgio_Empresa)
        fecha = Fecha_A_Analizar
        If fecha >= fecha_inicio And fecha <= fecha_fin Then
            Return True
        Else
            Return False
        End If
    End Function
    ''' <summary>
    ''' Returns MAX(field)+1 over the caller's connection numcnn. Only the reader is closed here;
    ''' the connection stays with the caller. aux starts at 1 and changes only when both the read
    ''' and the addition succeed, so any failure returns 1.
    ''' </summary>
    Public Function MaximoMas1(ByVal nombre_campo As String, ByVal nombre_tabla As String, ByVal numcnn As SqlConnection) As Long
        Dim aux As Long = 1
        ser = New ABD
        ser.Abrir(numcnn)
        sql = ""
        sql = "SELECT MAX(" & nombre_campo & ") AS maximo FROM " & nombre_tabla & ""
        Try
            cmd = New SqlCommand(sql, numcnn)
            dr = cmd.ExecuteReader()
            Try
                dr.Read()
                aux = dr.Item("maximo") + 1
                Return aux
            Catch ex As Exception
                Return aux
            Finally
                dr.Close()
            End Try
        Finally

        End Try
    End Function
    ''' <summary>
    ''' Looks the entry up in CONCOMPRAS first and CONVENTAS second, returning " Compras" or "
    ''' Ventas", each with a leading space. If neither query finds a non-zero code, the function
    ''' reaches its end and returns Nothing. An exception outside the inner handlers returns " ".
    ''' </summary>
    Public Function AsientoDeDonde(ByVal Codigo_De_Empresa As Long, ByVal Codigo_De_Asiento As Long) As String
        ser = New ABD
        cnn = ser.Abrir()
        Try
            sql = ""
            ' ISNULL turns a NULL code into 0, so a row without a code counts the same as no row.
            sql = "select isnull(COM.CODconCOMPRA, 0) AS Resultado from concompras com where  com.codempresa = " & Codigo_De_Empresa & " AND com.CODASIENTO = " & Codigo_De_Asiento & ""
            cmd = New SqlCommand(sql, cnn)
            dr = cmd.ExecuteReader()
            Dim resultado As String
            Try
                dr.Read()
                resultado = dr.Item("Resultado")
                ' resultado is text, and comparing it with 0 converts it to a number, so "0" fails
                ' the check just as "" does.
                If resultado <> "" And resultado <> 0 Then
                    Return " Compras"
                End If
                ' The first reader must be closed before the second ExecuteReader on the same
                ' connection. When no row exists, Item throws and the Catch closes the reader
                ' instead.
                dr.Close()
            Catch ex As Exception
                dr.Close()
            End Try
            sql = ""
            sql = "select isnull(CON.CODCONVENTA, 0) AS Resultado from CONVENTAS CON where  CON.CODEMPRESA = " & Codigo_De_Empresa & " AND CON.CODASIENTO = " & Codigo_De_Asiento & ""
            cmd = New SqlCommand(sql, cnn)
            dr = cmd.ExecuteReader()
            Try
                dr.Read()
                resultado = dr.Item("Resultado")
                If resultado <> "" And resultado <> 0 Then
                    Return " Ventas"
                End If
            Catch ex As Exception
                dr.Close()
            End Try
        Catch ex As Exception
            Return " "
        Finally
            ser.Cerrar(cnn)
        End Try

    End Function
    ''' <summary>
    ''' Finds a user by name, password and company, all passed as parameters, and returns the open
    ''' reader. Because of CommandBehavior.CloseConnection, the caller releases the connection by
    ''' closing the reader. No match yields a reader with no rows; name and password come back
    ''' trimmed.
    ''' </summary>
    Public Function usuario(ByVal nombre_usuario As String, ByVal password As String, ByVal codigo_empresa As Long) As SqlDataReader
        ser = New ABD
        cnn = ser.Abrir()
        sql = ""
        sql = "SELECT CODUSUARIO AS codigo, CODEMPRESA AS empresa, rtrim(DESUSUARIO) AS usuario, rtrim(PASSUSUARIO) as password, NIVELCUENTA as nivel " _
              & " FROM USUARIO WHERE DESUSUARIO = @usuario" _
              & " AND PASSUSUARIO = @password AND CODEMPRESA = @empresa"
        Try
            cmd = New SqlCommand(sql, cnn)
            cmd.Parameters.AddWithValue("@usuario", If(nombre_usuario, ""))
            cmd.Parameters.AddWithValue("@password", If(password, ""))
            cmd.Parameters.AddWithValue("@empresa", codigo_empresa.ToString())
            dr = cmd.ExecuteReader(CommandBehavior.CloseConnection)
            Return dr
        Finally
        End Try
    End Function
    ''' <summary>
    ''' Returns MAX(nombre_campo) among rows whose campo_buscado equals the given value. When
    ''' nothing matches, the NULL maximum fails the Long conversion and the Catch returns 0. A
    ''' non-zero result therefore shows that a matching row exists, provided the column holds
    ''' non-zero values.
    ''' </summary>
    Public Function Validar_Tabla_Sin_Empresa(ByVal nombre_campo As String, ByVal nombre_tabla As String, ByVal campo_buscado As String, ByVal variable_ingresada As String) As Long
        ser = New ABD
        cnn = ser.Abrir()
        sql = ""
        sql = "SELECT MAX(" & nombre_campo & ") AS maximo FROM " & nombre_tabla & " where " & campo_buscado & " = @valor"
        Try
            cmd = New SqlCommand(sql, cnn)
            cmd.Parameters.AddWithValue("@valor", If(variable_ingresada, ""))
            dr = cmd.ExecuteReader()
            Try
                dr.Read()
                Return dr.Item("maximo")
            Catch ex As Exception
                Return 0
            Finally
                dr.Close()
                ser.Cerrar(cnn)
            End Try
        Finally

        End Try
    End Function
    ''' <summary>
    ''' Returns the company's period start as text. With no CONPARAMETRO row, Item throws and "0"
    ''' comes back.
    ''' </summary>
    Public Function Periodo_Fecha_Inicio(ByVal Codigo_de_Empresa As Long) As String
        ser = New ABD
        cnn = ser.Abrir()
        sql = ""
        sql = "SELECT INICIO AS valor FROM CONPARAMETRO WHERE CODEMPRESA = " & Codigo_de_Empresa & ""
        Try
            cmd = New SqlCommand(sql, cnn)
            dr = cmd.ExecuteReader()
            Try
                dr.Read()
                Return dr.Item("valor")
            Catch ex As Exception
                Return 0
            Finally
                dr.Close()
                ser.Cerrar(cnn)
            End Try
        Finally

        End Try
    End Function
    ''' <summary>
    ''' Reads the period end the same way as Periodo_Fecha_Inicio, also giving "0" when the company
    ''' has no row.
    ''' </summary>
    Public Function Periodo_Fecha_Fin(ByVal Codigo_de_Empresa As Long) As String
        ser = New ABD
        cnn = ser.Abrir()
        sql = ""
        sql = "SELECT Fin AS valor FROM CONPARAMETRO WHERE CODEMPRESA = " & Codigo_de_Empresa & ""
        Try
            cmd = New SqlCommand(sql, cnn)
            dr = cmd.ExecuteReader()
            Try
                dr.Read()
                Return dr.Item("valor")
            Catch ex As Exception
                Return 0
            Finally
                dr.Close()
                ser.Cerrar(cnn)
            End Try
        Finally

        End Try
    End Function
    ''' <summary>
    ''' Counts the non-NULL values of the given column across all of SISTEMAS, because COUNT skips
    ''' NULLs; passing "*" counts every row.
    ''' </summary>
    Public Function Cantidad_De_Registros_Sin_Empresa(ByVal Campo_a_Buscar_Cantidad As String) As String
        ser = New ABD
        cnn = ser.Abrir()
        sql = ""
        sql = "SELECT COUNT(" & Campo_a_Buscar_Cantidad & ") as CANTIDAD FROM SISTEMAS"
        Try
            cmd = New SqlCommand(sql, cnn)
            dr = cmd.ExecuteReader()
            Try
                dr.Read()
                Return dr.Item("CANTIDAD")
            Catch ex As Exception
                Return 0
            Finally
                dr.Close()
                ser.Cerrar(cnn)
            End Try
        Finally

        End Try
    End Function
    ''' <summary>
    ''' Splits an "R,G,B" string into the shared fields A1, A2 and A3 and returns A1. Text before
    ''' the first comma goes to A1, text between the commas to A2, and the rest to A3, so
    ''' "255,128,64" returns 255. With no comma everything lands in A3 and the result is 0. An empty
    ''' string also gives 0, and a part that isn't a number ends parsing silently.
    ''' </summary>
    Public Function ColorRed(ByVal objeto As String) As Integer
        Try
            A1 = 0
            A2 = 0
            A3 = 0
            cual = 1
            cargando = ""
            For temp = 0 To Len(objeto) - 1
                ' On a comma the collected text is stored and temp steps past the comma, so the
                ' line below appends the next character and the comma is never collected.
                If objeto.Substring(temp, 1) = "," Then
                    Select Case cual
                        Case 2
                            A2 = cargando
                            cargando = ""
                            cual = 3
                            temp = temp + 1
                        Case 1
                            A1 = cargando
                            cargando = ""
                            cual = 2
                            temp = temp + 1
                    End Select
                End If
                cargando = cargando + objeto.Substring(temp, 1)
                ' The last character closes the third part, and pushing temp past the end stops
                ' the loop.
                If temp = Len(objeto) - 1 Then
                    A3 = cargando
                    cargando = ""
                    cual = 0
                    temp = temp + 1
                End If
            Next temp
        Catch ex As Exception
        Finally
        End Try
        Return A1
    End Function
    ''' <summary>
    ''' Uses the same parser as ColorRed but returns the middle part, so "255,128,64" gives 128.
    ''' Each call resets and refills A1 to A3, so the fields hold the last string parsed.
    ''' </summary>
    Public Function ColorGreen(ByVal objeto As String) As Integer
        Try
            A1 = 0
            A2 = 0
            A3 = 0
            cual = 1
            cargando = ""
            For temp = 0 To Len(objeto) - 1
                If objeto.Substring(temp, 1) = "," Then
                    Select Case cual
                        Case 2
                            A2 = cargando
                            cargando = ""
                            cual = 3
                            temp = temp + 1
                        Case 1
                            A1 = cargando
                            cargando = ""
                            cual = 2
                            temp = temp + 1
                    End Select
                End If
                cargando = cargando + objeto.Substring(temp, 1)
                If temp = Len(objeto) - 1 Then
                    A3 = cargando
                    cargando = ""
                    cual = 0
                    temp = temp + 1
                End If
            Next temp
        Catch ex As Exception
        Finally
        End Try
        Return A2
    End Function
    ''' <summary>
    ''' Uses the same parser as ColorRed but returns the part after the second comma. "255,128,64"
    ''' gives 64, and "255" with no commas gives 255.
    ''' </summary>
    Public Function ColorBlue(ByVal objeto As String) As Integer
        Try
            A1 = 0
            A2 = 0
            A3 = 0
            cual = 1
            cargando = ""
            For temp = 0 To Len(objeto) - 1
                If objeto.Substring(temp, 1) = "," Then
                    Select Case cual
                        Case 2
                            A2 = cargando
                            cargando = ""
                            cual = 3
                            temp = temp + 1
                        Case 1
                            A1 = cargando
                            cargando = ""
                            cual = 2
                            temp = temp + 1
                    End Select
                End If
                cargando = cargando + objeto.Substring(temp, 1)
                If temp = Len(objeto) - 1 Then
                    A3 = cargando
                    cargando = ""
                    cual = 0
                    temp = temp + 1
                End If
            Next temp
        Catch ex As Exception
        Finally
        End Try
        Return A3
    End Function
    ''' <summary>
    ''' Returns an open reader that closes the connection when closed. orden picks the query. With 1
    ''' it lists the company's suppliers that have at least one purchase, named "APELLIDO, NOMBRE".
    ''' With 2 it reads code, number, description and order columns from the named table. With 3 it
    ''' lists each distinct purchase voucher date. Only order 2 uses the optional names, and the
    ''' company code is written as a quoted literal.
    ''' </summary>
    Public Function BuscarMovimiento(ByVal codigo_empresa As Long, ByVal orden As Integer, Optional ByVal nombre_campo_Codigo As String = "", Optional ByVal nombre_campo_NumCodigo As String = "", Optional ByVal nombre_campo_Descripcion As String = "", Optional ByVal nombre_campo_Order As String = "", Optional ByVal nombre_tabla As String = "", Optional ByVal nombre_campo_empresa As String = "") As SqlDataReader
        ser = New ABD
        cnn = ser.Abrir()
        sql = ""
        Select Case orden
            Case 1
                sql = "SELECT CODPROVEEDOR AS Codigo, RTRIM(APELLIDO)+', '+ RTRIM(NOMBRE) AS Descripcion FROM PROVEEDOR WHERE EXISTS(SELECT * FROM CONCOMPRAS WHERE CONCOMPRAS.CODPROVEEDOR = PROVEEDOR.CODPROVEEDOR AND CONCOMPRAS.CODEMPRESA = '" & codigo_empresa & "') AND CODEMPRESA = '" & codigo_empresa & "' GROUP BY CODPROVEEDOR, APELLIDO, NOMBRE ORDER BY APELLIDO, NOMBRE"
            Case 2
                sql = "SELECT " & nombre_campo_Codigo & " AS Codigo, " & nombre_campo_NumCodigo & " AS NumCodigo," & nombre_campo_Descripcion & " as Descripcion, " & nombre_campo_Order & " AS Orden  FROM " & nombre_tabla & " WHERE " & nombre_campo_empresa & "= '" & codigo_empresa & "' ORDER BY " & nombre_campo_NumCodigo & ""
            Case 3
                sql = "SELECT FECCOMPROBANTE  FROM CONCOMPRAS WHERE codempresa = '" & codigo_empresa & "' GROUP BY FECCOMPROBANTE ORDER BY FECCOMPROBANTE"
        End Select
        Try
            cmd = New SqlCommand(sql, cnn)
            dr = cmd.ExecuteReader(CommandBehavior.CloseConnection)
            Return dr
        Finally

        End Try
    End Function
    ''' <summary>
    ''' Reads code and description from a whole table with no company filter. Orden 0 sorts by code
    ''' and 1 by description, and closing the reader closes the connection.
    ''' </summary>
    Public Function ConBuscar(ByVal nombre_campo_codigo As String, ByVal nombre_campo_descripcion As String, ByVal nombre_tabla As String, Optional ByVal Orden As Integer = 0) As SqlDataReader
        ser = New ABD
        cnn = ser.Abrir()
        sql = ""
        Select Case Orden
            Case 0
                sql = "SELECT " & nombre_campo_codigo & " as Codigo, " & nombre_campo_descripcion & " AS Descripcion FROM " & nombre_tabla & "  " _
                & " ORDER BY  " & nombre_campo_codigo & ""
            Case 1
                sql = "SELECT " & nombre_campo_codigo & " as Codigo, " & nombre_campo_descripcion & " AS Descripcion FROM " & nombre_tabla & " ORDER BY " & nombre_campo_descripcion & ""
        End Select
        Try
            cmd = New SqlCommand(sql, cnn)
            dr = cmd.ExecuteReader(CommandBehavior.CloseConnection)
            Return dr
        Finally
        End Try
    End Function
    Public Function Buscar(ByVal nombre_campo_codigo As String, ByVal nombre_campo_numcodigo As String, ByVal nombre_campo_descripcion As String, ByVal nombre_tabla As String, ByVal cod_empresa As String, Optional ByVal Orden As Integer = 0) As SqlDataReader
        ser = New ABD
        cnn = ser.Abrir()
        sql = ""

        Select Case Orden
            Case 0
                sql = "SELECT " & nombre_campo_codigo & " as Codigo, " & nombre_campo_numcodigo & " as NumCodigo, " & nombre_campo_descripcion & " AS Descripcion FROM " & nombre_tabla & " WHERE CODEMPRESA = @empresa ORDER BY " & nombre_campo_codigo & ""
            Case 1
                sql = "SELECT " & nombre_campo_codigo & " as Codigo, " & nombre_campo_numcodigo & " as NumCodigo, " & nombre_campo_descripcion & " AS Descripcion FROM " & nombre_tabla & " WHERE CODEMPRESA = @empresa ORDER BY " & nombre_campo_descripcion & ""
            Case 2
                sql = "SELECT " & nombre_campo_codigo & " as Codigo, " & nombre_campo_numcodigo & " as NumCodigo, " & nombre_campo_descripcion & " AS Descripcion FROM " & nombre_tabla & " WHERE CODEMPRESA = @empresa ORDER BY " & nombre_campo_numcodigo & ""
        End Select
        Try
            cmd = New SqlCommand(sql, cnn)
            cmd.Parameters.AddWithValue("@empresa", If(cod_empresa, ""))
            dr = cmd.ExecuteReader(CommandBehavior.CloseConnection)
            Return dr
        Finally

        End Try
    End Function
    ''' <summary>
    ''' Account lookup whose column and table names default to the chart of accounts. Order 1 sorts
    ''' by description, 2 by account number and 3 by subaccount. The company value is passed as a
    ''' parameter, and the returned reader owns the connection.
    ''' </summary>
    Public Function BuscarCuenta(ByVal codigo_empresa As String, ByVal orden As Integer, Optional ByVal nombre_campo_CodCuenta As String = "CODPLANCUENTA", Optional ByVal nombre_campo_NumCuenta As String = "NUMPLANCUENTA", Optional ByVal nombre_campo_DesCuenta As String = "DESPLANCUENTA", Optional ByVal nombre_campo_SubCuenta As String = "SUBCUENTA", Optional ByVal nombre_tabla As String = "PLANCUENTAS", Optional ByVal nombre_campo_empresa As String = "CODEMPRESA") As SqlDataReader
        ser = New ABD
        cnn = ser.Abrir()
        sql = ""
        Select Case orden
            Case 1
                sql = "SELECT " & nombre_campo_CodCuenta & " as CodCuenta, " & nombre_campo_NumCuenta & " AS NumCuenta," & nombre_campo_DesCuenta & " as DesCuenta, " & nombre_campo_SubCuenta & " AS SubCuenta  FROM " & nombre_tabla & " WHERE " & nombre_campo_empresa & "= @empresa ORDER BY " & nombre_campo_DesCuenta & ""
            Case 2
                sql = "SELECT " & nombre_campo_CodCuenta & " as CodCuenta, " & nombre_campo_NumCuenta & " AS NumCuenta," & nombre_campo_DesCuenta & " as DesCuenta, " & nombre_campo_SubCuenta & " AS SubCuenta  FROM " & nombre_tabla & " WHERE " & nombre_campo_empresa & "= @empresa ORDER BY " & nombre_campo_NumCuenta & ""
            Case 3
                sql = "SELECT " & nombre_campo_CodCuenta & " as CodCuenta, " & nombre_campo_NumCuenta & " AS NumCuenta," & nombre_campo_DesCuenta & " as DesCuenta, " & nombre_campo_SubCuenta & " AS SubCuenta  FROM " & nombre_tabla & " WHERE " & nombre_campo_empresa & "= @empresa ORDER BY " & nombre_campo_SubCuenta & ""
        End Select
        Try
            cmd = New SqlCommand(sql, cnn)
            cmd.Parameters.AddWithValue("@empresa", If(codigo_empresa, ""))
            dr = cmd.ExecuteReader(CommandBehavior.CloseConnection)
            Return dr
        Finally

        End Try
    End Function
End Class
