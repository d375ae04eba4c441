' Runs the startup sequence and then hands control to the monitor form. If more than one
' configuration path is saved, frmPaths asks the user to pick one; otherwise the first path is
' used. It then loads the local configuration and passes its connection values on. If no server is
' set, or the database is missing there, it shows frmBase_datos_buscar. Cancelling any of these
' dialogs, or an exception during the checks, ends the process with End. MostrarError and
' MostrarExepcion format the message boxes used throughout.
Imports DrabeTor
Imports AlroTro

Module Module1

    Public FRECUENCIA_DESCARGA As Short

    Sub Main()
        Application.EnableVisualStyles()

        PATH_ARCHIVOS_DE_PROGRAMA = Application.StartupPath

        oConfiguracionPATHs.Init()
        ' With several saved paths the user must choose one. The path text is read from the second
        ' column, because frmPaths leaves the first column blank.
        If oConfiguracionPATHs.PATHS.Count > 1 Then
            With frmPaths
                .ShowDialog()
                If Not .CANCELADO Then
                    ' frmPaths clears CANCELADO only after it has confirmed that an item is
                    ' selected, so SelectedItems(0) exists here.
                    oConfiguracionPATHs.PATH_ACTUAL = .lv.SelectedItems(0).SubItems(1).Text
                    .Dispose()
                Else
                    ' CANCELADO starts True, so pressing Escape or closing the dialog window both
                    ' land here and stop the whole application.
                    .Dispose()
                    End
                End If
            End With
        Else
            oConfiguracionPATHs.PATH_ACTUAL = oConfiguracionPATHs.PATHS(0)
        End If


        oConfiguracionLocalTP_M.Init()

        'Verificando, si ya se ha indicado el path de la base de datos.
        Try
            ' An empty server name means the local configuration was never pointed at a database.
            ' The user gets the search dialog, and cancelling it ends the program.
            If oConfiguracionLocalTP_M.SERVIDOR_SQLSERVER = "" Then
                MostrarError("No se ha configurado la ubicación de la base de datos " & NOMBRE_BASE_DATOS, "Iniciando aplicacion.", "A continuación establezca la ubicación de la base de datos.")
                With frmBase_datos_buscar
                    .ShowDialog()
                    If .cancelado Then
                        .Dispose()
                        End
                    End If
                    .Dispose()
                End With
            End If
        Catch ex As Exception
            MostrarExepcion("No se pudo consultar el archivo de configuración local.", "Main()", ex, "Comuníquese con el soporte técnico del Sistema.")
            End
        End Try

        ' The existence check below reads the module-level SERVIDOR_SQLSERVER,
        ' INSTANCIA_SQLSERVER, LOGIN_NAME_SQLSERVER and PASSWORD_SQLSERVER values, not the
        ' oConfiguracionLocalTP_M properties passed here.
        ParametrosConexionBaseDatos(oConfiguracionLocalTP_M.SERVIDOR_SQLSERVER, oConfiguracionLocalTP_M.INSTANCIA_SQLSERVER,
                                            oConfiguracionLocalTP_M.LOGIN_NAME_SQLSERVER, oConfiguracionLocalTP_M.PASSWORD_SQLSERVER,
                                            oConfiguracionLocalTP_M.NOMBRE_BASE_DATOS)

        'Verificando que la base de datos indicada, exista.
        Try
            If Not mTP.EXISTE_DATABASE(SERVIDOR_SQLSERVER, INSTANCIA_SQLSERVER, LOGIN_NAME_SQLSERVER, PASSWORD_SQLSERVER) Then
                MostrarError("La ubicación " & oConfiguracionLocalTP_M.SERVIDOR_SQLSERVER & "\" & oConfiguracionLocalTP_M.INSTANCIA_SQLSERVER & " no contiene la base de datos " & NOMBRE_BASE_DATOS & ".", "Main()", "A continuación indique una ubicación válida para " & NOMBRE_BASE_DATOS & ".")
                With frmBase_datos_buscar
                    .ShowDialog()
                    If .cancelado Then
                        .Dispose()
                        End
                    End If
                    .Dispose()
                End With
            End If
        Catch ex As Exception
            MostrarExepcion("No se pudo conectar a la base de datos.", "Main()", ex, "Comuníquese con el soporte técnico del Sistema.")
            End
        End Try

        ' Every insert writes the user, the one the monitor runs as.
        USUARIO = Environment.UserName

        Try
            ' frmMonitor runs the message loop until it closes. An exception escaping it is shown,
            ' and then Main returns, which ends the application.
            Application.Run(frmMonitor)
        Catch ex As Exception
            MostrarExepcion("Error inesperado. Lea el detalle antes de llamar al servicio técnico.", "Manejador de errores de Main()", ex, "Solicite servicio técnico.")
        End Try

    End Sub

    ''' <summary>
    ''' Shows a warning box with the message and its source. A non-empty suggestion adds a
    ''' "Sugerencia" section, and an empty one leaves that section out entirely.
    ''' </summary>
    Public Sub MostrarError(mensaje As String, fuente As String, Optional sugerencia As String = "")
        If sugerencia <> "" Then
            MessageBox.Show(mensaje & vbCrLf & vbCrLf & "Fuente: " & vbCrLf & fuente & vbCrLf & vbCrLf & "Sugerencia:" & vbCrLf & sugerencia, "ERROR", MessageBoxButtons.OK, MessageBoxIcon.Warning)
        Else
            MessageBox.Show(mensaje & vbCrLf & vbCrLf & "Fuente: " & vbCrLf & fuente & vbCrLf & vbCrLf, "ERROR", MessageBoxButtons.OK, MessageBoxIcon.Warning)
        End If
    End Sub

    ''' <summary>
    ''' Adds the exception's Message under "Detalles" and uses the error icon. An empty suggestion
    ''' is replaced by "No hay sugerencias.", so the suggestion section always appears.
    ''' </summary>
    Public Sub MostrarExepcion(mensaje As String, Fuente As String, Ex As Exception, sugerencia As String)
        If sugerencia <> "" Then
            MessageBox.Show(mensaje & vbCrLf & vbCrLf & "Fuente: " & vbCrLf & Fuente & vbCrLf & vbCrLf & "Detalles: " & vbCrLf & Ex.Message & vbCrLf & vbCrLf & "Sugerencia:" & vbCrLf & sugerencia, "EXCEPCION TP", MessageBoxButtons.OK, MessageBoxIcon.Error)
        Else
            MessageBox.Show(mensaje & vbCrLf & vbCrLf & "Fuente: " & vbCrLf & Fuente & vbCrLf & vbCrLf & "Detalles: " & vbCrLf & Ex.Message & vbCrLf & vbCrLf & "Sugerencia:" & vbCrLf & "No hay sugerencias.", "EXCEPCION TP", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End If
    End Sub

End Module
