' STAND-IN for the HARDKey driver (a Windows DLL) with no key attached. It is not the maker's
' driver: it answers every command as the driver does when no protector is found, status 00002,
' and never 00000. Nothing here can grant a licence.

Imports System.Reflection

Public Module HARDkeyDLL

    ''' <summary>
    ''' The password the application's keys are programmed with (BrivoTro's CONST_HKPASSWORD).
    ''' </summary>
    Private Const PASSWORD As String = "YOUR_HK_PASSWORD"

    Private Const ESTADO_SIN_PROTECTOR As String = "00002"

    ''' <summary>
    ''' Takes a 200-character enciphered request and leaves in its place the enciphered reply, as
    ''' the driver does with the caller's buffer.
    ''' </summary>
    Public Function HARDkey(ByRef buffer As String) As Integer
        Dim sBox1 = Tabla("sBox1"), sBox2 = Tabla("sBox2")
        Dim pedido = Descifrar(buffer, True, sBox1, sBox2)

        ' The random prefix comes back through sBox1, then the marks at 11, 20, 26 and 31.
        Dim respuesta As String = ""
        For h = 0 To 9
            respuesta &= Chr(sBox1(Asc(pedido(h))))
        Next
        respuesta &= " 00000000 " & ESTADO_SIN_PROTECTOR & " 0000-"
        respuesta = respuesta.PadRight(200, "0"c)

        buffer = Descifrar(respuesta, False, sBox1, sBox2)
        Return CInt(ESTADO_SIN_PROTECTOR)
    End Function

    ''' <summary>
    ''' The inverse of the library's cipher round. Chained on its input it undoes EncriptaString,
    ''' which chains on the characters it produces; chained on its output it gives the text that
    ''' DesencriptaString, which chains on the characters it reads, turns back into texto.
    ''' </summary>
    Private Function Descifrar(texto As String, encadenar_entrada As Boolean, sBox1 As Integer(), sBox2 As Integer()) As String
        Dim resultado As String = ""
        Dim anterior As Integer = 0

        For k = 0 To 199
            Dim actual As Integer = Asc(texto(k))
            Dim m As Integer = actual Xor sBox1(k)
            For h = 15 To 0 Step -1
                Dim p As Integer = Asc(PASSWORD(h))
                If (h Mod 2) = 1 Then
                    m = sBox1(m) Xor sBox1(sBox2(p))
                Else
                    m = sBox2(m) Xor sBox2(sBox1(p))
                End If
            Next
            m = m Xor sBox1(anterior)
            anterior = If(encadenar_entrada, actual, m)
            resultado &= Chr(m)
        Next
        Return resultado
    End Function

    ''' <summary>
    ''' The driver and the library share the cipher tables; this stand-in takes them from the
    ''' library's RutinasSITEPRO, where they are declared.
    ''' </summary>
    Private Function Tabla(nombre As String) As Integer()
        Dim rutinas = Type.GetType("BrivoTro.RutinasSITEPRO, BrivoTro", True)
        Return CType(rutinas.GetField(nombre, BindingFlags.NonPublic Or BindingFlags.Static).GetValue(Nothing), Integer())
    End Function

End Module
