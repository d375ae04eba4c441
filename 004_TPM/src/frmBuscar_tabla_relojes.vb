' Shows every row of TABLA_RELOJES, ordered by code, as a pick list with the first row
' preselected. After the form hides, the caller reads CANCELADO and CODIGO: choosing a row stores
' its code and clears CANCELADO, while Escape leaves it true.
Imports TP_M.Module1
Imports System.Windows.Forms
Imports AlroTro.Module1
Imports System.Data.SqlClient
Public Class frmBuscar_tabla_relojes

    ''' <summary>
    ''' Starts true, so hiding the form without a choice counts as cancelled.
    ''' </summary>
    Public CANCELADO As Boolean = True
    Public CODIGO As Short
    Sub New()

        ' Llamada necesaria para el diseñador.
        InitializeComponent()

        ' Agregue cualquier inicialización después de la llamada a InitializeComponent().

        ' Mostramos los relojes existentes.

        Using cnx As New SqlConnection(CADENA_CONEXION_SQLSERVER)
            cnx.Open()

            Using da As New SqlDataAdapter("SELECT * FROM TABLA_RELOJES ORDER BY CODIGO", cnx)
                Dim dt As New DataTable
                da.Fill(dt)

                For I As Integer = 0 To dt.Rows.Count - 1
                    Dim Item As System.Windows.Forms.ListViewItem

                    ' The first column stays blank; lv_Click reads the code back from subitem 1.
                    Item = lv.Items.Add("")
                    Item.SubItems.Add(dt.Rows(I)("codigo").ToString)
                    Item.SubItems.Add(dt.Rows(I)("descripcion").ToString)
                    If I = 0 Then
                        Item.Selected = True
                    End If

                Next

            End Using
        End Using

        RegistrosToolStripStatusLabel.Text = "REGISTROS: " & lv.Items.Count


    End Sub

    Private Sub frmBuscar_tabla_relojes_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles MyBase.KeyDown
        If e.KeyCode = Keys.F12 Then
            ' This path skips the selection check, so F12 with no row selected shows the error
            ' message.
            lv_Click(sender, e)
        ElseIf e.KeyCode = Keys.Escape Then
            CANCELADO = True
            Me.Hide()
        End If
    End Sub

    Private Sub lv_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles lv.Click
        If lv.SelectedItems.Count = 0 Then
            MostrarError("Seleccione una opción.", "Tipo de registro de venta.", "")
        Else
            ' Throws if the text is not a whole number within the Short range, for example 40000.
            CODIGO = Short.Parse(lv.SelectedItems(0).SubItems(1).Text)
            CANCELADO = False
            Me.Hide()
        End If
    End Sub

    Private Sub lv_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles lv.KeyDown
        If (e.KeyCode = Keys.Enter Or e.KeyCode = Keys.F12) Then
            If lv.SelectedItems.Count > 0 Then
                lv_Click(sender, e)

            End If
        End If

    End Sub

End Class
