Imports DrabeTor
Imports AlroTro

Public Class frmBase_datos_buscar
    ''' <summary>
    ''' Starts as True so that closing the window any way other than accepting a location where the
    ''' database exists counts as cancelled.
    ''' </summary>
    Public cancelado As Boolean = True

    Sub New()

        ' Llamada necesaria para el diseñador.
        InitializeComponent()

        ' Muestra la ubicación guardada en la configuración local de TP-M.
        txtServidor.Text = oConfiguracionLocalTP_M.SERVIDOR_SQLSERVER
        txtInstancia.Text = oConfiguracionLocalTP_M.INSTANCIA_SQLSERVER
        txtLogin.Text = oConfiguracionLocalTP_M.LOGIN_NAME_SQLSERVER
        txtPassword.Text = oConfiguracionLocalTP_M.PASSWORD_SQLSERVER
        txtBaseDatos.Text = oConfiguracionLocalTP_M.NOMBRE_BASE_DATOS
    End Sub

    Private Sub frmBase_datos_buscar_KeyDown(sender As Object, e As KeyEventArgs) Handles Me.KeyDown
        If e.KeyCode = Keys.Return Then
            e.SuppressKeyPress = True
            Aceptar()
        ElseIf e.KeyCode = Keys.Escape Then
            cancelado = True
            Me.Hide()
        End If
    End Sub

    ''' <summary>
    ''' Sets the location as the connection and, only once the database is found there, keeps it in
    ''' the local configuration and closes; a refused or failing attempt leaves the file as it was.
    ''' </summary>
    Private Sub Aceptar()
        ParametrosConexionBaseDatos(txtServidor.Text, txtInstancia.Text, txtLogin.Text, txtPassword.Text, txtBaseDatos.Text)

        Try
            If mTP.EXISTE_DATABASE(SERVIDOR_SQLSERVER, INSTANCIA_SQLSERVER, LOGIN_NAME_SQLSERVER, PASSWORD_SQLSERVER) Then
                oConfiguracionLocalTP_M.SERVIDOR_SQLSERVER = txtServidor.Text
                oConfiguracionLocalTP_M.INSTANCIA_SQLSERVER = txtInstancia.Text
                oConfiguracionLocalTP_M.LOGIN_NAME_SQLSERVER = txtLogin.Text
                oConfiguracionLocalTP_M.PASSWORD_SQLSERVER = txtPassword.Text
                oConfiguracionLocalTP_M.NOMBRE_BASE_DATOS = txtBaseDatos.Text
                oConfiguracionLocalTP_M.Grabar()
                cancelado = False
                Me.Hide()
            Else
                MostrarError("La ubicación " & txtServidor.Text & "\" & txtInstancia.Text & " no contiene la base de datos " & txtBaseDatos.Text & ".", "Ubicación de la base de datos.", "Corrija la ubicación o el nombre de la base de datos.")
            End If
        Catch ex As Exception
            MostrarExepcion("No se pudo conectar a la base de datos.", "Ubicación de la base de datos.", ex, "Corrija el servidor, la instancia, el usuario o la contraseña.")
        End Try
    End Sub
End Class
