<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Class frmBuscar_tabla_relojes
    Inherits System.Windows.Forms.Form

    'Form reemplaza a Dispose para limpiar la lista de componentes.
    <System.Diagnostics.DebuggerNonUserCode()>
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
    <System.Diagnostics.DebuggerStepThrough()>
    Private Sub InitializeComponent()
    Me.StatusStrip1 = New System.Windows.Forms.StatusStrip()
    Me.ToolStripStatusLabel1 = New System.Windows.Forms.ToolStripStatusLabel()
    Me.ToolStripStatusLabel2 = New System.Windows.Forms.ToolStripStatusLabel()
    Me.RegistrosToolStripStatusLabel = New System.Windows.Forms.ToolStripStatusLabel()
    Me.lv = New System.Windows.Forms.ListView()
    Me.lvcImagen = CType(New System.Windows.Forms.ColumnHeader(), System.Windows.Forms.ColumnHeader)
    Me.lvcNumero = CType(New System.Windows.Forms.ColumnHeader(), System.Windows.Forms.ColumnHeader)
    Me.lvcDescripcion = CType(New System.Windows.Forms.ColumnHeader(), System.Windows.Forms.ColumnHeader)
    Me.Panel2 = New System.Windows.Forms.Panel()
    Me.Panel1 = New System.Windows.Forms.Panel()
    Me.Label3 = New System.Windows.Forms.Label()
    Me.Panel3 = New System.Windows.Forms.Panel()
    Me.StatusStrip1.SuspendLayout()
    Me.Panel1.SuspendLayout()
    Me.SuspendLayout()
    '
    'StatusStrip1
    '
    Me.StatusStrip1.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.ToolStripStatusLabel1, Me.ToolStripStatusLabel2, Me.RegistrosToolStripStatusLabel})
    Me.StatusStrip1.Location = New System.Drawing.Point(0, 498)
    Me.StatusStrip1.Name = "StatusStrip1"
    Me.StatusStrip1.Size = New System.Drawing.Size(634, 24)
    Me.StatusStrip1.TabIndex = 15
    Me.StatusStrip1.Text = "StatusStrip1"
    '
    'ToolStripStatusLabel1
    '
    Me.ToolStripStatusLabel1.BackColor = System.Drawing.SystemColors.Control
    Me.ToolStripStatusLabel1.Name = "ToolStripStatusLabel1"
    Me.ToolStripStatusLabel1.Size = New System.Drawing.Size(68, 19)
    Me.ToolStripStatusLabel1.Text = "ESC -> Salir"
    '
    'ToolStripStatusLabel2
    '
    Me.ToolStripStatusLabel2.BackColor = System.Drawing.SystemColors.Control
    Me.ToolStripStatusLabel2.BorderSides = System.Windows.Forms.ToolStripStatusLabelBorderSides.Left
    Me.ToolStripStatusLabel2.Name = "ToolStripStatusLabel2"
    Me.ToolStripStatusLabel2.Size = New System.Drawing.Size(121, 19)
    Me.ToolStripStatusLabel2.Text = "ENTER -> Selecciona"
    '
    'RegistrosToolStripStatusLabel
    '
    Me.RegistrosToolStripStatusLabel.BackColor = System.Drawing.SystemColors.Control
    Me.RegistrosToolStripStatusLabel.BorderSides = System.Windows.Forms.ToolStripStatusLabelBorderSides.Left
    Me.RegistrosToolStripStatusLabel.Name = "RegistrosToolStripStatusLabel"
    Me.RegistrosToolStripStatusLabel.Size = New System.Drawing.Size(71, 19)
    Me.RegistrosToolStripStatusLabel.Text = "Registros: 0"
    '
    'lv
    '
    Me.lv.Activation = System.Windows.Forms.ItemActivation.OneClick
    Me.lv.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
    Me.lv.BackColor = System.Drawing.Color.White
    Me.lv.BorderStyle = System.Windows.Forms.BorderStyle.None
    Me.lv.Columns.AddRange(New System.Windows.Forms.ColumnHeader() {Me.lvcImagen, Me.lvcNumero, Me.lvcDescripcion})
    Me.lv.Font = New System.Drawing.Font("Arial", 10.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
    Me.lv.FullRowSelect = True
    Me.lv.HideSelection = False
    Me.lv.HotTracking = True
    Me.lv.HoverSelection = True
    Me.lv.Location = New System.Drawing.Point(0, 90)
    Me.lv.Name = "lv"
    Me.lv.Size = New System.Drawing.Size(634, 405)
    Me.lv.TabIndex = 0
    Me.lv.UseCompatibleStateImageBehavior = False
    Me.lv.View = System.Windows.Forms.View.Details
    '
    'lvcImagen
    '
    Me.lvcImagen.Text = ""
    Me.lvcImagen.Width = 30
    '
    'lvcNumero
    '
    Me.lvcNumero.Text = "CODIGO"
    Me.lvcNumero.Width = 100
    '
    'lvcDescripcion
    '
    Me.lvcDescripcion.Text = "DESCRIPCION"
    Me.lvcDescripcion.Width = 500
    '
    'Panel2
    '
    Me.Panel2.BackColor = System.Drawing.Color.LightGray
    Me.Panel2.Location = New System.Drawing.Point(0, 87)
    Me.Panel2.Name = "Panel2"
    Me.Panel2.Size = New System.Drawing.Size(660, 1)
    Me.Panel2.TabIndex = 10150
    '
    'Panel1
    '
    Me.Panel1.BackColor = System.Drawing.SystemColors.Control
    Me.Panel1.Controls.Add(Me.Label3)
    Me.Panel1.Controls.Add(Me.Panel3)
    Me.Panel1.Dock = System.Windows.Forms.DockStyle.Top
    Me.Panel1.Location = New System.Drawing.Point(0, 0)
    Me.Panel1.Name = "Panel1"
    Me.Panel1.Size = New System.Drawing.Size(634, 60)
    Me.Panel1.TabIndex = 10174
    '
    'Label3
    '
    Me.Label3.AutoSize = True
    Me.Label3.Font = New System.Drawing.Font("Arial", 15.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
    Me.Label3.Location = New System.Drawing.Point(79, 11)
    Me.Label3.Name = "Label3"
    Me.Label3.Size = New System.Drawing.Size(100, 23)
    Me.Label3.TabIndex = 10172
    Me.Label3.Text = "RELOJES"
    '
    'Panel3
    '
    Me.Panel3.BackgroundImage = Global.TP_M.My.Resources.Resources.clock
    Me.Panel3.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Stretch
    Me.Panel3.Location = New System.Drawing.Point(18, 10)
    Me.Panel3.Name = "Panel3"
    Me.Panel3.Size = New System.Drawing.Size(36, 33)
    Me.Panel3.TabIndex = 10171
    '
    'frmBuscar_tabla_relojes
    '
    Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
    Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
    Me.BackColor = System.Drawing.Color.White
    Me.ClientSize = New System.Drawing.Size(634, 522)
    Me.Controls.Add(Me.Panel2)
    Me.Controls.Add(Me.lv)
    Me.Controls.Add(Me.StatusStrip1)
    Me.Controls.Add(Me.Panel1)
    Me.KeyPreview = True
    Me.Name = "frmBuscar_tabla_relojes"
    Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
    Me.Text = "Relojes"
    Me.StatusStrip1.ResumeLayout(False)
    Me.StatusStrip1.PerformLayout()
    Me.Panel1.ResumeLayout(False)
    Me.Panel1.PerformLayout()
    Me.ResumeLayout(False)
    Me.PerformLayout()

End Sub


    Friend WithEvents StatusStrip1 As System.Windows.Forms.StatusStrip
    Friend WithEvents ToolStripStatusLabel1 As System.Windows.Forms.ToolStripStatusLabel
    Friend WithEvents RegistrosToolStripStatusLabel As System.Windows.Forms.ToolStripStatusLabel
    Friend WithEvents ToolStripStatusLabel2 As System.Windows.Forms.ToolStripStatusLabel
    Friend WithEvents lv As System.Windows.Forms.ListView
    Friend WithEvents lvcImagen As System.Windows.Forms.ColumnHeader
    Friend WithEvents lvcNumero As System.Windows.Forms.ColumnHeader
    Friend WithEvents lvcDescripcion As System.Windows.Forms.ColumnHeader
    Friend WithEvents Panel2 As System.Windows.Forms.Panel
    Friend WithEvents Panel1 As System.Windows.Forms.Panel
    Friend WithEvents Label3 As System.Windows.Forms.Label
    Friend WithEvents Panel3 As System.Windows.Forms.Panel
End Class
