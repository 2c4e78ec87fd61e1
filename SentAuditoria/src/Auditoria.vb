Imports System.Data.SqlClient

''' <summary>
''' Writes one row of AUDITORIA through the command it is handed, so inside the caller's
''' transaction.
''' </summary>
Public Class Auditoria
    ''' <summary>
    ''' InsertarTabla is for records that have only a form, a code and a description. It forwards to
    ''' InsertarMovimiento with the code in DOCUMENTO and empty strings in every other text column.
    ''' </summary>
    Public Sub InsertarTabla(formulario As String, codigo As String, descripcion As String, alta As Integer, modificacion As Integer, baja As Integer, codUsuario As Long, codEmpresa As Long, cmd As SqlCommand)
        InsertarMovimiento(formulario, "", "", codigo, "", "", "", "", "", descripcion, "", "", alta, modificacion, baja, codUsuario, codEmpresa, cmd)
    End Sub

    Public Sub InsertarMovimiento(formulario As String, sucursal As String, caja As String, documento As String, moneda As String, cotizacion1 As String, cotizacion2 As String, fechaDesde As String, fechaHasta As String, descripcion As String, importe As String, cantidad As String, alta As Integer, modificacion As Integer, baja As Integer, codUsuario As Long, codEmpresa As Long, cmd As SqlCommand)
        cmd.CommandText = "INSERT INTO AUDITORIA(FORMULARIO, SUCURSAL, CAJA, DOCUMENTO, MONEDA, COTIZACION1, COTIZACION2, " &
                          "FECHADESDE, FECHAHASTA, DESCRIPCION, IMPORTE, CANTIDAD, ALTA, MODIFICACION, BAJA, CODUSUARIO, CODEMPRESA, FECGRA) " &
                          "VALUES(@FORMULARIO, @SUCURSAL, @CAJA, @DOCUMENTO, @MONEDA, @COTIZACION1, @COTIZACION2, @FECHADESDE, @FECHAHASTA, " &
                          "@DESCRIPCION, @IMPORTE, @CANTIDAD, @ALTA, @MODIFICACION, @BAJA, @CODUSUARIO, @CODEMPRESA, GETDATE())"
        ' Clearing first drops any parameters still on the caller's command from its own
        ' statement, so none of the names below collide with them.
        cmd.Parameters.Clear()
        ' valores and nombres pair up by index. A new column needs an entry at the same position
        ' in both arrays and in the SQL text.
        Dim valores() As Object = {formulario, sucursal, caja, documento, moneda, cotizacion1, cotizacion2, fechaDesde, fechaHasta, descripcion, importe, cantidad, alta, modificacion, baja, codUsuario, codEmpresa}
        Dim nombres() As String = {"FORMULARIO", "SUCURSAL", "CAJA", "DOCUMENTO", "MONEDA", "COTIZACION1", "COTIZACION2", "FECHADESDE", "FECHAHASTA", "DESCRIPCION", "IMPORTE", "CANTIDAD", "ALTA", "MODIFICACION", "BAJA", "CODUSUARIO", "CODEMPRESA"}
        For i As Integer = 0 To nombres.Length - 1
            ' If(valores(i), DBNull.Value) writes SQL NULL only for a string passed as Nothing. An
            ' empty string is stored as an empty string, and the Integer and Long arguments can
            ' never be Nothing.
            cmd.Parameters.AddWithValue("@" & nombres(i), If(valores(i), DBNull.Value))
        Next
        ' The insert runs on cmd's connection and on any transaction cmd carries, so a rollback by
        ' the caller removes the audit row too. FECGRA is taken from the server clock through
        ' GETDATE().
        cmd.ExecuteNonQuery()
        ' Clearing again hands the command back to the caller with no parameters left over.
        cmd.Parameters.Clear()
    End Sub
End Class
