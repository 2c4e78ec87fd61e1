Imports System.Data.SqlClient
Imports System.Text
Imports System.IO
Imports System.Reflection

Partial Public Class Funcion
#Region "Funciones Personalizadas"

    ''' <summary>
    ''' Recomputes the weighted-average cost of each stock-tracked product once per voucher date of
    ''' its matching derived-production entries. For each date it blends the previous average and
    ''' the prior stock with that date's quantity and cost. The result goes to PRODUCTOS.COSTOPP and
    ''' to COSTOPROMEDIO for that date. Rows run in product and date order, so a later date reads
    ''' the cost row an earlier pass just wrote. The writes use no transaction, so an error leaves
    ''' earlier rows updated and returns False.
    ''' </summary>
    Public Function ActualizarCostoPromedioIngresoProduccionDerivado(ByVal codUsuario As Long, ByVal codEmpresa As Long, ByVal condiciones As String, ByVal CODPOLLITO As Long, ByVal CODPOLLO As Long) As Boolean
        Dim dtRes As New DataTable("INGRESO")
        Dim i As Integer
        Dim CODPRODUCTO As Long
        Dim DESPRODUCTO, FechaIngreso As String
        Try

            sql = ""
            ' COSTO is the quantity-weighted cost of the group, so 4 units at 50 and 6 at 75 give
            ' (200 + 450) / 10 = 65. condiciones follows the ACTUALIZARSTOCK filter, so it must be
            ' empty or begin with AND. Every FECHA in it becomes FECHACOMPROBANTE.
            sql = " SELECT MAX(IP.CODSUCURSAL) AS CODSUCURSAL, MAX(IP.CODINGRESOPROTER) AS CODINGRESOPROTER, MAX(IPD.CODPRODUCTO) AS CODPRODUCTO, MAX(RTRIM(P.CODIGOBARRA)) AS PRODUCTO, MAX(RTRIM(P.DESPRODUCTO)) AS DESPRODUCTO, 
       MAX(IP.FECHACOMPROBANTE) AS FECHA, SUM(IPD.CANTIDAD) AS CANTIDAD, SUM(IPD.CANTIDAD * IPD.COSTO) / SUM(IPD.CANTIDAD) AS COSTO, MAX(IP.CODMONEDA) AS CODMONEDAINGRESO, MAX(P.CODMONEDA) AS CODMONEDAPRODUCTO, MAX(IP.COTIZACION1) AS COTIZACION 
       FROM PRODUCCIONDERIVADOINGRESOPRODUCTO IP INNER JOIN PRODUCCIONDERIVADOINGRESOPRODUCTODET IPD ON IP.CODINGRESOPROTER = IPD.CODINGRESOPROTER 
       INNER JOIN PRODUCTOS P ON P.CODPRODUCTO = IPD.CODPRODUCTO 
       WHERE P.ACTUALIZARSTOCK = 1 
