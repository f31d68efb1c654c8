'Conexión a la base de datos que nombra el archivo de configuración de la aplicación (connectionStrings, entrada "SentPaganzas").
Public Class ABD
    Public Function Abrir() As SqlConnection
        Dim cnn As New SqlConnection(ConfigurationManager.ConnectionStrings("SentPaganzas").ConnectionString)
        cnn.Open()
        Return cnn
    End Function

    Public Sub Cerrar(ByVal cnn As SqlConnection)
        cnn.Close()
    End Sub
End Class
