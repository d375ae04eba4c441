''' <summary>
''' The master database: the logins and the catalog of databases (SYSDATABASES), each database a
''' SQLite file.
''' </summary>
Module Catalogo

    Private ReadOnly bloqueo As New Object

    Public ReadOnly Property ARCHIVO_MASTER As String
        Get
            Return Path.Combine(CARPETA_DATOS, "master.db")
        End Get
    End Property

    Public Function Abrir(archivo As String) As SqliteConnection
        Dim cn As New SqliteConnection("Data Source=" & archivo & ";Default Timeout=30")
        cn.Open()
        Traductor.RegistrarFunciones(cn)
        Return cn
    End Function

    Public Sub Iniciar(login As String, password As String)
        Using cn = Abrir(ARCHIVO_MASTER)
            Ejecutar(cn, "PRAGMA journal_mode=WAL")
            Ejecutar(cn, "CREATE TABLE IF NOT EXISTS SYSDATABASES (NAME NVARCHAR(128) COLLATE NOCASE PRIMARY KEY, FILENAME NVARCHAR(260))")
            Ejecutar(cn, "CREATE TABLE IF NOT EXISTS SYSLOGINS (NAME NVARCHAR(128) COLLATE NOCASE PRIMARY KEY, PASSWORD NVARCHAR(128))")
            ' Only master is registered, unlike SQL Server, which also has tempdb, model and msdb.
            Ejecutar(cn, "INSERT OR IGNORE INTO SYSDATABASES (NAME, FILENAME) VALUES ('master', @F)", "@F", ARCHIVO_MASTER)
            Ejecutar(cn, "INSERT OR IGNORE INTO SYSLOGINS (NAME, PASSWORD) VALUES (@L, @P)", "@L", login, "@P", password)
        End Using
    End Sub

    Private Function Ejecutar(cn As SqliteConnection, sql As String, ParamArray parametros As Object()) As Object
        Using cmd = cn.CreateCommand()
            cmd.CommandText = sql
            For i = 0 To parametros.Length - 1 Step 2
                cmd.Parameters.AddWithValue(CStr(parametros(i)), parametros(i + 1))
            Next
            Return cmd.ExecuteScalar()
        End Using
    End Function

    Public Function LoginValido(login As String, password As String) As Boolean
        Using cn = Abrir(ARCHIVO_MASTER)
            Dim guardada = Ejecutar(cn, "SELECT PASSWORD FROM SYSLOGINS WHERE NAME = @L", "@L", login)
            Return guardada IsNot Nothing AndAlso CStr(guardada) = password
        End Using
    End Function

    Public Sub CambiarPassword(login As String, password As String)
        Using cn = Abrir(ARCHIVO_MASTER)
            If Ejecutar(cn, "UPDATE SYSLOGINS SET PASSWORD = @P WHERE NAME = @L; SELECT changes()", "@L", login, "@P", password).Equals(0L) Then
                Throw New ErrorSql(15151, "Cannot alter the login '" & login & "', because it does not exist or you do not have permission.")
            End If
        End Using
    End Sub

    ''' <summary>
    ''' The file of a database, or Nothing when there is no such database.
    ''' </summary>
    Public Function ArchivoDe(nombre As String) As String
        Using cn = Abrir(ARCHIVO_MASTER)
            Return CStr(Ejecutar(cn, "SELECT FILENAME FROM SYSDATABASES WHERE NAME = @N", "@N", nombre))
        End Using
    End Function

    Public Sub CrearBase(nombre As String, archivo As String)
        SyncLock bloqueo
            If ArchivoDe(nombre) IsNot Nothing Then
                Throw New ErrorSql(1801, "Database '" & nombre & "' already exists. Choose a different database name.")
            End If
            Directory.CreateDirectory(Path.GetDirectoryName(Path.GetFullPath(archivo)))
            If File.Exists(archivo) Then
                Throw New ErrorSql(5170, "Cannot create file '" & archivo & "' because it already exists. Change the file path or the file name, and retry the operation.")
            End If
            ' A single file is made for the new database, unlike SQL Server, which also creates a
            ' log file when CREATE DATABASE names no LOG ON.
            Using cn = Abrir(archivo)
                Ejecutar(cn, "PRAGMA journal_mode=WAL")
            End Using
            Using cn = Abrir(ARCHIVO_MASTER)
                Ejecutar(cn, "INSERT INTO SYSDATABASES (NAME, FILENAME) VALUES (@N, @F)", "@N", nombre, "@F", Path.GetFullPath(archivo))
            End Using
        End SyncLock
    End Sub

End Module

''' <summary>
''' A failure that goes back to the client as an ERROR token with SQL Server's number.
''' </summary>
Public Class ErrorSql
    Inherits Exception

    Public ReadOnly Numero As Integer

    Public Sub New(numero As Integer, mensaje As String)
        MyBase.New(mensaje)
        Me.Numero = numero
    End Sub
End Class