" & condiciones.Replace("FECHA", "FECHACOMPROBANTE") & "
       GROUP BY P.CODPRODUCTO, IP.FECHACOMPROBANTE
       ORDER BY P.CODPRODUCTO, IP.FECHACOMPROBANTE"
            ser.Abrir(cnn)
            cmd.Connection = cnn
            cmd.CommandText = sql
            ' A timeout of 0 lets the grouping query run without a time limit.
            cmd.CommandTimeout = 0
            da = New SqlClient.SqlDataAdapter(cmd)
            da.Fill(dtRes)
            ser.Cerrar(cnn)
            Dim Stock, Precio As Decimal
            Dim CostoAnt As Decimal
            Dim CantidadIngreso As Decimal
            Dim CostoPromedio As String
            For i = 0 To dtRes.Rows.Count - 1
                Stock = 0
                CantidadIngreso = 0
                CostoAnt = 0
                Precio = 0
                'Datos
                CODPRODUCTO = dtRes.Rows(i)("CODPRODUCTO")
                DESPRODUCTO = dtRes.Rows(i)("DESPRODUCTO")
                FechaIngreso = dtRes.Rows(i)("FECHA")
                ' A result of 0 means no cost row exists before this date, so
                ' CalcularCostoAnterior supplies the previous cost. Otherwise the cost is read
                ' from the row at the latest earlier date. The trailing --- starts a T-SQL line
                ' comment.
                If (Validar_Tabla("CODPRODUCTO", "COSTOPROMEDIO", "CODPRODUCTO = " & CODPRODUCTO & " AND FECHA < CAST('" & FechaIngreso & "' AS DATETIME) ---", "", "")) = 0 Then
                    CostoAnt = CalcularCostoAnterior(CODPRODUCTO, FechaIngreso, 1, 1)
                Else
                    Dim fechaanterior As String
                    ' Style 103 renders the date as dd/mm/yyyy, and that text is fed back into
                    ' CAST in the next lookup.
                    fechaanterior = Descripcion_Tabla("CONVERT(VARCHAR(10), MAX(FECHA), 103)", "COSTOPROMEDIO", "CODPRODUCTO = " & CODPRODUCTO & " AND FECHA < CAST('" & FechaIngreso & "' AS DATETIME) ---", "", 0)
                    CostoAnt = CDec(Descripcion_Tabla("''), (COSTOPROMEDIO", "COSTOPROMEDIO", "CODPRODUCTO = " & CODPRODUCTO & " AND FECHA = CAST('" & fechaanterior & "' AS DATETIME) ---", "", 0))
                End If
                Stock = CalcularStockAntesFecha(CODPRODUCTO, FechaIngreso, codEmpresa, CODPOLLITO, CODPOLLO, 0)
                If Stock < 0 Then
                    ' Negative stock only raises a notice and processing continues. The message
                    ' shows the day before the voucher date.
                    MsgBox("Cantidad negativa encontrada en fecha " & CDate(FechaIngreso).AddDays(-1).ToShortDateString & vbCrLf & "para el producto " & dtRes.Rows(i)("PRODUCTO").Trim() & "", vbInformation, "Negativos")
                End If
                CantidadIngreso = dtRes.Rows(i)("CANTIDAD")

                Precio = dtRes.Rows(i)("COSTO")
                ' With zero or negative prior stock, the incoming cost becomes the new average.
                ' With positive stock the two are weighted: 10 in stock at 100 plus 5 entering at
                ' 130 give (1000 + 650) / 15 = 110, rounded to five decimals.
                Select Case Stock
                    Case 0
                        CostoPromedio = Precio.ToString(formato)

                    Case Is < 0
                        CostoPromedio = Precio.ToString(formato)
                    Case Is > 0
                        CostoPromedio = Math.Round(((Stock * CostoAnt) + (CantidadIngreso * Precio)) / (Stock + CantidadIngreso), 5).ToString(formato)
                End Select
                ' The es-PY text uses a decimal comma. Dots are dropped and the comma becomes a
                ' dot so the number can be spliced into SQL, for example "110,5" becomes "110.5".
                CostoPromedio = CostoPromedio.Replace(".", "")
                'ESTA ES LA FUNCIONALIDAD PARA PONER GUARANAES EL COSTO PROMEDIO
                CostoPromedio = CostoPromedio.Replace(",", ".")
                ' A product with no cost row at all first gets a seed row on the first day of the
                ' voucher's month, carrying the same cost.
                If (Validar_Tabla("CODPRODUCTO", "COSTOPROMEDIO", "CODPRODUCTO = " & CODPRODUCTO & " ---", "", "")) = 0 Then
                    sql = "   INSERT COSTOPROMEDIO (CODPRODUCTO, FECHA, CODSUCURSAL, COSTOPROMEDIO, CODUSUARIO, CODEMPRESA, FECGRA) 
   VALUES(" & CODPRODUCTO & ", '" & CDate("01/" & CDate(FechaIngreso).Month & "/" & CDate(FechaIngreso).Year).ToShortDateString & "', 
   " & dtRes.Rows(i)("CODSUCURSAL") & ", " & CostoPromedio & ", " & codUsuario & ", " & codEmpresa & ", GETDATE()) " & vbCrLf
                    ser.Abrir(cnn)
                    cmd.Connection = cnn
                    cmd.CommandText = sql
                    cmd.ExecuteNonQuery()
                    ser.Cerrar(cnn)
                End If
                ser.Abrir(cnn)
                cmd.Connection = cnn
                sql = ""
                ' COSTOPP is overwritten for every date, so after the loop it holds the cost of
                ' the product's latest processed date.
                sql = " UPDATE PRODUCTOS SET COSTOPP = " & CostoPromedio & "   WHERE CODPRODUCTO = " & CODPRODUCTO
                cmd.CommandText = sql
                cmd.ExecuteNonQuery()
                ' Updates the row for this exact date if it exists and inserts it otherwise, so
                ' rerunning the same dates replaces values rather than adding rows.
                sql = " IF EXISTS (SELECT CODPRODUCTO FROM COSTOPROMEDIO 
 WHERE CODPRODUCTO = " & CODPRODUCTO & " AND 
 FECHA = CAST('" & FechaIngreso & "' AS DATETIME)) 
 BEGIN 
   UPDATE COSTOPROMEDIO SET COSTOPROMEDIO = " & CostoPromedio & "
   WHERE CODPRODUCTO = " & CODPRODUCTO & " 
   AND FECHA = CAST('" & FechaIngreso & "' AS DATETIME) 
 END 
 ELSE 
 BEGIN 
   INSERT COSTOPROMEDIO (CODPRODUCTO, FECHA, CODSUCURSAL, COSTOPROMEDIO, CODUSUARIO, CODEMPRESA, FECGRA) 
   VALUES(" & CODPRODUCTO & ", '" & FechaIngreso & "', 
   " & dtRes.Rows(i)("CODSUCURSAL") & ", " & CostoPromedio & ", " & codUsuario & ", " & codEmpresa & ", GETDATE()) " & vbCrLf & " END "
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

    ''' <summary>
    ''' Truncates Valor to candecimales places, formats it with group separators in the current
    ''' culture, then strips trailing zeros and a trailing comma. In a decimal-comma culture with 2
    ''' places, 12.349 gives "12,34", 5.10 gives "5,1" and 100 gives "100", since the trim of
    ''' "100,00" stops at the comma. With 0 places the formatted number is returned as is.
    ''' </summary>
    Function AjusteDecimalesString(ByVal Valor As Decimal, ByVal candecimales As Integer) As String
        Dim cadena As String = "{0:N" & candecimales & "}"
        Dim resultado As String = ""

        resultado = String.Format(cadena, Math.Truncate(Valor * (10 ^ candecimales)) / (10 ^ candecimales))
        If candecimales > 0 Then
            Return resultado.TrimEnd("0"c).TrimEnd(","c)
        Else
            Return resultado
        End If
    End Function
    ''' <summary>
    ''' Loads the card types and appends a "NO ASIGNADO" row with code 0, which sorting by Codigo
    ''' places before any positive code. The sorted copy becomes the only table of a new DataSet,
    ''' which is also kept in the shared ds field.
    ''' </summary>
    Function TarjetaDE() As DataSet
        Dim dts As New DataTable("Table")
        ' Inicializamos el Sql CONEXION         
        cnn = ser.Abrir
        sql = ""
        sql = "select rtrim(DESTIPOTARJETADE) as Nombre, CODTIPOTARJETADE as Codigo from TIPOTARJETADE  ORDER BY CODIGO"
        da = New SqlDataAdapter(sql, cnn)
        ds = New DataSet
        da.Fill(dts)
        Dim nuevaFila As DataRow
        nuevaFila = dts.NewRow
        nuevaFila("Nombre") = "NO ASIGNADO"
        nuevaFila("Codigo") = "0"
        dts.Rows.Add(nuevaFila)
        dts.DefaultView.Sort = "Codigo"
        dts = dts.DefaultView.ToTable()
        ds.Tables.Add(dts.Copy)
        ser.Cerrar(cnn)
        Return ds
    End Function
    ''' <summary>
    ''' Follows the same pattern as TarjetaDE, applied to payment types.
    ''' </summary>
    Function TipoPagoDE() As DataSet
        Dim dts As New DataTable("Table")
        ' Inicializamos el Sql CONEXION         
        cnn = ser.Abrir
        sql = ""
        sql = "select rtrim(DESTIPOPAGODE) as Nombre, CODTIPOPAGODE as Codigo from TIPOPAGODE  ORDER BY CODIGO"
        da = New SqlDataAdapter(sql, cnn)
        ds = New DataSet
        da.Fill(dts)
        Dim nuevaFila As DataRow
        nuevaFila = dts.NewRow
        nuevaFila("Nombre") = "NO ASIGNADO"
        nuevaFila("Codigo") = "0"
        dts.Rows.Add(nuevaFila)
        dts.DefaultView.Sort = "Codigo"
        dts = dts.DefaultView.ToTable()
        ds.Tables.Add(dts.Copy)
        ser.Cerrar(cnn)
        Return ds
    End Function
    ''' <summary>
    ''' Follows the same pattern as TarjetaDE, applied to card processors.
    ''' </summary>
    Function Procesadora() As DataSet
        Dim dts As New DataTable("Table")
        ' Inicializamos el Sql CONEXION         
        cnn = ser.Abrir
        sql = ""
        sql = "select rtrim(DESPROCESADORATARJETA) as Nombre, CODPROCESADORATARJETA as Codigo from PROCESADORATARJETA  ORDER BY CODIGO"
        da = New SqlDataAdapter(sql, cnn)
        ds = New DataSet
        da.Fill(dts)
        Dim nuevaFila As DataRow
        nuevaFila = dts.NewRow
        nuevaFila("Nombre") = "NO ASIGNADO"
        nuevaFila("Codigo") = "0"
        dts.Rows.Add(nuevaFila)
        dts.DefaultView.Sort = "Codigo"
        dts = dts.DefaultView.ToTable()
        ds.Tables.Add(dts.Copy)
        ser.Cerrar(cnn)
        Return ds
    End Function
    ''' <summary>
    ''' Takes only a 44-character string and splits it into eleven groups of four characters, each
    ''' followed by a space. The result is 55 characters long and ends in a space, and any other
    ''' length returns "".
    ''' </summary>
    Public Function cdcpartir(ByVal str As String) As String
        If str.Length = 44 Then
            Dim grupos As New ArrayList
            Dim resultado As String = ""
            Dim largo As Integer = str.Length
            Dim x As Integer
            For x = 4 To largo Step 4
                grupos.Add(str.Substring(x - 4, 4) & " ")
            Next
            For Each grupo As String In grupos
                resultado = resultado & grupo
            Next
            cdcpartir = resultado
        Else
            cdcpartir = ""
        End If
    End Function
    ''' <summary>
    ''' Empty input, or Nothing, which VB compares equal to "", returns False. Otherwise the whole
    ''' string must match local@domain ending in a dot and 2 to 4 letters.
    ''' </summary>
    Public Function IsValidEmail(ByVal email As String) As Boolean
        If email = String.Empty Then
            Return False
        End If
        Dim rx As New Text.RegularExpressions.Regex("^[\w._%-]+@[\w.-]+\.[a-zA-Z]{2,4}$")
        Dim mat As Text.RegularExpressions.Match = rx.Match(email)
        Return Not mat.Captures.Count = 0
    End Function
