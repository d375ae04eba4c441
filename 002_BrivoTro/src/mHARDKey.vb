' Drives a HARDKey protection key through fixed-layout text frames passed to HARDkey. Each command
' builds a frame in the shared HARDKeyBuffer from a fresh CalculaRandom nonce, the connection
' number, the two key labels, a four-digit command code and its parameters. It encrypts the frame
' with EncriptaString, passes it to HARDkey, then decrypts HARDKeyBuffer and checks the reply with
' ValidaBufferHARDKey. The reply's five-digit status goes to HARDKeyEstado, and callers read
' results from fixed slices of HARDKeyBuffer, so each call overwrites the previous command's data.
' The expected order is an initialisation (LOCAL or LAN), then HARDKeyIniciarConexion, which
' stores HARDKeyNumeroConexion and MODULOS_HABILITADOS, then cell, string and option commands,
' then HARDKeyFinConexion.
Imports System.Windows.Forms

Public Module mHARDKEY

    Private Const CONST_HKCLAVE1 = "KEY01"
    Private Const CONST_HKCLAVE2 = "KEY02"
    ''' <summary>
    ''' Key for EncriptaString and DesencriptaString; they read exactly 16 of its characters, so it
    ''' must be at least that long and hold only single-byte characters.
    ''' </summary>
    Private Const CONST_HKPASSWORD = "YOUR_HK_PASSWORD"
    ''' <summary>
    ''' Zero padding appended to frames so they reach the 200 characters the cipher reads; any
    ''' characters past 200 are dropped by the cipher.
    ''' </summary>
    Private Const CONST_HKRELLENO = "00000000000000000000000000000000000000000000000000000000000000000000000000000000000000000000000000000000000000000000000000000000000000000000000000000000000000000000000000000000000000000000000000000000"
    ''' <summary>
    ''' Shared by all commands: it holds the outgoing frame, and afterwards the decrypted reply of
    ''' the last command.
    ''' </summary>
    Public HARDKeyBuffer As String
    ''' <summary>
    ''' Five-digit status of the last validated reply; String.Empty after an initialisation or when
    ''' a reply fails validation.
    ''' </summary>
    Public HARDKeyEstado As String
    Public HARDKeyLote As String
    Public HARDKeySerie As String
    ''' <summary>
    ''' Plain-text copies of the last frame sent and the reply received, kept only by some commands.
    ''' </summary>
    Public debug_send, debug_back As String
    Public HARDKEY_MENSAJE_ERROR As String = String.Empty
    ''' <summary>
    ''' Cell number whose 16 bits are read and written by the option routines below.
    ''' </summary>
    Public Const CONST_HARDKEY_OPCIONALES_CELDA_FLAG1 As Integer = 29
    Public Const CONST_HARDKEY_OPCIONALES_CELDA_FLAG2 As Integer = 30

    Public Const CONST_HARDKEY_BYTE_CADENA_FECHA_VENCIMIENTO_LICENCIA_USO As Integer = 50
    Public Const CONST_HARDKEY_BYTE_CADENA_NUMERO_SERIAL As Integer = 44

    Public HARDKeyNumeroConexion As String = String.Empty
    ''' <summary>
    ''' Appended after the two-digit module number in the connect frame.
    ''' </summary>
    Private TIPO_CONTROL_MODULAR As String = "3"

    ''' <summary>
    ''' Any value other than "LAN" selects the local initialisation.
    ''' </summary>
    Public Sub HARDKeyIniciar(ByVal Tipo As String)
        'Inicializa la conexion con el HARDKey
        If Tipo = "LAN" Then
            HARDKeyIniciarLAN()
        Else
            HARDKeyIniciarLOCAL()
        End If

    End Sub

    ''' <summary>
    ''' Sends the initialisation frame with client type 00001. The reply is decrypted but not
    ''' validated, and HARDKeyEstado is cleared, so a later status check sees only what
    ''' HARDKeyIniciarConexion sets.
    ''' </summary>
    Public Sub HARDKeyIniciarLOCAL()
        'Inicializa la conexion con el HARDKey
        Dim r As Long
        Dim version As String = "0009" 'al 06/05/2009 version del API = 9
        Dim tipocliente As String

        tipocliente = "00001"

        'calcula vector RANDOM
        Dim randomstr As String = CalculaRandom()
        ' The frame starts with the nonce and an all-zero connection number, since no connection
        ' exists yet.
        HARDKeyBuffer = randomstr & " " & "00000000" & " " & CONST_HKCLAVE1 & " " & CONST_HKCLAVE2 & " " & version & " " & tipocliente & " 00000 00000 00000 00000 00000 00000 00000 00000" & CONST_HKRELLENO
        debug_send = HARDKeyBuffer

        'Encripta el buffer
        EncriptaString(HARDKeyBuffer, CONST_HKPASSWORD)
        r = HARDkey(HARDKeyBuffer)
        DesencriptaString(HARDKeyBuffer, CONST_HKPASSWORD)
        debug_back = HARDKeyBuffer

        HARDKeyEstado = String.Empty

    End Sub

    ''' <summary>
    ''' Builds the same frame as HARDKeyIniciarLOCAL except for client type 00101.
    ''' </summary>
    Public Sub HARDKeyIniciarLAN()
        'Inicializa la conexion con el HARDKey en Red
        Dim r As Long
        Dim version As String = "0009" 'al 06/05/2009 version del API = 9
        Dim tipocliente As String = "00101" 'Tipo de conexion en la red LAN

        'calcula vector RANDOM
        Dim randomstr As String = CalculaRandom()
        HARDKeyBuffer = randomstr & " " & "00000000" & " " & CONST_HKCLAVE1 & " " & CONST_HKCLAVE2 & " " & version & " " & tipocliente & " 00000 00000 00000 00000 00000 00000 00000 00000" & CONST_HKRELLENO
        debug_send = HARDKeyBuffer

        'Encripta el buffer
        EncriptaString(HARDKeyBuffer, CONST_HKPASSWORD)
        r = HARDkey(HARDKeyBuffer)
        DesencriptaString(HARDKeyBuffer, CONST_HKPASSWORD)
        debug_back = HARDKeyBuffer

        HARDKeyEstado = String.Empty

    End Sub

    ''' <summary>
    ''' Command 0000 opens the module and is the only command that fills HARDKeyNumeroConexion and
    ''' MODULOS_HABILITADOS; every later frame carries that connection number.
    ''' </summary>
    Public Sub HARDKeyIniciarConexion(ByVal modulo As Integer)
        'Conecta un modulo
        Dim r As Long
        Dim comando As String = "0000"

        'calcula vector RANDOM
        Dim randomstr As String = CalculaRandom()
        ' Fields are the nonce, 8 zeros, the labels, the command, the module as two digits and the
        ' control type; a module above 99 formats to three digits and shifts every field after it.
        HARDKeyBuffer = randomstr & " " & "00000000" & " " & CONST_HKCLAVE1 & " " & CONST_HKCLAVE2 & " " & comando & " " & Format(modulo, "00") & " " & TIPO_CONTROL_MODULAR & CONST_HKRELLENO
        debug_send = HARDKeyBuffer

        'Encripta el buffer
        EncriptaString(HARDKeyBuffer, CONST_HKPASSWORD)
        r = HARDkey(HARDKeyBuffer)
        DesencriptaString(HARDKeyBuffer, CONST_HKPASSWORD)

        debug_back = HARDKeyBuffer

        ' If validation fails, nothing is updated here; after an Iniciar call HARDKeyEstado is
        ' still empty, so the Conectar functions below report failure.
        If ValidaBufferHARDKey(HARDKeyBuffer, randomstr) Then
            ' Substring is 0-based, so index 20 with length 5 is reply characters 21 to 25, the
            ' same slice other commands take with Mid(…, 21, 5).
            HARDKeyEstado = HARDKeyBuffer.Substring(20, 5)
            If HARDKeyEstado = "00000" Then
                HARDKeyNumeroConexion = HARDKeyBuffer.Substring(11, 8)
                ' 32 characters from index 66, one per module, where "1" means enabled.
                MODULOS_HABILITADOS = HARDKeyBuffer.Substring(66, 32)
            Else
                HARDKEY_MENSAJE_ERROR = "Error de validación de la llave HARDKey." & vbCrLf &
                                        "Error: " & HARDKeyEstado & " - " & HARDKeyDescripcionEstado(HARDKeyEstado)
                HARDKeyNumeroConexion = String.Empty
            End If
        End If


    End Sub

    ''' <summary>
    ''' numero_modulo is 1-based, so module 1 reads the first flag. The valid range is 1 to 32 once
    ''' a connection has succeeded; before that MODULOS_HABILITADOS is empty and Substring throws.
    ''' </summary>
    Public Function HARDKeyModuloHabilitado(ByVal numero_modulo As Integer) As Boolean
        Return MODULOS_HABILITADOS.Substring(numero_modulo - 1, 1) = "1"
    End Function

    Public MODULOS_HABILITADOS As String = ""

    ''' <summary>
    ''' Command 0001 reuses the stored connection number; the status is empty if the reply does not
    ''' validate.
    ''' </summary>
    Public Sub HARDKeyVerificarConexion()
        'Verifica que esté activo el ingreso del modulo
        Dim r As Long
        Dim comando As String = "0001"

        'calcula vector RANDOM
        Dim randomstr As String = CalculaRandom()
        HARDKeyBuffer = randomstr & " " & HARDKeyNumeroConexion & " " & CONST_HKCLAVE1 & " " & CONST_HKCLAVE2 & " " & comando & " 00000000000000000000000000000000000000000000000000000000000000000000000000000000000000000000000000000000000000000000000000000000000000000000000000000000000000000000000000000000000000000000000000000000"
        debug_send = HARDKeyBuffer

        'Encripta el buffer
        EncriptaString(HARDKeyBuffer, CONST_HKPASSWORD)
        r = HARDkey(HARDKeyBuffer)
        DesencriptaString(HARDKeyBuffer, CONST_HKPASSWORD)

        debug_back = HARDKeyBuffer

        If ValidaBufferHARDKey(HARDKeyBuffer, randomstr) Then
            HARDKeyEstado = Mid(HARDKeyBuffer, 21, 5)
        Else
            HARDKeyEstado = String.Empty
        End If


    End Sub

    ''' <summary>
    ''' Command 0003 reads a cell given as five digits; callers take its value from reply characters
    ''' 38 to 42 (Substring(37, 5)) when HARDKeyEstado is 00000.
    ''' </summary>
    Public Sub HARDKeyLeerCelda(ByVal numero_celda As Integer)
        Dim r As Long
        Dim comando As String = "0003"
        Dim celda As String = Format(numero_celda, "00000")

        'calcula vector RANDOM
        Dim randomstr As String = CalculaRandom()
        HARDKeyBuffer = randomstr & " " & HARDKeyNumeroConexion & " " & CONST_HKCLAVE1 & " " & CONST_HKCLAVE2 & " " & comando & " " & celda & " 00000000000000000000000000000000000000000000000000000000000000000000000000000000000000000000000000000000000000000000000000000000000000000000000000000000000000000000000000000000000000000000000000000000"
        EncriptaString(HARDKeyBuffer, CONST_HKPASSWORD)
        r = HARDkey(HARDKeyBuffer)
        DesencriptaString(HARDKeyBuffer, CONST_HKPASSWORD)

        If ValidaBufferHARDKey(HARDKeyBuffer, randomstr) Then
            HARDKeyEstado = Mid(HARDKeyBuffer, 21, 5)
        Else
            HARDKeyEstado = String.Empty
        End If


    End Sub

    ''' <summary>
    ''' Command 0010 sends no parameters; only the status is stored here, and the rest of the reply
    ''' stays in HARDKeyBuffer.
    ''' </summary>
    Public Sub HARDKeyLeerFecha()
        Dim r As Long
        Dim comando As String = "0010"

        'calcula vector RANDOM
        Dim randomstr As String = CalculaRandom()
        HARDKeyBuffer = randomstr & " " & HARDKeyNumeroConexion & " " & CONST_HKCLAVE1 & " " & CONST_HKCLAVE2 & " " & comando & " 00000000000000000000000000000000000000000000000000000000000000000000000000000000000000000000000000000000000000000000000000000000000000000000000000000000000000000000000000000000000000000000000000000000"
        EncriptaString(HARDKeyBuffer, CONST_HKPASSWORD)
        r = HARDkey(HARDKeyBuffer)
        DesencriptaString(HARDKeyBuffer, CONST_HKPASSWORD)

        If ValidaBufferHARDKey(HARDKeyBuffer, randomstr) Then
            HARDKeyEstado = Mid(HARDKeyBuffer, 21, 5)
        Else
            HARDKeyEstado = String.Empty
        End If


    End Sub

    ''' <summary>
    ''' Command 0004 writes valor as five digits; a UInt16 is at most 65535, so it always fits.
    ''' </summary>
    Public Sub HARDKeyGrabarCelda(ByVal numero_celda As Integer, ByVal valor As UInt16)
        Dim r As Long
        Dim comando As String = "0004"
        Dim celda As String = Format(numero_celda, "00000")
        Dim data As String = Format(valor, "00000")

        'calcula vector RANDOM
        Dim randomstr As String = CalculaRandom()
        HARDKeyBuffer = randomstr & " " & HARDKeyNumeroConexion & " " & CONST_HKCLAVE1 & " " & CONST_HKCLAVE2 & " " & comando & " " & celda & " " & data & CONST_HKRELLENO
        EncriptaString(HARDKeyBuffer, CONST_HKPASSWORD)
        r = HARDkey(HARDKeyBuffer)
        DesencriptaString(HARDKeyBuffer, CONST_HKPASSWORD)

        If ValidaBufferHARDKey(HARDKeyBuffer, randomstr) Then
            HARDKeyEstado = Mid(HARDKeyBuffer, 21, 5)
        Else
            HARDKeyEstado = String.Empty
        End If


    End Sub

    ''' <summary>
    ''' Command 0005 sends the start byte and the length as five digits each; the Byte parameters
    ''' limit both to 0–255.
    ''' </summary>
    Public Sub HARDKeyLeerCadena(ByVal numero_byte As Byte, ByVal largo_cadena As Byte)
        Dim r As Long
        Dim comando As String = "0005"
        Dim byte_inicial_cadena As String = Format(numero_byte, "00000")
        Dim largo_cadena_string As String = Format(largo_cadena, "00000")

        'calcula vector RANDOM
        Dim randomstr As String = CalculaRandom()
        HARDKeyBuffer = randomstr & " " & HARDKeyNumeroConexion & " " & CONST_HKCLAVE1 & " " & CONST_HKCLAVE2 & " " & comando & " " & byte_inicial_cadena & " " & largo_cadena_string & " 00000000000000000000000000000000000000000000000000000000000000000000000000000000000000000000000000000000000000000000000000000000000000000000000000000000000000000000000000000000000000000000000000000000"
        EncriptaString(HARDKeyBuffer, CONST_HKPASSWORD)
        r = HARDkey(HARDKeyBuffer)
        DesencriptaString(HARDKeyBuffer, CONST_HKPASSWORD)

        If ValidaBufferHARDKey(HARDKeyBuffer, randomstr) Then
            HARDKeyEstado = Mid(HARDKeyBuffer, 21, 5)
        Else
            HARDKeyEstado = String.Empty
        End If


    End Sub

    ''' <summary>
    ''' Command 0006 inserts cadena as given after the start and length fields; the cipher keeps
    ''' only the first 200 characters of the frame, so text beyond that is not sent.
    ''' </summary>
    Public Sub HARDKeyGrabarCadena(ByVal cadena As String,
                                   ByVal numero_byte As Byte,
                                   ByVal largo_cadena As Byte)

        Dim r As Long
        Dim comando As String = "0006"
        Dim byte_inicial_cadena As String = Format(numero_byte, "00000")
        Dim largo_cadena_string As String = Format(largo_cadena, "00000")

        'calcula vector RANDOM
        Dim randomstr As String = CalculaRandom()
        HARDKeyBuffer = randomstr & " " & HARDKeyNumeroConexion & " " & CONST_HKCLAVE1 & " " & CONST_HKCLAVE2 & " " & comando & " " & byte_inicial_cadena & " " & largo_cadena_string & " " & cadena & CONST_HKRELLENO

        EncriptaString(HARDKeyBuffer, CONST_HKPASSWORD)
        r = HARDkey(HARDKeyBuffer)
        DesencriptaString(HARDKeyBuffer, CONST_HKPASSWORD)

        If ValidaBufferHARDKey(HARDKeyBuffer, randomstr) Then
            HARDKeyEstado = Mid(HARDKeyBuffer, 21, 5)
        Else
            HARDKeyEstado = String.Empty
        End If


    End Sub


    ''' <summary>
    ''' Returns the first 10 characters of the shared buffer, where each frame carries its nonce.
    ''' </summary>
    Private Function CadenaRandom() As String
        Return HARDKeyBuffer.Substring(0, 10)
    End Function

    ''' <summary>
    ''' Command 0002 closes the module; modulo goes in as two digits, as in HARDKeyIniciarConexion.
    ''' </summary>
    Public Sub HARDKeyFinConexion(ByVal modulo As Integer)
        'Finaliza un modulo
        Dim r As Long
        Dim Random_String As String
        Dim comando As String = "0002"

        'calcula vector RANDOM
        Random_String = CalculaRandom()
        HARDKeyBuffer = Random_String & " " & HARDKeyNumeroConexion & " " & CONST_HKCLAVE1 & " " & CONST_HKCLAVE2 & " " & comando & " " & Format(modulo, "00") & " 00000000000000000000000000000000000000000000000000000000000000000000000000000000000000000000000000000000000000000000000000000000000000000000000000000000000000000000000000000000000000000000000000000000"
        debug_send = HARDKeyBuffer

        'Encripta el buffer
        EncriptaString(HARDKeyBuffer, CONST_HKPASSWORD)
        r = HARDkey(HARDKeyBuffer)
        DesencriptaString(HARDKeyBuffer, CONST_HKPASSWORD)
        debug_back = HARDKeyBuffer

        If ValidaBufferHARDKey(HARDKeyBuffer, Random_String) Then
            HARDKeyEstado = Mid(HARDKeyBuffer, 21, 5)
        Else
            HARDKeyEstado = String.Empty
        End If


    End Sub

    ''' <summary>
    ''' Maps known status codes to Spanish messages; any other code, including an empty status,
    ''' falls through to the generic text with the code appended.
    ''' </summary>
    Public Function HARDKeyDescripcionEstado(ByVal EstadoHARDKey As String) As String
        'Devuelve descripcion de estado del HARDKEY
        Select Case EstadoHARDKey
            Case "00000"
                Return "El comando se completó con exito"

            Case "00002"
                Return "No se encontró protector"

            Case "00004"
                Return "Formato de cadena incorrecto"

            Case "00010"
                Return "Número de conexión no válida"

            Case "00011"
                Return "Se superó límite de usuarios"

            Case "00012"
                Return "Módulo yá en uso por la aplicación"

            Case "00013"
                Return "Módulo no levantado por aplicación"

            Case "00020"
                Return "No hay drivers HARDkey instalados"

            Case "00021"
                Return "Versión de drivers obsoleta"

            Case Else
                Return "Error desconocido número " & EstadoHARDKey

        End Select
    End Function

    ''' <summary>
    ''' The version getters read fixed slices of whatever reply HARDKeyBuffer holds (characters
    ''' 38–42, 44–48 and 50–54), so they are meaningful only right after a reply that carries those
    ''' fields.
    ''' </summary>
    Public Function HARDKeyVersionLibreria() As String
        Return HARDKeyBuffer.Substring(37, 5)
    End Function

    Public Function HARDKeyVersionDrivers() As String
        Return HARDKeyBuffer.Substring(43, 5)
    End Function

    Public Function HARDKeyVersionServer() As String
        Return HARDKeyBuffer.Substring(49, 5)
    End Function

    ''' <summary>
    ''' Reads the given cell and returns the high byte of its 16-bit value; for example 01282 =
    ''' 5×256 + 2 gives 5. Integer.MinValue signals a failed read, and a non-numeric field makes
    ''' UInt16.Parse throw.
    ''' </summary>
    Public Function HARDKeyLicenciasLAN(ByVal posicion As Integer) As Integer
        HARDKeyLeerCelda(posicion)
        Dim bufferdone As String

        If HARDKeyEstado = "00000" Then
            bufferdone = HARDKeyBuffer.Substring(37, 5)
            Dim usuariosvalor As UInt16 = UInt16.Parse(bufferdone)
            HARDKeyLicenciasLAN = (usuariosvalor >> 8) And 255
        Else
            HARDKeyLicenciasLAN = Integer.MinValue
        End If
    End Function

    ''' <summary>
    ''' Removes any existing HARDKey.INI so the settings below are written to a fresh file; if the
    ''' file is still there after the delete attempt, the function stops and reports the exception
    ''' message.
    ''' </summary>
    Public Function HARDKEYConectarHLANOK(ByVal modulo As Integer) As Boolean
        Dim ErrorBorradoINI As Exception = Nothing

        If IO.File.Exists(Application.StartupPath & "\HARDKey.INI") Then
            Try
                IO.File.Delete(Application.StartupPath & "\HARDKey.INI")
            Catch myException As Exception
                ErrorBorradoINI = myException
            End Try
        End If

        If IO.File.Exists(Application.StartupPath & "\HARDKey.INI") Then
            HARDKEY_MENSAJE_ERROR = "La comprobación de la llave en red de tipo LAN requiere la eliminación del archivo HARDKey.INI pero fue imposible hacerlo." & vbCrLf & vbCrLf & "el motivo indicado por Windows es el sieguiente: " & ErrorBorradoINI.Message
            Return False
        End If

        ' SIFACE is "*" here, while HARDKEYConectarIPOK writes a specific IP; Str pads positive
        ' numbers with a leading space, so Str(3) is " 3".
        Call Grabar_Ini("SOCKET", "SIFACE", "*", Application.StartupPath & "\HARDKey.INI")
        Call Grabar_Ini("RED", "AutoDesconexion", Str(600000), Application.StartupPath & "\HARDKey.INI")
        Call Grabar_Ini("RED", "ReintentosRed", Str(3), Application.StartupPath & "\HARDKey.INI")
        Call Grabar_Ini("RED", "TimeOut", Str(2000), Application.StartupPath & "\HARDKey.INI")
        Call Grabar_Ini("RED", "WathDogs", Str(60000), Application.StartupPath & "\HARDKey.INI")

        'ABRE EL HARDKEY
        HARDKeyIniciarLAN()
        ' Order matters: the LAN initialisation must run first, and then the connect command sets
        ' HARDKeyEstado.
        HARDKeyIniciarConexion(modulo)
        If HARDKeyEstado = "00000" Then
            Return True
        Else
            HARDKEY_MENSAJE_ERROR = "Error de validación de la llave HARDKey." & vbCrLf &
                                    "Error: " & HARDKeyEstado & " - " & HARDKeyDescripcionEstado(HARDKeyEstado)
            Return False
        End If

    End Function

    ''' <summary>
    ''' Local variant that touches no INI file; on failure the message comes from CODIGO_ERROR.
    ''' </summary>
    Public Function HARDKEYConectarLOCALOK(ByVal modulo As Integer) As Boolean

        HARDKeyIniciarLOCAL()
        HARDKeyIniciarConexion(modulo)

        If HARDKeyEstado = "00000" Then
            Return True
        Else
            HARDKEY_MENSAJE_ERROR = CODIGO_ERROR()
            Return False
        End If

    End Function

    ''' <summary>
    ''' Writes the same INI keys with the given IP but, unlike HARDKEYConectarHLANOK, without
    ''' deleting the file first.
    ''' </summary>
    Public Function HARDKEYConectarIPOK(ByVal modulo As Integer, ByVal IP As String) As Boolean

        Call Grabar_Ini("SOCKET", "SIFACE", IP, Application.StartupPath & "\HARDKey.INI")
        Call Grabar_Ini("RED", "AutoDesconexion", Str(600000), Application.StartupPath & "\HARDKey.INI")
        Call Grabar_Ini("RED", "ReintentosRed", Str(3), Application.StartupPath & "\HARDKey.INI")
        Call Grabar_Ini("RED", "TimeOut", Str(2000), Application.StartupPath & "\HARDKey.INI")
        Call Grabar_Ini("RED", "WathDogs", Str(60000), Application.StartupPath & "\HARDKey.INI")

        'ABRE EL HARDKEY
        HARDKeyIniciarLAN()
        HARDKeyIniciarConexion(modulo)

        If HARDKeyEstado = "00000" Then
            Return True
        Else
            HARDKEY_MENSAJE_ERROR = CODIGO_ERROR()
            Return False
        End If

    End Function

    ''' <summary>
    ''' Returns 1 when the given bit of cell 29 is set, and 0 otherwise. For example, a cell value
    ''' of 00024 is binary 11000: bit 4 gives 24 And 16 = 16, so 1, while bit 1 gives 0. A bit above
    ''' 15 makes CUShort overflow and throw.
    ''' </summary>
    Public Function HARDKEYLeerOpcional(ByVal bit As Byte) As Short
        '16 bits starts from 0
        'si 0 > No habilitado
        'si 1 > Habilitado
        'En caso de error > retorna 0 no habilitado
        Dim EstadoFirm As String
        Dim EstadoFlag As UShort

        HARDKeyLeerCelda(mHARDKEY.CONST_HARDKEY_OPCIONALES_CELDA_FLAG1)
        If (HARDKeyEstado = "00000") Then

            EstadoFirm = HARDKeyBuffer.Substring(37, 5)

            If UShort.TryParse(EstadoFirm, EstadoFlag) Then
                If (EstadoFlag And CUShort(System.Math.Pow(2, bit))) <> 0 Then
                    HARDKEYLeerOpcional = 1
                Else
                    HARDKEYLeerOpcional = 0
                End If
            Else
                HARDKEYLeerOpcional = 0

            End If
        Else
            HARDKEYLeerOpcional = 0
        End If

    End Function

    ''' <summary>
    ''' Read-modify-write of cell 29 that sets one bit and keeps the others; for example 24 with bit
    ''' 1 becomes 26. If the read reports an error, the message is set but the write still runs,
    ''' using whatever parses from characters 38–42, or 0.
    ''' </summary>
    Public Sub HARDKeyGrabarOpcional(ByVal bit As Byte)
        '16 bits starts from 0
        Dim EstadoFlag As UShort
        Dim EstadoFirm As String

        HARDKeyLeerCelda(mHARDKEY.CONST_HARDKEY_OPCIONALES_CELDA_FLAG1)
        If (HARDKeyEstado <> "00000") Then
            HARDKEY_MENSAJE_ERROR = "HARDKey devolvió error al invocar la lectura de los opcionales habilitados numero " & HARDKeyEstado & " " & HARDKeyDescripcionEstado(HARDKeyEstado)
        End If

        EstadoFirm = HARDKeyBuffer.Substring(37, 5)

        If Not (UShort.TryParse(EstadoFirm, EstadoFlag)) Then
            EstadoFlag = 0
        End If

        HARDKeyGrabarCelda(mHARDKEY.CONST_HARDKEY_OPCIONALES_CELDA_FLAG1, EstadoFlag Or CUShort(System.Math.Pow(2, bit)))

    End Sub

    ''' <summary>
    ''' Clears one bit of cell 29 and keeps the rest, using the same read-then-write sequence as
    ''' HARDKeyGrabarOpcional; for example 26 with bit 4 becomes 10.
    ''' </summary>
    Public Sub HARDKeyBorrarOpcional(ByVal bit As Byte)
        '16 bits starts from 0
        Dim EstadoFlag As UShort
        Dim EstadoFirm As String

        HARDKeyLeerCelda(mHARDKEY.CONST_HARDKEY_OPCIONALES_CELDA_FLAG1)
        If (HARDKeyEstado <> "00000") Then
            HARDKEY_MENSAJE_ERROR = "HARDKey devolvió error al invocar la lectura de los opcionales habilitados numero " & HARDKeyEstado & " " & HARDKeyDescripcionEstado(HARDKeyEstado)
        End If

        EstadoFirm = HARDKeyBuffer.Substring(37, 5)

        If Not (UShort.TryParse(EstadoFirm, EstadoFlag)) Then
            EstadoFlag = 0
        End If

        HARDKeyGrabarCelda(mHARDKEY.CONST_HARDKEY_OPCIONALES_CELDA_FLAG1, EstadoFlag And (Not CUShort(System.Math.Pow(2, bit))))

    End Sub

    ''' <summary>
    ''' Builds the failure text from the current HARDKeyEstado, so it must be called before another
    ''' command overwrites that status.
    ''' </summary>
    Private Function CODIGO_ERROR() As String

        Return "Error en HARDKey número " & HARDKeyEstado & " - " & HARDKeyDescripcionEstado(HARDKeyEstado)

    End Function

End Module
