Imports System.Windows.Forms
Imports BrivoTro

''' <summary>
''' BrivoTro's connection, key commands and optional features. There is no key here: the driver's
''' stand-in answers every command with status 00002.
''' </summary>
Public Class BrivoTroTests

    ''' <summary>
    ''' The LAN and IP connections rewrite the INI file at this path, next to the running
    ''' executable. Each test writes its own starting content there first.
    ''' </summary>
    Private ReadOnly ini As String = Application.StartupPath & "\HARDKey.INI"

    <Fact>
    Public Sub ConectarLocal_es_rechazado_con_el_estado_00002()
        ' Each connection function returns False on failure. It leaves the status code in
        ' HARDKeyEstado and a readable message in HARDKEY_MENSAJE_ERROR.
        Assert.False(HARDKEYConectarLOCALOK(CONST_HARDKEY_MODULO_CP))
        Assert.Equal("00002", HARDKeyEstado)
        Assert.Equal("Error en HARDKey número 00002 - No se encontró protector", HARDKEY_MENSAJE_ERROR)
    End Sub

    <Fact>
    Public Sub ConectarLAN_borra_y_reescribe_HARDKey_INI()
        ' The LAN connection discards earlier content such as this section. Afterwards the file
        ' holds only the SOCKET and RED sections.
        File.WriteAllText(ini, "[VIEJA]" & vbCrLf & "CLAVE=1" & vbCrLf)

        Assert.False(HARDKEYConectarHLANOK(CONST_HARDKEY_MODULO_GT))

        ' The LAN message is worded differently from the local and IP ones, with a line break
        ' before the status code.
        Assert.Equal("Error de validación de la llave HARDKey." & vbCrLf & "Error: 00002 - No se encontró protector", HARDKEY_MENSAJE_ERROR)
        Assert.Equal({"[SOCKET]", "SIFACE=*", "[RED]", "AutoDesconexion= 600000", "ReintentosRed= 3", "TimeOut= 2000", "WathDogs= 60000"},
                     File.ReadAllLines(ini))
    End Sub

    <Fact>
    Public Sub ConectarIP_reemplaza_la_direccion_y_conserva_lo_demas()
        ' The lower-case key under SOCKET is found and written back in upper case with the new
        ' address. The unrelated section is kept, and RED is added at the end.
        File.WriteAllText(ini, "[SOCKET]" & vbCrLf & "siface=*" & vbCrLf & "[OTRA]" & vbCrLf & "CLAVE=1" & vbCrLf)

        Assert.False(HARDKEYConectarIPOK(CONST_HARDKEY_MODULO_CP, "127.0.0.1"))

        Assert.Equal("Error en HARDKey número 00002 - No se encontró protector", HARDKEY_MENSAJE_ERROR)
        Assert.Equal({"[SOCKET]", "SIFACE=127.0.0.1", "[OTRA]", "CLAVE=1", "[RED]", "AutoDesconexion= 600000", "ReintentosRed= 3", "TimeOut= 2000", "WathDogs= 60000"},
                     File.ReadAllLines(ini))
    End Sub

    <Fact>
    Public Sub Los_comandos_terminan_en_el_rechazo()
        ' Connecting puts the library in the state the commands run in. Its result is not checked
        ' here.
        HARDKEYConectarLOCALOK(CONST_HARDKEY_MODULO_CP)

        Dim comandos As New List(Of Action) From {
            Sub() HARDKeyVerificarConexion(),
            Sub() HARDKeyLeerCelda(CONST_HARDKEY_OPCIONALES_CELDA_FLAG1),
            Sub() HARDKeyGrabarCelda(CONST_HARDKEY_OPCIONALES_CELDA_FLAG2, 7),
            Sub() HARDKeyLeerFecha(),
            Sub() HARDKeyLeerCadena(CONST_HARDKEY_BYTE_CADENA_NUMERO_SERIAL, 6),
            Sub() HARDKeyGrabarCadena("ABC", CONST_HARDKEY_BYTE_CADENA_NUMERO_SERIAL, 3),
            Sub() HARDKeyFinConexion(CONST_HARDKEY_MODULO_CP)}
        For Each comando In comandos
            ' Clearing the status before each command shows that every command sets it itself
            ' rather than keeping the previous value.
            HARDKeyEstado = ""
            comando()
            Assert.Equal("00002", HARDKeyEstado)
        Next

        ' Without a key, the licence count comes back as Integer.MinValue and the library version
        ' as zeros. An unknown status gets a generic text that names the code.
        Assert.Equal(Integer.MinValue, HARDKeyLicenciasLAN(1))
        Assert.Equal("00000", HARDKeyVersionLibreria())
        Assert.Equal("Error desconocido número 00099", HARDKeyDescripcionEstado("00099"))
    End Sub

    <Fact>
    Public Sub Los_opcionales_no_se_habilitan_sin_llave()
        HARDKEYConectarLOCALOK(CONST_HARDKEY_MODULO_CP)

        ' Reading an option without a key gives 0.
        Assert.Equal(0S, HARDKEYLeerOpcional(CONST_HARDKEY_OPCIONALES_BIT_CP_SUELDOS))

        HARDKEY_MENSAJE_ERROR = ""
        ' Writing an option, like clearing one, first reads the enabled options, so the error
        ' names that read.
        HARDKeyGrabarOpcional(CONST_HARDKEY_OPCIONALES_BIT_CP_IVA)
        Assert.Equal("HARDKey devolvió error al invocar la lectura de los opcionales habilitados numero 00002 No se encontró protector", HARDKEY_MENSAJE_ERROR)
        Assert.Equal("00002", HARDKeyEstado)

        HARDKEY_MENSAJE_ERROR = ""
        HARDKeyBorrarOpcional(CONST_HARDKEY_OPCIONALES_BIT_CP_IVA)
        Assert.Equal("HARDKey devolvió error al invocar la lectura de los opcionales habilitados numero 00002 No se encontró protector", HARDKEY_MENSAJE_ERROR)
        ' The clear leaves the option unset, as a later read shows.
        Assert.Equal(0S, HARDKEYLeerOpcional(CONST_HARDKEY_OPCIONALES_BIT_CP_IVA))
    End Sub

End Class
