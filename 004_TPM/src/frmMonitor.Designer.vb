<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmMonitor
    Inherits System.Windows.Forms.Form

    'Form reemplaza a Dispose para limpiar la lista de componentes.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    'Requerido por el Diseñador de Windows Forms
    Private components As System.ComponentModel.IContainer

    'NOTA: el Diseñador de Windows Forms necesita el siguiente procedimiento
    'Se puede modificar usando el Diseñador de Windows Forms.  
    'No lo modifique con el editor de código.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(frmMonitor))
        Me.Timer1 = New System.Windows.Forms.Timer(Me.components)
        Me.ss = New System.Windows.Forms.StatusStrip()
        Me.NombreToolStripStatusLabel1 = New System.Windows.Forms.ToolStripStatusLabel()
        Me.ListaRelojesToolStripStatusLabel1 = New System.Windows.Forms.ToolStripStatusLabel()
        Me.TextoProcesoToolStripStatusLabel3 = New System.Windows.Forms.ToolStripStatusLabel()
        Me.txtPuerto = New System.Windows.Forms.TextBox()
        Me.Label9 = New System.Windows.Forms.Label()
        Me.txtIp = New System.Windows.Forms.TextBox()
        Me.Label8 = New System.Windows.Forms.Label()
        Me.Label7 = New System.Windows.Forms.Label()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.txtReloj = New System.Windows.Forms.Label()
        Me.BarraProgresoProgressBar1 = New System.Windows.Forms.ProgressBar()
        Me.Label3 = New System.Windows.Forms.Label()
        Me.Label4 = New System.Windows.Forms.Label()
        Me.txtProgreso = New System.Windows.Forms.Label()
        Me.NotifyIcon1 = New System.Windows.Forms.NotifyIcon(Me.components)
        Me.Label2 = New System.Windows.Forms.Label()
        Me.txtTipo_reloj = New System.Windows.Forms.Label()
        Me.PanelExclamacion = New System.Windows.Forms.Panel()
        Me.PanelReloj = New System.Windows.Forms.Panel()
        Me.ss.SuspendLayout()
        Me.SuspendLayout()
        '
        'Timer1
        '
        Me.Timer1.Interval = 60000
        '
        'ss
        '
        Me.ss.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.NombreToolStripStatusLabel1, Me.ListaRelojesToolStripStatusLabel1, Me.TextoProcesoToolStripStatusLabel3})
        Me.ss.Location = New System.Drawing.Point(0, 437)
        Me.ss.Name = "ss"
        Me.ss.Size = New System.Drawing.Size(737, 24)
        Me.ss.TabIndex = 3
        Me.ss.Text = "StatusStrip1"
        '
        'NombreToolStripStatusLabel1
        '
        Me.NombreToolStripStatusLabel1.BackColor = System.Drawing.SystemColors.Control
        Me.NombreToolStripStatusLabel1.Name = "NombreToolStripStatusLabel1"
        Me.NombreToolStripStatusLabel1.Size = New System.Drawing.Size(206, 19)
        Me.NombreToolStripStatusLabel1.Text = "MUNICIPALIDAD DE VILLA EJEMPLO"
        '
        'ListaRelojesToolStripStatusLabel1
        '
        Me.ListaRelojesToolStripStatusLabel1.BackColor = System.Drawing.SystemColors.Control
        Me.ListaRelojesToolStripStatusLabel1.BorderSides = System.Windows.Forms.ToolStripStatusLabelBorderSides.Left
        Me.ListaRelojesToolStripStatusLabel1.Name = "ListaRelojesToolStripStatusLabel1"
        Me.ListaRelojesToolStripStatusLabel1.Size = New System.Drawing.Size(52, 19)
        Me.ListaRelojesToolStripStatusLabel1.Text = "1 RELOJ"
        '
        'TextoProcesoToolStripStatusLabel3
        '
        Me.TextoProcesoToolStripStatusLabel3.BackColor = System.Drawing.SystemColors.Control
        Me.TextoProcesoToolStripStatusLabel3.BorderSides = System.Windows.Forms.ToolStripStatusLabelBorderSides.Left
        Me.TextoProcesoToolStripStatusLabel3.Name = "TextoProcesoToolStripStatusLabel3"
        Me.TextoProcesoToolStripStatusLabel3.Size = New System.Drawing.Size(20, 19)
        Me.TextoProcesoToolStripStatusLabel3.Text = "..."
        '
        'txtPuerto
        '
        Me.txtPuerto.Enabled = False
        Me.txtPuerto.Location = New System.Drawing.Point(137, 278)
        Me.txtPuerto.Name = "txtPuerto"
        Me.txtPuerto.Size = New System.Drawing.Size(100, 20)
        Me.txtPuerto.TabIndex = 10151
        '
        'Label9
        '
        Me.Label9.AutoSize = True
        Me.Label9.ForeColor = System.Drawing.Color.Navy
        Me.Label9.Location = New System.Drawing.Point(67, 281)
        Me.Label9.Name = "Label9"
        Me.Label9.Size = New System.Drawing.Size(52, 13)
        Me.Label9.TabIndex = 10154
        Me.Label9.Text = "PUERTO"
        '
        'txtIp
        '
        Me.txtIp.Enabled = False
        Me.txtIp.Location = New System.Drawing.Point(137, 238)
        Me.txtIp.Name = "txtIp"
        Me.txtIp.Size = New System.Drawing.Size(150, 20)
        Me.txtIp.TabIndex = 10150
        '
        'Label8
        '
        Me.Label8.AutoSize = True
        Me.Label8.ForeColor = System.Drawing.Color.Navy
        Me.Label8.Location = New System.Drawing.Point(67, 241)
        Me.Label8.Name = "Label8"
        Me.Label8.Size = New System.Drawing.Size(17, 13)
        Me.Label8.TabIndex = 10153
        Me.Label8.Text = "IP"
        '
        'Label7
        '
        Me.Label7.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.Label7.BackColor = System.Drawing.SystemColors.Control
        Me.Label7.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label7.ForeColor = System.Drawing.Color.Black
        Me.Label7.Location = New System.Drawing.Point(67, 192)
        Me.Label7.Name = "Label7"
        Me.Label7.Size = New System.Drawing.Size(603, 28)
        Me.Label7.TabIndex = 10152
        Me.Label7.Text = "TCP/IP"
        Me.Label7.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'Label1
        '
        Me.Label1.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.Label1.BackColor = System.Drawing.SystemColors.Control
        Me.Label1.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label1.ForeColor = System.Drawing.Color.Black
        Me.Label1.Location = New System.Drawing.Point(67, 85)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(603, 28)
        Me.Label1.TabIndex = 10157
        Me.Label1.Text = "Indicar la unidad a leer"
        Me.Label1.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'txtReloj
        '
        Me.txtReloj.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.txtReloj.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D
        Me.txtReloj.Location = New System.Drawing.Point(70, 127)
        Me.txtReloj.Name = "txtReloj"
        Me.txtReloj.Size = New System.Drawing.Size(600, 23)
        Me.txtReloj.TabIndex = 10158
        Me.txtReloj.Text = "UNIDAD"
        Me.txtReloj.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'BarraProgresoProgressBar1
        '
        Me.BarraProgresoProgressBar1.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.BarraProgresoProgressBar1.Location = New System.Drawing.Point(70, 386)
        Me.BarraProgresoProgressBar1.Name = "BarraProgresoProgressBar1"
        Me.BarraProgresoProgressBar1.Size = New System.Drawing.Size(600, 23)
        Me.BarraProgresoProgressBar1.TabIndex = 10171
        '
        'Label3
        '
        Me.Label3.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.Label3.BackColor = System.Drawing.SystemColors.Control
        Me.Label3.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label3.ForeColor = System.Drawing.Color.Black
        Me.Label3.Location = New System.Drawing.Point(67, 325)
        Me.Label3.Name = "Label3"
        Me.Label3.Size = New System.Drawing.Size(603, 28)
        Me.Label3.TabIndex = 10172
        Me.Label3.Text = "Progreso"
        Me.Label3.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'Label4
        '
        Me.Label4.Font = New System.Drawing.Font("Arial", 20.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label4.Location = New System.Drawing.Point(68, 12)
        Me.Label4.Name = "Label4"
        Me.Label4.Size = New System.Drawing.Size(602, 36)
        Me.Label4.TabIndex = 10173
        Me.Label4.Text = "Monitor"
        '
        'txtProgreso
        '
        Me.txtProgreso.Location = New System.Drawing.Point(70, 360)
        Me.txtProgreso.Name = "txtProgreso"
        Me.txtProgreso.Size = New System.Drawing.Size(600, 20)
        Me.txtProgreso.TabIndex = 10174
        Me.txtProgreso.Text = "..."
        Me.txtProgreso.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'NotifyIcon1
        '
        Me.NotifyIcon1.Icon = CType(resources.GetObject("NotifyIcon1.Icon"), System.Drawing.Icon)
        Me.NotifyIcon1.Text = "NotifyIcon1"
        Me.NotifyIcon1.Visible = True
        '
        'Label2
        '
        Me.Label2.AutoSize = True
        Me.Label2.ForeColor = System.Drawing.Color.Navy
        Me.Label2.Location = New System.Drawing.Point(276, 281)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(32, 13)
        Me.Label2.TabIndex = 10175
        Me.Label2.Text = "TIPO"
        '
        'txtTipo_reloj
        '
        Me.txtTipo_reloj.BackColor = System.Drawing.Color.White
        Me.txtTipo_reloj.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D
        Me.txtTipo_reloj.Location = New System.Drawing.Point(321, 279)
        Me.txtTipo_reloj.Name = "txtTipo_reloj"
        Me.txtTipo_reloj.Size = New System.Drawing.Size(349, 20)
        Me.txtTipo_reloj.TabIndex = 10176
        Me.txtTipo_reloj.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'PanelExclamacion
        '
        Me.PanelExclamacion.BackgroundImage = My.Resources.Resources.Alert_33
        Me.PanelExclamacion.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Stretch
        Me.PanelExclamacion.Location = New System.Drawing.Point(11, 12)
        Me.PanelExclamacion.Name = "PanelExclamacion"
        Me.PanelExclamacion.Size = New System.Drawing.Size(50, 45)
        Me.PanelExclamacion.TabIndex = 10139
        '
        'PanelReloj
        '
        Me.PanelReloj.BackgroundImage = My.Resources.Resources.clock
        Me.PanelReloj.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Stretch
        Me.PanelReloj.Location = New System.Drawing.Point(12, 12)
        Me.PanelReloj.Name = "PanelReloj"
        Me.PanelReloj.Size = New System.Drawing.Size(50, 45)
        Me.PanelReloj.TabIndex = 10138
        '
        'frmMonitor
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.BackColor = System.Drawing.Color.White
        Me.ClientSize = New System.Drawing.Size(737, 461)
        Me.Controls.Add(Me.txtTipo_reloj)
        Me.Controls.Add(Me.Label2)
        Me.Controls.Add(Me.txtProgreso)
        Me.Controls.Add(Me.Label4)
        Me.Controls.Add(Me.Label3)
        Me.Controls.Add(Me.BarraProgresoProgressBar1)
        Me.Controls.Add(Me.txtReloj)
        Me.Controls.Add(Me.Label1)
        Me.Controls.Add(Me.txtPuerto)
        Me.Controls.Add(Me.Label9)
        Me.Controls.Add(Me.txtIp)
        Me.Controls.Add(Me.Label8)
        Me.Controls.Add(Me.Label7)
        Me.Controls.Add(Me.PanelReloj)
        Me.Controls.Add(Me.ss)
        Me.Controls.Add(Me.PanelExclamacion)
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.Name = "frmMonitor"
        Me.Text = "Melrilia Tiempos y Presentismo - Monitor (TP-M)"
        Me.ss.ResumeLayout(False)
        Me.ss.PerformLayout()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents Timer1 As System.Windows.Forms.Timer
    Friend WithEvents ss As System.Windows.Forms.StatusStrip
    Friend WithEvents NombreToolStripStatusLabel1 As System.Windows.Forms.ToolStripStatusLabel
    Friend WithEvents TextoProcesoToolStripStatusLabel3 As System.Windows.Forms.ToolStripStatusLabel
    Friend WithEvents PanelReloj As System.Windows.Forms.Panel
    Friend WithEvents txtPuerto As System.Windows.Forms.TextBox
    Friend WithEvents Label9 As System.Windows.Forms.Label
    Friend WithEvents txtIp As System.Windows.Forms.TextBox
    Friend WithEvents Label8 As System.Windows.Forms.Label
    Friend WithEvents Label7 As System.Windows.Forms.Label
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents txtReloj As System.Windows.Forms.Label
    Friend WithEvents BarraProgresoProgressBar1 As System.Windows.Forms.ProgressBar
    Friend WithEvents Label3 As System.Windows.Forms.Label
    Friend WithEvents Label4 As System.Windows.Forms.Label
    Friend WithEvents txtProgreso As System.Windows.Forms.Label
    Friend WithEvents NotifyIcon1 As System.Windows.Forms.NotifyIcon
    Friend WithEvents Label2 As System.Windows.Forms.Label
    Friend WithEvents txtTipo_reloj As System.Windows.Forms.Label
    Friend WithEvents ListaRelojesToolStripStatusLabel1 As System.Windows.Forms.ToolStripStatusLabel
    Friend WithEvents PanelExclamacion As System.Windows.Forms.Panel

End Class
