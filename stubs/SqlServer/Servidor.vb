'Stand-in for Microsoft SQL Server, for the tests and the example only: it speaks TDS 7.4 without encryption to
'System.Data.SqlClient on 127.0.0.1 and hands every statement, translated from T-SQL, to a MariaDB server, which
'does the real work. Use: mono SqlServer.exe PORT "MySqlConnector connection string"
Module Servidor
    Sub Main(ByVal args As String())
        Dim oyente As New Net.Sockets.TcpListener(Net.IPAddress.Loopback, CInt(args(0)))
        oyente.Start()
        Do
            Dim sesion As New Sesion(oyente.AcceptTcpClient(), args(1))
            Dim hilo As New Threading.Thread(AddressOf sesion.Atender)
            hilo.IsBackground = True
            hilo.Start()
        Loop
    End Sub
End Module

'Una conexión de un cliente, con su propia conexión a MariaDB.
Class Sesion
    Private Shared ReadOnly Cabeza As New Regex("^\s*(?:DECLARE\s+@\w+\s+\w+(?:\s*\([\d\s,]*\))?(?:\s*,\s*@\w+\s+\w+(?:\s*\([\d\s,]*\))?)*|SET\s+(@\w+)\s*=\s*('[^']*'|[-\w.]+))", RegexOptions.IgnoreCase)
    Private Shared ReadOnly Convertir As New Regex("\bCONVERT\s*\(", RegexOptions.IgnoreCase)
    Private Shared ReadOnly Aislamientos As String() = {"READ COMMITTED", "READ UNCOMMITTED", "READ COMMITTED", "REPEATABLE READ", "SERIALIZABLE", "REPEATABLE READ"}
    Private Shared ReadOnly Intercalacion As Byte() = {9, 4, &HD0, 0, &H34}
    Private Shared ultimaTransaccion As Long
    Private ReadOnly cliente As Net.Sockets.TcpClient
    Private ReadOnly flujo As Stream
    Private ReadOnly mariadb As MySqlConnection
    Private tamanoPaquete As Integer = 4096
    Private descriptor As Long

    Sub New(ByVal cliente As Net.Sockets.TcpClient, ByVal cadena As String)
        Me.cliente = cliente
        flujo = cliente.GetStream()
        mariadb = New MySqlConnection(cadena)
    End Sub

    Sub Atender()
        Try
            mariadb.Open()
            Ejecutar("SET SESSION sql_mode = 'MSSQL,STRICT_ALL_TABLES'; SET SESSION TRANSACTION ISOLATION LEVEL READ COMMITTED")
            Dim tipo, estado As Byte
            Dim datos As Byte() = LeerMensaje(tipo, estado)
            While datos IsNot Nothing
                'un pedido con el bit de reinicio empieza limpio
                If (estado And 8) <> 0 AndAlso descriptor <> 0 Then Ejecutar("ROLLBACK") : descriptor = 0
                ' Message types not listed here get no answer, so an attention (type 6) sent to
                ' cancel a command is dropped, whereas SQL Server replies to it with a DONE token
                ' carrying its attention flag.
                Select Case tipo
                    Case &H12 : Enviar(Prelogin())
                    Case &H10 : Enviar(Login(datos)) : tamanoPaquete = BitConverter.ToInt32(datos, 8)
                    Case 1 : Enviar(Consulta(Encoding.Unicode.GetString(datos, Cabeceras(datos), datos.Length - Cabeceras(datos)), New List(Of MySqlParameter), False))
                    Case 3 : Enviar(Rpc(datos))
                    Case &HE : Enviar(Transaccion(datos))
                End Select
                datos = LeerMensaje(tipo, estado)
            End While
        Catch ex As Exception
            If Not TypeOf ex Is IOException Then Console.Error.WriteLine(ex)
        Finally
            cliente.Close()
            mariadb.Dispose()
        End Try
    End Sub

    'Un mensaje entero, que puede venir en varios paquetes; Nothing al cerrarse la conexión.
    Private Function LeerMensaje(ByRef tipo As Byte, ByRef estado As Byte) As Byte()
        Dim mensaje As New MemoryStream
        Dim cabecera(7) As Byte
        Do
            If Not Leer(cabecera) Then Return Nothing
            If mensaje.Length = 0 Then tipo = cabecera(0) : estado = cabecera(1)
            Dim cuerpo(cabecera(2) * 256 + cabecera(3) - 9) As Byte
            If Not Leer(cuerpo) Then Return Nothing
            mensaje.Write(cuerpo, 0, cuerpo.Length)
        Loop Until (cabecera(1) And 1) <> 0
        Return mensaje.ToArray()
    End Function

    Private Function Leer(ByVal destino As Byte()) As Boolean
        Dim leidos As Integer
        While leidos < destino.Length
            Dim n = flujo.Read(destino, leidos, destino.Length - leidos)
            If n = 0 Then Return False
            leidos += n
        End While
        Return True
    End Function

    'La respuesta (paquetes de tipo 4), cortada al tamaño de paquete.
    Private Sub Enviar(ByVal cuerpo As Byte())
        Dim numero, desde As Integer
        Do
            Dim n = Math.Min(tamanoPaquete - 8, cuerpo.Length - desde)
            Dim paquete(n + 7) As Byte
            paquete(0) = 4
            paquete(1) = If(desde + n = cuerpo.Length, 1, 0)
            paquete(2) = (n + 8) >> 8
            paquete(3) = (n + 8) And 255
            numero += 1
            ' Bytes 4 and 5, the session id, stay 0 in every packet, where SQL Server puts the id
            ' of the session.
            paquete(6) = numero And 255
            Buffer.BlockCopy(cuerpo, desde, paquete, 8, n)
            flujo.Write(paquete, 0, paquete.Length)
            desde += n
        Loop Until desde = cuerpo.Length
    End Sub

    'VERSION, ENCRYPTION = 2 (no soportada), INSTOPT = 0, MARS = 0
    Private Shared Function Prelogin() As Byte()
        Return New Byte() {0, 0, 21, 0, 6, 1, 0, 27, 0, 1, 2, 0, 28, 0, 1, 4, 0, 29, 0, 1, &HFF, 11, 0, 0, 0, 0, 0, 2, 0, 0}
    End Function

    ''' <summary>
    ''' Only the database name and packet size are read from the login record; user name and
    ''' password are ignored and every login succeeds, whereas SQL Server checks them and refuses a
    ''' bad login.
    ''' </summary>
    Private Shared Function Login(ByVal d As Byte()) As Byte()
        Dim w As New BinaryWriter(New MemoryStream)
        EnvChange(w, 1, Texto(Encoding.Unicode.GetString(d, BitConverter.ToUInt16(d, 68), BitConverter.ToUInt16(d, 70) * 2)), Texto("master"))
        EnvChange(w, 7, New Byte() {5}.Concat(Intercalacion).ToArray(), {0})
        EnvChange(w, 4, Texto(BitConverter.ToInt32(d, 8).ToString()), Texto("4096"))
        Token(w, &HAD, New Byte() {1, &H74, 0, 0, 4}.Concat(Texto("SQL Server")).Concat(New Byte() {11, 0, 0, 0}).ToArray())
        Done(w, &HFD, 0, 0, 0)
        Return Cuerpo(w)
    End Function

    'Llamada RPC de sp_executesql: la sentencia, la declaración de parámetros y los valores.
    Private Function Rpc(ByVal d As Byte()) As Byte()
        Dim p = Cabeceras(d)
        ' The procedure name or id is skipped, so every RPC runs as sp_executesql, unlike SQL
        ' Server, which runs the procedure it names.
        p += If(BitConverter.ToUInt16(d, p) = &HFFFF, 6, 4 + BitConverter.ToUInt16(d, p) * 2)
        Dim valores As New List(Of MySqlParameter)
        While p < d.Length
            Dim nombre = Encoding.Unicode.GetString(d, p + 1, d(p) * 2)
            ' The status byte of each parameter is skipped, so output parameters are never sent
            ' back, whereas SQL Server returns their values after the call.
            p += 2 + d(p) * 2
            valores.Add(New MySqlParameter(nombre.ToUpperInvariant(), Valor(d, p)))
        End While
        Return Consulta(valores(0).Value, valores.Skip(2).ToList(), True)
    End Function

    Private Function Transaccion(ByVal d As Byte()) As Byte()
        Dim p = Cabeceras(d)
        Dim w As New BinaryWriter(New MemoryStream)
        If BitConverter.ToUInt16(d, p) = 5 Then
            Ejecutar("SET TRANSACTION ISOLATION LEVEL " & Aislamientos(d(p + 2)))
            Ejecutar("START TRANSACTION")
            descriptor = Threading.Interlocked.Increment(ultimaTransaccion)
            EnvChange(w, 8, VarByte(BitConverter.GetBytes(descriptor)), {0})
        Else
            Dim commit = BitConverter.ToUInt16(d, p) = 7
            Ejecutar(If(commit, "COMMIT", "ROLLBACK"))
            EnvChange(w, If(commit, 9, 10), {0}, VarByte(BitConverter.GetBytes(descriptor)))
            descriptor = 0
        End If
        Done(w, &HFD, 0, 0, 0)
        Return Cuerpo(w)
    End Function

    Private Sub Ejecutar(ByVal sql As String)
        Using cmd As New MySqlCommand(sql, mariadb)
            cmd.ExecuteNonQuery()
        End Using
    End Sub

    'Ejecuta en MariaDB y arma la respuesta: los resultados con sus columnas, las filas afectadas o el error.
    Private Function Consulta(ByVal sql As String, ByVal parametros As List(Of MySqlParameter), ByVal rpc As Boolean) As Byte()
        Dim w As New BinaryWriter(New MemoryStream)
        Dim fin As Byte = If(rpc, &HFF, &HFD)
        Dim estado As UShort = 0
        Try
            Using cmd As New MySqlCommand(Traducir(sql, parametros), mariadb)
                cmd.Parameters.AddRange(parametros.ToArray())
                Using r = cmd.ExecuteReader()
                    Do
                        If r.FieldCount > 0 Then Done(w, fin, &H11, &HC1, Resultado(w, r))
                    Loop While r.NextResult()
                    If r.RecordsAffected >= 0 Then Done(w, fin, &H11, &HC3, r.RecordsAffected)
                End Using
            End Using
        Catch ex As Exception
            w.BaseStream.SetLength(0)
            Dim e As New BinaryWriter(New MemoryStream)
            e.Write(If(TypeOf ex Is MySqlException, CType(ex, MySqlException).Number, 50000))
            e.Write(New Byte() {1, 16})
            e.Write(CUShort(ex.Message.Length))
            e.Write(Encoding.Unicode.GetBytes(ex.Message))
            e.Write(Texto("SqlServer"))
            e.Write(Texto(""))
            e.Write(1)
            Token(w, &HAA, Cuerpo(e))
            estado = 2
        End Try
        If rpc Then
            w.Write(CByte(&H79))
            w.Write(0)
        End If
        Done(w, If(rpc, &HFE, &HFD), estado, 0, 0)
        Return Cuerpo(w)
    End Function

    'COLMETADATA y una fila ROW por registro; devuelve la cantidad de filas.
    Private Shared Function Resultado(ByVal w As BinaryWriter, ByVal r As MySqlDataReader) As Long
        Dim esquema = r.GetSchemaTable()
        Dim clases(r.FieldCount - 1) As Char
        Dim escalas(r.FieldCount - 1) As Byte
        w.Write(CByte(&H81))
        w.Write(CUShort(r.FieldCount))
        For i = 0 To r.FieldCount - 1
            w.Write(0)
            w.Write(CUShort(1))
            Select Case Type.GetTypeCode(r.GetFieldType(i))
                Case TypeCode.Int64, TypeCode.UInt32, TypeCode.UInt64
                    clases(i) = "L"c
                    w.Write(New Byte() {&H26, 8})
                Case TypeCode.Int32, TypeCode.Int16, TypeCode.UInt16, TypeCode.Byte, TypeCode.SByte
                    clases(i) = "I"c
                    w.Write(New Byte() {&H26, 4})
                Case TypeCode.Decimal
                    clases(i) = "D"c
                    escalas(i) = Math.Min(CInt(esquema.Rows(i)("NumericScale")), 38)
                    ' Every decimal column is declared with precision 38, with only its scale
                    ' taken from the schema, while SQL Server sends the column's declared
                    ' precision.
                    w.Write(New Byte() {&H6A, 17, 38, escalas(i)})
                Case TypeCode.Double, TypeCode.Single
                    clases(i) = "F"c
                    w.Write(New Byte() {&H6D, 8})
                Case TypeCode.DateTime
                    clases(i) = "T"c
                    w.Write(New Byte() {&H6F, 8})
                Case TypeCode.Boolean
                    clases(i) = "B"c
                    w.Write(New Byte() {&H68, 1})
                Case Else
                    clases(i) = "S"c
                    w.Write(CByte(&HE7))
                    w.Write(CUShort(8000))
                    w.Write(Intercalacion)
            End Select
            w.Write(Texto(r.GetName(i)))
        Next
        Dim filas As Long
        While r.Read()
            w.Write(CByte(&HD1))
            For i = 0 To r.FieldCount - 1
                Dim v = r.GetValue(i)
                If IsDBNull(v) Then
                    If clases(i) = "S"c Then w.Write(UShort.MaxValue) Else w.Write(CByte(0))
                    Continue For
                End If
                Select Case clases(i)
                    Case "L"c
                        w.Write(CByte(8))
                        w.Write(Convert.ToInt64(v))
                    Case "I"c
                        w.Write(CByte(4))
                        w.Write(Convert.ToInt32(v))
                    Case "D"c
                        Dim numero = SqlDecimal.ConvertToPrecScale(New SqlDecimal(CDec(v)), 38, escalas(i))
                        w.Write(New Byte() {17, If(numero.IsPositive, 1, 0)})
                        For Each parte In numero.Data
                            w.Write(parte)
                        Next
                    Case "F"c
                        w.Write(CByte(8))
                        w.Write(Convert.ToDouble(v))
                    Case "T"c
                        w.Write(CByte(8))
                        w.Write((CDate(v).Date - New DateTime(1900, 1, 1)).Days)
                        w.Write(CInt(CDate(v).TimeOfDay.Ticks * 3 \ 100000))
                    Case "B"c
                        w.Write(New Byte() {1, If(CBool(v), 1, 0)})
                    Case Else
                        Dim s As String = If(TypeOf v Is Byte(), Encoding.UTF8.GetString(v), Convert.ToString(v, CultureInfo.InvariantCulture))
                        ' Text columns are always declared NVARCHAR(4000) and their values are cut
                        ' to 4000 characters, whereas SQL Server sends a longer or max value
                        ' whole.
                        Dim b = Encoding.Unicode.GetBytes(Left(s, 4000))
                        w.Write(CUShort(b.Length))
                        w.Write(b)
                End Select
            Next
            filas += 1
        End While
        Return filas
    End Function

    'Un valor de parámetro RPC (TYPE_INFO y dato); un texto dd/mm/aaaa es esa fecha, como en un inicio de sesión en español.
    Private Shared Function Valor(ByVal d As Byte(), ByRef p As Integer) As Object
        Dim tipo = d(p)
        If tipo = &HE7 OrElse tipo = &H63 Then 'NVARCHAR (PLP si es de largo máximo) o NTEXT
            Dim texto As New MemoryStream
            Dim plp = tipo = &HE7 AndAlso BitConverter.ToUInt16(d, p + 1) = &HFFFF
            p += If(tipo = &HE7, 8, 10)
            If plp Then
                If BitConverter.ToUInt64(d, p) = UInt64.MaxValue Then p += 8 : Return DBNull.Value
                p += 8
                Dim trozo = BitConverter.ToInt32(d, p)
                While trozo > 0
                    texto.Write(d, p + 4, trozo)
                    p += 4 + trozo
                    trozo = BitConverter.ToInt32(d, p)
                End While
                p += 4
            Else
                Dim n = If(tipo = &HE7, BitConverter.ToInt16(d, p), BitConverter.ToInt32(d, p))
                p += If(tipo = &HE7, 2, 4)
                If n = -1 Then Return DBNull.Value
                texto.Write(d, p, n)
                p += n
            End If
            Dim s = Encoding.Unicode.GetString(texto.ToArray())
            If Regex.IsMatch(s, "^\d{1,2}/\d{1,2}/\d{4}$") Then Return DateTime.ParseExact(s, "d/M/yyyy", CultureInfo.InvariantCulture)
            Return s
        End If
        Dim precision = d(p + 2), escala = d(p + 3)
        p += If(tipo = &H6A OrElse tipo = &H6C, 4, 2)
        Dim largo = d(p)
        Dim i = p + 1
        p = i + largo
        If largo = 0 Then Return DBNull.Value
        Select Case tipo
            Case &H26 : Return If(largo = 8, BitConverter.ToInt64(d, i), If(largo = 4, BitConverter.ToInt32(d, i), If(largo = 2, BitConverter.ToInt16(d, i), d(i))))
            Case &H68 : Return d(i) <> 0
            Case &H6D : Return If(largo = 8, BitConverter.ToDouble(d, i), BitConverter.ToSingle(d, i))
            Case &H6F : Return New DateTime(1900, 1, 1).AddDays(BitConverter.ToInt32(d, i)).AddTicks(BitConverter.ToUInt32(d, i + 4) * 100000L \ 3)
        End Select
        Dim partes(3) As Integer
        Buffer.BlockCopy(d, i + 1, partes, 0, largo - 1)
        Return New SqlDecimal(precision, escala, d(i) = 1, partes).Value
    End Function

    'T-SQL a MariaDB, solo lo que usa el SQL de este proyecto.
    Private Shared Function Traducir(ByVal sql As String, ByVal parametros As List(Of MySqlParameter)) As String
        Dim m = Cabeza.Match(sql)
        While m.Success
            Dim numero As Decimal
            If m.Groups(1).Success Then parametros.Add(New MySqlParameter(m.Groups(1).Value.ToUpperInvariant(),
                If(Decimal.TryParse(m.Groups(2).Value, NumberStyles.Any, CultureInfo.InvariantCulture, numero), CObj(numero), m.Groups(2).Value.Trim("'"c))))
            sql = sql.Substring(m.Length)
            m = Cabeza.Match(sql)
        End While
        sql = Regex.Replace(sql, "@\w+", Function(x) x.Value.ToUpperInvariant())
        sql = Regex.Replace(sql, "\bISNULL\s*\(", "IFNULL(", RegexOptions.IgnoreCase)
        sql = Regex.Replace(sql, "\bGETDATE\s*\(\s*\)", "NOW()", RegexOptions.IgnoreCase)
        sql = Regex.Replace(sql, "\bAS\s+NUMERIC\b", "AS DECIMAL", RegexOptions.IgnoreCase)
        sql = Regex.Replace(sql, "(?<=')\s*\+|\+(?=\s*')", " || ")
        m = Convertir.Match(sql)
        While m.Success
            Dim argumentos As New List(Of String)
            Dim nivel = 0, desde = m.Index + m.Length, j = desde
            While nivel >= 0
                Select Case sql(j)
                    Case "("c : nivel += 1
                    Case ")"c : nivel -= 1
                    Case ","c : If nivel = 0 Then argumentos.Add(sql.Substring(desde, j - desde)) : desde = j + 1
                End Select
                j += 1
            End While
            argumentos.Add(sql.Substring(desde, j - 1 - desde))
            sql = sql.Substring(0, m.Index) & If(argumentos(0).Trim().StartsWith("VARCHAR", StringComparison.OrdinalIgnoreCase),
                "DATE_FORMAT(" & argumentos(1) & ", '%d/%m/%Y')", "CAST(" & argumentos(1) & " AS DATETIME)") & sql.Substring(j)
            m = Convertir.Match(sql)
        End While
        Return sql
    End Function

    Private Shared Function Cabeceras(ByVal d As Byte()) As Integer
        Return BitConverter.ToInt32(d, 0)
    End Function

    Private Shared Function Texto(ByVal s As String) As Byte()
        Return New Byte() {s.Length}.Concat(Encoding.Unicode.GetBytes(s)).ToArray()
    End Function

    Private Shared Function VarByte(ByVal b As Byte()) As Byte()
        Return New Byte() {b.Length}.Concat(b).ToArray()
    End Function

    Private Shared Function Cuerpo(ByVal w As BinaryWriter) As Byte()
        Return CType(w.BaseStream, MemoryStream).ToArray()
    End Function

    Private Shared Sub Token(ByVal w As BinaryWriter, ByVal tipo As Byte, ByVal datos As Byte())
        w.Write(tipo)
        w.Write(CUShort(datos.Length))
        w.Write(datos)
    End Sub

    Private Shared Sub EnvChange(ByVal w As BinaryWriter, ByVal tipo As Byte, ByVal nuevo As Byte(), ByVal viejo As Byte())
        Token(w, &HE3, New Byte() {tipo}.Concat(nuevo).Concat(viejo).ToArray())
    End Sub

    Private Shared Sub Done(ByVal w As BinaryWriter, ByVal tipo As Byte, ByVal estado As UShort, ByVal comando As UShort, ByVal filas As Long)
        w.Write(tipo)
        w.Write(estado)
        w.Write(comando)
        w.Write(filas)
    End Sub
End Class
