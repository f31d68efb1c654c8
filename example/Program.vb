'El papel de la aplicación anfitriona: paga con un cheque la primera cuota abierta del proveedor 1 (db/ejemplo.sql),
'muestra lo registrado y anula el pago.
Module Program
    Sub Main()
        ' es-PY groups thousands with dots, so the N0 format below gives amounts such as
        ' 1.000.000, the same text form the tests pass as grid values.
        Threading.Thread.CurrentThread.CurrentCulture = New Globalization.CultureInfo("es-PY")
        Dim p As New Paganzas
        Dim cuotas = Tabla("CodCompra,Cuota,CODMONEDA,COTIZACIONDEBITO,Importe,SALDOMONEDAPRINCIPAL,CotizacionDia,CantidadDecimales", GetType(Decimal))
        Dim dr = p.Debitos_Proveedor(1, 1, 1)
        ' Only the first row is used; if that supplier has no open installment, reading its
        ' columns on the next line throws.
        dr.Read()
        ' The installment's COTIZACION1 fills both COTIZACIONDEBITO and CotizacionDia, and the
        ' amount to pay is its whole SALDOCUOTA.
        cuotas.Rows.Add(dr("CODCOMPRA"), dr("NUMEROCUOTA"), dr("CODMONEDA"), dr("COTIZACION1"), dr("SALDOCUOTA"), dr("SALDOMONEDAPRINCIPAL"), dr("COTIZACION1"), 0)
        dr.Close()
        Dim importe = CDec(cuotas.Rows(0)("Importe")).ToString("N0")
        Dim formas = Tabla("importe,CodMoneda,CodTipoPago,cotizacion1,cotizacion2,importeMonedaPrincipal,DecimalMonedaPrincipal", GetType(String))
        formas.Rows.Add(importe, 1, 2, "1", "1", importe, 0)
        Dim cheques = Tabla("numerocheque,codmoneda,codTipoFP,codbanco,Vencimiento,importe,Beneficiario,cotizacion1,cotizacion2", GetType(String))
        cheques.Rows.Add("0001234", 1, 2, 1, "15/01/2027", importe, "JUAN PEREZ", "1", "1")

        Dim codigo = p.Insertar(1, 1, 1, 2, "OP-0001", "1", Today.ToString("dd/MM/yyyy"), "0", 1, "1", "1", 1, formas, cuotas, cheques, 0, "0")
        Console.WriteLine("Pago " & codigo & " de " & importe)
        dr = p.Paganzas_FormaPago(codigo, 1)
        While dr.Read()
            Console.WriteLine("  forma de pago: " & dr("DESTIPOPAGO") & " " & dr("DESMONEDA") & " " & dr("IMPORTE") & ", saldo " & dr("SALDO") & ", fecha " & dr("FECHAPAGO"))
        End While
        dr.Close()
        ' Built from the affected installments read below; it is what Eliminar receives at the
        ' end, together with the payment code.
        Dim afectadas = Tabla("CodCompra,Cuota,Importe,CotizacionDebito", GetType(Decimal))
        dr = p.Paganzas_FacturaAfectada(codigo, 1)
        While dr.Read()
            Console.WriteLine("  factura " & dr("NUMCOMPRA") & " cuota " & dr("NUMEROCUOTA") & ": " & dr("IMPORTEDEBITO"))
            afectadas.Rows.Add(dr("CODCOMPRA"), dr("NUMEROCUOTA"), dr("IMPORTEDEBITO"), dr("COTIZACION1DEBITO"))
        End While
        dr.Close()
        For Each cheque As DataRow In p.DsCargarCheque(codigo, 1, 2, 1).Tables(0).Rows
            Console.WriteLine("  cheque " & cheque("NUMCHEQUE") & " " & cheque("DESBANCO") & " " & cheque("IMPORTE") & " vence " & CDate(cheque("FECHAVCTO")).ToString("dd/MM/yyyy"))
        Next
        ' Filter text for Ventas_Debitos_Cuotas; printing the balance before and after Eliminar
        ' shows the effect of the annulment on this installment.
        Dim cuota = "FC.CODCOMPRA = " & cuotas.Rows(0)("CodCompra") & " AND FC.NUMEROCUOTA = " & cuotas.Rows(0)("Cuota")
        Console.WriteLine("Saldo de la cuota: " & p.Ventas_Debitos_Cuotas(cuota, 1).Tables(0).Rows(0)("SALDOCUOTA"))
        Console.WriteLine("Anulado: " & p.Eliminar(codigo, afectadas, 1, 1, 1, 2, "OP-0001", 1, "1", "1", 1, Today.ToString("dd/MM/yyyy"), importe))
        Console.WriteLine("Saldo de la cuota: " & p.Ventas_Debitos_Cuotas(cuota, 1).Tables(0).Rows(0)("SALDOCUOTA"))
    End Sub

    ''' <summary>
    ''' Every column gets the same type, so values added as numbers or text are converted to it:
    ''' Decimal for the installments, String for the payment forms and cheques.
    ''' </summary>
    Function Tabla(ByVal columnas As String, ByVal tipo As Type) As DataTable
        Dim t As New DataTable
        For Each columna In columnas.Split(","c)
            t.Columns.Add(columna, tipo)
        Next
        Return t
    End Function
End Module
