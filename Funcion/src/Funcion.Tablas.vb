Imports System.Data.SqlClient
Imports System.Globalization
Imports System.Net.NetworkInformation

Partial Public Class Funcion

    'Devuelve todos los elementos de la tabla empresa
    Public Function Empresa() As DataSet
        ' Like the other methods here, this one works through the class fields ser, cnn, sql, da
        ' and ds instead of locals, so each call overwrites what the previous call left in them.
        ' Two calls running at once on one instance would therefore share the same connection and
        ' adapter. Methods that never create their own ser, such as Sucursal and Predeterminado,
        ' depend on an earlier call like this one having set it.
        ser = New BD.ABD
        cnn = New SqlConnection
        Try
            cnn = ser.Abrir
            sql = ""

            ' The aliases CODIGO and NOMBRE are the names callers read. RTRIM strips the padding
            ' from the displayed name, while the ordering still uses the raw column.
            sql = "SELECT CODEMPRESA AS CODIGO, RTRIM(NOMFANTASIA) AS NOMBRE FROM EMPRESA ORDER BY NOMFANTASIA"


            da = New SqlDataAdapter(sql, cnn)
            ds = New DataSet
            da.Fill(ds)

        Catch ex As Exception
            ' Failures are reported only through this modal message, and ds is still returned. If
            ' Abrir failed, ds keeps the field's earlier value. If Fill failed, ds is the new
            ' DataSet, possibly partly filled.
            MsgBox("No se pudo realizar la Conexión." & vbCrLf & "Verifique el Servidor.", MsgBoxStyle.Critical + MsgBoxStyle.SystemModal, "Acceso")
        Finally
            ser.Cerrar(cnn)
        End Try

        Return ds
    End Function

    'Devuelve todos los elementos de la tabla sucursal
    Public Function Sucursal(ByVal empresa As Long) As DataSet
        ' Uses the ser field as it stands, so an earlier call that created it is a precondition.
        ' There is no Try here, so errors from Abrir or Fill propagate to the caller.
        cnn = ser.Abrir

        sql = ""
        ' The company code is turned into text and compared as a quoted literal, which SQL Server
        ' converts to the column's type: empresa 3 gives codempresa = '3'. Nombre joins the
        ' trimmed branch number and description with one space, so "001  " and "Centro" yield "001
        ' Centro".
        sql = "select rtrim(numsucursal) + ' ' + rtrim(dessucursal) as Nombre, codsucursal as Codigo from sucursal where codempresa = '" & CStr(empresa) & "' ORDER BY NUMSUCURSAL"
        da = New SqlDataAdapter(sql, cnn)

        ds = New DataSet
        da.Fill(ds)

        ser.Cerrar(cnn)
        Return ds
    End Function

    'Devuelve los elementos predeterminados de la tabla mandada como parametro
    Public Function Predeterminado(ByVal campo_Cod As String, ByVal campo_Num As String, ByVal campo_Des As String, ByVal nombre_tabla As String, ByVal valor_empresa As Long, Optional ByVal Nombre_Campo_Prioridad As String = "PRIORIDAD") As DataSet
        cnn = ser.Abrir
        sql = ""

        ' Column and table names are spliced in as given, so they must be valid names for the
        ' query to run. Only rows of the company whose priority column equals 1 come back. Each
        ' trimmed column keeps the name that was passed, so campo_Num "NUMMONEDA" is read back as
        ' NUMMONEDA.
        sql = "SELECT  " & campo_Cod & " , rtrim(" & campo_Num & ") as " & campo_Num & " , rtrim(" & campo_Des & ") as  " & campo_Des & "  FROM " & nombre_tabla & "  WHERE CODEMPRESA = " & CStr(valor_empresa) & "  AND " & Nombre_Campo_Prioridad & " = 1"

        da = New SqlDataAdapter(sql, cnn)
        ds = New DataSet
        da.Fill(ds)
        cnn.Close()

        Return ds
    End Function

    ''' <summary>
    ''' Reports whether the company has at least one row whose priority column is 1. If reading
    ''' fails, the inner Catch swallows the exception and control leaves the function without a
    ''' Return, so Visual Basic returns the Boolean default, False.
    ''' </summary>
    Public Function ExistePrioridad(ByVal nombre_tabla As String, ByVal nombre_campo As String, ByVal codigo_empresa As Int32, Optional ByVal nombre_campo_empresa As String = "codempresa", Optional ByVal campo_prioridad As String = "prioridad") As Boolean  'Existe prioridad
        ser = New BD.ABD
        cnn = ser.Abrir
        sql = ""
        ' The CASE yields the text 'True' or 'False' in a single row named Existe; because COUNT
        ' is never negative, exactly one branch applies. Two rows marked with priority 1 give a
        ' count of 2 and the result 'True'.
        sql = "select case " & _
              "when (select count(*) from " & _
              nombre_tabla & " where " & _
              nombre_campo_empresa & " = " & _
              CStr(codigo_empresa) & _
              " and " & campo_prioridad & " = 1) <= 0  then 'False' " & _
              "when (select count(*) from " & _
              nombre_tabla & " where " & _
              nombre_campo_empresa & " = " & _
              CStr(codigo_empresa) & _
              " and " & campo_prioridad & " = 1) > 0  then 'True' end as Existe "

        Try
            cmd = New SqlCommand(sql, cnn)
            dr = cmd.ExecuteReader
            Try
                dr.Read()

                ' Existe is compared as text, so the CASE must keep producing exactly 'True' for
                ' this branch to be taken.
                If dr("Existe") = "True" Then
                    Return True
                Else
                    Return False
                End If
            Catch ex As Exception

            Finally
                ' This Finally runs after the return value has been chosen, so the reader and
                ' connection are closed before the caller receives the result.
                dr.Close()
                ser.Cerrar(cnn)
                ser.Cerrar(cnn)
            End Try
        Finally
        End Try
    End Function

    ''' <summary>
    ''' Writes the user code, a save timestamp and Valor_de_prioridad (0 unless given) into every
    ''' row of the company, because the WHERE filters on the company column alone. With the default
    ''' value it clears the priority flag on all of that company's rows. Returns False if any step
    ''' in the Try throws.
    ''' </summary>
    Public Function EstablerPrioridad(ByVal nombre_tabla As String, ByVal codigo_usuario As Int32, ByVal codigo_empresa As String, Optional ByVal nombre_campo_usuario As String = "CODUSUARIO", Optional ByVal nombre_campo_fecha_de_grabacion As String = "FECGRA", Optional ByVal nombre_campo_empresa As String = "codempresa", Optional ByVal nombre_campo_prioridad As String = "prioridad", Optional ByVal Valor_de_prioridad As Int32 = 0) As Boolean  'establecer prioridad
        ser = New BD.ABD
        cnn = ser.Abrir
        ' Now is converted to text and parsed back with the provider held in formato. The result
        ' goes into strFecha and is spliced into the UPDATE as a quoted literal, so the server
        ' must be able to read it in that text form.
        b = DateTime.Parse(Now(), formato)
        strFecha = b

        Try
            sql = ""
            sql = "UPDATE " & nombre_tabla & " SET " & nombre_campo_usuario & " = " & codigo_usuario & ", " & nombre_campo_fecha_de_grabacion & " = '" & strFecha & "', " & nombre_campo_prioridad & " = " & Valor_de_prioridad & " WHERE " & nombre_campo_empresa & " = @codempresa "
            cmd = New SqlCommand(sql, cnn)
            ' The company code is sent as a parameter, and a Nothing value is sent as an empty
            ' string.
            cmd.Parameters.AddWithValue("@codempresa", If(codigo_empresa, ""))
            cmd.ExecuteNonQuery()
        Catch ex As Exception
            Return False
        Finally
            cnn.Close()
            ser.Cerrar(cnn)
        End Try
        ' This line is reached whenever ExecuteNonQuery did not throw, including when no row
        ' matched, so True does not mean that any row changed.
        Return True
    End Function

    'Devuelve los registros de la tabla que coinciden con el valor buscado
    Public Function DsRecorrerTabla(ByVal nombre_campo_devuelto As String, ByVal nombre_tabla As String, ByVal campo_buscado As String, ByVal variable_buscada As String, ByVal codigo_empresa As Long) As DataSet
        ' Relies on ser having been set by an earlier call. Returns the trimmed column NUMCODIGO
        ' for each of the company's rows where campo_buscado equals variable_buscada. The searched
        ' value is a parameter (Nothing becomes an empty string), while the company code is
        ' spliced in as a quoted literal.
        cnn = ser.Abrir
        sql = ""
        sql = "SELECT rtrim(" & nombre_campo_devuelto & ") AS NUMCODIGO FROM " & nombre_tabla & " where " & campo_buscado & " = @valor and codempresa = '" & CStr(codigo_empresa) & "' "
        da = New SqlDataAdapter(sql, cnn)
        da.SelectCommand.Parameters.AddWithValue("@valor", If(variable_buscada, ""))
        ds = New DataSet
        da.Fill(ds)

        ser.Cerrar(cnn)
        ser.Cerrar(cnn)
        Return ds
    End Function

    'Retorna true si existe en la empresa acual o false si no existe
    Public Function ExisteResgistroParaMiEmpresa(ByVal nombre_tabla As String, ByVal codigo_empresa As Long, Optional ByVal campo_de_empresa As String = "CODEMPRESA") As Boolean
        Dim maximo As Long = -1
        ser = New BD.ABD
        cnn = ser.Abrir
        sql = ""
        ' MAX over rows filtered by the same company always returns exactly one row: the company
        ' code when such rows exist, NULL when none do.
        sql = "SELECT MAX(" & campo_de_empresa & ") AS maximo FROM " & nombre_tabla & " where " & campo_de_empresa & " = " & CStr(codigo_empresa) & " "
        Try
            cmd = New SqlCommand(sql, cnn)
            dr = cmd.ExecuteReader
            Try
                dr.Read()
                ' This assignment is the actual test. Converting DBNull to Long throws, so an
                ' empty result lands in the Catch and returns False. For company 7 with rows
                ' present, maximo becomes 7 and True is returned.
                maximo = dr("maximo")
                Return True
            Catch ex As Exception
                Return False
            Finally
                dr.Close()
                ser.Cerrar(cnn)
                ser.Cerrar(cnn)
            End Try
        Finally
        End Try
    End Function

    'Devuelve el valor y si no existe devuelve 0
    Public Function Validar_Tabla(ByVal nombre_campo As String, ByVal nombre_tabla As String, ByVal campo_buscado As String, ByVal variable_ingresada As String, ByVal codigo_empresa As String) As Long
        ser = New BD.ABD
        cnn = ser.Abrir
        sql = ""
        ' Takes the largest nombre_campo among the company's rows whose campo_buscado equals the
        ' input. Both values are parameters, with Nothing sent as an empty string. Matching rows
        ' with codes 5 and 7 give 7.
        sql = "SELECT MAX(" & nombre_campo & ") AS maximo FROM " & nombre_tabla & " where " & campo_buscado & " = @valor and codempresa = @codempresa "
        Try
            cmd = New SqlCommand(sql, cnn)
            cmd.Parameters.AddWithValue("@valor", If(variable_ingresada, ""))
            cmd.Parameters.AddWithValue("@codempresa", If(codigo_empresa, ""))
            dr = cmd.ExecuteReader
            Try
                dr.Read()
                ' When nothing matches, MAX returns NULL and converting DBNull to Long throws, so
                ' the Catch returns 0; a non-numeric value fails the same way.
                ' validacion_codigo_dgtabla_dependiente treats that 0 as "not found".
                Return dr("maximo")
            Catch ex As Exception
                Return 0
            Finally
                dr.Close()
                ser.Cerrar(cnn)
                ser.Cerrar(cnn)
            End Try
        Finally
        End Try
    End Function

    'Devuelve la moneda predeterminada de la empresa
    Public Function Moneda_Predeterminada(ByVal codigo_empresa As Long) As DataSet
        ' Uses the existing ser. Returns every MONEDA row of the company with prioridad 1, with
        ' its text columns trimmed, so an empty table means no such currency is marked.
        cnn = ser.Abrir
        sql = ""
        sql = "SELECT  CODMONEDA, CODUSUARIO, CODEMPRESA, rtrim(NUMMONEDA) as NUMMONEDA, rtrim(DESMONEDA) as DESMONEDA, FECGRA, PRIORIDAD, rtrim(SIMBOLO) as SIMBOLO FROM MONEDA WHERE codempresa = " & CStr(codigo_empresa) & " AND prioridad = 1"
        da = New SqlDataAdapter(sql, cnn)
        ds = New DataSet
        da.Fill(ds)

        ser.Cerrar(cnn)
        ser.Cerrar(cnn)
        Return ds
    End Function

    'Devuelve las monedas y sus cotizaciones a la fecha; si no hay cotizacion devuelve 0
    Public Function Moneda_Cotizacion(ByVal codigo_empresa As Long, ByVal codigo_moneda As Long, Optional ByVal fecha As String = "no hay") As DataSet

        ' fecha defaults to the marker text "no hay", which is replaced by the current moment
        ' formatted through formato. Any other value is passed through unchanged and must be text
        ' the server can compare with fechamovimiento.
        cnn = ser.Abrir
        If fecha = "no hay" Then
            b = DateTime.Parse(Now(), formato)
            strFecha = b
            fecha = strFecha
        End If
        sql = ""
        ' One batch declares its variables and returns one row per CONFIGURACION row of the
        ' company. The descriptive columns come from Configuracion.Moneda1 and Moneda2. The first
        ' pair of rates uses codigo_moneda and the second pair uses CONFIGURACION.moneda2. Each
        ' rate comes from the cotizacion row with the latest fechamovimiento on or before @fecha,
        ' and ISNULL turns a missing rate into 0. With rates recorded on the 1st and the 10th and
        ' fecha on the 5th, the row of the 1st is used.
        sql = "DECLARE @mone numeric(9), @mone2 numeric(9), @empre numeric(9), @fecha char(30) set @empre = " & codigo_empresa & " set @mone =  " & codigo_moneda & " /*(select codmoneda from moneda WHERE CODEMPRESA = @empre AND PRIORIDAD = 1)*/ set @mone2 = (SELECT moneda2 FROM CONFIGURACION WHERE CODEMPRESA = @empre) set @fecha = @pfecha " &
              "select C.Moneda1, " &
              "(SELECT rtrim(M.DESMONEDA) FROM MONEDA M WHERE C.Moneda1 = M.CODMONEDA) AS DesMoneda1, " &
              " (SELECT rtrim(M.NUMMONEDA) FROM MONEDA M WHERE C.Moneda1 = M.CODMONEDA) AS NumMoneda1, " &
              "(SELECT rtrim(M.SIMBOLO) FROM MONEDA M WHERE C.Moneda1 = M.CODMONEDA) AS SimMoneda1, " &
              "C.Moneda2, " &
              "(SELECT rtrim(M.DESMONEDA) FROM MONEDA M WHERE C.Moneda2 = M.CODMONEDA) as Desmoneda2, " &
              "(SELECT rtrim(M.NUMMONEDA) FROM MONEDA M WHERE C.Moneda2 = M.CODMONEDA) AS NumMoneda2, " &
              "(SELECT rtrim(M.SIMBOLO) FROM MONEDA M WHERE C.Moneda2 = M.CODMONEDA) AS SimMoneda2, " &
              "ISNULL((select factorventa from cotizacion where fechamovimiento = (select max(fechamovimiento) as Maximo from cotizacion where codempresa = @empre and codmoneda = @mone and fechamovimiento <= @fecha)AND CODEMPRESA = @empre and codmoneda = @mone), 0) as Cotizacion1Venta, " &
              "ISNULL((select factorCobro from cotizacion where fechamovimiento = (select max(fechamovimiento) as Maximo from cotizacion where codempresa = @empre and codmoneda = @mone and fechamovimiento <= @fecha)AND CODEMPRESA = @empre and codmoneda = @mone), 0) as Cotizacion1Compra, " &
              "ISNULL((select factorventa from cotizacion where fechamovimiento = (select max(fechamovimiento) as Maximo from cotizacion where codempresa = @empre and codmoneda = @mone2 and fechamovimiento <= @fecha)AND CODEMPRESA = @empre and codmoneda = @mone2), 0) as Cotizacion2Venta, " &
              "ISNULL((select factorCobro from cotizacion where fechamovimiento = (select max(fechamovimiento) as Maximo from cotizacion where codempresa = @empre and codmoneda = @mone2 and fechamovimiento <= @fecha) AND CODEMPRESA = @empre and codmoneda = @mone2), 0) as Cotizacion2Compra " &
              "FROM Configuracion C WHERE C.CODEMPRESA = @empre "
        da = New SqlDataAdapter(sql, cnn)
        ' The date is the only parameter. It is copied into @fecha, a char(30), so the comparison
        ' with fechamovimiento relies on the server converting that text.
        da.SelectCommand.Parameters.AddWithValue("@pfecha", If(fecha, ""))
        ds = New DataSet
        da.Fill(ds)

        ser.Cerrar(cnn)
        ser.Cerrar(cnn)
        Return ds
    End Function

    'Devuelve la descripcion de una tabkla solicitada como parametro
    Public Function Descripcion_Tabla(ByVal nombre_campo As String, ByVal nombre_tabla As String, ByVal campo_buscado As String, ByVal variable_ingresada As String, ByVal codigo_empresa As Long) As String
        ' Returns the trimmed description from the first matching row of the company. When nothing
        ' matches or reading fails, the Integer 0 is returned, which the String return type turns
        ' into "0". Callers therefore test for "0"; a failure before reading also shows the
        ' exception text.
        ser = New BD.ABD
        cnn = ser.Abrir
        sql = ""
        sql = "SELECT RTRIM(" & nombre_campo & ") AS DESCRIPCION FROM " & nombre_tabla & " WHERE " & campo_buscado & " = @valor AND CODEMPRESA = " & CStr(codigo_empresa) & " "
        Try
            cmd = New SqlCommand(sql, cnn)
            cmd.Parameters.AddWithValue("@valor", If(variable_ingresada, ""))
            dr = cmd.ExecuteReader
            Try
                ' The Return inside the loop makes it act as an If, so only the first row is ever
                ' read.
                While dr.Read
                    Return dr("DESCRIPCION")
                End While
            Catch ex As Exception
                Return 0
            Finally
                dr.Close()
                ser.Cerrar(cnn)
                ser.Cerrar(cnn)
            End Try
        Catch ex As Exception
            MsgBox(ex.ToString)
        Finally
        End Try

        Return 0
    End Function

    'Devuelve la descripcion de una tabkla solicitada como parametro
    Public Function Descripcion_TablaOtro(ByVal nombre_campo As String, ByVal nombre_tabla As String, ByVal campo_buscado As String, ByVal variable_ingresada As String, ByVal codigo_empresa As Long) As String
        ' Same lookup as Descripcion_Tabla but without the company filter, so the first matching
        ' row of any company is returned.
        ser = New BD.ABD
        cnn = ser.Abrir
        sql = ""
        sql = "SELECT RTRIM(" & nombre_campo & ") AS DESCRIPCION FROM " & nombre_tabla & " WHERE " & campo_buscado & " = @valor  "
        Try
            cmd = New SqlCommand(sql, cnn)
            cmd.Parameters.AddWithValue("@valor", If(variable_ingresada, ""))
            dr = cmd.ExecuteReader
            Try
                While dr.Read
                    Return dr("DESCRIPCION")
                End While
            Catch ex As Exception
                Return 0
            Finally
                dr.Close()
                ser.Cerrar(cnn)
                ser.Cerrar(cnn)
            End Try
        Catch ex As Exception
            MsgBox(ex.ToString)
        Finally
        End Try

        Return 0
    End Function


    'Devuelve todos los elementos de la tabla mandada
    Public Function Buscar_Tabla(ByVal nombre_campo_codigo As String, ByVal nombre_campo_numcodigo As String, ByVal nombre_campo_descripcion As String, ByVal nombre_tabla As String,
                                 ByVal sentencia_where As String, ByVal codigo_empresa As Long, Optional ByVal Orden As Int32 = 0) As SqlDataReader
        ' Returns an open reader over the code, the trimmed number and the description.
        ' sentencia_where is followed directly by the company code, so it must end in an
        ' incomplete comparison: "CODEMPRESA =" with company 4 becomes "where CODEMPRESA = 4".
        ' Orden 0 sorts by the number field and 1 by the description; any other value leaves sql
        ' empty and the command fails.
        ser = New BD.ABD
        cnn = ser.Abrir
        sql = ""
        Select Case Orden
            Case 0
                sql = "SELECT " & nombre_campo_codigo & " as Codigo, rtrim(" & nombre_campo_numcodigo & ") as NumCodigo, " & nombre_campo_descripcion & " AS Descripcion FROM " & nombre_tabla & " where " & sentencia_where & " " & CStr(codigo_empresa) & " ORDER BY " & nombre_campo_numcodigo & " "
            Case 1
                sql = "SELECT " & nombre_campo_codigo & " as Codigo, rtrim(" & nombre_campo_numcodigo & ") as NumCodigo, " & nombre_campo_descripcion & " AS Descripcion FROM " & nombre_tabla & " where " & sentencia_where & " " & CStr(codigo_empresa) & " ORDER BY " & nombre_campo_descripcion & " "
        End Select
        Try
            cmd = New SqlCommand(sql, cnn)
            ' CloseConnection ties the connection to the reader, so the caller must close the
            ' returned reader, and doing so also closes the connection.
            dr = cmd.ExecuteReader(CommandBehavior.CloseConnection)
            Return dr
        Finally
        End Try
    End Function

    'Retorna true si el sistema existe en la empresa
    Public Function SistemasExiste(ByVal Nombre_Del_Sistema_A_Buscar As String, ByVal Codigo_De_Empresa As Long) As Boolean
        ser = New BD.ABD
        cnn = ser.Abrir
        ' The name is matched with LIKE, so the caller may include % or _ wildcards; the company
        ' code is spliced in as a number.
        sql = "SELECT CODSISTEMAS AS CODIGO FROM SISTEMAS WHERE Dessistemas Like(@nombre) AND CODEMPRESA = " & Codigo_De_Empresa & " "
        Try
            cmd = New SqlCommand(sql, cnn)
            cmd.Parameters.AddWithValue("@nombre", If(Nombre_Del_Sistema_A_Buscar, ""))
            dr = cmd.ExecuteReader
            Try
                dr.Read()

                ' If no row matches, reading Codigo throws and the empty Catch swallows it. The
                ' function then ends without a Return, yielding False. A matching row yields True
                ' only if its code is above 0.
                If dr("Codigo") > 0 Then
                    Return True
                Else
                    Return False
                End If

            Catch ex As Exception

            Finally
                dr.Close()
                ser.Cerrar(cnn)
            End Try
        Finally
        End Try
    End Function


    'Inserta un registro en la tabla sistemas
    Public Function InsertarSistemas(ByVal Codigo_De_Usuario As Long, ByVal Codigo_De_Empresa As Long, ByVal Num_Sistemas As String, ByVal Descripcion_De_Sistemas As String) As Boolean
        ser = New BD.ABD
        cnn = ser.Abrir

        Dim CodRegistro As Long
        ' MaximoMas1 runs on the same connection before the transaction begins. A result of 0 is
        ' replaced by 1, so the first record gets code 1.
        CodRegistro = MaximoMas1("CODSISTEMAS", "SISTEMAS", cnn)
        If CodRegistro = 0 Then
            CodRegistro = 1
        End If

        Dim command As SqlCommand
        command = New SqlCommand()
        command.Connection = cnn
        Dim transaction As SqlTransaction
        ' The transaction is named so that Rollback can refer to it. SqlClient requires every
        ' command on a connection with a pending local transaction to carry that transaction,
        ' hence the assignment below.
        transaction = cnn.BeginTransaction(System.Data.IsolationLevel.ReadCommitted, "Sistemas")
        command.Transaction = transaction

        Try
            sql = ""
            sql = "INSERT INTO SISTEMAS(CODSISTEMAS, CODUSUARIO, CODEMPRESA, NUMSISTEMAS, DESSISTEMAS, FECGRA) " & _
                  " VALUES (" & CodRegistro & ", " & Codigo_De_Usuario & ", " & Codigo_De_Empresa & ", @numsistemas, " & _
                  " @dessistemas, GETDATE())"
            command.CommandText = sql
            command.Parameters.AddWithValue("@numsistemas", If(Num_Sistemas, ""))
            command.Parameters.AddWithValue("@dessistemas", If(Descripcion_De_Sistemas, ""))
            command.ExecuteNonQuery()
            transaction.Commit()

            Return True
        Catch ex As Exception
            'transaccion incompleta, deshacer cambios
            Try
                ' If Rollback throws a SqlException while the transaction still has a connection,
                ' False is returned at once with no message. If it throws after the connection is
                ' gone, that error is shown. In that case, and after a successful rollback, the
                ' original error is shown and False is returned.
                transaction.Rollback("Sistemas")
            Catch er As SqlException
                If transaction.Connection IsNot Nothing Then
                    Return False
                Else
                    MsgBox(er.ToString)
                End If
            End Try
            MsgBox(ex.ToString)
            Return False
        Finally
            ser.Cerrar(cnn)
            ser.Cerrar(cnn)
        End Try
    End Function

    'Retorna true si el modulo existe en el sistema y la empresa
    Public Function ModulosExiste(ByVal Codigo_De_Modulo As Long, ByVal Codigo_De_Sistemas As Long, ByVal Codigo_De_Empresa As Long) As Boolean
        ser = New BD.ABD
        cnn = ser.Abrir
        ' All three codes are spliced in as numbers. As in SistemasExiste, a missing row ends in
        ' the swallowed exception and the Boolean default, False.
        sql = "SELECT CODMODULO AS CODIGO FROM MODULOS WHERE CODMODULO = " & Codigo_De_Modulo & " AND CODSISTEMAS = " & Codigo_De_Sistemas & " AND CODEMPRESA = " & Codigo_De_Empresa & ""
        Try
            cmd = New SqlCommand(sql, cnn)
            dr = cmd.ExecuteReader
            Try
                dr.Read()

                If dr("Codigo") > 0 Then
                    Return True
                Else
                    Return False
                End If

            Catch ex As Exception

            Finally
                dr.Close()
                ser.Cerrar(cnn)
                ser.Cerrar(cnn)
            End Try
        Finally
        End Try
    End Function

    'Inserta un registro en la tabla modulos
    Public Function InsertarModulo(ByVal Codigo_De_Modulo As Long, ByVal Codigo_De_Sistemas As Long, ByVal Descripcion_De_Modulo As String, ByVal Codigo_De_Usuario As Long, ByVal Codigo_De_Empresa As Long) As Boolean
        ser = New BD.ABD
        cnn = ser.Abrir

        Dim sentencia As SqlCommand
        ' CreateCommand already binds the command to cnn, but the transaction must still be
        ' assigned, because SqlClient rejects commands on a connection with a pending local
        ' transaction unless they carry it.
        sentencia = cnn.CreateCommand
        Dim transaccion As SqlTransaction
        transaccion = cnn.BeginTransaction(System.Data.IsolationLevel.ReadCommitted, "InsertarModulos")
        sentencia.Connection = cnn
        sentencia.Transaction = transaccion

        Try
            sql = ""
            ' The module code comes from the caller rather than being generated, and the user code
            ' goes into the USUARIO column; only the description is a parameter.
            sql = "INSERT INTO MODULOS(CODMODULO, CODSISTEMAS, CODEMPRESA, DESMODULO, USUARIO, FECGRA) " & _
                  " VALUES (" & Codigo_De_Modulo & ", " & Codigo_De_Sistemas & ", " & Codigo_De_Empresa & ", @desmodulo, " & _
                  Codigo_De_Usuario & ", GETDATE())"
            sentencia.CommandText = sql
            sentencia.Parameters.AddWithValue("@desmodulo", If(Descripcion_De_Modulo, ""))

            sentencia.ExecuteNonQuery()
            transaccion.Commit()
            Return True
        Catch ex As Exception
            'transaccion incompleta, deshacer cambios
            Try
                ' No error is shown here: any failure, including a failed rollback, ends in False.
                transaccion.Rollback("InsertarModulos")
            Catch er As SqlException
                If transaccion.Connection IsNot Nothing Then
                    Return False
                End If
            End Try
            Return False
        Finally
            ser.Cerrar(cnn)
            ser.Cerrar(cnn)
        End Try
    End Function


    'Modifica los permisos de un modulo para un usuario
    Public Function ModificarModulos(ByVal Codigo_De_Modulo As Long, ByVal Codigo_De_Sistemas As Long, ByVal Codigo_De_Usuario As Long, ByVal ModSelect As Int32, ByVal ModInsert As Int32, ByVal ModUpdate As Int32, ByVal ModDelete As Int32, ByVal ModPrint As Int32, ByVal ModVencidas As Int32, ByVal ModLimiteCredito As Int32, ByVal ModDesc As Int32, ByVal ModAnular As Int32, ByVal Codigo_De_Empresa As Long) As Boolean
        ' Relies on ser having been set by an earlier call. Rewrites every permission flag and the
        ' save date of the rows matching module, system and user inside one transaction. Returns
        ' True after the commit and False on any failure.
        cnn = ser.Abrir
        Dim sentencia As SqlCommand
        sentencia = cnn.CreateCommand
        Dim transaccion As SqlTransaction
        b = DateTime.Parse(Now(), formato)
        strFecha = b
        transaccion = cnn.BeginTransaction(System.Data.IsolationLevel.ReadCommitted, "UpdateModulo")
        sentencia.Connection = cnn
        sentencia.Transaction = transaccion
        Try
            ' SELECT, INSERT, UPDATE, DELETE, PRINT and DESC are bracketed because they are
            ' reserved words in T-SQL. Each flag is written exactly as the Int32 it was given.
            sql = "UPDATE MODULOS SET [SELECT] = " & ModSelect & ", [INSERT] = " & ModInsert & ", [UPDATE] = " & ModUpdate & ", [DELETE] = " & ModDelete & ", [PRINT] = " & ModPrint & ", VENCIDAS = " & ModVencidas & ", LIMITECREDITO = " & ModLimiteCredito & ", [DESC] = " & ModDesc & ", ANULAR = " & ModAnular & ", FECGRA = '" & strFecha & "' WHERE CODMODULO = " & Codigo_De_Modulo & " AND CODSISTEMAS = " & Codigo_De_Sistemas & " AND USUARIO = " & Codigo_De_Usuario & ""
            sentencia.CommandText = sql

            sentencia.ExecuteNonQuery()
            transaccion.Commit()
            Return True
        Catch ex As Exception
            'transaccion incompleta, deshacer cambios
            Try
                transaccion.Rollback("UpdateModulo")
            Catch er As SqlException
                If transaccion.Connection IsNot Nothing Then
                    Return False
                End If
            End Try
            Return False
        Finally
            ser.Cerrar(cnn)
            ser.Cerrar(cnn)
        End Try
    End Function
End Class
