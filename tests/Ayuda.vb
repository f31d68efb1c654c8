'Lo que hace la aplicación anfitriona alrededor de Paganzas: sus tablas de detalle y los datos de cada prueba.
Module Ayuda
    Public ReadOnly Cultura As New CultureInfo("es-PY")

    'Una tabla con esas columnas; el tipo de cada una, el del valor en la primera fila (Object si no hay filas).
    Function Tabla(ByVal columnas As String, ByVal ParamArray filas()() As Object) As DataTable
        Dim t As New DataTable
        For Each nombre In columnas.Split(","c)
            t.Columns.Add(nombre, If(filas.Length > 0, filas(0)(t.Columns.Count).GetType(), GetType(Object)))
        Next
        For Each fila In filas
            t.Rows.Add(fila)
        Next
        Return t
    End Function

    Function Ejecutar(ByVal sql As String, ByVal ParamArray valores() As Object) As DataTable
        Dim ser As New BD.ABD
        Dim cnn = ser.Abrir()
        Dim da As New SqlDataAdapter(sql, cnn)
        For i = 0 To valores.Length - 1
            da.SelectCommand.Parameters.AddWithValue("@p" & i, valores(i))
        Next
        Dim t As New DataTable
        da.Fill(t)
        ser.Cerrar(cnn)
        Return t
    End Function

    Function Valor(ByVal sql As String, ByVal ParamArray valores() As Object) As Object
        Return Ejecutar(sql, valores).Rows(0)(0)
    End Function

    'Una compra nueva del proveedor de su mismo código, con una cuota por importe.
    Function NuevaCompra(ByVal moneda As Integer, ByVal cotizacion As Decimal, ByVal ParamArray importes() As Decimal) As Long
        Dim compra = New Funcion.Funcion().Maximo("CODCOMPRA", "COMPRAS") + 1
        Ejecutar("INSERT INTO COMPRAS VALUES (@p0, @p5, @p0, @p1, @p5, @p2, @p3, @p4, @p4)", compra, moneda, "001-002-" & compra, "01/12/2026", cotizacion, 1)
        For i = 0 To importes.Length - 1
            Ejecutar("INSERT INTO FACTURAPAGAR VALUES (@p0, @p1, @p4, @p2, @p2, @p3)", compra, i + 1, importes(i), "10/0" & (i + 1) & "/2027", 1)
        Next
        Return compra
    End Function

    Function Saldos(ByVal compra As Long) As Decimal()
        Return Ejecutar("SELECT SALDOCUOTA FROM FACTURAPAGAR WHERE CODCOMPRA = @p0 ORDER BY NUMEROCUOTA", compra).Rows.Cast(Of DataRow).Select(Function(f) CDec(f(0))).ToArray()
    End Function

    'Formas de pago en guaraníes con cheque, de los importes dados como los muestra la grilla.
    Function Formas(ByVal ParamArray importes() As String) As DataTable
        Dim t = Tabla("importe,CodMoneda,CodTipoPago,CodTipoCobro,cotizacion1,cotizacion2,cotizacion1hoy,cotizacion2hoy,cotizacion1recibohoy,cotizacion2recibohoy,importeMonedaPrincipal,SaldoFC,DecimalMonedaPrincipal,CantidadDecimales")
        For Each importe In importes
            t.Rows.Add(importe, 1, 2, 2, "1", "1", "1", "1", "1", "1", CDec(importe), CDec(importe), 0, 0)
        Next
        Return t
    End Function

    'Las cuotas abiertas de la compra, como las arma la aplicación con Debitos_ProveedorFactura.
    Function Cuotas(ByVal p As Paganzas, ByVal compra As Long, ByVal ParamArray impRecibo() As Decimal) As DataTable
        Dim t = Tabla("CodCompra,Codventa,Cuota,CODMONEDA,COTIZACIONDEBITO,Importe,Importe1,SALDOMONEDAPRINCIPAL,CotizacionDia,CantidadDecimales,CodPagare,impRecibo")
        Dim dr = p.Debitos_ProveedorFactura(compra, 1)
        While dr.Read()
            t.Rows.Add(compra, compra, dr("NUMEROCUOTA"), dr("CODMONEDA"), dr("COTIZACION1"), dr("SALDOCUOTA"), dr("SALDOCUOTA"), dr("SALDOMONEDAPRINCIPAL"),
                       dr("COTIZACION1"), If(dr("CODMONEDA") = 1, 0, 2), 1, If(t.Rows.Count < impRecibo.Length, impRecibo(t.Rows.Count), 0D))
        End While
        dr.Close()
        Return t
    End Function

    'La conexión de la última consulta de Paganzas, que cerrar su lector debe cerrar.
    Function Conexion(ByVal p As Paganzas) As SqlConnection
        Return GetType(Paganzas).GetField("cnn", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).GetValue(p)
    End Function

    Function Cheques() As DataTable
        Return Tabla("numerocheque,codmoneda,codTipoFP,codbanco,Vencimiento,importe,Beneficiario,cotizacion1,cotizacion2", {"CH-1", 1, 2, 1, "15/01/2027", "1.500.000", "JUAN PEREZ", "1", "1"})
    End Function

    Function Pagar(ByVal p As Paganzas, ByVal formasDePago As DataTable, ByVal cuotasAPagar As DataTable) As Long
        Return p.Insertar(1, 1, 1, 2, "OP-1", "1", "15/12/2026", "0", 1, "1", "1", 1, formasDePago, cuotasAPagar, Cheques(), 0, "0")
    End Function

    Function Anticipo(ByVal p As Paganzas, ByVal importe As String, ByVal cuotasAPagar As DataTable) As Long
        Return p.Insertar_Recibo(1, 1, 1, 2, "RA-1", "0", "15/12/2026", "0", 1, "1", "1", 1, Formas(importe), cuotasAPagar, Cheques(), 0, "0", CDec(importe).ToString())
    End Function
End Module
