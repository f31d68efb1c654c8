'Consultas de uso general, cada una en una conexión propia.
Public Class Funcion
    'El mayor valor de la columna campo en la tabla; 0 si no hay filas.
    Public Function Maximo(ByVal campo As String, ByVal tabla As String) As Long
        Dim ser As New BD.ABD
        Dim cnn As SqlConnection = ser.Abrir
        Try
            Return New SqlCommand("SELECT ISNULL(MAX(" & campo & "),0) FROM " & tabla, cnn).ExecuteScalar()
        Finally
            ser.Cerrar(cnn)
        End Try
    End Function

    'El valor de la expresión campo en la fila de esa clave y empresa; "" si no existe.
    Public Function Descripcion_Tabla(ByVal campo As String, ByVal tabla As String, ByVal campoClave As String, ByVal valor As Long, ByVal codEmpresa As Long) As String
        Dim ser As New BD.ABD
        Dim cnn As SqlConnection = ser.Abrir
        Try
            Dim cmd As New SqlCommand("SELECT " & campo & " FROM " & tabla & " WHERE " & campoClave & " = @VALOR AND CODEMPRESA = @CODEMPRESA", cnn)
            cmd.Parameters.AddWithValue("@VALOR", valor)
            cmd.Parameters.AddWithValue("@CODEMPRESA", codEmpresa)
            Return Convert.ToString(cmd.ExecuteScalar())
        Finally
            ser.Cerrar(cnn)
        End Try
    End Function
End Class

Public Class Cadenas
    Public Function Reemplazar(ByVal texto As String, ByVal buscar As String, ByVal reemplazo As String) As String
        Return texto.Replace(buscar, reemplazo)
    End Function
End Class