#End Region

End Class
''' <summary>
''' The App helpers use the assembly that called the method, while the DLL helpers use the assembly
''' containing this class.
''' </summary>
Public Class Sistema
    'TOMA EL DIRECTORIO DONDE SE ENCUENTRA EJECUTABLE
    Public Function AppPath(Optional ByVal backSlash As Boolean = False) As String
        ' GetCallingAssembly returns the immediate caller's assembly, so this is the executable's
        ' folder only when code in the executable makes the call.
        AppPath = Path.GetDirectoryName(Assembly.GetCallingAssembly.Location)
        If backSlash Then
            AppPath = AppPath & "\"
        End If
    End Function
    'TOMA EL NOMBRE DEL EJECUTABLE
    Public Function AppExeName(Optional ByVal fullPath As Boolean = False) As String
        AppExeName = Assembly.GetCallingAssembly.Location
        Dim archivo As FileInfo = New FileInfo(AppExeName)
        If fullPath Then
            AppExeName = archivo.FullName
        Else
            AppExeName = archivo.Name
        End If
    End Function
    'TOMA EL DIRECTORIO DONDE SE ENCUENTRA LA DLL
    Public Function DLLPath(Optional ByVal backSlash As Boolean = False) As String
        DLLPath = Path.GetDirectoryName(Assembly.GetExecutingAssembly.Location)
        If backSlash Then
            DLLPath = DLLPath & "\"
        End If
    End Function
    'TOMA EL NOMBRE DE LA DLL
    Public Function DLLName(Optional ByVal fullPath As Boolean = False) As String
        DLLName = Assembly.GetExecutingAssembly.Location
        Dim archivo As FileInfo = New FileInfo(DLLName)
        If fullPath Then
            DLLName = archivo.FullName
        Else
            DLLName = archivo.Name
        End If
    End Function

End Class
