Imports System.Configuration
Imports System.Data.SqlClient

''' <summary>
''' Opens and closes the connections of every part. The connection string is the setting "BD"
''' in the calling program's configuration file.
''' </summary>
Public Class ABD
    Public Function Abrir() As SqlConnection
        Dim cnn As SqlConnection = Nothing
        Abrir(cnn)
        Return cnn
    End Function

    Public Sub Abrir(ByRef cnn As SqlConnection)
        If cnn Is Nothing Then cnn = New SqlConnection
        If cnn.State = ConnectionState.Open Then Return
        If cnn.ConnectionString = "" Then cnn.ConnectionString = ConfigurationManager.ConnectionStrings("BD").ConnectionString
        cnn.Open()
    End Sub

    Public Sub Cerrar(ByRef cnn As SqlConnection)
        If cnn IsNot Nothing Then cnn.Close()
    End Sub
End Class
