Imports DrabeTor

''' <summary>
''' DrabeTor's paths file and TP-M's local settings, each in a fresh folder.
''' </summary>
Public Class DrabeTorTests

    ''' <summary>
    ''' A unique folder per test instance keeps one test from reading the files another test left.
    ''' </summary>
    Private ReadOnly carpeta As String = Path.Combine(Path.GetTempPath(), "drabetor-" & Guid.NewGuid().ToString("N"))

    Public Sub New()
        Directory.CreateDirectory(carpeta)
    End Sub

    <Fact>
    Public Sub Init_crea_PATH_CONFIGURACION_y_conserva_lo_grabado()
        ' Init looks for PATH_CONFIGURACION.XML in PATH_ARCHIVOS_DE_PROGRAMA. Pointing that at the
        ' empty folder makes Init create the file.
        AlroTro.PATH_ARCHIVOS_DE_PROGRAMA = carpeta

        oConfiguracionPATHs.Init()

        Assert.True(File.Exists(Path.Combine(carpeta, "PATH_CONFIGURACION.XML")))
        Assert.Equal(1, oConfiguracionPATHs.VERSION)
        Dim paths = oConfiguracionPATHs.PATHS
        Assert.Equal(1, paths.Count)
        ' A new file starts at version 1 with a single non-empty path.
        Assert.NotEqual("", paths(0))

        paths.Add("/otra/carpeta")
        ' PATHS hands out a copy, so adding to it changes nothing until the list is assigned back.
        Assert.Equal(1, oConfiguracionPATHs.PATHS.Count)
        oConfiguracionPATHs.PATHS = paths
        ' Grabar writes the list. The second Init reads it back and keeps version 1, rather than
        ' starting over.
        oConfiguracionPATHs.Grabar()

        oConfiguracionPATHs.Init()
        Assert.Equal(paths, oConfiguracionPATHs.PATHS)
        Assert.Equal(1, oConfiguracionPATHs.VERSION)
    End Sub

    <Fact>
    Public Sub ConfiguracionLocal_nace_de_la_plantilla_y_relee_lo_grabado()
        ' The local settings file is kept in PATH_ACTUAL, not in the program folder.
        oConfiguracionPATHs.PATH_ACTUAL = carpeta

        oConfiguracionLocalTP_M.Init()

        Assert.True(File.Exists(Path.Combine(carpeta, "CONFIGURACION_LOCAL_TP_M.XML")))
        Assert.Equal("", oConfiguracionLocalTP_M.SERVIDOR_SQLSERVER)
        Assert.Empty(oConfiguracionLocalTP_M.LISTA_RELOJES)
        ' A file made from the template gives an empty server, no clocks and a download frequency
        ' of 1.
        Assert.Equal(1S, oConfiguracionLocalTP_M.FRECUENCIA_DESCARGA_FICHADAS)

        oConfiguracionLocalTP_M.SERVIDOR_SQLSERVER = "127.0.0.1"
        oConfiguracionLocalTP_M.INSTANCIA_SQLSERVER = "TP"
        oConfiguracionLocalTP_M.LOGIN_NAME_SQLSERVER = "sa"
        oConfiguracionLocalTP_M.PASSWORD_SQLSERVER = "clave"
        oConfiguracionLocalTP_M.NOMBRE_BASE_DATOS = "TP"
        oConfiguracionLocalTP_M.LISTA_RELOJES = New List(Of Short) From {3, 1}
        oConfiguracionLocalTP_M.FRECUENCIA_DESCARGA_FICHADAS = 15
        ' A list taken from the property is a copy.
        oConfiguracionLocalTP_M.LISTA_RELOJES.Add(9)
        oConfiguracionLocalTP_M.Grabar()

        oConfiguracionLocalTP_M.Init()
        Assert.Equal("127.0.0.1", oConfiguracionLocalTP_M.SERVIDOR_SQLSERVER)
        Assert.Equal("TP", oConfiguracionLocalTP_M.INSTANCIA_SQLSERVER)
        Assert.Equal("sa", oConfiguracionLocalTP_M.LOGIN_NAME_SQLSERVER)
        Assert.Equal("clave", oConfiguracionLocalTP_M.PASSWORD_SQLSERVER)
        Assert.Equal("TP", oConfiguracionLocalTP_M.NOMBRE_BASE_DATOS)
        ' The list read back keeps the order it was assigned in, 3 then 1, and lacks the 9 that
        ' was added only to a copy.
        Assert.Equal(New List(Of Short) From {3, 1}, oConfiguracionLocalTP_M.LISTA_RELOJES)
        Assert.Equal(15S, oConfiguracionLocalTP_M.FRECUENCIA_DESCARGA_FICHADAS)
    End Sub

End Class
