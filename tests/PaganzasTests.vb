<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Each test takes new codes from the current maximum plus one in a shared database, which is why
''' the assembly attribute disables parallel runs.
''' </summary>
Public Class PaganzasTests
    Private ReadOnly p As New Paganzas
    ''' <summary>
    ''' A table with a single column and no rows, passed where a detail table has nothing to
    ''' contribute.
    ''' </summary>
    Private ReadOnly vacia As DataTable = Tabla("x")

    Public Sub New()
        ' xUnit builds a new instance for each test, so every test thread parses and formats
        ' amounts such as 1.500.000 with es-PY.
        Thread.CurrentThread.CurrentCulture = Cultura
    End Sub

    'Dos filas de la misma moneda y forma suman un solo pago, que cancela la primera cuota y deja el resto en la segunda.
    <Fact> Public Sub Insertar_AplicaElPagoALasCuotasEnOrdenYRegistraElCheque()
        Dim compra = NuevaCompra(1, 1, 1000000, 1000000)
        Dim codigo = Pagar(p, Formas("1.000.000", "500.000"), Cuotas(p, compra))
        ' Two installments of 1,000,000 are paid with 1,000,000 + 500,000: the first drops to 0
        ' and the second to 1,000,000 − 500,000 = 500,000.
        Assert.Equal({0D, 500000D}, Saldos(compra))
        Dim pago = Ejecutar("SELECT IMPORTE, SALDO FROM PAGANZAS WHERE CODPAGANZAS = @p0", codigo)
        Assert.Equal(1, pago.Rows.Count)
        Assert.Equal(1500000D, CDec(pago.Rows(0)("IMPORTE")))
        ' There is one affected row for each installment touched, even though the payment itself
        ' is a single row.
        Assert.Equal(2L, Valor("SELECT COUNT(*) FROM FACTURAPAGOAFECTADA WHERE CODPAGANZAS = @p0 AND CODCOMPRA = @p1", codigo, compra))
        Assert.Equal("CH-1", Valor("SELECT NUMEROCHEQUE FROM CHEQUEEMITIDO WHERE CODPAGANZAS = @p0", codigo))
    End Sub

    'Factura en dólares pagada en guaraníes: se afecta al tipo de cambio de la compra.
    <Fact> Public Sub Insertar_EnOtraMonedaConvierteConLaCotizacionDeLaCompra()
        Dim compra = NuevaCompra(2, 7300, 500, 500)
        Dim codigo = Pagar(p, Formas("4.380.000"), Cuotas(p, compra))
        ' 4,380,000 / 7,300 = 600 dollars: 500 clear the first installment and the other 100 leave
        ' the second at 400.
        Assert.Equal({0D, 400D}, Saldos(compra))
        Assert.Equal(600D, CDec(Valor("SELECT SUM(IMPORTE) FROM FACTURAPAGOAFECTADA WHERE CODPAGANZAS = @p0", codigo)))
    End Sub

    'Un importe que la base no puede leer: todo vuelve atrás y, tras los mensajes, devuelve 0.
    <Fact> Public Sub Insertar_ConUnImporteIlegibleDeshaceTodoYDevuelveCero()
        Dim compra = NuevaCompra(1, 1, 1000000)
        Dim cuotasAPagar = Cuotas(p, compra)
        Dim formasDePago = Formas("500.000", "1.000.000")
        ' This is set after Formas because Formas converts each amount with CDec for
        ' importeMonedaPrincipal, which would throw on this text.
        formasDePago.Rows(1)("importe") = "1.000.000x"
        ' The failed payment shows message boxes. This shell loop uses xdotool to click any
        ' visible window titled OK every 0.2 s so the call can return, and it is killed
        ' afterwards.
        Dim cierre = Process.Start("sh", "-c 'while :; do for b in $(xdotool search --onlyvisible --name ""^OK$""); do xdotool mousemove --window $b 5 5 click 1; done; sleep 0.2; done'")
        Dim pago = Task.Run(Function()
                                ' Task.Run uses a pool thread, which does not inherit the culture
                                ' set in the constructor.
                                Thread.CurrentThread.CurrentCulture = Cultura
                                Return Pagar(p, formasDePago, cuotasAPagar)
                            End Function)
        ' The wait is capped at 60 s, so a dialog left open fails the test instead of blocking the
        ' run.
        Dim termino = pago.Wait(60000)
        cierre.Kill()
        Assert.True(termino)
        Assert.Equal(0L, pago.Result)
        ' The readable 500,000 row must not stay applied either: the balance is still the full
        ' 1,000,000 and no affected row exists.
        Assert.Equal({1000000D}, Saldos(compra))
        Assert.Equal(0L, Valor("SELECT COUNT(*) FROM FACTURAPAGOAFECTADA WHERE CODCOMPRA = @p0", compra))
    End Sub

    'Anular: vuelven los saldos de las cuotas afectadas (leídas con Paganzas_FacturaAfectada) y se borra el pago.
    <Fact> Public Sub Eliminar_RestituyeLosSaldosYBorraElPago()
        Dim compra = NuevaCompra(1, 1, 1000000, 1000000)
        Dim codigo = Pagar(p, Formas("1.500.000"), Cuotas(p, compra))
        Dim afectadas = Tabla("CodCompra,Cuota,Importe,CotizacionDebito")
        Dim dr = p.Paganzas_FacturaAfectada(codigo, 1)
        While dr.Read()
            afectadas.Rows.Add(dr("CODCOMPRA"), dr("NUMEROCUOTA"), dr("IMPORTEDEBITO"), dr("COTIZACION1DEBITO"))
        End While
        dr.Close()
        ' The 1,500,000 payment left the installments at 0 and 500,000, and annulling must bring
        ' both back to 1,000,000. Here the code is passed as text.
        Assert.True(p.Eliminar(codigo.ToString(), afectadas, 1, 1, 1, 2, "OP-1", 1, "1", "1", 1, "15/12/2026", "1.500.000"))
        Assert.Equal({1000000D, 1000000D}, Saldos(compra))
        For Each nombre In {"PAGANZAS", "FACTURAPAGOAFECTADA", "CHEQUEEMITIDO"}
            Assert.Equal(0L, Valor("SELECT COUNT(*) FROM " & nombre & " WHERE CODPAGANZAS = @p0", codigo))
        Next
        ' The audit row is found by module name and by the amount written exactly as the text
        ' passed to Eliminar.
        Dim auditado = Ejecutar("SELECT SUCURSAL, DESCRIPCION, ESTADO FROM AUDITORIA WHERE MODULO = @p0 AND IMPORTE = @p1", "Pagos a Proveedores", "1.500.000").Rows(0)
        ' ESTADO is compared as the integer of ANULADO, which is 1.
        Assert.Equal(New Object() {"CASA CENTRAL", "ORDEN DE PAGO Cliente = JUAN PEREZ", CInt(SentAuditoria.eEstado.ANULADO)}, auditado.ItemArray)
    End Sub

    'Aplicar el saldo abierto de un pago a las cuotas, en dos formas de pago: la segunda sigue donde la primera dejó la cuota.
    <Fact> Public Sub Modificar_AplicaElSaldoDelPagoALasCuotas()
        Dim compra = NuevaCompra(1, 1, 1000000, 1000000)
        Dim codigo = Pagar(p, Formas("2.000.000"), vacia)
        ' The 2,000,000 payment was made with no installments, so all of it is open. 600,000
        ' leaves the first installment at 400,000, and 900,000 covers those 400,000 plus 500,000
        ' of the second.
        Assert.True(p.Modificar(codigo, 1, 1, 1, 2, "OP-1", "1", "16/12/2026", 0, 1, "1", "1", 1, Formas("600.000", "900.000"), Cuotas(p, compra), vacia, vacia, vacia, vacia, 0, 0))
        Assert.Equal({0D, 500000D}, Saldos(compra))
        ' 2,000,000 − 1,500,000 applied = 500,000 still open.
        Assert.Equal(500000D, CDec(Valor("SELECT SALDO FROM PAGANZAS WHERE CODPAGANZAS = @p0", codigo)))
        Assert.Equal(1500000D, CDec(Valor("SELECT SUM(IMPMONPAGO) FROM APLICACIONRECIBOPAGO WHERE CODPAGANZAS = @p0", codigo)))
    End Sub

    'Un pago anticipado: el recibo guarda su importe y se aplica lo indicado por cuota.
    <Fact> Public Sub Insertar_Recibo_RegistraElReciboYAplicaLoIndicadoPorCuota()
        Dim compra = NuevaCompra(1, 1, 1000000, 1000000)
        Dim codigo = Anticipo(p, "2.000.000", Cuotas(p, compra, 600000))
        ' Only the first installment gets an amount (600,000); Cuotas gives the second 0, so it
        ' stays at 1,000,000.
        Assert.Equal({400000D, 1000000D}, Saldos(compra))
        Dim recibo = Ejecutar("SELECT IMPORTERECIBO, SALDORECIBO FROM PAGANZAS WHERE CODPAGANZAS = @p0", codigo).Rows(0)
        ' Both the receipt amount and its balance read 2,000,000 after this application.
        Assert.Equal(New Object() {2000000D, 2000000D}, recibo.ItemArray)
        Assert.Equal(CInt(SentAuditoria.eTipoRecibo.RECIBO), Valor("SELECT MAX(TIPORECIBO) FROM AUDITORIA WHERE NUMCOMPROBANTE = @p0 AND ESTADO = @p1", "RA-1", CInt(SentAuditoria.eEstado.ACTIVO)))
    End Sub

    'Aplicar un recibo y deshacer la aplicación con lo que devuelve ReciboAplicado_Facturas.
    <Fact> Public Sub Modificar_Recibo_Y_EliminarAplicacionRecibo()
        Dim compra = NuevaCompra(1, 1, 1000000, 1000000)
        Dim codigo = Anticipo(p, "2.000.000", vacia)
        ' 1,000,000 and 500,000 are applied from the 2,000,000 receipt, leaving the installments
        ' at 0 and 500,000 and the receipt balance at 500,000.
        Assert.True(p.Modificar_Recibo(codigo, 1, 1, 1, 2, "RA-1", "0", "16/12/2026", 0, 1, "1", "1", 1, Formas("1.500.000"), Cuotas(p, compra, 1000000, 500000), vacia, vacia, vacia, vacia, 0, "0"))
        Assert.Equal({0D, 500000D}, Saldos(compra))
        Assert.Equal(500000D, CDec(Valor("SELECT SALDORECIBO FROM PAGANZAS WHERE CODPAGANZAS = @p0", codigo)))

        Dim aplicadas = Tabla("CodAplicada,Codaplica,Importe,Codventa,Cuota")
        Dim dr = p.ReciboAplicado_Facturas(codigo, 1)
        While dr.Read()
            ' Each applied installment becomes a row holding the application keys, the amount and
            ' the installment, which EliminarAplicacionRecibo receives.
            aplicadas.Rows.Add(dr("CODAPLICADA"), dr("CODAPLICACION"), dr("IMPORTEDEBITO"), dr("CODVENTA"), dr("CODNUMEROCUOTA"))
        End While
        dr.Close()
        Assert.Equal(ConnectionState.Closed, Conexion(p).State)
        Assert.Equal(2, aplicadas.Rows.Count)
        ' Undoing both applications restores each installment to 1,000,000 and the receipt balance
        ' to the full 2,000,000.
        Assert.True(p.EliminarAplicacionRecibo(codigo.ToString(), aplicadas, 1, 1, 1, 2, "RA-1", "0", "16/12/2026", 0, 1, "1", "1", 1, vacia, vacia, vacia, vacia, vacia, 0, "0"))
        Assert.Equal({1000000D, 1000000D}, Saldos(compra))
        Assert.Equal(2000000D, CDec(Valor("SELECT SALDORECIBO FROM PAGANZAS WHERE CODPAGANZAS = @p0", codigo)))
        Assert.Equal(0L, Valor("SELECT COUNT(*) FROM APLICACIONRECIBOPAGO WHERE CODPAGANZAS = @p0", codigo))
        Assert.Equal(0L, Valor("SELECT COUNT(*) FROM FACTURAPAGOAFECTADA WHERE CODPAGANZAS = @p0", codigo))
    End Sub

    'Consultas de un pago registrado.
    <Fact> Public Sub Consultas_DevuelvenLoRegistrado()
        Dim compra = NuevaCompra(1, 1, 1000000, 1000000)
        Dim codigo = Pagar(p, Formas("1.500.000"), Cuotas(p, compra))
        ' The first column of each row from DsRecorrerCodigo is read as a payment code.
        Assert.Contains(codigo, p.DsRecorrerCodigo(1, "1", "1").Tables(0).Rows.Cast(Of DataRow).Select(Function(f) CLng(f(0))))
        Dim encabezado = p.DsRecorrerDescripcion(codigo, 1).Tables(0).Rows(0)
        ' The date comes back as dd/mm/yyyy text, and the supplier's name as surname, then first
        ' name.
        Assert.Equal({"15/12/2026", "PEREZ, JUAN", "GUARANIES"}, {encabezado("FECHAPAGO"), encabezado("NOMBREPROVEEDOR"), encabezado("DESMONEDARECIBO")})
        Dim dr = p.Paganzas_FormaPago(codigo, 1)
        Assert.True(dr.Read())
        Assert.Equal({1500000D, "CHEQUE"}, {dr("IMPORTE"), dr("DESTIPOPAGO")})
        dr.Close()
        Assert.Equal(ConnectionState.Closed, Conexion(p).State)
        dr = p.Paganzas_FacturaAfectada(codigo, 1)
        Assert.True(dr.Read())
        ' The first affected row is the first installment, cleared with 1,000,000.
        Assert.Equal({1000000D, "001-002-" & compra}, {dr("IMPORTEDEBITO"), dr("NUMCOMPRA")})
        dr.Close()
        Assert.Equal(ConnectionState.Closed, Conexion(p).State)
        Dim cheque = p.DsCargarCheque(codigo, 1, 2, 1).Tables(0).Rows(0)
        ' The cheque's due date, given as the text 15/01/2027 in Cheques, comes back as a
        ' DateTime.
        Assert.Equal({"CH-1", "BANCO NACIONAL", New DateTime(2027, 1, 15)}, {cheque("NUMCHEQUE"), cheque("DESBANCO"), cheque("FECHAVCTO")})
    End Sub

    <Fact> Public Sub Retenciones_DeUnPago()
        ' One new number serves as the key in all four retention tables, so the queries below find
        ' only this retention.
        Dim reten = New Funcion.Funcion().Maximo("CODCOMPRARETEN", "COBRORETEN") + 1
        Ejecutar("INSERT INTO COBRORETEN VALUES (@p0, @p0, 1, 1)", reten)
        Ejecutar("INSERT INTO COBRORETENCION (CODCOMPRARETEN, CODEMPRESA, NUMCOMPRARETEN, IMPORTE) VALUES (@p0, 1, @p1, @p2)", reten, "R-" & reten, 30000)
        Ejecutar("INSERT INTO TIPORETENCION VALUES (@p0, @p1, @p2)", reten, "IVA", "RETENCION IVA")
        Ejecutar("INSERT INTO COBROTIPORETEN VALUES (@p0, @p0, 1, @p1, @p2)", reten, 30000, 30)
        Dim retencion = p.DsRecorrerCodigoReten(reten, 1).Tables(0).Rows(0)
        Assert.Equal({"R-" & reten, 30000D}, {retencion("NUMCOMPRARETEN"), retencion("IMPORTE")})
        Dim tipo = p.DsRecorrerRetencion(reten, 1).Tables(0).Rows(0)
        Assert.Equal({"RETENCION IVA", 30D}, {tipo("DESTIPORETEN"), tipo("PORCENTAJE")})
    End Sub

    'Las cuotas abiertas de un proveedor: solo las que tienen saldo, con sus fechas dd/mm/aaaa.
    <Fact> Public Sub Debitos_DevuelvenLasCuotasConSaldo()
        Dim compra = NuevaCompra(1, 1, 1000000, 1000000)
        ' Setting the first installment's balance to 0 leaves only the second one open.
        Ejecutar("UPDATE FACTURAPAGAR SET SALDOCUOTA = @p1 WHERE CODCOMPRA = @p0 AND NUMEROCUOTA = @p2", compra, 0, 1)
        Dim dr = p.Debitos_Proveedor(compra, 1, 1)
        Assert.True(dr.Read())
        Assert.Equal({2, "10/02/2027", "01/12/2026"}, {dr("NUMEROCUOTA"), dr("FECHAVCTO"), dr("FECHAEMISION")})
        Assert.False(dr.Read())
        dr.Close()
        Assert.Equal(ConnectionState.Closed, Conexion(p).State)
        Assert.Single(Cuotas(p, compra).Rows)
        Assert.Equal(ConnectionState.Closed, Conexion(p).State)
        Assert.Single(p.Ventas_Debitos(compra, 1).Tables(0).Rows)
        ' Restricting the query to installment 1, which has no balance, gives no rows.
        Assert.Empty(p.Ventas_Debitos(compra, 1, " AND FC.NUMEROCUOTA = 1").Tables(0).Rows)
        Dim cuotasCompra = p.Ventas_Debitos_Cuotas("FC.CODCOMPRA = " & compra, 1).Tables(0)
        ' Ventas_Debitos_Cuotas also returns the paid installment, so both due dates appear;
        ' sorting them as text is enough because they differ only in the month.
        Assert.Equal({"10/01/2027", "10/02/2027"}, cuotasCompra.Rows.Cast(Of DataRow).Select(Function(f) CStr(f("FECHAVCTO"))).OrderBy(Function(f) f))
    End Sub

    'Las órdenes de pago detrás de una boleta de depósito.
    <Fact> Public Sub OrdenesDePago_DeUnaBoleta()
        Dim compra = NuevaCompra(1, 1, 1000000, 1000000)
        ' The same number keys the debit, the payment order and its cheque row, so the order found
        ' from slip B-number has that number as NROORDEN.
        Ejecutar("INSERT INTO DEBITOS VALUES (@p0, @p2, @p2, @p1)", compra, "B-" & compra, 1)
        Ejecutar("INSERT INTO ORDENPAGO VALUES (@p0, @p0)", compra)
        Ejecutar("INSERT INTO ORDENPAGOCHEQUE VALUES (@p0, @p0, @p1, @p2, NULL)", compra, 1, 1000000)
        Dim orden = p.DsRecorrerFacturasAfectadasDeOP(1, "B-" & compra, 1).Rows(0)
        Assert.Equal({CInt(compra), 1000000D, 1, "10/01/2027", 0D}, {orden("NROORDEN"), orden("IMPORTEPAGO"), orden("CUOTACONSALDO"), orden("VENCIMIENTO"), orden("DIFPAGOCUOTA")})
        ' Both installments of the purchase are returned.
        Assert.Equal(2, p.DsRecorrerCuotasDeFP(compra, 1).Rows.Count)
        Dim factura = p.DatosFacturas(compra, 1).Rows(0)
        Assert.Equal({1, 1000000D, "GUARANIES"}, {factura("NUMEROCUOTA"), factura("SALDOCUOTA"), factura("DESMONEDA")})
    End Sub
End Class
