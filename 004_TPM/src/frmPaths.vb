' Shows a dialog that lists the saved configuration paths so Main can pick one. Each path goes in
' the second column and the first item starts selected. A click, Return or F12 confirms a
' selection by clearing CANCELADO and hiding the form, while Escape sets CANCELADO and hides it.
' Main reads CANCELADO and the selection after ShowDialog returns, then disposes the form.
Imports DrabeTor

Public Class frmPaths
    ''' <summary>
    ''' Starts True, so closing the window without confirming counts as cancelling.
    ''' </summary>
    Public CANCELADO As Boolean = True

    Sub New()

        ' Llamada necesaria para el diseñador.
        InitializeComponent()

        ' Agregue cualquier inicialización después de la llamada a InitializeComponent().
        ' Carga los paths guardados en el archivo configuracion local TP.
        For A As Integer = 0 To oConfiguracionPATHs.PATHS.Count - 1
            Dim lvi As ListViewItem
            lvi = lv.Items.Add("")
            lvi.SubItems.Add(oConfiguracionPATHs.PATHS(A))
            If A = 0 Then
                lvi.Selected = True
            End If
        Next
    End Sub

    Private Sub frmPaths_KeyDown(sender As Object, e As KeyEventArgs) Handles Me.KeyDown
        If e.KeyCode = Keys.F12 Then
            ' F12 goes through lv_Click, which shows an error instead of confirming when nothing
            ' is selected.
            lv_Click(sender, e)
        ElseIf e.KeyCode = Keys.Escape Then
            CANCELADO = True
            Me.Hide()
        End If
    End Sub

    Private Sub lv_Click(sender As Object, e As EventArgs) Handles lv.Click
        If lv.SelectedItems.Count = 0 Then
            MostrarError("Seleccione una opción.", "Buscar chacra.")
            Exit Sub
        End If
        CANCELADO = False
        Me.Hide()
    End Sub

    Private Sub lv_KeyDown(sender As Object, e As KeyEventArgs) Handles lv.KeyDown
        If e.KeyCode = Keys.Return Or e.KeyCode = Keys.F12 Then
            If lv.SelectedItems.Count > 0 Then
                lv_Click(sender, e)
            End If
        End If
    End Sub
End Class
