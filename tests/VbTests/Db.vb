' The tests' own SQL (master data and checks) through plain SqlClient, on the connection setting "BD";
' a reader's rows; message boxes closed; connections left open; another culture.
Imports System.Data.SqlClient
Imports System.Windows.Forms

' Fugas counts the process's connections, so no other test may open any meanwhile.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

Public Module Db
    ''' <summary>Rows of sql, whose values are passed as @p0, @p1, ...</summary>
    Public Function Table(sql As String, ParamArray values() As Object) As DataTable
        Dim cnn = New BD.ABD().Abrir()
        Try
            Dim da As New SqlDataAdapter(sql, cnn)
            For i = 0 To values.Length - 1
                da.SelectCommand.Parameters.AddWithValue("@p" & i, values(i))
            Next
            Dim t As New DataTable
            da.Fill(t)
            Return t
        Finally
            cnn.Close()
        End Try
    End Function

    Public Function Scalar(sql As String, ParamArray values() As Object) As Object
        Return Table(sql, values).Rows(0)(0)
    End Function

    Public Sub Exec(sql As String, ParamArray values() As Object)
        Table(sql, values)
    End Sub

    ''' <summary>INSERT of one or more rows; v holds the rows' values one after the other.</summary>
    Public Sub Ins(tabla As String, columnas As String, ParamArray v() As Object)
        Dim n = columnas.Split(","c).Length
        Dim filas = Enumerable.Range(0, v.Length \ n).Select(Function(r) "(" & String.Join(",", Enumerable.Range(r * n, n).Select(Function(i) "@p" & i)) & ")")
        Exec("INSERT INTO " & tabla & " (" & columnas & ") VALUES " & String.Join(",", filas), v)
    End Sub

    ''' <summary>The reader's rows; the reader is closed.</summary>
    Public Function Leer(dr As SqlDataReader) As DataTable
        Dim t As New DataTable
        Using dr
            t.Load(dr)
        End Using
        Return t
    End Function

    ''' <summary>Runs a closing this thread's message boxes: a job that fails shows its error in one and returns False.</summary>
    Public Sub SinDialogos(a As Action)
        Dim hilo = Threading.Thread.CurrentThread
        Dim cerrar As EventHandler = Sub() If Threading.Thread.CurrentThread Is hilo Then Application.OpenForms.Cast(Of Form).Where(Function(x) Not x.InvokeRequired).ToList.ForEach(Sub(x) x.Close())
        AddHandler Application.Idle, cerrar
        Try
            a()
        Finally
            RemoveHandler Application.Idle, cerrar
        End Try
    End Sub

    ''' <summary>Runs a with the thread's culture set to another one, as on a machine set up for it.</summary>
    Public Sub EnCultura(nombre As String, a As Action)
        Dim cultura = Threading.Thread.CurrentThread.CurrentCulture
        Threading.Thread.CurrentThread.CurrentCulture = New Globalization.CultureInfo(nombre)
        Try
            a()
        Finally
            Threading.Thread.CurrentThread.CurrentCulture = cultura
        End Try
    End Sub

    ''' <summary>Open client connections of this machine to the database server (pooled ones included).</summary>
    Public Function Conexiones() As Integer
        Dim puerto = New SqlConnectionStringBuilder(Configuration.ConfigurationManager.ConnectionStrings("BD").ConnectionString).DataSource.Split(","c)(1)
        Dim servidor = ":" & CInt(puerto).ToString("X4") & " 01 "  ' remote address, then state 01 (established)
        Return IO.File.ReadAllLines("/proc/net/tcp").Count(Function(l) l.Contains(servidor))
    End Function

    ''' <summary>Connections a leaves open when it runs three times more: 0 when each one it opens goes back to the pool.</summary>
    Public Function Fugas(a As Action) As Integer
        SqlConnection.ClearAllPools()  ' idle pooled connections would hide a leak
        a()
        Dim antes = Conexiones()
        a() : a() : a()
        Return Conexiones() - antes
    End Function
End Module
