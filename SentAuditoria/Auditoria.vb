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
        cmd.CommandText = "INSERT INTO AUDITORIA(MODULO, SUCURSAL, DESCRIPCION, NUMCOMPROBANTE, MONEDA, COTIZACION1, COTIZACION2, FECHAMOVIMIENTO, FECHADOCUMENTO, " &
            "OBSERVACION, IMPORTE, CANTIDADITEMS, ESTADO, TIPORECIBO, INDICADOR, CODUSUARIO, CODEMPRESA, FECGRA) VALUES(@MODULO, @SUCURSAL, @DESCRIPCION, @NUMCOMPROBANTE, @MONEDA, " &
            "@COTIZACION1, @COTIZACION2, @FECHAMOVIMIENTO, @FECHADOCUMENTO, @OBSERVACION, @IMPORTE, @CANTIDADITEMS, @ESTADO, @TIPORECIBO, @INDICADOR, @CODUSUARIO, @CODEMPRESA, GETDATE())"
        cmd.Parameters.Clear()
        cmd.Parameters.AddWithValue("@MODULO", Modulo)
        cmd.Parameters.AddWithValue("@SUCURSAL", Sucursal)
        cmd.Parameters.AddWithValue("@DESCRIPCION", Descripcion)
        cmd.Parameters.AddWithValue("@NUMCOMPROBANTE", NumComprobante)
        cmd.Parameters.AddWithValue("@MONEDA", Moneda)
        cmd.Parameters.AddWithValue("@COTIZACION1", Cotizacion1)
        cmd.Parameters.AddWithValue("@COTIZACION2", Cotizacion2)
        cmd.Parameters.AddWithValue("@FECHAMOVIMIENTO", FechaMovimiento)
        cmd.Parameters.AddWithValue("@FECHADOCUMENTO", FechaDocumento)
        cmd.Parameters.AddWithValue("@OBSERVACION", Observacion)
        cmd.Parameters.AddWithValue("@IMPORTE", Importe)
        cmd.Parameters.AddWithValue("@CANTIDADITEMS", CantidadItems)
        cmd.Parameters.AddWithValue("@ESTADO", CInt(Estado))
        cmd.Parameters.AddWithValue("@TIPORECIBO", CInt(TipoRecibo))
        cmd.Parameters.AddWithValue("@INDICADOR", Indicador)
        cmd.Parameters.AddWithValue("@CODUSUARIO", CodUsuario)
        cmd.Parameters.AddWithValue("@CODEMPRESA", CodEmpresa)
        cmd.ExecuteNonQuery()
        cmd.Parameters.Clear()
    End Sub
End Class
