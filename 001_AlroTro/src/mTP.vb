' Server-level routines that create a database, check whether it exists, back it up and change a
' login's password. CREATE_DATABASE, EXISTE_DATABASE and CAMBIAR_PASSWORD_LOGIN connect to master
' with a connection string built on the spot. BACKUP_DATABASE reuses CADENA_CONEXION_SQLSERVER.
' EXISTE_DATABASE and BACKUP_DATABASE take the database name from NOMBRE_BASE_DATOS rather than
' from an argument, so ParametrosConexionBaseDatos has to run first.
Imports System.Data.SqlClient

Public Module mTP
    Public Sub CREATE_DATABASE(NombreServidor As String, NombreInstancia As String, NombreBaseDatos As String, PathDataBase As String,
                                   login_name As String, password As String)
        Dim cadena_conexion As String

        ' The instance is always added after a backslash, so callers pass a non-empty instance
        ' name.
        cadena_conexion = "Server=" & NombreServidor & "\" & NombreInstancia & ";Initial Catalog = master; User ID =" & login_name & "; Password =" & password
        Using cnn As New SqlConnection(cadena_conexion)
            Dim cadena_sql As String
            ' Doubling "]" keeps the name inside its brackets. For example, "A]B" becomes [A]]B].
            Dim nombre_base As String = Replace(NombreBaseDatos, "]", "]]")
            ' Path "D:\Data" and name "Nom" give the files D:\Data\Nom.mdf and
            ' D:\Data\Nom_log.ldf.
            Dim archivo_base As String = Replace(PathDataBase & "\" & NombreBaseDatos, "'", "''")

            ' The data file starts at 3 MB and grows 1 MB at a time with no limit. The log starts
            ' at 1 MB, grows by 10% and is capped at 2048 GB.
            cadena_sql = "CREATE DATABASE [" & nombre_base & "]" &
                " ON PRIMARY" &
                " (NAME = [" & nombre_base & "], FILENAME = '" & archivo_base & ".mdf', SIZE = 3072KB, MAXSIZE = UNLIMITED, FILEGROWTH = 1024KB)" &
                " LOG ON" &
                " (NAME = [" & nombre_base & "_log], FILENAME = '" & archivo_base & "_log.ldf', SIZE = 1024KB, MAXSIZE = 2048GB, FILEGROWTH = 10%)"
            cnn.Open()

            Using cmd As New SqlCommand(cadena_sql, cnn)
                Try
                    cmd.ExecuteNonQuery()
                Catch ex As Exception
                    Throw ex
                End Try
            End Using
        End Using

    End Sub
    Public Function EXISTE_DATABASE(NombreServidor As String, NombreInstancia As String, login_name_sqlserver As String, password_sqlserver As String) As Boolean
        ' The name is sent as a parameter, so the query text stays fixed.
        Dim cadena_sql As String = "SELECT COUNT(*) FROM DBO.SYSDATABASES WHERE NAME = @NAME"
        Dim cadena_conexion As String

        cadena_conexion = "Server=" & NombreServidor & "\" & NombreInstancia & ";Initial Catalog = master; User ID =" & login_name_sqlserver & "; Password =" & password_sqlserver
        Using cnn As New SqlConnection(cadena_conexion)
            Using cmd As New SqlCommand(cadena_sql, cnn)
                ' Checks the name held in NOMBRE_BASE_DATOS. If that field is Nothing, an empty
                ' string is sent instead.
                cmd.Parameters.AddWithValue("@NAME", If(NOMBRE_BASE_DATOS, ""))
                Try
                    cnn.Open()
                    If CInt(cmd.ExecuteScalar) > 0 Then
                        EXISTE_DATABASE = True
                    Else
                        EXISTE_DATABASE = False
                    End If
                Catch ex As Exception
                    EXISTE_DATABASE = False
                    Throw ex
                Finally
                    ' Runs whether the query succeeds or throws, so the connection is released in
                    ' both cases.
                    If (cnn.State = System.Data.ConnectionState.Open) Then
                        cnn.Close()
                    End If
                End Try
            End Using
        End Using
    End Function
    Public Sub BACKUP_DATABASE(carpeta As String)
        Using cnn As New SqlConnection(CADENA_CONEXION_SQLSERVER)
            Dim sql As String

            cnn.Open()
            ' The file is carpeta\name_ followed by today's date as eight digits yyyyMMdd plus
            ' ".BAK". NOINIT appends to that file, so two backups on the same day end up in one
            ' file. STATS = 10 reports progress every 10 percent.
            sql = "BACKUP DATABASE [" & Replace(NOMBRE_BASE_DATOS, "]", "]]") & "]" &
                " TO DISK = '" & Replace(carpeta & "\" & NOMBRE_BASE_DATOS, "'", "''") & "_" & Format(DateTime.Today, "yyyyMMdd") & ".BAK'" &
                " WITH NOFORMAT, NOINIT, " &
                " NAME = 'Backup " & Replace(NOMBRE_BASE_DATOS, "'", "''") & "', SKIP, NOREWIND, NOUNLOAD, STATS = 10"

            Using cmd As New SqlCommand(sql, cnn)
                cmd.ExecuteNonQuery()
            End Using
        End Using
    End Sub
    Public Sub CAMBIAR_PASSWORD_LOGIN(nombre_servidor As String, nombre_instancia As String, login_name As String, password As String)
        Dim cadena_conexion As String = "Server=" & nombre_servidor & "\" & nombre_instancia & ";Initial Catalog = master; User ID =" & LOGIN_NAME_SQLSERVER & "; Password =" & PASSWORD_SQLSERVER

        Dim sql As String

        ' Connects to master as the current connection does (LOGIN_NAME_SQLSERVER and
        ' PASSWORD_SQLSERVER, set by ParametrosConexionBaseDatos); ALTER LOGIN sets login_name's new password.
        sql = "USE MASTER; ALTER LOGIN [" & Replace(login_name, "]", "]]") & "] WITH PASSWORD = N'" & Replace(password, "'", "''") & "'"
        ' "]" in the login and "'" in the password are doubled so each value stays inside its
        ' delimiters.
        Using cnn As New SqlConnection(cadena_conexion)
            cnn.Open()
            Using cmd As New SqlCommand(sql, cnn)
                cmd.ExecuteNonQuery()
            End Using
        End Using
    End Sub
End Module
