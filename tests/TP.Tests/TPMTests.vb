Imports System.Windows.Forms
Imports AlroTro
Imports DrabeTor
Imports TP_M

''' <summary>
''' TP-M from its start, on a fresh database of the SQL Server stand-in with its two clocks (1: ZK at
''' 127.0.0.1:4370; 2: Anviz at localhost with no port), and clock device files in a fresh folder.
''' </summary>
Public Class TPMTests
    Implements IDisposable

    ''' <summary>
    ''' Each test gets its own database, with the two clocks from BaseTP, and its own folder for
    ''' device files.
    ''' </summary>
    Private ReadOnly base As String = BaseTP.Nueva()
    Private ReadOnly carpeta As String = Path.Combine(Path.GetTempPath(), "tpm-" & Guid.NewGuid().ToString("N"))
    Private ReadOnly dia As New Date(2026, 12, 14)

    Public Sub New()
        Directory.CreateDirectory(carpeta)
        ' The clock downloads take their records from files in the folder named by TP_RELOJES,
        ' which is where Dispositivo writes them.
        Environment.SetEnvironmentVariable("TP_RELOJES", carpeta)
        ' The local settings file is kept in the same folder. Init makes it from the template, so
        ' each test starts with empty local settings.
        oConfiguracionPATHs.PATH_ACTUAL = carpeta
        oConfiguracionLocalTP_M.Init()
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Windows left open, including those the program opened itself, are disposed. Otherwise a
        ' Vigia in the next test could pick them up from Application.OpenForms.
        For Each ventana In Application.OpenForms.Cast(Of Form)().ToList()
            ventana.Dispose()
        Next
    End Sub

    Private Sub Dispositivo(direccion As String, ParamArray lineas As String())
        ' Each device gets one file, named after its address plus .txt, with one record per line
        ' in the form the downloads read.
        File.WriteAllLines(Path.Combine(carpeta, direccion & ".txt"), lineas)
    End Sub

    Private Shared Function Monitor(ParamArray relojes As Short()) As frmMonitor
        ' The clock list is set in the local settings before the window is made and shown, because
        ' the window's status strip already shows the list right after Show.
        oConfiguracionLocalTP_M.LISTA_RELOJES = relojes.ToList()
        Dim ventana As New frmMonitor
        ventana.Show()
        Return ventana
    End Function

    <Fact>
    Public Sub Paths_toma_el_elegido_y_Esc_cancela()
        AlroTro.PATH_ARCHIVOS_DE_PROGRAMA = carpeta
        ' Init creates the paths file in the test folder. The list is then replaced with two known
        ' entries.
        oConfiguracionPATHs.Init()
        oConfiguracionPATHs.PATHS = New List(Of String) From {"/datos/uno", "/datos/dos"}

        Using ventana As New frmPaths
            ventana.Show()
            Dim lista = Control(Of ListView)(ventana, "lv")
            lista.Items(1).Selected = True
            lista.Items(0).Selected = False
            ' Return on the list takes the selected item and hides the window with CANCELADO
            ' False. The chosen path is in the item's second column.
            Tecla(lista, Keys.Return)
            Assert.False(ventana.CANCELADO)
            Assert.False(ventana.Visible)
            Assert.Equal("/datos/dos", lista.SelectedItems(0).SubItems(1).Text)
        End Using

        Using ventana As New frmPaths
            ventana.Show()
            ' Escape sent to the window, not to the list, hides it and marks it cancelled.
            Tecla(ventana, Keys.Escape)
            Assert.True(ventana.CANCELADO)
            Assert.False(ventana.Visible)
        End Using
    End Sub

    <Fact>
    Public Sub Base_de_datos_se_guarda_solo_donde_existe()
        ' The stored location is saved first, to show later that a refused search does not
        ' overwrite it.
        Dim antes = {oConfiguracionLocalTP_M.SERVIDOR_SQLSERVER, oConfiguracionLocalTP_M.LOGIN_NAME_SQLSERVER, oConfiguracionLocalTP_M.NOMBRE_BASE_DATOS}
        Using ventana As New frmBase_datos_buscar, mensajes As New Vigia()
            ventana.Show()
            Control(Of TextBox)(ventana, "txtServidor").Text = SERVIDOR
            Control(Of TextBox)(ventana, "txtInstancia").Text = INSTANCIA
            Control(Of TextBox)(ventana, "txtLogin").Text = LOGIN
            Control(Of TextBox)(ventana, "txtPassword").Text = PASSWORD
            Control(Of TextBox)(ventana, "txtBaseDatos").Text = "NO_EXISTE"
            ' With a database name the server lacks, Return keeps the window open and marks it
            ' cancelled. It shows a single message, which Vigia reads and closes.
            Tecla(ventana, Keys.Return)
            Assert.True(ventana.Visible)
            Assert.True(ventana.cancelado)
            Assert.Contains("no contiene la base de datos NO_EXISTE", Assert.Single(mensajes.Textos))
            ' The refused location is not kept.
            oConfiguracionLocalTP_M.Init()
            Assert.Equal(antes, {oConfiguracionLocalTP_M.SERVIDOR_SQLSERVER, oConfiguracionLocalTP_M.LOGIN_NAME_SQLSERVER, oConfiguracionLocalTP_M.NOMBRE_BASE_DATOS})

            Control(Of TextBox)(ventana, "txtBaseDatos").Text = base
            ' With the real name, the window hides without cancelling. The location is written to
            ' the local settings and also becomes the shared connection setting.
            Tecla(ventana, Keys.Return)
            Assert.False(ventana.Visible)
            Assert.False(ventana.cancelado)
        End Using
        ' Kept in the local configuration and as the connection.
        oConfiguracionLocalTP_M.Init()
        Assert.Equal(base, oConfiguracionLocalTP_M.NOMBRE_BASE_DATOS)
        Assert.Equal(SERVIDOR, oConfiguracionLocalTP_M.SERVIDOR_SQLSERVER)
        Assert.Equal(base, NOMBRE_BASE_DATOS)

        Using ventana As New frmBase_datos_buscar
            ventana.Show()
            ' A new search window starts from the stored database name.
            Assert.Equal(base, Control(Of TextBox)(ventana, "txtBaseDatos").Text)
            Tecla(ventana, Keys.Escape)
            Assert.True(ventana.cancelado)
        End Using
    End Sub

    <Fact>
    Public Sub Monitor_muestra_la_empresa_y_los_relojes_o_el_aviso()
        ' With clocks configured, the status strip shows the company name and the clock count, and
        ' the clock panel shows instead of the warning.
        Using ventana = Monitor(1, 2)
            Assert.Equal("Empresa de Prueba", Etiqueta(ventana, "ss", "NombreToolStripStatusLabel1"))
            Assert.Equal("2 RELOJES", Etiqueta(ventana, "ss", "ListaRelojesToolStripStatusLabel1"))
            Assert.True(Control(Of Panel)(ventana, "PanelReloj").Visible)
            Assert.False(Control(Of Panel)(ventana, "PanelExclamacion").Visible)
        End Using
        ' With no clocks, the warning panel shows and the status text asks the user to configure
        ' clocks.
        Using ventana = Monitor()
            Assert.True(Control(Of Panel)(ventana, "PanelExclamacion").Visible)
            Assert.False(Control(Of Panel)(ventana, "PanelReloj").Visible)
            Assert.Equal("ERROR: No había relojes para consultar. Configurar y reintentar.", Etiqueta(ventana, "ss", "TextoProcesoToolStripStatusLabel3"))
        End Using
    End Sub

    <Fact>
    Public Sub Descarga_ZK_graba_solo_las_nuevas()
        ' The device holds three records, and the first one matches a row already stored by hand
        ' for the same employee and time.
        Dispositivo("127.0.0.21", "1001;2026-12-14 08:00:05;0", "1001;2026-12-14 12:01:00;1", "1002;2026-12-14 08:10:00;5")
        EnTransaccion(Sub(trs) oMOVIMIENTOS_FICHADAS.INSERT(trs, "1001", dia.AddHours(8).AddSeconds(5), TiposFichadaENUM.Entrada, TiposRegistroFichadaENUM.Manual, ""))

        Using ventana = Monitor(1)
            ' Only the two records not yet stored are inserted. The stored one keeps its manual
            ' registration type, so the download does not overwrite it.
            Assert.True(ventana.DescargaFichadasZK("127.0.0.21", 4370))
            Assert.StartsWith("2 fichadas nuevas de 3 fichadas en el dispositivo a las ", Etiqueta(ventana, "ss", "TextoProcesoToolStripStatusLabel3"))
        End Using
        Assert.Equal(TiposRegistroFichadaENUM.Manual, oMOVIMIENTOS_FICHADAS.TIPO_REGISTRO("1001", dia.AddHours(8).AddSeconds(5)))
        ' The stored kinds follow each record's last field: the record with 1 becomes Salida and
        ' the one with 5 becomes Inesperado, both registered as Automatico.
        Assert.Equal(TiposFichadaENUM.Salida, oMOVIMIENTOS_FICHADAS.TIPO_FICHADA("1001", New Date(2026, 12, 14, 12, 1, 0)))
        Assert.Equal(TiposRegistroFichadaENUM.Automatico, oMOVIMIENTOS_FICHADAS.TIPO_REGISTRO("1001", New Date(2026, 12, 14, 12, 1, 0)))
        Assert.Equal(TiposFichadaENUM.Inesperado, oMOVIMIENTOS_FICHADAS.TIPO_FICHADA("1002", New Date(2026, 12, 14, 8, 10, 0)))
        ' Three rows: the manual one plus the two new ones.
        Assert.Equal(3, Tabla("SELECT * FROM MOVIMIENTOS_FICHADAS").Rows.Count)

        ' A second download stores nothing twice.
        Using ventana = Monitor(1)
            ' A second download of the same device finds all three records already stored.
            ventana.DescargaFichadasZK("127.0.0.21", 4370)
            Assert.StartsWith("0 fichadas nuevas de 3 ", Etiqueta(ventana, "ss", "TextoProcesoToolStripStatusLabel3"))
        End Using
    End Sub

    <Fact>
    Public Sub Descarga_Anviz_graba_solo_las_nuevas()
        ' The second device kind has its own codes in the last field: the asserts below expect 128
        ' to be stored as Entrada and 129 as Salida. The manual row again matches one record.
        Dispositivo("127.0.0.22", "2001;2026-12-14 07:58:00;128", "2001;2026-12-14 16:02:30;129", "2002;2026-12-14 08:03:00;128")
        EnTransaccion(Sub(trs) oMOVIMIENTOS_FICHADAS.INSERT(trs, "2002", dia.AddHours(8).AddMinutes(3), TiposFichadaENUM.Entrada, TiposRegistroFichadaENUM.Manual, ""))

        Using ventana = Monitor(2)
            Assert.True(ventana.DescargaFichadasANVIZ("127.0.0.22", 5010))
            Assert.StartsWith("2 fichadas nuevas de 3 fichadas en el dispositivo a las ", Etiqueta(ventana, "ss", "TextoProcesoToolStripStatusLabel3"))
        End Using
        Assert.Equal(TiposFichadaENUM.Entrada, oMOVIMIENTOS_FICHADAS.TIPO_FICHADA("2001", dia.AddHours(7).AddMinutes(58)))
        Assert.Equal(TiposFichadaENUM.Salida, oMOVIMIENTOS_FICHADAS.TIPO_FICHADA("2001", New Date(2026, 12, 14, 16, 2, 30)))
        Assert.Equal(TiposRegistroFichadaENUM.Automatico, oMOVIMIENTOS_FICHADAS.TIPO_REGISTRO("2001", New Date(2026, 12, 14, 16, 2, 30)))
        Assert.Equal(3, Tabla("SELECT * FROM MOVIMIENTOS_FICHADAS").Rows.Count)
    End Sub

    <Fact>
    Public Sub Reloj_sin_puerto_o_sin_IP_se_informa_y_se_salta()
        Dispositivo("127.0.0.1", "1001;2026-12-14 08:00:00;0")
        Using ventana = Monitor(2)
            ' Calling Timer1_Tick runs one polling pass at once. Clock 2 has no port, which reads
            ' as Integer.MinValue, so it is reported and skipped, and the port box stays empty.
            Evento(ventana, "Timer1_Tick", ventana, EventArgs.Empty)
            Assert.Equal("Puerto de dispositivo inválido.", Etiqueta(ventana, "ss", "TextoProcesoToolStripStatusLabel3"))
            Assert.Equal("", Control(Of TextBox)(ventana, "txtPuerto").Text)
        End Using

        ' A clock with an empty IP is reported instead of polled. Neither pass stores any record.
        EnTransaccion(Sub(trs) oTABLA_RELOJES.INSERT(trs, 3, "Sin IP", "", 4370, TiposRelojENUM.ZK))
        Using ventana = Monitor(3)
            Evento(ventana, "Timer1_Tick", ventana, EventArgs.Empty)
            Assert.Equal("IP de dispositivo inválido.", Etiqueta(ventana, "ss", "TextoProcesoToolStripStatusLabel3"))
        End Using
        Assert.Equal(0, Tabla("SELECT * FROM MOVIMIENTOS_FICHADAS").Rows.Count)
    End Sub

    <Fact>
    Public Sub Reloj_que_no_responde_se_informa()
        Using ventana = Monitor(1)
            ' There is no device file for clock 1 here, so the pass fails to connect and shows an
            ' error code. The direct download of the other kind also fails, reporting it without a
            ' code and returning False.
            Evento(ventana, "Timer1_Tick", ventana, EventArgs.Empty)
            Assert.Equal("No se pudo conectar. Error: -1", Etiqueta(ventana, "ss", "TextoProcesoToolStripStatusLabel3"))
            Assert.False(ventana.DescargaFichadasANVIZ("127.0.0.23", 5010))
            Assert.Equal("No se pudo conectar.", Etiqueta(ventana, "ss", "TextoProcesoToolStripStatusLabel3"))
        End Using
    End Sub

    <Fact>
    Public Sub Selector_lista_los_relojes_y_devuelve_el_elegido()
        Using ventana As New frmBuscar_tabla_relojes
            ventana.Show()
            Dim lista = Control(Of ListView)(ventana, "lv")
            ' The selector lists the clocks with their descriptions in the third column and shows
            ' their count in its status strip.
            Assert.Equal({"Entrada", "Planta"}, lista.Items.Cast(Of ListViewItem).Select(Function(i) i.SubItems(2).Text))
            Assert.Equal("REGISTROS: 2", Etiqueta(ventana, "StatusStrip1", "RegistrosToolStripStatusLabel"))
            lista.Items(0).Selected = False
            lista.Items(1).Selected = True
            ' F12 confirms the selected row, and CODIGO then holds its code as a Short. Escape
            ' cancels.
            Tecla(ventana, Keys.F12)
            Assert.False(ventana.CANCELADO)
            Assert.Equal(2S, ventana.CODIGO)
        End Using
        Using ventana As New frmBuscar_tabla_relojes
            ventana.Show()
            Tecla(ventana, Keys.Escape)
            Assert.True(ventana.CANCELADO)
        End Using
    End Sub

    <Fact>
    Public Sub Click_en_los_relojes_agrega_el_elegido()
        ' Vigia calls this when the monitor opens the selector. It picks the second clock and
        ' confirms with F12.
        Dim elegir = Sub(selector As Form)
                         Dim lista = Control(Of ListView)(selector, "lv")
                         lista.Items(0).Selected = False
                         lista.Items(1).Selected = True
                         Tecla(selector, Keys.F12)
                     End Sub
        Using ventana = Monitor(1), selector As New Vigia("frmBuscar_tabla_relojes", elegir)
            ' Clicking the clock count opens the selector. The chosen clock is added, the count
            ' updates, and the monitor is enabled again once the selector closes.
            Control(Of StatusStrip)(ventana, "ss").Items("ListaRelojesToolStripStatusLabel1").PerformClick()
            Assert.Equal("2 RELOJES", Etiqueta(ventana, "ss", "ListaRelojesToolStripStatusLabel1"))
            Assert.True(ventana.Enabled)
        End Using
        ' The new clock is saved to the local settings after the clock that was already there.
        oConfiguracionLocalTP_M.Init()
        Assert.Equal(New List(Of Short) From {1, 2}, oConfiguracionLocalTP_M.LISTA_RELOJES)
    End Sub

    <Fact>
    Public Sub Minimizar_oculta_la_ventana_tras_el_icono()
        Using ventana = Monitor(1)
            ' The window hides itself after minimizing, but only as messages are handled, so the
            ' test pumps the message loop for up to five seconds.
            ventana.WindowState = FormWindowState.Minimized
            Dim limite = Date.Now.AddSeconds(5)
            Do While ventana.Visible AndAlso Date.Now < limite
                Application.DoEvents()
            Loop
            Assert.False(ventana.Visible)

            ' A double click on the tray icon brings it back.
            Evento(ventana, "NotifyIcon1_MouseDoubleClick", ventana, New MouseEventArgs(MouseButtons.Left, 2, 0, 0, 0))
            Application.DoEvents()
            Assert.True(ventana.Visible)
            Assert.Equal(FormWindowState.Normal, ventana.WindowState)
        End Using
    End Sub

End Class
