Imports System.Net.Sockets

''' <summary>
''' One client connection: reads TDS messages, runs them through its Motor and writes the replies.
''' </summary>
Public Class Sesion

    Private Const TAMANO_PAQUETE As Integer = 8000
    Private Shared ReadOnly COLACION As Byte() = {&H9, &H4, &HD0, &H0, &H34}

    Private ReadOnly cliente As TcpClient
    Private ReadOnly red As NetworkStream
    Private motor As Motor
    Private respuesta As New MemoryStream
    Private numeroTransaccion As Long

    Public Sub New(cliente As TcpClient)
        Me.cliente = cliente
        red = cliente.GetStream()
    End Sub

    Public Sub Atender()
        Try
            Do
                Dim tipo As Byte, reinicio As Boolean
                Dim datos = LeerMensaje(tipo, reinicio)
                If datos Is Nothing Then Exit Do
                Dim seguir = True
                Try
                    If reinicio AndAlso motor IsNot Nothing Then motor.Reiniciar()
                    Select Case tipo
                        Case &H12 : Escribir(&H0, &H0, &H15, &H0, &H6, &H1, &H0, &H1B, &H0, &H1, &H2, &H0, &H1C, &H0, &H1, &H4, &H0, &H1D, &H0, &H1, &HFF, &HF, &H0, &H7, &HD0, &H0, &H0, &H2, &H0, &H0)
                        Case &H10 : seguir = Ingresar(datos)
                        Case &H1 : Lote(datos)
                        Case &H3 : Procedimiento(datos)
                        Case &HE : Transaccion(datos)
                        Case &H6 : Fin(&HFD, &H20, 0, 0)
                    End Select
                Catch ex As Exception When Not TypeOf ex Is IOException
                    ' Whatever fails in a request goes back to the client as an error.
                    respuesta = New MemoryStream
                    EscribirError(If(TypeOf ex Is ErrorSql, CType(ex, ErrorSql).Numero, 50000), ex.Message, 16)
                    Fin(&HFD, &H2, 0, 0)
                End Try
                Enviar(respuesta.ToArray())
                respuesta = New MemoryStream
                If Not seguir Then Exit Do
            Loop
        Catch ex As IOException
        Catch ex As SocketException
        Finally
            ' A dropped connection rolls back whatever it left open.
            If motor IsNot Nothing Then motor.Dispose()
            cliente.Close()
        End Try
    End Sub

    Private Function LeerMensaje(ByRef tipo As Byte, ByRef reinicio As Boolean) As Byte()
        Dim mensaje As New MemoryStream
        Dim primero = True
        Do
            Dim cabecera = LeerBytes(8)
            If cabecera Is Nothing Then Return Nothing
            If primero Then
                tipo = cabecera(0)
                reinicio = (cabecera(1) And &H8) <> 0
                primero = False
            End If
            Dim largo = cabecera(2) * 256 + cabecera(3)
            Dim cuerpo = LeerBytes(largo - 8)
            If cuerpo Is Nothing Then Return Nothing
            mensaje.Write(cuerpo, 0, cuerpo.Length)
            If (cabecera(1) And &H1) <> 0 Then Return mensaje.ToArray()
        Loop
    End Function

    Private Function LeerBytes(cantidad As Integer) As Byte()
        Dim buffer(cantidad - 1) As Byte
        Dim leidos = 0
        Do While leidos < cantidad
            Dim n = red.Read(buffer, leidos, cantidad - leidos)
            If n = 0 Then Return Nothing
            leidos += n
        Loop
        Return buffer
    End Function

    Private Sub Enviar(datos As Byte())
        Dim posicion = 0, numero = 1
        Do
            Dim parte = Math.Min(TAMANO_PAQUETE - 8, datos.Length - posicion)
            Dim ultimo = posicion + parte >= datos.Length
            Dim largo = parte + 8
            Dim paquete(largo - 1) As Byte
            paquete(0) = 4
            paquete(1) = CByte(If(ultimo, 1, 0))
            paquete(2) = CByte(largo >> 8)
            paquete(3) = CByte(largo And 255)
            ' The SPID bytes of each packet header stay zero here, while SQL Server writes the
            ' session's process id into them.
            paquete(6) = CByte(numero And 255)
            Array.Copy(datos, posicion, paquete, 8, parte)
            red.Write(paquete, 0, largo)
            posicion += parte
            numero += 1
            If ultimo Then Exit Do
        Loop
    End Sub

    ' ---- Login ----

    Private Function Ingresar(datos As Byte()) As Boolean
        Dim usuario = Campo7(datos, 40)
        Dim clave = Campo7(datos, 44, True)
        Dim base = Campo7(datos, 68)
        If base = "" Then base = "master"

        If Not Catalogo.LoginValido(usuario, clave) Then
            EscribirError(18456, "Login failed for user '" & usuario & "'.", 14)
            Fin(&HFD, &H2, 0, 0)
            Return False
        End If
        Try
            motor = New Motor(base)
        Catch ex As ErrorSql
            EscribirError(ex.Numero, ex.Message, 11)
            Fin(&HFD, &H2, 0, 0)
            Return False
        End Try

        CambioEntorno(1, motor.BASE_ACTUAL, "master")
        Escribir(&HE3, &H8, &H0, &H7, &H5) : Escribir(COLACION) : Escribir(&H0)
        Dim programa = Encoding.Unicode.GetBytes("Microsoft SQL Server")
        Escribir(&HAD) : Escribir16(1 + 4 + 1 + programa.Length + 4)
        Escribir(&H1, &H74, &H0, &H0, &H4, CByte(programa.Length \ 2)) : Escribir(programa) : Escribir(&HF, &H0, &H7, &HD0)
        ' The packet size is always announced as 8000, whatever the client asked for in LOGIN7,
        ' and Enviar always splits at 8000; SQL Server instead grants the size the client
        ' requested, within its configured range.
        CambioEntorno(4, "8000", "4096")
        Fin(&HFD, 0, 0, 0)
        Return True
    End Function

    ''' <summary>
    ''' A string of LOGIN7 given by its offset and length pair at posicion. The password comes with
    ''' each byte's nibbles swapped and XORed with A5.
    ''' </summary>
    Private Function Campo7(datos As Byte(), posicion As Integer, Optional oculto As Boolean = False) As String
        Dim inicio = BitConverter.ToUInt16(datos, posicion)
        Dim caracteres = BitConverter.ToUInt16(datos, posicion + 2)
        Dim bytes(caracteres * 2 - 1) As Byte
        Array.Copy(datos, inicio, bytes, 0, bytes.Length)
        If oculto Then
            For i = 0 To bytes.Length - 1
                Dim b = bytes(i) Xor &HA5
                bytes(i) = CByte(((b << 4) And &HF0) Or (b >> 4))
            Next
        End If
        Return Encoding.Unicode.GetString(bytes)
    End Function

    ' ---- Requests ----

    Private Shared Function SaltarCabeceras(datos As Byte()) As Integer
        Return CInt(BitConverter.ToUInt32(datos, 0))
    End Function

    Private Sub Lote(datos As Byte())
        Dim inicio = SaltarCabeceras(datos)
        Dim sql = Encoding.Unicode.GetString(datos, inicio, datos.Length - inicio)
        Correr(sql, New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase), False)
    End Sub

    Private Sub Procedimiento(datos As Byte())
        Dim lector As New Lector(datos, SaltarCabeceras(datos))
        Dim nombre = lector.U16()
        If nombre <> &HFFFF Then
            EscribirError(2812, "Could not find stored procedure '" & lector.Texto(nombre) & "'.", 16)
            Fin(&HFE, &H2, 0, 0)
            Exit Sub
        End If
        ' The procedure id is read and dropped, so every RPC given by id is run as sp_executesql;
        ' SQL Server dispatches on the id, so sp_prepare or sp_execute would run differently
        ' there.
        lector.U16() ' procedure id: 10, sp_executesql
        lector.U16() ' option flags

        Dim sql As String = Nothing, declaracion As String = ""
        Dim parametros As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)
        Dim faltante As String = Nothing
        Dim orden = 0
        Do While lector.Quedan
            Dim nombreParametro = lector.Texto(lector.U8())
            ' The output flag in this status byte is never acted on, so no RETURNVALUE token comes
            ' back for an output parameter as it would from SQL Server.
            Dim estado = lector.U8()
            Dim valor = lector.Valor()
            If orden = 0 Then
                sql = CStr(valor)
            ElseIf orden = 1 Then
                declaracion = CStr(valor)
            Else
                ' Status bit 2 is "default value": the client sent no value at all.
                If (estado And &H2) <> 0 AndAlso faltante Is Nothing Then faltante = nombreParametro
                parametros(nombreParametro) = valor
            End If
            orden += 1
        Loop

        If faltante IsNot Nothing Then
            EscribirError(8178, "The parameterized query '(" & declaracion & ")" & sql & "' expects the parameter '" & faltante & "', which was not supplied.", 16)
            Fin(&HFF, &H2, 0, 0)
        Else
            Correr(sql, parametros, True)
        End If
        Escribir(&H79, 0, 0, 0, 0)
        Fin(&HFE, 0, 0, 0)
    End Sub

    Private Sub Correr(sql As String, parametros As Dictionary(Of String, Object), enProcedimiento As Boolean)
        Dim fin As Byte = If(enProcedimiento, CByte(&HFF), CByte(&HFD))
        Dim anterior = motor.BASE_ACTUAL
        Try
            For Each resultado In motor.Ejecutar(sql, parametros)
                If resultado.Columnas IsNot Nothing Then
                    EscribirFilas(resultado)
                    ' No DONE token written here sets the DONE_MORE bit, even when further results
                    ' follow, while SQL Server sets it on each DONE that more results follow.
                    Me.Fin(fin, &H10, &HC1, resultado.Filas.Count)
                Else
                    Me.Fin(fin, &H10, &HC3, resultado.Cantidad)
                End If
            Next
        Catch ex As ErrorSql
            ' An error in one statement ends the whole batch here, because it leaves the loop;
            ' after many statement-level errors, such as a key violation, SQL Server goes on with
            ' the next statement.
            EscribirError(ex.Numero, ex.Message, 16)
            Me.Fin(fin, &H2, 0, 0)
        End Try
        If motor.BASE_ACTUAL <> anterior Then CambioEntorno(1, motor.BASE_ACTUAL, anterior)
    End Sub

    Private Sub Transaccion(datos As Byte())
        Dim lector As New Lector(datos, SaltarCabeceras(datos))
        Dim pedido = lector.U16()
        Try
            ' Only begin (5), commit (7) and rollback (8) do anything; other transaction-manager
            ' requests get a bare DONE, and the isolation level and name sent with a begin are
            ' never read, unlike SQL Server.
            Select Case pedido
                Case 5
                    motor.Iniciar()
                    numeroTransaccion += 1
                    Escribir(&HE3, &HB, &H0, &H8, &H8) : Escribir(BitConverter.GetBytes(numeroTransaccion)) : Escribir(&H0)
                Case 7, 8
                    If pedido = 7 Then motor.Confirmar() Else motor.Deshacer()
                    Escribir(&HE3, &HB, &H0, CByte(If(pedido = 7, 9, 10)), &H0, &H8) : Escribir(BitConverter.GetBytes(numeroTransaccion))
            End Select
            Fin(&HFD, 0, 0, 0)
        Catch ex As ErrorSql
            EscribirError(ex.Numero, ex.Message, 16)
            Fin(&HFD, &H2, 0, 0)
        End Try
    End Sub

    ' ---- Tokens ----

    Private Sub Escribir(ParamArray bytes As Byte())
        respuesta.Write(bytes, 0, bytes.Length)
    End Sub

    Private Sub Escribir16(valor As Integer)
        Escribir(CByte(valor And 255), CByte((valor >> 8) And 255))
    End Sub

    Private Sub EscribirB(texto As String)
        Escribir(CByte(texto.Length)) : Escribir(Encoding.Unicode.GetBytes(texto))
    End Sub

    Private Sub CambioEntorno(tipo As Byte, nuevo As String, viejo As String)
        Escribir(&HE3) : Escribir16(3 + 2 * (nuevo.Length + viejo.Length))
        Escribir(tipo) : EscribirB(nuevo) : EscribirB(viejo)
    End Sub

    Private Sub Fin(token As Byte, estado As Byte, comando As Byte, cantidad As Long)
        Escribir(token, estado, 0, comando, 0) : Escribir(BitConverter.GetBytes(cantidad))
    End Sub

    Private Sub EscribirError(numero As Integer, mensaje As String, clase As Byte)
        ' The server name is always TP, the state 1, the procedure name empty and the line number
        ' 1, where SQL Server reports its own name and the real line.
        Dim servidor = "TP"
        Escribir(&HAA) : Escribir16(4 + 1 + 1 + 2 + mensaje.Length * 2 + 1 + servidor.Length * 2 + 1 + 4)
        Escribir(BitConverter.GetBytes(numero)) : Escribir(1, clase)
        Escribir16(mensaje.Length) : Escribir(Encoding.Unicode.GetBytes(mensaje))
        EscribirB(servidor) : Escribir(0) : Escribir(1, 0, 0, 0)
    End Sub

    Private Sub EscribirFilas(resultado As Resultado)
        Escribir(&H81) : Escribir16(resultado.Columnas.Count)
        For Each columna In resultado.Columnas
            Escribir(0, 0, 0, 0, &H9, &H0)
            Select Case columna.Tipo
                Case TipoColumna.Texto : Escribir(&HE7, &H40, &H1F) : Escribir(COLACION)
                Case TipoColumna.Bit : Escribir(&H68, 1)
                Case TipoColumna.Real : Escribir(&H6D, CByte(columna.Largo))
                Case TipoColumna.FechaHora : Escribir(&H6F, 8)
                Case TipoColumna.Fecha : Escribir(&H28)
                Case TipoColumna.Hora : Escribir(&H29, 7)
                Case Else : Escribir(&H26, CByte(columna.Largo))
            End Select
            EscribirB(columna.Nombre)
        Next
        For Each fila In resultado.Filas
            Escribir(&HD1)
            For i = 0 To resultado.Columnas.Count - 1
                EscribirValor(resultado.Columnas(i), fila(i))
            Next
        Next
    End Sub

    Private Sub EscribirValor(columna As Columna, valor As Object)
        If valor Is Nothing OrElse TypeOf valor Is DBNull Then
            If columna.Tipo = TipoColumna.Texto Then Escribir(&HFF, &HFF) Else Escribir(0)
            Exit Sub
        End If
        Select Case columna.Tipo
            Case TipoColumna.Texto
                Dim bytes = Encoding.Unicode.GetBytes(Convert.ToString(valor, Globalization.CultureInfo.InvariantCulture))
                Escribir16(bytes.Length) : Escribir(bytes)
            Case TipoColumna.Bit
                Escribir(1, CByte(If(Convert.ToInt64(valor) <> 0, 1, 0)))
            Case TipoColumna.Real
                Dim numero = Convert.ToDouble(valor, Globalization.CultureInfo.InvariantCulture)
                Escribir(CByte(columna.Largo))
                Escribir(If(columna.Largo = 4, BitConverter.GetBytes(CSng(numero)), BitConverter.GetBytes(numero)))
            Case TipoColumna.FechaHora
                Dim fecha = Valores.Fecha(valor)
                Escribir(8) : Escribir(BitConverter.GetBytes(CInt((fecha.Date - New Date(1900, 1, 1)).TotalDays)))
                Escribir(BitConverter.GetBytes(CUInt(Math.Round(fecha.TimeOfDay.Ticks * 300.0 / TimeSpan.TicksPerSecond))))
            Case TipoColumna.Fecha
                Dim dias = CInt((Valores.Fecha(valor).Date - Date.MinValue).TotalDays)
                Escribir(3, CByte(dias And 255), CByte((dias >> 8) And 255), CByte((dias >> 16) And 255))
            Case TipoColumna.Hora
                Dim ticks = Valores.Hora(valor).Ticks
                Escribir(5) : Escribir(BitConverter.GetBytes(ticks).Take(5).ToArray())
            Case Else
                Escribir(CByte(columna.Largo)) : Escribir(BitConverter.GetBytes(Convert.ToInt64(valor)).Take(columna.Largo).ToArray())
        End Select
    End Sub

End Class

''' <summary>
''' Reads the RPC and transaction-manager payloads.
''' </summary>
Public Class Lector
    Private ReadOnly datos As Byte()
    Private posicion As Integer

    Public Sub New(datos As Byte(), inicio As Integer)
        Me.datos = datos
        posicion = inicio
    End Sub

    Public ReadOnly Property Quedan As Boolean
        Get
            Return posicion < datos.Length
        End Get
    End Property

    Public Function U8() As Integer
        posicion += 1
        Return datos(posicion - 1)
    End Function

    Public Function U16() As Integer
        posicion += 2
        Return BitConverter.ToUInt16(datos, posicion - 2)
    End Function

    Public Function Bytes(cantidad As Integer) As Byte()
        Dim resultado(cantidad - 1) As Byte
        Array.Copy(datos, posicion, resultado, 0, cantidad)
        posicion += cantidad
        Return resultado
    End Function

    Public Function Texto(caracteres As Integer) As String
        Return Encoding.Unicode.GetString(Bytes(caracteres * 2))
    End Function

    ''' <summary>
    ''' A parameter's TYPE_INFO and value, as the value SQLite stores (Valores.vb).
    ''' </summary>
    Public Function Valor() As Object
        Dim tipo = U8()
        Select Case tipo
            Case &HE7
                Dim maximo = U16()
                Bytes(5)
                If maximo = &HFFFF Then
                    ' PLP: total length, then chunks until one of length 0.
                    Dim total = BitConverter.ToUInt64(Bytes(8), 0)
                    If total = UInt64.MaxValue Then Return DBNull.Value
                    Dim texto As New MemoryStream
                    Do
                        Dim parte = BitConverter.ToInt32(Bytes(4), 0)
                        If parte = 0 Then Exit Do
                        texto.Write(Bytes(parte), 0, parte)
                    Loop
                    Return Encoding.Unicode.GetString(texto.ToArray())
                End If
                Dim largo = U16()
                If largo = &HFFFF Then Return DBNull.Value
                Return Encoding.Unicode.GetString(Bytes(largo))
            Case &H28
                Dim largo = U8()
                If largo = 0 Then Return DBNull.Value
                Dim b = Bytes(3)
                Return Valores.TextoFecha(Date.MinValue.AddDays(b(0) + b(1) * 256 + b(2) * 65536))
            Case Else
                Dim escala = 0
                Select Case tipo
                    Case &H29, &H2A : escala = U8()
                    Case &H6C, &H6A : U8() : U8() : escala = U8()
                    Case Else : U8()
                End Select
                Dim largo = U8()
                If largo = 0 Then Return DBNull.Value
                Dim b = Bytes(largo)
                Select Case tipo
                    Case &H26 : Return If(largo = 1, b(0), If(largo = 2, BitConverter.ToInt16(b, 0), If(largo = 4, BitConverter.ToInt32(b, 0), BitConverter.ToInt64(b, 0))))
                    Case &H68 : Return CLng(b(0))
                    Case &H6D : Return If(largo = 4, CDbl(BitConverter.ToSingle(b, 0)), BitConverter.ToDouble(b, 0))
                    Case &H6F
                        Dim dias = BitConverter.ToInt32(b, 0)
                        Dim ticks = BitConverter.ToUInt32(b, 4)
                        Return Valores.TextoFechaHora(New Date(1900, 1, 1).AddDays(dias).AddTicks(CLng(Math.Round(ticks * TimeSpan.TicksPerSecond / 300.0))))
                    Case &H29
                        Dim cantidad As Long = 0
                        For i = largo - 1 To 0 Step -1
                            cantidad = cantidad * 256 + b(i)
                        Next
                        Return Valores.TextoHora(New TimeSpan(CLng(cantidad * Math.Pow(10, 7 - escala))))
                    Case &H6C, &H6A
                        Dim magnitud(15) As Byte
                        Array.Copy(b, 1, magnitud, 0, largo - 1)
                        Dim numero As New Decimal(BitConverter.ToInt32(magnitud, 0), BitConverter.ToInt32(magnitud, 4), BitConverter.ToInt32(magnitud, 8), b(0) = 0, CByte(escala))
                        ' Decimal and numeric parameters become Double, so digits beyond a
                        ' Double's precision are lost; SQL Server keeps them exact.
                        Return CDbl(numero)
                    Case Else
                        ' Parameter types not handled above fail here with error 8016, where SQL
                        ' Server accepts them.
                        Throw New ErrorSql(8016, "The incoming tabular data stream (TDS) remote procedure call (RPC) protocol stream is incorrect. Parameter type 0x" & Hex(tipo) & " is not supported.")
                End Select
        End Select
    End Function
End Class
