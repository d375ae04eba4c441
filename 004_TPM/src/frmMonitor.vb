' Runs a tray monitor that periodically downloads attendance records from each configured clock
' device and saves the new ones to SQL Server. Load reads the clock list and download frequency
' from the local configuration and starts a 10-second timer. Each tick, once enough minutes have
' passed, walks the list and dispatches each clock to the ZK or ANVIZ reader by its type. Both
' readers fill a DataSetIMPORTAR_FICHADAS, flag records already stored, and hand it to
' GrabarFichadas, which inserts the rest in one transaction. A busy flag keeps passes from
' overlapping, and a close flag lets the loops stop and end the process.
Imports System.Linq
Imports System.Runtime.InteropServices
Imports AlroTro.mTipos
Imports AlroTro.oTABLA_PARAMETROS
Imports DrabeTor.oConfiguracionLocalTP_M
Imports AlroTro.oTABLA_RELOJES
Imports System.Data.SqlClient
Imports AlroTro.oMOVIMIENTOS_FICHADAS
Imports AlroTro.oTIPOS_RELOJ

Public Class frmMonitor

    ''' <summary>
    ''' Starts at DateTime.MinValue so the first tick after Load always downloads; set to Now after
    ''' each full pass over the clocks.
    ''' </summary>
    Private hora_ultima_descarga As Date
    ''' <summary>
    ''' True while a pass runs; Timer1_Tick returns at once while it is set, because the readers
    ''' call DoEvents and another tick can fire mid-pass.
    ''' </summary>
    Private proceso_lectura_fichadas_activo As Boolean = False

    ''' <summary>
    ''' Set by FormClosing when the user cancels a running download; the read and save loops check
    ''' it after each record, and the readers and GrabarFichadas then end the process with End.
    ''' </summary>
    Private cerrar_programa As Boolean = False
    Private en_bandeja As Boolean = False

    ''' <summary>
    ''' One device object reused for every ZK clock; each ZK download connects it and disconnects it
    ''' again.
    ''' </summary>
    Private axCZKEM1 As New zkemkeeper.CZKEM
    ''' <summary>
    ''' Stays Nothing while the configured list is empty, and Load uses that to decide whether to
    ''' start the timer.
    ''' </summary>
    Private lista_relojes As List(Of Short)

    Private Sub frmMonitor_Load(sender As Object, e As EventArgs) Handles MyBase.Load

        NombreToolStripStatusLabel1.Text = NOMBRE_EMPRESA

        ' An empty configured list is not copied, so lista_relojes keeps its previous value.
        If oConfiguracionLocalTP_M.LISTA_RELOJES.Count <> 0 Then

            lista_relojes = oConfiguracionLocalTP_M.LISTA_RELOJES
            ListaRelojesToolStripStatusLabel1.Text = CStr(lista_relojes.Count) + " RELOJES"
        End If

        ' Minutes between passes; Timer1_Tick compares it with the minutes since
        ' hora_ultima_descarga.
        FRECUENCIA_DESCARGA = oConfiguracionLocalTP_M.FRECUENCIA_DESCARGA_FICHADAS

        ' Reset so the next tick downloads at once, also when Load is rerun after a clock is
        ' added.
        hora_ultima_descarga = DateTime.MinValue

        If Not lista_relojes Is Nothing Then
            ' The timer only polls every 10 seconds; the actual spacing of downloads is
            ' FRECUENCIA_DESCARGA minutes.
            Timer1.Interval = 10000
            Timer1.Start()
            PanelReloj.Visible = True
            PanelExclamacion.Visible = False
        Else
            PanelReloj.Visible = False
            PanelExclamacion.Visible = True
            TextoProcesoToolStripStatusLabel3.Text = "ERROR: No había relojes para consultar. Configurar y reintentar."

        End If
    End Sub

    ''' <summary>
    ''' A click on the clock count picks a clock to add to this monitor's list.
    ''' </summary>
    Private Sub ListaRelojesToolStripStatusLabel1_Click(sender As Object, e As EventArgs) Handles ListaRelojesToolStripStatusLabel1.Click
        With frmBuscar_tabla_relojes
            .ShowDialog()
            ' The picker ends its dialog by hiding itself, and Mono then leaves this window disabled.
            Me.Enabled = True
            ' A clock already in the list is ignored, so each clock is read once per pass.
            If Not .CANCELADO AndAlso Not oConfiguracionLocalTP_M.LISTA_RELOJES.Contains(.CODIGO) Then
                ' The extended list is saved and Load is rerun, which updates the count label and
                ' restarts the first download.
                oConfiguracionLocalTP_M.LISTA_RELOJES = oConfiguracionLocalTP_M.LISTA_RELOJES.Concat({ .CODIGO}).ToList()
                oConfiguracionLocalTP_M.Grabar()
                frmMonitor_Load(sender, e)
            End If
            .Dispose()
        End With
    End Sub

    Private Sub Timer1_Tick(sender As Object, e As EventArgs) Handles Timer1.Tick

        If proceso_lectura_fichadas_activo = True Then
            Exit Sub
        End If

        ' DateDiff counts whole minutes: with FRECUENCIA_DESCARGA 5 and the last pass ending at
        ' 10:00:30, a tick at 10:05:10 gives 5 and starts a pass.
        If DateDiff(DateInterval.Minute, hora_ultima_descarga, Now()) >= FRECUENCIA_DESCARGA Then

            proceso_lectura_fichadas_activo = True

            Dim v_iReloj As Short

            For Each v_iReloj In lista_relojes

                Dim es_valido As Boolean = True

                ' The text boxes show the current clock and also supply the IP and port passed to
                ' the readers below.
                txtReloj.Text = oTABLA_RELOJES.DESCRIPCION(v_iReloj)
                txtIp.Text = oTABLA_RELOJES.IP(v_iReloj)

                ' Integer.MinValue from PUERTO means no port is set; the blank box then marks the
                ' clock invalid.
                If Not oTABLA_RELOJES.PUERTO(v_iReloj) = Integer.MinValue Then
                    txtPuerto.Text = oTABLA_RELOJES.PUERTO(v_iReloj).ToString()
                Else
                    txtPuerto.Text = ""
                End If


                txtTipo_reloj.Text = oTIPOS_RELOJ.DESCRIPCION(oTABLA_RELOJES.TIPO_RELOJ(v_iReloj))

                ' A failed check skips this clock for the pass; if both fail, the port message is
                ' the one left showing.
                If txtIp.Text = "" Then
                    TextoProcesoToolStripStatusLabel3.Text = "IP de dispositivo inválido."
                    es_valido = False
                End If

                If txtPuerto.Text = "" Then
                    TextoProcesoToolStripStatusLabel3.Text = "Puerto de dispositivo inválido."
                    es_valido = False
                End If

                ' The pass runs on the UI thread, so the form is repainted here to show the
                ' current clock.
                Refresh()

                If es_valido Then
                    ' Clock types other than ZK and ANVIZ match no case and are skipped; the
                    ' readers' return values are not used.
                    Select Case oTABLA_RELOJES.TIPO_RELOJ(v_iReloj)

                        Case TiposRelojENUM.ZK
                            DescargaFichadasZK(txtIp.Text, Integer.Parse(txtPuerto.Text))
                        Case TiposRelojENUM.ANVIZ
                            DescargaFichadasANVIZ(txtIp.Text, Integer.Parse(txtPuerto.Text))
                    End Select
                End If
            Next


            ' Both are set after the last clock, so the interval counts from the end of a pass.
            proceso_lectura_fichadas_activo = False
            hora_ultima_descarga = Now

        End If

    End Sub

    Private Sub frmMonitor_FormClosing(sender As Object, e As FormClosingEventArgs) Handles Me.FormClosing

        ' Only asks while a pass runs; No cancels the close, Yes sets the flag so the running loop
        ' ends the process at its next check.
        If proceso_lectura_fichadas_activo Then

            If MessageBox.Show("Desea cancelar la descarga?", "ATENCION", MessageBoxButtons.YesNo, MessageBoxIcon.Question, MessageBoxDefaultButton.Button2) = Windows.Forms.DialogResult.No Then
                e.Cancel = True
                Exit Sub
            Else
                cerrar_programa = True
            End If


        End If

    End Sub

    Private Sub frmMonitor_Resize(sender As Object, e As EventArgs) Handles Me.Resize
        ' Minimizing hides the form and leaves only the tray icon, once: while the monitor is in the
        ' tray, a Resize that still reads Minimized (Mono raises one from Show on restoring) does
        ' not hide it again. A double click on the icon restores it.
        If Me.WindowState = FormWindowState.Minimized AndAlso Not en_bandeja Then

            en_bandeja = True
            NotifyIcon1.Visible = True
            Me.Hide()

            NotifyIcon1.BalloonTipText = ("Doble click para mostrar el monitor.")
            NotifyIcon1.ShowBalloonTip(500)
        End If
    End Sub

    'Restore window when double clicking on icon.
    Private Sub NotifyIcon1_MouseDoubleClick(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles NotifyIcon1.MouseDoubleClick

        Me.Show()
        ' Clearing en_bandeja after restoring lets the next minimize send the form to the tray
        ' again.
        Me.WindowState = FormWindowState.Normal
        NotifyIcon1.Visible = False
        en_bandeja = False

    End Sub

    ''' <summary>
    ''' Reads a ZK clock's whole general log and saves the new records; returns False when the
    ''' connection or log read fails, and True otherwise, including after a read stopped by an
    ''' exception.
    ''' </summary>
    Public Function DescargaFichadasZK(IP As String, PUERTO As Integer) As Boolean

        TextoProcesoToolStripStatusLabel3.Text = "Leyendo dispositivo fichador..."
        ss.Refresh()


        Dim iErrorCode As Integer
        Dim iMachineNumber As Integer
        Dim iWorkCode As Integer

        Dim IP_LOCAL As String

        Try
            ' Host names resolve to their first address; when resolution throws, the text is used
            ' unchanged.
            IP_LOCAL = System.Net.Dns.GetHostEntry(IP).AddressList(0).ToString()
        Catch exDns As Exception
            IP_LOCAL = IP
        End Try

        If axCZKEM1.Connect_Net(IP_LOCAL, PUERTO) = True Then
            ' ok
            iMachineNumber = 1
            axCZKEM1.RegEvent(iMachineNumber, 65535)
        Else
            axCZKEM1.GetLastError(iErrorCode)
            TextoProcesoToolStripStatusLabel3.Text = "No se pudo conectar. Error: " & iErrorCode
            ss.Refresh()

            Return False

        End If

        ' The device is disabled around each command and enabled right after, so it is locked only
        ' while queried.
        axCZKEM1.EnableDevice(iMachineNumber, False)
        Dim ifichadas As Integer
        ' The count in ifichadas only sizes the progress bar; a failed query is reported, but
        ' reading continues.
        Dim estado_ok As Boolean = axCZKEM1.GetDeviceStatus(iMachineNumber, 6, ifichadas)
        axCZKEM1.EnableDevice(iMachineNumber, True)

        If estado_ok = False Then
            axCZKEM1.GetLastError(iErrorCode)
            TextoProcesoToolStripStatusLabel3.Text = "Error: fallo el comando de consulta de cantidad de registros. Error: " & iErrorCode
            ss.Refresh()

        End If

        Dim ds As New DataSetIMPORTAR_FICHADAS

        Dim legajo = ""
        Dim puerta As Integer
        Dim dia, mes, yr, Her, Min, Seg As Integer
        Dim davalor As Integer
        Dim iconta As Integer

        axCZKEM1.EnableDevice(iMachineNumber, False)

        ' ReadGeneralLogData loads the log; SSR_GetGeneralLogData then yields one record per call
        ' until it returns False.
        Dim lectura_ok As Boolean = axCZKEM1.ReadGeneralLogData(iMachineNumber)

        If lectura_ok = False Then
            axCZKEM1.GetLastError(iErrorCode)
            TextoProcesoToolStripStatusLabel3.Text = "Error: fallo la operación de lectura del dispositovo. Error: " & iErrorCode
            ss.Refresh()
        End If

        axCZKEM1.EnableDevice(iMachineNumber, True)

        ' Checked after re-enabling, so a failed read does not leave the device disabled.
        If lectura_ok = False Then
            axCZKEM1.Disconnect()
            Return False
        End If

        BarraProgresoProgressBar1.Maximum = ifichadas
        BarraProgresoProgressBar1.Value = 0
        BarraProgresoProgressBar1.Refresh()
        txtProgreso.Text = "Descargando " & CStr(ifichadas) + " fichadas ..."

        iconta = 0

        Dim ex As Exception = Nothing

        axCZKEM1.EnableDevice(iMachineNumber, False)

        Try

            Do While axCZKEM1.SSR_GetGeneralLogData(iMachineNumber, legajo, puerta, davalor, yr, mes, dia, Her, Min, Seg, iWorkCode)

                Dim fecha = DateSerial(yr, mes, dia)
                ' Date and time are rebuilt as text and parsed with the current culture to form
                ' FECHA_HORA.
                Dim hora = TimeSpan.Parse(Format(Her, "00") & ":" & Format(Min, "00") & ":" & Format(Seg, "0000"))

                Dim dr As DataSetIMPORTAR_FICHADAS.FICHADASRow
                dr = ds.FICHADAS.NewFICHADASRow

                dr.LEGAJO = legajo.Trim
                dr.FECHA_HORA = DateTime.Parse(fecha.ToString("dd/MM/yyyy") & " " & hora.ToString)

                ' Verify state 0 maps to entry, 1 to exit, any other value to Inesperado.
                Select Case davalor
                    Case 0
                        dr.TIPO_FICHADA = AlroTro.mTipos.TiposFichadaENUM.ENTRADA
                    Case 1
                        dr.TIPO_FICHADA = AlroTro.mTipos.TiposFichadaENUM.SALIDA
                    Case Else
                        dr.TIPO_FICHADA = AlroTro.mTipos.TiposFichadaENUM.Inesperado
                End Select

                ' EXISTE marks records already stored for the same LEGAJO and FECHA_HORA;
                ' GrabarFichadas inserts only rows flagged False, so rereading the whole log each
                ' pass adds no duplicates.
                If oMOVIMIENTOS_FICHADAS.EXISTE(dr.LEGAJO, dr.FECHA_HORA) = False Then
                    dr.EXISTE = False
                Else
                    dr.EXISTE = True
                End If

                ds.FICHADAS.Rows.Add(dr)

                ' Value is set before the increment, so it stays one record behind the count and
                ' starts at 0. It stops at Maximum when the device holds more records than its
                ' count gave, or when the count failed and left Maximum at 0.
                BarraProgresoProgressBar1.Value = Math.Min(iconta, BarraProgresoProgressBar1.Maximum)
                BarraProgresoProgressBar1.Refresh()

                iconta = iconta + 1

                ' Keeps the form responsive and lets FormClosing set cerrar_programa; ticks that
                ' fire here are turned away by the busy flag.
                Application.DoEvents()

                If cerrar_programa Then
                    Exit Do
                End If

            Loop

        Catch exex As Exception
            ' The exception is kept so the device is re-enabled and disconnected before the
            ' message box is shown.
            ex = exex
        End Try

        axCZKEM1.EnableDevice(iMachineNumber, True)

        axCZKEM1.Disconnect()

        If ex IsNot Nothing Then
            MessageBox.Show(ex.Message & vbNewLine & vbNewLine & "Mientras se descargaban las fichadas.", "ATENCION", MessageBoxButtons.OK, MessageBoxIcon.Error)
            TextoProcesoToolStripStatusLabel3.Text = ex.Message
        End If

        txtProgreso.Text = ""


        ' Ends the process without saving the rows read.
        If cerrar_programa Then
            End
        End If

        GrabarFichadas(ds)
        Return True

    End Function

    ''' <summary>
    ''' Same flow for ANVIZ clocks through CKT_DLL; returns False only when registration fails, and
    ''' True with nothing saved when retrieval returns 0.
    ''' </summary>
    Public Function DescargaFichadasANVIZ(IP As String, PUERTO As Integer) As Boolean

        TextoProcesoToolStripStatusLabel3.Text = "Leyendo dispositivo fichador..."
        ss.Refresh()

        Dim IP_LOCAL As String

        Try
            IP_LOCAL = System.Net.Dns.GetHostEntry(IP).AddressList(0).ToString()
        Catch ex As Exception
            IP_LOCAL = IP
        End Try


        Dim i As Integer
        ' Clock number 1; a result other than 1 counts as a failed connection.
        If CKT_DLL.CKT_RegisterNet(1, IP_LOCAL) <> 1 Then
            TextoProcesoToolStripStatusLabel3.Text = "No se pudo conectar."
            ss.Refresh()

            Return False
        End If

        Dim iTotRecs As Integer
        Dim lRet As Integer

        Dim lBuffer As Integer
        Dim bufLength As Integer
        Dim ilpCurrent As Integer
        Dim iCurReadNum As Integer
        Dim iReadNum As Integer

        BarraProgresoProgressBar1.Maximum = iCurReadNum
        BarraProgresoProgressBar1.Value = 0
        BarraProgresoProgressBar1.Refresh()
        txtProgreso.Text = "Descargando " & CStr(iCurReadNum) + " fichadas ..."

        Dim registro As CKT_DLL.CLOCKINGRECORD = New CKT_DLL.CLOCKINGRECORD()

        ' The marshalled record size is the stride used to step through each returned block.
        CKT_DLL.CLOCKINGRECORDSIZE = CShort(Marshal.SizeOf(registro))


        Dim ds As New DataSetIMPORTAR_FICHADAS

        Try

            ' A 0 result means nothing was retrieved, and the method returns before saving.
            lRet = CKT_DLL.CKT_GetClockingRecordEx(1, lBuffer)

            If lRet = 0 Then
                Return True
            End If


            Do
                ' Each call yields a block: iTotRecs total records, bufLength records in this
                ' block and ilpCurrent its start; the loop stops after a call returns 1.
                iReadNum = CKT_DLL.CKT_GetClockingRecordProgress(lBuffer, iTotRecs, bufLength, ilpCurrent)

                If iReadNum = 0 Then
                    Return True 'Failed retrieving clocking record, terminate this session.
                End If

                If iTotRecs > 0 Then
                    BarraProgresoProgressBar1.Maximum = iTotRecs
                End If

                ' The block start is kept because ilpCurrent advances; the Finally frees the block
                ' even when a record throws.
                Dim lpCurrent As Integer = ilpCurrent

                Try
                For i = 1 To bufLength

                    ' Copies one record from the current address and steps past it: with a 40-byte
                    ' record, the third starts 80 bytes into the block.
                    PCopyMemory(registro, ilpCurrent, CKT_DLL.CLOCKINGRECORDSIZE)
                    ilpCurrent = ilpCurrent + CKT_DLL.CLOCKINGRECORDSIZE

                    ' Time holds text bytes decoded with the system default encoding and converted
                    ' to a date.
                    Dim davalor = System.Convert.ToDateTime(System.Text.Encoding.Default.GetString(registro.Time)).Date
                    Dim horavalor = System.Convert.ToDateTime(System.Text.Encoding.Default.GetString(registro.Time)).TimeOfDay

                    Dim fecha_hora = DateTime.Parse(davalor.ToString("dd/MM/yyyy") & " " & horavalor.ToString)

                    Dim dr As DataSetIMPORTAR_FICHADAS.FICHADASRow
                    dr = ds.FICHADAS.NewFICHADASRow

                    dr.LEGAJO = registro.PersonID.ToString()
                    dr.FECHA_HORA = DateTime.Parse(Format(davalor, "dd/MM/yyyy") & " " & horavalor.ToString)

                    ' Status &H80 maps to entry, &H81 to exit, anything else to Inesperado.
                    Select Case registro.Stat
                        Case &H80
                            dr.TIPO_FICHADA = AlroTro.mTipos.TiposFichadaENUM.ENTRADA
                        Case &H81
                            dr.TIPO_FICHADA = AlroTro.mTipos.TiposFichadaENUM.SALIDA
                        Case Else
                            dr.TIPO_FICHADA = AlroTro.mTipos.TiposFichadaENUM.Inesperado
                    End Select

                    ' fecha_hora is built the same way as FECHA_HORA, so the lookup matches the
                    ' stored value.
                    If oMOVIMIENTOS_FICHADAS.EXISTE(dr.LEGAJO, fecha_hora) = False Then
                        dr.EXISTE = False
                    Else
                        dr.EXISTE = True
                    End If

                    ds.FICHADAS.AddFICHADASRow(dr)

                    iCurReadNum = iCurReadNum + 1

                    BarraProgresoProgressBar1.Value = Math.Min(iCurReadNum, BarraProgresoProgressBar1.Maximum)

                Next i
                Finally
                If lpCurrent <> 0 Then
                    CKT_DLL.CKT_FreeMemory(lpCurrent) 'After getting one memory block, you need to call this function to free it asap.
                End If
                End Try

            Loop While iReadNum <> 1

        Catch ex As Exception

            ' An exception stops the download, but rows collected before it are still saved below.
            MessageBox.Show(ex.Message & vbNewLine & vbNewLine & "Mientras se descargaban las fichadas.", "ATENCION", MessageBoxButtons.OK, MessageBoxIcon.Error)
            TextoProcesoToolStripStatusLabel3.Text = ex.Message
        End Try

        txtProgreso.Text = ""

        If cerrar_programa Then
            End
        End If


        GrabarFichadas(ds)
        Return True

    End Function

    ''' <summary>
    ''' Inserts every row not flagged EXISTE inside one transaction, then reports how many were new.
    ''' </summary>
    Private Sub GrabarFichadas(ds As DataSetIMPORTAR_FICHADAS)

        ' Value is set to the row index, so Maximum is the last index: 10 rows give 9, no rows
        ' give 0.
        BarraProgresoProgressBar1.Maximum = Math.Max(ds.FICHADAS.Rows.Count - 1, 0)
        BarraProgresoProgressBar1.Value = 0
        BarraProgresoProgressBar1.Refresh()
        txtProgreso.Text = "Grabando las fichadas nuevas ..."

        Dim fichadas_registradas = 0

        Using CN As New SqlClient.SqlConnection(AlroTro.Module1.CADENA_CONEXION_SQLSERVER)

            CN.Open()

            Dim TR As SqlTransaction

            ' All inserts share TR, and it is committed after the loop even when an exception or a
            ' close stopped it, so rows inserted before then are kept.
            TR = CN.BeginTransaction

            If ds.FICHADAS.Rows.Count > 0 Then

                Try
                    For i = 0 To ds.FICHADAS.Rows.Count - 1

                        Dim dr = ds.FICHADAS(i)


                        ' Rows without LEGAJO are skipped but still advance the progress bar.
                        If dr.IsLEGAJONull = False Then

                            If dr.EXISTE = False Then

                                AlroTro.oMOVIMIENTOS_FICHADAS.INSERT(TR, dr.LEGAJO, dr.FECHA_HORA, dr.TIPO_FICHADA, TiposRegistroFichadaENUM.Automatico, "")
                                fichadas_registradas = fichadas_registradas + 1
                            End If

                        End If

                        BarraProgresoProgressBar1.Value = i
                        BarraProgresoProgressBar1.Refresh()

                        Application.DoEvents()

                        ' Leaving here still commits the rows inserted so far before the process
                        ' ends below.
                        If cerrar_programa Then
                            Exit For
                        End If

                    Next

                Catch ex As Exception

                    MessageBox.Show(ex.Message & vbNewLine & vbNewLine & "Mientas se guardaban las fichadas.", "ATENCION", MessageBoxButtons.OK, MessageBoxIcon.Error)
                    TextoProcesoToolStripStatusLabel3.Text = ex.Message
                End Try


            End If

            TR.Commit()

        End Using

        BarraProgresoProgressBar1.Value = 0

        If cerrar_programa Then
            End
        End If

        ' Reports new inserts against all rows read from the device in this download.
        TextoProcesoToolStripStatusLabel3.Text = fichadas_registradas & " fichadas nuevas de " & ds.FICHADAS.Rows.Count & " fichadas en el dispositivo a las " & Format(DateTime.Now, "HH:mm")
        ss.Refresh()

        txtProgreso.Text = ""

    End Sub

    Sub New()

        ' Llamada necesaria para el diseñador.
        InitializeComponent()

        ' Agregue cualquier inicialización después de la llamada a InitializeComponent().

    End Sub

End Class
