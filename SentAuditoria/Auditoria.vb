''' <summary>
''' Records one audit movement per call. The enumerations give the integer codes stored in ESTADO
''' (ACTIVO 0, ANULADO 1) and TIPORECIBO (RECIBO 1). InsertarMovimiento turns parallel arrays of
''' column names and values into one parameterized INSERT, run on the caller's command so it joins
''' whatever connection and transaction that command carries.
''' </summary>
Public Enum eEstado
    ACTIVO
    ANULADO
End Enum

Public Enum eTipoRecibo
    RECIBO = 1
End Enum

Public Class Auditoria
    'Escribe un movimiento en AUDITORIA con el comando (conexión y transacción) del llamador y deja sus parámetros vacíos.
    Public Sub InsertarMovimiento(ByVal Modulo As String, ByVal Sucursal As String, ByVal Descripcion As String, ByVal NumComprobante As String, ByVal Moneda As String, ByVal Cotizacion1 As String, ByVal Cotizacion2 As String, ByVal FechaMovimiento As String, ByVal FechaDocumento As String, ByVal Observacion As String, ByVal Importe As String, ByVal CantidadItems As Integer, ByVal Estado As eEstado, ByVal TipoRecibo As eTipoRecibo, ByVal Indicador As Boolean, ByVal CodUsuario As Long, ByVal CodEmpresa As Long, ByVal cmd As SqlCommand)
        ' The loop below pairs this array with the values by index, so a column must be added to
        ' both arrays at the same position.
        Dim columnas = {"MODULO", "SUCURSAL", "DESCRIPCION", "NUMCOMPROBANTE", "MONEDA", "COTIZACION1", "COTIZACION2", "FECHAMOVIMIENTO", "FECHADOCUMENTO",
                        "OBSERVACION", "IMPORTE", "CANTIDADITEMS", "ESTADO", "TIPORECIBO", "INDICADOR", "CODUSUARIO", "CODEMPRESA"}
        Dim valores As Object() = {Modulo, Sucursal, Descripcion, NumComprobante, Moneda, Cotizacion1, Cotizacion2, FechaMovimiento, FechaDocumento,
                                   Observacion, Importe, CantidadItems, CInt(Estado), CInt(TipoRecibo), Indicador, CodUsuario, CodEmpresa}
        ' With the first two columns the text reads INSERT INTO AUDITORIA(MODULO, SUCURSAL, …,
        ' FECGRA) VALUES(@MODULO, @SUCURSAL, …, GETDATE()), so FECGRA takes the server clock
        ' rather than a parameter.
        cmd.CommandText = "INSERT INTO AUDITORIA(" & String.Join(", ", columnas) & ", FECGRA) VALUES(@" & String.Join(", @", columnas) & ", GETDATE())"
        For i = 0 To columnas.Length - 1
            cmd.Parameters.AddWithValue("@" & columnas(i), valores(i))
        Next
        cmd.ExecuteNonQuery()
        cmd.Parameters.Clear()
    End Sub
End Class
