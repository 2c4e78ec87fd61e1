Imports System.Data.SqlClient
Imports System.Globalization
Imports System.Windows.Forms

Partial Public Class Funcion

#Region "Declaraciones"

#End Region

#Region "Metodos Generales"

#Region "Validar_Tabla_string"
    ''' <summary>
    ''' Answers whether any row of nombre_tabla has campo_buscado equal to variable_ingresada for
    ''' the given company. The server counts the rows and returns the text 'True' or 'False' in a
    ''' column named Existe. If no row comes back or the comparison throws, the empty Catch absorbs
    ''' the error and the function ends without a Return, so Visual Basic yields the Boolean default
    ''' False.
    ''' </summary>
    Public Function Validar_Tabla_cod_string(ByVal nombre_campo As String, ByVal nombre_tabla As String, _
                                     ByVal campo_buscado As String, ByVal variable_ingresada As String, _
                                     ByVal codigo_empresa As String) As Boolean

        ' ser, cnn, sql, cmd and dr are class-level members, not locals, so each call replaces
        ' whatever the previous method on this instance left in them.
        ser = New BD.ABD
        cnn = ser.Abrir()
        sql = ""

        ' Table and column names are spliced into the text because SQL parameters carry only
        ' values; the searched value and company go in as @valor and @codempresa. Both CASE
        ' branches run the same COUNT, so 0 rows gives Existe = 'False' and, say, 3 rows gives
        ' 'True'.
        sql = "select case when (select count(*) from " & nombre_tabla & " where " & campo_buscado & " = @valor AND codempresa = @codempresa ) <= 0  then 'False' " & _
              "when (select count(*) from " & nombre_tabla & " where " & campo_buscado & " = @valor AND codempresa = @codempresa ) > 0  then 'True' end as Existe"
        Try
            cmd = New SqlClient.SqlCommand(sql, cnn)
            ' If() turns a Nothing input into an empty string so the parameter always has a value;
            ' a missing code is therefore searched as ''.
            cmd.Parameters.AddWithValue("@valor", If(variable_ingresada, ""))
            cmd.Parameters.AddWithValue("@codempresa", If(codigo_empresa, ""))
            dr = cmd.ExecuteReader
            'CON LA VARIABLE dr ACCEDEMOS ALS VALORES DE LOS CAMPOS.
            Try
                dr.Read()
                If dr.Item("Existe") = "True" Then
                    Return True
                Else
                    Return False
                End If

            Catch
            Finally
                ' Runs after either Return and after a swallowed error; the reader is closed
                ' first, then the connection is passed to ser.Cerrar.
                dr.Close()
                ser.Cerrar(cnn)
            End Try
        Finally


        End Try
    End Function
#End Region

#Region "Validar_tabla_NumCodigo"
    ''' <summary>
    ''' Returns True when the first row's trimmed code is greater than zero, and False when it is
    ''' zero or below. It also returns False, the Boolean default, when the query returns no rows or
    ''' an error has been shown in the message box. Only the first row is examined because both
    ''' branches return inside the loop.
    ''' </summary>
    Public Function Validar_NumCodigo(ByVal nombre_campo_codigo As String, ByVal nombre_tabla As String, _
                                    ByVal sentencia_where As String, _
                                   ByVal codigo_empresa As Long) As Boolean




        ser = New BD.ABD
        cnn = ser.Abrir()

        ' sentencia_where is inserted verbatim and codigo_empresa is appended after one space, so
        ' the caller's clause must end where the company number belongs. For example, "CODEMPRESA
        ' =" with company 7 yields "WHERE CODEMPRESA = 7".
        sql = "SELECT RTRIM(" & nombre_campo_codigo & ") AS CODIGO " & _
              " FROM " & nombre_tabla & _
              " WHERE " & sentencia_where & " " & codigo_empresa & ""

        Try
            cmd = New SqlClient.SqlCommand(sql, cnn)
            dr = cmd.ExecuteReader

            'CON LA VARIABLE dr ACCEDEMOS ALS VALORES DE LOS CAMPOS.
            Try

                While dr.Read
                    ' RTRIM makes CODIGO a string, so the comparison with 0 converts it at run
                    ' time. A code of "12" compares as 12 and gives True, while a non-numeric code
                    ' raises an exception that the Catch below displays.
                    If dr.Item("CODIGO") > 0 Then
                        Return True
                    Else
                        Return False
                    End If
                End While
            Catch ex As Exception
                ' The full exception text is shown to the user; the Finally then runs and the
                ' function returns False.
                MsgBox(ex.ToString)
            Finally
                dr.Close()
                ser.Cerrar(cnn)
            End Try
        Finally


        End Try
    End Function
#End Region

#End Region

#Region "Generar Codigos"

    ''' <summary>
    ''' Checks a code typed for a new record, but only while the save button is enabled, the code
    ''' box is not blank and the button caption is exactly "&amp;Grabar" (the ampersand marks its
    ''' access key). It returns "0" when any of these fails, so callers must treat "0" as no message
    ''' rather than as a result.
    ''' </summary>
    Public Function crear_validated_codigo(ByRef BotonGrabar As Button, _
                                          ByRef textbox_codigo As TextBox, _
                                          ByRef textbox_siguiente As TextBox, _
                                          ByVal nombre_campo_codigo As String, _
                                          ByVal nombre_tabla As String, _
                                          ByVal nombre_campo_numcodigo As String, _
                                          ByVal codigo_empresa As String) As String
        Dim obj As New Funcion
        Dim resultado_proceso As String = "0"
        If (BotonGrabar.Enabled And textbox_codigo.Text.Trim <> "") Then
            If BotonGrabar.Text = "&Grabar" Then

                ' A result of 0 from Validar_Tabla is taken to mean the code is not yet in the
                ' table for this company, which is what a new record needs; any other value means
                ' the code is already used.
                If obj.Validar_Tabla(nombre_campo_codigo, nombre_tabla, _
                nombre_campo_numcodigo, textbox_codigo.Text, codigo_empresa) = 0 Then

                    resultado_proceso = "Código Nuevo!!!"
                    textbox_siguiente.Focus()
                Else
                    resultado_proceso = "Código Existe..!!!"
                    ' Clearing the box makes it fail the blank check on the next call, so no
                    ' lookup runs until another code is typed.
                    textbox_codigo.Text = ""
                    textbox_codigo.Focus()
                End If
            End If
        End If

        Return resultado_proceso
    End Function

    ''' <summary>
    ''' Validates a code that must already exist in a related table. The lookup result goes into
    ''' textbox_codigo.Tag and the matching description into label_descripcion. Tag is set to 0 both
    ''' for an unknown code and for a blank box, so later code can test it. The method returns "0"
    ''' on success and when nothing was checked, and a message only for an unknown code.
    ''' </summary>
    Public Function validacion_codigo_tabla_dependiente(ByRef BotonGrabar As Button, _
                                          ByRef textbox_codigo As TextBox, _
                                          ByRef label_descripcion As Label, _
                                          ByVal nombre_campo_codigo As String, _
                                          ByVal nombre_tabla As String, _
                                          ByVal nombre_campo_descripcion As String, _
                                          ByVal nombre_campo_numcodigo As String, _
                                          ByVal codigo_empresa As String) As String

        Dim obj As New Funcion
        Dim resultado_proceso As String = "0"
        If BotonGrabar.Enabled Then
            If textbox_codigo.Text.Trim <> "" Then

                textbox_codigo.Tag = obj.Validar_Tabla(nombre_campo_codigo, nombre_tabla, _
                                       nombre_campo_numcodigo, _
                                       textbox_codigo.Text, codigo_empresa)
                ' Tag is Object, so the stored lookup result is compared with 0 at run time.
                If textbox_codigo.Tag = 0 Then
                    resultado_proceso = "Codigo No Existe!!!"
                    textbox_codigo.Text = ""
                    label_descripcion.Text = ""
                    textbox_codigo.Focus()
                Else
                    ' The description comes from a second query through Descripcion_Tabla, using
                    ' the same table, code field, typed code and company.
                    label_descripcion.Text = obj.Descripcion_Tabla(nombre_campo_descripcion, nombre_tabla, nombre_campo_numcodigo, textbox_codigo.Text, codigo_empresa)
                End If
            Else
                label_descripcion.Text = ""
                textbox_codigo.Tag = 0
            End If

        End If
        Return resultado_proceso
    End Function

    ''' <summary>
    ''' Fills label_descripcion with the description for a code typed in a range box, or clears it.
    ''' A text result of "0" from Descripcion_Tabla is treated as not found: the label is emptied
    ''' and a message is returned. Otherwise "0" is returned, meaning nothing to report. Unlike the
    ''' two methods above, it does not check a save button or clear or refocus the box.
    ''' </summary>
    Public Function descripcion_rango(ByRef textbox_rango As TextBox, _
                                      ByRef label_descripcion As Label, _
                                      ByVal nombre_campo_numcodigo As String, _
                                      ByVal nombre_tabla As String, _
                                      ByVal nombre_campo_descripcion As String, _
                                      ByVal codigo_empresa As String) As String
        Dim obj As New Funcion
        Dim resultado_proceso As String = "0"
        If textbox_rango.Text.Trim.Length > 0 Then
            label_descripcion.Text = obj.Descripcion_Tabla(nombre_campo_descripcion, nombre_tabla, _
                                                           nombre_campo_numcodigo, textbox_rango.Text, codigo_empresa)
            If label_descripcion.Text = "0" Then
                label_descripcion.Text = ""
                resultado_proceso = "Codigo no existe...Verifique!!!"
            End If
        Else
            label_descripcion.Text = ""
        End If

        Return resultado_proceso
    End Function
#End Region

#Region "Validacion del Rango Numerico - Alfanumerico del Parametro"
    ''' <summary>
    ''' Checks that a report range's upper bound is not below its lower bound, and only when both
    ''' boxes have text. When both parse as numbers they are compared by value; otherwise they are
    ''' compared as strings. On a bad range the upper box is cleared and focused and a message is
    ''' returned; "0" means the range is acceptable or incomplete.
    ''' </summary>
    Public Function validacion_rango_informe(ByRef textbox_rango_desde As TextBox, ByRef textbox_rango_hasta As TextBox) As String
        Dim resultado_proceso As String = "0"
        If textbox_rango_desde.Text.Trim.Length <> 0 And textbox_rango_hasta.Text.Trim.Length <> 0 Then
            ' And evaluates both sides. If only one side is numeric, the string comparison below
            ' is used, so "10" against "A" is compared as text.
            If IsNumeric(textbox_rango_desde.Text) And IsNumeric(textbox_rango_hasta.Text) Then

                ' Comparing by value accepts "9" to "10", which the text ordering would reject
                ' because "9" sorts after "10". Val reads the leading number, e.g. 1500 for
                ' "1500".
                If Val(textbox_rango_desde.Text) > Val(textbox_rango_hasta.Text) Then
                    resultado_proceso = "El Hasta no puede ser menor al desde. Favor Verifique...."
                    textbox_rango_hasta.Text = ""
                    textbox_rango_hasta.Focus()
                End If
            Else
                ' Text ordering goes character by character, so "B9" to "B10" is rejected because
                ' "B9" sorts after "B10"; letter case follows the project's Option Compare
                ' setting.
                If textbox_rango_desde.Text > textbox_rango_hasta.Text Then
                    resultado_proceso = "El Hasta no puede ser menor al desde. Favor Verifique...."
                    textbox_rango_hasta.Text = ""
                    textbox_rango_hasta.Focus()

                End If
            End If
        End If
        Return resultado_proceso
    End Function

#End Region

#Region "Calculo del Precio"
    ''' <summary>
    ''' Converts an article's last cost from its own currency into the currency chosen for a report.
    ''' Each currency's FACTORVENTA is taken from COTIZACION on that company's latest
    ''' FECHAMOVIMIENTO for the currency. The price is cost × article factor ÷ report factor, so a
    ''' cost of 100 with factors 5 and 2 gives 250. Any failure is shown in a message box, and the
    ''' function then returns the Decimal default 0.
    ''' </summary>
    Public Function calcular_precio(ByVal ultimo_costo_articulo As String, _
                                    ByVal codigo_de_moneda_del_articulo As Long, _
                                    ByVal moneda_seleccionada_para_informe As Long, _
                                    ByVal codigo_empresa As String) As Decimal

        'PROCESO DE CONVERSION DEL PRECIO SEGUN LA MONEDA SELECCIONADA    12/11/2011
        '-----------------------------------------------------------------------------------
        ser = New BD.ABD
        cnn = ser.Abrir()

        ' The outer query reads the report currency's latest quote and divides by its factor; the
        ' inner subquery multiplies the cost by the article currency's latest factor. If the
        ' report currency has no quote, no row comes back; if the article currency has none, the
        ' product is NULL. A NULL or 0 divisor becomes 0, which SQL Server rejects as division by
        ' zero.
        sql = "SELECT (SELECT isnull(FACTORVENTA,0)*@costo" & _
              " FROM COTIZACION WHERE CODMONEDA = " & codigo_de_moneda_del_articulo & _
              " AND CODEMPRESA = @codempresa AND FECHAMOVIMIENTO = " & _
              "(SELECT MAX(FECHAMOVIMIENTO) FROM COTIZACION WHERE CODEMPRESA = @codempresa" & _
              " AND CODMONEDA = " & codigo_de_moneda_del_articulo & " ))/isnull(FACTORVENTA,0) " & _
              " AS PRECIO FROM COTIZACION WHERE CODMONEDA = " & moneda_seleccionada_para_informe & _
              " AND CODEMPRESA = @codempresa AND FECHAMOVIMIENTO = " & _
              "(SELECT MAX(FECHAMOVIMIENTO) FROM COTIZACION WHERE CODEMPRESA = @codempresa" & _
              " AND CODMONEDA = " & moneda_seleccionada_para_informe & ")"

        Try
            cmd = New SqlCommand(sql, cnn)
            ' The cost string is parsed with the invariant culture, so "1234.56" is 1234.56 and
            ' "1E3" is 1000, while "1.234,56" raises a FormatException that the outer handler
            ' catches before any query runs.
            cmd.Parameters.AddWithValue("@costo", Decimal.Parse(ultimo_costo_articulo, NumberStyles.Float, CultureInfo.InvariantCulture))
            cmd.Parameters.AddWithValue("@codempresa", If(codigo_empresa, ""))
            dr = cmd.ExecuteReader

            Try
                ' Read's result is not checked. When no row came back or PRECIO is NULL, the reads
                ' below throw and the inner Catch shows the message.
                dr.Read()
                Dim tipo_cambio As String = dr.Item("Precio")
                Dim valor As Decimal = dr.Item("Precio")
                Return valor
            Catch ex As Exception
                MsgBox(ex.Message, MsgBoxStyle.Exclamation, "ERROR VISUAL")
            Finally
                dr.Close()
                ser.Cerrar(cnn)
            End Try

        Catch ex As Exception
            MsgBox(ex.Message)
        Finally
            ser.Cerrar(cnn)
        End Try


    End Function

#End Region

#Region "Informes Rango Fechas"

    ''' <summary>
    ''' Opens and at once closes a connection through the current ser, which must already have been
    ''' set by another method of this instance. With no As clause and no Return, it returns Nothing.
    ''' </summary>
    Public Function Conectar()
        cnn = ser.Abrir
        ser.Cerrar(cnn)

    End Function


    ''' <summary>
    ''' Returns an open reader over purchase data for a company's current period, selected by Orden:
    ''' 1 lists suppliers with purchases in the period, 2 reads a table the caller names, and 3
    ''' lists the distinct purchase dates. The connection is a local that hides the cnn field, and
    ''' CommandBehavior.CloseConnection ties it to the reader, so the caller must close the reader
    ''' to release the connection.
    ''' </summary>
    Public Function BuscarMovimientoCompra(ByVal Codigo_De_Empresa As Long, _
                                          ByVal Orden As Integer, _
                                            Optional ByVal Nombre_Campo_Codigo As String = "", _
                                            Optional ByVal Nombre_Campo_NumCodigo As String = "", _
                                            Optional ByVal Nombre_Campo_Descripcion As String = "", _
                                            Optional ByVal Nombre_Campo_Order As String = "", _
                                            Optional ByVal Nombre_Tabla As String = "", _
                                            Optional ByVal Nombre_Campo_Empresa As String = "" _
                                           ) As SqlDataReader

        ser = New BD.ABD
        Dim cnn As SqlConnection = ser.Abrir

        sql = ""
        ' Both period bounds come from Periodo_Fecha_Inicio and Periodo_Fecha_Fin for the company
        ' and are quoted into BETWEEN, which includes both end dates.
        Dim fecha_inicio As String = Periodo_Fecha_Inicio(Codigo_De_Empresa)
        Dim fecha_fin As String = Periodo_Fecha_Fin(Codigo_De_Empresa)
        Select Case Orden

            Case 1
                ' EXISTS keeps only suppliers with at least one purchase in the period. Grouping
                ' by code and names returns each supplier once, sorted by surname and then name.
                sql = "SELECT CODPROVEEDOR AS Codigo, RTRIM(APELLIDO)+', '+ RTRIM(NOMBRE) AS Descripcion" & _
                " FROM PROVEEDOR WHERE EXISTS(SELECT * FROM CONCOMPRAS" & _
                " WHERE CONCOMPRAS.CODPROVEEDOR = PROVEEDOR.CODPROVEEDOR" & _
                " AND CONCOMPRAS.CODEMPRESA = " & Codigo_De_Empresa & _
                " AND CONCOMPRAS.FECCOMPROBANTE BETWEEN " & _
                "'" & fecha_inicio & "'" & _
                " AND '" & fecha_fin & "')" & _
                " AND CODEMPRESA = " & Codigo_De_Empresa & _
                 "  GROUP BY CODPROVEEDOR, APELLIDO, NOMBRE" & _
                " ORDER BY APELLIDO, NOMBRE"
            ' The WHERE clause refers to LC.FECCOMPROBANTE, so Nombre_Tabla must bring in a source
            ' aliased LC with that column, e.g. "CONCOMPRAS LC". The named fields come back as
            ' Codigo, NumCodigo, Descripcion and Orden.
            Case 2
                sql = "SELECT " & Nombre_Campo_Codigo & " AS Codigo, " & Nombre_Campo_NumCodigo & _
                    " AS NumCodigo," & Nombre_Campo_Descripcion & _
                    " as Descripcion, " & Nombre_Campo_Order & " AS Orden " & _
                    " FROM " & Nombre_Tabla & " WHERE " & Nombre_Campo_Empresa & "= " & Codigo_De_Empresa & _
                    " AND LC.FECCOMPROBANTE BETWEEN " & _
                    "'" & fecha_inicio & "'" & _
                    " AND '" & fecha_fin & "' ORDER BY " & Nombre_Campo_NumCodigo & ""

            ' Grouping by date returns each voucher date in the period once, in ascending order.
            Case 3
                sql = "SELECT FECCOMPROBANTE " & _
                " FROM CONCOMPRAS WHERE CODEMPRESA = " & Codigo_De_Empresa & _
                " AND CONCOMPRAS.FECCOMPROBANTE BETWEEN " & _
                "'" & fecha_inicio & "'" & _
                " AND '" & fecha_fin & "' GROUP BY FECCOMPROBANTE ORDER BY FECCOMPROBANTE"

        End Select

        Try
            cmd = New SqlCommand(sql, cnn)
            dr = cmd.ExecuteReader(CommandBehavior.CloseConnection)
            Return dr
        Finally

        End Try
    End Function

    ''' <summary>
    ''' Uses the same three query shapes as BuscarMovimientoCompra, applied to customers (CLIENTES)
    ''' and sales (CONVENTAS) within the company's current period. The returned reader owns its
    ''' connection.
    ''' </summary>
    Public Function BuscarMovimientoVenta(ByVal Codigo_De_Empresa As Long, _
                                          ByVal Orden As Integer, _
                                            Optional ByVal Nombre_Campo_Codigo As String = "", _
                                            Optional ByVal Nombre_Campo_NumCodigo As String = "", _
                                            Optional ByVal Nombre_Campo_Descripcion As String = "", _
                                            Optional ByVal Nombre_Campo_Order As String = "", _
                                            Optional ByVal Nombre_Tabla As String = "", _
                                            Optional ByVal Nombre_Campo_Empresa As String = "" _
                                           ) As SqlDataReader

        ser = New BD.ABD
        Dim cnn As SqlConnection = ser.Abrir

        sql = ""


        Dim fecha_inicio As String = Periodo_Fecha_Inicio(Codigo_De_Empresa)
        Dim fecha_fin As String = Periodo_Fecha_Fin(Codigo_De_Empresa)

        Select Case Orden


            Case 1
                sql = "SELECT CODCLIENTE AS Codigo, RTRIM(APELLIDO)+', '+ RTRIM(NOMBRE) AS Descripcion" & _
                " FROM CLIENTES WHERE EXISTS(SELECT * FROM CONVENTAS" & _
                " WHERE CONVENTAS.CODCLIENTE = CLIENTES.CODCLIENTE" & _
                " AND CONVENTAS.CODEMPRESA = " & Codigo_De_Empresa & _
                " AND CONVENTAS.FECCOMPROBANTE BETWEEN " & _
                "'" & fecha_inicio & "'" & _
                " AND '" & fecha_fin & "')" & _
                " AND CODEMPRESA = " & Codigo_De_Empresa & _
                "  GROUP BY CODCLIENTE, APELLIDO, NOMBRE" & _
                " ORDER BY APELLIDO, NOMBRE"
            ' As in the purchase version, Nombre_Tabla must supply the alias LC with a
            ' FECCOMPROBANTE column.
            Case 2
                sql = "SELECT " & Nombre_Campo_Codigo & " AS Codigo, " & Nombre_Campo_NumCodigo & _
                    " AS NumCodigo," & Nombre_Campo_Descripcion & _
                    " as Descripcion, " & Nombre_Campo_Order & " AS Orden " & _
                    " FROM " & Nombre_Tabla & " WHERE " & Nombre_Campo_Empresa & " = " & Codigo_De_Empresa & _
                    "  AND LC.FECCOMPROBANTE BETWEEN " & _
                    "'" & fecha_inicio & "'" & _
                    " AND '" & fecha_fin & "' " & _
                    " ORDER BY " & Nombre_Campo_NumCodigo & ""
            Case 3
                sql = "SELECT FECCOMPROBANTE " & _
                " FROM CONVENTAS WHERE CODEMPRESA = " & Codigo_De_Empresa & _
                " AND CONVENTAS.FECCOMPROBANTE BETWEEN " & _
                "'" & fecha_inicio & "'" & _
                " AND '" & fecha_fin & "' " & _
                " GROUP BY FECCOMPROBANTE ORDER BY FECCOMPROBANTE"

        End Select

        Try
            cmd = New SqlCommand(sql, cnn)
            dr = cmd.ExecuteReader(CommandBehavior.CloseConnection)
            Return dr
        Finally

        End Try
    End Function

    ''' <summary>
    ''' Works like the Movimiento searches but over VENTAS and with no period filter, so every sale
    ''' of the company counts. Orden 1 lists clients with any sale, 2 reads a caller-named table,
    ''' and 3 lists the distinct sale dates.
    ''' </summary>
    Public Function BuscarComprobanteVenta(ByVal Codigo_De_Empresa As Long, _
                                         ByVal Orden As Integer, _
                                           Optional ByVal Nombre_Campo_Codigo As String = "", _
                                           Optional ByVal Nombre_Campo_NumCodigo As String = "", _
                                           Optional ByVal Nombre_Campo_Descripcion As String = "", _
                                           Optional ByVal Nombre_Campo_Order As String = "", _
                                           Optional ByVal Nombre_Tabla As String = "", _
                                           Optional ByVal Nombre_Campo_Empresa As String = "" _
                                          ) As SqlDataReader

        ser = New BD.ABD
        Dim cnn As SqlConnection = ser.Abrir

        sql = ""
        Select Case Orden

            Case 1
                sql = "SELECT CODCLIENTE AS Codigo, RTRIM(APELLIDO)+', '+ RTRIM(NOMBRE) AS Descripcion" & _
                " FROM CLIENTES WHERE EXISTS(SELECT * FROM VENTAS" & _
                " WHERE VENTAS.CODCLIENTE = CLIENTES.CODCLIENTE " & _
                "AND VENTAS.CODEMPRESA = " & Codigo_De_Empresa & ")" & _
                " AND CODEMPRESA = " & Codigo_De_Empresa & _
                 "  GROUP BY CODCLIENTE, APELLIDO, NOMBRE" & _
                " ORDER BY APELLIDO, NOMBRE"
            Case 2
                sql = "SELECT " & Nombre_Campo_Codigo & " AS Codigo, " & Nombre_Campo_NumCodigo & _
                    " AS NumCodigo," & Nombre_Campo_Descripcion & _
                    " as Descripcion, " & Nombre_Campo_Order & " AS Orden " & _
                    " FROM " & Nombre_Tabla & " WHERE " & Nombre_Campo_Empresa & " = " & Codigo_De_Empresa & _
                    "  ORDER BY " & Nombre_Campo_NumCodigo & ""

            Case 3
                ' The sale date is aliased FECCOMPROBANTE, the same column name the Movimiento
                ' searches return for Orden 3. The join with CLIENTES drops sales whose client
                ' code has no matching client row.
                sql = "SELECT V.FECHAVENTA AS FECCOMPROBANTE FROM " & _
                    "VENTAS V, CLIENTES C WHERE V.CODCLIENTE = C.CODCLIENTE AND V.CODEMPRESA = " & Codigo_De_Empresa & _
                "  GROUP BY V.FECHAVENTA ORDER BY V.FECHAVENTA"

        End Select

        Try
            cmd = New SqlCommand(sql, cnn)
            dr = cmd.ExecuteReader(CommandBehavior.CloseConnection)
            Return dr
        Finally

        End Try

    End Function
    ''' <summary>
    ''' Purchase counterpart of BuscarComprobanteVenta, over COMPRAS and PROVEEDOR with no date
    ''' range. For Orden 3 it returns FECHACOMPRA under the name FECCOMPROBANTE and, unlike the
    ''' sales version, does not join the supplier table.
    ''' </summary>
    Public Function BuscarComprobanteCompra(ByVal Codigo_De_Empresa As Long, _
                                            ByVal Orden As Integer, _
                                            Optional ByVal Nombre_Campo_Codigo As String = "", _
                                            Optional ByVal Nombre_Campo_NumCodigo As String = "", _
                                            Optional ByVal Nombre_Campo_Descripcion As String = "", _
                                            Optional ByVal Nombre_Campo_Order As String = "", _
                                            Optional ByVal Nombre_Tabla As String = "", _
                                            Optional ByVal Nombre_Campo_Empresa As String = "" _
                                           ) As SqlDataReader

        ser = New BD.ABD
        Dim cnn As SqlConnection = ser.Abrir

        sql = ""

        Select Case Orden

            Case 1
                sql = "SELECT CODPROVEEDOR AS Codigo, RTRIM(APELLIDO)+', '+ RTRIM(NOMBRE) AS Descripcion" & _
                " FROM PROVEEDOR WHERE EXISTS(SELECT * FROM COMPRAS" & _
                " WHERE COMPRAS.CODPROVEEDOR = PROVEEDOR.CODPROVEEDOR " & _
                "AND COMPRAS.CODEMPRESA = " & Codigo_De_Empresa & ")" & _
                " AND CODEMPRESA = " & Codigo_De_Empresa & _
                 "  GROUP BY CODPROVEEDOR, APELLIDO, NOMBRE" & _
                " ORDER BY APELLIDO, NOMBRE"
            Case 2
                sql = "SELECT " & Nombre_Campo_Codigo & " AS Codigo, " & Nombre_Campo_NumCodigo & _
                    " AS NumCodigo," & Nombre_Campo_Descripcion & _
                    " as Descripcion, " & Nombre_Campo_Order & " AS Orden " & _
                    " FROM " & Nombre_Tabla & " WHERE " & Nombre_Campo_Empresa & "= " & Codigo_De_Empresa & _
                    " ORDER BY " & Nombre_Campo_NumCodigo & ""

            Case 3
                sql = "SELECT FECHACOMPRA AS FECCOMPROBANTE FROM COMPRAS WHERE CODEMPRESA = " & Codigo_De_Empresa & _
                                      " GROUP BY FECHACOMPRA ORDER BY FECHACOMPRA"


        End Select


        Try
            cmd = New SqlCommand(sql, cnn)
            dr = cmd.ExecuteReader(CommandBehavior.CloseConnection)
            Return dr
        Finally

        End Try

    End Function
#End Region

#Region "Validacion del Rango Numerico - Alfanumerico del Parametro"
    ''' <summary>
    ''' Runs the same checks as the TextBox overload but accepts any Control. A TextBox argument
    ''' binds to the TextBox overload, so this one serves other controls, such as a ComboBox, whose
    ''' Text holds the bound.
    ''' </summary>
    Public Function validacion_rango_informe(ByRef textbox_rango_desde As Control, ByRef textbox_rango_hasta As Control) As String
        Dim resultado_proceso As String = "0"
        If textbox_rango_desde.Text.Trim.Length <> 0 And textbox_rango_hasta.Text.Trim.Length <> 0 Then
            If IsNumeric(textbox_rango_desde.Text) And IsNumeric(textbox_rango_hasta.Text) Then

                If Val(textbox_rango_desde.Text) > Val(textbox_rango_hasta.Text) Then
                    resultado_proceso = "El Hasta no puede ser menor al desde. Favor Verifique...."
                    textbox_rango_hasta.Text = ""
                    textbox_rango_hasta.Focus()
                End If
            Else
                If textbox_rango_desde.Text > textbox_rango_hasta.Text Then
                    resultado_proceso = "El Hasta no puede ser menor al desde. Favor Verifique...."
                    textbox_rango_hasta.Text = ""
                    textbox_rango_hasta.Focus()

                End If
            End If
        End If
        Return resultado_proceso
    End Function

#End Region

#Region "Calculo del Precio"
    ''' <summary>
    ''' Converts an article's last cost into the main currency by multiplying it by its currency's
    ''' FACTORVENTA on the company's latest quote date, with no divisor; a cost of 100 and a factor
    ''' of 5 give 500. Errors are shown in a message box and 0 is returned.
    ''' </summary>
    Public Function calcular_precio_moneda_principal(ByVal ultimo_costo_articulo As String, _
                                    ByVal codigo_de_moneda_del_articulo As Long, _
                                    ByVal codigo_empresa As String) As Decimal

        'PROCESO DE CONVERSION DEL PRECIO SEGUN LA MONEDA SELECCIONADA    12/11/2011
        '-----------------------------------------------------------------------------------
        ser = New BD.ABD
        cnn = ser.Abrir()

        ' The SELECT has no FROM, so one row comes back unless the server raises an error. When
        ' the currency has no quote, the subquery is NULL and so is PRECIO; a stored NULL factor
        ' becomes 0, giving a price of 0.
        sql = " SELECT @costo" & _
               "*  (" & _
               "SELECT ISNULL(FACTORVENTA,0) FROM COTIZACION WHERE CODMONEDA = " & codigo_de_moneda_del_articulo & _
               "  AND CODEMPRESA = @codempresa AND FECHAMOVIMIENTO = (SELECT MAX(FECHAMOVIMIENTO) FROM COTIZACION WHERE CODEMPRESA = @codempresa AND CODMONEDA = " & _
               codigo_de_moneda_del_articulo & ")) AS PRECIO "

        Try
            cmd = New SqlCommand(sql, cnn)
            cmd.Parameters.AddWithValue("@costo", Decimal.Parse(ultimo_costo_articulo, NumberStyles.Float, CultureInfo.InvariantCulture))
            cmd.Parameters.AddWithValue("@codempresa", If(codigo_empresa, ""))
            dr = cmd.ExecuteReader

            Try
                ' With a row guaranteed, only a NULL PRECIO makes the conversions below throw; the
                ' Catch shows the message and the function returns 0.
                dr.Read()
                Dim tipo_cambio As String = dr.Item("Precio")
                Dim valor As Decimal = dr.Item("Precio")
                Return valor
            Catch ex As Exception
                MsgBox(ex.Message)
            Finally
                dr.Close()
                ser.Cerrar(cnn)
            End Try

        Catch ex As Exception
            MsgBox(ex.Message)
        Finally
            ser.Cerrar(cnn)
        End Try

    End Function
#End Region

End Class
