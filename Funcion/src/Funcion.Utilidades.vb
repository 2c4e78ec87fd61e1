Imports System.Data.SqlClient
Imports System.Windows.Forms
Partial Public Class Funcion
    ''' <summary>
    ''' Appends range conditions built from the Text of two controls to condiciones and returns the
    ''' result. When both controls are blank, condiciones comes back unchanged, and a control value
    ''' other than 0 or 1 returns Nothing. Single quotes in the typed text are doubled so they stay
    ''' inside the SQL literals.
    ''' </summary>
    Public Function armar_condiciones_informe(ByVal condiciones As String, ByVal tabla_num_or_des As String, ByRef objeto_desde As Windows.Forms.Control, ByRef objeto_hasta As Windows.Forms.Control, Optional ByVal cantidad_ceros As Integer = 10, Optional ByVal control As Integer = 0) As String
        Select Case control
            Case 0
                If objeto_desde.Text.Trim.Length <> 0 And objeto_hasta.Text.Trim.Length <> 0 Then
                    ' Mode 0 left-pads both the column value and the typed bound with zeros to
                    ' cantidad_ceros characters, so numeric codes compare in numeric order as
                    ' text. With 10, column "25" becomes "0000000025" and bound "100" becomes
                    ' "0000000100", so 25 falls below 100. The space placed before the typed value
                    ' inside ltrim(rtrim(' ...')) is removed again by ltrim. A value longer than
                    ' cantidad_ceros gives replicate a negative count, which yields NULL, so such
                    ' rows fail the comparison.
                    condiciones &= " AND replicate('0'," & cantidad_ceros & "-len(" & tabla_num_or_des & "))+ltrim(rtrim(" & tabla_num_or_des & ")) >= " & _
                                                            "replicate('0'," & cantidad_ceros & "-len('" & objeto_desde.Text.Trim.Replace("'", "''") & "'))+ltrim(rtrim(' " & objeto_desde.Text.Trim.Replace("'", "''") & "')) AND " & _
                                   "replicate('0'," & cantidad_ceros & "-len(" & tabla_num_or_des & "))+ltrim(rtrim(" & tabla_num_or_des & ")) <= " & _
                                                            "replicate('0'," & cantidad_ceros & "-len('" & objeto_hasta.Text.Trim.Replace("'", "''") & "'))+ltrim(rtrim(' " & objeto_hasta.Text.Trim.Replace("'", "''") & "'))"
                End If
                ' Only the lower bound was typed, so the range is open above.
                If objeto_desde.Text.Trim.Length <> 0 And objeto_hasta.Text.Trim.Length = 0 Then
                    condiciones &= " AND replicate('0'," & cantidad_ceros & "-len(" & tabla_num_or_des & "))+ltrim(rtrim(" & tabla_num_or_des & ")) >= " & _
                                                            "replicate('0'," & cantidad_ceros & "-len('" & objeto_desde.Text.Trim.Replace("'", "''") & "'))+ltrim(rtrim(' " & objeto_desde.Text.Trim.Replace("'", "''") & "'))"
                End If
                ' Only the upper bound was typed, so the range is open below.
                If objeto_desde.Text.Trim.Length = 0 And objeto_hasta.Text.Trim.Length <> 0 Then
                    condiciones &= " AND replicate('0'," & cantidad_ceros & "-len(" & tabla_num_or_des & "))+ltrim(rtrim(" & tabla_num_or_des & ")) <= " & _
                                                            "replicate('0'," & cantidad_ceros & "-len('" & objeto_hasta.Text.Trim.Replace("'", "''") & "'))+ltrim(rtrim(' " & objeto_hasta.Text.Trim.Replace("'", "''") & "'))"
                End If
                Return condiciones
            Case 1
                If objeto_desde.Text.Trim.Length <> 0 And objeto_hasta.Text.Trim.Length <> 0 Then
                    ' Mode 1 compares the column directly with the typed text as string literals,
                    ' so ordering follows the column's collation and "100" sorts before "25".
                    condiciones &= " AND " & tabla_num_or_des & " >= '" & objeto_desde.Text.Trim.Replace("'", "''") & "' AND " & tabla_num_or_des & _
                                                            " <= '" & objeto_hasta.Text.Trim.Replace("'", "''") & "'"
                End If
                If objeto_desde.Text.Trim.Length <> 0 And objeto_hasta.Text.Trim.Length = 0 Then
                    condiciones &= " AND " & tabla_num_or_des & " >= '" & objeto_desde.Text.Trim.Replace("'", "''") & "'"
                End If
                If objeto_desde.Text.Trim.Length = 0 And objeto_hasta.Text.Trim.Length <> 0 Then
                    condiciones &= " AND " & tabla_num_or_des & _
                                                            " <= '" & objeto_hasta.Text.Trim.Replace("'", "''") & "'"
                End If
                Return condiciones
        End Select
    End Function
    ''' <summary>
    ''' Returns "0" when the range is acceptable, otherwise a message. The Tags are compared only
    ''' when both boxes have text and both Tags are numeric, so the check uses the codes stored in
    ''' Tag (as codigo_rango sets them), not the typed text. Tags 15 and 8 clear the upper box,
    ''' focus it and return the message.
    ''' </summary>
    Public Function validacion_rango_informe_por_COD(ByRef textbox_rango_desde As Windows.Forms.TextBox, ByRef textbox_rango_hasta As Windows.Forms.TextBox) As String
        Dim retorno As String = "0"
        If textbox_rango_desde.Text.Trim.Length <> 0 And textbox_rango_hasta.Text.Trim.Length <> 0 Then
            If IsNumeric(textbox_rango_desde.Tag) = True And IsNumeric(textbox_rango_hasta.Tag) = True Then
                If Val(textbox_rango_desde.Tag) > Val(textbox_rango_hasta.Tag) Then
                    retorno = "El Hasta no puede ser menor al desde. Favor Verifique...."
                    textbox_rango_hasta.Text = ""
                    textbox_rango_hasta.Focus()
                End If
            End If
        End If
        Return retorno
    End Function
    ''' <summary>
    ''' Looks up the typed number with Descripcion_Tabla, reading nombre_campo_codigo instead of a
    ''' description, and stores the result in Tag; an unknown number leaves Tag as "0". The return
    ''' value is always "0", and a non-numeric codigo_empresa makes CLng throw.
    ''' </summary>
    Public Function codigo_rango(ByRef textbox_rango As Windows.Forms.TextBox, ByVal nombre_campo_codigo As String, ByVal nombre_tabla As String, ByVal nombre_campo_numcodigo As String, ByVal codigo_empresa As String) As String
        Dim fun As New Funcion
        Dim retorno As String = "0"
        If textbox_rango.Text.Trim <> "" Then
            textbox_rango.Tag = fun.Descripcion_Tabla(nombre_campo_codigo, nombre_tabla, nombre_campo_numcodigo, textbox_rango.Text, CLng(codigo_empresa))
        End If
        Return retorno
    End Function
    ''' <summary>
    ''' Returns the importe column of the first matching row of the company. No row, a NULL, or a
    ''' value that cannot become Decimal all throw inside the inner Try and give 0.
    ''' </summary>
    Public Function TraeImporte(ByVal nombre_campo As String, ByVal nombre_tabla As String, ByVal campo_buscado As String, ByVal variable_ingresada As String, ByVal codigo_empresa As String) As Decimal
        ser = New BD.ABD
        cnn = ser.Abrir
        sql = ""
        sql = "SELECT " & nombre_campo & " AS importe FROM " & nombre_tabla & _
              " where " & campo_buscado & " = @valor and codempresa = @codempresa "
        Try
            cmd = New SqlCommand(sql, cnn)
            cmd.Parameters.AddWithValue("@valor", If(variable_ingresada, ""))
            cmd.Parameters.AddWithValue("@codempresa", If(codigo_empresa, ""))
            dr = cmd.ExecuteReader
            Try
                dr.Read()
                Return dr.Item("importe")
            Catch ex As Exception
                Return 0
            Finally
                dr.Close()
                cnn.Close()
                ser.Cerrar(cnn)
            End Try
        Finally
        End Try
    End Function
    'Importe con cantidad de decimales (importe, cantidad de decimales)
    Public Function Ajuste(ByVal importe As Decimal, ByVal candecimales As Integer)
        ' Math.Round on a Decimal rounds halves to the nearest even digit, so for whole-number
        ' rounding an exact .5 is nudged up first: 2.5 becomes 2.51 and rounds to 3 instead of 2.
        ' Int floors, so for -2.5 the fraction is also 0.5; it becomes -2.49 and rounds to -2.
        ' Halves with candecimales above 0 keep the even-digit rule.
        If importe - Int(importe) = 0.5 And candecimales = 0 Then
            importe = importe + 0.01
        End If
        Return Math.Round(importe, candecimales)
    End Function

    'Retorna el texto del mes
    Public Function textomes(ByRef mes As Integer) As String
        ' Index 0 is never set, so mes 0 returns Nothing, and a value outside 0 to 12 throws
        ' IndexOutOfRangeException.
        Dim textmes(0 To 12) As String
        textmes(1) = "Enero"
        textmes(2) = "Febrero"
        textmes(3) = "Marzo"
        textmes(4) = "Abril"
        textmes(5) = "Mayo"
        textmes(6) = "Junio"
        textmes(7) = "Julio"
        textmes(8) = "Agosto"
        textmes(9) = "Setiembre"
        textmes(10) = "Octubre"
        textmes(11) = "Noviembre"
        textmes(12) = "Diciembre"
        Return textmes(mes)
    End Function
    Public Function Sueldo(ByRef empresa As Long) As DataTable
        Dim dt_sueldo As DataTable = New DataTable("SUELDOS")
        dt_sueldo.Rows.Clear()
        ser = New BD.ABD
        cnn = ser.Abrir
        Try
            sql = ""
            ' Reads the company's payroll settings, defaulting hours to 8 and days to 30 when NULL
            ' and every MOVI column to 0. It renames MOVI1 to MOVI14 to the names callers use. On
            ' an exception the empty Catch lets the function end without a Return, so it returns
            ' Nothing.
            sql = "SELECT ISNULL(HORASLABORALES, 8) AS HORASLABORALES, " & _
                  "ISNULL(DIASLABORALES, 30) AS DIASLABORALES, " & _
                  "ISNULL(MOVI1, 0) AS AUSENCIAS, " & _
                  "ISNULL(MOVI2, 0) AS HORASEXTRASNORMALES, " & _
                  "ISNULL(MOVI3, 0) AS HORASEXTRASNOCTURNAS, " & _
                  "ISNULL(MOVI4, 0) AS BONIFICACIONFAMILIAR, " & _
                  "ISNULL(MOVI5, 0) AS VACACIONES, " & _
                  "ISNULL(MOVI6, 0) AS AGUINALDO, " & _
                  "ISNULL(MOVI7, 0) AS SUELDO, " & _
                  "ISNULL(MOVI8, 0) AS IPS, " & _
                  "ISNULL(MOVI9, 0) AS MASCULINO, " & _
                  "ISNULL(MOVI10, 0) AS FEMENINO, " & _
                  "ISNULL(MOVI11, 0) AS SUPERVISOR, " & _
                  "ISNULL(MOVI12, 0) AS EMPLEADOS, " & _
                  "ISNULL(MOVI13, 0) AS OBRERO, " & _
                  "ISNULL(MOVI14, 0) AS MENOR " & _
                  "FROM SUELDOCONFIG WHERE CODEMPRESA = " & empresa & ""
            cmd = New SqlCommand
            cmd.Connection = cnn
            cmd.CommandText = sql
            da = New SqlDataAdapter(cmd)
            da.Fill(dt_sueldo)
            Return dt_sueldo
        Catch ex As Exception

        Finally
            ser.Cerrar(cnn)
        End Try
    End Function
    Public Function CargarBuscadorGrilla(ByVal nombre_tabla As String, _
                                           ByVal nombre_codigo As String, _
                                           ByVal nombre_numcodigo As String, _
                                           ByVal nombre_descripcion As String, _
                                           ByVal EmpCodigo As String, _
                                           ByVal Orden As Integer, _
                                           Optional ByVal sentencia_where As String = "", _
                                           Optional ByVal groupby As String = "", _
                                           Optional ByVal having As String = "", _
                                           Optional ByVal ordenby As String = "", _
                                           Optional ByVal Campo1 As String = "", _
                                           Optional ByVal Campo2 As String = "", _
                                           Optional ByVal Campo3 As String = "", _
                                           Optional ByVal Campo4 As String = "") As DataTable
        Try
            ' The result is the class field dt, emptied of rows and refilled on each call. Every
            ' call therefore returns the object dt holds, and rows a caller kept from an earlier
            ' call are replaced.
            dt.Rows.Clear()
            ser = New BD.ABD
            cnn = ser.Abrir
            sql = ""

            ' CAMPO1 to CAMPO4 are added only for non-blank Campo arguments. Orden 2 to 5 sorts by
            ' those aliases, so it needs the matching Campo to be given. Orden values outside 0 to
            ' 5 add no ORDER BY.
            sql = "SELECT " & nombre_codigo & " AS CODIGO, " & nombre_numcodigo & " AS NUMCODIGO, " & _
                  " RTRIM(" & nombre_descripcion & ") AS DESCRIPCION"
            If Campo1.Trim <> "" Then
                sql = sql & ", " & Campo1.Trim & " AS CAMPO1 "
            End If
            If Campo2.Trim <> "" Then
                sql = sql & ", " & Campo2.Trim & " AS CAMPO2 "
            End If
            If Campo3.Trim <> "" Then
                sql = sql & ", " & Campo3.Trim & " AS CAMPO3 "
            End If
            If Campo4.Trim <> "" Then
                sql = sql & ", " & Campo4.Trim & " AS CAMPO4 "
            End If
            sql = sql & " FROM " & nombre_tabla & " "
            ' With no sentencia_where, the company filter is built here. Otherwise the company
            ' code is appended straight after sentencia_where, which must end in a comparison such
            ' as "CODEMPRESA =", as with Buscar_Tabla.
            If sentencia_where.Trim = "" Then
                sql = sql & " WHERE CODEMPRESA =" & EmpCodigo & " "
            Else
                sql = sql & " WHERE " & sentencia_where & " " & EmpCodigo & " "
            End If
            If groupby.Trim <> "" Then
                sql = sql & " GROUP BY " & groupby
            End If
            If having.Trim <> "" Then
                sql = sql & " HAVING " & having
            End If
            Select Case Orden
                Case 0
                    sql = sql & " ORDER BY NUMCODIGO "
                Case 1
                    sql = sql & " ORDER BY DESCRIPCION "
                Case 2
                    sql = sql & " ORDER BY CAMPO1 "
                Case 3
                    sql = sql & " ORDER BY CAMPO2 "
                Case 4
                    sql = sql & " ORDER BY CAMPO3 "
                Case 5
                    sql = sql & " ORDER BY CAMPO4 "
            End Select


            da = New SqlDataAdapter(sql, cnn)
            da.Fill(dt)
            Return dt
        Catch ex As Exception
            ' On failure the exception text is shown and the function returns Nothing.
            MsgBox(ex.ToString)
        Finally
            ser.Cerrar(cnn)
        End Try
    End Function
    ''' <summary>
    ''' Spells the integer part of vnum in upper-case Spanish words and appends the cents as "CON
    ''' nn/100". The digits are split into groups of three from the right, sub1 for units through
    ''' sub4 for thousands of millions, and cWord counts the groups. More than 12 digits match no
    ''' case, so only the cents part is produced. For example, 2250.75 gives sub2 "2" and sub1
    ''' "250", producing "DOS MIL DOSCIENTOS CINCUENTA CON 75/100".
    ''' </summary>
    Public Shared Function NumeroaLetras(ByVal vnum As Decimal) As String
        Dim sbuffer As String
        Dim lbuffer As Long
        Dim scentavos As String
        Dim cWord As Long
        Dim nDec As Decimal
        nDec = vnum
        Dim sWord(9) As Object
        Dim sWhole(9) As Object
        Dim sFormated(15) As Object
        Dim scen(9) As Object
        Dim smil(4) As Object

        sWord(1) = "UN " : sWord(2) = "DOS " : sWord(3) = "TRES " : sWord(4) = "CUATRO "
        sWord(5) = "CINCO " : sWord(6) = "SEIS " : sWord(7) = "SIETE " : sWord(8) = "OCHO "
        sWord(9) = "NUEVE "

        sWhole(1) = "DIEZ " : sWhole(2) = "VEINTE " : sWhole(3) = "TREINTA "
        sWhole(4) = "CUARENTA " : sWhole(5) = "CINCUENTA " : sWhole(6) = "SESENTA "
        sWhole(7) = "SETENTA " : sWhole(8) = "OCHENTA " : sWhole(9) = "NOVENTA "

        sFormated(11) = "ONCE " : sFormated(12) = "DOCE " : sFormated(13) = "TRECE "
        sFormated(14) = "CATORCE " : sFormated(15) = "QUINCE "

        scen(1) = "CIENTO " : scen(2) = "DOSCIENTOS " : scen(3) = "TRESCIENTOS "
        scen(4) = "CUATROCIENTOS " : scen(5) = "QUINIENTOS " : scen(6) = "SEISCIENTOS "
        scen(7) = "SETECIENTOS " : scen(8) = "OCHOCIENTOS " : scen(9) = "NOVECIENTOS "

        smil(1) = "" : smil(2) = "MIL " : smil(3) = "MILLONES " : smil(4) = "MIL "

        vnum = Int(vnum)

        ' Str puts a leading space before non-negative numbers, so LTrim is needed for the length
        ' to count digits only.
        sbuffer = LTrim(Str(vnum))
        lbuffer = Len(sbuffer)

        cWord = 0

        Dim sub1 As String = "   "
        Dim sub2 As String = "   "
        Dim sub3 As String = "   "
        Dim sub4 As String = "   "

        Dim sp As String = ""

        Select Case lbuffer
            Case 1 To 3
                cWord = 1
                sub1 = sbuffer
            Case 4 To 6
                cWord = 2
                sub2 = sbuffer.Substring(0, (lbuffer - 3))
                sub1 = Microsoft.VisualBasic.Right(sbuffer, 3)
            Case 7 To 9
                cWord = 3
                sub3 = sbuffer.Substring(0, (lbuffer - 6))
                sub2 = sbuffer.Substring((lbuffer - 6), 3)
                sub1 = Microsoft.VisualBasic.Right(sbuffer, 3)
            Case 10 To 12
                cWord = 4
                sub4 = sbuffer.Substring(0, (lbuffer - 9))
                sub3 = sbuffer.Substring((lbuffer - 9), 3)
                sub2 = sbuffer.Substring((lbuffer - 6), 3)
                sub1 = Microsoft.VisualBasic.Right(sbuffer, 3)

        End Select

        Dim n1 As String

        ' Groups are processed from the highest down. Within a group, n runs from its highest
        ' place to the lowest: 3 for hundreds, 2 for tens and 1 for units.
        Do While cWord > 0

            Select Case cWord
                Case 4
                    n1 = sub4
                Case 3
                    n1 = sub3
                Case 2
                    n1 = sub2
                Case 1
                    n1 = sub1
            End Select

            Dim ln1 As Long = Len(n1)
            Dim c1 As Long = 0
            If Val(n1) <> 0 Then
                For n = ln1 To 1 Step -1
                    Select Case n
                        Case 3   ' centena    <----------
                            ' Exactly 100 is "CIEN". Other hundreds use scen, and the group stops
                            ' when its last two digits are "00".
                            If Val(n1) = 100 Then sp = sp & "CIEN " : Exit For
                            sp = sp + scen(Val(n1.Substring(0, 1)))

                            If n1.Substring(1, 2) = "00" Then Exit For Else Continue For
                        Case 2 'decena  <-----------
                            If Val(n1.Substring((ln1 - 2), 1)) <> 0 Then
                                ' 11 to 15 have their own words and end the group, while other
                                ' tens use sWhole, so 17 becomes "DIEZ Y SIETE" through the units
                                ' step. A zero tens digit sets c1, which suppresses the "Y" before
                                ' the units, so 105 gives "CIENTO CINCO".
                                If Val(n1.Substring(((ln1 - 2)), 2)) > 10 And Val(n1.Substring(((ln1 - 2)), 2)) < 16 Then
                                    sp = sp + sFormated(Val(n1.Substring(((ln1 - 2)), 2)))
                                    Exit For
                                Else
                                    sp = sp + sWhole(Val(n1.Substring(((ln1 - 2)), 1)))
                                    If n1.Substring((ln1 - 1), 1) = "0" Then Exit For
                                End If

                            Else : c1 = 1
                            End If
                        Case 1 ' Unidad  <----------------
                            If Val(n1) > 9 And c1 = 0 Then sp = sp & "Y "
                            ' A final 1 reads "UNO" only in the last group, so 21 gives "VEINTE Y
                            ' UNO"; in higher groups it stays "UN" before the scale word.
                            If Val(n1.Substring((ln1 - 1), 1)) = 1 And cWord = 1 Then
                                sp = sp & "UNO "
                            Else
                                sp = sp + sWord(Val(n1.Substring(((ln1 - 1)), 1)))
                            End If
                    End Select
                Next

                ' After a non-zero group its scale word follows. A millions group of exactly 1
                ' gets the singular "MILLON", and other groups take their word from smil.
                If cWord = 4 And Val(n1) = 1 Then
                    sp = sp + "MIL "
                Else
                    If cWord = 3 And Val(n1) = 1 Then
                        sp = sp + "MILLON "
                    Else
                        sp = sp + smil(cWord)
                    End If
                End If
            ElseIf cWord = 3 And Val(sub4) <> 0 Then
                sp = sp + smil(cWord)
            End If

            cWord = cWord - 1
        Loop

        ' Cents come from nDec, the untruncated copy. The fraction times 100 is rounded to a whole
        ' number, so 0.75 gives "CON 75/100".
        If nDec <> Int(nDec) Then
            nDec = (nDec - Int(nDec)) * 100
            nDec = Math.Round(nDec, 0)
            sp = sp & "CON " & AllTrim(Str(nDec)) & "/100"
        End If

        NumeroaLetras = sp

    End Function

    Public Shared Function AllTrim(ByVal MiCadena As String) As String
        ' Trim on Nothing throws NullReferenceException.
        Return MiCadena.Trim
    End Function
    ''' <summary>
    ''' Returns mIva unchanged when it already has columns. When it has none, or is Nothing (reading
    ''' Columns then throws and is caught), a new table named IVA is built with the five columns
    ''' below. Because mIva is ByRef, the caller's variable is replaced as well.
    ''' </summary>
    Public Function MakeTableMIVA(ByRef mIva As DataTable) As DataTable
        Dim flat As Boolean
        Try
            If mIva.Columns.Count > 0 Then
                flat = False
            Else
                flat = True
            End If
        Catch colError As Exception
            flat = True
        End Try

        If flat Then
            mIva = New DataTable("IVA")
            ' Create an instance of a DataColumn.
            Dim column As DataColumn
            column = New DataColumn("Codigo", Type.GetType("System.Int32"))
            mIva.Columns.Add(column)
            column = New DataColumn("NumIVA", Type.GetType("System.String"))
            mIva.Columns.Add(column)
            column = New DataColumn("Descripcion", Type.GetType("System.String"))
            mIva.Columns.Add(column)
            column = New DataColumn("Importe", Type.GetType("System.Decimal"))
            mIva.Columns.Add(column)
            column = New DataColumn("Impuesto", Type.GetType("System.Decimal"))
            mIva.Columns.Add(column)
        End If
        Return mIva
    End Function
    ''' <summary>
    ''' Returns "0" when the code exists, otherwise a message, and looks up only while the save
    ''' button is enabled and the code box has text. Validar_Tabla returns the largest matching
    ''' code, or 0 when none matches, and that value is kept in Tag. On a match the description box
    ''' is filled through Descripcion_Tabla, whose Long company parameter receives codigo_empresa
    ''' converted from text.
    ''' </summary>
    Public Function validacion_codigo_dgtabla_dependiente(ByRef BotonGrabar As Windows.Forms.Button, ByRef textbox_codigo As Windows.Forms.TextBox, ByRef Text_descripcion As Windows.Forms.TextBox, ByVal nombre_campo_codigo As String, ByVal nombre_tabla As String, ByVal nombre_campo_descripcion As String, ByVal campo_buscado As String, ByVal codigo_empresa As String) As String
        Dim Funcion As New Funcion
        Dim retorno As String = "0"
        If BotonGrabar.Enabled = True And textbox_codigo.Text.Trim <> "" Then
            textbox_codigo.Tag = Funcion.Validar_Tabla(nombre_campo_codigo, nombre_tabla, campo_buscado, textbox_codigo.Text, codigo_empresa)
            If textbox_codigo.Tag = 0 Then
                retorno = "Codigo No Existe!!!"
                Text_descripcion.Text = ""
                textbox_codigo.Focus()
            Else
                Text_descripcion.Text = Funcion.Descripcion_Tabla(nombre_campo_descripcion, nombre_tabla, campo_buscado, textbox_codigo.Text, codigo_empresa)
            End If
        Else
            retorno = "Debe cargar un codigo"
            textbox_codigo.Focus()
        End If
        If retorno.Trim.Length = 0 Then
            retorno = "0"
        End If
        Return retorno
    End Function
    ''' <summary>
    ''' Runs a file named SCRIPT.SQL from the assembly's folder after showing its text to the user.
    ''' The whole file is sent as one command, so it cannot contain GO separators, which only client
    ''' tools understand. The file is deleted only after the script ran without error. A missing or
    ''' empty file, a "No" answer, or any exception returns False.
    ''' </summary>
    Public Function EjecutarScript() As Boolean
        Dim buffer As New RichTextBox
        ser = New BD.ABD
        cnn = ser.Abrir
        Try
            Dim filename As String = System.IO.Path.GetDirectoryName(System.Reflection.Assembly.GetExecutingAssembly.Location) & "\SCRIPT.SQL"
            sql = ""
            If System.IO.File.Exists(filename) = False Then
                Return False
            Else
                buffer.LoadFile(filename, RichTextBoxStreamType.PlainText)
            End If
            sql = buffer.Text
            If sql.Equals("") = False Then
                If MsgBox("¿Desea ejecutar este SCRIPT?" & vbCrLf & sql, MsgBoxStyle.Question + MsgBoxStyle.YesNo, "Función") = MsgBoxResult.Yes Then
                    ser.Abrir(cnn)
                    cmd = New SqlCommand
                    cmd.Connection = cnn
                    cmd.CommandText = sql
                    cmd.ExecuteNonQuery()
                    buffer.Dispose()
                    System.IO.File.Delete(filename)
                    Return True
                Else
                    Return False
                End If
            Else
                Return False
            End If
        Catch exc As Exception
            Return False
        Finally
            ser.Cerrar(cnn)
        End Try
    End Function

    Public Function FunFechaServidor() As String
        ser = New BD.ABD
        cnn = ser.Abrir
        sql = ""
        ' Style 103 formats the server's date as dd/mm/yyyy text, so callers get the server's date
        ' rather than the client clock. On failure the assigned 0 becomes "0".
        sql = "select convert(varchar(10), getdate(), 103) as valor "
        Try
            cmd = New SqlCommand(sql, cnn)
            dr = cmd.ExecuteReader
            Try
                dr.Read()
                FunFechaServidor = dr.Item("valor")
            Catch ex As Exception
                FunFechaServidor = 0
            Finally
                dr.Close()
                ser.Cerrar(cnn)
            End Try
        Finally

        End Try
    End Function


End Class
