Imports System.Data.SqlClient

''' <summary>
''' Shared helper from the Funcion library. Insertar and Insertar_Recibo add one to its Maximo
''' result to get the new header code. Modificar and Modificar_Recibo do the same to get the
''' application code. Its Descripcion_Tabla results fill the texts passed to the audit log.
''' </summary>
Public Class Paganzas
    Dim sentfuncion As New Funcion.Funcion
    ''' <summary>
    ''' Its Reemplazar is applied to each cheque's exchange rates before they are bound as
    ''' parameters in Insertar and Insertar_Recibo.
    ''' </summary>
    Dim sentfuncion2 As New Funcion.Cadenas

    ''' <summary>
    ''' Audit writer. Eliminar, EliminarAplicacionRecibo, Insertar_Recibo and Modificar_Recibo call
    ''' its InsertarMovimiento just before committing. Each passes the command that is bound to its
    ''' open transaction.
    ''' </summary>
    Dim auditoria As New SentAuditoria.Auditoria
    ''' <summary>
    ''' Shared SQL text buffer. Every method assigns it before executing, so no value carries over
    ''' from one call to the next.
    ''' </summary>
    Dim sql As String
    ''' <summary>
    ''' Shared command, used only by the reader-returning query methods and the three DataTable
    ''' loaders. The write methods use a local miComando bound to their transaction instead.
    ''' </summary>
    Dim cmd As SqlCommand
    ''' <summary>
    ''' Each dataset method assigns a fresh DataSet here before filling it. A DataSet returned by an
    ''' earlier call therefore keeps its rows when the next call runs.
    ''' </summary>
    Dim ds As DataSet
    ''' <summary>
    ''' Shared reader. The write methods use it for short lookups that are closed before the next
    ''' command. The query methods store in it the same reader object they hand back to the caller.
    ''' </summary>
    Dim dr As SqlDataReader
    Dim da As SqlDataAdapter
    ''' <summary>
    ''' Each method replaces this with the connection returned by Abrir. It refers only to the
    ''' connection of the most recent call.
    ''' </summary>
    Dim cnn As SqlConnection
    ''' <summary>
    ''' Transaction holder for Eliminar and EliminarAplicacionRecibo. The other write methods keep
    ''' their transaction in a local variable.
    ''' </summary>
    Dim myTrans As SqlTransaction
    ''' <summary>
    ''' Connection provider for most methods. Eliminar, EliminarAplicacionRecibo and several dataset
    ''' readers create their own BD.ABD instance instead.
    ''' </summary>
    Dim ser As New BD.ABD

    ''' <summary>
    ''' These three tables are reused. Each of the order-payment loaders clears its table, refills
    ''' it and returns the same instance. A table a caller got from an earlier call is therefore
    ''' emptied and refilled by the next call.
    ''' </summary>
    Dim dtFacAfectadas As New DataTable("DESCRIPCION")
    Dim dtCuotas As New DataTable("CUOTAS")
    Dim dtDatosFacturas As New DataTable("DATOS")

#Region "Pagos a Proveedores "



    ''' <summary>
    ''' Records a new supplier payment in one transaction and returns its code, or 0 after showing
    ''' the error. Each detFormaPago row becomes a PAGANZAS row, or is added to one, keyed by code,
    ''' currency, payment type and company. Right after that, the row's main-currency amount is
    ''' spread over the DetFactura installments in order. This writes FACTURAPAGOAFECTADA rows and
    ''' lowers FACTURAPAGAR.SALDOCUOTA. Cheques from DetCheque are inserted last. DetFactura's
    ''' Importe column is reduced in place, so the caller's table ends up holding what is still
    ''' unpaid.
    ''' </summary>
    Function Insertar(ByVal CodUsuario As Long, ByVal CodSucursal As Long, ByVal CodEmpresa As Long, ByVal CodComprobante As Long, ByVal NumComprobante As String, ByVal TipoPago As String, ByVal FECHAPAGO As String, ByVal TotalDescuento As String, ByVal CodMoneda As Long, ByVal Cotizacion1MR As String, ByVal Cotizacion2MR As String, ByVal CodProveedor As Long, ByVal detFormaPago As DataTable, ByVal DetFactura As DataTable, ByVal DetCheque As DataTable, ByVal canDecimalRecibo As Integer, ByVal Vuelto As String) As Long
        cnn = New SqlConnection
        Dim miComando As SqlCommand
        Dim miTrans As SqlTransaction
        Dim codigo As Long
        Dim mirec, desafecta, impafecta, SALDO As Decimal
        cnn = ser.Abrir
        miComando = cnn.CreateCommand
        ' Every command below is bound to this named transaction. Rollback in the Catch uses the
        ' same name, so either all rows of the payment are written or none are.
        miTrans = cnn.BeginTransaction(IsolationLevel.ReadCommitted, "GeneraPago")
        miComando.Connection = cnn
        miComando.Transaction = miTrans
        ' The new code is Maximo's result plus one, taken before any insert. The check that
        ' follows replaces a computed code of 0 with 1.
        codigo = sentfuncion.Maximo("CODPAGANZAS", "PAGANZAS") + 1
        Dim CantidadDecimaMON As Integer
        Dim CODMON As Long
        Dim Cuota2 As Long
        Dim cot, debitomr As Decimal
        Dim desafe As Decimal
        Dim existe, afectado As Integer
        Dim k As Integer
        Dim moneda As Integer
        Dim co1, importedebito As Decimal
        Dim codpagoafectada As Long
        Dim deci, CantidadDecimal, cantidadelemento, j, contI As Integer
        Dim cotizacionhoy1pag, cotizacionhoy2pag As String

        Dim varImporte As String
        If codigo = 0 Then
            codigo = 1
        End If
        Try
            'agregando  Encabezado 
            cantidadelemento = 0
            ' cantidadelemento and deci carry the allocation position across payment-form rows.
            ' cantidadelemento is the DetFactura index reached so far. deci is 1 when the previous
            ' form row ran out of money before reaching the end of the table.
            deci = 0
            j = 0


            ' With no form rows nothing is written, but the transaction still commits and the new
            ' code is returned.
            If detFormaPago.Rows.Count > 0 Then
                For contI = 0 To detFormaPago.Rows.Count - 1

                    ' Amounts arrive as text with dot thousands and comma decimals. They are
                    ' normalised below before being spliced into the SQL as number literals.
                    varImporte = detFormaPago.Rows(contI)("importe")

                    ' Looks for a PAGANZAS row that an earlier detFormaPago row created under this
                    ' code with the same currency and payment type. Repeated combinations are then
                    ' merged instead of inserted twice.
                    sql = "select isnull(CODPAGANZAS,0) as existe from PAGANZAS where CODPAGANZAS = " & codigo & " and MON_CODMONEDA = " & detFormaPago.Rows(contI)("CodMoneda") & " and CODTIPOPAGO = " & detFormaPago.Rows(contI)("CodTipoPago") & " AND CODEMPRESA = " & CodEmpresa & ""

                    miComando.CommandText = sql
                    dr = miComando.ExecuteReader
                    existe = 0
                    Try
                        ' When nothing matches, Read returns False and reading the column throws.
                        ' The empty Catch keeps existe at 0, which selects the INSERT branch.
                        dr.Read()

                        If dr("existe") = 0 Then
                            existe = 0
                        Else
                            existe = 1
                        End If

                    Catch

                    Finally

                        ' The reader is closed before miComando runs again, because SqlClient
                        ' without MARS allows only one open reader per connection.
                        dr.Close()
                    End Try
                    ' Example: "1.234,56" first loses its dot to become "1234,56", then its comma
                    ' becomes a dot, giving "1234.56", which SQL Server reads as a numeric
                    ' literal.
                    varImporte = varImporte.Replace(".", "")
                    varImporte = varImporte.Replace(",", ".")
                    ' The form row's exchange rates get the same dot/comma normalisation. They are
                    ' written as literals into COTIZACION1 and COTIZACION2 of the header row.
                    cotizacionhoy1pag = detFormaPago.Rows(contI)("cotizacion1")
                    cotizacionhoy2pag = detFormaPago.Rows(contI)("cotizacion2")
                    cotizacionhoy1pag = cotizacionhoy1pag.Replace(".", "")
                    cotizacionhoy1pag = cotizacionhoy1pag.Replace(",", ".")
                    cotizacionhoy2pag = cotizacionhoy2pag.Replace(".", "")
                    cotizacionhoy2pag = cotizacionhoy2pag.Replace(",", ".")

                    If existe = 0 Then
                        sql = ""
                        ' New header row. IMPORTE and SALDO both start at the form row's amount,
                        ' so the unapplied balance equals the full payment until Modificar
                        ' subtracts from it. Supplier, receipt currency and the other header data
                        ' repeat on every row of the same code.
                        sql = "INSERT INTO PAGANZAS(CODPAGANZAS, CODUSUARIO, CODEMPRESA, CODTIPOPAGO, CODPROVEEDOR, MON_CODMONEDA, " & _
                            "CODSUCURSAL, CODMONEDA, CODCOMPROBANTE, NUMCOMPROBANTE,  TOTALDESCUENTO, TIPPAGO, IMPORTE, SALDO, " & _
                            "FECHAPAGO, COTIZACION1, COTIZACION2, COTIZACION1MR, COTIZACION2MR,  FECGRA, VUELTOMR)" & _
                                    "VALUES(" & codigo & ", " & CodUsuario & ", " & CodEmpresa & ", " & detFormaPago.Rows(contI)("CodTipoPago") & ", " & CodProveedor & ", " & detFormaPago.Rows(contI)("CODMONEDA") & ", " & _
                                            " " & CodSucursal & ", " & CodMoneda & ", " & CodComprobante & ", @NUMCOMPROBANTE, @TOTALDESCUENTO, @TIPPAGO, " & _
                                            varImporte & ", " & varImporte & ", @FECHAPAGO, " & "  " & cotizacionhoy1pag & ", " & cotizacionhoy2pag & ", " & _
                                            "@COTIZACION1MR, @COTIZACION2MR, " & " GETDATE(), @VUELTOMR)"


                        miComando.CommandText = sql
                        ' If(x, "") sends a missing argument as an empty string, so the parameter
                        ' always has a value.
                        miComando.Parameters.AddWithValue("@NUMCOMPROBANTE", If(NumComprobante, ""))
                        miComando.Parameters.AddWithValue("@TOTALDESCUENTO", If(TotalDescuento, ""))
                        miComando.Parameters.AddWithValue("@TIPPAGO", If(TipoPago, ""))
                        miComando.Parameters.AddWithValue("@FECHAPAGO", If(FECHAPAGO, ""))
                        miComando.Parameters.AddWithValue("@COTIZACION1MR", If(Cotizacion1MR, ""))
                        miComando.Parameters.AddWithValue("@COTIZACION2MR", If(Cotizacion2MR, ""))
                        miComando.Parameters.AddWithValue("@VUELTOMR", If(Vuelto, ""))
                        miComando.ExecuteNonQuery()
                        ' The shared command is cleared so the next statement on it starts with no
                        ' leftover parameters.
                        miComando.Parameters.Clear()

                    Else
                        sql = ""
                        ' Same currency and payment type under this code: the amount is added to
                        ' both IMPORTE and SALDO of the existing row. Example: two cash rows of
                        ' 100 and 50 end as one row with IMPORTE 150 and SALDO 150.
                        sql = "UPDATE PAGANZAS SET IMPORTE = IMPORTE + " & varImporte & ", SALDO = SALDO + " & varImporte & " " & _
                             "WHERE CODPAGANZAS = " & codigo & " and MON_CODMONEDA = " & detFormaPago.Rows(contI)("CodMoneda") & " and CODTIPOPAGO = " & detFormaPago.Rows(contI)("CodTipoPago") & " AND CODEMPRESA = " & CodEmpresa & ""
                        miComando.CommandText = sql
                        miComando.ExecuteNonQuery()
                    End If

                    'SALDO FC POR CADA COBRANZA AGREGADA
                    If DetFactura.Rows.Count > 0 Then

                        ' debitomr is the form row's amount in the main currency, and it is the
                        ' figure that runs out. desafecta is the same amount in the form row's own
                        ' currency and only matters when an installment shares that currency.
                        debitomr = detFormaPago.Rows(contI)("importeMonedaPrincipal")
                        CantidadDecimal = detFormaPago.Rows(contI)("DecimalMonedaPrincipal")
                        desafecta = detFormaPago.Rows(contI)("importe")
                        moneda = detFormaPago.Rows(contI)("Codmoneda")

                        ' Resume rule. If the previous form row stopped early (deci = 1), the walk
                        ' restarts one row back, at the installment it left partly paid. Example:
                        ' money ran out after row 2 and the check failed at row 3, so this form
                        ' row resumes at 2. Otherwise cantidadelemento already points at the last
                        ' row visited.
                        If deci <> 0 Then
                            If cantidadelemento > 0 Then
                                cantidadelemento = cantidadelemento - 1
                            End If
                        End If

                        ' cantidadelemento follows j. After a full pass it points at the last row,
                        ' not past the end, so a later form row revisits that row and skips it if
                        ' its Importe is 0.
                        For j = cantidadelemento To DetFactura.Rows.Count - 1
                            cantidadelemento = j

                            ' When no main-currency money is left, the walk for this form row ends
                            ' here. deci = 1 tells the next form row to step back one installment.
                            If debitomr > 0 Then
                                deci = 0
                                'se asigna el cod moneda
                                CODMON = DetFactura.Rows(j)("CODMONEDA")
                                'se asigna la cotizacion
                                co1 = DetFactura.Rows(j)("COTIZACIONDEBITO")
                                'se asigna el importe de cotizacion
                                importedebito = DetFactura.Rows(j)("Importe")
                                'se asignac impoafecta en la moneda principal
                                mirec = DetFactura.Rows(j)("SALDOMONEDAPRINCIPAL")
                                'se asigna el codigo de la cuota
                                Cuota2 = DetFactura.Rows(j)("CUOTA")
                                'se busca la cotizacion 
                                cot = DetFactura.Rows(j)("CotizacionDia")
                                'se busca la cantidad de decimales
                                CantidadDecimaMON = DetFactura.Rows(j)("CantidadDecimales")

                                ' Installments whose Importe has fallen to 0 through earlier
                                ' in-place reductions are skipped without writing anything.
                                If importedebito > 0 Then
                                    'MONEDA DEBITO Y MONEDA COBRO IGUALES
                                    If moneda = CODMON Then

                                        ' Same currency: the installment remainder is first capped
                                        ' by the form row's own-currency amount. Example:
                                        ' installment 100 against a form row of 150 gives
                                        ' impafecta 100 and desafecta 50. Installment 200 against
                                        ' 150 gives impafecta 150 and desafecta 0.
                                        impafecta = importedebito
                                        If impafecta > desafecta Then
                                            impafecta = desafecta
                                            desafecta = 0
                                        Else
                                            If impafecta <= desafecta Then
                                                desafecta = desafecta - impafecta
                                                afectado = 1
                                            End If
                                        End If


                                        ' SALDO keeps the own-currency amount to apply. The
                                        ' main-currency conversion below only consumes debitomr.
                                        ' Example: SALDO 100 at rate 1 with debitomr 150 leaves
                                        ' debitomr at 50. SALDO is then restored as the amount to
                                        ' write.
                                        SALDO = impafecta 'master

                                        impafecta = Math.Round(SALDO * co1, CantidadDecimaMON)
                                        If impafecta > debitomr Then
                                            'demasiado cobro
                                            impafecta = debitomr
                                            debitomr = 0
                                        Else
                                            If impafecta <= debitomr Then
                                                debitomr = debitomr - impafecta
                                                afectado = 1
                                            End If
                                        End If

                                        ' Both the recorded allocation and the installment
                                        ' reduction use the own-currency figure, whatever cap the
                                        ' main-currency step applied.
                                        desafe = SALDO
                                        impafecta = SALDO
                                    Else
                                        'MONEDA DEBITO Y MONEDA COBRO DIFERENTES

                                        impafecta = importedebito
                                        ' Different currencies: the installment remainder is
                                        ' converted to the main currency, capped by debitomr, then
                                        ' converted back. Example with remainder 100, rate 7000, 2
                                        ' decimals and debitomr 500000: 700000 is capped to 500000
                                        ' and debitomr becomes 0. Then 500000 / 7000 rounds to
                                        ' 71.43, which is recorded and subtracted, leaving 28.57
                                        ' on the installment.
                                        impafecta = Math.Round(impafecta * co1, CantidadDecimaMON)

                                        If impafecta > debitomr Then
                                            impafecta = debitomr
                                            debitomr = 0
                                        Else
                                            If impafecta <= debitomr Then
                                                debitomr = debitomr - impafecta
                                                afectado = 1
                                            End If
                                        End If

                                        ' Dividing back by the same rate returns the applied
                                        ' amount in the installment's currency, rounded to that
                                        ' currency's decimals.
                                        desafe = Math.Round(impafecta / co1, CantidadDecimaMON)

                                        impafecta = Math.Round(impafecta / co1, CantidadDecimaMON)

                                    End If

                                    ' afectado is never reset in this method. Once any installment
                                    ' has been covered in full, later allocations are clipped to
                                    ' the installment remainder whenever rounding lifts desafe
                                    ' above it. Example: remainder 0.5 at rate 3 with 0 decimals
                                    ' rounds to 2 in the main currency. 2 / 3 rounds back to 1,
                                    ' which is clipped to 0.5.
                                    If afectado = 1 Then
                                        If importedebito < desafe Then
                                            desafe = importedebito
                                            impafecta = importedebito
                                        End If
                                    End If

                                    ' Decimal-to-String conversion follows the current culture.
                                    ' The swap below expects a comma decimal separator, as in
                                    ' 71,43 becoming 71.43.
                                    Dim varImpafecta As String = impafecta
                                    Dim varDesafe As String = desafe
                                    varImpafecta = varImpafecta.Replace(".", "")
                                    varImpafecta = varImpafecta.Replace(",", ".")
                                    varDesafe = varDesafe.Replace(".", "")
                                    varDesafe = varDesafe.Replace(",", ".")
                                    'CODAFECTADA
                                    sql = ""
                                    ' The next allocation code is the highest existing
                                    ' CODPAGOAFECTADA plus one. It is read inside this
                                    ' transaction, so allocations inserted earlier in the same
                                    ' call are counted.
                                    sql = "SELECT MAX(CODPAGOAFECTADA)AS MAXAFECTADA FROM FACTURAPAGOAFECTADA "
                                    miComando.CommandText = sql
                                    dr = miComando.ExecuteReader
                                    Try
                                        dr.Read()
                                        ' If the read throws, the empty Catch leaves
                                        ' codpagoafectada at its previous value. The Finally turns
                                        ' a 0 into 1, so the first allocation in an empty table
                                        ' still gets a code.
                                        codpagoafectada = dr("MAXAFECTADA") + 1
                                    Catch

                                    Finally
                                        dr.Close()
                                        If codpagoafectada = 0 Then
                                            codpagoafectada = 1
                                        End If
                                    End Try


                                    'agrega AFECTADA 
                                    sql = ""
                                    ' One allocation row per installment visit, tagged with this
                                    ' payment code and the form row's payment type and currency.
                                    ' IMPORTE holds the amount in the installment's currency.
                                    sql = "INSERT INTO FACTURAPAGOAFECTADA(CODPAGOAFECTADA, CODUSUARIO, CODEMPRESA, NUMEROCUOTA, CODCOMPRA, " & _
                                          "CODPAGANZAS, CODTIPOPAGO, CODMONEDA, IMPORTE, FECGRA) VALUES(" & codpagoafectada & ", " & CodUsuario & ", " & _
                                           "" & CodEmpresa & ", " & DetFactura.Rows(j)("Cuota") & ", " & DetFactura.Rows(j)("CodCompra") & " , " & codigo & ", " & " " & _
                                           "" & detFormaPago.Rows(contI)("CodTipoPago") & ", " & detFormaPago.Rows(contI)("CodMoneda") & ", " & varImpafecta & ", Getdate())"

                                    miComando.CommandText = sql
                                    miComando.ExecuteNonQuery()


                                    sql = ""
                                    ' The installment's outstanding balance drops by the amount
                                    ' just recorded. Eliminar later adds DetFactura's Importe back
                                    ' to this same column.
                                    sql = "UPDATE FACTURAPAGAR SET SALDOCUOTA = SALDOCUOTA- " & varDesafe & " WHERE CODCOMPRA = " & DetFactura.Rows(j)("CodCompra") & " AND NUMEROCUOTA = " & DetFactura.Rows(j)("Cuota") & ""
                                    miComando.CommandText = sql
                                    miComando.ExecuteNonQuery()

                                    ' The in-memory remainder is kept in step with the database,
                                    ' so a later form row resuming at this index allocates only
                                    ' what is left.
                                    DetFactura.Rows(j)("Importe") = DetFactura.Rows(j)("Importe") - desafe

                                End If
                            Else
                                deci = 1
                                Exit For
                            End If

                        Next

                    End If


                Next

                ' Cheques are written once, after all form rows. Each is linked to this payment
                ' code and carries its own currency, payment type and bank. The block sits inside
                ' the form-row check, so no cheque is written when detFormaPago is empty.
                If DetCheque.Rows.Count > 0 Then

                    For k = 0 To DetCheque.Rows.Count - 1
                        Dim varMonto As String
                        Dim cotizacion1 As String
                        Dim cotizacion2 As String

                        varMonto = DetCheque.Rows(k)("importe")

                        ' Only the cheque amount gets the dot/comma swap here. The rates are
                        ' passed through Reemplazar and sent as parameters.
                        varMonto = varMonto.Replace(".", "")
                        varMonto = varMonto.Replace(",", ".")
                        cotizacion1 = DetCheque.Rows(k)("cotizacion1")
                        cotizacion2 = DetCheque.Rows(k)("cotizacion2")
                        sql = ""
                        sql = "INSERT INTO CHEQUEEMITIDO(CODEMPRESA, NUMEROCHEQUE, CODUSUARIO, CODMONEDA, " & _
                              " CODSUCURSAL, CODPAGANZAS, PAG_CODMONEDA, CODTIPOPAGO, CODBANCO, " & _
                              " FECHAVCTO, IMPORTE, BENEFICIARIO, COTIZACION1, COTIZACION2, " & _
                              " FECGRA) " & _
                                   " VALUES (" & CodEmpresa & ", @NUMEROCHEQUE," & CodUsuario & " , " & " " & CodMoneda & ", " & _
                                   CodSucursal & ", " & codigo & ", " & DetCheque.Rows(k)("codmoneda") & " , " & _
                                   " " & " " & DetCheque.Rows(k)("codTipoFP") & ", " & " " & DetCheque.Rows(k)("codbanco") & ", @VENCIMIENTO, " & _
                                    varMonto & ", @BENEFICIARIO, @COTIZACION1, @COTIZACION2, " & _
                                           " GETDATE() )"
                        miComando.CommandText = sql
                        ' Cheque number, due date and beneficiary are bound as parameters straight
                        ' from the DetCheque row.
                        miComando.Parameters.AddWithValue("@NUMEROCHEQUE", DetCheque.Rows(k)("numerocheque"))
                        miComando.Parameters.AddWithValue("@VENCIMIENTO", DetCheque.Rows(k)("Vencimiento"))
                        miComando.Parameters.AddWithValue("@BENEFICIARIO", DetCheque.Rows(k)("Beneficiario"))
                        miComando.Parameters.AddWithValue("@COTIZACION1", If(sentfuncion2.Reemplazar(cotizacion1, ",", "."), ""))
                        miComando.Parameters.AddWithValue("@COTIZACION2", If(sentfuncion2.Reemplazar(cotizacion2, ",", "."), ""))
                        miComando.ExecuteNonQuery()
                        miComando.Parameters.Clear()

                    Next


                End If


            End If
            ' Reached only when every statement above succeeded. The returned code is the value
            ' the query methods below take as CODPAGANZAS.
            miTrans.Commit()

            Return codigo
        Catch excepcion As Exception
            ' The error is shown here and again before the final return, so a failed save shows
            ' two message boxes and returns 0.
            MsgBox(excepcion.Message)
            Try
                ' Rolls back by the name given at BeginTransaction. If the rollback itself raises
                ' a SqlException while the transaction still has a connection, that message is
                ' shown and 0 is returned.
                miTrans.Rollback("GeneraPago")
            Catch ex As SqlException ' ni idea que tipo de excepción puede dar aquíS
                If Not miTrans.Connection Is Nothing Then
                    MsgBox("Error" & vbCrLf & ex.Message)
                    Return 0
                End If
            End Try
            MsgBox("Error" & vbCrLf & excepcion.Message)
            Return 0
        Finally

            ' Runs on every exit, including the Return paths above, so the connection is released
            ' whether or not the payment was saved.
            cnn.Close()
            ser.Cerrar(cnn)

        End Try
    End Function


    ''' <summary>
    ''' Cancels a payment. First it restores each installment's FACTURAPAGAR balance by adding back
    ''' DetFactura's Importe. Then it deletes the payment's rows from CHEQUEEMITIDO,
    ''' FACTURAPAGOAFECTADA, ORDENPAGOAFECTADAS and PAGANZAS, and logs an ANULADO audit entry
    ''' through the transactional command. Returns True after commit. On failure it rolls back and
    ''' returns False, showing a message only when the rollback itself fails. The amounts restored
    ''' come only from DetFactura, not from the allocation table.
    ''' </summary>
    Function Eliminar(ByVal valor_de_la_clave_primaria As String, ByVal DetFactura As DataTable, ByVal codSucursal As Long, ByVal codEmpresa As Long, ByVal codProveedor As Long, ByVal codComprobante As Long, ByVal Num As String, ByVal Moneda As Long, ByVal Cotizacion1 As String, ByVal Cotizacion2 As String, ByVal codUsuario As Long, ByVal fechaMovimiento As String, ByVal Importe As String) As Boolean
        cnn = New SqlConnection
        Dim objser As New BD.ABD
        Dim miComando As SqlCommand
        cnn = objser.Abrir
        miComando = cnn.CreateCommand
        ' Uses the class-level myTrans and a local BD.ABD. Both are released in the Finally.
        myTrans = cnn.BeginTransaction(IsolationLevel.ReadCommitted, "PAGANZASEliminar")
        miComando.Connection = cnn
        miComando.Transaction = myTrans
        Dim valorDebito, CotizacionMDebito As Decimal
        Dim varImporteDebito As String
        Dim j As Integer

        Try
            ' With an empty DetFactura no balance is restored, but the deletions below still run.
            If DetFactura.Rows.Count > 0 Then
                For j = 0 To DetFactura.Rows.Count - 1
                    ' valorDebito is the amount handed back to this installment. The culture-based
                    ' String conversion followed by the swap turns 1500,5 into the literal 1500.5.
                    valorDebito = DetFactura.Rows(j)("Importe")
                    CotizacionMDebito = DetFactura.Rows(j)("CotizacionDebito")
                    varImporteDebito = valorDebito
                    varImporteDebito = varImporteDebito.Replace(".", "")
                    varImporteDebito = varImporteDebito.Replace(",", ".")
                    sql = "UPDATE FACTURAPAGAR SET SALDOCUOTA = SALDOCUOTA+ " & varImporteDebito & " WHERE CODCOMPRA = " & DetFactura.Rows(j)("CodCompra") & " AND NUMEROCUOTA = " & DetFactura.Rows(j)("Cuota") & ""
                    miComando.CommandText = sql
                    miComando.ExecuteNonQuery()

                Next

            End If

            ' One trimmed parameter is bound once and serves all four DELETE statements. That is
            ' why it is added before them and cleared only after the last one.
            miComando.Parameters.AddWithValue("@CODPAGANZAS", valor_de_la_clave_primaria.Trim)

            sql = ""
            ' Cheques, allocations and payment-order links are removed first and the PAGANZAS rows
            ' last. The final delete covers every currency and payment-type row stored under the
            ' code.
            sql = "DELETE FROM CHEQUEEMITIDO WHERE CODPAGANZAS = @CODPAGANZAS"
            miComando.CommandText = sql
            miComando.ExecuteNonQuery()

            sql = ""
            sql = "DELETE FROM FACTURAPAGOAFECTADA WHERE CODPAGANZAS = @CODPAGANZAS"
            miComando.CommandText = sql
            miComando.ExecuteNonQuery()

            sql = ""
            sql = "DELETE FROM ORDENPAGOAFECTADAS WHERE CODPAGANZAS = @CODPAGANZAS"
            miComando.CommandText = sql
            miComando.ExecuteNonQuery()

            sql = ""
            sql = "DELETE FROM PAGANZAS WHERE CODPAGANZAS = @CODPAGANZAS"
            miComando.CommandText = sql
            miComando.ExecuteNonQuery()
            miComando.Parameters.Clear()
            ' The audit call receives miComando, which is bound to myTrans, together with the
            ' branch, voucher, supplier and currency texts and the DetFactura row count.
            auditoria.InsertarMovimiento("Pagos a Proveedores", sentfuncion.Descripcion_Tabla("DESSUCURSAL", "SUCURSAL", "CODSUCURSAL", codSucursal, codEmpresa), sentfuncion.Descripcion_Tabla("DESCOMPROBANTE", "TIPOCOMPROBANTE", "CODCOMPROBANTE", codComprobante, codEmpresa) & " Cliente = " & sentfuncion.Descripcion_Tabla("RTRIM(NOMBRE)+' '+RTRIM(APELLIDO)", "PROVEEDOR", "CODPROVEEDOR", codProveedor, codEmpresa), Num, sentfuncion.Descripcion_Tabla("DESMONEDA", "MONEDA", "CODMONEDA", Moneda, codEmpresa), Cotizacion1, Cotizacion2, fechaMovimiento, fechaMovimiento, "", Importe, DetFactura.Rows.Count, eEstado.ANULADO, 0, 1, codUsuario, codEmpresa, miComando)
            myTrans.Commit()
            Return True

        Catch excepcion As Exception
            Try
                ' A failure anywhere undoes everything, including the balance restorations already
                ' run in the loop above.
                myTrans.Rollback("PAGANZASEliminar")
            Catch ex As SqlException

                If Not myTrans.Connection Is Nothing Then
                    MsgBox("Error" & vbCrLf & ex.Message)
                    Return False
                End If
            End Try
            Return False
        Finally
            cnn.Close()
            objser.Cerrar(cnn)
        End Try

    End Function


    ''' <summary>
    ''' Applies an existing payment's unapplied balance (CodCobranza) to invoice installments. For
    ''' each detFormaCobro row, its main-currency balance SaldoFC is spent along DetFactura. Each
    ''' step lowers PAGANZAS.SALDO in the form row's currency, adds a FACTURAPAGOAFECTADA row,
    ''' lowers FACTURAPAGAR.SALDOCUOTA and inserts an APLICACIONRECIBOPAGO row. All application rows
    ''' of one call share a single codAplicacion. Returns True on commit and False after rollback.
    ''' </summary>
    Function Modificar(ByVal CodCobranza As Long, _
                       ByVal CodUsuario As Long, _
                       ByVal CodSucursal As Long, _
                       ByVal CodEmpresa As Long, _
                       ByVal CodComprobante As Long, _
                       ByVal NumComprobante As String, _
                       ByVal TipoCobro As String, _
                       ByVal FechaCobro As String, _
                       ByVal TotalDescuento As Decimal, _
                       ByVal CodMonedaCobro As Long, _
                       ByVal Cotizacion1MR As String, _
                       ByVal Cotizacion2MR As String, _
                       ByVal CodCliente As Long, _
                       ByVal detFormaCobro As DataTable, _
                       ByVal DetFactura As DataTable, _
                       ByVal DetCheque As DataTable, _
                       ByVal DetTarjeta As DataTable, _
                       ByVal DetNCredito As DataTable, _
                       ByVal DetDefinido As DataTable, _
                       ByVal canDecimalRecibo As Integer, _
                       ByVal Vuelto As Decimal) As Boolean
        cnn = New SqlConnection
        Dim miComando As SqlCommand
        Dim varImporte, varDesafe As String
        Dim contI As Integer
        Dim codAplicacion As Long
        Dim miTrans As SqlTransaction
        Dim mirec, impafecta As Decimal
        cnn = ser.Abrir
        miComando = cnn.CreateCommand
        miTrans = cnn.BeginTransaction(IsolationLevel.ReadCommitted, "GeneraCobro")
        miComando.Connection = cnn
        miComando.Transaction = miTrans
        ' One application code serves the whole call, and every APLICACIONRECIBOPAGO row inserted
        ' below reuses it.
        codAplicacion = sentfuncion.Maximo("CODAPLICACION", "APLICACIONRECIBOPAGO") + 1
        Dim CantidadDecimaMON As Integer
        Dim CODMON As Long
        Dim Cuota2 As Long
        Dim saldofc, cot As Decimal
        Dim afe, desafe As Decimal
        Dim afectado As Integer
        Dim cotizacion1pag, cotizacion2pag, co1, importedebito, debito As Decimal
        Dim codpagoafectada As Long
        Dim deci, CantidadDecimal, varcantidaddecimales, cantidadelemento, j As Integer
        Dim cotizacionhoy1pag, cotizacionhoy2pag, cotizacionhoy1recibo, cotizacionhoy2recibo As String
        Dim varImporteDebito As String

        If codAplicacion = 0 Then
            codAplicacion = 1
        End If
        Try
            'agregando  Encabezado 
            cantidadelemento = 0
            deci = 0
            j = 0

            ' With no form rows nothing is applied, and the method commits and returns True.
            If detFormaCobro.Rows.Count > 0 Then
                For contI = 0 To detFormaCobro.Rows.Count - 1
                    ' The hoy rate pair is written as COTIZACION1/2 and the recibohoy pair as
                    ' COTIZACION1REC/2REC on each application row. Both are normalised from
                    ' dot-thousands, comma-decimal text.
                    varImporte = detFormaCobro.Rows(contI)("importe")
                    varImporte = varImporte.Replace(".", "")
                    varImporte = varImporte.Replace(",", ".")
                    ' cotizacion1pag is the form currency's rate to the main currency, used below
                    ' to divide main-currency amounts back into form currency. A zero rate makes
                    ' that Decimal division throw, which rolls the whole call back.
                    cotizacion1pag = detFormaCobro.Rows(contI)("cotizacion1")
                    cotizacion2pag = detFormaCobro.Rows(contI)("cotizacion2")
                    cotizacionhoy1pag = detFormaCobro.Rows(contI)("cotizacion1hoy")
                    cotizacionhoy2pag = detFormaCobro.Rows(contI)("cotizacion2hoy")
                    cotizacionhoy1recibo = detFormaCobro.Rows(contI)("cotizacion1recibohoy")
                    cotizacionhoy2recibo = detFormaCobro.Rows(contI)("cotizacion2recibohoy")
                    varcantidaddecimales = detFormaCobro.Rows(contI)("CantidadDecimales")
                    cotizacionhoy1pag = cotizacionhoy1pag.Replace(".", "")
                    cotizacionhoy1pag = cotizacionhoy1pag.Replace(",", ".")
                    cotizacionhoy2pag = cotizacionhoy2pag.Replace(".", "")
                    cotizacionhoy2pag = cotizacionhoy2pag.Replace(",", ".")
                    cotizacionhoy1recibo = cotizacionhoy1recibo.Replace(".", "")
                    cotizacionhoy1recibo = cotizacionhoy1recibo.Replace(",", ".")
                    cotizacionhoy2recibo = cotizacionhoy2recibo.Replace(".", "")
                    cotizacionhoy2recibo = cotizacionhoy2recibo.Replace(",", ".")
                    sql = ""

                    'SALDO FC POR CADA COBRANZA AGREGADA
                    If DetFactura.Rows.Count > 0 Then
                        ' SaldoFC is the form row's spendable balance in the main currency. It is
                        ' consumed installment by installment.
                        saldofc = detFormaCobro.Rows(contI)("SaldoFC")
                        CantidadDecimal = detFormaCobro.Rows(contI)("DecimalMonedaPrincipal")

                        ' Same resume rule as in Insertar: step back one index when the previous
                        ' form row ran dry partway through the table.
                        If deci <> 0 Then
                            If cantidadelemento > 0 Then
                                cantidadelemento = cantidadelemento - 1
                            End If
                        End If

                        ' If the resume index equals the row count, nothing is left to visit.
                        ' Control then jumps to the commit at Duplicado, skipping the remaining
                        ' form rows.
                        If cantidadelemento = DetFactura.Rows.Count Then
                            GoTo Duplicado
                        End If

                        For j = cantidadelemento To DetFactura.Rows.Count - 1
                            cantidadelemento = j
                            If saldofc > 0 Then
                                deci = 0


                                CODMON = DetFactura.Rows(j)("CODMONEDA")
                                co1 = DetFactura.Rows(j)("COTIZACIONDEBITO")
                                importedebito = DetFactura.Rows(j)("Importe")
                                mirec = DetFactura.Rows(j)("SALDOMONEDAPRINCIPAL")
                                Cuota2 = DetFactura.Rows(j)("CUOTA")
                                cot = DetFactura.Rows(j)("CotizacionDia")
                                CantidadDecimaMON = DetFactura.Rows(j)("CantidadDecimales")

                                If importedebito > 0 Then
                                    ' Example: remainder 100 at rate 7000 with 2 decimals, SaldoFC
                                    ' 1000000, and a form row at rate 1 with 0 decimals. debito
                                    ' 700000 fits and SaldoFC drops to 300000. afe 700000 comes
                                    ' off PAGANZAS.SALDO, and desafe 100 is recorded and taken
                                    ' from the installment.
                                    debito = importedebito
                                    debito = Math.Round(debito * co1, CantidadDecimaMON)
                                    ' When the converted remainder exceeds what is left, only the
                                    ' remaining SaldoFC is applied and the balance goes to 0. The
                                    ' next installment then ends this form row's walk.
                                    If debito > saldofc Then
                                        debito = saldofc
                                        saldofc = 0
                                    Else
                                        If debito <= saldofc Then
                                            saldofc = saldofc - debito
                                            afectado = 1
                                        End If
                                    End If


                                    impafecta = debito 'master

                                    ' afe is the applied amount expressed in the form row's
                                    ' currency, because PAGANZAS.SALDO for that row is kept in
                                    ' that currency.
                                    afe = Math.Round(debito / cotizacion1pag, varcantidaddecimales)

                                    ' desafe and debito are the same amount in the installment's
                                    ' currency. debito feeds the allocation row, and desafe the
                                    ' installment balance and the in-memory remainder.
                                    desafe = Math.Round(debito / co1, CantidadDecimaMON)
                                    debito = Math.Round(debito / co1, CantidadDecimaMON)


                                    ' afectado stays 1 once set. From then on, rounding that
                                    ' pushes the back-converted figure above the installment
                                    ' remainder is clipped to that remainder.
                                    If afectado = 1 Then
                                        If importedebito < desafe Then
                                            desafe = importedebito
                                            debito = importedebito

                                        End If

                                    End If
                                    varImporteDebito = debito
                                    varDesafe = desafe
                                    varImporte = afe
                                    varImporteDebito = varImporteDebito.Replace(".", "")
                                    varImporteDebito = varImporteDebito.Replace(",", ".")
                                    varDesafe = varDesafe.Replace(".", "")
                                    varDesafe = varDesafe.Replace(",", ".")
                                    varImporte = varImporte.Replace(".", "")
                                    varImporte = varImporte.Replace(",", ".")
                                    sql = ""
                                    ' The row updated is the one for this form row's currency and
                                    ' payment type, the same key Insertar used when it created or
                                    ' merged it.
                                    sql = "UPDATE PAGANZAS SET SALDO = SALDO - " & varImporte & " " & _
                                          "WHERE CODPAGANZAS = " & CodCobranza & " and MON_CODMONEDA = " & detFormaCobro.Rows(contI)("CodMoneda") & " and CODTIPOPAGO = " & detFormaCobro.Rows(contI)("CodTipoCobro") & " AND CODEMPRESA = " & CodEmpresa & ""
                                    miComando.CommandText = sql
                                    miComando.ExecuteNonQuery()

                                    'CODAFECTADA
                                    sql = ""
                                    sql = "SELECT MAX(CODPAGOAFECTADA)AS MAXAFECTADA FROM FACTURAPAGOAFECTADA"
                                    miComando.CommandText = sql
                                    dr = miComando.ExecuteReader
                                    Try
                                        dr.Read()
                                        codpagoafectada = dr("MAXAFECTADA") + 1
                                    Catch

                                    Finally
                                        dr.Close()
                                        If codpagoafectada = 0 Then
                                            codpagoafectada = 1
                                        End If
                                    End Try


                                    'agrega AFECTADA                         
                                    sql = ""
                                    ' Same data as Insertar's allocation insert, in a different
                                    ' column order. CODCOMPRA is taken from DetFactura's Codventa
                                    ' column.
                                    sql = "INSERT INTO FACTURAPAGOAFECTADA(CODPAGOAFECTADA, CODPAGANZAS, CODCOMPRA, NUMEROCUOTA, CODMONEDA, CODTIPOPAGO, IMPORTE, CODUSUARIO, CODEMPRESA, FECGRA) " & _
                                          "VALUES(" & codpagoafectada & ", " & CodCobranza & ", " & DetFactura.Rows(j)("Codventa") & ", " & _
                                           "" & DetFactura.Rows(j)("Cuota") & ", " & detFormaCobro.Rows(contI)("CodMoneda") & ", " & "" & "" & detFormaCobro.Rows(contI)("CodTipoCobro") & ", " & _
                                           "" & varImporteDebito & ", " & CodUsuario & ", " & CodEmpresa & ", Getdate())"
                                    miComando.CommandText = sql
                                    miComando.ExecuteNonQuery()

                                    sql = ""
                                    sql = "UPDATE FACTURAPAGAR SET SALDOCUOTA = SALDOCUOTA- " & varDesafe & " WHERE CODCOMPRA = " & DetFactura.Rows(j)("Codventa") & " AND NUMEROCUOTA = " & DetFactura.Rows(j)("Cuota") & ""
                                    miComando.CommandText = sql
                                    miComando.ExecuteNonQuery()

                                    ' Reducing the in-memory remainder means the next form row,
                                    ' resuming here, sees only the unpaid part.
                                    DetFactura.Rows(j)("Importe") = DetFactura.Rows(j)("Importe") - desafe

                                    'agrega AplicacionRecibo
                                    sql = ""
                                    ' TIPOAFECTADO comes from the installment row's CodPagare.
                                    ' IMPMONPAGO stores afe, the amount in the form row's
                                    ' currency, which EliminarAplicacionRecibo reads back as
                                    ' ImporteMonedaCobro.
                                    sql = "INSERT INTO APLICACIONRECIBOPAGO(CODAPLICACION, CODPAGOAFECTADA, CODPAGANZAS, CODMONEDA, CODTIPOPAGO, " & _
                                          "FECHAAPLICACION, TIPOAFECTADO, COTIZACION1, COTIZACION2, CODUSUARIO, CODEMPRESA, " & _
                                          "COTIZACION1REC, COTIZACION2REC, CODCOMPRA, NUMEROCUOTA, IMPMONPAGO) " & _
                                          "VALUES(" & codAplicacion & ", " & codpagoafectada & "," & CodCobranza & ", " & detFormaCobro.Rows(contI)("CodMoneda") & ", " & detFormaCobro.Rows(contI)("CodTipoCobro") & ", @FECHAAPLICACION, " & DetFactura.Rows(j)("CodPagare") & ", " & "" & "" & cotizacionhoy1pag & ", " & cotizacionhoy2pag & ", " & CodUsuario & ", " & CodEmpresa & ", " & " " & "" & cotizacionhoy1recibo & ", " & cotizacionhoy2recibo & ", " & DetFactura.Rows(j)("Codventa") & ", " & DetFactura.Rows(j)("Cuota") & ", " & varImporte & ")"

                                    miComando.CommandText = sql
                                    miComando.Parameters.AddWithValue("@FECHAAPLICACION", If(FechaCobro, ""))
                                    miComando.ExecuteNonQuery()
                                    miComando.Parameters.Clear()

                                End If

                            Else
                                deci = 1
                                Exit For
                            End If
                        Next

                    End If


                Next
            End If

' The commit point is also reached by the GoTo above, so everything executed before the jump is
' kept.
Duplicado:

            miTrans.Commit()

            Return True

        Catch excepcion As Exception

            Try
                miTrans.Rollback("GeneraCobro")
            Catch ex As SqlException ' ni idea que tipo de excepción puede dar aquíS
                If Not miTrans.Connection Is Nothing Then
                    MsgBox("Error" & vbCrLf & ex.Message)
                    Return False
                End If
            End Try
            MsgBox("Error" & vbCrLf & excepcion.Message)
            Return False

        Finally

            cnn.Close()
            ser.Cerrar(cnn)

        End Try
    End Function

    ''' <summary>
    ''' Undoes one application of a payment. The application code comes from DetFactura's first row,
    ''' and its APLICACIONRECIBOPAGO rows are copied into memory. Installments whose Codaplica
    ''' matches get their Importe added back to SALDOCUOTA, and the application rows are deleted.
    ''' Each copied row's allocation is then deleted and its IMPMONPAGO added to
    ''' PAGANZAS.SALDORECIBO. An ANULADO audit entry precedes the commit. DetFactura needs at least
    ''' one row; an empty table throws at the first read, which rolls back and returns False.
    ''' </summary>
    Function EliminarAplicacionRecibo(ByVal valor_de_la_clave_primaria As String, ByVal DetFactura As DataTable, ByVal CodEmpresa As Long, _
                                 ByVal CodUsuario As Long, _
                       ByVal CodSucursal As Long, _
                       ByVal CodComprobante As Long, _
                       ByVal NumComprobante As String, _
                       ByVal TipoCobro As String, _
                       ByVal FechaCobro As String, _
                       ByVal TotalDescuento As Decimal, _
                       ByVal CodMonedaCobro As Long, _
                       ByVal Cotizacion1MR As String, _
                       ByVal Cotizacion2MR As String, _
                       ByVal CodCliente As Long, _
                       ByVal detFormaCobro As DataTable, _
                       ByVal DetCheque As DataTable, _
                       ByVal DetTarjeta As DataTable, _
                       ByVal DetNCredito As DataTable, _
                       ByVal DetDefinido As DataTable, _
                       ByVal canDecimalRecibo As Integer, ByVal vuelto As String) As Boolean
        cnn = New SqlConnection
        Dim objser As New BD.ABD
        Dim miComando As SqlCommand
        cnn = objser.Abrir
        miComando = cnn.CreateCommand
        myTrans = cnn.BeginTransaction(IsolationLevel.ReadCommitted, "PaganzasEliminar")
        miComando.Connection = cnn
        miComando.Transaction = myTrans


        Dim codigoverificacion As Long
        Dim DcCodAplicacion As DataColumn
        Dim DcCodAfectada As DataColumn
        Dim DcCodCobranza As DataColumn
        Dim DcCodMoneda As DataColumn
        Dim DcCodFormaCobro As DataColumn
        Dim DcTipoAfectado As DataColumn
        Dim DcCodVenta As DataColumn
        Dim DcNumCuota As DataColumn
        Dim DcImporteMonCobro As DataColumn
        Dim DtAplicada As DataTable
        Dim CantidadCobranzas As Integer
        Dim Fila As DataRow
        Dim CodigoAplica As Integer
        Dim ImporteDebito As Decimal
        Dim j As Integer
        Dim varImporte As String
        Try
            Dim CodigoAfectada As Long
            Dim i As Integer
            Dim TipoAfectado As Long
            ' All rows are taken to belong to the application named in the first row. Rows with
            ' another Codaplica are skipped when balances are restored.
            codigoverificacion = DetFactura.Rows(0)("CodAplicada")
            sql = ""
            sql = "select * from APLICACIONRECIBOPAGO where CODAPLICACION = " & codigoverificacion & ""
            miComando.CommandText = sql
            dr = miComando.ExecuteReader
            ' The application rows are copied here for two reasons. Their allocation codes and
            ' amounts are still needed after the APLICACIONRECIBOPAGO rows are deleted. Also, the
            ' reader has to be closed before any further command runs on this connection.
            DtAplicada = New DataTable("DetAplicada")
            DcCodAplicacion = New DataColumn("CodAplicacion", GetType(Long))
            DcCodAfectada = New DataColumn("CodAfectada", GetType(Long))
            DcCodCobranza = New DataColumn("Codcobranza", GetType(Long))
            DcCodMoneda = New DataColumn("CodMoneda", GetType(Long))
            DcCodFormaCobro = New DataColumn("CodForcobro", GetType(Long))
            DcTipoAfectado = New DataColumn("TipoAfectado", GetType(Long))
            DcCodVenta = New DataColumn("Codventa", GetType(Long))
            DcNumCuota = New DataColumn("Numcuota", GetType(Long))
            DcImporteMonCobro = New DataColumn("ImporteMonedaCobro", GetType(Decimal))
            DtAplicada.Columns.Add(DcCodAplicacion)
            DtAplicada.Columns.Add(DcCodAfectada)
            DtAplicada.Columns.Add(DcCodCobranza)
            DtAplicada.Columns.Add(DcCodMoneda)
            DtAplicada.Columns.Add(DcCodFormaCobro)
            DtAplicada.Columns.Add(DcTipoAfectado)
            DtAplicada.Columns.Add(DcCodVenta)
            DtAplicada.Columns.Add(DcNumCuota)
            DtAplicada.Columns.Add(DcImporteMonCobro)
            Do While dr.Read()

                ' An empty row is added and then filled by index. Example: with 2 rows already
                ' present, CantidadCobranzas becomes 3 and the new row is index 2.
                CantidadCobranzas = DtAplicada.Rows.Count + 1
                Fila = DtAplicada.NewRow
                DtAplicada.Rows.Add(Fila)
                DtAplicada.Rows(CantidadCobranzas - 1)("CodAPLICACION") = dr("CODAPLICACION")
                DtAplicada.Rows(CantidadCobranzas - 1)("CodAfectada") = dr("Codpagoafectada")
                DtAplicada.Rows(CantidadCobranzas - 1)("Codcobranza") = dr("Codpaganzas")

                DtAplicada.Rows(CantidadCobranzas - 1)("CodMoneda") = dr("CodMoneda")
                DtAplicada.Rows(CantidadCobranzas - 1)("CodforCobro") = dr("Codtipopago")
                DtAplicada.Rows(CantidadCobranzas - 1)("TipoAfectado") = dr("TipoAfectado")
                DtAplicada.Rows(CantidadCobranzas - 1)("Codventa") = dr("Codcompra")
                DtAplicada.Rows(CantidadCobranzas - 1)("Numcuota") = dr("Numerocuota")
                DtAplicada.Rows(CantidadCobranzas - 1)("ImporteMonedaCobro") = dr("ImpMonPago")
            Loop
            dr.Close()
            If DetFactura.Rows.Count > 0 Then
                For j = 0 To DetFactura.Rows.Count - 1
                    CodigoAplica = DetFactura.Rows(j)("Codaplica")
                    ImporteDebito = DetFactura.Rows(j)("Importe")
                    varImporte = ImporteDebito
                    varImporte = varImporte.Replace(".", "")
                    varImporte = varImporte.Replace(",", ".")
                    ' Only installments of this application are restored, and Importe is added
                    ' back in the installment's currency.
                    If CodigoAplica = codigoverificacion Then
                        sql = "UPDATE FACTURAPAGAR SET SALDOCUOTA = SALDOCUOTA+ " & varImporte & " WHERE CODCOMPRA = " & DetFactura.Rows(j)("Codventa") & " AND NUMEROCUOTA = " & DetFactura.Rows(j)("Cuota") & ""
                        miComando.CommandText = sql
                        miComando.ExecuteNonQuery()
                    End If


                Next

            End If
            sql = ""
            ' Application rows go first. The copy in DtAplicada still reaches their allocation
            ' rows afterwards.
            sql = "DELETE FROM APLICACIONRECIBOPAGO WHERE CODAPLICACION = " & codigoverificacion & ""
            miComando.CommandText = sql
            miComando.ExecuteNonQuery()


            If DtAplicada.Rows.Count > 0 Then
                For i = 0 To DtAplicada.Rows.Count - 1
                    ' ImporteMonedaCobro is read as a Decimal and goes back through culture text
                    ' and the dot/comma swap. It is then added to SALDORECIBO of every PAGANZAS
                    ' row of the payment that owned the allocation.
                    CodigoAfectada = DtAplicada.Rows(i)("Codafectada")
                    TipoAfectado = DtAplicada.Rows(i)("TipoAfectado")
                    varImporte = DtAplicada.Rows(i)("ImporteMonedaCobro")
                    varImporte = varImporte.Replace(".", "")
                    varImporte = varImporte.Replace(",", ".")

                    sql = ""
                    sql = "DELETE FROM FACTURAPAGOAFECTADA WHERE CODPAGOAFECTADA = " & CodigoAfectada & ""
                    miComando.CommandText = sql
                    miComando.ExecuteNonQuery()

                    sql = ""
                    sql = "UPDATE PAGANZAS SET SALDORECIBO = SALDORECIBO + " & varImporte & " " & _
                         "WHERE CODPAGANZAS = " & DtAplicada.Rows(i)("CodCobranza") & " and  CODEMPRESA = " & CodEmpresa & ""
                    miComando.CommandText = sql
                    miComando.ExecuteNonQuery()

                Next

            End If
            ' Logged with state ANULADO on the transactional command. The text labels the party as
            ' Proveedor and looks up CodCliente in PROVEEDOR.
            auditoria.InsertarMovimiento("Aplicación de Pago Avance", sentfuncion.Descripcion_Tabla("DESSUCURSAL", "SUCURSAL", "CODSUCURSAL", CodSucursal, CodEmpresa), sentfuncion.Descripcion_Tabla("DESCOMPROBANTE", "TIPOCOMPROBANTE", "CODCOMPROBANTE", CodComprobante, CodEmpresa) & " Proveedor = " & sentfuncion.Descripcion_Tabla("RTRIM(NOMBRE)+' '+RTRIM(APELLIDO)", "PROVEEDOR", "CODPROVEEDOR", CodCliente, CodEmpresa), NumComprobante, sentfuncion.Descripcion_Tabla("DESMONEDA", "MONEDA", "CODMONEDA", CodMonedaCobro, CodEmpresa), Cotizacion1MR, Cotizacion2MR, FechaCobro, FechaCobro, "", "", DetFactura.Rows.Count, eEstado.ANULADO, 0, 1, CodUsuario, CodEmpresa, miComando)
            myTrans.Commit()
            Return True

        Catch excepcion As Exception
            Try
                myTrans.Rollback("PaganzasEliminar")
            Catch ex As SqlException

                If Not myTrans.Connection Is Nothing Then
                    MsgBox("Error" & vbCrLf & ex.Message)
                    Return False
                End If
            End Try
            MsgBox("Error" & vbCrLf & excepcion.Message)
            Return False
        Finally
            cnn.Close()
            objser.Cerrar(cnn)
        End Try
    End Function

#End Region


    ''' <summary>
    ''' Lists the distinct payment codes of a company whose TIPPAGO lies between two bounds. GROUP
    ''' BY folds the several currency and payment-type rows of one payment into a single code. Null
    ''' bounds are sent as empty strings, and the connection is closed once the DataSet is filled.
    ''' </summary>
    Public Function DsRecorrerCodigo(ByVal empcodigo As Long, ByVal TIPOPAGO1 As String, ByVal TIPOPAGO2 As String) As DataSet
        cnn = New SqlConnection
        Dim objServicio As New BD.ABD
        cnn = objServicio.Abrir
        da = New SqlDataAdapter
        sql = ""
        sql = "SELECT CODPAGANZAS FROM PAGANZAS WHERE CODEMPRESA = " & empcodigo & " AND TIPPAGO BETWEEN @TIPOPAGO1 AND @TIPOPAGO2 GROUP BY CODPAGANZAS"
        da = New SqlDataAdapter(sql, cnn)
        da.SelectCommand.Parameters.AddWithValue("@TIPOPAGO1", If(TIPOPAGO1, ""))
        da.SelectCommand.Parameters.AddWithValue("@TIPOPAGO2", If(TIPOPAGO2, ""))
        ds = New DataSet
        da.Fill(ds)
        cnn.Close()
        Return ds
    End Function

    ''' <summary>
    ''' Builds one summary row for a payment by aggregating all its PAGANZAS rows. Header fields
    ''' repeat on every row, so MAX simply returns them. Amounts are converted per row and then
    ''' summed: IMPORTE*COTIZACION1 gives the main currency, and dividing by COTIZACION1MR gives the
    ''' receipt currency. Example: rows of 100 at rate 1 and 10 at rate 7000 give
    ''' IMPORTEMONEDAPRINCIPAL 70100, or about 10.01 in the receipt currency at COTIZACION1MR 7000.
    ''' The net columns then subtract VUELTOMR.
    ''' </summary>
    Public Function DsRecorrerDescripcion(ByVal Codigo_de_Busqueda As Long, ByVal EmpCodigo As Long) As DataSet
        cnn = New SqlConnection
        Dim objServicio As New BD.ABD
        cnn = objServicio.Abrir
        sql = " "
        ' The company code is set once in @EMPRE and reused by every lookup subquery. Each lookup
        ' falls back to an empty string when no match exists.
        sql = "DECLARE @EMPRE NUMERIC(9) " & _
              "SET @EMPRE = " & EmpCodigo & " " & _
              "   SELECT max(CO.CODPAGANZAS) as CODPAGANZAS, MAX(CO.NUMCOMPROBANTE) AS NUMCOMPROBANTE, " & _
              "SUM(CO.IMPORTE*CO.COTIZACION1) AS IMPORTEMONEDAPRINCIPAL, " & _
              "MAX(CO.TOTALDESCUENTO) AS TOTALDESCUENTO, " & _
              "MAX(CONVERT(VARCHAR(10),CO.FECHAPAGO,103)) AS FECHAPAGO, MAX(CO.CODSUCURSAL) AS CODSUCURSAL, " & _
              "MAX(CO.CODMONEDA) AS CODMONEDA, MAX(CO.CODPROVEEDOR) AS CODPROVEEDOR, " & _
              "ISNULL(MAX(CO.IMPORTERECIBO),0) AS IMPORTEMONEDARECIBO,ISNULL(MAX(CO.IMPORTERECIBO),0) AS IMPORTERECIBONETO, ISNULL(MAX(CO.SALDORECIBO),0) AS SALDOMONEDARECIBO, " & _
              "MAX(CO.CODCOMPROBANTE) AS CODCOMPROBANTE, MAX(CO.CODTIPOPAGO) AS CODTIPOPAGO,  " & _
              "MAX(CO.CODUSUARIO)AS CODUSUARIO, MAX(CO.CODEMPRESA) AS CODEMPRESA, SUM(CO.SALDO) AS SALDO, " & _
              "MAX(CO.TIPPAGO) AS TIPPAGO, MAX(CO.COTIZACION1) AS COTIZACION1, MAX(CO.COTIZACION2) AS COTIZACION2, " & _
              "MAX(CO.COTIZACION1MR) AS COTIZACION1MR, MAX(CO.COTIZACION2MR) AS COTIZACION2MR, " & _
              "MAX(CO.CODMONEDA) AS MONEDARECIBO, SUM(CO.SALDO*CO.COTIZACION1) AS SALDOMONEDAPRINCIPAL, " & _
              "ISNULL(SUM(CO.SALDO*CO.COTIZACION1/CO.COTIZACION1MR),0) AS SALDORECIBOMR1, " & _
              "ISNULL(SUM(CO.SALDO*CO.COTIZACION1/CO.COTIZACION1MR),0) AS SALDORECIBOMR, " & _
              "ISNULL(SUM(CO.IMPORTE*CO.COTIZACION1/CO.COTIZACION1MR),0) AS IMPORTEMONEDARECIBO1, " & _
              "ISNULL(MAX(CO.VUELTOMR),0) AS VUELTOMONEDARECIBO,  " & _
              "(ISNULL(SUM(CO.IMPORTE*CO.COTIZACION1/CO.COTIZACION1MR),0)- ISNULL(MAX(CO.VUELTOMR),0)) AS IMPORTERECIBONETO1,  " & _
              "(ISNULL(SUM(CO.SALDO*CO.COTIZACION1/CO.COTIZACION1MR),0)-ISNULL(MAX(CO.VUELTOMR),0)) AS SALDOMONEDARECIBO1,  " & _
              "isnull(rtrim(cast((SELECT RTRIM(M.NUMMONEDA) AS NUMMONEDA FROM MONEDA M WHERE MAX(CO.CODMONEDA) = M.CODMONEDA AND M.CODEMPRESA = @EMPRE) AS VARCHAR(40))),'') AS NUMMONEDARECIBO,  " & _
              "isnull(rtrim(cast((SELECT RTRIM(M.DESMONEDA) AS DESMONEDA FROM MONEDA M WHERE MAX(CO.CODMONEDA) = M.CODMONEDA AND M.CODEMPRESA = @EMPRE) AS VARCHAR(40))),'') AS DESMONEDARECIBO,  " & _
              "isnull(rtrim(cast((SELECT RTRIM(C.NUMPROVEEDOR) AS NUMPROVEEDOR FROM PROVEEDOR C WHERE MAX(CO.CODPROVEEDOR) = C.CODPROVEEDOR AND C.CODEMPRESA = @EMPRE) AS VARCHAR(40))),'') AS NUMPROVEEDOR,  " & _
              "isnull(rtrim(cast((SELECT RTRIM(RTRIM(C.APELLIDO)+', '+ RTRIM(C.NOMBRE)) AS NOMBREPROVEEDOR FROM PROVEEDOR C WHERE MAX(CO.CODPROVEEDOR) = C.CODPROVEEDOR AND C.CODEMPRESA = @EMPRE) AS VARCHAR(40))),'') AS NOMBREPROVEEDOR, " & _
              "isnull(rtrim(cast((SELECT RTRIM(S.NUMSUCURSAL) AS NUMSUCURSAL FROM SUCURSAL S WHERE MAX(CO.CODSUCURSAL) = S.CODSUCURSAL AND S.CODEMPRESA = @EMPRE) AS VARCHAR(40))),'') AS NUMSUCURSAL,  " & _
              "isnull(rtrim(cast((SELECT RTRIM(S.DESSUCURSAL) AS DESSUCURSAL FROM SUCURSAL S WHERE MAX(CO.CODSUCURSAL) = S.CODSUCURSAL AND S.CODEMPRESA = @EMPRE) AS VARCHAR(40))),'') AS DESSUCURSAL,  " & _
              "isnull(rtrim(cast((SELECT RTRIM(T.NUMTIPOCOMPRO) AS NUMTIPOCOMPRO FROM TIPOCOMPROBANTE T WHERE MAX(CO.CODCOMPROBANTE) = T.CODCOMPROBANTE AND T.CODEMPRESA = @EMPRE) AS VARCHAR(40))),'') AS NUMTIPOCOMPRO,  " & _
              "isnull(rtrim(cast((SELECT RTRIM(T.DESCOMPROBANTE) AS DESCOMPROBANTE FROM TIPOCOMPROBANTE T WHERE MAX(CO.CODCOMPROBANTE) = T.CODCOMPROBANTE AND T.CODEMPRESA = @EMPRE) AS VARCHAR(40))),'') AS DESCOMPROBANTE  " & _
              " FROM PAGANZAS CO  " & _
              " WHERE CO.CODPAGANZAS = " & Codigo_de_Busqueda & " AND CO.CODEMPRESA = @EMPRE  " & _
              " GROUP BY CO.CODPAGANZAS "

        da = New SqlDataAdapter
        da = New SqlDataAdapter(sql, cnn)
        ds = New DataSet
        da.Fill(ds)
        cnn.Close()
        objServicio.Cerrar(cnn)
        Return ds
    End Function
    'recorrer las formas de cobros ingresada en la cobranzas
    Public Function Paganzas_FormaPago(ByVal CODPAGANZAS As Long, ByVal CodEmpresa As Long) As SqlDataReader
        ' Returns one row per PAGANZAS row of the payment, that is, per currency and payment type,
        ' with main- and receipt-currency amounts and lookup texts. MON_CODMONEDA, the form
        ' currency, comes back as CODMONEDA, while the header's CODMONEDA comes back as
        ' MONEDARECIBO.
        cnn = New SqlConnection
        cnn = ser.Abrir
        sql = " "
        sql = " DECLARE @EMPRE NUMERIC(9) " & _
              " SET @EMPRE = " & CodEmpresa & " " & _
              "    SELECT CO.CODPAGANZAS, " & _
              " RTRIM(CO.NUMCOMPROBANTE) AS NUMCOMPROBANTE, (CO.IMPORTE*CO.COTIZACION1) AS IMPORTEMONEDAPRINCIPAL, " & _
              "  ISNULL(CO.TOTALDESCUENTO,0) AS TOTALDESCUENTO, CONVERT(VARCHAR(10),CO.FECHAPAGO,103) AS FECHAPAGO, CO.CODSUCURSAL, " & _
              " ISNULL(CO.MON_CODMONEDA,0) AS CODMONEDA, ISNULL(CO.CODPROVEEDOR,0) AS CODPROVEEDOR, " & _
              " ISNULL(IMPORTE,0) AS IMPORTE,  " & _
              "  ISNULL(CO.CODCOMPROBANTE,0) AS CODCOMPROBANTE, ISNULL(CO.CODTIPOPAGO,0) AS CODTIPOPAGO,  " & _
              " ISNULL(CO.CODUSUARIO,0)AS CODUSUARIO, ISNULL(CO.CODEMPRESA,0) AS CODEMPRESA, ISNULL(CO.SALDO,0) AS SALDO, " & _
              " ISNULL(CO.TIPPAGO,0) AS TIPPAGO, ISNULL(CO.COTIZACION1,0) AS COTIZACION1, ISNULL(CO.COTIZACION2,0) AS COTIZACION2, " & _
              " ISNULL(CO.COTIZACION1MR,0) AS COTIZACION1MR, ISNULL(CO.COTIZACION2MR,0) AS COTIZACION2MR, " & _
              " ISNULL(CO.CODMONEDA,0) AS MONEDARECIBO, ISNULL(CO.SALDO*CO.COTIZACION1,0) AS SALDOMONEDAPRINCIPAL, " & _
              " ISNULL(CO.SALDO*CO.COTIZACION1/CO.COTIZACION1MR,0) AS SALDOMONEDARECIBO, " & _
              " ISNULL(CO.IMPORTE*CO.COTIZACION1/CO.COTIZACION1MR,0) AS IMPORTEMONEDARECIBO, " & _
              " isnull(rtrim(cast((SELECT RTRIM(M.NUMMONEDA) AS NUMMONEDA FROM MONEDA M WHERE CO.MON_CODMONEDA = M.CODMONEDA AND M.CODEMPRESA = @EMPRE) AS VARCHAR(40))),'') AS NUMMONEDA,  " & _
              " isnull(rtrim(cast((SELECT RTRIM(M.DESMONEDA) AS DESMONEDA FROM MONEDA M WHERE CO.MON_CODMONEDA = M.CODMONEDA AND M.CODEMPRESA = @EMPRE) AS VARCHAR(40))),'') AS DESMONEDA,  " & _
              " isnull(rtrim(cast((SELECT RTRIM(S.NUMSUCURSAL) AS NUMSUCURSAL FROM SUCURSAL S WHERE CO.CODSUCURSAL = S.CODSUCURSAL AND S.CODEMPRESA = @EMPRE) AS VARCHAR(40))),'') AS NUMSUCURSAL,  " & _
              " isnull(rtrim(cast((SELECT RTRIM(S.DESSUCURSAL) AS DESSUCURSAL FROM SUCURSAL S WHERE CO.CODSUCURSAL = S.CODSUCURSAL AND S.CODEMPRESA = @EMPRE) AS VARCHAR(40))),'') AS DESSUCURSAL,  " & _
              " isnull(rtrim(cast((SELECT RTRIM(T.NUMTIPOCOMPRO) AS NUMTIPOCOMPRO FROM TIPOCOMPROBANTE T WHERE CO.CODCOMPROBANTE = T.CODCOMPROBANTE AND T.CODEMPRESA = @EMPRE) AS VARCHAR(40))),'') AS NUMTIPOCOMPRO,  " & _
              " isnull(rtrim(cast((SELECT RTRIM(T.DESCOMPROBANTE) AS DESCOMPROBANTE FROM TIPOCOMPROBANTE T WHERE CO.CODCOMPROBANTE = T.CODCOMPROBANTE AND T.CODEMPRESA = @EMPRE) AS VARCHAR(40))),'') AS DESCOMPROBANTE,  " & _
              " isnull(rtrim(cast((SELECT RTRIM(M.NUMMONEDA) AS NUMMONEDAREC FROM MONEDA M WHERE CO.CODMONEDA = M.CODMONEDA AND M.CODEMPRESA = @EMPRE) AS VARCHAR(40))),'') AS NUMMONEDAREC,  " & _
              " isnull(rtrim(cast((SELECT RTRIM(M.DESMONEDA) AS DESMONEDAREC FROM MONEDA M WHERE CO.CODMONEDA = M.CODMONEDA AND M.CODEMPRESA = @EMPRE) AS VARCHAR(40))),'') AS DESMONEDAREC,   " & _
              " isnull(rtrim(cast((SELECT RTRIM(TF.NUMTIPOPAGO) AS NUMFORCOBRO FROM TIPOPAGO TF WHERE CO.CODTIPOPAGO = TF.CODTIPOPAGO AND TF.CODEMPRESA = @EMPRE) AS VARCHAR(40))),'') AS NUMTIPOPAGO,  " & _
              " isnull(rtrim(cast((SELECT RTRIM(TF.DESTIPOPAGO) AS DESFORCOBRO FROM TIPOPAGO TF WHERE CO.CODTIPOPAGO = TF.CODTIPOPAGO AND TF.CODEMPRESA = @EMPRE) AS VARCHAR(40))),'') AS DESTIPOPAGO   " & _
              " FROM PAGANZAS CO  " & _
              " WHERE CO.CODPAGANZAS = " & CODPAGANZAS & " " & _
              " AND CO.CODEMPRESA = @EMPRE  "

        cmd = New SqlCommand(sql, cnn)
        ' CloseConnection ties the connection's life to the returned reader, so the caller has to
        ' close the reader to release it. The same reader also stays in the shared dr field until
        ' another method replaces it.
        dr = cmd.ExecuteReader(CommandBehavior.CloseConnection)
        Return dr
    End Function

    'recorrer las facturas  ingresada en la pago a proveedores
    Public Function Paganzas_FacturaAfectada(ByVal CODPAGANZAS As Long, ByVal CodEmpresa As Long) As SqlDataReader
        ' Lists what a payment paid, one row per purchase and installment. GROUP BY CODPAGANZAS,
        ' CODCOMPRA, NUMEROCUOTA sums IMPORTE over all payment forms that touched the same
        ' installment: 60 by cash and 40 by cheque show as IMPORTEDEBITO 100. The MAX columns
        ' report only one of the allocation codes and forms. Lookup values are cast to
        ' VARCHAR(40), so rates and codes arrive as text.
        cnn = New SqlConnection
        cnn = ser.Abrir
        sql = " "
        ' The lookups compare against MAX(FA.CODCOMPRA) and MAX(FA.CODPAGANZAS). Both are grouping
        ' columns, so each MAX is simply the group's own value.
        sql = " DECLARE @EMPRE NUMERIC(9), @CODPAGANZAS  NUMERIC(18) " & _
              " SET @EMPRE = " & CodEmpresa & "  " & _
              " SET @CODPAGANZAS = " & CODPAGANZAS & "  " & _
              "    SELECT ISNULL(MAX(FA.CODPAGOAFECTADA),0) AS CODAFECTADA, ISNULL(MAX(FA.CODPAGANZAS),0) AS CODPAGANZAS, " & _
              " ISNULL(MAX(FA.CODMONEDA),0) AS CODMONEDA, ISNULL(MAX(FA.CODTIPOPAGO),0) AS CODTIPOPAGO,  " & _
              " ISNULL(MAX(FA.NUMEROCUOTA),0) AS NUMEROCUOTA, ISNULL(MAX(FA.CODCOMPRA),0) AS CODCOMPRA, " & _
              " ISNULL(SUM(FA.IMPORTE),0) AS IMPORTEDEBITO,  " & _
              " isnull(rtrim(cast((SELECT RTRIM(T.NUMTIPOCOMPRO) AS NUMTIPOCOMPRO FROM TIPOCOMPROBANTE T, COMPRAS C WHERE C.CODCOMPROBANTE = T.CODCOMPROBANTE AND C.CODEMPRESA = @EMPRE AND MAX(FA.CODCOMPRA)= C.CODCOMPRA) AS VARCHAR(40))),'') AS NUMTIPOCOMPRO,   " & _
              " isnull(rtrim(cast((SELECT RTRIM(T.DESCOMPROBANTE) AS DESCOMPROBANTE FROM TIPOCOMPROBANTE T, COMPRAS C WHERE C.CODCOMPROBANTE = T.CODCOMPROBANTE AND C.CODEMPRESA = @EMPRE AND MAX(FA.CODCOMPRA)= C.CODCOMPRA) AS VARCHAR(40))),'') AS DESCOMPROBANTE,  " & _
              " isnull(rtrim(cast((SELECT C.NUMCOMPRA  FROM COMPRAS C WHERE C.CODEMPRESA = @EMPRE AND MAX(FA.CODCOMPRA)= C.CODCOMPRA) AS VARCHAR(40))),'') AS NUMCOMPRA,   " & _
              " isnull(rtrim(cast((SELECT C.COTIZACION1  FROM COMPRAS C WHERE C.CODEMPRESA = @EMPRE AND MAX(FA.CODCOMPRA)= C.CODCOMPRA) AS VARCHAR(40))),'') AS COTIZACION1DEBITO, " & _
              " isnull(rtrim(cast((SELECT C.COTIZACION2  FROM COMPRAS C WHERE C.CODEMPRESA = @EMPRE AND MAX(FA.CODCOMPRA)= C.CODCOMPRA) AS VARCHAR(40))),'') AS COTIZACION2DEBITO, " & _
              " isnull(rtrim(cast((SELECT C.CODMONEDA  FROM COMPRAS C WHERE C.CODEMPRESA = @EMPRE AND MAX(FA.CODCOMPRA)= C.CODCOMPRA) AS VARCHAR(40))),'') AS CODMONEDADEBITO,  " & _
              " isnull(rtrim(cast((SELECT RTRIM(M.NUMMONEDA) AS NUMMONEDA FROM MONEDA M, COMPRAS C WHERE C.CODMONEDA = M.CODMONEDA AND C.CODEMPRESA = @EMPRE AND MAX(FA.CODCOMPRA)= C.CODCOMPRA) AS VARCHAR(40))),'') AS NUMMONEDADEB,   " & _
              " isnull(rtrim(cast((SELECT RTRIM(M.DESMONEDA) AS DESMONEDA FROM MONEDA M, COMPRAS C WHERE C.CODMONEDA = M.CODMONEDA AND C.CODEMPRESA = @EMPRE AND MAX(FA.CODCOMPRA)= C.CODCOMPRA) AS VARCHAR(40))),'') AS DESMONEDADEB,   " & _
              " isnull(rtrim(cast((SELECT MAX(CO.CODMONEDA) AS MONEDARECIBO FROM PAGANZAS CO WHERE CO.CODEMPRESA = @EMPRE AND MAX(FA.CODPAGANZAS)= CO.CODPAGANZAS GROUP BY CODPAGANZAS) AS VARCHAR(40))),'') AS CODMONEDARECIBO,   " & _
              " isnull(rtrim(cast((SELECT MAX(CO.COTIZACION1MR) AS COTIZACIONRECIBO FROM PAGANZAS CO WHERE CO.CODEMPRESA = @EMPRE AND MAX(FA.CODPAGANZAS)= CO.CODPAGANZAS GROUP BY CODPAGANZAS) AS VARCHAR(40))),'') AS COTIZACIONRECIBO   " & _
              " FROM FACTURAPAGOAFECTADA FA   " & _
              " WHERE FA.CODPAGANZAS  = @CODPAGANZAS   " & _
              " GROUP BY CODPAGANZAS, CODCOMPRA, NUMEROCUOTA "
        cmd = New SqlCommand(sql, cnn)
        dr = cmd.ExecuteReader(CommandBehavior.CloseConnection)
        Return dr
    End Function


    ''' <summary>
    ''' Returns the retention documents linked to a payment through COBRORETEN, with the currency
    ''' and payment type recorded on the link. Only the retention's company is filtered.
    ''' </summary>
    Public Function DsRecorrerCodigoReten(ByVal CODPAGANZAS As Long, ByVal empcodigo As Long) As DataSet
        cnn = New SqlConnection
        Dim objServicio As New BD.ABD
        cnn = objServicio.Abrir
        da = New SqlDataAdapter
        sql = ""
        sql = "SELECT CRT.CODCOMPRARETEN, CRT.FECHA, CRT.CONCEPTO, CRT.VALORRENTA, CRT.VALORRENTA2, CRT.VALORIVA, CRT.MONTO, CRT.BASE, CRT.IMPORTE, CRT.RESPONSABLE, CRT.RUCCI, CRT.NUMCOMPRARETEN, " & _
              "CR.CODMONEDA, CR.CODTIPOPAGO FROM COBRORETENCION CRT, COBRORETEN CR WHERE CRT.CODCOMPRARETEN = CR.CODCOMPRARETEN AND CR.CODPAGANZAS = " & CODPAGANZAS & " AND CRT.CODEMPRESA = " & empcodigo & " "
        da = New SqlDataAdapter(sql, cnn)
        ds = New DataSet
        da.Fill(ds)
        cnn.Close()
        objServicio.Cerrar(cnn)
        Return ds
    End Function

    ''' <summary>
    ''' Returns the retention-type lines of one retention document with the type's number and
    ''' description. Lines whose type has no TIPORETENCION row are dropped by the join.
    ''' </summary>
    Public Function DsRecorrerRetencion(ByVal codcomprareten As Long, ByVal empcodigo As Long) As DataSet
        cnn = New SqlConnection
        Dim objServicio As New BD.ABD
        cnn = objServicio.Abrir
        da = New SqlDataAdapter
        da = New SqlDataAdapter("SELECT CTR.CODCOMPRARETEN, CTR.CODTIPORETEN, " & _
                                "RTRIM(TR.NUMTIPORETEN) AS NUMTIPORETEN, RTRIM(TR.DESTIPORETEN) AS DESTIPORETEN, CTR.IMPORTE, " & _
                                "CTR.PORCENTAJE FROM COBROTIPORETEN CTR, TIPORETENCION TR WHERE CTR.CODEMPRESA = " & empcodigo & " " & _
                                "AND CTR.CODCOMPRARETEN = " & codcomprareten & " AND CTR.CODTIPORETEN = TR.CODTIPORETEN ", cnn)
        ds = New DataSet
        da.Fill(ds)
        cnn.Close()
        objServicio.Cerrar(cnn)
        Return ds
    End Function

    ''' <summary>
    ''' Returns the cheques issued for a payment with bank and currency texts, renaming NUMEROCHEQUE
    ''' to NUMCHEQUE. BANCO and MONEDA are joined in the WHERE clause, so a cheque without a
    ''' matching bank or currency is not returned.
    ''' </summary>
    Public Function DsCargarCheque(ByVal CODPAGANZAS As Long, ByVal codmoneda As Long, ByVal CODTIPOPAGO As Long, ByVal empcodigo As Long) As DataSet
        cnn = New SqlConnection
        Dim objServicio As New BD.ABD
        cnn = objServicio.Abrir
        da = New SqlDataAdapter
        da = New SqlDataAdapter("SELECT CH.NUMEROCHEQUE AS NUMCHEQUE, CH.CODBANCO, RTRIM(BA.NUMBANCO) AS NUMBANCO, " & _
                                "RTRIM(BA.DESBANCO) AS DESBANCO, CH.CODMONEDA, RTRIM(MO.NUMMONEDA) AS NUMMONEDA, " & _
                                "RTRIM(MO.DESMONEDA) AS DESMONEDA, CH.FECHAVCTO, CH.IMPORTE, CH.COTIZACION1, " & _
                                "CH.COTIZACION2, CH.BENEFICIARIO, CH.CODTIPOPAGO FROM CHEQUEEMITIDO CH, BANCO BA, " & _
                                "MONEDA MO WHERE CH.CODEMPRESA = " & empcodigo & " AND CH.CODPAGANZAS = " & CODPAGANZAS & " AND CH.CODBANCO = BA.CODBANCO AND CH.CODMONEDA = MO.CODMONEDA ", cnn)
        ds = New DataSet
        da.Fill(ds)
        cnn.Close()
        objServicio.Cerrar(cnn)
        Return ds
    End Function

    'recorrer descripcion de la factura a pagar
    Public Function Ventas_Debitos(ByVal CODCOMPRA As Long, ByVal CodigoEmpresa As Integer, Optional ByVal Cuota As String = "") As DataSet
        ' Returns a purchase's installments that still owe money, with currency and supplier
        ' texts. CANTIDADCUOTA is the highest installment number of the purchase, settled ones
        ' included. Cuota is appended as-is after the purchase condition, so it is either empty or
        ' a complete clause starting with AND, such as " AND FC.NUMEROCUOTA = 2".
        cnn = New SqlConnection
        cnn = ser.Abrir
        da = New SqlDataAdapter
        sql = ""
        sql = " Declare @empre numeric(5), @CODCOMPRA numeric(18) " & _
        " Set @empre    =   " & CodigoEmpresa & " " & _
        " set @CODCOMPRA =  " & CODCOMPRA & " " & _
        " select  C.CODCOMPRA, C.CODPROVEEDOR, C.codmoneda, C.cotizacion1, C.cotizacion2,C.CODCOMPROBANTE, RTRIM(C.NUMCOMPRA) AS NUMCOMPRA,  " & _
        " isnull(rtrim(cast((SELECT RTRIM(M.NUMMONEDA) AS NUMMONEDA FROM MONEDA M WHERE C.CODMONEDA = M.CODMONEDA AND M.CODEMPRESA = @EMPRE) AS VARCHAR(40))),'') AS NUMMONEDA,   " & _
        " isnull(rtrim(cast((SELECT RTRIM(M.DESMONEDA) AS DESMONEDA FROM MONEDA M WHERE C.CODMONEDA = M.CODMONEDA AND M.CODEMPRESA = @EMPRE) AS VARCHAR(40))),'') AS DESMONEDA,   " & _
        " isnull(rtrim(cast((SELECT RTRIM(P.NUMPROVEEDOR) AS NUMPROVEEDOR FROM PROVEEDOR P WHERE P.CODPROVEEDOR = C.CODPROVEEDOR AND C.CODEMPRESA = @EMPRE) AS VARCHAR(40))),'') AS NUMPROVEEDOR,   " & _
        " isnull(rtrim(cast((SELECT RTRIM(RTRIM(P.APELLIDO)+', '+ RTRIM(P.NOMBRE)) AS NOMBREPROVEEDOR FROM PROVEEDOR P WHERE P.CODPROVEEDOR = C.CODPROVEEDOR AND C.CODEMPRESA = @EMPRE) AS VARCHAR(40))),'') AS NOMBREPROVEEDOR,   " & _
        " FC.CODCOMPRA AS CODDEBITO,  " & _
        " FC.SALDOCUOTA AS SALDO,  " & _
        " FC.IMPORTECUOTA AS IMPORTE,  " & _
        " FC.NUMEROCUOTA AS CUOTACONSALDO,   " & _
        " isnull((SELECT MAX(FC.NUMEROCUOTA) AS CANTIDADCUOTA FROM FACTURAPAGAR FC WHERE C.CODCOMPRA = FC.CODCOMPRA AND FC.CODEMPRESA = @EMPRE),0) AS CANTIDADCUOTA    " & _
        " FROM COMPRAS C, FACTURAPAGAR FC  " & _
        " WHERE C.CODCOMPRA = @CODCOMPRA AND C.CODEMPRESA = @EMPRE AND FC.CODCOMPRA = C.CODCOMPRA " & Cuota & " " & _
        " AND FC.SALDOCUOTA > 0 "


        da = New SqlDataAdapter(sql, cnn)
        ds = New DataSet
        da.Fill(ds)
        cnn.Close()
        ser.Cerrar(cnn)
        Return ds
    End Function

    'recorrer Cuotas
    Public Function Ventas_Debitos_Cuotas(ByVal CODCOMPRA As String, ByVal CodigoEmpresa As Integer) As DataSet
        ' CODCOMPRA is a filter pasted inside parentheses, not a single code. For example,
        ' "FC.CODCOMPRA = 10 OR FC.CODCOMPRA = 12" lists the installments of both purchases
        ' ordered by purchase, settled ones included. When the purchase row is missing, the rates
        ' default to 1, the currency to 0 and SALDOMONEDAPRINCIPAL to 1.
        cnn = New SqlConnection
        cnn = ser.Abrir
        sql = ""
        sql = " Declare @empre numeric(5) " & _
        " Set @empre    =  " & CodigoEmpresa & "   " & _
        " select FC.CODCOMPRA, FC.NUMEROCUOTA, " & _
        "        FC.IMPORTECUOTA, FC.SALDOCUOTA, CONVERT(VARCHAR(10),FC.FECHAVCTO,103) AS FECHAVCTO," & _
        "  ISNULL((SELECT (V.NUMCOMPRA) AS NUMCOMPRA FROM COMPRAS V WHERE V.CODCOMPRA = FC.CODCOMPRA AND V.CODEMPRESA = @EMPRE),0)AS NUMCOMPRA, " & _
        " ISNULL((SELECT (V.FECHACOMPRA) AS FECHACOMPRA FROM COMPRAS V WHERE V.CODCOMPRA = FC.CODCOMPRA AND V.CODEMPRESA = @EMPRE),'')AS FECHAMOV, " & _
        " ISNULL((SELECT (V.COTIZACION1) AS COTIZACION1 FROM COMPRAS V WHERE V.CODCOMPRA = FC.CODCOMPRA AND V.CODEMPRESA = @EMPRE),1)AS COTIZACION1, " & _
        " ISNULL((SELECT (V.COTIZACION2) AS COTIZACION1 FROM COMPRAS V WHERE V.CODCOMPRA = FC.CODCOMPRA AND V.CODEMPRESA = @EMPRE),1)AS COTIZACION2, " & _
        " ISNULL((SELECT (V.CODMONEDA) AS CODMONEDA FROM COMPRAS V WHERE V.CODCOMPRA = FC.CODCOMPRA AND V.CODEMPRESA = @EMPRE),0)AS CODMONEDA, " & _
        " ISNULL((SELECT (V.COTIZACION1*FC.SALDOCUOTA) AS SALDOCUOTAMONEDAPRIN FROM COMPRAS V WHERE V.CODCOMPRA = FC.CODCOMPRA AND V.CODEMPRESA = @EMPRE),1) AS  SALDOMONEDAPRINCIPAL  " & _
        " from FACTURAPAGAR FC   " & _
        " WHERE FC.CODEMPRESA = @EMPRE  AND ( " & CODCOMPRA & ") ORDER BY FC.CODCOMPRA "

        da = New SqlDataAdapter(sql, cnn)
        ds = New DataSet
        da.Fill(ds)
        cnn.Close()
        ser.Cerrar(cnn)
        Return ds
    End Function

    'RECORRIENDO LOS DEBITOS PARA MOSTRAR COMO FACTURA A PAGAR
    Public Function Debitos_Proveedor(ByVal CodProveedor As Long, ByVal CodEmpresa As Long, ByVal MonedaRecibo As Long) As SqlDataReader
        ' Returns a supplier's installments with a non-zero balance, only for purchases in the
        ' given receipt currency, ordered by due date. The constant 'D' marks each row as a debit.
        ' SALDOMONEDAPRINCIPAL is the balance times the purchase rate, so 50 at 7000 gives 350000.
        ' The reader closes its connection when it is closed.
        cnn = New SqlConnection
        cnn = ser.Abrir
        sql = " "
        ' FECHA keeps the due date as DATETIME, so ORDER BY sorts chronologically rather than by
        ' the dd/mm/yyyy text returned in FECHAVCTO.
        sql = "DECLARE @EMPRE NUMERIC(9), @CODPROVEEDOR  NUMERIC(18) " & _
              " SET @EMPRE = " & CodEmpresa & "  " & _
              " SET @CODPROVEEDOR = " & CodProveedor & "  " & _
              " select 'D' as DEBITO, FA.CODCOMPRA, FA.IMPORTECUOTA, FA.SALDOCUOTA, C.CODMONEDA, " & _
              "C.COTIZACION1, C.COTIZACION2, C.CODPROVEEDOR, CONVERT(VARCHAR(10),C.FECHACOMPRA,103) AS FECHACOMPRA, " & _
              "CONVERT(VARCHAR(10),FA.FECHAVCTO,103) AS FECHAVCTO, CONVERT(DATETIME, FA.FECHAVCTO, 103) AS FECHA, " & _
              "FA.NUMEROCUOTA, C.NUMCOMPRA, C.CODCOMPROBANTE,CONVERT(VARCHAR(10),C.FECHACOMPRA,103) AS FECHAEMISION, " & _
              "CONVERT(VARCHAR(10),FA.FECHAVCTO,103) AS FECHAVENCIMIENTO, ISNULL(FA.SALDOCUOTA*C.COTIZACION1,0) AS SALDOMONEDAPRINCIPAL, " & _
              "isnull(rtrim(cast((SELECT RTRIM(M.NUMMONEDA) AS NUMMONEDA FROM MONEDA M WHERE C.CODMONEDA = M.CODMONEDA AND M.CODEMPRESA = @EMPRE) AS VARCHAR(40))),'') AS NUMMONEDA, " & _
              "isnull(rtrim(cast((SELECT RTRIM(M.DESMONEDA) AS DESMONEDA FROM MONEDA M WHERE C.CODMONEDA = M.CODMONEDA AND M.CODEMPRESA = @EMPRE) AS VARCHAR(40))),'') AS DESMONEDA, " & _
              "isnull(rtrim(cast((SELECT RTRIM(T.NUMTIPOCOMPRO) AS NUMTIPOCOMPRO FROM TIPOCOMPROBANTE T WHERE C.CODCOMPROBANTE = T.CODCOMPROBANTE AND T.CODEMPRESA = @EMPRE) AS VARCHAR(40))),'') AS NUMTIPOCOMPRO, " & _
              "isnull(rtrim(cast((SELECT RTRIM(T.DESCOMPROBANTE) AS DESCOMPROBANTE FROM TIPOCOMPROBANTE T WHERE C.CODCOMPROBANTE = T.CODCOMPROBANTE AND T.CODEMPRESA = @EMPRE) AS VARCHAR(40))),'') AS DESCOMPROBANTE " & _
              " FROM FACTURAPAGAR FA, COMPRAS C " & _
              " WHERE FA.CODCOMPRA = C.CODCOMPRA " & _
              " AND FA.SALDOCUOTA <> 0 " & _
              " AND C.CODMONEDA = " & MonedaRecibo & " " & _
              " AND C.CODPROVEEDOR = @CODPROVEEDOR AND C.CODEMPRESA = @EMPRE " & _
              " ORDER BY FECHA"


        cmd = New SqlCommand(sql, cnn)
        dr = cmd.ExecuteReader(CommandBehavior.CloseConnection)
        Return dr
    End Function

    'recorrer las facturas  ingresada en la recibo para aplicarse
    Public Function ReciboAplicado_Facturas(ByVal CodPaganza As Long, ByVal CodEmpresa As Long) As SqlDataReader
        ' Works like Paganzas_FacturaAfectada, but lists only allocations that have an
        ' APLICACIONRECIBOPAGO row, grouped per application, purchase and installment. CODAPLICADA
        ' is the application code of each group. The separate CODAPLICACION column is the highest
        ' application code of the whole payment, not of the group.
        cnn = New SqlConnection
        cnn = ser.Abrir

        sql = " "
        ' The WHERE fixes the payment code, so MAX(FA.CODPAGANZAS) in each lookup is just that
        ' payment even though it is not a grouping column.
        sql = "DECLARE @EMPRE NUMERIC(9), @CODCOBRANZA  NUMERIC(18) " & _
              "SET @EMPRE = " & CodEmpresa & " " & _
              "SET @CODCOBRANZA = " & CodPaganza & " " & _
              " SELECT ISNULL(MAX(FA.CODPAGOAFECTADA),0) AS CODAFECTADA, ISNULL(MAX(FA.CODPAGANZAS),0) AS CODCOBRANZA," & _
              "ISNULL(MAX(FA.CODMONEDA),0) AS CODMONEDA, ISNULL(MAX(FA.CODTIPOPAGO),0) AS CODFORCOBRO, " & _
              "ISNULL(MAX(FA.NUMEROCUOTA),0) AS CODNUMEROCUOTA, ISNULL(MAX(FA.CODCOMPRA),0) AS CODVENTA, " & _
              "ISNULL(SUM(FA.IMPORTE),0) AS IMPORTEDEBITO, ISNULL(MAX(AP.CODAPLICACION),0) AS CODAPLICADA," & _
              "isnull(rtrim(cast((SELECT RTRIM(T.NUMTIPOCOMPRO) AS NUMTIPOCOMPRO FROM TIPOCOMPROBANTE T, COMPRAS V WHERE V.CODCOMPROBANTE = T.CODCOMPROBANTE AND T.CODEMPRESA = @EMPRE AND MAX(FA.CODCOMPRA)= V.CODCOMPRA) AS VARCHAR(40))),'') AS NUMTIPOCOMPRO, " & _
              "isnull(rtrim(cast((SELECT RTRIM(T.DESCOMPROBANTE) AS DESCOMPROBANTE FROM TIPOCOMPROBANTE T, COMPRAS V WHERE V.CODCOMPROBANTE = T.CODCOMPROBANTE AND T.CODEMPRESA = @EMPRE AND MAX(FA.CODCOMPRA)= V.CODCOMPRA) AS VARCHAR(40))),'') AS DESCOMPROBANTE," & _
              "isnull(rtrim(cast((SELECT V.NUMCOMPRA  FROM COMPRAS V WHERE V.CODEMPRESA = @EMPRE AND MAX(FA.CODCOMPRA)= V.CODCOMPRA) AS VARCHAR(40))),'') AS NUMVENTA, " & _
              "isnull(rtrim(cast((SELECT V.COTIZACION1  FROM COMPRAS V WHERE V.CODEMPRESA = @EMPRE AND MAX(FA.CODCOMPRA)= V.CODCOMPRA) AS VARCHAR(40))),'') AS COTIZACION1DEBITO, " & _
              "isnull(rtrim(cast((SELECT V.COTIZACION2  FROM COMPRAS V WHERE V.CODEMPRESA = @EMPRE AND MAX(FA.CODCOMPRA)= V.CODCOMPRA) AS VARCHAR(40))),'') AS COTIZACION2DEBITO, " & _
              "isnull(rtrim(cast((SELECT V.CODMONEDA  FROM COMPRAS V WHERE V.CODEMPRESA = @EMPRE AND MAX(FA.CODCOMPRA)= V.CODCOMPRA) AS VARCHAR(40))),'') AS CODMONEDA," & _
              "isnull(rtrim(cast((SELECT V.CODMONEDA  FROM COMPRAS V WHERE V.CODEMPRESA = @EMPRE AND MAX(FA.CODCOMPRA)= V.CODCOMPRA) AS VARCHAR(40))),'') AS CODMONEDADEBITO," & _
              "isnull(rtrim(cast((SELECT RTRIM(M.NUMMONEDA) AS NUMMONEDA FROM MONEDA M, COMPRAS V WHERE V.CODMONEDA = M.CODMONEDA AND M.CODEMPRESA = @EMPRE AND MAX(FA.CODCOMPRA)= V.CODCOMPRA) AS VARCHAR(40))),'') AS NUMMONEDADEB, " & _
              "isnull(rtrim(cast((SELECT RTRIM(M.DESMONEDA) AS DESMONEDA FROM MONEDA M, COMPRAS V WHERE V.CODMONEDA = M.CODMONEDA AND M.CODEMPRESA = @EMPRE AND MAX(FA.CODCOMPRA)= V.CODCOMPRA) AS VARCHAR(40))),'') AS DESMONEDADEB, " & _
              "isnull(rtrim(cast((SELECT MAX(CO.CODMONEDA) AS MONEDARECIBO FROM PAGANZAS CO WHERE CO.CODEMPRESA = @EMPRE AND MAX(FA.CODPAGANZAS)= CO.CODPAGANZAS GROUP BY CODPAGANZAS) AS VARCHAR(40))),'') AS CODMONEDARECIBO," & _
              "isnull(rtrim(cast((SELECT MAX(CO.COTIZACION1MR) AS COTIZACIONRECIBO FROM PAGANZAS CO WHERE CO.CODEMPRESA = @EMPRE AND MAX(FA.CODPAGANZAS)= CO.CODPAGANZAS GROUP BY CODPAGANZAS) AS VARCHAR(40))),'') AS COTIZACIONRECIBO, " & _
              "isnull(rtrim(cast((SELECT MAX(AP.CODAPLICACION) AS CODAPLICACION FROM APLICACIONRECIBOPAGO AP WHERE AP.CODEMPRESA = @EMPRE AND MAX(FA.CODPAGANZAS)= AP.CODPAGANZAS GROUP BY CODPAGANZAS) AS NUMERIC(9))),0) AS CODAPLICACION " & _
              "FROM FACTURAPAGOAFECTADA FA, APLICACIONRECIBOPAGO AP WHERE FA.CODPAGOAFECTADA = AP.CODPAGOAFECTADA AND FA.CODPAGANZAS  = @CODCOBRANZA AND FA.CODEMPRESA = @EMPRE GROUP BY AP.CODAPLICACION, FA.CODCOMPRA, FA.NUMEROCUOTA "

        cmd = New SqlCommand(sql, cnn)
        dr = cmd.ExecuteReader(CommandBehavior.CloseConnection)
        Return dr
    End Function


    ''' <summary>
    ''' Records a new payment like Insertar and also stores IMPORTERECIBO, SALDORECIBO and
    ''' FECHAPROCESO. Allocation works differently: it runs once, after all form rows. The amount
    ''' for each installment comes from DetFactura's impRecibo column, in the installment's own
    ''' currency, and the walk stops at the first row whose impRecibo is not positive. Allocations
    ''' carry the currency and payment type of the last form row. Cheques follow, then an ACTIVO
    ''' audit entry, all in one transaction. Returns the code, or 0.
    ''' </summary>
    Function Insertar_Recibo(ByVal CodUsuario As Long, ByVal CodSucursal As Long, ByVal CodEmpresa As Long, ByVal CodComprobante As Long, ByVal NumComprobante As String, ByVal TipoPago As String, ByVal FECHAPAGO As String, ByVal TotalDescuento As String, ByVal CodMoneda As Long, ByVal Cotizacion1MR As String, ByVal Cotizacion2MR As String, ByVal CodProveedor As Long, ByVal detFormaPago As DataTable, ByVal DetFactura As DataTable, ByVal DetCheque As DataTable, ByVal canDecimalRecibo As Integer, ByVal Vuelto As String, ByVal ImporteRecibo As String) As Long
        cnn = New SqlConnection
        Dim miComando As SqlCommand
        Dim miTrans As SqlTransaction
        Dim codigo As Long
        Dim impafecta, impRecibo As Decimal
        cnn = ser.Abrir
        miComando = cnn.CreateCommand
        miTrans = cnn.BeginTransaction(IsolationLevel.ReadCommitted, "GeneraPago")
        miComando.Connection = cnn
        miComando.Transaction = miTrans
        codigo = sentfuncion.Maximo("CODPAGANZAS", "PAGANZAS") + 1
        Dim CantidadDecimaMON As Integer
        Dim CODMON As Long
        Dim Cuota2 As Long
        Dim saldofc, cot, desafe As Decimal
        Dim CodigoPago As Long
        Dim moneda, contI As Integer
        Dim existe As Integer
        Dim k, afectado As Integer
        Dim co1, importedebito As Decimal
        Dim codpagoafectada As Long
        Dim deci, CantidadDecimal, cantidadelemento, j As Integer
        Dim varMonto As String
        Dim cotizacion1 As String
        Dim cotizacion2 As String
        Dim varImporte As String
        If codigo = 0 Then
            codigo = 1
        End If
        Try
            'agregando  Encabezado 
            impRecibo = ImporteRecibo
            cantidadelemento = 0
            deci = 0
            j = 0
            ' TipoPago is text compared with the number 0. When it equals zero, SALDORECIBO starts
            ' at the whole receipt amount; otherwise it starts at 0. Example: TipoPago "0" with
            ' ImporteRecibo "500" stores SALDORECIBO 500.
            If TipoPago = 0 Then
                varMonto = ImporteRecibo
            Else
                varMonto = 0
            End If

            If detFormaPago.Rows.Count > 0 Then
                For contI = 0 To detFormaPago.Rows.Count - 1

                    varImporte = detFormaPago.Rows(contI)("importe")

                    moneda = detFormaPago.Rows(contI)("CodMoneda")
                    sql = "select isnull(CODPAGANZAS,0) as existe from PAGANZAS where CODPAGANZAS = " & codigo & " and MON_CODMONEDA = " & detFormaPago.Rows(contI)("CodMoneda") & " and CODTIPOPAGO = " & detFormaPago.Rows(contI)("CodTipoPago") & " AND CODEMPRESA = " & CodEmpresa & ""

                    miComando.CommandText = sql
                    dr = miComando.ExecuteReader
                    existe = 0
                    Try
                        dr.Read()

                        If dr("existe") = 0 Then
                            existe = 0
                        Else
                            existe = 1
                        End If

                    Catch

                    Finally

                        dr.Close()
                    End Try
                    ' CodigoPago and moneda keep the last form row's values after this loop, and
                    ' the allocation rows below use those values.
                    CodigoPago = detFormaPago.Rows(contI)("CodTipoPago")
                    varImporte = varImporte.Replace(".", "")
                    varImporte = varImporte.Replace(",", ".")
                    cotizacion1 = detFormaPago.Rows(contI)("cotizacion1")
                    cotizacion2 = detFormaPago.Rows(contI)("cotizacion2")
                    cotizacion1 = cotizacion1.Replace(".", "")
                    cotizacion1 = cotizacion1.Replace(",", ".")
                    cotizacion2 = cotizacion2.Replace(".", "")
                    cotizacion2 = cotizacion2.Replace(",", ".")
                    If existe = 0 Then
                        sql = ""
                        ' Besides Insertar's columns, each header row records the receipt totals
                        ' and reuses @FECHAPAGO as FECHAPROCESO. The same SALDORECIBO goes on
                        ' every row of the code.
                        sql = "INSERT INTO PAGANZAS(CODPAGANZAS, CODUSUARIO, CODEMPRESA, CODTIPOPAGO, CODPROVEEDOR, MON_CODMONEDA, " & _
                        "CODSUCURSAL, CODMONEDA, CODCOMPROBANTE, NUMCOMPROBANTE,  TOTALDESCUENTO, TIPPAGO, IMPORTE, SALDO, " & _
                        "FECHAPAGO, COTIZACION1, COTIZACION2, COTIZACION1MR, COTIZACION2MR,  FECGRA, VUELTOMR,IMPORTERECIBO, SALDORECIBO, FECHAPROCESO)VALUES(" & codigo & ", " & CodUsuario & ", " & CodEmpresa & ", " & detFormaPago.Rows(contI)("CodTipoPago") & ", " & CodProveedor & ", " & detFormaPago.Rows(contI)("CODMONEDA") & ", " & _
                                            " " & CodSucursal & ", " & CodMoneda & ", " & CodComprobante & ", @NUMCOMPROBANTE, @TOTALDESCUENTO, @TIPPAGO, " & _
                                            varImporte & ", " & varImporte & ", @FECHAPAGO, " & "  " & cotizacion1 & ", " & cotizacion2 & ", " & _
                                            "@COTIZACION1MR, @COTIZACION2MR, " & " GETDATE(), @VUELTOMR, @IMPORTERECIBO, @SALDORECIBO, @FECHAPAGO)"

                        miComando.CommandText = sql
                        miComando.Parameters.AddWithValue("@NUMCOMPROBANTE", If(NumComprobante, ""))
                        miComando.Parameters.AddWithValue("@TOTALDESCUENTO", If(TotalDescuento, ""))
                        miComando.Parameters.AddWithValue("@TIPPAGO", If(TipoPago, ""))
                        miComando.Parameters.AddWithValue("@FECHAPAGO", If(FECHAPAGO, ""))
                        miComando.Parameters.AddWithValue("@COTIZACION1MR", If(Cotizacion1MR, ""))
                        miComando.Parameters.AddWithValue("@COTIZACION2MR", If(Cotizacion2MR, ""))
                        miComando.Parameters.AddWithValue("@VUELTOMR", If(Vuelto, ""))
                        miComando.Parameters.AddWithValue("@IMPORTERECIBO", If(ImporteRecibo, ""))
                        miComando.Parameters.AddWithValue("@SALDORECIBO", If(varMonto, ""))
                        miComando.ExecuteNonQuery()
                        miComando.Parameters.Clear()

                    Else
                        sql = ""
                        ' A repeated currency and payment type adds only to IMPORTE and SALDO. The
                        ' receipt columns keep the values from the first insert.
                        sql = "UPDATE PAGANZAS SET IMPORTE = IMPORTE + " & varImporte & ", SALDO = SALDO + " & varImporte & " " & _
                             "WHERE CODPAGANZAS = " & codigo & " and MON_CODMONEDA = " & detFormaPago.Rows(contI)("CodMoneda") & " and CODTIPOPAGO = " & detFormaPago.Rows(contI)("CodTipoPago") & " AND CODEMPRESA = " & CodEmpresa & ""
                        miComando.CommandText = sql
                        miComando.ExecuteNonQuery()
                    End If

                    CantidadDecimal = detFormaPago.Rows(contI)("DecimalMonedaPrincipal")
                Next

                'SALDO FC POR CADA COBRANZA AGREGADA
                If DetFactura.Rows.Count > 0 Then
                    If deci <> 0 Then
                        If cantidadelemento > 0 Then
                            cantidadelemento = cantidadelemento - 1
                        End If
                    End If
                    For j = 0 To DetFactura.Rows.Count - 1
                        impRecibo = DetFactura.Rows(j)("impRecibo")
                        cantidadelemento = j


                        ' A row with nothing to apply ends the whole walk. Later rows are not
                        ' applied even if they carry amounts.
                        If impRecibo > 0 Then
                            deci = 0
                            'se asigna el cod moneda
                            CODMON = DetFactura.Rows(j)("CODMONEDA")
                            'se asigna la cotizacion 
                            co1 = DetFactura.Rows(j)("COTIZACIONDEBITO")
                            'se asigna el importe de cotizacion
                            importedebito = DetFactura.Rows(j)("Importe")
                            'se asignac impoafecta en la moneda principal
                            saldofc = DetFactura.Rows(j)("SALDOMONEDAPRINCIPAL")
                            'se asigna el codigo de la cuota
                            Cuota2 = DetFactura.Rows(j)("CUOTA")
                            'se busca la cotizacion 
                            cot = DetFactura.Rows(j)("CotizacionDia")
                            'se busca la cantidad de decimales
                            CantidadDecimaMON = DetFactura.Rows(j)("CantidadDecimales")

                            ' Installments with no remainder left are passed over without any
                            ' writes.
                            If importedebito > 0 Then

                                ' Example: Importe 100 with impRecibo 60 applies 60 and leaves 40
                                ' on the installment. With impRecibo 150 it applies 100. The other
                                ' 50 is not carried over, because impRecibo is reloaded from the
                                ' next row.
                                impafecta = importedebito

                                If impafecta > impRecibo Then

                                    impafecta = impRecibo
                                    impRecibo = 0

                                Else

                                    If impafecta <= impRecibo Then
                                        impRecibo = impRecibo - impafecta
                                        afectado = 1
                                    End If


                                End If

                                desafe = impafecta

                                If afectado = 1 Then
                                    If importedebito < desafe Then
                                        desafe = importedebito
                                        impafecta = importedebito
                                    End If
                                End If

                                Dim varImpafecta As String = impafecta
                                Dim varDesafe As String = desafe
                                varImpafecta = varImpafecta.Replace(".", "")
                                varImpafecta = varImpafecta.Replace(",", ".")
                                varDesafe = varDesafe.Replace(".", "")
                                varDesafe = varDesafe.Replace(",", ".")

                                sql = ""
                                sql = "SELECT MAX(CODPAGOAFECTADA)AS MAXAFECTADA FROM FACTURAPAGOAFECTADA "
                                miComando.CommandText = sql
                                dr = miComando.ExecuteReader
                                Try
                                    dr.Read()
                                    codpagoafectada = dr("MAXAFECTADA") + 1
                                Catch

                                Finally
                                    dr.Close()
                                    If codpagoafectada = 0 Then
                                        codpagoafectada = 1
                                    End If
                                End Try


                                'agrega AFECTADA 
                                sql = ""
                                ' Allocation row tagged with the last form row's payment type and
                                ' currency, holding the amount applied to this installment.
                                sql = "INSERT INTO FACTURAPAGOAFECTADA(CODPAGOAFECTADA, CODUSUARIO, CODEMPRESA, NUMEROCUOTA, CODCOMPRA, " & _
                                      "CODPAGANZAS, CODTIPOPAGO, CODMONEDA, IMPORTE, FECGRA) VALUES(" & codpagoafectada & ", " & CodUsuario & ", " & _
                                       "" & CodEmpresa & ", " & DetFactura.Rows(j)("Cuota") & ", " & DetFactura.Rows(j)("CodCompra") & " , " & codigo & ", " & " " & _
                                       "" & CodigoPago & ", " & moneda & ", " & varImpafecta & ", Getdate())"

                                miComando.CommandText = sql
                                miComando.ExecuteNonQuery()


                                sql = ""
                                sql = "UPDATE FACTURAPAGAR SET SALDOCUOTA = SALDOCUOTA- " & varDesafe & " WHERE CODCOMPRA = " & DetFactura.Rows(j)("CodCompra") & " AND NUMEROCUOTA = " & DetFactura.Rows(j)("Cuota") & ""
                                miComando.CommandText = sql
                                miComando.ExecuteNonQuery()

                                ' In-place reduction of the caller's DetFactura, matching the
                                ' SALDOCUOTA update just run.
                                DetFactura.Rows(j)("Importe") = DetFactura.Rows(j)("Importe") - desafe

                            End If
                        Else
                            deci = 1
                            Exit For
                        End If

                    Next

                End If

                'cargra el detalle de cheque
                If DetCheque.Rows.Count > 0 Then

                    For k = 0 To DetCheque.Rows.Count - 1

                        ' varMonto is reused for cheque amounts. The SALDORECIBO value it held was
                        ' already sent with each header insert.
                        varMonto = DetCheque.Rows(k)("importe")

                        varMonto = varMonto.Replace(".", "")
                        varMonto = varMonto.Replace(",", ".")
                        cotizacion1 = DetCheque.Rows(k)("cotizacion1")
                        cotizacion2 = DetCheque.Rows(k)("cotizacion2")
                        sql = ""
                        sql = "INSERT INTO CHEQUEEMITIDO(CODEMPRESA, NUMEROCHEQUE, CODUSUARIO, CODMONEDA, " & _
                      " CODSUCURSAL, CODPAGANZAS, PAG_CODMONEDA, CODTIPOPAGO, CODBANCO, " & _
                      " FECHAVCTO, IMPORTE, BENEFICIARIO, COTIZACION1, COTIZACION2, " & _
                      " FECGRA) " & _
                           " VALUES (" & CodEmpresa & ", @NUMEROCHEQUE," & CodUsuario & " , " & " " & CodMoneda & ", " & _
                           CodSucursal & ", " & codigo & ", " & DetCheque.Rows(k)("codmoneda") & " , " & _
                           " " & " " & DetCheque.Rows(k)("codTipoFP") & ", " & " " & DetCheque.Rows(k)("codbanco") & ", @VENCIMIENTO, " & _
                            varMonto & ", @BENEFICIARIO, @COTIZACION1, @COTIZACION2, " & _
                                   " GETDATE() )"
                        miComando.CommandText = sql
                        miComando.Parameters.AddWithValue("@NUMEROCHEQUE", DetCheque.Rows(k)("numerocheque"))
                        miComando.Parameters.AddWithValue("@VENCIMIENTO", DetCheque.Rows(k)("Vencimiento"))
                        miComando.Parameters.AddWithValue("@BENEFICIARIO", DetCheque.Rows(k)("Beneficiario"))
                        miComando.Parameters.AddWithValue("@COTIZACION1", If(sentfuncion2.Reemplazar(cotizacion1, ",", "."), ""))
                        miComando.Parameters.AddWithValue("@COTIZACION2", If(sentfuncion2.Reemplazar(cotizacion2, ",", "."), ""))
                        miComando.ExecuteNonQuery()
                        miComando.Parameters.Clear()


                    Next

                End If


            End If


            ' The audit text adds the receipt type to the supplier description and records
            ' ImporteRecibo as received. It is logged with state ACTIVO and type RECIBO on the
            ' transactional command.
            auditoria.InsertarMovimiento("Pagos a Proveedores", sentfuncion.Descripcion_Tabla("DESSUCURSAL", "SUCURSAL", "CODSUCURSAL", CodSucursal, CodEmpresa), sentfuncion.Descripcion_Tabla("DESCOMPROBANTE", "TIPOCOMPROBANTE", "CODCOMPROBANTE", CodComprobante, CodEmpresa) & " Proveedor = " & sentfuncion.Descripcion_Tabla("RTRIM(NOMBRE)+' '+RTRIM(APELLIDO)", "PROVEEDOR", "CODPROVEEDOR", CodProveedor, CodEmpresa) & " Tipo Recibo = " & TipoPago, NumComprobante, sentfuncion.Descripcion_Tabla("DESMONEDA", "MONEDA", "CODMONEDA", CodMoneda, CodEmpresa), Cotizacion1MR, Cotizacion2MR, FECHAPAGO, FECHAPAGO, "", ImporteRecibo, DetFactura.Rows.Count, eEstado.ACTIVO, eTipoRecibo.RECIBO, False, CodUsuario, CodEmpresa, miComando)
            miTrans.Commit()
            Return codigo
        Catch excepcion As Exception
            MsgBox(excepcion.Message)
            Try
                miTrans.Rollback("GeneraPago")
            Catch ex As SqlException ' ni idea que tipo de excepción puede dar aquíS
                If Not miTrans.Connection Is Nothing Then
                    MsgBox("Error" & vbCrLf & ex.Message)
                    Return 0
                End If
            End Try
            MsgBox("Error" & vbCrLf & excepcion.Message)
            Return 0
        Finally

            cnn.Close()
            ser.Cerrar(cnn)

        End Try
    End Function

    'funcion para modificar la aplicason de recibo
    Public Function Modificar_Recibo(ByVal CodCobranza As Long, _
                           ByVal CodUsuario As Long, _
                           ByVal CodSucursal As Long, _
                           ByVal CodEmpresa As Long, _
                           ByVal CodComprobante As Long, _
                           ByVal NumComprobante As String, _
                           ByVal TipoCobro As String, _
                           ByVal FechaCobro As String, _
                           ByVal TotalDescuento As Decimal, _
                           ByVal CodMonedaCobro As Long, _
                           ByVal Cotizacion1MR As String, _
                           ByVal Cotizacion2MR As String, _
                           ByVal CodCliente As Long, _
                           ByVal detFormaCobro As DataTable, _
                           ByVal DetFactura As DataTable, _
                           ByVal DetCheque As DataTable, _
                           ByVal DetTarjeta As DataTable, _
                           ByVal DetNCredito As DataTable, _
                           ByVal DetDefinido As DataTable, _
                           ByVal canDecimalRecibo As Integer, ByVal vuelto As String) As Boolean
        ' Applies a stored payment in two passes inside one transaction. First, each form row's
        ' main-currency balance SaldoFC is spent along DetFactura's Importe1 column, lowering
        ' PAGANZAS.SALDO for that currency and payment type. Then, from the Buscador label, each
        ' installment's impRecibo is applied against Importe. That lowers SALDORECIBO and
        ' SALDOCUOTA and adds FACTURAPAGOAFECTADA and APLICACIONRECIBOPAGO rows under one
        ' application code. The second pass uses the last form row's currency and payment type.
        ' Returns True or False.
        cnn = New SqlConnection
        Dim miComando As SqlCommand
        Dim varImporte, varDesafecta As String
        Dim contI As Integer
        Dim miTrans As SqlTransaction
        Dim codigo As Long
        Dim impafecta, desafecta As Decimal
        cnn = ser.Abrir
        miComando = cnn.CreateCommand
        miTrans = cnn.BeginTransaction(IsolationLevel.ReadCommitted, "GeneraCobro")
        miComando.Connection = cnn
        miComando.Transaction = miTrans
        ' Application code shared by every APLICACIONRECIBOPAGO row this call inserts.
        codigo = sentfuncion.Maximo("CODAPLICACION", "APLICACIONRECIBOPAGO") + 1
        Dim CantidadDecimaMON, varcantidaddecimales As Integer
        Dim cotizacionhoy1pag, cotizacionhoy2pag, cotizacionhoy1recibo, cotizacionhoy2recibo As String

        Dim CODMON, CodigoPago, codpagoafectada As Long
        Dim Cuota2 As Long
        Dim saldofc, cot As Decimal
        Dim afe, desafe As Decimal
        Dim afectado, afectadoRecibo As Integer
        Dim moneda As Integer
        Dim cotizacion1pag, cotizacion2pag, co1, importedebito, debito As Decimal
        Dim deci, CantidadDecimal, cantidadelemento, j As Integer


        If codigo = 0 Then
            codigo = 1
        End If
        Try
            'agregando  Encabezado 
            cantidadelemento = 0
            deci = 0
            j = 0

            If detFormaCobro.Rows.Count > 0 Then
                For contI = 0 To detFormaCobro.Rows.Count - 1
                    varImporte = detFormaCobro.Rows(contI)("importe")
                    moneda = detFormaCobro.Rows(contI)("CodMoneda")
                    varImporte = varImporte.Replace(".", "")
                    varImporte = varImporte.Replace(",", ".")
                    CodigoPago = detFormaCobro.Rows(contI)("CodTipoCobro")
                    cotizacion1pag = detFormaCobro.Rows(contI)("cotizacion1")
                    cotizacion2pag = detFormaCobro.Rows(contI)("cotizacion2")
                    cotizacionhoy1pag = detFormaCobro.Rows(contI)("cotizacion1hoy")
                    cotizacionhoy2pag = detFormaCobro.Rows(contI)("cotizacion2hoy")
                    cotizacionhoy1recibo = detFormaCobro.Rows(contI)("cotizacion1recibohoy")
                    cotizacionhoy2recibo = detFormaCobro.Rows(contI)("cotizacion2recibohoy")
                    varcantidaddecimales = detFormaCobro.Rows(contI)("CantidadDecimales")
                    cotizacionhoy1pag = cotizacionhoy1pag.Replace(".", "")
                    cotizacionhoy1pag = cotizacionhoy1pag.Replace(",", ".")
                    cotizacionhoy2pag = cotizacionhoy2pag.Replace(".", "")
                    cotizacionhoy2pag = cotizacionhoy2pag.Replace(",", ".")
                    cotizacionhoy1recibo = cotizacionhoy1recibo.Replace(".", "")
                    cotizacionhoy1recibo = cotizacionhoy1recibo.Replace(",", ".")
                    cotizacionhoy2recibo = cotizacionhoy2recibo.Replace(".", "")
                    cotizacionhoy2recibo = cotizacionhoy2recibo.Replace(",", ".")
                    sql = ""

                    'SALDO FC POR CADA COBRANZA AGREGADA
                    If DetFactura.Rows.Count > 0 Then
                        ' First pass: only PAGANZAS.SALDO changes. No allocation or installment
                        ' rows are written in this loop.
                        saldofc = detFormaCobro.Rows(contI)("SaldoFC")
                        CantidadDecimal = detFormaCobro.Rows(contI)("DecimalMonedaPrincipal")

                        If deci <> 0 Then
                            If cantidadelemento > 0 Then
                                cantidadelemento = cantidadelemento - 1
                            End If
                        End If

                        ' When no installment is left to visit, the remaining form rows are
                        ' skipped and the second pass starts at Buscador.
                        If cantidadelemento = DetFactura.Rows.Count Then
                            GoTo Buscador
                        End If
                        For j = cantidadelemento To DetFactura.Rows.Count - 1
                            cantidadelemento = j
                            If saldofc > 0 Then
                                deci = 0

                                CODMON = DetFactura.Rows(j)("CODMONEDA")
                                co1 = DetFactura.Rows(j)("COTIZACIONDEBITO")
                                ' The first pass tracks remainders in Importe1, separate from the
                                ' Importe column the second pass uses, so the two passes do not
                                ' consume each other's figures.
                                importedebito = DetFactura.Rows(j)("Importe1")
                                impafecta = DetFactura.Rows(j)("SALDOMONEDAPRINCIPAL")
                                Cuota2 = DetFactura.Rows(j)("CUOTA")
                                cot = DetFactura.Rows(j)("CotizacionDia")
                                CantidadDecimaMON = DetFactura.Rows(j)("CantidadDecimales")

                                If importedebito > 0 Then
                                    debito = importedebito
                                    ' Example: Importe1 100 at rate 7000 with 2 decimals, SaldoFC
                                    ' 700000, and a form row at rate 1 with 0 decimals. debito
                                    ' 700000 uses up SaldoFC. afe 700000 comes off PAGANZAS.SALDO,
                                    ' and Importe1 drops by desafecta 100 to 0.
                                    debito = Math.Round(debito * co1, CantidadDecimaMON)
                                    If debito > saldofc Then
                                        debito = saldofc
                                        saldofc = 0

                                    Else
                                        If debito <= saldofc Then
                                            saldofc = saldofc - debito
                                            afectado = 1

                                        End If


                                    End If
                                    desafe = debito
                                    afe = Math.Round(debito / cotizacion1pag, varcantidaddecimales)

                                    desafecta = Math.Round(debito / co1, CantidadDecimaMON)

                                    ' Once afectado is 1, desafecta is clipped to the Importe1
                                    ' remainder whenever rounding lifts it above that remainder,
                                    ' so Importe1 ends at zero rather than below.
                                    If afectado = 1 Then
                                        If importedebito < desafecta Then
                                            desafecta = importedebito
                                        End If

                                    End If
                                    varImporte = afe
                                    varImporte = varImporte.Replace(".", "")
                                    varImporte = varImporte.Replace(",", ".")
                                    sql = ""
                                    sql = "UPDATE PAGANZAS SET SALDO = SALDO - " & varImporte & " " & _
                                          "WHERE CODPAGANZAS = " & CodCobranza & " and MON_CODMONEDA = " & detFormaCobro.Rows(contI)("CodMoneda") & " and CODTIPOPAGO = " & detFormaCobro.Rows(contI)("CodTipoCobro") & " AND CODEMPRESA = " & CodEmpresa & ""
                                    miComando.CommandText = sql
                                    miComando.ExecuteNonQuery()
                                    ' Importe1 shrinks by the installment-currency amount, so a
                                    ' form row resuming on this installment spends only what
                                    ' remains.
                                    DetFactura.Rows(j)("Importe1") = DetFactura.Rows(j)("Importe1") - desafecta

                                End If

                            Else
                                deci = 1
                                Exit For
                            End If
                        Next

                    End If


                Next
            End If

' The second pass runs whatever happened in the first, including when the GoTo skipped part of it.
Buscador:

            If DetFactura.Rows.Count > 0 Then
                If deci <> 0 Then
                    If cantidadelemento > 0 Then
                        cantidadelemento = cantidadelemento - 1
                    End If
                End If
                For j = 0 To DetFactura.Rows.Count - 1
                    ' impRecibo is the amount to apply to this installment in its own currency.
                    ' The walk stops at the first row where it is not positive.
                    saldofc = DetFactura.Rows(j)("impRecibo")

                    cantidadelemento = j

                    If saldofc > 0 Then
                        deci = 0

                        CODMON = DetFactura.Rows(j)("CODMONEDA")
                        co1 = DetFactura.Rows(j)("COTIZACIONDEBITO")
                        importedebito = DetFactura.Rows(j)("Importe")
                        impafecta = DetFactura.Rows(j)("SALDOMONEDAPRINCIPAL")
                        Cuota2 = DetFactura.Rows(j)("CUOTA")
                        cot = DetFactura.Rows(j)("CotizacionDia")
                        CantidadDecimaMON = DetFactura.Rows(j)("CantidadDecimales")

                        If importedebito > 0 Then

                            ' desafecta and afe come out equal: the installment remainder capped
                            ' by impRecibo. Example: Importe 100 with impRecibo 60 gives 60 for
                            ' SALDORECIBO, the allocation row, SALDOCUOTA, IMPMONPAGO and the
                            ' in-memory Importe, leaving 40.
                            desafecta = importedebito
                            If desafecta > saldofc Then
                                desafecta = saldofc
                                saldofc = 0
                            Else
                                If desafecta <= saldofc Then
                                    saldofc = saldofc - desafecta
                                    afectadoRecibo = 1
                                End If
                            End If

                            afe = desafecta
                            If afectadoRecibo = 1 Then
                                If importedebito < afe Then
                                    afe = importedebito
                                    desafecta = importedebito


                                End If

                            End If

                            varImporte = afe
                            varDesafecta = desafecta
                            varImporte = varImporte.Replace(".", "")
                            varImporte = varImporte.Replace(",", ".")
                            varDesafecta = varDesafecta.Replace(".", "")
                            varDesafecta = varDesafecta.Replace(",", ".")
                            sql = ""
                            ' The WHERE has no currency or payment-type key, so SALDORECIBO is
                            ' lowered on every PAGANZAS row of the payment.
                            sql = "UPDATE PAGANZAS SET SALDORECIBO = SALDORECIBO - " & varImporte & " WHERE CODPAGANZAS = " & CodCobranza & " AND CODEMPRESA = " & CodEmpresa & ""
                            miComando.CommandText = sql
                            miComando.ExecuteNonQuery()


                            'CODAFECTADA
                            sql = ""
                            sql = "SELECT MAX(CODPAGOAFECTADA)AS MAXAFECTADA FROM FACTURAPAGOAFECTADA"
                            miComando.CommandText = sql
                            dr = miComando.ExecuteReader
                            Try
                                dr.Read()
                                codpagoafectada = dr("MAXAFECTADA") + 1
                            Catch

                            Finally
                                dr.Close()
                                If codpagoafectada = 0 Then
                                    codpagoafectada = 1
                                End If
                            End Try

                            'agrega AFECTADA 
                            sql = ""
                            sql = "INSERT INTO FACTURAPAGOAFECTADA(CODPAGOAFECTADA, CODPAGANZAS, CODCOMPRA, NUMEROCUOTA, CODMONEDA, CODTIPOPAGO, IMPORTE, CODUSUARIO, CODEMPRESA, FECGRA) " & _
                                  "VALUES(" & codpagoafectada & ", " & CodCobranza & ", " & DetFactura.Rows(j)("Codventa") & ", " & _
                                   "" & DetFactura.Rows(j)("Cuota") & ", " & "" & "" & moneda & ", " & "" & "" & CodigoPago & ", " & _
                                   "" & varDesafecta & ", " & CodUsuario & ", " & CodEmpresa & ", Getdate())"
                            miComando.CommandText = sql
                            miComando.ExecuteNonQuery()

                            sql = ""
                            sql = "UPDATE FACTURAPAGAR SET SALDOCUOTA = SALDOCUOTA- " & varImporte & " WHERE CODCOMPRA = " & DetFactura.Rows(j)("Codventa") & " AND NUMEROCUOTA = " & DetFactura.Rows(j)("Cuota") & ""
                            miComando.CommandText = sql
                            miComando.ExecuteNonQuery()

                            'agrega aplicacion
                            sql = ""
                            ' IMPMONPAGO here is the installment-currency amount. COTIZACION1/2
                            ' and COTIZACION1REC/2REC come from the last form row's today rates.
                            sql = "INSERT INTO APLICACIONRECIBOPAGO(CODAPLICACION, CODPAGOAFECTADA, CODPAGANZAS, CODMONEDA, CODTIPOPAGO, " & _
                                  "FECHAAPLICACION, TIPOAFECTADO, COTIZACION1, COTIZACION2, CODUSUARIO, CODEMPRESA, " & _
                                  "COTIZACION1REC, COTIZACION2REC, CODCOMPRA, NUMEROCUOTA, IMPMONPAGO) " & _
                                  "VALUES(" & codigo & ", " & codpagoafectada & "," & CodCobranza & ", " & "" & "" & moneda & ", " & "" & "" & CodigoPago & ", @FECHAAPLICACION, " & DetFactura.Rows(j)("CodPagare") & ", " & "" & "" & cotizacionhoy1pag & ", " & cotizacionhoy2pag & ", " & CodUsuario & ", " & CodEmpresa & ",  " & cotizacionhoy1recibo & ", " & cotizacionhoy2recibo & ", " & DetFactura.Rows(j)("Codventa") & ", " & DetFactura.Rows(j)("Cuota") & ", " & varDesafecta & ")"
                            miComando.CommandText = sql
                            miComando.Parameters.AddWithValue("@FECHAAPLICACION", If(FechaCobro, ""))
                            miComando.ExecuteNonQuery()
                            miComando.Parameters.Clear()

                            ' Keeps the caller's Importe at the unpaid remainder after this
                            ' application.
                            DetFactura.Rows(j)("Importe") = DetFactura.Rows(j)("Importe") - afe

                        End If
                    Else
                        deci = 1
                        Exit For
                    End If


                Next
            End If

            ' Logged as ACTIVO with type RECIBO through the transactional command, using
            ' CodCliente for the PROVEEDOR lookup.
            auditoria.InsertarMovimiento("Aplicación de Pago Avance", sentfuncion.Descripcion_Tabla("DESSUCURSAL", "SUCURSAL", "CODSUCURSAL", CodSucursal, CodEmpresa), sentfuncion.Descripcion_Tabla("DESCOMPROBANTE", "TIPOCOMPROBANTE", "CODCOMPROBANTE", CodComprobante, CodEmpresa) & " Proveedor = " & sentfuncion.Descripcion_Tabla("RTRIM(NOMBRE)+' '+RTRIM(APELLIDO)", "PROVEEDOR", "CODPROVEEDOR", CodCliente, CodEmpresa), NumComprobante, sentfuncion.Descripcion_Tabla("DESMONEDA", "MONEDA", "CODMONEDA", CodMonedaCobro, CodEmpresa), Cotizacion1MR, Cotizacion2MR, FechaCobro, FechaCobro, "", "", DetFactura.Rows.Count, eEstado.ACTIVO, eTipoRecibo.RECIBO, False, CodUsuario, CodEmpresa, miComando)
            miTrans.Commit()

            Return True

        Catch excepcion As Exception

            Try
                miTrans.Rollback("GeneraCobro")
            Catch ex As SqlException ' ni idea que tipo de excepción puede dar aquíS
                If Not miTrans.Connection Is Nothing Then
                    MsgBox("Error" & vbCrLf & ex.Message)
                    Return False
                End If
            End Try
            MsgBox("Error" & vbCrLf & excepcion.Message)
            Return False

        Finally

            cnn.Close()
            ser.Cerrar(cnn)

        End Try
    End Function

    'Recorriendo las facturas afectadas de una Orden de Pago (Antes recorriamos los Debitox)
    Public Function DsRecorrerFacturasAfectadasDeOP(ByVal codBanco As Long, ByVal numBoleta As String, ByVal codEmpresa As Long) As DataTable
        ' For one bank deposit, identified by bank and NUMBOLETA in DEBITOS, returns one row per
        ' payment order. Each row shows the purchase paid, its oldest installment still owing
        ' money, and DIFPAGOCUOTA, the order's payment amount minus that installment's balance.
        ' IMPORTEPAGO falls back to IMPORTE when null: IMPORTE 500 with an oldest open balance of
        ' 300 gives DIFPAGOCUOTA 200. With no open installment, the balance counts as 0. Errors
        ' are shown and the shared table is still returned.
        dtFacAfectadas.Rows.Clear()
        cnn = New SqlConnection
        cnn = ser.Abrir
        sql = ""
        ' The FACTURAPAGAR join yields one row per installment, which GROUP BY OPC.NROORDEN folds
        ' back into one row per order. MAX(FP.NUMEROCUOTA) is therefore the purchase's highest
        ' installment number. The oldest open installment is the lowest NUMEROCUOTA with
        ' SALDOCUOTA > 0.
        sql = " SELECT MAX(OPC.NROORDEN) AS NROORDEN, " & _
              " ISNULL(MAX(OPC.IMPORTEPAGO), " & _
              " MAX(OPC.IMPORTE)) AS IMPORTEPAGO, " & _
              " ISNULL((SELECT SALDOCUOTA FROM FACTURAPAGAR WHERE CODCOMPRA = MAX(FP.CODCOMPRA) AND SALDOCUOTA > 0 " & _
              " AND NUMEROCUOTA = ((SELECT MIN(NUMEROCUOTA) FROM FACTURAPAGAR WHERE CODCOMPRA = MAX(FP.CODCOMPRA) AND SALDOCUOTA > 0))),0) AS SALDOCUOTA, " & _
              " ISNULL(MAX(OPC.IMPORTEPAGO), MAX(OPC.IMPORTE)) - " & _
              " ISNULL((SELECT SALDOCUOTA FROM FACTURAPAGAR WHERE CODCOMPRA = MAX(FP.CODCOMPRA) AND SALDOCUOTA > 0  " & _
              " AND NUMEROCUOTA = ((SELECT MIN(NUMEROCUOTA) FROM FACTURAPAGAR WHERE CODCOMPRA = MAX(FP.CODCOMPRA) AND SALDOCUOTA > 0))),0) AS DIFPAGOCUOTA, " & _
              " MAX(OPC.IMPORTE) AS IMPORTE, " & _
              " MAX(C.CODCOMPROBANTE) AS CODCOMPROBANTE, " & _
              " MAX(RTRIM(TC.NUMTIPOCOMPRO)) AS NUMCOMPROBANTE, " & _
              " MAX(RTRIM(TC.DESCOMPROBANTE)) AS DESCOMPROBANTE, " & _
              " MAX(OP.CODCOMPRA) AS CODCOMPRA, " & _
              " MAX(RTRIM(C.NUMCOMPRA)) AS NUMCOMPRA, " & _
              " MAX(C.COTIZACION1) AS COTIZACION1, " & _
              " MAX(C.COTIZACION2) AS COTIZACION2, " & _
              " MAX(FP.NUMEROCUOTA) AS NUMEROCUOTA, " & _
              " (SELECT MIN(NUMEROCUOTA) FROM FACTURAPAGAR WHERE CODCOMPRA = MAX(FP.CODCOMPRA) AND SALDOCUOTA > 0) AS CUOTACONSALDO, " & _
              " (SELECT CONVERT(VARCHAR(10),MIN(FECHAVCTO),103) FROM FACTURAPAGAR WHERE CODCOMPRA = MAX(FP.CODCOMPRA) AND SALDOCUOTA > 0) AS VENCIMIENTO, " & _
              " MAX(C.CODMONEDA) AS CODMONEDA, " & _
              " (SELECT MAX(NUMMONEDA) FROM MONEDA WHERE CODMONEDA = MAX(C.CODMONEDA)) AS NUMMONEDA, " & _
              " (SELECT MAX(DESMONEDA) FROM MONEDA WHERE CODMONEDA = MAX(C.CODMONEDA)) AS DESMONEDA " & _
              " FROM ORDENPAGOCHEQUE OPC " & _
              " INNER JOIN DEBITOS D ON OPC.CODDEBITO = D.CODDEBITO " & _
              " INNER JOIN ORDENPAGO OP ON OPC.NROORDEN = OP.NROORDEN " & _
              " INNER JOIN COMPRAS C ON OP.CODCOMPRA = C.CODCOMPRA " & _
              " INNER JOIN TIPOCOMPROBANTE TC ON C.CODCOMPROBANTE = TC.CODCOMPROBANTE " & _
              " INNER JOIN FACTURAPAGAR FP ON FP.CODCOMPRA = C.CODCOMPRA " & _
              " WHERE D.CODEMPRESA = " & codEmpresa & " " & _
              " AND D.CODBANCO = " & codBanco & " AND D.NUMBOLETA = @NUMBOLETA " & _
              " GROUP BY OPC.NROORDEN " & _
              " ORDER BY NROORDEN "

        Try
            cmd = New SqlCommand(sql, cnn)
            cmd.Parameters.AddWithValue("@NUMBOLETA", If(numBoleta, ""))
            da = New SqlDataAdapter(cmd)
            da.Fill(dtFacAfectadas)

        Catch ex As Exception
            MsgBox("Error" & vbCrLf & ex.Message)
        Finally
            ser.Cerrar(cnn)
        End Try

        Return dtFacAfectadas
    End Function


    'Recorriendo las cuotas de una factura
    Public Function DsRecorrerCuotasDeFP(ByVal codcompra As Long, ByVal codEmpresa As Long) As DataTable
        ' Lists the installments of one purchase that still owe money, in installment order, into
        ' the shared dtCuotas table. On error the message is shown and the table is returned
        ' anyway.
        dtCuotas.Rows.Clear()

        cnn = New SqlConnection
        cnn = ser.Abrir
        sql = ""

        sql = " SELECT FP.CODCOMPRA AS CODCOMPRA, " & _
              " FP.NUMEROCUOTA AS NUMEROCUOTA, " & _
              " CONVERT(VARCHAR(10),FP.FECHAVCTO,103) AS VENCIMIENTO, " & _
              " FP.SALDOCUOTA AS  SALDOCUOTA, " & _
              " FP.IMPORTECUOTA AS IMPORTECUOTA " & _
              " FROM FACTURAPAGAR FP " & _
              " WHERE FP.CODCOMPRA  =  " & codcompra & " " & _
              " AND FP.SALDOCUOTA > 0 " & _
              " ORDER BY FP.CODCOMPRA, FP.NUMEROCUOTA "

        Try
            cmd = New SqlCommand(sql, cnn)
            da = New SqlDataAdapter(cmd)
            da.Fill(dtCuotas)

        Catch ex As Exception
            MsgBox("Error" & vbCrLf & ex.Message)
        Finally
            ser.Cerrar(cnn)
        End Try

        Return dtCuotas
    End Function


    'Datos de las facturas afectadas de una Orden de Pago (Antes recorriamos los Debitos)
    Public Function DatosFacturas(ByVal codDebito As Long, ByVal codEmpresa As Long) As DataTable
        ' For one debit code, returns the purchases reached through its payment orders, with
        ' supplier and currency texts and the line amount OPC.IMPORTE. It also gives the number,
        ' balance and due date of each purchase's oldest open installment and the currency's
        ' decimals. When a purchase has no open installment, those three installment columns come
        ' back NULL.
        dtDatosFacturas.Rows.Clear()

        cnn = New SqlConnection
        cnn = ser.Abrir
        sql = ""

        sql = " SELECT C.CODCOMPRA AS CODCOMPRA, C.CODCOMPROBANTE AS CODCOMPROBANTE, " & _
              " RTRIM(C.NUMCOMPRA) AS NUMCOMPRA, C.COTIZACION1 AS COTIZACION1, C.COTIZACION2 AS COTIZACION2, " & _
              " C.CODMONEDA AS CODMONEDA, " & _
              " ISNULL((SELECT RTRIM(M.NUMMONEDA) AS NUMMONEDA FROM MONEDA M WHERE C.CODMONEDA = M.CODMONEDA ),'') AS NUMMONEDA, " & _
              " ISNULL((SELECT RTRIM(M.DESMONEDA) AS DESMONEDA FROM MONEDA M WHERE C.CODMONEDA = M.CODMONEDA ),'') AS DESMONEDA, " & _
              " ISNULL((SELECT RTRIM(TC.NUMTIPOCOMPRO) FROM TIPOCOMPROBANTE TC WHERE C.CODCOMPROBANTE = TC.CODCOMPROBANTE ),'') AS NUMCOMPROBANTE, " & _
              " ISNULL((SELECT RTRIM(TC.DESCOMPROBANTE) FROM TIPOCOMPROBANTE TC WHERE C.CODCOMPROBANTE = TC.CODCOMPROBANTE ),'') AS DESCOMPROBANTE, " & _
              " C.CODPROVEEDOR AS CODPROVEEDOR, " & _
              " ISNULL((SELECT RTRIM(P.NUMPROVEEDOR) AS NUMPROVEEDOR FROM PROVEEDOR P WHERE P.CODPROVEEDOR = C.CODPROVEEDOR),'') AS NUMPROVEEDOR, " & _
              " ISNULL((SELECT RTRIM(RTRIM(P.APELLIDO)+', '+ RTRIM(P.NOMBRE)) AS NOMBREPROVEEDOR FROM PROVEEDOR P WHERE P.CODPROVEEDOR = C.CODPROVEEDOR ),'') AS NOMBREPROVEEDOR, " & _
              " OPC.IMPORTE, " & _
              " (SELECT MIN(NUMEROCUOTA) FROM FACTURAPAGAR WHERE SALDOCUOTA > 0 AND CODCOMPRA = C.CODCOMPRA) AS NUMEROCUOTA, " & _
              " (SELECT SALDOCUOTA FROM FACTURAPAGAR WHERE SALDOCUOTA > 0 AND CODCOMPRA  = C.CODCOMPRA AND NUMEROCUOTA = (SELECT MIN(NUMEROCUOTA) FROM FACTURAPAGAR WHERE SALDOCUOTA > 0 AND CODCOMPRA = C.CODCOMPRA)) AS SALDOCUOTA, " & _
              " (SELECT CONVERT(VARCHAR(10),FECHAVCTO,103) FROM FACTURAPAGAR WHERE SALDOCUOTA > 0 AND CODCOMPRA  = C.CODCOMPRA AND NUMEROCUOTA = (SELECT MIN(NUMEROCUOTA) FROM FACTURAPAGAR WHERE SALDOCUOTA > 0 AND CODCOMPRA = C.CODCOMPRA)) AS FECHAVENCIMIENTO, " & _
              " (SELECT DECIMALES FROM MONEDA WHERE CODMONEDA = C.CODMONEDA) AS DECIMALES " & _
              " FROM ORDENPAGOCHEQUE OPC " & _
              " INNER JOIN ORDENPAGO OP ON OPC.NROORDEN = OP.NROORDEN " & _
              " INNER JOIN COMPRAS C ON OP.CODCOMPRA = C.CODCOMPRA " & _
              " WHERE OPC.CODEMPRESA = " & codEmpresa & " " & _
              " AND OPC.CODDEBITO = " & codDebito & " "

        Try
            cmd = New SqlCommand(sql, cnn)
            da = New SqlDataAdapter(cmd)
            da.Fill(dtDatosFacturas)

        Catch ex As Exception
            MsgBox("Error" & vbCrLf & ex.Message)
        Finally
            ser.Cerrar(cnn)
        End Try

        Return dtDatosFacturas
    End Function


    'RECORRIENDO LOS DEBITOS PARA MOSTRAR COMO FACTURA A PAGAR
    Public Function Debitos_ProveedorFactura(ByVal codcompra As Long, ByVal CodEmpresa As Long) As SqlDataReader
        ' Nearly the same columns as Debitos_Proveedor for a single purchase, without the currency
        ' filter, and with FECHACOMPRA and FECHAVCTO as raw dates. Unlike the other reader
        ' methods, it catches errors, shows the full exception text and returns Nothing, so
        ' callers check for Nothing before reading.
        cnn = New SqlConnection
        cnn = ser.Abrir
        sql = " "
        sql = "DECLARE @EMPRE NUMERIC(9), @CODCOMPRA  NUMERIC(18) SET @EMPRE = " & CodEmpresa & " SET @CODCOMPRA = " & codcompra & "  SELECT 'D' AS DEBITO, FP.CODCOMPRA, " & _
              "FP.IMPORTECUOTA, FP.SALDOCUOTA, C.CODMONEDA, C.COTIZACION1, C.COTIZACION2, C.CODPROVEEDOR, C.FECHACOMPRA, FP.FECHAVCTO," & _
              "CONVERT(DATETIME, FP.FECHAVCTO, 103) AS FECHA,FP.NUMEROCUOTA, C.NUMCOMPRA, C.CODCOMPROBANTE,CONVERT(VARCHAR(10),C.FECHACOMPRA,103) AS FECHAEMISION," & _
              "CONVERT(VARCHAR(10),FP.FECHAVCTO,103) AS FECHAVENCIMIENTO,ISNULL(FP.SALDOCUOTA*C.COTIZACION1,0) AS SALDOMONEDAPRINCIPAL," & _
              "ISNULL(RTRIM(CAST((SELECT RTRIM(M.NUMMONEDA) AS NUMMONEDA FROM MONEDA M WHERE C.CODMONEDA = M.CODMONEDA AND M.CODEMPRESA = @EMPRE) AS VARCHAR(40))),'') AS NUMMONEDA," & _
              "ISNULL(RTRIM(CAST((SELECT RTRIM(M.DESMONEDA) AS DESMONEDA FROM MONEDA M WHERE C.CODMONEDA = M.CODMONEDA AND M.CODEMPRESA = @EMPRE) AS VARCHAR(40))),'') AS DESMONEDA," & _
              "ISNULL(RTRIM(CAST((SELECT RTRIM(T.NUMTIPOCOMPRO) AS NUMTIPOCOMPRO FROM TIPOCOMPROBANTE T WHERE C.CODCOMPROBANTE = T.CODCOMPROBANTE AND T.CODEMPRESA = @EMPRE) AS VARCHAR(40))),'') AS NUMTIPOCOMPRO," & _
              "ISNULL(RTRIM(CAST((SELECT RTRIM(T.DESCOMPROBANTE) AS DESCOMPROBANTE FROM TIPOCOMPROBANTE T WHERE C.CODCOMPROBANTE = T.CODCOMPROBANTE AND T.CODEMPRESA = @EMPRE) AS VARCHAR(40))),'') AS DESCOMPROBANTE FROM FACTURAPAGAR FP, COMPRAS C WHERE FP.CODCOMPRA = C.CODCOMPRA AND FP.SALDOCUOTA <> 0 AND FP.CODCOMPRA = @CODCOMPRA AND C.CODEMPRESA = @EMPRE ORDER BY FECHA"

        Try
            cmd = New SqlCommand(sql, cnn)
            dr = cmd.ExecuteReader(CommandBehavior.CloseConnection)

        Catch excepcion As Exception

            MsgBox(excepcion.ToString)
            Return Nothing
        End Try

        Return dr
    End Function


End Class
